' Shared helpers for report export and scheduling. They wrap Jet-file and SQL Server connections
' and recordsets, chosen by BackEndDatabase (0 for the Jet file, 1 for SQL Server), and also read
' XML settings, write a plain-text error log, export CSV, build zip packages and send mail.
' Module-level state ties them together. The SQL server name, credentials and authentication mode
' feed OpenDBConnectionEx, and ReportExportPath decides where ReportExportFolderPath places the
' error log. GB_FullVersion and the total-units fields carry the evaluation limit into every
' Mailer built here. Set ReportExportPath and the back-end properties before calling any routine
' that logs or touches a database.
Imports System.IO
Imports System.IO.Packaging
Imports OleDb
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Net.Mime
Imports ARKWECommon
Imports ARKWECommon.mGlob
Imports Pelvera.DirectoryServices

Module ScheduleModule


    Public Const VersionNumber = "9.0"
    Public Const CopyRight = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."

    Public Const GStr_MsgCap As String = "ARKWE - Schedule"

    Public gblnFullVersion As Boolean
    Public Const SCHEDULE_DETAILS As String = "Schedules.XML"
    Public Const SCHEDULE_PROFILE As String = "Schedules"
    Public Const SCHEDULES As String = "Database Details"
    Public Const POWER_SEARCH As String = "Power search"
    Public Const POWER_SEARCH_DB As String = "PowerSearch.dat"

    ''' <summary>
    ''' Used in two ways below: as the evaluation record limit when the stored limit text is blank,
    ''' and as the length of the leading slice that GetExportDateandTime takes from a file name.
    ''' </summary>
    Public Const EVAL_RECORD_COUNT As Integer = 10

    ''' <summary>
    ''' Overwritten by every mail routine before it builds a Mailer. strTotalUnits holds the raw
    ''' limit text and lngTotalUnits its number, with "Unlimited" mapped to -1.
    ''' </summary>
    Public strUnitDisplayName As String
    Public strTotalUnits As String
    Public lngTotalUnits As Long
    Dim m_ReportExportPath As String

    Public Enum HostInputOption
        HostInputOptionFromNetwork = 0
        HostInputOptionFromScanProfile = 1
    End Enum

    Public Enum ScanOption
        SCAN_OPTION_ALL = 0
        SCAN_OPTION_SELECTED = 1
        SCAN_OPTION_FROM_SCAN_PROFILE = 2
    End Enum
    ''' <summary>
    ''' Read back from the Profile Type column by GetReportHostInputOption and written into that
    ''' column by SaveComputerListForScanProfile. spUnknownProfile is the value reported when no
    ''' settings row exists.
    ''' </summary>
    Public Enum ScanProfileType
        spUnknownProfile = 0
        spExternalDataSourceProfile = 1
        spBrowsedComputerListProfile = 2
        spOSVersionProfile = 3
    End Enum
    ''' <summary>
    ''' These values match the ADO lock, cursor type and cursor location constants, so OpenRecordSet
    ''' can assign them straight to the properties of a late-bound ADODB.Recordset.
    ''' </summary>
    Public Enum LockType
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
        adLockBatchOptimistic = 4
    End Enum
    Public Enum CursorType
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum
    Public Enum CursorLocation
        adUseServer = 2
        adUseClient = 3
    End Enum
    ''' <summary>
    ''' Passed as the module part of every log line written from the database and file helpers,
    ''' which makes entries from this module easy to tell apart in the shared error log.
    ''' </summary>
    Public Const MODULE_NAME = "Schedule"
    Public Const REPORT_FIELD_LEN As Short = 90
    'Permission Reports
    Public Const PERMS_FILE_FOR_SPECIFIC_ACCOUNT = "Report223"
    Public Const PERMS_FILE_FOR_FILES = "Report212"
    Public Const PERMS_FOLDER_FOR_FOLDERS_ALLUSERS = "Report213"
    Public Const PERMS_FOLDER_FOR_SPECIFIC_ACCOUNT = "Report222"
    Public Const PERMS_FOLDER_FOR_FOLDERS = "Report211"
    Public Const PERMS_FOLDER_FOR_EFFECTIVE = "Report214"
    Public Const PERMS_FILE_FOR_EFFECTIVE = "Report215"
    Public Const PERMS_FOLDER_SPECIFIC_EFEFCTIVE = "Report224"
    Public Const SETTINGS_FILE_NAME As String = "ARKWEEXPORTSETTINGS.XML"
    Public Const SQL_SERVER_SETTINGS As String = "SQLServerDetails.xml"

    Public Const SCHEDULER_NAME As String = "ARKSchedule.exe"

    Public Const ARKWE As String = "ARKWE"
    Public Const COMMA As String = ","
    Public Const DATABASE_PROFILE As String = "DATABASEPROFILE"
    Public Const DATABASE_PROFILE_FILE As String = "DATABASEPROFILE.XML"
    Public Const DATABASE_DETAILS As String = "Database Details"

    Public Const DB_NAME_ENUMERATION_DATABASE = "ARKMain.lst"
    Public Const DB_NAME_SETTINGS_DATABASE = "ARKInfo.src"

    Public Const MAIN_DB = "MainDB"
    ''' <summary>
    ''' For the SQL back end, GetReportHostInputOption puts this text in front of the table name it
    ''' queries. TEMPSCH_DB has the same value, so either name gives the same prefix.
    ''' </summary>
    Public Const INFO_DB = "Info"
    Public Const DOM_DB = "StandardDom"
    Public Const RES_DB = "Resource"
    Public Const BR_DB = "BR"
    Public Const TEMPSCH_DB = "Info"
    Public Const ENUMERATOR_DB = "Enumeration"
    Public Const EVAL_DB = "Eval"
    Public Const POWER_DB = "PowerSearch"

    ''' <summary>
    ''' The mail routines read this flag: when it is False, they build their Mailer with evaluation
    ''' mode switched on.
    ''' </summary>
    Public GB_FullVersion As Boolean
    Public Const MAX_EVALUATION_COMPUTERS As Short = 3
    Public giAppEvaluationComputerCount As Short

    ''' <summary>
    ''' Matches the ADO execute option that tells a command no rows are expected back.
    ''' </summary>
    Public Const adExecuteNoRecords As Short = &H80

    ''' <summary>
    ''' OpenDBConnectionEx compares CurrentAuthMode against these values. Any other number leaves
    ''' the connection string unset, so the Open call that follows fails and is logged.
    ''' </summary>
    Public Enum AuthenticationMode2
        WindowsAuthentication = 0
        SQLAuthentication = 1
    End Enum
    ''' <summary>
    ''' BackEndDatabase is compared both against these names and against the literals 0 and 1. Both
    ''' forms must keep meaning Jet file and SQL Server respectively.
    ''' </summary>
    Public Enum BackEndKind
        MDB = 0
        SQL = 1
    End Enum
    ''' <summary>
    ''' Backing fields for the connection properties below. The defaults select the Jet file back
    ''' end with Windows authentication and no server or credentials.
    ''' </summary>
    Private m_BackEndDatabase As Integer = 0
    Private m_SQLServerName As String = String.Empty
    Private m_SQLServerUserName As String = String.Empty
    Private mintAuthenticationMode As Integer = 0
    Private m_SQLServerUserPassword As String = String.Empty

    ''' <summary>
    ''' Selects the storage path used by every helper in this module. 0 means Jet/OLE DB calls such
    ''' as OpenConnection and CloseRecordset; 1 means SQL Server calls such as OpenDBConnectionEx
    ''' and CloseRecordsetEx.
    ''' </summary>
    Public Property BackEndDatabase() As Integer
        Get
            BackEndDatabase = m_BackEndDatabase
        End Get
        Set(ByVal Value As Integer)
            m_BackEndDatabase = Value
        End Set
    End Property

    Public Property SQLServerName() As String
        Get
            SQLServerName = m_SQLServerName
        End Get
        Set(ByVal Value As String)
            m_SQLServerName = Value
        End Set
    End Property
    Public Property SQLServerUserPassword() As String
        Get
            SQLServerUserPassword = m_SQLServerUserPassword
        End Get
        Set(ByVal Value As String)
            m_SQLServerUserPassword = Value
        End Set
    End Property
    Public Property SQLServerUserName() As String
        Get
            SQLServerUserName = m_SQLServerUserName
        End Get
        Set(ByVal Value As String)
            m_SQLServerUserName = Value
        End Set
    End Property
    Public Property CurrentAuthMode() As Integer
        Get
            CurrentAuthMode = mintAuthenticationMode
        End Get

        Set(ByVal Value As Integer)
            mintAuthenticationMode = Value
        End Set
    End Property
    Private _SQLExportTimeStamp As String
    Public Property SQLExportTimeStamp() As String
        Get
            Return _SQLExportTimeStamp
        End Get
        Set(ByVal value As String)
            _SQLExportTimeStamp = value
        End Set
    End Property

    'To convert the null values to vbnullstring
    Public Function Nvl(ByVal AData As Object, ByVal varDefault As Object) As Object

        If IsDBNull(AData) Then
            Nvl = varDefault
        Else
            Nvl = AData
        End If

    End Function
    ''' <summary>
    ''' Creates an ADODB.Connection when none is passed in, then opens the given Jet database file.
    ''' The result becomes True only after Open returns. Any error, including a missing or locked
    ''' file, jumps to the handler and returns False; the object is left assigned but not open.
    ''' </summary>
    Public Function OpenConnection(ByRef objConnection As Object, ByVal strDatabaseName As String) As Boolean

        On Error GoTo L0
        OpenConnection = False
        If objConnection Is Nothing Then
            objConnection = CreateObject("ADODB.Connection")
        End If

        If Not (objConnection Is Nothing) Then
            With objConnection
                .Provider = "Microsoft.Jet.OLEDB.4.0"
                .Open(strDatabaseName)
            End With
            OpenConnection = True
        End If

        Exit Function
L0:
        OpenConnection = False
    End Function
    'To execute sql query and return the resultset
    Public Function OpenRecordSet(ByRef objRecordset As Object, ByVal strQuery As String, ByVal objConnection As Object, Optional ByVal CursorType As CursorType = ScheduleModule.CursorType.adOpenDynamic, Optional ByVal LockType As LockType = ScheduleModule.LockType.adLockPessimistic, Optional ByVal CurorLocation As CursorLocation = ScheduleModule.CursorLocation.adUseServer) As Boolean

        On Error GoTo L0
        OpenRecordSet = True
        If objRecordset Is Nothing Then
            objRecordset = CreateObject("ADODB.Recordset")
        End If
        If Not (objRecordset Is Nothing) Then
            With objRecordset
                .LockType = LockType
                .CursorType = CursorType
                .CursorLocation = CurorLocation
                .ActiveConnection = objConnection
                .Open(strQuery)
            End With
        End If
        Exit Function
L0:
        OpenRecordSet = False
    End Function
    ' Closes the connection
    Public Sub CloseConnection(ByRef objConnection As Object)

        On Error GoTo L0
        If objConnection Is Nothing Then Exit Sub
        If objConnection.State = 1 Then
            objConnection.Close()
        End If
        objConnection = Nothing
        Exit Sub

