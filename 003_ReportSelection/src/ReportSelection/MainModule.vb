' Startup and environment support for the application. It checks that required COM components and
' system OCX files are present, and it proves the ADO/ADOX/Jet data stack works by building and
' then deleting a throwaway database. It also prepares the working folders, the domain list data
' and the back-end tables. Initialize and InitializeForAppChanges share one sequence: create the
' Export and Settings folders, build the connection manager and scan profile, recreate the shared
' GObj_DataHandler, empty the domain and server tables, then check MDB or SQL tables depending on
' ADConnectionManager.BackEndDatabase. InitializeForAppChanges first reads SQLServerDetails.xml
' through FindDatabase to set the back end and authentication mode, and the table checks depend on
' those values. The XML helpers load and save the connection, forest and SQL settings profiles
' held in ADConnectionManager, and they log their failures through WriteToLog instead of raising
' them.
Option Strict Off
Option Explicit On

Imports Pelvera.Windows.Application
Imports System.IO
Imports System.Drawing.Printing
Imports FennodexLic.Fennodex_ARK70Evaluation
Imports WelraTor
Imports PelveraTaskScheduler
Imports ARKWECommon
Imports NorbeVo.ScanProfile
Imports OleDb

Namespace ReportSelection
    Partial Module MainModule
        ' The below string is declared for further reference of the location in the log file only. This will not be displayed to the user
        Private Const ModuleName As String = "ARKWE-mMain"
        'API FUNCTIONS--------------------------------------------
        Public Declare Function GetFileAttributes Lib "kernel32" Alias "GetFileAttributesA" (ByVal lpFileName As String) As Integer
        Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

        'displays a file
        Public Const SW_SHOWNORMAL As Short = 1

        'FILE ATTRIBUE CONSTANTS
        ' Archive file
        Public Const FILE_ATTRIBUTE_ARCHIVE As Short = &H20S
        ' Hidden file
        Public Const FILE_ATTRIBUTE_HIDDEN As Short = &H2S
        ' Read-only file
        Public Const FILE_ATTRIBUTE_READONLY As Short = &H1S
        ' System file
        Public Const FILE_ATTRIBUTE_SYSTEM As Short = &H4S
        ''' <summary>
        ''' ANSI API entry points used by GetEnvVariable and GetSysWinDir. Each fills a preallocated
        ''' string buffer supplied by the caller and returns the number of characters written, or 0
        ''' on failure.
        ''' </summary>
        Public Declare Function GetEnvironmentVariable Lib "kernel32" Alias "GetEnvironmentVariableA" (ByVal lpName As String, ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
        Private Declare Function GetSystemWindowsDirectory Lib "kernel32" Alias "GetSystemWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer

        ''' <summary>
        ''' Shared handler used by Initialize, InitializeForAppChanges and InitLog. Both
        ''' initialization routines replace it with a new instance, so it only refers to the latest
        ''' one after either runs.
        ''' </summary>
        Public GObj_DataHandler As DataHandler = New DataHandler
        Public gblnSortColumn2 As Boolean
        ' Part of the Copy Protection System
        Public giCheckEval As Short
        ' Constants to disable perticular functionality
        Public Const GB_EnableCompareTool As Boolean = False
        Private Const DefaultCount As Short = 10

        Public iEnumerationMode As Integer = 0

        ''' <summary>
        ''' Shows AboutForm modally, then returns True unless mGlob.gVssEvalType equals the expired
        ''' evaluation value once the dialog has closed.
        ''' </summary>
        Public Function AskForRegister() As Boolean
            Call AboutForm.ShowDialog()
            AboutForm = Nothing
            AskForRegister = mGlob.gVssEvalType <> mGlob.VSSEvalType.VSSEvalTypeExpired
        End Function
        ''' <summary>
        ''' Tries to create each listed ProgID with CreateObject and collects one text line for each
        ''' that fails. Any such failure makes the result False, appends the collected text to
        ''' ARKWEErrorLog.Log and shows it in a message box. The three .NET type constructions after
        ''' the loop append text when their object is Nothing but do not change the result here.
        ''' </summary>
        Public Function CheckRequiredDlls_tmp() As Boolean
            ' On Error Resume Next lets each failed CreateObject fall through to the Err.Number
            ' test instead of leaving the function.
            On Error Resume Next
            Dim sDllsReqd As Object
            Dim sPath As String
            Dim iFilFFreeNum As Short
            Dim oRetValOb As Object
            Dim iCtrS As Short
            CheckRequiredDlls_tmp = True
            sDllsReqd = New Object() {"ADODB.Connection", "ADOX.Catalog", "ADODB.Recordset", _
                                      "NTFSSecurityAuditorRPT.ARKStandardReports", _
                                      "NNTFSSecurityAuditorSupport.ARKInfo", _
                                      "NTFSSecAudScheduleMgr.JobScheduler", _
                                      "FennodexARK70Lic.Fennodex_ARK70Evaluation", _
                                      "NTFSSecurityAuditorUtility.PingUtil"}
            sPath = "Date: " & Now & vbCrLf & "The following dll(s)/ocx(s) not found/not registered properly" & vbCrLf & vbCrLf
            For iCtrS = 0 To UBound(sDllsReqd)
                ' Err is cleared before each attempt so the test below reflects only this ProgID.
                Err.Clear()
                oRetValOb = CreateObject(sDllsReqd(iCtrS))
                If Err.Number Then
                    CheckRequiredDlls_tmp = False
                    'if  unsuccessful i.e. no Dll Registered the
                    'sPath holds th Error discription for that Dll.
                    If sDllsReqd(iCtrS) <> "FENNODEXUserCtrl.FENNODEXProgBar" Then
                        ' The name is built from the ProgID prefix up to and including its dot.
                        ' For ADODB.Connection, InStr returns 6, Left$ keeps "ADODB." and the line
                        ' reads ADODB.dll followed by the hex error code and description.
                        sPath = sPath & Left$(sDllsReqd(iCtrS), InStr(sDllsReqd(iCtrS), ".")) & "dll - " & Hex(Err.Number) & " - " & Err.Description & vbCrLf
                    Else
                        sPath = sPath & Left$(sDllsReqd(iCtrS), InStr(sDllsReqd(iCtrS), ".")) & "OCX - " & Err.Number & " - " & Err.Description & vbCrLf
                    End If
                End If
                ' The instance is released at once; it is created only to prove the component can
                ' be instantiated.
                oRetValOb = Nothing
            Next

            Dim oRetval As Object

            ' If a constructor throws, On Error Resume Next skips the assignment, so oRetval stays
            ' Nothing from the line before and the current Err values describe the failure.
            oRetval = New WelraTor.DataHandler
            If oRetval Is Nothing Then
                sPath = sPath & "WelraTor.dll - " & Hex(Err.Number) & " - " & Err.Description & vbCrLf
            End If
            oRetval = Nothing


            oRetval = New NorbeVo.ScanProfile()
            If oRetval Is Nothing Then
                sPath = sPath & "NorbeVo70.dll - " & Hex(Err.Number) & " - " & Err.Description & vbCrLf
            End If
            oRetval = Nothing

            oRetval = New ARKWECommon.ConnectionManager
            If oRetval Is Nothing Then
                sPath = sPath & "ARKConnMgr70.dll - " & Hex(Err.Number) & " - " & Err.Description & vbCrLf
            End If
            oRetval = Nothing

            ' The log is opened in Append mode so earlier entries are kept; the message box
            ' repeats the same text.
            If CheckRequiredDlls_tmp = False Then
                iFilFFreeNum = FreeFile()
                FileOpen(iFilFFreeNum, CurrentPath("ARKWEErrorLog.Log", True), OpenMode.Append)
                PrintLine(iFilFFreeNum, sPath)
                FileClose(iFilFFreeNum)
                MsgBox(sPath, MsgBoxStyle.OkOnly, "ARKWE - Error")
            End If
        End Function
        ''' <summary>
        ''' Same check as CheckRequiredDlls_tmp with a shorter ProgID list. Here a failed
        ''' construction of any of the three .NET types also makes the result False, and the NorbeVo
        ''' failure is additionally written through WriteToLog.
        ''' </summary>
        Public Function CheckRequiredDlls() As Boolean
            On Error Resume Next
            Dim sDllsReqd As Object
            Dim sPath As String
            Dim iFilFFreeNum As Short
            Dim oRetValOb As Object
            Dim iCtrS As Short
            CheckRequiredDlls = True
            sDllsReqd = New Object() {"ADODB.Connection", "ADOX.Catalog", "ADODB.Recordset", "ARKRpt70.ARKStandardReports"}

            sPath = "Date: " & Now & vbCrLf & "The following dll(s)/ocx(s) not found/not registered properly" & vbCrLf & vbCrLf
            For iCtrS = 0 To UBound(sDllsReqd)
                Err.Clear()
                oRetValOb = CreateObject(sDllsReqd(iCtrS))
                If Err.Number Then
                    CheckRequiredDlls = False
                    'if  unsuccessful i.e. no Dll Registered the
                    'sPath holds th Error discription for that Dll.
                    If sDllsReqd(iCtrS) <> "FENNODEXUserCtrl.FENNODEXProgBar" Then
                        sPath = sPath & Left$(sDllsReqd(iCtrS), InStr(sDllsReqd(iCtrS), ".")) & "dll - " & Hex(Err.Number) & " - " & Err.Description & vbCrLf
                    Else
                        sPath = sPath & Left$(sDllsReqd(iCtrS), InStr(sDllsReqd(iCtrS), ".")) & "OCX - " & Err.Number & " - " & Err.Description & vbCrLf
                    End If
                End If
                oRetValOb = Nothing
            Next

            Dim oRetval As Object

            oRetval = New WelraTor.DataHandler
            If oRetval Is Nothing Then
                CheckRequiredDlls = False
                sPath = sPath & "WelraTor.dll - " & Hex(Err.Number) & " - " & Err.Description & vbCrLf
            End If
            oRetval = Nothing


            oRetval = New NorbeVo.ScanProfile()
            If oRetval Is Nothing Then
                CheckRequiredDlls = False
                sPath = sPath & "NorbeVo.dll - " & Hex(Err.Number) & " - " & Err.Description & vbCrLf
                WriteToLog(Err.Number, Err.Description, "check domain scanner", "test")
            End If
            oRetval = Nothing

            oRetval = New ARKWECommon.ConnectionManager
            If oRetval Is Nothing Then
                CheckRequiredDlls = False
                sPath = sPath & "ARKWECommon.dll - " & Hex(Err.Number) & " - " & Err.Description & vbCrLf
            End If
            oRetval = Nothing

            If CheckRequiredDlls = False Then
                iFilFFreeNum = FreeFile()
                FileOpen(iFilFFreeNum, CurrentPath("ARKWEErrorLog.Log", True), OpenMode.Append)
                PrintLine(iFilFFreeNum, sPath)
                FileClose(iFilFFreeNum)
                MsgBox(sPath, MsgBoxStyle.OkOnly, "ARKWE - Error")
            End If
        End Function
        ''' <summary>
        ''' Returns the full paths of the listed OCX files that are missing from the System32
        ''' folder, each followed by CRLF. Returns an empty string when all are present or when the
        ''' Windows folder cannot be found. GetSysWinDir is tried first, with the SystemRoot
        ''' environment variable as the fallback.
        ''' </summary>
        Public Function CheckOtherOcx() As String
            On Error Resume Next
            Dim iCtrR As Short
            Dim sSystem32Dir As String
            Dim aOcxNames As Object
            Dim sMissingFiles As String
            Dim sWinDir As String = String.Empty

            sMissingFiles = ""
            aOcxNames = New Object() {"MSFLXGRD.OCX", "MSHFLXGD.OCX"}
            CheckOtherOcx = ""
            sMissingFiles = ""
            If GetSysWinDir(sWinDir) Then
                sSystem32Dir = sWinDir & "\System32\"
            Else
                If GetEnvVariable("SystemRoot", sWinDir) Then
                    Dim sTrimmedWinDir As String

                    sTrimmedWinDir = Trim(sWinDir)
                    ' A blank SystemRoot value shows a warning and returns the empty result, so
                    ' the caller sees no missing files in that case.
                    If Len(sTrimmedWinDir) = 0 Then
                        MsgBox("Unable to retrieve the Windows Directory for checking existence of Windows System files." & vbCrLf & _
                                "ARKWE may not work properly.", MsgBoxStyle.Information, "ARKWE - Error")
                        Exit Function
                    End If
                    sSystem32Dir = sWinDir & "\System32\"
                Else
                    ' When both lookups fail, the function returns an empty string without any
                    ' message.
                    Exit Function
                End If
            End If
            sMissingFiles = ""
            For iCtrR = 0 To UBound(aOcxNames)
                ' Dir$ is given the read-only, hidden and system attributes so files carrying them
                ' are still matched; an empty result means the file is absent.
                If Len(Dir$(sSystem32Dir & aOcxNames(iCtrR), vbReadOnly + vbHidden + vbSystem)) = 0 Then
                    sMissingFiles = sMissingFiles & sSystem32Dir & aOcxNames(iCtrR) & vbCrLf
                End If
            Next
            If Len(sMissingFiles) > 0 Then
                CheckOtherOcx = sMissingFiles
            End If
        End Function

        ''' <summary>
        ''' Reads an environment variable through the ANSI API into a space-filled 255-character
        ''' buffer. It returns True only when the API reports a positive length, for example a
        ''' 10-character value gives lRet 10 and Left keeps those 10 characters. A zero result or a
        ''' raised error returns False.
        ''' </summary>
        Private Function GetEnvVariable(ByVal sName As Object, ByRef sValue As String) As Boolean
            On Error GoTo L0
            Dim lRet As Integer
            Dim sRet As String = Space(255), sEnv As String
            GetEnvVariable = True
            sValue = ""
            ' sName is typed Object, so this assignment converts it to a string before the API
            ' call.
            sEnv = sName
            lRet = GetEnvironmentVariable(sEnv, sRet, 255)
            If lRet > 0 Then
                sValue = Replace(Left(sRet, lRet), vbNullChar, "")
                Exit Function
            Else
                sValue = ""
                GetEnvVariable = False
                Exit Function
            End If
L0:
            Call WriteToLog(Err.Number, Err.Description, "mMain", "GetEnvVariable")
            GetEnvVariable = False
        End Function
        ''' <summary>
        ''' Fills strPath with the system Windows directory using the same 255-character buffer
        ''' approach as GetEnvVariable. strPath is only changed on the success and zero-length
        ''' paths, so after a raised error it keeps the caller's value.
        ''' </summary>
        Public Function GetSysWinDir(ByRef strPath As String) As Boolean
            On Error GoTo L0
            Dim lRet As Integer
            Dim sRet As String = Space(255)
            GetSysWinDir = True
            lRet = GetSystemWindowsDirectory(sRet, 255)
            If lRet > 0 Then
                strPath = Replace(Left(sRet, lRet), vbNullChar, "")
                Exit Function
            Else
                strPath = ""
                GetSysWinDir = False
                Exit Function
            End If
