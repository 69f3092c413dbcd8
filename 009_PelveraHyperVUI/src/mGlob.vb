' Module of shared globals and helpers for the Hyper-V UI: Win32 declarations, report controls,
' data handlers, a COM component check, database-profile XML readers and readers for stored
' property settings. FindDatabase and FindEnumMode read the first selected row of the "Database
' Details" table from a profile XML file and return its values through ByRef arguments.
' GetConfigPaneSetting and GetStartupWizardSetting read name/value rows from
' tblCustomPropertySettings. They pick the ADODB path or the Ex helper path from
' ADConnectionManager.BackEndDatabase, and take database and table names from GObj_DataHandler.
' DomainProfileName and SelectedDomain hold the current selections for the rest of the program.
Imports System.IO
Imports Hyper_V_Suite_Common
Partial Public Module mGlob


#Region "APIs"

    ''' <summary>
    ''' Window, caret and folder-browse calls take handles and pointers as Integer. The two
    ''' SendMessage declarations differ only in the lParam type, so VB picks the overload from the
    ''' type of the argument passed.
    ''' </summary>
    Private Declare Function SHAppBarMessage Lib "shell32.dll" (ByVal dwMessage As Integer, ByRef pData As APPBARDATA) As Integer
    Declare Function SHBrowseForFolder Lib "shell32" (ByRef lpbi As BrowseInfo) As Integer
    Declare Sub CoTaskMemFree Lib "ole32.dll" (ByVal hMem As Integer)
    Declare Function SHGetPathFromIDList Lib "shell32" (ByVal pidList As Integer, ByVal lpBuffer As String) As Integer
    Declare Function LockWindowUpdate Lib "user32" (ByVal hwndLock As Integer) As Integer
    Declare Function SetParent Lib "user32" (ByVal hWndChild As Integer, ByVal hWndNewParent As Integer) As Integer
    Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As String) As Integer
    Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As Long) As Integer
    Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer) As Integer
    Declare Function EnableWindow Lib "user32" (ByVal hwnd As Integer, ByVal fEnable As Integer) As Integer
    Declare Function ReleaseCapture Lib "user32" () As Integer
    Declare Function HideCaret Lib "user32" (ByVal hwnd As Integer) As Integer
    Declare Function ShowCaret Lib "user32" (ByVal hwnd As Integer) As Integer
    Public Declare Function SetWindowLong Lib "user32.dll" Alias "SetWindowLongA" (ByVal hWnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
#End Region

#Region "Members"

    Public gblnSortColumn2 As Boolean
#End Region

    ''' <summary>
    ''' Module name passed to WriteToLog, so each logged error carries this source tag.
    ''' </summary>
    Private Const bcl = "ARKWEHyperV-mMain"
    Dim mstrDomainProfileName As String = String.Empty

    ''' <summary>
    ''' Shared report controls that other code assigns or fills; ReportTreeView is created here,
    ''' while the two tab controls start as Nothing.
    ''' </summary>
    Public ReportTab As System.Windows.Controls.TabControl
    Public Selected_Tab As System.Windows.Controls.TabControl
    Public ReportTreeView As New System.Windows.Controls.TreeView

    ''' <summary>
    ''' Fixed queries that return every domain row and every server row.
    ''' </summary>
    Public Const HYPERV_MDB_DOMAIN_QUERY As String = "Select * from [tblDomains]"
    Public Const HYPERV_MDB_COMPUTER_QUERY As String = "Select * from [tblServers]"

    ''' <summary>
    ''' Shared data handlers; the settings readers below ask GObj_DataHandler for the "Filter"
    ''' database name and table resource name.
    ''' </summary>
    Public GObj_DataHandler As New Hyper_V_Suite_Reporter_Analyzer.DataHandler
    Public GObj_Monitor_DataHandler As New Hyper_V_Suite_Monitor_Analyzer.DataHandler

    Public IsFirstTimeLoad As Boolean = False

    ''' <summary>
    ''' Backing field and property for the current domain profile name; no checks are made on set.
    ''' </summary>
    Public Property DomainProfileName() As String
        Get
            Return mstrDomainProfileName
        End Get
        Set(ByVal value As String)
            mstrDomainProfileName = value
        End Set
    End Property
    Dim mstrSelectedDomain As String = String.Empty
    ''' <summary>
    ''' Currently selected domain, empty until something sets it.
    ''' </summary>
    Public Property SelectedDomain() As String
        Get
            Return mstrSelectedDomain
        End Get
        Set(ByVal value As String)
            mstrSelectedDomain = value
        End Set
    End Property


    ''' <summary>
    ''' Tries to create each listed COM ProgID and reports the ones that fail. Returns True only
    ''' when every object was created. Otherwise it appends the message to the log file and shows it
    ''' in a message box.
    ''' </summary>
    Public Function CheckRequiredDlls() As Boolean
        ' With Resume Next, a failing CreateObject sets Err instead of throwing, so the loop goes
        ' on through the whole list.
        On Error Resume Next

        Dim i As Short
        Dim DllObj

        Dim dllList
        dllList = New Object() {"ADODB.Connection", "ADOX.Catalog", "ADODB.Recordset", "HyperVSuiteAuditorRPT.ARKStandardReports", "HyperVSuiteSupport.ARKInfo", "HyperVDomainScannerHelper.ScanProfileHelper"}
        Dim GblnAllDll As Boolean
        Dim GstrDllMsg As String
        GblnAllDll = True
        ' The message starts with the current timestamp and a header line; one line is added per
        ' failing ProgID.
        GstrDllMsg = "Date: " & Now & vbCrLf _
                & "The following dll(s)/ocx(s) not found/not registered properly" & vbCrLf & vbCrLf
        For i = 0 To UBound(dllList)
            ' Clearing Err first keeps the previous entry's failure from marking this one as
            ' failed.
            Err.Clear()
            DllObj = CreateObject(dllList(i))
            If Err.Number Then
                GblnAllDll = False
                If dllList(i) <> "VSSUserCtrl.VSSProgBar" Then
                    ' Left with InStr keeps the ProgID up to and including the first dot, so
                    ' "ADODB.Connection" is written as "ADODB.dll", followed by the error number
                    ' in hex.
                    GstrDllMsg = GstrDllMsg & Left(dllList(i), InStr(dllList(i), ".")) & "dll - " & Hex(Err.Number) & " - " & Err.Description & vbCrLf
                Else
                    GstrDllMsg = GstrDllMsg & Left(dllList(i), InStr(dllList(i), ".")) & "OCX - " & Err.Number & " - " & Err.Description & vbCrLf
                End If
            End If
            DllObj = Nothing
        Next

        If GblnAllDll = False Then
            ' FreeFile gives an unused file number; the log is opened in Append mode so earlier
            ' entries are kept.
            Dim fn As Short = FreeFile()
            FileOpen(fn, CurrentPath("ARKWEHyperVErrorLog.Log", True), OpenMode.Append)
            PrintLine(fn, GstrDllMsg)
            FileClose(fn)
            MsgBox((GstrDllMsg), MsgBoxStyle.OkOnly, "ARKWEHyper-V - Error")
        End If
        Return GblnAllDll

    End Function

    ''' <summary>
    ''' Reads a database profile XML file and returns the DATABASE value of the first row the filter
    ''' selects. It also fills the Windows-auth flag, SQL server name, SQL user name and the
    ''' multiple-database flag. Returns an empty string when the file is missing, has no tables or
    ''' no row matches; the ByRef values are then left as they came in.
    ''' </summary>
    Public Function FindDatabase(ByVal FilePath As String, ByRef blnIsWindows As Boolean, ByRef strSQLServerName As String, ByRef strSQlServerUserName As String, ByRef IsMUltipleDb As Boolean) As String

        Dim strDatabaseName As String
        strDatabaseName = String.Empty

        Dim objDataSet As New DataSet("DATABASEPROFILE")


        Try
            If File.Exists(FilePath) = False Then
                Exit Try
            End If

            objDataSet.ReadXml(FilePath)

            If objDataSet.Tables.Count <= 0 Then
                Exit Try
            End If

            Dim DbRow() As DataRow
            ' Rows whose DATABASE column matches the Quotes("") literal are filtered out; only the
            ' first remaining row is used.
            DbRow = objDataSet.Tables("Database Details").Select("[DATABASE]<>" & Quotes(""))
            Dim objRow As DataRow
            For Each objRow In DbRow
                strDatabaseName = objRow("DATABASE").ToString
                ' The column text is converted to Boolean on assignment, so the XML must hold a
                ' value VB can convert.
                blnIsWindows = objRow("Iswindows").ToString
                strSQLServerName = objRow("SQLServerName").ToString
                strSQlServerUserName = objRow("SQLServerUserName").ToString
                ' Profiles with more than five columns carry IsSingleDatabaseSupported, whose
                ' value goes to IsMUltipleDb; older five-column profiles default it to True.
                If objDataSet.Tables("Database Details").Columns.Count > 5 Then
                    IsMUltipleDb = objRow("IsSingleDatabaseSupported").ToString
                Else
                    IsMUltipleDb = True
                End If

                Exit For
            Next

        Catch ex As Exception
            ' Any exception, such as a missing "Database Details" table, is logged and an empty
            ' name is returned.
            WriteToLog(Err.Number, Err.Description, bcl, "FindDatabase")
        End Try
        Return strDatabaseName
    End Function

    ''' <summary>
    ''' Reads EnumMode from the first selected row of the same profile layout. Returns True only
    ''' when such a row was read; EnumMode keeps its input value otherwise.
    ''' </summary>
    Public Function FindEnumMode(ByVal FilePath As String, ByRef EnumMode As Integer) As Boolean

        Dim strDatabaseName As String
        strDatabaseName = String.Empty

        Dim objDataSet As New DataSet("DATABASEPROFILE")
        FindEnumMode = False

        Try
            ' Exit Function inside Try returns the False set above without reaching the loop.
            If File.Exists(FilePath) = False Then
                Exit Function
            End If

            objDataSet.ReadXml(FilePath)

            If objDataSet.Tables.Count <= 0 Then
                Exit Function
            End If

            Dim DbRow() As DataRow
            DbRow = objDataSet.Tables("Database Details").Select("[DATABASE]<>" & Quotes(""))
            Dim objRow As DataRow
            For Each objRow In DbRow
                strDatabaseName = objRow("DATABASE").ToString
                ' Only the first matching row is read; Exit For stops after it.
                EnumMode = objRow("EnumMode")
                FindEnumMode = True
                Exit For
            Next

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, bcl, "FindEnumMode")
        End Try
        Return FindEnumMode

    End Function

    ''' <summary>
    ''' Checks connection inputs. A server name is always needed, and SQL authentication also needs
    ''' a user name and password. For example, ("SRV", False, "sa", "") returns False, while ("SRV",
    ''' True, "", "") returns True.
    ''' </summary>
    Public Function IsValidDBInputs(ByVal Servername As String, ByVal IsWindows As Boolean, ByVal Username As String, ByVal password As String)
        Dim blnIsValid As Boolean = False

        Try

            If String.IsNullOrEmpty(Servername) Then
                Exit Try
            End If
            If IsWindows = False Then
                If String.IsNullOrEmpty(Username) Then
                    Exit Try
                End If
                If String.IsNullOrEmpty(password) Then
                    Exit Try
                End If
                blnIsValid = True
            Else
                blnIsValid = True
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, bcl, "IsValidDBInputs")
        End Try
        Return blnIsValid
    End Function

    ''' <summary>
    ''' Reads ShowConfigPane into strShowActionPane and the value stored under EnumMode into
    ''' strAutoHideMode. Returns True once at least one settings row is read; it returns False when
    ''' the connection or query fails or an exception occurs.
    ''' </summary>
    Public Function GetConfigPaneSetting(Optional ByRef strShowActionPane As String = "", Optional ByRef strAutoHideMode As String = "") As Boolean

        Dim ConnectionObject As Object = Nothing
        Dim RecordSetObject As Object = Nothing
        Dim ExecReturn As Boolean = False
        Dim PropertyName As Object

        GetConfigPaneSetting = False

        Try
            Dim ConOpen As Boolean = False

            ' BackEndDatabase 0 uses locally created ADODB objects and the file database name. Any
            ' other value uses the Ex helpers with the single SQL database name.
            If ADConnectionManager.BackEndDatabase = 0 Then
                ConnectionObject = CreateObject("ADODB.Connection")
                RecordSetObject = CreateObject("ADODB.Recordset")
                ConOpen = mGloblive.OpenConnection(ConnectionObject, GObj_DataHandler.DbName("Filter"))
            Else
                ConOpen = OpenDBConnectionEx(ConnectionObject, GObj_DataHandler.SingleSQLDbName("Filter"))
            End If

            If ConOpen Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ExecReturn = OpenRecordSet(RecordSetObject, "Select * from tblCustomPropertySettings", ConnectionObject, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
                Else
                    ' On the SQL path, the table name is prefixed with the SQL table name and the
                    ' "Filter" resource name from the data handler.
                    ExecReturn = OpenRecordsetEx(ConnectionObject, RecordSetObject, "Select * from [" & ADConnectionManager.GetSQLTablesName & GObj_DataHandler.GetTableResName("Filter") & "tblCustomPropertySettings]")
                End If

                If ExecReturn Then
                    ' Every row is scanned, so if a property name appears more than once, the last
                    ' row's value wins.
                    While Not RecordSetObject.EOF
                        PropertyName = RecordSetObject("Property Name").Value
                        If PropertyName = "ShowConfigPane" Then
                            strShowActionPane = RecordSetObject("Property Value").Value
                        ElseIf PropertyName = "EnumMode" Then
                            strAutoHideMode = RecordSetObject("Property Value").Value
                        End If

                        RecordSetObject.MoveNext()
                        GetConfigPaneSetting = True
                    End While

                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(RecordSetObject, True)
                    Else
                        CloseRecordsetEx(RecordSetObject)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(ConnectionObject)
                Else
                    CloseDBConnectionEx(ConnectionObject)
                End If
            End If
        Catch ex As Exception
            GetConfigPaneSetting = False
        Finally
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(RecordSetObject, True)
            Else
                CloseRecordsetEx(RecordSetObject)
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(ConnectionObject)
            Else
                CloseDBConnectionEx(ConnectionObject)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same connection and scan pattern as GetConfigPaneSetting, but only the "Startup" property is
    ''' copied, into strShowActionPane. The result is True once any settings row was read.
    ''' </summary>
    Public Function GetStartupWizardSetting(Optional ByRef strShowActionPane As String = "", Optional ByRef strAutoHideMode As String = "") As Boolean

        Dim ConnectionObject As Object = Nothing
        Dim RecordSetObject As Object = Nothing
        Dim ExecReturn As Boolean = False
        Dim PropertyName As Object

        GetStartupWizardSetting = False

        Try

            Dim ConOpen As Boolean = False

            If ADConnectionManager.BackEndDatabase = 0 Then
                ConnectionObject = CreateObject("ADODB.Connection")
                RecordSetObject = CreateObject("ADODB.Recordset")
                ConOpen = mGloblive.OpenConnection(ConnectionObject, GObj_DataHandler.DbName("Filter"))
            Else
                ConOpen = OpenDBConnectionEx(ConnectionObject, GObj_DataHandler.SingleSQLDbName("Filter"))
            End If

            If ConOpen Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ExecReturn = OpenRecordSet(RecordSetObject, "Select * from tblCustomPropertySettings", ConnectionObject, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
                Else
                    ExecReturn = OpenRecordsetEx(ConnectionObject, RecordSetObject, "Select * from [" & ADConnectionManager.GetSQLTablesName & GObj_DataHandler.GetTableResName("Filter") & "tblCustomPropertySettings]")
                End If

                If ExecReturn Then
                    ' Scans all rows; a later "Startup" row overwrites an earlier one.
                    While Not RecordSetObject.EOF
                        PropertyName = RecordSetObject("Property Name").Value
                        If PropertyName = "Startup" Then
                            strShowActionPane = RecordSetObject("Property Value").Value
                        End If

                        RecordSetObject.MoveNext()
                        GetStartupWizardSetting = True
                    End While
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(RecordSetObject, True)
                    Else
                        CloseRecordsetEx(RecordSetObject)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(ConnectionObject)
                Else
                    CloseDBConnectionEx(ConnectionObject)
                End If
            End If
        Catch ex As Exception
            GetStartupWizardSetting = False
        Finally
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(RecordSetObject, True)
            Else
                CloseRecordsetEx(RecordSetObject)
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(ConnectionObject)
            Else
                CloseDBConnectionEx(ConnectionObject)
            End If
        End Try
    End Function

End Module