L0:
        Resume Next
    End Sub


    'closes the record set
    Public Sub CloseRecordset(ByRef objRecordset As Object, Optional ByRef blnSetNothing As Boolean = True)

        On Error GoTo L0
        If objRecordset Is Nothing Then Exit Sub

        If objRecordset.State = 1 Then
            objRecordset.Close()
            If Err.Number Then
                objRecordset.CancelUpdate()
            End If
        End If
        If blnSetNothing Then
            objRecordset = Nothing
        End If
        Exit Sub
L0:
        Resume Next
    End Sub


    ''' <summary>
    ''' Turns an internal tab key into the display text by replacing the part before the first
    ''' hyphen. For example, "HardwareInfos-Disk Drives" becomes "Hardware Info-Disk Drives". Input
    ''' with no hyphen, an unknown prefix, only whitespace, or an error comes back unchanged.
    ''' </summary>
    Public Function GetDisplayTabNameFromInternalTabName(ByVal strTabName As String) As String

        On Error GoTo L1
        Dim strTemp As String
        Dim iPos As Short

        GetDisplayTabNameFromInternalTabName = strTabName
        If Not ISEmpty(Trim(strTabName)) Then
            'find the position of '-'.
            iPos = InStr(strTabName, "-")
            If iPos <> 0 Then
                'Get the first word
                strTemp = Mid(strTabName, 1, iPos - 1)
                'Get rest of the word
                GetDisplayTabNameFromInternalTabName = Mid(strTabName, iPos + 1)
                Select Case strTemp
                    Case "SystemInfos"
                        GetDisplayTabNameFromInternalTabName = "System Info" & "-" & GetDisplayTabNameFromInternalTabName
                    Case "Registrys"
                        GetDisplayTabNameFromInternalTabName = "Registry" & "-" & GetDisplayTabNameFromInternalTabName
                    Case "NetworkConfigurations"
                        GetDisplayTabNameFromInternalTabName = "Network Configuration" & "-" & GetDisplayTabNameFromInternalTabName
                    Case "OSInfos"
                        GetDisplayTabNameFromInternalTabName = "Operating System & Hot Fixes" & "-" & GetDisplayTabNameFromInternalTabName
                    Case "PrinterInfos"
                        GetDisplayTabNameFromInternalTabName = "Printer Info" & "-" & GetDisplayTabNameFromInternalTabName
                    Case "HardwareInfos"
                        GetDisplayTabNameFromInternalTabName = "Hardware Info" & "-" & GetDisplayTabNameFromInternalTabName
                    Case "IEConfigurations"
                        GetDisplayTabNameFromInternalTabName = "Internet Explorer Configuration" & "-" & GetDisplayTabNameFromInternalTabName
                    Case "DisplayConfigurations"
                        GetDisplayTabNameFromInternalTabName = "Display Configuration" & "-" & GetDisplayTabNameFromInternalTabName
                    Case "ComputerStatusInfos"
                        GetDisplayTabNameFromInternalTabName = "Current Status" & "-" & GetDisplayTabNameFromInternalTabName
                    Case "EnvironmentInfos"
                        GetDisplayTabNameFromInternalTabName = "Environment Info" & "-" & GetDisplayTabNameFromInternalTabName
                    Case Else
                        GetDisplayTabNameFromInternalTabName = strTabName
                End Select
            Else
                GetDisplayTabNameFromInternalTabName = strTabName
            End If
        End If
L0:
        Exit Function
L1:
        GetDisplayTabNameFromInternalTabName = strTabName
        Resume L0
    End Function

    ''' <summary>
    ''' Reads the host input option, profile name and profile type stored for a report, and for a
    ''' task too when one is given. Only the first matching row is used. With no row, or when the
    ''' database cannot be opened, it returns 0, a Nothing profile name and spUnknownProfile.
    ''' </summary>
    Public Function GetReportHostInputOption(ByVal strDatabaseName As String, ByVal strReportName As String, ByVal strTaskName As String, ByRef strProfileName As String, ByRef ProfileType As ScanProfileType) As Short

        On Error GoTo L1
        Dim objConnection As Object
        Dim rsTemp As Object
        Dim strReportHostInputDetailsTable As String
        Dim blnDatabaseOpen As Boolean
        Dim strSQL As String
        Dim HostInputOptionNo As Short
        Dim rsTempOpened As Boolean
        Dim strTableprefix As String = String.Empty
        objConnection = Nothing
        rsTemp = Nothing

        blnDatabaseOpen = False
        rsTempOpened = False
        strProfileName = Nothing
        ProfileType = ScanProfileType.spUnknownProfile

        ' The SQL back end keeps this table under an "Info" prefix after the shared table-name
        ' part. The Jet file uses the bare name inside brackets.
        If BackEndDatabase = 1 Then
            strTableprefix = INFO_DB
        End If
        strReportHostInputDetailsTable = "[" & ADConnectionManager.GetSQLTablesName & strTableprefix & "tblReportHostInputSettings]"


        'Note that if the report name has single quotes in it they will be replaced with two single quotes to circumvent SQL errors.
        strSQL = " WHERE [Report Name] = " & Quotes(strReportName)

        If Not ISEmpty(strTaskName) Then
            strSQL = strSQL & " And [TaskName] = " & Quotes(strTaskName)
        End If

        HostInputOptionNo = 0

        ' Both back ends follow the same open, read, close sequence but through different helper
        ' families. The close calls must match the family that opened the objects, because the Ex
        ' closers do nothing when the back end is the Jet file.
        If BackEndDatabase = 0 Then
            objConnection = CreateObject("ADODB.Connection")
            blnDatabaseOpen = OpenConnection(objConnection, strDatabaseName)
        Else
            blnDatabaseOpen = OpenDBConnectionEx(objConnection, strDatabaseName)
        End If

        If blnDatabaseOpen Then
            If BackEndDatabase = 0 Then
                rsTemp = CreateObject("ADODB.Recordset")
                rsTempOpened = OpenRecordSet(rsTemp, "SELECT [Host Input Option], [Profile Name], [Profile Type] FROM " & strReportHostInputDetailsTable & strSQL, objConnection, CursorType.adOpenForwardOnly, LockType.adLockReadOnly, CursorLocation.adUseServer)
            Else
                rsTempOpened = OpenRecordsetEx(objConnection, rsTemp, "SELECT [Host Input Option], [Profile Name], [Profile Type] FROM " & strReportHostInputDetailsTable & strSQL)
            End If
            If rsTempOpened Then
                ' Only the first row is read. The forward-only, read-only cursor on the Jet side
                ' is enough because the code never moves back or writes.
                If Not (rsTemp.EOF) Then
                    HostInputOptionNo = rsTemp("Host Input Option").Value
                    strProfileName = rsTemp("Profile Name").Value
                    ProfileType = rsTemp("Profile Type").Value
                End If
                If BackEndDatabase = 0 Then
                    CloseRecordset(rsTemp)
                Else
                    CloseRecordsetEx(rsTemp)
                End If
            End If
            If BackEndDatabase = 0 Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
        End If
' Reached on both success and error. The second round of closes is harmless after the normal path
' because each closer exits or skips once the reference has been set to Nothing.
L0:

        GetReportHostInputOption = HostInputOptionNo
        If BackEndDatabase = 0 Then
            CloseRecordset(rsTemp)
            CloseConnection(objConnection)
        Else
            CloseRecordsetEx(rsTemp)
            CloseDBConnectionEx(objConnection)
        End If

        Exit Function

L1:
        Resume L0

    End Function
    ''' <summary>
    ''' Wraps a value as a SQL string literal for concatenated WHERE clauses and DataTable.Select
    ''' filters. It is also used to build the empty literal '' in FindDatabase.
    ''' </summary>
    Public Function Quotes(ByVal Data As Object) As String
        'surrounds string with single quotes &
        'replaces single quote in the string with ""
        Quotes = "'" & Replace(Data, "'", "''") & "'"
    End Function

    ''' <summary>
    ''' Returns the computer list of a named scan profile through the scan profile object. It
    ''' returns False if that object fails to initialize or the lookup fails, and logs any error to
    ''' the export error log.
    ''' </summary>
    Public Function GetComputerListForScanProfile(ByVal strProfileName As String, ByVal strDomainName As String, ByRef varComputerList As Object, ByRef varEntriesRead As Object) As Boolean

        On Error GoTo L1

        Dim ScanProfileObject As NorbeVo.ScanProfile
        GetComputerListForScanProfile = False
        ScanProfileObject = New NorbeVo.ScanProfile
        ' Copies this module's back-end settings into the shared ADConnectionManager before the
        ' profile object is initialized, so the profile lookup runs against the same database and
        ' credentials as the rest of the export.
        ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDatabase
        ARKWECommon.ADConnectionManager.SQLServerName = SQLServerName
        ARKWECommon.ADConnectionManager.SQLServerUserName = SQLServerUserName
        ARKWECommon.ADConnectionManager.SQLServerUserPassword = SQLServerUserPassword
        ARKWECommon.ADConnectionManager.CurrentAuthMode = CurrentAuthMode


        If ScanProfileObject.Initialize(ApplicationPath(Nothing), ReportExportFolderPath("ARKWEErrorLog.Log"), "") Then
            GetComputerListForScanProfile = ScanProfileObject.GetProfileComputerList(strProfileName, strDomainName, varComputerList, varEntriesRead)
        End If

L0:
        ScanProfileObject = Nothing
        Exit Function
L1:
        WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, Err.Description, MODULE_NAME, "GetComputerListForScanProfile", Nothing)
        Resume L0
    End Function

    ''' <summary>
    ''' Same flow as GetComputerListForScanProfile, but it does not copy the back-end settings
    ''' first, so it uses whatever ADConnectionManager currently holds. The report name is written
    ''' into the log line on error.
    ''' </summary>
    Public Function GetDomainListForScanProfile(ByVal strProfileName As String, ByRef varDomainList As Object,
                                                ByRef varEntriesRead As Object, ByVal strReportName As String) As Boolean

        On Error GoTo L1

        Dim ScanProfileObject As NorbeVo.ScanProfile

        GetDomainListForScanProfile = False
        ScanProfileObject = New NorbeVo.ScanProfile
        If ScanProfileObject.Initialize(ApplicationPath(Nothing), ReportExportFolderPath("ARKWEErrorLog.Log"), "") Then
            GetDomainListForScanProfile = ScanProfileObject.GetProfileDomainList(strProfileName, varDomainList, varEntriesRead)
        End If
L0:
        ScanProfileObject = Nothing
        Exit Function