L0:
            Call WriteToLog(Err.Number, Err.Description, "mMain", "GetSysWinDir")
            GetSysWinDir = False
        End Function

        ''' <summary>
        ''' Verifies the ADO/ADOX/Jet stack end to end before use. It creates Test.mdb, opens it,
        ''' makes sure a test table exists, inserts one row, then closes and deletes the file. Any
        ''' failed step shows a critical message and ends the process with End, so nothing after it
        ''' runs. After the test, it checks the local databases through a new DataHandler and, for a
        ''' SQL back end, the SQL tables.
        ''' </summary>
        Public Sub CheckMDAC()
            On Error Resume Next

            ' These wildcards remove every .ldb, .ark and .mdb file in the path CurrentPath
            ' returns, not only the test file. Kill raises when nothing matches, which On Error
            ' Resume Next absorbs.
            Kill(CurrentPath("*.ldb", True))
            Kill(CurrentPath("*.ark", True))
            Kill(CurrentPath("*.mdb", True))

            Dim gCat As Object
            ' Clearing here discards any error left by the Kill calls, so the check below sees
            ' only CreateObject.
            Err.Clear()
            gCat = CreateObject("ADOX.Catalog")

            If Err.Number <> 0 Then
                MsgBox("Unable to create MDAC component." & vbCrLf & vbCrLf & Err.Description, MsgBoxStyle.Critical)
                End
            End If

            ' Create runs only when Test.mdb is absent; otherwise the existing file is reused for
            ' the test.
            If Not File.Exists(CurrentPath("Test.mdb", True)) Then
                gCat.Create("Provider=Microsoft.Jet.OLEDB.4.0" & ";Data Source =" & CurrentPath("Test.mdb", True))
            End If

            ' CreateObject succeeded to reach this point and left Err at 0, so a nonzero value
            ' here comes from Create.
            If Err.Number <> 0 Then
                MsgBox("Unable to create test database." & vbCrLf & vbCrLf & Err.Description, MsgBoxStyle.Critical)
                Kill(CurrentPath("test.mdb", True))
                gCat = Nothing
                End
            End If

            gCat = Nothing

            Dim gCon As Object
            gCon = CreateObject("ADODB.Connection")

            If Err.Number <> 0 Then MsgBox("Unable to create MDAC component." & vbCrLf & vbCrLf & Err.Description, MsgBoxStyle.Critical) : End

            ' Lets pending window messages be processed between the database steps.
            System.Windows.Forms.Application.DoEvents()

            If OpenConnection(gCon, CurrentPath("Test.mdb", True)) = False Then
                MsgBox("Unable to open the test database." & vbCrLf & vbCrLf & Err.Description, MsgBoxStyle.Critical)
                CloseConnection(gCon)
                Kill(CurrentPath("test.mdb", True))
                End
            End If

            Dim exists As Boolean = False

            ' A separate OleDb connection reads the provider's table schema to see whether [test
            ' table] already exists, so CREATE TABLE is skipped on a reused file that has it. The
            ' name comparison is exact and case-sensitive.
            Using connection As New OleDb.OleDbConnection( _
                       "Provider=Microsoft.Jet.OLEDB.4.0" & ";Data Source =" & CurrentPath("Test.mdb", True))
                connection.Open()

                ' Get schema information from the OLE DB provider about tables.
                Dim schemaTable As DataTable = connection.GetSchema("Tables")

                For Each row As DataRow In schemaTable.Rows
                    If "test table" = row.Field(Of String)("TABLE_NAME") Then
                        exists = True
                    End If
                Next row
            End Using

            System.Windows.Forms.Application.DoEvents()

            If exists = False Then
                ' In Jet DDL, text(12) limits field one to 12 characters and logical is the Yes/No
                ' type.
                gCon.Execute("Create table [test table] ([field one] text(12), [field two] integer, [field three] logical, [field four] Memo)")
            End If

            ' Err is not reset after the schema lookup, so an error raised while opening or
            ' reading the schema also reaches this test and ends the program with the table
            ' message.
            If Err.Number <> 0 Then
                MsgBox("Unable to create table." & vbCrLf & vbCrLf & Err.Description, MsgBoxStyle.Critical)
                CloseConnection(gCon)
                Kill(CurrentPath("test.mdb", True))
                End
            End If

            System.Windows.Forms.Application.DoEvents()

            ' Inserts one row whose four values match the four columns in order, proving write
            ' access through the provider.
            gCon.Execute("insert into [test table] values ('one', 2, true,'Test')")
            If Err.Number <> 0 Then
                MsgBox("Unable to insert data.", MsgBoxStyle.Critical)
                CloseConnection(gCon)
                Kill(CurrentPath("test.mdb", True))
                End
            End If

            CloseConnection(gCon)
            ' After a successful test the file is removed so no test database remains.
            Kill(CurrentPath("test.mdb", True))

            Err.Clear()

            Err.Clear()

            ' A failed DataHandler construction leaves Err set, which the next test turns into the
            ' missing-dependency message and End.
            Dim DH As DataHandler = New DataHandler

            If Err.Number <> 0 Then
                MsgBox("The dependency file, WelraTor.dll is missing", MsgBoxStyle.Critical, "ARKWE")
                End
            End If

            ' Err.Number is passed as the code for these progress entries; after the checks above
            ' it is 0.
            WriteToLog(Err.Number, "Assign Started", ModuleName, "CheckMDAC")
            ' GStr_Path is given the base path that CurrentPath returns for an empty name, before
            ' any CheckDb call.
            DH.GStr_Path = CurrentPath("", True)
            WriteToLog(Err.Number, "GStr_Path - " & DH.GStr_Path, ModuleName, "CheckMDAC")

            ' The local database checks always run. The SQL table checks below run in addition
            ' only for a SQL back end whose server, mode, user and password pass IsValidDBInputs.
            DH.CheckDb("DomainList")
            DH.CheckDb("Filter")
            DH.CheckDb("TempScheduleInfo")
            DH.CheckDb("EvalSettings")
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                ' The IIf expression passes True when the current mode is Windows authentication
                ' and False otherwise.
                If DomainTreeBuilder.IsValidDBInputs(ADConnectionManager.SQLServerName, IIf(ADConnectionManager.CurrentAuthMode = ADConnectionManager.AuthMode.WindowsAuth, True, False), ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword) Then
                    DH.CheckSQLDBTables("DomainList")
                    DH.CheckSQLDBTables("Filter")
                    DH.CheckSQLDBTables("TempScheduleInfo")
                    DH.CheckSQLDBTables("EvalSettings")
                End If
            End If
            DH = Nothing
        End Sub

        ''' <summary>
        ''' Prepares folders, shared objects and empty domain tables using the back-end choice
        ''' already held in ADConnectionManager. ConnectionManager and GObj_DataHandler are created
        ''' before any table work. The four ARKMain.lst tables are emptied before GetDomainList
        ''' fills the list, and for SQL the tables are checked and probed before the list is read. A
        ''' failed SQL probe exits at once, skipping printer enumeration, the local CheckDb calls
        ''' and the SQL table emptying.
        ''' </summary>
        Public Sub Initialize()
            ' With On Error Resume Next each step runs even after an earlier one failed; only the
            ' SQL probe result can stop the routine.
            On Error Resume Next

            Dim oConn As Object = Nothing
            Dim oRowlist As Object = Nothing

            'cheking export directory
            If Not Directory.Exists(CurrentPath("Export", True)) Then MkDir(CurrentPath("Export", True))

            'cheking settings directory
            If Not Directory.Exists(CurrentPath("Settings", True)) Then MkDir(CurrentPath("Settings", True))

            ' The shared AppConstants connection manager is replaced before the scan profile and
            ' table work below.
            AppConstants.gobjConnectionMGR = New ConnectionManager

            Call DomainTreeBuilder.CreateScanProfileFromFavorites()

            'Creating Instance of Record Generation dll

            GObj_DataHandler = New DataHandler


            'making data file blank
            DomainTreeBuilder.Zap("tblDomains", CurrentPath("ARKMain.lst", True), "")
            DomainTreeBuilder.Zap("tblServers", CurrentPath("ARKMain.lst", True), "")
            DomainTreeBuilder.Zap("tblADDomains", CurrentPath("ARKMain.lst", True), "")
            DomainTreeBuilder.Zap("tblADServers", CurrentPath("ARKMain.lst", True), "")

            ' SQL tables are checked before any SQL query runs; unlike InitializeForAppChanges,
            ' this list includes the Enumerator table.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                If DomainTreeBuilder.IsValidDBInputs(ADConnectionManager.SQLServerName, IIf(ADConnectionManager.CurrentAuthMode = ADConnectionManager.AuthMode.WindowsAuth, True, False), ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword) Then
                    GObj_DataHandler.CheckSQLDBTables("DomainList")
                    GObj_DataHandler.CheckSQLDBTables("Filter")
                    GObj_DataHandler.CheckSQLDBTables("TempScheduleInfo")
                    GObj_DataHandler.CheckSQLDBTables("EvalSettings")
                    GObj_DataHandler.CheckSQLDBTables("Enumerator")
                End If
            End If

            ' The refresh time is stamped before the list is rebuilt, even if the rebuild fails or
            ' exits early.
            DomainTreeBuilder.TreeLastRefreshed = Now
            ' For MDB the domain list is read straight into ARKMain.lst. For SQL it is read only
            ' after IsValidDBInputs passes and the probe query succeeds.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                ARKWECommon.Utilities.GetDomainList(CurrentPath("ARKMain.lst", True))
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                If DomainTreeBuilder.IsValidDBInputs(ADConnectionManager.SQLServerName, IIf(ADConnectionManager.CurrentAuthMode = ADConnectionManager.AuthMode.WindowsAuth, True, False), ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword) Then
                    GObj_DataHandler.CheckSQLDBTables("DomainList")
                    ' The where 1=2 condition returns no rows, so the query only checks that the
                    ' bracketed table, the GetSQLTablesName prefix followed by MainDBtblDomains,
                    ' can be queried in the database GetSQLDBName names.
                    If Not DomainTreeBuilder.GetSQLRecordSet(oConn, oRowlist, ADConnectionManager.GetSQLDBName(), "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains] where 1=2") Then
                        'Failed to retrieve the SQL table info. So we are exiting
                        Exit Sub
                    End If
                    ARKWECommon.Utilities.GetDomainList(CurrentPath("ARKMain.lst", True))
                End If
            End If
            Call HasPrinter()

            GObj_DataHandler.GStr_Path = CurrentPath("", True)

            '
            ' FIND DESIRED RDBMS FILE
            '
            GObj_DataHandler.CheckDb("Filter")
            GObj_DataHandler.CheckDb("DomainList")
            GObj_DataHandler.CheckDb("Enumerator")
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                If DomainTreeBuilder.IsValidDBInputs(ADConnectionManager.SQLServerName, IIf(ADConnectionManager.CurrentAuthMode = ADConnectionManager.AuthMode.WindowsAuth, True, False), ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword) Then
                    ' These run after GetDomainList, so the four prefixed SQL main tables are
                    ' emptied as the last step of the routine.
                    DomainTreeBuilder.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]", ADConnectionManager.GetSQLDBName(), "")
                    DomainTreeBuilder.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]", ADConnectionManager.GetSQLDBName(), "")
                    DomainTreeBuilder.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADDomains]", ADConnectionManager.GetSQLDBName(), "")
                    DomainTreeBuilder.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers]", ADConnectionManager.GetSQLDBName(), "")
                End If
            End If
        End Sub
        ''' <summary>
        ''' Enumerates PrinterSettings.InstalledPrinters without using any entry and returns
        ''' nothing; On Error Resume Next keeps an enumeration failure from reaching the caller.
        ''' </summary>
        Public Sub HasPrinter()
            On Error Resume Next
            Dim objPrinter As Object
            Dim Printer As PrinterSettings.StringCollection

            Printer = PrinterSettings.InstalledPrinters
            For Each objPrinter In Printer
            Next
        End Sub
        ''' <summary>
        ''' Opens ARKWEErrorLog.Log in Append mode. Only when the file did not exist before, it
        ''' writes a header with the computer name and the operating system reported by
        ''' GObj_DataHandler.GetOs.
        ''' </summary>
        Public Sub InitLog()
            On Error Resume Next
            Dim bNewLogFile As Boolean
            Dim iNum As Short = FreeFile()
            'Open file
            bNewLogFile = Len(Dir$(CurrentPath("ARKWEErrorLog.Log", True))) = 0
            FileOpen(iNum, CurrentPath("ARKWEErrorLog.Log", True), OpenMode.Append)
            If bNewLogFile Then
                PrintLine(iNum, Space(24) & "Admin Report Kit for Windows Enterprise v9.0" & Space(1) & "Error Log")
                PrintLine(iNum, "-----------------------------------------------------------------------------------------------------------")
                PrintLine(iNum, "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved.")
                PrintLine(iNum, "-----------------------------------------------------------------------------------------------------------")
                PrintLine(iNum, "Current Server   : " & Environ("COMPUTERNAME"))
                ' Depends on the shared GObj_DataHandler, which the field initializer creates when
                ' the module loads.
                PrintLine(iNum, "Operating System : " & GObj_DataHandler.GetOs(Environ("COMPUTERNAME")))
                PrintLine(iNum, "-----------------------------------------------------------------------------------------------------------")
            End If
            FileClose(iNum)
        End Sub

        ''' <summary>
        ''' Loads saved domain connection profiles from an XML file into
        ''' ADConnectionManager.ConnectionTable. A missing file or a file with no tables leaves the
        ''' current table untouched. Otherwise the Profile Details table replaces it, Domain Name
        ''' becomes its primary key when that column exists, and each row whose Is LogonContext or
        ''' Is Credential Saved value is false is marked Not Connected. Any exception, such as a
        ''' missing flag column or a value CBool cannot convert, is logged under
        ''' LoadExistingConnection.
        ''' </summary>
        Public Sub ReadExistingConnection(ByVal strFilePath As String)
            Dim onnectionTable As DataSet = New DataSet("CONNECTIONPROFILE")
            Dim foundRows As DataRow()
            Dim bIsLogonContext As Boolean
            Dim blnCred As Boolean
            Dim foundRow As DataRow
            Dim ex As Exception

            Try
                If (IO.File.Exists(strFilePath) = False) Then
                    Exit Sub
                End If

                onnectionTable.ReadXml(strFilePath)

                If (onnectionTable.Tables.Count <= 0) Then
                    Exit Sub
                End If

                If onnectionTable.Tables.Count > 0 Then
                    ' If the file has no Profile Details table, this assigns Nothing. The next
                    ' line then raises, which is caught and logged, and ConnectionTable stays
                    ' Nothing.
                    ADConnectionManager.ConnectionTable = onnectionTable.Tables("Profile Details")
                    If ADConnectionManager.ConnectionTable.Columns.Contains("Domain Name") Then
                        ' Setting the key raises if two rows share a domain name, and that error
                        ' is caught and logged with the table already replaced.
                        ADConnectionManager.ConnectionTable.PrimaryKey = New DataColumn() {ADConnectionManager.ConnectionTable.Columns("Domain Name")}
                    End If
                    For Each foundRow In ADConnectionManager.ConnectionTable.Rows
                        bIsLogonContext = CBool(foundRow("Is LogonContext"))
                        blnCred = CBool(foundRow("Is Credential Saved"))
                        ' Only rows with both flags true keep their saved status. For example, a
                        ' row with Is LogonContext true and Is Credential Saved false becomes Not
                        ' Connected.
                        If (bIsLogonContext = False) Or (blnCred = False) Then
                            foundRow("Connection Status") = "Not Connected"
                        End If
                    Next
                End If

                If ADConnectionManager.ConnectionTable.Rows.Count <= 0 Then
                    Exit Sub


                Else

                    Exit Sub
                End If
            Catch ex
                WriteToLog(Err.Number, Err.Description, "ARKWE-Main", "LoadExistingConnection")
            Finally
                foundRows = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Writes ConnectionTable back to the XML file only when the file already exists, so it
        ''' never creates the file. Errors, including a Nothing table, are logged under
        ''' WriteExistingConnection.
        ''' </summary>
        Public Sub WriteExistingConnection(ByVal strFilePath As String)
            Try
                If (IO.File.Exists(strFilePath) = False) Then
                    Exit Sub
                End If
                ADConnectionManager.ConnectionTable.WriteXml(strFilePath)
            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, "ARKWE-Main", "WriteExistingConnection")
            End Try
        End Sub

        ''' <summary>
        ''' Applies the same loading rules as ReadExistingConnection to
        ''' ADConnectionManager.ForestConnectionTable, with DC Name as the primary key; errors are
        ''' logged under this routine's own name.
        ''' </summary>
        Public Sub ReadExistingForestConnection(ByVal strFilePath As String)
            Dim onnectionTable As DataSet = New DataSet("FORESTPROFILE")
            Dim foundRows As DataRow()
            Dim bIsLogonContext As Boolean
            Dim blnCred As Boolean
            Dim foundRow As DataRow
            Dim ex As Exception

            Try
                If (IO.File.Exists(strFilePath) = False) Then
                    Exit Sub
                End If

                onnectionTable.ReadXml(strFilePath)

                If (onnectionTable.Tables.Count <= 0) Then
                    Exit Sub
                End If

                If onnectionTable.Tables.Count > 0 Then
                    ADConnectionManager.ForestConnectionTable = onnectionTable.Tables("Profile Details")
                    If ADConnectionManager.ForestConnectionTable.Columns.Contains("DC Name") Then
                        ADConnectionManager.ForestConnectionTable.PrimaryKey = New DataColumn() {ADConnectionManager.ForestConnectionTable.Columns("DC Name")}
                    End If
                    For Each foundRow In ADConnectionManager.ForestConnectionTable.Rows
                        bIsLogonContext = CBool(foundRow("Is LogonContext"))
                        blnCred = CBool(foundRow("Is Credential Saved"))
                        If (bIsLogonContext = False) Or (blnCred = False) Then
                            foundRow("Connection Status") = "Not Connected"
                        End If
                    Next
                End If

                If ADConnectionManager.ForestConnectionTable.Rows.Count <= 0 Then
                    Exit Sub


                Else

                    Exit Sub
                End If
            Catch ex
                WriteToLog(Err.Number, Err.Description, "ARKWE-Main", "ReadExistingForestConnection")
            Finally
                foundRows = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Counterpart of WriteExistingConnection for the forest table; it also only overwrites a
        ''' file that already exists.
        ''' </summary>
        Public Sub WriteExistingForestConnection(ByVal strFilePath As String)
            Try
                If (IO.File.Exists(strFilePath) = False) Then
                    Exit Sub
                End If
                ADConnectionManager.ForestConnectionTable.WriteXml(strFilePath)
            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, "ARKWE-Main", "WriteExistingForestConnection")
            End Try
        End Sub

        ''' <summary>
        ''' Reads SQL Server settings from the first table in the XML file by column position:
        ''' column 0 is the server name, column 1 the user name and column 2 the authentication
        ''' flag. A flag equal to true in any letter case selects SQL authentication, and any other
        ''' value selects Windows authentication. Rows are applied in turn, so with several rows the
        ''' last one wins.
        ''' </summary>
        Public Sub ReadExistingSettingsInfo(ByVal strFilePath As String)
            Dim settingTable As DataSet = New DataSet("SQLServerPROFILE")
            Dim foundRows As DataRow()
            Dim foundRow As DataRow
            Dim ex As Exception

            Try
                If (IO.File.Exists(strFilePath) = False) Then
                    Exit Sub
                End If

                settingTable.ReadXml(strFilePath)

                If (settingTable.Tables.Count <= 0) Then
                    Exit Sub
                End If

                If settingTable.Tables.Count > 0 Then
                    Dim tblSetting As DataTable
                    tblSetting = settingTable.Tables(0)
                    If (tblSetting Is Nothing) Then
                        Exit Sub
                    End If
                    For Each foundRow In tblSetting.Rows
                        ADConnectionManager.SQLServerName = foundRow(0).ToString()
                        If String.Equals(foundRow(2), "true", StringComparison.InvariantCultureIgnoreCase) = True Then
                            ADConnectionManager.CurrentAuthMode = ADConnectionManager.AuthMode.SQLAuth
                        Else
                            ADConnectionManager.CurrentAuthMode = ADConnectionManager.AuthMode.WindowsAuth
                        End If
                        ADConnectionManager.SQLServerUserName = foundRow(1).ToString()
                    Next
                End If
                Exit Sub
            Catch ex
                WriteToLog(Err.Number, Err.Description, "ARKWE-Main", "ReadExistingSettingsInfo")
            Finally
                foundRows = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Returns the DATABASE value of the first Database Details row that passes the filter
        ''' built with mGlob.Quotes. It copies that row's Iswindows, SQLServerName and
        ''' SQLServerUserName into the ByRef arguments. With more than five columns, IsMUltipleDb
        ''' comes from IsSingleDatabaseSupported; with five or fewer it is set True. A missing file,
        ''' no tables or an exception returns an empty string, with the ByRef values keeping
        ''' whatever was assigned before that point.
        ''' </summary>
        Public Function FindDatabase(ByVal FilePath As String, ByRef blnIsWindows As Boolean, ByRef strSQLServerName As String, ByRef strSQlServerUserName As String, ByRef IsMUltipleDb As Boolean) As String
            Dim DBFile As String = String.Empty
            Dim DataBaseDetails As New DataSet("DATABASEPROFILE")
            Dim DRows As DataRow()
            Try
                If (IO.File.Exists(FilePath) = False) Then
                    Exit Try
                End If
                DataBaseDetails.ReadXml(FilePath)

                If (DataBaseDetails.Tables.Count <= 0) Then
                    Exit Try
                End If
                DRows = DataBaseDetails.Tables("Database Details").Select("[DATABASE]<>" + mGlob.Quotes(""))
                For Each DRow As DataRow In DRows
                    DBFile = DRow.Item("DATABASE").ToString
                    ' Option Strict Off converts the column text to Boolean, so text that is
                    ' neither a Boolean word nor a number raises and is logged.
                    blnIsWindows = DRow.Item("Iswindows").ToString
                    strSQLServerName = DRow.Item("SQLServerName").ToString
                    strSQlServerUserName = DRow.Item("SQLServerUserName").ToString
                    If (DataBaseDetails.Tables("Database Details").Columns.Count > 5) Then
                        IsMUltipleDb = DRow.Item("IsSingleDatabaseSupported").ToString
                    Else
                        IsMUltipleDb = True
                    End If
                    ' Exit Try after the first row means any later qualifying rows are ignored.
                    Exit Try
                Next
            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, "ARKWE-mMain", "FindDatabase")
            End Try
            Return DBFile
        End Function

        ''' <summary>
        ''' Reads EnumMode from the first qualifying row of the same Database Details table
        ''' FindDatabase uses. It returns True only when such a row exists and its EnumMode converts
        ''' with CInt. A missing file, no tables, no qualifying row or a conversion error returns
        ''' False, and EnumMode then keeps the caller's value.
        ''' </summary>
        Public Function FindEnumMode(ByVal FilePath As String, ByRef EnumMode As Integer) As Boolean
            Dim DBFile As String = String.Empty
            Dim DataBaseDetails As New DataSet("DATABASEPROFILE")
            Dim bResult As Boolean = False
            Try
                If (IO.File.Exists(FilePath) = False) Then
                    Exit Try
                End If
                DataBaseDetails.ReadXml(FilePath)

                If (DataBaseDetails.Tables.Count <= 0) Then
                    Exit Try
                End If
                Dim DRows As DataRow() = DataBaseDetails.Tables("Database Details").Select("[DATABASE]<>" + mGlob.Quotes(""))
                For Each DRow As DataRow In DRows
                    DBFile = DRow.Item("DATABASE").ToString
                    EnumMode = CInt(DRow.Item("EnumMode"))
                    bResult = True
                    Exit Try
                Next
            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, "ARKWE-mMain", "FindEnumMode")
            End Try
            Return bResult
        End Function

        ''' <summary>
        ''' Reinitializes the session from the saved settings. It makes sure SQLServerDetails.xml
        ''' exists and derives the back end, database creation mode and authentication from it. It
        ''' then repeats the Initialize sequence with extra local CheckDb calls and finally reloads
        ''' the saved domain connections. The settings must be applied first because every SQL
        ''' branch below depends on BackEndDatabase and IsValidDBInputs.
        ''' </summary>
        Public Sub InitializeForAppChanges()
            On Error Resume Next

            Dim oConn As Object = Nothing
            Dim oRowlist As Object = Nothing

            'cheking export directory
            If Not Directory.Exists(CurrentPath("Export", True)) Then MkDir(CurrentPath("Export", True))

            'cheking settings directory
            If Not Directory.Exists(CurrentPath("Settings", True)) Then MkDir(CurrentPath("Settings", True))

            ' When the settings file is absent, a default one for the MDB back end is written and
            ' IsFirstTimeLoad is set, so FindDatabase below has a file to read.
            If Not File.Exists(Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml")) Then
                mGlob.CheckandCreateDatabaseSettings(Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml"), "MDB", False, "", "", ADConnectionManager.EnumerationMode, False)
                DomainTreeBuilder.IsFirstTimeLoad = True
            End If

            Dim bIsSingleDb As Boolean = False
            Dim bIsSQLCeateDatab As Boolean = False

            ' FindDatabase fills SQLServerName and SQLServerUserName directly. Its Iswindows value
            ' lands in bIsSingleDb, and its IsSingleDatabaseSupported value, or True for a file of
            ' five columns or fewer, lands in bIsSQLCeateDatab.
            Dim stBackEndType As String = FindDatabase(Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml"), bIsSingleDb, ADConnectionManager.SQLServerName, ADConnectionManager.SQLServerUserName, bIsSQLCeateDatab)
            ' Only the exact text MDB selects the MDB back end; any other value, including an
            ' empty result from FindDatabase, selects SQL.
            Select Case stBackEndType
                Case "MDB"
                    ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB
                Case Else
                    ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL
            End Select

            If (bIsSQLCeateDatab = True) Then
                ADConnectionManager.SQLDatabaseCreation = SQLDatabaseCreation.MultipleDB
            Else
                ADConnectionManager.SQLDatabaseCreation = SQLDatabaseCreation.SingleDB
            End If

            ' A false bIsSingleDb selects SQL authentication and fetches the stored password for
            ' the saved user name. A true value selects Windows authentication and leaves the
            ' password as it was.
            If (bIsSingleDb = False) Then
                ADConnectionManager.CurrentAuthMode = ADConnectionManager.AuthMode.SQLAuth
                ADConnectionManager.SQLServerUserPassword = ProfileManagment.GetPasswordForProfile(ADConnectionManager.SQLServerUserName)
            Else
                ADConnectionManager.CurrentAuthMode = ADConnectionManager.AuthMode.WindowsAuth
            End If

            'If SQL base is current base then
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                If (bIsSingleDb = False) Then
                    ' For a SQL back end with SQL authentication, a missing server name, user name
                    ' or password marks the load as first time.
                    If (String.IsNullOrEmpty(ADConnectionManager.SQLServerName) = True Or String.IsNullOrEmpty(ADConnectionManager.SQLServerUserName) = True Or String.IsNullOrEmpty(ADConnectionManager.SQLServerUserPassword) = True) Then
                        DomainTreeBuilder.IsFirstTimeLoad = True
                    End If
                End If
            End If


            ' CheckEval runs with False before any domain data or tables are touched.
            CheckEval(False)
            Call DomainTreeBuilder.CreateScanProfileFromFavorites()

            'Creating Instance of Record Generation dll

            GObj_DataHandler = New DataHandler


            'making data file blank
            DomainTreeBuilder.Zap("tblDomains", CurrentPath("ARKMain.lst", True), "")
            DomainTreeBuilder.Zap("tblServers", CurrentPath("ARKMain.lst", True), "")
            DomainTreeBuilder.Zap("tblADDomains", CurrentPath("ARKMain.lst", True), "")
            DomainTreeBuilder.Zap("tblADServers", CurrentPath("ARKMain.lst", True), "")

            ' Unlike Initialize, this SQL check list does not include Enumerator, which is checked
            ' only through CheckDb further down.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                If DomainTreeBuilder.IsValidDBInputs(ADConnectionManager.SQLServerName, IIf(ADConnectionManager.CurrentAuthMode = ADConnectionManager.AuthMode.WindowsAuth, True, False), ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword) Then
                    GObj_DataHandler.CheckSQLDBTables("DomainList")
                    GObj_DataHandler.CheckSQLDBTables("Filter")
                    GObj_DataHandler.CheckSQLDBTables("TempScheduleInfo")
                    GObj_DataHandler.CheckSQLDBTables("EvalSettings")
                End If
            End If

            DomainTreeBuilder.TreeLastRefreshed = Now
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                ARKWECommon.Utilities.GetDomainList(CurrentPath("ARKMain.lst", True))
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                If DomainTreeBuilder.IsValidDBInputs(ADConnectionManager.SQLServerName, IIf(ADConnectionManager.CurrentAuthMode = ADConnectionManager.AuthMode.WindowsAuth, True, False), ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword) Then
                    GObj_DataHandler.CheckSQLDBTables("DomainList")
                    If Not DomainTreeBuilder.GetSQLRecordSet(oConn, oRowlist, ADConnectionManager.GetSQLDBName(), "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains] where 1=2") Then
                        'Failed to retrieve the SQL table info. So we are exiting
                        Exit Sub
                    End If
                    ARKWECommon.Utilities.GetDomainList(CurrentPath("ARKMain.lst", True))
                End If
            End If
            Call HasPrinter()

            GObj_DataHandler.GStr_Path = CurrentPath("", True)

            '
            ' FIND DESIRED RDBMS FILE
            '
            GObj_DataHandler.CheckDb("Filter")
            ' Compared with Initialize, this also checks the Schedule, TempScheduleInfo and
            ' Reports databases.
            GObj_DataHandler.CheckDb("DomainList")
            GObj_DataHandler.CheckDb("Schedule")
            GObj_DataHandler.CheckDb("Enumerator")
            GObj_DataHandler.CheckDb("TempScheduleInfo")
            GObj_DataHandler.CheckDb("Reports")

            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                If DomainTreeBuilder.IsValidDBInputs(ADConnectionManager.SQLServerName, IIf(ADConnectionManager.CurrentAuthMode = ADConnectionManager.AuthMode.WindowsAuth, True, False), ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword) Then
                    'zapping datas in SQL tables
                    DomainTreeBuilder.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]", ADConnectionManager.GetSQLDBName(), "")
                    DomainTreeBuilder.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]", ADConnectionManager.GetSQLDBName(), "")
                    DomainTreeBuilder.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADDomains]", ADConnectionManager.GetSQLDBName(), "")
                    DomainTreeBuilder.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers]", ADConnectionManager.GetSQLDBName(), "")
                End If
            End If

            ' Saved domain connections are loaded last, so an early exit on a failed SQL probe
            ' skips this step as well.
            ReadExistingConnection(Path.Combine(CurrentPath("Settings", True), "ConnectionDetails.xml"))

        End Sub
    End Module
End Namespace
