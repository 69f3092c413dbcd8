Option Strict Off
Option Explicit On


Imports System
Imports System.ComponentModel
Imports System.Reflection
Imports System.IO
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports System.Data
Imports System.DirectoryServices
Imports System.Management


Partial Public Module mGlob

    Public Delegate Sub testEventHandler()

    ''' <summary>
    ''' Layout of the Win32 APPBARDATA structure; the caller must set cbSize to the structure size
    ''' before passing it to the shell.
    ''' </summary>
    Structure APPBARDATA
        Public cbSize As Integer
        Public hwnd As Integer
        Public uCallbackMessage As Integer
        Public uEdge As Integer
        Public rc As RECT
        Public lParam As Integer
    End Structure

    Structure BrowseInfo
        Public hWndOwner As Integer
        Public pIDLRoot As Integer
        Public pszDisplayName As Integer
        Public lpszTitle As Integer
        Public ulFlags As Integer
        Public lpfnCallback As Integer
        Public lParam As Integer
        Public iImage As Integer
    End Structure

    ''' <summary>
    ''' Field order and LPWStr marshalling must match the native DOMAIN_CONTROLLER_INFO layout, or
    ''' the strings read back will be shifted.
    ''' </summary>
    Private Structure DOMAIN_CONTROLLER_INFO
        <MarshalAs(UnmanagedType.LPWStr)> Public DomainControllerName As String
        <MarshalAs(UnmanagedType.LPWStr)> Public DomainControllerAddress As String
        <MarshalAs(UnmanagedType.U4)> Public DomainControllerAddressType As DcAddressType
        Public DomainGuid As Guid
        <MarshalAs(UnmanagedType.LPWStr)> Public DomainName As String
        <MarshalAs(UnmanagedType.LPWStr)> Public DnsForestName As String
        <MarshalAs(UnmanagedType.U4)> Public Flags As DsGetDcNameFlags
        <MarshalAs(UnmanagedType.LPWStr)> Public DcSiteName As String
        <MarshalAs(UnmanagedType.LPWStr)> Public ClientSiteName As String
    End Structure

    Private Enum DcAddressType As UInteger
        DS_INET_ADDRESS = 1
        DS_NETBIOS_ADDRESS = 2
    End Enum

    ''' <summary>
    ''' Values follow the DsGetDcName flag bits and may be combined with Or. &amp;H80000000 is the
    ''' sign bit, so DS_RETURN_FLAT_NAME is negative as an Integer.
    ''' </summary>
    Private Enum DsGetDcNameFlags As Integer
        DS_FLAGS_NONE = &H0
        DS_FORCE_REDISCOVERY = &H1
        DS_DIRECTORY_SERVICE_REQUIRED = &H10
        DS_DIRECTORY_SERVICE_PREFERRED = &H20
        DS_GC_SERVER_REQUIRED = &H40
        DS_PDC_REQUIRED = &H80
        DS_BACKGROUND_ONLY = &H100
        DS_IP_REQUIRED = &H200
        DS_KDC_REQUIRED = &H400
        DS_TIMESERV_REQUIRED = &H800
        DS_WRITABLE_REQUIRED = &H1000
        DS_GOOD_TIMESERV_PREFERRED = &H2000
        DS_AVOID_SELF = &H4000
        DS_ONLY_LDAP_NEEDED = &H8000
        DS_IS_FLAT_NAME = &H10000
        DS_IS_DNS_NAME = &H20000
        DS_RETURN_DNS_NAME = &H40000000
        DS_RETURN_FLAT_NAME = &H80000000
    End Enum


    ''' <summary>
    ''' These three enums repeat the ADO numeric values so they can be passed to late-bound ADODB
    ''' objects.
    ''' </summary>
    Public Enum CursorLocationEnum
        adUseServer = 2
        adUseClient = 3
    End Enum

    Public Enum CursorTypeEnum
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum

    Public Enum EvalTypeEnum
        Expired = 0
        Eval = 1
        Full = 2
        NFR = 3
        Corporate = 4
        Consulting = 5
    End Enum

    Public Enum LockTypeEnum
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
        adLockBatchOptimistic = 4
    End Enum


    ''' <summary>
    ''' Field order is left, top, right, bottom, as in the Win32 RECT that APPBARDATA embeds.
    ''' </summary>
    Structure RECT
        Dim LeftEdge As Integer
        Dim Top As Integer
        Dim RightEdge As Integer
        Dim Bottom As Integer
    End Structure

    Public Enum ObjectType
        'User
        User = 1
        'Group
        Group = 2
        'Wellknown Users Like Domain Guest,Domain Admins
        WellKnownSid = 3
    End Enum

    ''' <summary>
    ''' BrowserService is 0, so an unassigned field of this type means browser-service enumeration.
    ''' </summary>
    Public Enum ServerEnumeration
        ActiveDirectory = 1
        BrowserService = 0
    End Enum

    Public Enum AuthenticationMode
        WindowsAuthentication
        SQLAuthentication
    End Enum

    Public Enum MoudlesShowOption
        ShowAll
        LicensedModules
    End Enum

    Public Enum DatabaseOption
        MDB
        SQL
    End Enum

    Public Enum SQLDatabaseCreation
        SingleDB = 0
        MultipleDB = 1
        ''' <summary>The UI's names: the SQL Server database is made by the program (1) or stands already (0).</summary>
        AlreadyExecuted = 0
        FirstTimeExecute = 1
        FileExists = 0
        CreateNew = 1
        Create = 1
        BuildinSQL = 1
        SPecifySQl = 0
        NewDatabases = 1
        ExistingDatabases = 0
    End Enum


    Public Enum UserFlagEnum
        ADS_UF_SCRIPT = &H1 'The logon script is executed. 
        ADS_UF_ACCOUNTDISABLE = &H2 'The user account is disabled. 
        ADS_UF_HOMEDIR_REQUIRED = &H8 'The home directory is required. 
        ADS_UF_LOCKOUT = &H10 'The account is currently locked out. 
        ADS_UF_PASSWD_NOTREQD = &H20 'No password is required. 
        ADS_UF_PASSWD_CANT_CHANGE = &H40 'The user cannot change the password. 
        ADS_UF_ENCRYPTED_TEXT_PASSWORD_ALLOWED = &H80 'The user can send an encrypted password. 
        ADS_UF_TEMP_DUPLICATE_ACCOUNT = &H100 'This is an account for users whose primary account is in another domain. This account provides user access to this domain, but not to any domain that trusts this domain. Also known as a local user account. 
        ADS_UF_NORMAL_ACCOUNT = &H200 'This is a default account type that represents a typical user. 
        ADS_UF_INTERDOMAIN_TRUST_ACCOUNT = &H800 'This is a permit to trust an account for a system domain that trusts other domains. 
        ADS_UF_WORKSTATION_TRUST_ACCOUNT = &H1000 'This is a computer account for a computer that is running Microsoft Windows NT 4.0 Workstation, Microsoft Windows NT 4.0 Server, Microsoft Windows 2000 Professional, or Windows 2000 Server and is a member of this domain. 
        ADS_UF_SERVER_TRUST_ACCOUNT = &H2000 'This is a computer account for a backup domain controller that is a member of this domain. 
        ADS_UF_DONT_EXPIRE_PASSWD = &H10000 'The password for this account will never expire. 
        ADS_UF_MNS_LOGON_ACCOUNT = &H20000
        ADS_UF_SMARTCARD_REQUIRED = &H40000 'The user must log on using a smart card. 
        ADS_UF_TRUSTED_FOR_DELEGATION = &H80000 'The service account (user or computer account), under which a service runs, is trusted for Kerberos delegation. Any such service can impersonate a client requesting the service. To enable a service for Kerberos delegation, you must set this flag on the userAccountControl property of the service account. 
        ADS_UF_NOT_DELEGATED = &H100000 'The security context of the user will not be delegated to a service even if the service account is set as trusted for Kerberos delegation. 
        ADS_UF_USE_DES_KEY_ONLY = &H200000 'Restrict this principal to use only Data Encryption Standard (DES) encryption types for keys. 
        ADS_UF_DONT_REQUIRE_PREAUTH = &H400000 'This account does not require Kerberos pre-authentication for logon. 
        ADS_UF_PASSWORD_EXPIRED = &H800000 'The user password has expired. This flag is created by the system using data from the Pwd-Last-Set attribute and the domain policy. 
        ADS_UF_TRUSTED_TO_AUTHENTICATE_FOR_DELEGATION = &H1000000 'The account is enabled for delegation. This is a security-sensitive setting; accounts with this option enabled should be tightly controlled. This setting allows a service running under the account to assume a client's identity and authenticate as that user to other remote servers on the network. 
        ADS_UF_PARTIAL_SECRETS_ACCOUNT = &H4000000 'The object is configured for Read Only Active Directory.
    End Enum

    Public Enum TaskTypeEnum
        TaskTypeUnknown = -1
        TaskTypeStandard = 0
        TaskTypeBuiltin = 1

    End Enum
    Public Enum VSSEvalType
        VSSEvalTypeExpired = 0
        VssEvalTypeEval = 1
        VssEvalTypeFull = 2
        VssEvalTypeFullFeature = 3
        VssEvalTypeCorporate = 4
        VssEvalTypeConsulting = 5
        VssEvalTypeFree = 6
    End Enum

    ''' <summary>
    ''' Appends one error line to the task configuration log. Any failure is swallowed, so logging
    ''' never raises to the caller.
    ''' </summary>
    Public Sub WriteToTaskConfigLog(ByVal aErrorNumber As Integer, ByVal aErrorMessage As String, ByVal aObjectName As String, ByVal aFunctionName As String)
        On Error GoTo ErrorHandler
        Dim FileNum As Short
        Dim SpaceCount As Short
        ' Writes the header for a new file and closes its own file number before this one is
        ' taken.
        InitTaskConfigLog()
        FileNum = FreeFile()
        FileOpen(FileNum, CurrentPath("HyperVSuiteTaskConfigLog.Log", True), OpenMode.Append)
        SpaceCount = 90 - Len(aObjectName & "-" & aFunctionName)
        ' Print adds no line break, so date, time and entry end up on one line, e.g. "MM-DD-YYYY
        ' HH:MM:SS   Object-Function<tab>number<tab>message".
        Print(FileNum, Format(Month(Now), "0#") & "-" & Format(DateAndTime.Day(Now), "0#") & "-" & Format(Year(Now), "####"))
        Print(FileNum, " " & Format(Hour(Now), "0#") & ":" & Format(Minute(Now), "0#") & ":" & Format(Second(Now), "0#"))
        PrintLine(FileNum, Space(3) & aObjectName & "-" & aFunctionName & vbTab & CStr(aErrorNumber) & vbTab & aErrorMessage)
CleanUp:
        If FileNum <> 0 Then
            FileClose(FileNum)
        End If
        Exit Sub
ErrorHandler:
        Resume CleanUp
    End Sub

    ''' <summary>
    ''' Writes the header only once, when the log file does not yet exist. Errors are ignored.
    ''' </summary>
    Public Sub InitTaskConfigLog()
        On Error Resume Next
        Dim IsNewFile As Boolean
        Dim FileNum As Short
        FileNum = FreeFile()
        ' Must run before FileOpen, because Append creates the file and the check would then never
        ' see it as new.
        IsNewFile = (Len(Dir(CurrentPath("HyperVSuiteTaskConfigLog.Log", True), FileAttribute.Normal)) = 0)
        FileOpen(FileNum, CurrentPath("HyperVSuiteTaskConfigLog.Log", True), OpenMode.Append)
        If IsNewFile Then
            PrintLine(FileNum, Space(24) & DefaultCaption & Space(1))
            PrintLine(FileNum, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(FileNum, CopyRight)
            PrintLine(FileNum, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(FileNum, "Current Server   : " & Environ("COMPUTERNAME"))
            PrintLine(FileNum, "Operating System : " & My.Computer.Info.OSFullName)
            PrintLine(FileNum, "-----------------------------------------------------------------------------------------------------------")
        End If
        FileClose(FileNum)
    End Sub

    ''' <summary>
    ''' Makes sure the settings file exists, then adds or updates this task's row in it.
    ''' </summary>
    Public Sub CheckandCreateTaskSettings(ByVal SettingsFileName As String, ByVal TaskName As String, ByVal BackEnd As String, ByVal IsSingleDB As Boolean, ByVal EnumMode As Short)
        Dim dsSettings As New DataSet(SCHEDULE_PROFILE)
        Try
            If Not File.Exists(SettingsFileName) Then
                ' An empty DataSet writes only a Schedules root element. Reading it back gives
                ' zero tables, which sends CreateTaskXMLFile down its table-creation branch.
                dsSettings.WriteXml(SettingsFileName)
            End If
            CreateTaskXMLFile(SettingsFileName, TaskName, BackEnd, IsSingleDB, EnumMode)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "CheckandCreateTaskSettings")
        Finally
            dsSettings = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Adds or updates the row for TaskName. Columns are filled by position: 0 TaskName, 1 BackEnd,
    ''' 2 IsSingleDatabaseSupported, 3 EnumMode. Columns are untyped, so the Boolean and Short are
    ''' kept as text.
    ''' </summary>
    Public Sub CreateTaskXMLFile(ByVal FilePath As String, ByVal TaskName As String, ByVal BackEnd As String, ByVal IsSingleDb As Boolean, ByVal EnumMode As Short)
        Dim dsTask As New DataSet(SCHEDULE_PROFILE)
        Dim dtTask As DataTable
        Dim drNew As DataRow
        Dim drTask As DataRow
        Try
            dsTask.ReadXml(FilePath)
            ' No table means a new or empty settings file, so the table is built here with
            ' TaskName as its key.
            If dsTask.Tables.Count <= 0 Then
                dtTask = New DataTable("Database Details")
                dtTask.Columns.Add("TaskName")
                dtTask.Columns.Add("BackEnd")
                dtTask.Columns.Add("IsSingleDatabaseSupported")
                dtTask.Columns.Add("EnumMode")
                dtTask.PrimaryKey = New DataColumn() {dtTask.Columns("TaskName")}
                drNew = dtTask.NewRow()
                drNew(0) = TaskName
                drNew(1) = BackEnd
                drNew(2) = IsSingleDb
                drNew(3) = EnumMode
                dtTask.Rows.Add(drNew)
                drNew = Nothing
                If Not dsTask.Tables.Contains(dtTask.TableName) Then
                    dsTask.Tables.Add(dtTask)
                End If
                dtTask = Nothing
            Else
                ' The key is not stored in the XML, so it is set again after every load; Rows.Find
                ' throws without it. Duplicate task names in the file make this throw, and the
                ' file is then left unchanged.
                dsTask.Tables(0).PrimaryKey = New DataColumn() {dsTask.Tables(0).Columns("TaskName")}
                ' Only the first table is used, so the task table must stay first in the file.
                drTask = dsTask.Tables(0).Rows.Find(TaskName)
                If drTask IsNot Nothing Then
                    drTask(0) = TaskName
                    drTask(1) = BackEnd
                    drTask(2) = IsSingleDb
                    drTask(3) = EnumMode
                Else
                    drTask = dsTask.Tables(0).NewRow()
                    drTask(0) = TaskName
                    drTask(1) = BackEnd
                    drTask(2) = IsSingleDb
                    drTask(3) = EnumMode
                    dsTask.Tables(0).Rows.Add(drTask)
                End If
                drTask = Nothing
            End If
            dsTask.AcceptChanges()
            ' Rewrites the whole file from the DataSet. Nothing is written if an earlier step
            ' failed.
            dsTask.WriteXml(FilePath)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "CreateTaskXMLFile")
        Finally
            dsTask = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the row for TaskName if present. The file is rewritten even when no row matched.
    ''' </summary>
    Public Sub RemoveFromTaskXML(ByVal FilePath As String, ByVal TaskName As String)
        Dim dsTask As New DataSet(SCHEDULE_PROFILE)
        Dim RowIndex As Integer
        Try
            dsTask.ReadXml(FilePath)
            If dsTask.Tables.Count > 0 Then
                dsTask.Tables(0).PrimaryKey = New DataColumn() {dsTask.Tables(0).Columns("TaskName")}
                RowIndex = 0
                ' Find returns Nothing for an unknown name, and IndexOf then gives -1, so nothing
                ' is removed.
                RowIndex = dsTask.Tables(0).Rows.IndexOf(dsTask.Tables(0).Rows.Find(TaskName))
                If RowIndex > -1 Then
                    dsTask.Tables(0).Rows.RemoveAt(RowIndex)
                End If
                dsTask.Tables(0).AcceptChanges()
                dsTask.WriteXml(FilePath)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "RemoveFromTaskXML")
        End Try
    End Sub

    ''' <summary>
    ''' Drops a table in the database opened by OpenConnection. Returns False on any failure, e.g.
    ''' when the table does not exist.
    ''' </summary>
    Public Function ZapTable(ByVal Astr_TableName As String, ByVal Astr_DbName As String) As Boolean
        On Error GoTo ErrorHandler
        Dim objConnection As Object
        objConnection = CreateObject("ADODB.Connection")
        OpenConnection(objConnection, Astr_DbName)
        ' Doubling "]" keeps the name inside the brackets. 128 is ADO's adExecuteNoRecords, since
        ' DROP returns no rows.
        objConnection.Execute("DROP TABLE[" & Replace(Astr_TableName, "]", "]]") & "]", , adExecuteNoRecords)
        CloseConnection(objConnection)
        ZapTable = True
        Exit Function
ErrorHandler:
        ZapTable = False
        Resume CloseOnError
CloseOnError:
        On Error Resume Next
        CloseConnection(objConnection)
    End Function

    ''' <summary>
    ''' Returns True only if the connection opened and the DROP ran. Failures are logged rather than
    ''' raised.
    ''' </summary>
    Public Function ZapTableSQL(ByVal Astr_TableName As String, ByVal Astr_DbName As String) As Boolean
        Dim strQuery As String
        Dim IsDropped As Boolean
        Dim objConnection As Object = Nothing
        strQuery = String.Empty
        Try
            If OpenDBConnectionEx(objConnection, Astr_DbName) Then
                objConnection.Execute("DROP TABLE [" & Replace(Astr_TableName, "]", "]]") & "]", , adExecuteNoRecords)
                IsDropped = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "ZapSQLTable")
        Finally
            CloseDBConnectionEx(objConnection)
        End Try
        Return IsDropped
    End Function

    ''' <summary>
    ''' Returns True only when the back end is SQL Server (BackEndDatabase = 1) and master lists a
    ''' database with that name. Otherwise, or on error, it returns False.
    ''' </summary>
    Public Function CheckSQLdbExistence(ByVal Dbname As String) As Boolean
        Dim IsExists As Boolean
        Dim objCommand As Object
        Dim DbCount As Integer
        Dim sqlConn As SqlConnection
        Dim IsFound As Boolean = False
        sqlConn = New SqlConnection()
        Dim strTemp1, strTemp2 As String
        Dim strQuery As String = String.Empty
        objCommand = Nothing
        DbCount = 0
        strTemp1 = String.Empty
        IsExists = False
        strTemp2 = String.Empty
        Try
            If ADConnectionManager.BackEndDatabase = 1 Then
                strQuery = "Select count(*) from sys.databases where name= @DbName"
                If OpenSQLConnection(sqlConn, "Master") Then
                    objCommand = New SqlCommand(strQuery, sqlConn)
                    ' The name goes in as a parameter, not as query text. Nothing is turned into
                    ' an empty string so the parameter always carries a value.
                    objCommand.Parameters.AddWithValue("@DbName", If(Dbname, String.Empty))
                    DbCount = CInt(objCommand.ExecuteScalar())
                    If DbCount > 0 Then
                        IsExists = True
                    Else
                        IsExists = False
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "CheckSQLdbExistence")
        Finally
            CloseSQLConnection(sqlConn, False)
            sqlConn = Nothing
            objCommand = Nothing
        End Try
        Return IsExists
    End Function

    ''' <summary>
    ''' The name computed first only decides which database is checked; both paths below end with
    ''' HYPERV_SUITE. For example, MultipleDB on host HV01 checks "ARKWEHyperV-HV01".
    ''' </summary>
    Public Function GetDBNameForSQL(ByVal DBCreationMode As SQLDatabaseCreation) As String
        Dim strDBName As String = Nothing
        Try
            If DBCreationMode = SQLDatabaseCreation.SingleDB Then
                strDBName = HYPERV_SUITE
            ElseIf DBCreationMode = SQLDatabaseCreation.MultipleDB Then
                strDBName = "ARKWEHyperV-" & My.Computer.Name
            End If
            If CheckSQLdbExistence(strDBName) Then
                strDBName = HYPERV_SUITE
                Exit Try
            End If
            strDBName = HYPERV_SUITE
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "GetDBNameForSQL")
        End Try
        Return strDBName
    End Function

End Module

Public Class PerformanceCollection
    Public Property HostName As String
    Public Property VMName As String
    Public Property TaskName As String
End Class

''' <summary>
''' Only chkSelected raises PropertyChanged. Bound views will not refresh when any other property
''' here changes.
''' </summary>
Public Class CounterInstance
    Inherits Notification

    Public Property CounterName As String
    Public Property CounterPath As String
    Public Property CounterVariable As String
    Public Property CounterCategory As String
    Public Property InstanceName As String
    Public Property HostName As String
    Public Property VMName As String
    Public Property HeaderVisible As String
    Public Property Enabled As Boolean
    Public Property ChkBoxVisible As String

    Private _chkSelected As Boolean
    Public Property chkSelected As Boolean
        Get
            Return _chkSelected
        End Get
        Set(ByVal value As Boolean)
            ' The field is set before the event is raised so handlers read the new value. The
            ' event fires even when the value is unchanged.
            _chkSelected = value
            OnPropertyChanged("chkSelected")
        End Set
    End Property

End Class