L1:
        WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, Err.Description, MODULE_NAME, "GetDomainListForScanProfile", strReportName)
        Resume L0

    End Function

    ''' <summary>
    ''' Copies the computers of a scan profile into the profile computer list table, one row per
    ''' host, each carrying the profile name, type and domain. It returns True only after every row
    ''' is written. A blank profile name, a failed lookup or a Nothing list returns False without
    ''' opening the database.
    ''' </summary>
    Public Function SaveComputerListForScanProfile(ByVal strDatabaseName As String, ByVal strProfileName As String, ByVal ProfileType As ScanProfileType, ByVal strDomainName As String, ByVal strTimeStampName As String) As Boolean

        On Error GoTo L1
        Dim varComputerList As Object
        Dim varEntriesRead As Object
        Dim objConnection As Object
        Dim rsTemp As Object
        Dim intIndex As Integer
        Dim intCount As Integer
        Dim strComputerName As String
        Dim blnDatabaseOpen As Boolean
        Dim blnRecordsetOpen As Boolean
        Dim blnProfileRead As Boolean

        varComputerList = Nothing
        varEntriesRead = Nothing
        objConnection = Nothing
        rsTemp = Nothing
        SaveComputerListForScanProfile = False
        blnDatabaseOpen = False
        blnRecordsetOpen = False

        If Not ISEmpty(Trim(strProfileName)) Then

            blnProfileRead = GetComputerListForScanProfile(strProfileName, strDomainName, varComputerList, varEntriesRead)
            If blnProfileRead Then
                If Not IsNothing(varComputerList) Then
                    If BackEndDatabase = 0 Then
                        objConnection = CreateObject("ADODB.Connection")
                        blnDatabaseOpen = OpenConnection(objConnection, strDatabaseName)
                    Else
                        blnDatabaseOpen = OpenDBConnectionEx(objConnection, strDatabaseName)
                    End If
                End If

                If blnDatabaseOpen Then
                    If BackEndDatabase = 0 Then
                        rsTemp = CreateObject("ADODB.Recordset")
                        ' WHERE 1=2 never matches, so the recordset opens empty with the table's
                        ' columns, ready for AddNew without loading existing rows. The SQL table
                        ' name also carries the time-stamp prefix passed in.
                        blnRecordsetOpen = OpenRecordSet(rsTemp, "SELECT * FROM tblProfileComputerList WHERE 1=2", objConnection, CursorType.adOpenForwardOnly, LockType.adLockOptimistic, CursorLocation.adUseServer)
                    Else
                        blnRecordsetOpen = OpenRecordsetEx(objConnection, rsTemp, "SELECT * FROM [" & ARKWECommon.ADConnectionManager.GetSQLTablesName & strTimeStampName & "tblProfileComputerList] WHERE 1=2")
                    End If
                    If blnRecordsetOpen Then
                        If Not IsNothing(varComputerList) Then
                            varComputerList = varComputerList.Toarray
                        End If

                        ' The list arrives as an object with ToArray and is turned into an array
                        ' first so UBound and indexing work. An error on any row stops the loop
                        ' and sends control to the handler, so earlier rows stay saved but the
                        ' result is False.
                        For intIndex = 0 To UBound(varComputerList)
                            rsTemp.AddNew()
                            rsTemp("Profile Name") = strProfileName
                            rsTemp("Profile Type") = ProfileType
                            rsTemp("DomainName") = strDomainName
                            rsTemp("Host Name") = varComputerList(intIndex)
                            rsTemp.Update()
                        Next intIndex

                        SaveComputerListForScanProfile = True
                        If BackEndDatabase = 0 Then
                            CloseRecordset(rsTemp)
                        Else
                            CloseRecordsetEx(rsTemp)
                        End If
                    End If
                    If BackEndDatabase = 0 Then
                        CloseConnection(objConnection)
                    Else
                        CloseDBConnectionEx(objConnection)
                    End If
                End If
            End If
        End If
' Final cleanup for both success and error paths. It only closes objects that are still assigned,
' since the normal path may already have closed and cleared them.
L0:
        If Not rsTemp Is Nothing Then
            If BackEndDatabase = 0 Then
                CloseRecordset(rsTemp)
            Else
                CloseRecordsetEx(rsTemp)
            End If
        End If
        If Not objConnection Is Nothing Then
            If BackEndDatabase = 0 Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
        End If

        Exit Function
L1:
        WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, Err.Description, MODULE_NAME, "SaveComputerListForScanProfile", Nothing)
        Resume L0

    End Function
    'Returns the application path
    Public Function ApplicationPath(ByRef strFileName As String) As String

        ApplicationPath = RetrieveDataFromInstallState("ProgramData") & IIf(Right(RetrieveDataFromInstallState("ProgramData"), 1) <> "\", "\", "") & strFileName

    End Function

    'm_ReportExportPath has the path to the export folder
    Public Property ReportExportPath() As String
        Get
            ReportExportPath = m_ReportExportPath
        End Get
        Set(ByVal Value As String)
            m_ReportExportPath = Value
        End Set
    End Property

    'This function is to be called only if ReportExportPath has ben set
    'Returns the application path
    Public Function ReportExportFolderPath(ByRef strFileName As String) As String

        ReportExportFolderPath = m_ReportExportPath & IIf(Right(m_ReportExportPath, 1) <> "\", "\", "") & strFileName

    End Function


    'Creates a folder in a given path and returns true if successful
    Public Function CreateFolder(ByVal strFolderPathName As String) As Boolean

        On Error GoTo L1
        MkDir(strFolderPathName)
        CreateFolder = True

L0:
        Exit Function
L1:
        WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "CreateFolder", Nothing)
        CreateFolder = False
        Resume L0
    End Function

    ''' <summary>
    ''' Returns True when the file is deleted or was not there to begin with. It returns False only
    ''' when Kill raises an error, such as a locked or read-only file or a pattern that matches
    ''' nothing.
    ''' </summary>
    Public Function DeleteFile(ByVal strPathName As String) As Boolean

        On Error GoTo L1
        Dim blnFileNameContainsStar As Boolean
        DeleteFile = True

        If InStr(strPathName, "*") > 0 Then
            blnFileNameContainsStar = True
        Else
            blnFileNameContainsStar = False
        End If

        ' For a plain path, Dir with the hidden, system, read-only and archive flags checks that
        ' the file exists first, so a missing file is not an error. Paths with a wildcard go
        ' straight to Kill.
        If Not (blnFileNameContainsStar) Then
            'If file is not found
            If Len(Dir(strPathName, FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System Or FileAttribute.Archive)) Then
                Kill(strPathName)
            End If
        Else
            Kill(strPathName)
        End If

L0:
        Exit Function

L1:
        DeleteFile = False
        Resume L0
    End Function

    '   This Function checks string starts with Domains
    Public Function IsDomainResourceName(ByVal strResourceName As String) As Boolean

        Select Case strResourceName
            Case "Domains"
                IsDomainResourceName = True
            Case "NetworkConfigurations"
                IsDomainResourceName = True
            Case "OSInfos"
                IsDomainResourceName = True
            Case "PrinterInfos"
                IsDomainResourceName = True
            Case "HardwareInfos"
                IsDomainResourceName = True
            Case "IEConfigurations"
                IsDomainResourceName = True
            Case "DisplayConfigurations"
                IsDomainResourceName = True
            Case "ComputerStatusInfos"
                IsDomainResourceName = True
            Case "EnvironmentInfos"
                IsDomainResourceName = True
            Case "Inventory Summary"
                IsDomainResourceName = True
            Case Else
                IsDomainResourceName = False
        End Select
    End Function

    ''' <summary>
    ''' Appends one line per error in the form month-day-year, time, three spaces, then
    ''' module-function, host, error number and message separated by tabs. InitializeLogFile runs
    ''' first so a new file gets its banner. An empty path writes nothing.
    ''' </summary>
    Public Sub WriteToLogFile(ByVal strLogFilePathName As String, ByVal lngErrorNumber As Integer, ByVal strErrorMessage As String, ByVal strModuleName As String, ByVal strFunctionName As String, Optional ByVal strHostName As String = "")

        'ConstantPattern : {ModuleName}-{FunctionName}{Tab}{ComputerName}{Tab}{ErrorNumber}{Tab}{ErrorDescription}

        Dim FileNumber As Short

        On Error GoTo L1

        If Not ISEmpty(strLogFilePathName) Then
            InitializeLogFile(strLogFilePathName)
            FileNumber = FreeFile
            FileOpen(FileNumber, strLogFilePathName, OpenMode.Append)

            Dim AvailSpaces As Short
            AvailSpaces = REPORT_FIELD_LEN - Len(strModuleName & "-" & strFunctionName)
            ' The "0#" format pads to two digits, so a month of 3 prints as 03. Print leaves the
            ' cursor on the same line, so date, time and the PrintLine text end up as one line.
            Print(FileNumber, Format(Month(Now), "0#") & "-" & Format(DateAndTime.Day(Now), "0#") & "-" & Format(Year(Now), "####"))
            Print(FileNumber, " " & Format(Hour(Now), "0#") & ":" & Format(Minute(Now), "0#") & ":" & Format(Second(Now), "0#"))
            PrintLine(FileNumber, Space(3) & strModuleName & "-" & strFunctionName & vbTab & strHostName & vbTab & lngErrorNumber & vbTab & strErrorMessage)
        End If

L0:
        ' FileNumber stays 0 when the path was empty, so the close runs only after FreeFile has
        ' handed out a number.
        If FileNumber Then
            FileClose(FileNumber)
        End If

        Exit Sub

L1:
        Resume L0
    End Sub

    '   This procedure writes the statering information for log file
    '   On Error while writing to the log file, we don't want to show any message and return without writing.
    Public Sub InitializeLogFile(ByRef strLogFilePathName As String)

        On Error Resume Next
        Dim FileNumber As Short
        Dim blnIsFileAlreadyExisted As Boolean

        FileNumber = FreeFile

        ' Despite its name, the flag is True when Dir finds no file, which is exactly the case in
        ' which the banner must be written. Opening in Append mode then creates the file.
        blnIsFileAlreadyExisted = Len(Dir(strLogFilePathName, FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System)) = 0

        FileOpen(FileNumber, strLogFilePathName, OpenMode.Append)
        '   Writinig a title at the beginning if the file is created the very first time.
        If blnIsFileAlreadyExisted Then
            PrintLine(FileNumber, Space(24) & "Admin Report Kit for Windows" & " Enterprise" & " v" & VersionNumber & Space(1))
            PrintLine(FileNumber, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(FileNumber, CopyRight)
            PrintLine(FileNumber, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(FileNumber, "Current Server   : " & Environ("COMPUTERNAME"))
            PrintLine(FileNumber, "Operating System : " & My.Computer.Info.OSFullName)
            PrintLine(FileNumber, "-----------------------------------------------------------------------------------------------------------")
            'Print an empty line to differentiate from a new module error
            PrintLine(FileNumber)
        End If

        FileClose(FileNumber)
    End Sub

    'This Function returns true if string has only spaces, else it returns false
    Public Function ISEmpty(ByVal strName As String) As Boolean
        ISEmpty = IIf(Trim(strName) = "", True, False)
    End Function

    ''' <summary>
    ''' Maps a class key to a new instance from the WelraTor library. Keys must match exactly; for
    ''' example, "Event" creates Event_Renamed and "Resource" matches through RES_DB. Unknown keys,
    ''' or a constructor that throws, return Nothing.
    ''' </summary>
    Public Function CreateObjectForWelraTor(ByVal strClassName As String) As Object

        Try

            Select Case strClassName
                Case "DataHandler"
                    CreateObjectForWelraTor = New WelraTor.DataHandler
                Case "Domain"
                    CreateObjectForWelraTor = New WelraTor.Domain
                Case "Enumerator"
                    CreateObjectForWelraTor = New WelraTor.Enumerator
                Case "Reports"
                    CreateObjectForWelraTor = New WelraTor.Reports
                Case RES_DB
                    CreateObjectForWelraTor = New WelraTor.Resource
                Case "HardwareInfo"
                    CreateObjectForWelraTor = New WelraTor.HardwareInfo
                Case "IEConfiguration"
                    CreateObjectForWelraTor = New WelraTor.IEConfiguration
                Case "NetworkConfiguration"
                    CreateObjectForWelraTor = New WelraTor.NetworkConfiguration
                Case "OSInfo"
                    CreateObjectForWelraTor = New WelraTor.OSInfo
                Case "PrinterInfo"
                    CreateObjectForWelraTor = New WelraTor.PrinterInfo
                Case "EnvironmentInfo"
                    CreateObjectForWelraTor = New WelraTor.EnvironmentInfo
                Case "ComputerStatusInfo"
                    CreateObjectForWelraTor = New WelraTor.ComputerStatusInfo
                Case "DisplayConfiguration"
                    CreateObjectForWelraTor = New WelraTor.DisplayConfiguration

                Case "User"
                    CreateObjectForWelraTor = New WelraTor.User
                Case "Policie"
                    CreateObjectForWelraTor = New WelraTor.Policie
                Case "Service"
                    CreateObjectForWelraTor = New WelraTor.Service
                Case "Event"
                    CreateObjectForWelraTor = New WelraTor.Event_Renamed
                Case "Inventorysummar"
                    CreateObjectForWelraTor = New WelraTor.InventoryReport

                Case Else
                    CreateObjectForWelraTor = Nothing
            End Select

        Catch
            ' Errors are logged under the function name CreateObjectForManager, so look for that
            ' name in the log.
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, "Main", "CreateObjectForManager", "")
            CreateObjectForWelraTor = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Writes a DataGridView to ExportPath\ExportFilename.ExportFormat as CSV. It returns False
    ''' only when the file cannot be opened. Errors after that are skipped by Resume Next, and True
    ''' is still returned.
    ''' </summary>
    Public Function ExportAsCSVBuiltinReport(ByVal ExportPath As String, ByVal ExportFilename As String, ByVal ExportFormat As String, ByVal Dgrid As System.Windows.Forms.DataGridView, ByVal ABlnFullVersion As Boolean) As Boolean

        On Error Resume Next

        Dim strFileName As String
        Dim strHeaders As String = String.Empty
        Dim iFileNumber As Short
        Dim iColNum As Short
        Dim c As DataGridViewColumn
        Dim iRowNum As Integer
        Dim cell As DataGridViewCell
        Dim strText As String
        Dim rowcount As Integer
        Dim strEvalFileName As String = ""
        Dim blnEvalMode As Boolean
        ExportAsCSVBuiltinReport = False

        'Frist check whether the path is valid or not
        strFileName = ExportPath & "\" & ExportFilename & "." & ExportFormat
        iFileNumber = FreeFile
        Err.Clear()
        ' Append mode means an existing file keeps its contents, so exporting twice to the same
        ' name adds a second header and data block.
        FileOpen(iFileNumber, strFileName, OpenMode.Append)
        If Err.Number Then
            Exit Function
        End If
        'PUT CONTENT OF GRID
        If Dgrid.Rows.Count <> 1 Then
            rowcount = Dgrid.Rows.Count
            For Each c In Dgrid.Columns
                ' Each header is quoted and followed by a comma, and the last comma is trimmed
                ' afterwards. Data rows keep their trailing comma, so each data line has one more
                ' comma than the header.
                strHeaders = strHeaders & DoubleQuotes(c.HeaderText) & COMMA
            Next
            If strHeaders.EndsWith(COMMA) Then
                strHeaders = strHeaders.Remove(strHeaders.Length - 1, 1) 'Here 1 specifies the length to be removed from the last of the string that is comma as a single string.
            End If
            'Headers
            Print(iFileNumber, strHeaders & vbCrLf)
            For iRowNum = 0 To rowcount - 1
                For iColNum = 0 To Dgrid.Columns.Count - 1
                    ' Line breaks in a cell become spaces and commas become semicolons before
                    ' quoting. For example, a cell holding a,b is written as "a;b",.
                    strText = Replace(Dgrid.Rows(iRowNum).Cells(iColNum).Value, vbCrLf, " ")
                    strText = Replace(strText, COMMA, ";")
                    Print(iFileNumber, DoubleQuotes(strText) & COMMA)
                Next iColNum
                PrintLine(iFileNumber, "")
            Next iRowNum
        End If
        'END CONTENT OF GRID
        FileClose(iFileNumber)
        ExportAsCSVBuiltinReport = True
        Exit Function
    End Function

    ''' <summary>
    ''' Same layout and rules as ExportAsCSVBuiltinReport, but it reads column names and values from
    ''' a DataTable. A table with exactly one row produces an empty file.
    ''' </summary>
    Public Function ExportAsCSV(ByVal ExportPath As String, ByVal ExportFilename As String, ByVal ExportFormat As String, ByVal Dgrid As System.Data.DataTable, ByVal ABlnFullVersion As Boolean) As Boolean
        On Error Resume Next
        Dim strValues As String = String.Empty
        Dim strFileName As String
        Dim strHeaders As String = String.Empty
        Dim iFileNumber As Short
        Dim iColNum As Short
        Dim c As DataColumn
        Dim iRowNum As Integer
        Dim rowcount As Integer
        Dim strEvalFileName As String = ""
        Dim blnEvalMode As Boolean
        ExportAsCSV = False

        'Frist check whether the path is valid or not
        strFileName = ExportPath & "\" & ExportFilename & "." & ExportFormat
        iFileNumber = FreeFile
        Err.Clear()
        FileOpen(iFileNumber, strFileName, OpenMode.Append)
        If Err.Number Then
            Exit Function
        End If
        'PUT CONTENT OF GRID
        If Dgrid.Rows.Count <> 1 Then
            rowcount = Dgrid.Rows.Count
            For Each c In Dgrid.Columns
                strHeaders = strHeaders & DoubleQuotes(c.ColumnName) & COMMA
            Next
            If strHeaders.EndsWith(COMMA) Then
                strHeaders = strHeaders.Remove(strHeaders.Length - 1, 1) 'Here 1 specifies the length to be removed from the last of the string that is comma as a single string.
            End If
            'Headers
            Print(iFileNumber, strHeaders & vbCrLf)
            For iRowNum = 0 To rowcount - 1
                For iColNum = 0 To Dgrid.Columns.Count - 1
                    ' Convert.ToString turns DBNull cells into empty strings, so null values
                    ' export as "".
                    strValues = Replace(Convert.ToString(Dgrid.Rows(iRowNum)(iColNum)), vbCrLf, " ")
                    strValues = Replace(strValues, COMMA, ";")
                    Print(iFileNumber, DoubleQuotes(strValues) & COMMA)
                Next iColNum
                PrintLine(iFileNumber, "")
            Next iRowNum
        End If
        'END CONTENT OF GRID
        FileClose(iFileNumber)
        ExportAsCSV = True
        Exit Function
    End Function

    'This function surrounds double quotes. we use this function to write values in log file delimited by ","
    Public Function DoubleQuotes(ByVal Data As Object) As String
        DoubleQuotes = """" & Replace(Data, """", """""") & """"
    End Function


    ''' <summary>
    ''' Returns the text after the first hyphen, or the whole name when there is none. For example,
    ''' "Hardware Info-Disk Drives" gives "Disk Drives", and "A-B-C" gives "B-C".
    ''' </summary>
    Public Sub GetRootCategory_For_StandardReports(ByVal ReportName As String, ByRef Rootname As String)
        Try


            ' And evaluates both sides, so a Nothing name reaches Contains and throws. The error
            ' is logged and Rootname keeps the value it came in with.
            If (ReportName <> "" And ReportName.Contains("-")) Then
                Dim list() As String = Split(ReportName, "-", 2)
                Rootname = list(1)
            Else
                Rootname = ReportName
            End If
        Catch ex As Exception
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, "Main", "GetRootCategory_For_StandardReports", "")
        End Try
    End Sub
    ''' <summary>
    ''' Maps known report titles to one of three category names. A title that matches no case leaves
    ''' Category as it came in, and only an empty value is replaced with "Unknown".
    ''' </summary>
    Public Sub GetCategoryForReports(ByVal ReportName As String, ByRef Category As String)
        Try
            Select Case ReportName
                Case "List of permissions for folders", "List of permissions for specific users and groups on folders", "List of permissions for specific users and groups on files", "List of all permissions for folders (Inherited & Explicit)", "List of effective permissions for users and groups on folders", "List of effective permissions for users and groups on files"
                    Category = "Builtin-reports"
                Case "List of trusted and trusting domains", "List of machines with their OS and service pack", "List of Windows Servers", "List of Domain Controllers", "List of Application Servers (IIS, Exchange Server, SQL Server etc.)", "List of machines that run TCPIP services (FTP, telnet etc.)", "List of machines that have auditing enabled (or disabled)"
                    Category = "Builtin-reports"
                Case "List of Shares", "List of Shares with permissions", "List of printers", "List of machines with their logical drives and their size", "List of scheduled tasks", "List of applications installed in a machine"
                    Category = "Builtin-reports"
                Case "List of Users and Groups", "List of User accounts", "List of Local and Global groups", "List of disabled user accounts", "List of locked-out user accounts", "Password settings of all user accounts (Password never expires etc.)", "Members of Local Administrators group", "Log on rights assigned for all accounts (Log on locally etc.)", "List of currently logged on users", "Privileges assigned for all accounts"
                    Category = "Builtin-reports"
                Case "Domains-Trust", "Current Status-Summary", "Display Configuration-Monitor Info", "Display Configuration-Video Adapter Info", "Domains-Applications", "Domains-Shares", "Domains-Summary", "Environment Info-Summary", "Hardware Info-BIOS Info", "Hardware Info-Disk Drives", "Hardware Info-Physical Memory", "Hardware Info-Processors", "Hardware Info-Summary", "Internet Explorer Configuration-Summary", "Network Configuration-IP Configuration", "Network Configuration-Login Profiles", "Network Configuration-Network Adapters", "Network Configuration-Network Protocols", "Operating System & Hot Fixes-Hot Fixes", "Operating System & Hot Fixes-Operating System Configuration", "Printer Info-Printers"
                    Category = "Domain reports"
                Case "Events-Application", "Events-Security", "Events-System", "Policies-Account Lockout", "Policies-Audit", "Policies-IP Security", "Policies-Password", "Policies-Security Options", "Policies-User Rights Assignment", "Services-Control", "Services-Dependency", "Services-General", "Shares and Resources-Current Sessions", "Shares and Resources-Data Sources", "Shares and Resources-Disks", "Shares and Resources-Open Files", "Shares and Resources-Others", "Shares and Resources-Printers", "Shares and Resources-Replication", "Shares and Resources-Scheduled Tasks", "Shares and Resources-Shares", "Users and Groups-General", "Users and Groups-Group-Members", "Users and Groups-Logon", "Users and Groups-Privileges", "Users and Groups-Status", "Users and Groups-User-Groups"
                    Category = "Server reports"
            End Select
            ' If the caller passes a non-empty Category and the title is not listed, that value is
            ' kept rather than set to "Unknown".
            If (Category = "") Then
                Category = "Unknown"
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub InsertExportedDetails()
        Dim ADOCOM As Object
        Dim ARDS As Object
        Dim strArchiveDetails As String = String.Empty
        Dim ARDetail As System.Data.DataSet
        Dim sqlDataAdapter As SqlDataAdapter

        Try

            ADOCOM = CreateObject("ADODB.Connection")
            ARDS = CreateObject("ADODB.Recordset")

            If OpenConnection(ADOCOM, ApplicationPath(DB_NAME_SETTINGS_DATABASE)) Then

                strArchiveDetails = "Select * from [tblArchiveList]"
                If OpenRecordSet(ARDS, strArchiveDetails, ADOCOM, CursorType.adOpenForwardOnly, LockType.adLockOptimistic, CursorLocation.adUseServer) Then

                    If ARDS.EOF And ARDS.bof Then
                    End If

                End If
            End If



        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Loads the query results into a DataSet table named ResultTable from either back end, then
    ''' builds a Mailer with the evaluation settings and a Report Name header, and closes the
    ''' connection. An empty query skips everything. Errors are logged, and the function returns
    ''' blnDisplayed.
    ''' </summary>
    Public Function ShowReportViewer_Email(ByVal strReportTitle As String, ByVal StrQuery As String, ByVal strDBFullPath As String, ByVal strTimeStampFolderPath As String, ByVal strExportFormat As String, ByVal strDomainORServerName As String, ByVal strPrintOption As String, ByVal strPrinterName As String, ByVal ToAddress As String, ByVal senderaddress As String, ByVal smtpServerName As String, ByVal Subject As String, ByVal body As String, ByVal IsZipNeed As Boolean, Optional ByVal reportname As String = "") As Boolean

        Dim strRepName As String = ""
        Dim blnDisplayed As Boolean = False
        Dim oConnection As OleDbConnection = Nothing
        Dim oDataAdapter As OleDbDataAdapter = Nothing
        Dim Dt As DataSet = Nothing
        Dim blnDatabaseOpen As Boolean = False
        Dim objdataAdapter As SqlDataAdapter = Nothing
        Dim sqlConnectionportal As SqlConnection = Nothing
        Dim blnEvalMode As Boolean = False
        Dim objMailere As Mailer

        Try
            If ISEmpty(StrQuery) Then Exit Try

            If (GB_FullVersion) Then
                blnEvalMode = False
            Else
                blnEvalMode = True
            End If

            Cursor.Current = Cursors.WaitCursor

            ' Colons, slashes and equals signs become hyphens, so "Status: A/B=C" becomes "Status-
            ' A-B-C" before it is used as the report title.
            strReportTitle = strReportTitle.Replace(":", "-")
            strReportTitle = strReportTitle.Replace("/", "-")
            strReportTitle = strReportTitle.Replace("=", "-")
            If BackEndDatabase = 0 Then
                blnDatabaseOpen = OpenOLEDBConnection(oConnection, strDBFullPath)
            Else
                blnDatabaseOpen = ReportExportForm.OpenSQLConnection(sqlConnectionportal, strDBFullPath)
            End If

            If blnDatabaseOpen Then
                If BackEndDatabase = 0 Then
                    oDataAdapter = New OleDb.OleDbDataAdapter(StrQuery, oConnection)
                    Dt = New DataSet

                    oDataAdapter.Fill(Dt, "ResultTable")
                Else
                    objdataAdapter = New SqlClient.SqlDataAdapter(StrQuery, sqlConnectionportal)
                    Dt = New DataSet
                    objdataAdapter.Fill(Dt, "ResultTable")
                End If
                ' "Unlimited" becomes -1 and blank text falls back to EVAL_RECORD_COUNT (10). Any
                ' other text must convert with CLng, or the exception is caught and logged and no
                ' Mailer is built.
                strTotalUnits = CommonProject.Valuestore.WindowsEvalLimit
                If strTotalUnits = "Unlimited" Then
                    lngTotalUnits = -1
                ElseIf Not (ISEmpty(strTotalUnits)) Then
                    lngTotalUnits = CLng(strTotalUnits)
                Else
                    lngTotalUnits = CLng(EVAL_RECORD_COUNT)
                End If

                objMailere = New Mailer("Admin Report Kit for Windows Enterprise", ARKWE, VersionNumber, strReportTitle, strTimeStampFolderPath, ReportExportFolderPath("ARKWEErrorLog.Log"), blnEvalMode, lngTotalUnits, smtpServerName, senderaddress)
                objMailere.AddReportHeader("Report Name", strReportTitle)

                If BackEndDatabase = 0 Then
                    CloseOLEDBConnection(oConnection)
                Else
                    ReportExportForm.CloseSQLConnection(sqlConnectionportal, False)
                End If
            End If


        Catch ex As Exception
            WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, Err.Description, "Main", "ShowReportViewer_Email", "")
            blnDisplayed = False
        Finally
            objMailere = Nothing
        End Try
L0:
        Return blnDisplayed
    End Function

    ''' <summary>
    ''' Same title cleaning, limit calculation and Mailer setup as ShowReportViewer_Email, but no
    ''' database is opened because the result table is passed in ready-made.
    ''' </summary>
    Public Function ShowReportViewerPermissionEmail(ByVal strReportTitle As String, ByVal dtResultTable As System.Data.DataTable, ByVal strTimeStampFolderPath As String, ByVal strExportFormat As String, ByVal strDomainORServerName As String, ByVal strPrintOption As String, ByVal strPrinterName As String, ByVal ToAddress As String, ByVal senderaddress As String, ByVal smtpServerName As String, ByVal Subject As String, ByVal body As String, ByVal IsZipNeed As Boolean, Optional ByVal reportname As String = "") As Boolean

        Dim strRepName As String = ""
        Dim blnDisplayed As Boolean = False
        Dim blnEvalMode As Boolean = False
        Dim objMailere As Mailer

        Try
            If (GB_FullVersion) Then
                blnEvalMode = False
            Else
                blnEvalMode = True
            End If

            Cursor.Current = Cursors.WaitCursor

            strReportTitle = strReportTitle.Replace(":", "-")
            strReportTitle = strReportTitle.Replace("/", "-")
            strReportTitle = strReportTitle.Replace("=", "-")


            strTotalUnits = CommonProject.Valuestore.WindowsEvalLimit
            If strTotalUnits = "Unlimited" Then
                lngTotalUnits = -1
            ElseIf Not (ISEmpty(strTotalUnits)) Then
                lngTotalUnits = CLng(strTotalUnits)
            Else
                lngTotalUnits = CLng(EVAL_RECORD_COUNT)
            End If

            objMailere = New Mailer("Admin Report Kit for Windows Enterprise", ARKWE, VersionNumber, strReportTitle, strTimeStampFolderPath, ReportExportFolderPath("ARKWEErrorLog.Log"), blnEvalMode, lngTotalUnits, smtpServerName, senderaddress)
            objMailere.AddReportHeader("Report Name", strReportTitle)

        Catch ex As Exception
            WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, Err.Description, "Main", "ShowReportViewerPermissionEmail", "")
            blnDisplayed = False
        Finally
            objMailere = Nothing
        End Try
L0:
        Return blnDisplayed
    End Function
    ''' <summary>
    ''' For send Excel Export to mail.
    ''' </summary>
    ''' <param name="Reportexportpath">Time stamp and report path for excel</param>
    ''' <param name="ToAddress">Binded email id</param>
    ''' <param name="senderaddress">Sender mail address</param>
    ''' <param name="smtpServerName">SMTP server address</param>
    ''' <param name="Subject">Mail Subject</param>
    ''' <param name="body">Mail body</param>
    ''' <param name="AttachmentFormat">Export format  (ex. PDF/Excel etc..)</param>
    Public Sub SendPowerMail(ByVal Reportexportpath As String, ByVal ToAddress As String, ByVal senderaddress As String, ByVal smtpServerName As String, ByVal Subject As String, ByVal body As String, ByVal AttachmentFormat As String, ByVal IsZipNeed As Boolean, ByVal DomainOrServerName As String, ByVal Reportname As String, ByVal SQLQUERY As String, ByVal DBName As String, ByVal istablexport As Boolean, ByVal displayheader As String, Optional ByVal IsPermissionReport As Boolean = False, Optional ByVal dtResulttable As System.Data.DataTable = Nothing)
        ' Sends a report by mail only when the SMTP server, sender and recipient list are all
        ' non-empty; otherwise it returns without doing anything. Table exports and ordinary
        ' reports go through SendEmailSchedule, and permission reports go through
        ' ShowReportViewerPermissionEmail with the given DataTable.
        Dim attachments() As String = New String(-1) {}
        Dim resultvalue As Boolean = False
        Dim strValue As String = ""
        Dim reportstatus As String = String.Empty
        Try
            If Not String.IsNullOrEmpty(smtpServerName) AndAlso (Not String.IsNullOrEmpty(senderaddress) And Not String.IsNullOrEmpty(ToAddress)) Then

                Dim strExportFolder As String = String.Empty
                strExportFolder = Reportexportpath
                Dim Reportname1 As String = String.Empty
                If Not String.IsNullOrEmpty(DomainOrServerName) Then
                    Reportname1 = DomainOrServerName
                Else
                    Reportname1 = DomainOrServerName
                End If
                ' Characters that Windows does not allow in file names are each replaced with an
                ' underscore, so "a/b:c" becomes "a_b_c" before the name is used for export files.
                If Reportname.Contains("/") Or Reportname.Contains("\") Or Reportname.Contains("|") Or Reportname.Contains("<") Or Reportname.Contains(">") Or Reportname.Contains("*") Or Reportname.Contains("?") Or Reportname.Contains(":") Or Reportname.Contains("""") Then
                    Reportname = Reportname.Replace("/", "_")
                    Reportname = Reportname.Replace("\", "_")
                    Reportname = Reportname.Replace("|", "_")
                    Reportname = Reportname.Replace("<", "_")
                    Reportname = Reportname.Replace(">", "_")
                    Reportname = Reportname.Replace("*", "_")
                    Reportname = Reportname.Replace("?", "_")
                    Reportname = Reportname.Replace(":", "_")
                    Reportname = Reportname.Replace("""", "_")
                End If
                ' In both SendEmailSchedule calls, displayheader fills FieldDisplayName, the
                ' domain is passed as empty, and the domain or server name fills the host-name
                ' slot.
                If (istablexport = True) Then
                    SendEmailSchedule(Reportname, SQLQUERY, DBName, strExportFolder, AttachmentFormat, ToAddress, senderaddress, smtpServerName, Subject, body, IsZipNeed, displayheader, "", Reportname1)
                Else
                    If (IsPermissionReport = False) Then
                        SendEmailSchedule(Reportname, SQLQUERY, DBName, strExportFolder, AttachmentFormat, ToAddress, senderaddress, smtpServerName, Subject, body, IsZipNeed, displayheader, "", Reportname1)
                    Else
                        ShowReportViewerPermissionEmail(Reportname, dtResulttable, strExportFolder, AttachmentFormat, Reportname1, "", "", ToAddress, senderaddress, smtpServerName, Subject, body, IsZipNeed, "")
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, Err.Description, "Mglob", "SendPowerMail", "")
        Finally

        End Try

    End Sub
    ''' <summary>
    ''' Sends an e-mail with the report or its zip file attached.
    ''' </summary>
    Public Function SendEmail(ByVal sender As String, ByVal recipients As String, ByVal subject As String, ByVal body As String, ByVal attachmentFormat As String, ByVal smtpServerName As String, ByVal attachmentPath As String, ByVal IsZipNeeded As Boolean, ByVal ZipfilePathName As String, Optional ByRef ReportStatus As String = "", Optional ByVal SenderDisplayName As String = "") As Boolean
        ' Builds a MailMessage with one attachment and sends it through SmtpClient. Failures are
        ' turned into status text returned through ReportStatus, and the function returns True
        ' only when Send completes.
        Dim SMTPServerAddress As String = ""
        Dim attachmentStream As Attachment
        Dim objSMTPClient As SmtpClient
        Dim IsSuccess As Boolean = False
        Dim ExportFolder As String = ""
        Dim strRecipent As String
        Dim objMailMsg As MailMessage
        Dim IsZipNeed As Boolean
        Dim seperator As Char = ";"c
        Dim strStatus As String = String.Empty
        Try
            IsZipNeed = False

            ' A blank server name is replaced with the text "Default" before it is used as the
            ' SMTP host.
            If (String.IsNullOrEmpty(smtpServerName)) Then
                smtpServerName = "Default"
            End If

            SMTPServerAddress = smtpServerName
            If (Not String.IsNullOrEmpty(SMTPServerAddress)) Then
                objMailMsg = New MailMessage

                If (Not String.IsNullOrEmpty(SenderDisplayName)) Then
                    objMailMsg.From = New MailAddress(sender, SenderDisplayName)
                Else
                    objMailMsg.From = New MailAddress(sender, sender)
                End If

                ' Recipients are separated by semicolons and empty pieces are skipped. For
                ' example, a list with a doubled semicolon between two recipients still adds
                ' exactly two.
                For Each strRecipent In recipients.Split(seperator)
                    If Not String.IsNullOrEmpty(strRecipent) Then
                        objMailMsg.To.Add(strRecipent)
                    End If
                Next

                objMailMsg.Subject = subject
                objMailMsg.Body = body

                ' If zipping fails or is not requested, the raw file at attachmentPath is attached
                ' instead.
                If IsZipNeeded Then
                    IsZipNeed = ZipFilesAndFolders(attachmentPath, ZipfilePathName)
                End If
                'send attachment to mail
                If (IsZipNeed = True) Then
                    attachmentStream = New System.Net.Mail.Attachment(ZipfilePathName)
                Else
                    attachmentStream = New System.Net.Mail.Attachment(attachmentPath)
                End If
                objMailMsg.Attachments.Add(attachmentStream)

                Try
                    ' create an instance of the System.Net.Mail.STMPClient class supplying the
                    ' SMTP Server
                    objSMTPClient = New SmtpClient(SMTPServerAddress)

                    ' send the message
                    objSMTPClient.Send(objMailMsg)

                    ' success!
                    IsSuccess = True
                    objMailMsg.Attachments.Clear()
                    objSMTPClient = Nothing
                    attachmentStream.Dispose()


                Catch ex As SmtpFailedRecipientsException
                    IsSuccess = False
                    WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, Err.Description, "Mglob", "SendEmail" & "-" & "SMTPException", "")
                    strStatus = "Failed to deliver message to following recipients."
                    For i As Integer = 0 To ex.InnerExceptions.Length - 1
                        WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, Err.Description, "Mglob", "SendEmail - Failed to deliver message to " & ex.InnerExceptions(i).FailedRecipient, "")
                        strStatus = String.Concat(strStatus, vbNewLine, ex.InnerExceptions(i).FailedRecipient)
                    Next i

                Catch ex As SmtpException
                    IsSuccess = False
                    strStatus = strStatus & ex.Message
                    WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, Err.Description, "Mglob", "SendEmail" & "-" & "SMTPException", "")
                Catch ex As Exception
                    IsSuccess = False
                    strStatus = strStatus & ex.Message
                    WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, Err.Description, "Mglob", "SendEmail", "")
                End Try
            Else
                strStatus = strStatus & "SMTP Server name is not set. Go to Tools menu and click E-mail Settings to Enter SMTP Server name."
                WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, "SMTP Server name is not set. Go to Tools menu and click E-mail Settings to Enter SMTP Server name.", "Mglob", "SendEmail", "")
                IsSuccess = False
            End If
        Catch ex As Exception
            IsSuccess = False
            strStatus = strStatus + ex.Message
            WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, Err.Description, "Mglob", "SendEmail", "")
        Finally
            ' ReportStatus is set in Finally, so the caller gets the status text on both the
            ' success and the error path.
            ReportStatus = strStatus
        End Try
        If Not String.IsNullOrEmpty(strStatus) Then
            WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, strStatus, "Mglob", "SendEmail" & "-" & "SMTPException", "")
        End If

        Return IsSuccess
    End Function

    ''' <summary>
    ''' Root folder that AddFilesAndFolder trims from full paths to build the relative part names.
    ''' ZipFilesAndFolders must set it before each item is added.
    ''' </summary>
    Private m_ZipRootFolder As String
    ''' <summary>
    ''' Walks a folder recursively, adding each file and then descending into subfolders, or adds a
    ''' single file. It relies on m_ZipRootFolder being a prefix of strData. Errors are logged, and
    ''' the walk stops at that level.
    ''' </summary>
    Private Sub AddFilesAndFolder(ByVal strData As String, ByVal zipPackage As Package)

        Dim StrPathname As String = ""
        Try
            If (System.IO.Directory.Exists(strData)) Then
                'add all the files in folder to zip

                If (System.IO.Directory.GetFiles(strData).Length > 0) Then
                    Dim strfile As String
                    For Each strfile In System.IO.Directory.GetFiles(strData)
                        ' Removes the root folder plus one separator character. For example, with
                        ' root C:\Out, the file C:\Out\sub\r.pdf is added as sub\r.pdf.
                        StrPathname = strfile.Substring(m_ZipRootFolder.Length + 1, strfile.Length - m_ZipRootFolder.Length - 1)
                        AddFileToZip(StrPathname, strfile, zipPackage)
                    Next
                End If
                If (System.IO.Directory.GetDirectories(strData).Length > 0) Then
                    'search sub directories in current path
                    Dim subfolder As String
                    For Each subfolder In System.IO.Directory.GetDirectories(strData)
                        AddFilesAndFolder(subfolder, zipPackage)
                    Next
                End If
            ElseIf (System.IO.File.Exists(strData)) Then
                'add file to zip
                StrPathname = strData.Substring(m_ZipRootFolder.Length + 1, strData.Length - m_ZipRootFolder.Length - 1)
                AddFileToZip(StrPathname, strData, zipPackage)
            End If
        Catch ex As Exception
            WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, Err.Description, "Mglob", "AddFilesAndFolder", "")
        End Try
    End Sub

    'Writes file to pacakgein a zip file
    Private Sub AddFileToZip(ByVal relativepath As String, ByVal zipAdd As String, ByVal zipPackage As Package)

        ' Adds one file as a package part whose name comes from its relative path. A part that
        ' already exists under the same name is deleted first, so a later item with the same name
        ' replaces the earlier one.
        Dim new_relativepath As String = ""
        Dim filetype As String = ""
        Try
            If (relativepath.Contains(" ")) Then
                new_relativepath = relativepath.Replace(" ", "_")
            Else
                new_relativepath = relativepath
            End If

            ' Spaces are changed to underscores before the part URI is made, so "My Report.pdf" is
            ' stored as "My_Report.pdf".
            Dim part_Uri As Uri = PackUriHelper.CreatePartUri(New Uri(new_relativepath, UriKind.Relative))
            If (zipPackage.PartExists(part_Uri) = True) Then
                zipPackage.DeletePart(part_Uri)
            End If

            'Add part to the zip file
            filetype = MediaTypeNames.Application.Zip
            ' The content type is chosen from the file extension. .doc, .docx and .ppt keep the
            ' zip type set above, and anything not listed is stored as an octet stream.
            Select Case System.IO.Path.GetExtension(zipAdd).ToLower()
                Case ".xml"
                    filetype = MediaTypeNames.Text.Xml
                Case ".txt"
                    filetype = MediaTypeNames.Text.Plain
                Case ".rtf"
                    filetype = MediaTypeNames.Application.Rtf
                Case ".gif"
                    filetype = MediaTypeNames.Image.Gif
                Case ".jpeg"
                    filetype = MediaTypeNames.Image.Jpeg
                Case ".tiff"
                    filetype = MediaTypeNames.Image.Tiff
                Case ".pdf"
                    filetype = MediaTypeNames.Application.Pdf
                Case ".doc", ".docx", ".ppt"

                Case ".xls"
                    filetype = MediaTypeNames.Text.RichText
                Case Else
                    filetype = MediaTypeNames.Application.Octet
            End Select

            Dim pack_part As PackagePart
            pack_part = zipPackage.CreatePart(part_Uri, filetype, CompressionOption.Normal)

            Dim fileByte() As Byte = System.IO.File.ReadAllBytes(zipAdd)
            pack_part.GetStream().Write(fileByte, 0, fileByte.Length)
        Catch ex As Exception
            WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, Err.Description, "Mglob", "AddFileToZip", "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a zip package from a semicolon-separated list of files and folders and returns True
    ''' once it is flushed and closed. Items that do not exist are skipped silently. Any error
    ''' during opening or closing returns False.
    ''' </summary>
    Public Function ZipFilesAndFolders(ByVal itemToZip As String, ByVal zipFilePath As String) As Boolean
        Dim seperator As Char = ";"
        Dim zipPackage As Package
        Dim Zipstatus As Boolean = False
        Try
            Zipstatus = False
            'delete file if already exists
            If (Not String.IsNullOrEmpty(zipFilePath)) Then
                Try
                    If (System.IO.File.Exists(zipFilePath)) Then
                        System.IO.File.Delete(zipFilePath)
                    End If
                Catch ex As Exception
                    WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, Err.Description, "Mglob", "ZipFilesAndFolders", "")
                End Try
            End If

            zipPackage = Package.Open(zipFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
            Dim strItem As String

            ' For a folder, the root is the folder itself, so its contents are stored relative to
            ' it. For a file, the root is the file's own directory, so only its name becomes the
            ' part name.
            For Each strItem In itemToZip.Split(seperator)
                If (System.IO.Directory.Exists(strItem)) Then
                    'add all Folder items to package
                    m_ZipRootFolder = strItem
                    AddFilesAndFolder(strItem, zipPackage)

                ElseIf (System.IO.File.Exists(strItem)) Then
                    'add File to package could be done directly
                    Dim objFileInfo As FileInfo
                    objFileInfo = New FileInfo(strItem)
                    m_ZipRootFolder = objFileInfo.Directory.FullName
                    AddFilesAndFolder(strItem, zipPackage)
                End If
            Next

            Zipstatus = True
            zipPackage.Flush()
            zipPackage.Close()

        Catch ex As Exception
            Zipstatus = False
            WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, Err.Description, "Mglob", "ZipFilesAndFolders", "")
        End Try
        Return Zipstatus
    End Function

    ''' <summary>
    ''' Like ShowReportViewer_Email, but it can rename result columns before the Mailer is built.
    ''' The Mailer gets the raw title while the Report Name header gets the cleaned one. The
    ''' connection is closed on every non-error path, including when it never opened.
    ''' </summary>
    Public Function ShowReportViewerEX_Email(ByVal strReportTitle As String, ByVal strQuery As String, ByVal strDBFullPath As String, ByVal strTimeStampFolderPath As String, ByVal strExportFormat As String, ByVal ToAddress As String, ByVal senderaddress As String, ByVal smtpServerName As String, ByVal Subject As String, ByVal body As String, ByVal IsZipNeed As Boolean, Optional ByVal FieldDisplayName As String = "", Optional ByVal strDomainName As String = "Nothing", Optional ByVal strHostName As String = "Nothing") As Boolean

        Dim blnDisplayed As Short = 0
        Dim strSQLQuery As String = String.Empty
        Dim oConnection As OleDbConnection = Nothing
        Dim oDataAdapter As OleDbDataAdapter = Nothing
        Dim Dt As DataSet = Nothing
        Dim iPosition As Integer
        Dim Values As Object = New Object
        Dim oRs As Object = Nothing
        Dim DisplayName() As String = Nothing
        Dim strRepName As String = ""
        Dim blnDatabaseOpen As Boolean = False
        Dim objdataAdapter As SqlDataAdapter = Nothing
        Dim sqlConnectionportal As SqlConnection = Nothing
        Dim blnEvalMode As Boolean = False
        Dim objMailere As Mailer

        Try

            strRepName = strReportTitle
            If (GB_FullVersion) Then
                blnEvalMode = False
            Else
                blnEvalMode = True
            End If

            If ISEmpty(strQuery) Then Exit Try
            Cursor.Current = Cursors.WaitCursor
            If BackEndDatabase = 0 Then
                blnDatabaseOpen = OpenOLEDBConnection(oConnection, strDBFullPath)
            Else
                blnDatabaseOpen = ReportExportForm.OpenSQLConnection(sqlConnectionportal, strDBFullPath)
            End If


            If blnDatabaseOpen Then
                If BackEndDatabase = 0 Then
                    oDataAdapter = New OleDb.OleDbDataAdapter(strQuery, oConnection)
                    Dt = New DataSet
                    oDataAdapter.Fill(Dt, "ResultTable")
                Else
                    objdataAdapter = New SqlClient.SqlDataAdapter(strQuery, sqlConnectionportal)
                    Dt = New DataSet
                    objdataAdapter.Fill(Dt, "ResultTable")
                End If
                Err.Clear()
                If Not (ISEmpty(FieldDisplayName)) Then
                    ' The display names are split on tabs and the first piece is skipped. For
                    ' example, a tab followed by Name, a tab and Size renames column 0 to Name and
                    ' column 1 to Size.
                    DisplayName = FieldDisplayName.Split(vbTab)
                    For iPosition = 1 To DisplayName.GetLength(0) - 1
                        Dt.Tables("ResultTable").Columns(iPosition - 1).ColumnName = DisplayName(iPosition)
                    Next
                End If
                strRepName = strRepName.Replace(":", "-")
                strRepName = strRepName.Replace("/", "-")
                strRepName = strRepName.Replace("=", "-")

                strTotalUnits = CommonProject.Valuestore.WindowsEvalLimit
                If strTotalUnits = "Unlimited" Then
                    lngTotalUnits = -1
                ElseIf Not (ISEmpty(strTotalUnits)) Then
                    lngTotalUnits = CLng(strTotalUnits)
                Else
                    lngTotalUnits = CLng(EVAL_RECORD_COUNT)
                End If
                objMailere = New Mailer("Admin Report Kit for Windows Enterprise", ARKWE, VersionNumber, strReportTitle, strTimeStampFolderPath, ReportExportFolderPath("ARKWEErrorLog.Log"), blnEvalMode, lngTotalUnits, smtpServerName, senderaddress)
                objMailere.AddReportHeader("Report Name", strRepName)

            End If

            If BackEndDatabase = 0 Then
                CloseOLEDBConnection(oConnection)
            Else
                ReportExportForm.CloseSQLConnection(sqlConnectionportal, False)
            End If

            Exit Try

        Catch ex As Exception
            WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, Err.Description, "Main", "ShowReportViewerEx_Email", "")
            blnDisplayed = False
        Finally
            objMailere = Nothing
        End Try
L0:
        Return blnDisplayed
    End Function
    ''' <summary>
    ''' Does no database work of its own: it cleans the title, sets the evaluation limit and hands
    ''' the query and database path to the Mailer's schedule-mode send. An empty query skips
    ''' everything, and errors are logged.
    ''' </summary>
    Public Function SendEmailSchedule(ByVal strReportTitle As String, ByVal strQuery As String, ByVal strDBFullPath As String, ByVal strTimeStampFolderPath As String, ByVal strExportFormat As String, ByVal ToAddress As String, ByVal senderaddress As String, ByVal smtpServerName As String, ByVal Subject As String, ByVal body As String, ByVal IsZipNeed As Boolean, Optional ByVal FieldDisplayName As String = "", Optional ByVal strDomainName As String = "Nothing", Optional ByVal strHostName As String = "Nothing") As Boolean


        Dim strRepName As String = ""
        Dim blnDisplayed As Short = 0
        Dim blnEvalMode As Boolean = False
        Dim objMailere As Mailer

        Try

            strRepName = strReportTitle
            If (GB_FullVersion) Then
                blnEvalMode = False
            Else
                blnEvalMode = True
            End If

            If ISEmpty(strQuery) Then Exit Try
            Cursor.Current = Cursors.WaitCursor

            strRepName = strRepName.Replace(":", "-")
            strRepName = strRepName.Replace("/", "-")
            strRepName = strRepName.Replace("=", "-")

            strTotalUnits = CommonProject.Valuestore.WindowsEvalLimit
            If strTotalUnits = "Unlimited" Then
                lngTotalUnits = -1
            ElseIf Not (ISEmpty(strTotalUnits)) Then
                lngTotalUnits = CLng(strTotalUnits)
            Else
                lngTotalUnits = CLng(EVAL_RECORD_COUNT)
            End If

            objMailere = New Mailer("Admin Report Kit for Windows Enterprise", ARKWE, VersionNumber, strReportTitle, strTimeStampFolderPath, ReportExportFolderPath("ARKWEErrorLog.Log"), blnEvalMode, lngTotalUnits, smtpServerName, senderaddress)
            objMailere.AddReportHeader("Report Name", strRepName)

            ' The SQL path reads its server, credentials and authentication mode from
            ' ADConnectionManager, not from this module's properties, so those shared values must
            ' already be set.
            If BackEndDatabase = 0 Then
                objMailere.SendMailInScheduleModeUsingMDB(ToAddress, Subject, body, strExportFormat, IsZipNeed, strQuery, strDBFullPath, "", False, Nothing, "", Nothing, Nothing, Nothing, False, Nothing, "", "", Nothing, gstrLicenseType)
            Else
                objMailere.SendMailInScheduleMode(ToAddress, Subject, body, strExportFormat, IsZipNeed, strQuery, ADConnectionManager.CurrentAuthMode, strDBFullPath, ADConnectionManager.SQLServerName, ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword, "", False, Nothing, "", Nothing, Nothing, Nothing, False, Nothing, "", "", gstrLicenseType)
            End If
            Exit Try

        Catch ex As Exception
            WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, Err.Description, "mGlob", "SendEmailSchedule", "")
            blnDisplayed = False
        Finally
            objMailere = Nothing
        End Try
L0:
        Return blnDisplayed

    End Function


    ''' <summary>
    ''' Always replaces the passed reference with a new Jet 4.0 connection to the given file. It
    ''' returns False on any open failure, leaving the new connection closed but assigned.
    ''' </summary>
    Public Function OpenOLEDBConnection(ByRef dbConnection As OleDbConnection, ByVal DataSource As String) As Boolean
        Dim isSuccess As Boolean = False
        Try
            dbConnection = New OleDb.OleDbConnection("Provider = Microsoft.jet.oledb.4.0; data source = " & DataSource)
            dbConnection.Open()
            isSuccess = True
        Catch ex As Exception
            isSuccess = False
        End Try
        Return isSuccess
    End Function

    ''' <summary>
    ''' Closes, disposes and clears the connection whether or not it was open. A Nothing reference
    ''' makes the state check throw, and that exception is swallowed.
    ''' </summary>
    Public Sub CloseOLEDBConnection(ByRef dbConnection As OleDbConnection)

        Try

            If dbConnection.State = ConnectionState.Open Then
                dbConnection.Close()
                dbConnection.Dispose()
                dbConnection = Nothing
            End If

            If Not dbConnection Is Nothing Then
                dbConnection.Close()
                dbConnection.Dispose()
                dbConnection = Nothing
            End If


        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Turns an export file name into display text: the first ten characters, formatted as a long
    ''' date, then two spaces and the rest of the name after the eleventh character. Unparsable text
    ''' is logged and returns an empty string.
    ''' </summary>
    Public Function GetArchive_FormatDetails(ByVal inputpath As String) As String
        Dim strValue As String = String.Empty
        Dim strlist As String = String.Empty
        Dim strFormat As String = String.Empty
        Try
            Call GetExportDateandTime((System.IO.Path.GetFileName(inputpath)), strlist, strFormat)
            strValue = FormatDateTime(strlist, DateFormat.LongDate)
            strValue = strValue + Space(2) + strFormat
        Catch ex As Exception
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "GetExportDateandTime", "")
        End Try
        Return strValue
    End Function

    ''' <summary>
    ''' Splits a name at fixed positions. For "ABCDEFGHIJ_KLMNOPQRS", the first output gets
    ''' ABCDEFGHIJ and times gets KLMNOPQRS, dropping the character at index 10. A name shorter than
    ''' 11 characters throws on the second slice, so the error is logged and times is left as it
    ''' was.
    ''' </summary>
    Public Sub GetExportDateandTime(ByVal inputstring As String, ByRef outputstring As String, ByRef times As String)
        Try
            If inputstring <> "" Then
                outputstring = inputstring.Substring(0, EVAL_RECORD_COUNT)
                times = inputstring.Substring(11)
            End If
        Catch ex As Exception
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "", "GetExportDateandTime")
        End Try

    End Sub

    ''' <summary>
    ''' Reads the database profile XML and returns the DATABASE value of the first row where it is
    ''' non-empty. The Windows flag, server name and user name are filled from the same row. A
    ''' missing file or no matching row returns an empty string and leaves the ByRef values
    ''' untouched.
    ''' </summary>
    Public Function FindDatabase(ByVal FilePath As String, ByRef blnIsWindows As Boolean, ByRef strSQLServerName As String, ByRef strSQlServerUserName As String) As String

        ' search database in a file & open it
        Dim DBId As String = String.Empty
        Dim dsDatabaseProfile As DataSet = New DataSet(DATABASE_PROFILE)
        Dim drrData() As DataRow

        Try
            'If file exists, then read the content to get the database name
            If System.IO.File.Exists(FilePath) Then
                dsDatabaseProfile.ReadXml(FilePath)
                If dsDatabaseProfile.Tables.Count > 0 Then
                    ' Quotes("") yields '', so the filter keeps rows whose DATABASE is not empty.
                    ' If the table is missing, the indexer returns Nothing and the resulting error
                    ' is logged.
                    drrData = dsDatabaseProfile.Tables("Database Details").Select("[DATABASE]<>" & Quotes(""))
                    For Each dr In drrData
                        ' There might be more than one record here
                        ' Take only 1
                        DBId = dr("DATABASE").ToString
                        blnIsWindows = dr("Iswindows").ToString
                        strSQLServerName = dr("SQLServerName").ToString
                        strSQlServerUserName = dr("SQLServerUserName").ToString
                        Exit For
                    Next
                End If
            End If

        Catch ex As Exception
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "FindDatabase", "")
        End Try
L0:
        Return DBId
    End Function


    ''' <summary>
    ''' Opens an ADODB connection to the named catalog only when the back end is SQL Server. For the
    ''' Jet back end it returns False and leaves objCnSrc as Nothing, because the reference is
    ''' cleared first.
    ''' </summary>
    Public Function OpenDBConnectionEx(ByRef objCnSrc As Object, ByVal strDestDBId As String) As Boolean
        ' Opens connection for selected server type
        Dim blnDBOpened As Boolean
        Dim io As Integer
        Dim szCode As String = String.Empty
        Dim szMsg As String = String.Empty

        Dim PrevConnectionString As String
        PrevConnectionString = ""
        blnDBOpened = False
        objCnSrc = Nothing
        ' Create the connection object
        Try
            If BackEndDatabase = BackEndKind.SQL Then
                objCnSrc = CreateObject("ADODB.Connection")
                If CurrentAuthMode = AuthenticationMode2.SQLAuthentication Then
                    Dim objBuilder As New System.Data.Common.DbConnectionStringBuilder()
                    ' The connection string builder quotes the user and password values as needed,
                    ' so a semicolon inside a password cannot split the string into extra
                    ' keywords.
                    objBuilder.ConnectionString = "Provider=sqloledb;" & "Data Source=" & SQLServerName & ";" & "Initial Catalog=" & strDestDBId
                    objBuilder("User ID") = SQLServerUserName
                    objBuilder("Password") = SQLServerUserPassword
                    objCnSrc.ConnectionString = objBuilder.ConnectionString
                ElseIf (CurrentAuthMode = AuthenticationMode2.WindowsAuthentication) Then
                    objCnSrc.ConnectionString = "Provider=sqloledb;" & "Data Source=" & SQLServerName & ";" & "Initial Catalog=" & strDestDBId & ";" & "Integrated Security=SSPI"
                End If
                objCnSrc.open()
                blnDBOpened = True
            End If

        Catch ex As Exception
            io = Err.Number
            szMsg = Err.Description
            blnDBOpened = False
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "OpenDBConnectionEx", "")
        End Try
        Return blnDBOpened

    End Function

    ''' <summary>
    ''' Acts only for the SQL back end. With the Jet back end the reference is left as it is, which
    ''' is why callers pick between this and CloseConnection. Errors are logged and execution
    ''' continues.
    ''' </summary>
    Public Sub CloseDBConnectionEx(ByRef objCnSrc As Object)
        On Error GoTo L0

        If BackEndDatabase = BackEndKind.SQL Then
            Err.Clear()

            If Not (objCnSrc Is Nothing) Then
                Err.Clear()

                If objCnSrc.state = 1 Then
                    objCnSrc.Close()
                End If
                Err.Clear()
                objCnSrc = Nothing
            End If
        End If

        Exit Sub
L0:
        WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "CloseDBConnectionEx", "")
        Resume Next
    End Sub

    ''' <summary>
    ''' Same rules as CloseDBConnectionEx, applied to a recordset: it does nothing unless the back
    ''' end is SQL Server.
    ''' </summary>
    Public Sub CloseRecordsetEx(ByRef objRsSrc As Object)
        On Error GoTo L0

        If BackEndDatabase = BackEndKind.SQL Then
            Err.Clear()

            If Not (objRsSrc Is Nothing) Then
                Err.Clear()

                If objRsSrc.state = 1 Then
                    objRsSrc.Close()
                End If
                Err.Clear()
                objRsSrc = Nothing
            End If
        End If

        Exit Sub

L0:
        WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "CloseRecordsetEx", "")
        Resume Next

    End Sub


    ''' <summary>
    ''' For the SQL back end it reuses or creates a recordset, closes it if open, and opens the
    ''' query with a keyset, optimistic cursor. With the Jet back end it does nothing and returns
    ''' False.
    ''' </summary>
    Public Function OpenRecordsetEx(ByRef objCnSrc As Object, ByRef objRsSrc As Object, ByVal strQuery As String) As Boolean
        OpenRecordsetEx = False

        Try
            If BackEndDatabase = BackEndKind.SQL Then

                If objRsSrc Is Nothing Then
                    objRsSrc = CreateObject("ADODB.Recordset")
                End If

                If (objRsSrc.state = 1) Then
                    objRsSrc.Close()
                End If

                Err.Clear()
                objRsSrc.open(strQuery, objCnSrc, CursorType.adOpenKeyset, LockType.adLockOptimistic)
                OpenRecordsetEx = True
            End If

        Catch ex As Exception
            OpenRecordsetEx = False
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "OpenRecordsetEx", "")
        End Try

    End Function

    ''' <summary>
    ''' Same as OpenRecordsetEx, but it sets the cursor location.
    ''' </summary>
    Public Function OpenRecordsetEx_WithLocation(ByRef objCnSrc As Object, ByRef objRsSrc As Object, ByVal strQuery As String, Location As CursorLocation) As Boolean
        OpenRecordsetEx_WithLocation = False

        Try


            If BackEndDatabase = BackEndKind.SQL Then

                ' The location is applied only to a newly created recordset, so a recordset passed
                ' in keeps whatever location it already had.
                If objRsSrc Is Nothing Then
                    objRsSrc = CreateObject("ADODB.Recordset")
                    objRsSrc.CursorLocation = Location
                End If
                If (objRsSrc.state = 1) Then
                    objRsSrc.Close()
                End If
                Err.Clear()

                objRsSrc.open(strQuery, objCnSrc, CursorType.adOpenKeyset, LockType.adLockOptimistic)
                OpenRecordsetEx_WithLocation = True
            End If

        Catch ex As Exception
            OpenRecordsetEx_WithLocation = False
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "OpenRecordsetExWithLocation", "")
        End Try

    End Function

    ''' <summary>
    ''' Writes an empty DATABASEPROFILE XML file when none exists, so the shared
    ''' CreateDatabaseXMLFile always finds a file to update. Errors are logged.
    ''' </summary>
    Public Sub CheckandCreateDatabaseSettings(ByVal SettingsFileName As String, ByVal Database As String, Optional ByVal IsWindows As Boolean = False, Optional SQLServerName As String = "", Optional SQLServerUserName As String = "")
        Dim dsDatabaseProfile As DataSet = New DataSet(DATABASE_PROFILE)
        Try

            If Not System.IO.File.Exists(SettingsFileName) Then
                'Create the file if doesn't exists
                dsDatabaseProfile.WriteXml(SettingsFileName)
            End If
            ARKWECommon.mGlob.CreateDatabaseXMLFile(SettingsFileName, Database, IsWindows, SQLServerName, SQLServerUserName, Nothing, 0)
        Catch ex As Exception
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "CheckandCreateDatabaseSettings", "")
        Finally
            dsDatabaseProfile = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Returns the BackEnd value of the first row whose TaskName matches, and sets IsSingleDB from
    ''' the same row. With no match, it returns an empty string and leaves IsSingleDB as it was.
    ''' </summary>
    Public Function FindTaskBackEndDB(ByVal FilePath As String, ByVal TaskName As String, ByRef IsSingleDB As Boolean) As String

        ' search database in a file & open it
        Dim DBId As String = String.Empty
        Dim dsDatabaseProfile As DataSet = New DataSet(SCHEDULE_PROFILE)
        Dim drrData() As DataRow

        Try
            'If file exists, then read the content to get the database name
            If System.IO.File.Exists(FilePath) Then
                dsDatabaseProfile.ReadXml(FilePath)
                If dsDatabaseProfile.Tables.Count > 0 Then
                    ' Quotes escapes single quotes in the task name so the DataTable.Select filter
                    ' stays one literal.
                    drrData = dsDatabaseProfile.Tables("Database Details").Select("[TaskName]=" & Quotes(TaskName))
                    For Each dr In drrData
                        ' There might be more than one record here
                        ' Take only 1
                        DBId = dr("BackEnd").ToString

                        'If database option not added in schedule.xml file then assign single database export as false
                        If (dsDatabaseProfile.Tables("Database Details").Columns.Count <= 2) Then
                            IsSingleDB = False
                            Exit For
                        End If
                        ' This point is reached only when the table has more than two columns. The
                        ' stored text must convert to Boolean, or the error is logged and the
                        ' BackEnd value already read is still returned.
                        IsSingleDB = dr("IsSingleDatabaseSupported").ToString
                        Exit For
                    Next
                End If
            End If

        Catch ex As Exception
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "FindTaskBackEndDB", "")
        End Try
L0:
        Return DBId
    End Function

    ''' <summary>
    ''' Returns the EnumMode value of the first row for the task, or 0 when the file, table or row
    ''' is missing. Errors are logged.
    ''' </summary>
    Public Function FindEnumMode(ByVal FilePath As String, ByVal TaskName As String, ByRef EnumMode As Boolean) As Integer

        ' search database in a file & open it
        Dim enummothod As Integer = 0
        Dim dsDatabaseProfile As DataSet = New DataSet(SCHEDULE_PROFILE)
        Dim drrData() As DataRow

        Try
            'If file exists, then read the content to get the Enum mode
            If System.IO.File.Exists(FilePath) Then
                dsDatabaseProfile.ReadXml(FilePath)
                If dsDatabaseProfile.Tables.Count > 0 Then
                    drrData = dsDatabaseProfile.Tables("Database Details").Select("[TaskName]=" & Quotes(TaskName))
                    For Each dr In drrData
                        ' There might be more than one record here
                        ' Take only 1
                        enummothod = dr("EnumMode")
                        Exit For
                    Next
                End If
            End If

        Catch ex As Exception
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "FindTaskBackEndDB", "")
        End Try
L0:
        Return enummothod
    End Function

    ''' <summary>
    ''' A server name is always required. Username and password are also required only when
    ''' IsWindows is False, that is, for SQL authentication.
    ''' </summary>
    Public Function IsValidDBInputs(ByVal Servername As String, ByVal IsWindows As Boolean, ByVal Username As String, ByVal password As String) As Boolean
        ' validating database details
        Dim blnValid As Boolean = False
        Try
            'To check servername is empty or not

            If (String.IsNullOrEmpty(Servername)) Then
                Exit Try
            End If
            If (IsWindows = False) Then
                If (String.IsNullOrEmpty(Username)) Then
                    ' Username empty in SQL Authentication
                    Exit Try
                End If
                If (String.IsNullOrEmpty(password)) Then
                    ' Password empty in SQL Authentication
                    Exit Try
                End If
            End If
            blnValid = True
        Catch ex As Exception
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "IsValidDBInputs", "")
        End Try
L0:
        Return blnValid
    End Function
End Module
