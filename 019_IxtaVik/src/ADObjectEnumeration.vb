' Collects the groups and person user accounts of an Active Directory host into the accounts table
' tblDCAllAccounts of the enumeration database, which is either an Access file or SQL Server.
' CollectObjects stores the target host, domain and credentials in member fields and shows the
' processing dialog, with this object as its data collector. PrepareReport starts a fresh
' background worker whose DoWork handler passes those fields to EnumerateObjects. EnumerateObjects
' settles which credentials to use, possibly through the late-bound connection manager, then runs
' EnumerateGroups and then EnumerateUsers; each searches LDAP for SIDs, resolves them to
' DOMAIN\name text with LookupAccountSid and writes a row for each name it resolves. The cancel,
' complete and failed flags these methods share are read by the RunWorkerCompleted handler, which
' closes the dialog and records the run's status.
Imports ARKWECommon
Imports ARKWECommon.ADConnectionManager
Imports Microsoft.Win32
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Windows.Forms
Imports System.Threading

Public Class ADObjectEnumeration
    ''' <summary>
    ''' Passed to WriteToLog as the source class of every error logged in this class.
    ''' </summary>
    Private Const TPL_CLASS_NAME As String = "ADObjectEnumeration"

    ''' <summary>
    ''' Report name under which RunWorkerCompleted records the collection status for the target
    ''' host.
    ''' </summary>
    Private Const TPL_REPORT_NAME As String = "Enumeration-UserGroupsDC"

    ''' <summary>
    ''' Stored as the account name when a SID resolves to neither a domain nor an account name, so
    ''' the row is still written with a readable value.
    ''' </summary>
    Private Const NO_ACCOUNT As String = "Unknown Account"

    Private mstrAppPath As String
    Private pstrLogFileName As String = String.Empty
    'Local variables for connection manager
    Private pstrUserName As String
    ''' <summary>
    ''' Together with pstrUserName, starts as the credentials given to CollectObjects.
    ''' EnumerateObjects may overwrite both with the credentials the connection manager holds.
    ''' EnumerateGroups and EnumerateUsers bind to LDAP with them only when both are non-empty, and
    ''' otherwise bind as the current process identity.
    ''' </summary>
    Private pstrPassword As String
    Private pstrDomainName As String
    Private pintPassCount As Integer
    ''' <summary>
    ''' Set in four places: from the dialog's own cancel flag before each search result and
    ''' property, by the dialog's cancel event, by a pending cancellation when DoWork starts, and
    ''' when EnumerateObjects cannot connect.
    ''' </summary>
    Private mBlnCollectionCanceled As Boolean
    ''' <summary>
    ''' Set only by RunWorkerCompleted, when no cancellation was seen; it chooses between the two
    ''' stored statuses.
    ''' </summary>
    Private mBlnCollectionComplete As Boolean
    ' Set when the bind, the search or the database open fails; the run then records no status.
    Private mBlnCollectionFailed As Boolean
    ''' <summary>
    ''' Created by CollectObjects. The background methods set its title and description text, and
    ''' they read its mblnCollectionCanceled field to stop early.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProcessingDialog 'Processing data dialog object
    Private pstrIsInteractive As String = String.Empty
    ''' <summary>
    ''' Result of the last HasRights call: True after a successful LDAP bind, and False after any
    ''' exception.
    ''' </summary>
    Private pblnHasRights As Boolean = False
    Private mobjConnMGRDataConnections As Object
    ''' <summary>
    ''' Late-bound connection manager set through ConnectionMGRObject. EnumerateObjects asks it for
    ''' the connection status, stored credentials and a connection to the server.
    ''' </summary>
    Private mobjConMGR As Object
    Private mlngMainWindowHandle As Long
    Private pstrHostName As String = String.Empty
    ''' <summary>
    ''' Chooses the work DoWork performs. CollectObjects sets DCGROUPS, which is the only value
    ''' DoWork acts on.
    ''' </summary>
    Private pstrCollectionLevel As String = String.Empty
    Friend WithEvents mBackGroundWorker As New System.ComponentModel.BackgroundWorker

    'The DS_FORCE_REDISCOVERY flag forces rediscovery of the domain controller even if it already has 
    'been discovered and cached. 
    Const DS_FORCE_REDISCOVERY As Long = &H1

#Region "API Declarations"
    'API calls for Security Package
    Public Declare Auto Function ConvertSidToStringSid Lib "advapi32.dll" (pSID As IntPtr, ByRef ptrSid As IntPtr) As Boolean
    Private Declare Auto Function NetGroupGetUsers Lib "Netapi32.dll" (<MarshalAs(UnmanagedType.LPWStr)> ByVal sServer As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal sGroupName As String, ByVal lLevel As Integer, ByRef lpBuffer As IntPtr, ByVal lPrefMaxLen As Integer, ByRef plEntriesRead As Integer, ByRef plTotalEntries As Integer, ByVal lpdwResumeHandle As IntPtr) As Integer
    Private Declare Auto Function DsGetDcName Lib "Netapi32.dll" (ByVal ComputerName As String, ByVal DomainName As String, ByVal DomainGuid As Integer, ByVal SiteName As String, ByVal Flags As DSGDC_FLAG, ByRef info As IntPtr) As Integer
    Private Declare Auto Function NetUserGetLocalGroupsP Lib "Netapi32.dll" Alias "NetUserGetLocalGroups" (ByVal ServerName As String, ByVal UserName As String, ByVal Level As Integer, ByVal Flags As Integer, ByRef BufPtr As IntPtr, ByVal PrefMaxLen As Integer, ByRef EntriesRead As Integer, ByRef TotalEntries As Integer) As Integer
    ''' <summary>
    ''' Releases the buffers that NetGroupGetUsers, DsGetDcName and NetUserGetLocalGroups allocate
    ''' and hand back.
    ''' </summary>
    Private Declare Auto Function NetApiBufferFree Lib "Netapi32.dll" (ByVal p0 As IntPtr) As Integer

    Private Enum DC_ADDRESS_TYPE As UInteger
        DS_INET_ADDRESS = 1
        DS_NETBIOS_ADDRESS = 2
    End Enum

    'flags for DsGetDcName function
    Private Enum DSGDC_FLAG
        ''' <summary>
        ''' Bit flags for the Flags argument of DsGetDcName; values combine with Or.
        ''' DS_RETURN_FLAT_NAME is the top bit, which is why it shows as a negative Integer.
        ''' </summary>
        DS_FLAGS_NONE = 0
        DS_FORCE_REDISCOVERY = 1
        DS_DIRECTORY_SERVICE_REQUIRED = 16
        DS_DIRECTORY_SERVICE_PREFERRED = 32
        DS_GC_SERVER_REQUIRED = 64
        DS_PDC_REQUIRED = 128
        DS_BACKGROUND_ONLY = 256
        DS_IP_REQUIRED = 512
        DS_KDC_REQUIRED = 1024
        DS_TIMESERV_REQUIRED = 2048
        DS_WRITABLE_REQUIRED = 4096
        DS_GOOD_TIMESERV_PREFERRED = 8192
        DS_AVOID_SELF = 16384
        DS_ONLY_LDAP_NEEDED = 32768
        DS_IS_FLAT_NAME = 65536
        DS_IS_DNS_NAME = 131072
        DS_RETURN_DNS_NAME = 1073741824
        DS_RETURN_FLAT_NAME = -2147483648
    End Enum

    'Struct to hold Domain controller information
    Private Structure DOMAIN_CONTROLLER_INFO
        ''' <summary>
        ''' Mirrors the native DOMAIN_CONTROLLER_INFO that DsGetDcName returns by pointer. The
        ''' string fields are marshaled as UTF-16 pointers and the two enum fields as 32-bit values,
        ''' keeping the native field order.
        ''' </summary>
        <MarshalAs(UnmanagedType.LPWStr)> Public DomainControllerName As String
        <MarshalAs(UnmanagedType.LPWStr)> Public DomainControllerAddress As String
        <MarshalAs(UnmanagedType.U4)> Public DomainControllerAddressType As DC_ADDRESS_TYPE
        Public DomainGuid As Guid
        <MarshalAs(UnmanagedType.LPWStr)> Public DomainName As String
        <MarshalAs(UnmanagedType.LPWStr)> Public DnsForestName As String
        <MarshalAs(UnmanagedType.U4)> Public Flags As DSGDC_FLAG
        <MarshalAs(UnmanagedType.LPWStr)> Public DcSiteName As String
        <MarshalAs(UnmanagedType.LPWStr)> Public ClientSiteName As String
    End Structure


    ''' <summary>
    ''' Sequential layouts holding a single UTF-16 string pointer, for reading entries out of
    ''' buffers returned by the Net API functions.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> Public Structure LOCALGROUP_MEMBERS_INFO_3
        Public strname As String
    End Structure
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> Public Structure LOCALGROUP_USERS_INFO_0
        Public GroupName As String
    End Structure
    ''' <summary>
    ''' Values of the SID_NAME_USE type, which LookupAccountSid reports through its use argument.
    ''' </summary>
    Enum SID_USE
        SidTypeUser = 1
        SidTypeGroup = 2
        SidTypeDomain = 3
        SidTypeAlias = 4
        SidTypeWellKnownGroup = 5
        SidTypeDeletedAccount = 6
        SidTypeInvalid = 7
        SidTypeUnknown = 8
        SidTypeComputer = 9
    End Enum
    ''' <summary>
    ''' The Unicode entry point is bound here, so names keep every character.
    ''' </summary>
    Public Declare Unicode Function LookupAccountSid Lib "advapi32.dll" Alias "LookupAccountSidW" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef systemName As String, ByVal psid() As Byte, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef accountName As String, ByRef cbAccount As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef domainName As String, ByRef cbDomainName As Integer, ByRef use As Integer) As Boolean

    Private Declare Auto Function LookupAccountName Lib "advapi32.dll" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef p0 As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef p1 As String, p2 As IntPtr, ByRef p3 As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef p4 As String, ByRef p5 As Integer, ByRef p6 As Integer) As Boolean


#End Region
    ''' <summary>
    ''' Setting the path also writes the shared gstrAppPath, so any code that reads that global sees
    ''' the same value.
    ''' </summary>
    Public Property AppPath() As String
        Get
            Return mstrAppPath
        End Get
        Set(value As String)
            mstrAppPath = value
            gstrAppPath = value
        End Set
    End Property
    ''' <summary>
    ''' Passed to ConnectToComputer as the owner window when an interactive run needs a connection.
    ''' </summary>
    Public Property MainWindowHandle() As Integer
        Set(ByVal value As Integer)
            mlngMainWindowHandle = value
        End Set
        Get
            Return mlngMainWindowHandle
        End Get
    End Property
    ''' <summary>
    ''' Only the value "Y" selects the interactive path in EnumerateObjects and the interactive flag
    ''' given to GetNetBiosName. Any other value, empty included, is treated as non-interactive.
    ''' </summary>
    Public Property IsInteractive() As String
        Set(ByVal value As String)
            pstrIsInteractive = value
        End Set
        Get
            Return pstrIsInteractive
        End Get
    End Property

    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal value As String)
            pstrLogFileName = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the connection manager used when an interactive run has no LDAP rights and no
    ''' credentials. If it is not set, that path raises an error that EnumerateObjects logs, and
    ''' nothing is enumerated.
    ''' </summary>
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            mobjConMGR = value
        End Set
    End Property

    ''' <summary>
    ''' Resolves a SID string into DOMAIN\account text on the given server through LookupAccountSid.
    ''' It makes two calls: the first learns the buffer lengths and the second fills the buffers.
    ''' The text is returned through strTranslatedAccount; the callers here ignore the Boolean
    ''' result.
    ''' </summary>
    Private Function TranslateAccountSidwithouttype(ByVal strSid As String, ByVal strServer As String, ByRef strTranslatedAccount As String) As Boolean
        Dim returnValue As Long
        ' Holds 101 bytes, more than the largest possible binary SID, so GetBinaryForm at offset 0
        ' always fits.
        Dim bytes(100) As Byte
        Dim ApiReturn As Long
        Dim strWhoAreYou As String = ""
        ApiReturn = 0
        Dim strAcct As String = String.Empty
        Dim strName As String = String.Empty
        Dim cbDomName As Integer = 0
        Dim cbSid As Integer = 0
        Try
            Dim oSID As New SecurityIdentifier(strSid)
            ' Cleared only after the SID string has parsed. If the constructor throws, the
            ' caller's previous value is left in place.
            strTranslatedAccount = ""
            oSID.GetBinaryForm(bytes, 0)
            ' With empty strings and zero lengths, this call cannot return any names. It only
            ' fills cbSid and cbDomName with the lengths needed, counting the terminating null.
            ApiReturn = LookupAccountSid(strServer, bytes, strAcct, cbSid, strName, cbDomName, returnValue)
            ' The VBByRefStr strings must already be long enough for the API to write into, so
            ' each is padded with spaces to the reported length plus one. After the second call,
            ' the two counts hold the number of characters written, without the null.
            strAcct = StrDup(cbSid + 1, " ")
            strName = StrDup(cbDomName + 1, " ")
            ApiReturn = LookupAccountSid(strServer, bytes, strAcct, cbSid, strName, cbDomName, returnValue)
            ' Example: for account Guests in domain SALES, the first call reports 7 and 6. The
            ' buffers become 8 and 7 spaces, the second call sets the counts to 6 and 5, and the
            ' substrings give SALES\Guests.
            strWhoAreYou = strName.Substring(0, cbDomName) + "\" + strAcct.Substring(0, cbSid)
            ' An account with no domain part comes back as \name; removing the backslash and
            ' trimming leaves just the name. When both parts are empty, the lone backslash becomes
            ' an empty string and NO_ACCOUNT is used below.
            If strWhoAreYou.StartsWith("\") Then
                strWhoAreYou = Trim(strWhoAreYou.Replace("\", ""))
            End If

            If String.IsNullOrEmpty(strWhoAreYou) Then
                strTranslatedAccount = NO_ACCOUNT
            Else
                strTranslatedAccount = strWhoAreYou
            End If

        Catch exp As Exception
            ' Any failure, including an unparsable SID string, is only logged, and the caller sees
            ' no exception.
            WriteToLog(Err.Number, Err.Description, TPL_CLASS_NAME, "TranslateAccountSidwithouttype")
            strWhoAreYou = ""
        End Try

    End Function
    ''' <summary>
    ''' Entry point for a collection run. It stores the target and credentials in fields for the
    ''' background worker, then shows the processing dialog. The Window_Processing form is disposed
    ''' once ShowDialog returns, and errors are logged rather than raised.
    ''' </summary>
    Public Sub CollectObjects(ByVal strServerName As String, ByVal strDomainName As String, ByVal strUserName As String, ByVal strPassword As String)
        On Error GoTo errHandler
        pstrHostName = strServerName
        pstrDomainName = strDomainName
        pstrUserName = strUserName
        pstrPassword = strPassword
        ' DoWork runs EnumerateObjects only for this level.
        pstrCollectionLevel = "DCGROUPS"

        objProcessingDlg = New ProcessingDialog
        Dim oDia As New Window_Processing
        oDia.Text = "Working"
        objProcessingDlg.ProgressDialog = oDia
        objProcessingDlg.ShowProgressBar(False)
        objProcessingDlg.DataCollectorObject = Me
        objProcessingDlg.ShowCancelButton(False)
        objProcessingDlg.ShowDialog()
        oDia.Dispose()

        Exit Sub

errHandler:
        WriteToLog(Err.Number, Err.Description, TPL_CLASS_NAME, "CollectObjects")

    End Sub

    ''' <summary>
    ''' Starts the collection on a background thread. It first puts the dialog into a state with no
    ''' progress bar and no cancel button, then wires DoWork and RunWorkerCompleted to a new shared
    ''' worker and starts it.
    ''' </summary>
    Public Sub PrepareReport()
        Try
            objProcessingDlg.EnableCancelButton(False)
            objProcessingDlg.ShowProgressBar(False)
            objProcessingDlg.SetReportDescription("Preparing to collect data...")
            Cursor.Current = Cursors.Default

            ' A new worker is created for each run, so the handlers of an earlier run, of this or
            ' another collector, are not attached to it.
            ProcessingDialog.mBackGroundWorker = New System.ComponentModel.BackgroundWorker
            AddHandler ProcessingDialog.mBackGroundWorker.DoWork, AddressOf BackGroundWorker_DoWork
            AddHandler ProcessingDialog.mBackGroundWorker.RunWorkerCompleted, AddressOf BackGroundWorker_RunWorkerCompleted
            ' RunWorkerAsync returns at once. The enumeration runs on a thread-pool thread, and
            ' RunWorkerCompleted follows when DoWork returns.
            ProcessingDialog.mBackGroundWorker.RunWorkerAsync()

            Dim o As New Window_Processing
            If o.InvokeRequired Then
                o.Invoke(New MethodInvoker(Sub() o = New Window_Processing))
            Else
                o = New Window_Processing
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, TPL_CLASS_NAME, "PrepareReport")
        End Try
        ' Runs whether or not the Try block failed, so the wait cursor is set as the worker
        ' starts.
        Cursor.Current = Cursors.WaitCursor
    End Sub
    ''' <summary>
    ''' Decides whether collection can go ahead and with which credentials, then runs
    ''' EnumerateGroups and EnumerateUsers, in that order, against the same database. The
    ''' strUserName and strPassword parameters only steer the credential check. Both enumerations
    ''' read the pstrUserName and pstrPassword fields, which this method may replace.
    ''' </summary>
    Public Sub EnumerateObjects(ByVal strServerName As String, ByVal strDomainName As String, ByVal strUserName As String, ByVal strPassword As String) 'Enumerate Groups 
        Dim blnAlreadyConnected As Boolean = False
        Dim blnCanMakeConnection As Boolean = False
        Dim blnHasRights As Boolean
        Dim enConnStatus As ConnectionStatus
        Dim objConnMGRDataConnections As Object = Nothing
        Dim objConnectionInfo As Object = Nothing
        Dim objConnectionStatus As Object
        Dim objConnectionObject As Object
        Dim objMsgObjList As Object = Nothing
        Dim objNetworkUtility As Utilities
        Dim strComputerNameOnly As String
        Dim strComputerNameAbbreviated As String
        Dim strSpecifiedComputerNetBios As String
        Try

            enConnStatus = ConnectionStatus.ConMGRConnectionStatusNotConnected
            blnAlreadyConnected = True 'Assume already connected
            ' A new BackgroundWorker has both of these options off, so they are switched on here
            ' and again at the start of each enumeration.
            ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
            ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True

            If Me.IsInteractive = "Y" Then
                ' The connection manager is consulted only when the host refuses a bind as the
                ' current user and no credentials were given at all. VB's And does not
                ' short-circuit, so in the interactive case HasRights attempts its bind even when
                ' credentials were supplied.
                If HasRights(strServerName) = False And (String.IsNullOrEmpty(strUserName) And String.IsNullOrEmpty(strPassword)) Then
                    objConnectionStatus = mobjConMGR.GetConnectionStatus(strDomainName)
                    objConnectionObject = Nothing

                    ' Credentials that the manager already holds for the domain replace the fields
                    ' before any new connection is tried.
                    If mobjConMGR.GetConnectionObject(strDomainName, objConnectionObject) Then
                        Me.pstrUserName = objConnectionObject.GetInfo(ConMGRProperty.ConMGRPropertyUserName)
                        Me.pstrPassword = objConnectionObject.GetInfo(ConMGRProperty.ConMGRPropertyPassword)
                        objConnectionObject = Nothing
                    End If

                    'we call the model to connect to a target *server*
                    If Not objConnectionStatus = ConMGRProperty.ConMGRPropertyLoginCanceled Then
                        ' ConnectToComputer reports back through its ByRef arguments, among them
                        ' blnHasRights and the connection status. Its return value decides whether
                        ' collection may proceed.
                        blnCanMakeConnection = ConnectToComputer(mobjConMGR, strDomainName, strServerName, "root\cimv2", Me.pstrUserName, Me.pstrPassword, objConnMGRDataConnections, blnAlreadyConnected, Me.MainWindowHandle, enConnStatus, blnHasRights, objMsgObjList)
                        If blnHasRights Then
                            'this is to see whether the connection exists. If it does it populates the username and password.
                            If mobjConMGR.GetConnectionObject(strDomainName, objConnectionInfo) Then
                                Me.pstrUserName = objConnectionInfo.GetInfo(ConMGRProperty.ConMGRPropertyUserName)
                                Me.pstrPassword = objConnectionInfo.GetInfo(ConMGRProperty.ConMGRPropertyPassword)
                                objConnectionInfo = Nothing

                                objNetworkUtility = New SELLETOCommon.Utilities
                                strComputerNameOnly = String.Empty
                                strComputerNameAbbreviated = String.Empty
                                strSpecifiedComputerNetBios = String.Empty
                                objNetworkUtility.GetNetBiosName(strServerName, Me.pstrUserName, Me.pstrPassword, strComputerNameOnly, strSpecifiedComputerNetBios, strComputerNameAbbreviated, IIf(Me.IsInteractive = "Y", True, False), False)
                            End If
                        End If
                    End If
                Else
                    ' Either the current user can bind or credentials were supplied, so
                    ' enumeration goes ahead with the fields as they are.
                    blnCanMakeConnection = True
                End If
            Else
                ' Non-interactive runs never prompt. The bind test is recorded in pblnHasRights,
                ' and enumeration is attempted in every case.
                pblnHasRights = Me.HasRights(strServerName)
                blnCanMakeConnection = True
            End If


            ' Both enumerations run only when blnCanMakeConnection is set. The target is the Access
            ' file Enumeration.ark or the SQL Server database, and RunWorkerCompleted uses the
            ' same expression; keep the two in step.
            If blnCanMakeConnection Then
                Me.EnumerateGroups(strServerName, IIf(BackEndDatabase = ConnectionDatabases.ConnDatabaseAccess, CurrentPath("Enumeration.ark", True), GetSQLDBName()), strDomainName)
                Me.EnumerateUsers(strServerName, IIf(BackEndDatabase = ConnectionDatabases.ConnDatabaseAccess, CurrentPath("Enumeration.ark", True), GetSQLDBName()), strDomainName)
            Else
                ' Reached when the login was canceled or ConnectToComputer refused. The run then
                ' counts as canceled, and RunWorkerCompleted treats it as a canceled collection.
                mBlnCollectionCanceled = True
            End If

        Catch ex As Exception
            ' An error raised before the enumerations start is logged, and both enumerations are
            ' skipped. Errors inside the enumerations do not reach here, because those methods
            ' resume on error.
            WriteToLog(Err.Number, Err.Description, TPL_CLASS_NAME, "EnumerateObjects")
        End Try
    End Sub
    ''' <summary>
    ''' On Error Resume Next skips any failing statement and goes on, so a failed LDAP bind or
    ''' database open leaves no rows instead of raising an error; it is logged and marks the run
    ''' failed, so no status is recorded for it.
    ''' </summary>
    Public Function EnumerateGroups(ByVal mstrHostName As String, ByVal strDataBaseName As String, ByVal strDomainName As String) As Boolean
        'Purpose : To enumerate the groups of the directory
        'Inputs: mstrHostName-String-Name of the Host System
        'strDataBaseName-String-Name of the Database
        'strDomainName-String-NetBIOS name of the Domain
        'Returns: Boolean
        'Description:
        'Enumerates the groups found on the given domain controller
        'and stores their account names in the database.

        On Error Resume Next
        Dim blnRetVal As Boolean
        Dim adoDatabase As Object = Nothing
        Dim adoRecordSet As Object = Nothing
        Dim SearchADObjects As DirectorySearcher
        Dim strFilter As String
        Dim strAttributesArray(0) As String
        Dim blnOpenConnection As Boolean
        Dim strSql As String = String.Empty
        Dim strComputer As String = String.Empty
        Dim strGroupName As String = String.Empty
        Dim strSid As String = String.Empty
        Dim blnOpenRecordset As Boolean

        Dim strFieldName As String = String.Empty
        Dim SourceDirectory As DirectoryEntry
        strFilter = String.Empty
        strGroupName = String.Empty
        strSid = String.Empty
        blnOpenConnection = False
        blnOpenRecordset = False

        ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
        ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True

        objProcessingDlg.SetTitle("Collecting data ...")
        objProcessingDlg.EnableCancelButton(True)
        ' Stored in the Server Name column in UNC form; for example, host DC01 becomes \\DC01.
        ' RunWorkerCompleted records the status under the same form.
        strComputer = "\\" & mstrHostName

        ' Explicit credentials are used only when both the user name and the password are
        ' non-empty. Otherwise the bind uses the identity of the running process.
        If Not String.IsNullOrEmpty(pstrUserName) And Not String.IsNullOrEmpty(pstrPassword) Then
            SourceDirectory = New DirectoryEntry("LDAP://" & mstrHostName, Me.pstrUserName, Me.pstrPassword)
        Else
            SourceDirectory = New DirectoryEntry("LDAP://" & mstrHostName)
        End If

        Dim SearchResult As System.DirectoryServices.SearchResult
        Dim objValue As Object
        Dim tempArray() As Byte
        Dim oSid As Security.Principal.SecurityIdentifier
        Dim objNetworkUtility As Utilities
        Dim strComputerNameOnly As String
        Dim strComputerNameAbbreviated As String
        Dim strSpecifiedComputerNetBios As String
        'Only want to get the following attributes back
        strAttributesArray(0) = "ObjectSID"

        'Set an LDAP filter - only want to find group objects
        strFilter = "(objectclass=group)"
        ' Only the SID is loaded for each group. The name comes later, from resolving the SID on
        ' the host, not from the directory.
        SearchADObjects = New DirectorySearcher(SourceDirectory, strFilter, strAttributesArray)
        SearchADObjects.CacheResults = False
        ' A non-zero PageSize makes FindAll a paged search, so more groups come back than a single
        ' server size limit allows. With CacheResults off, results are not cached on the client.
        SearchADObjects.PageSize = 1000

        ' The LDAP bind happens here, on the first use of SourceDirectory, not when the entry was
        ' created.
        Dim colGroupResults As SearchResultCollection = SearchADObjects.FindAll
        If colGroupResults Is Nothing Then
            WriteToLog(Err.Number, Err.Description, TPL_CLASS_NAME, "EnumerateGroups")
            mBlnCollectionFailed = True
        End If
        For Each SearchResult In colGroupResults

            ' The dialog's cancel flag is copied before each group and again before each property,
            ' so a cancel takes effect at the next group or property.
            mBlnCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
            If mBlnCollectionCanceled = False Then
                ' A database connection and a recordset are opened, and closed again, for every
                ' search result, so each group is written through its own connection.
                If BackEndDatabase = ConnectionDatabases.ConnDatabaseAccess Then
                    blnOpenConnection = OpenConnection(adoDatabase, strDataBaseName)
                Else
                    blnOpenConnection = OpenDBConnectionEx(adoDatabase, strDataBaseName)
                End If

                If blnOpenConnection Then
                    'Open the Recordset "tblDCAllAccounts"
                    If BackEndDatabase = ConnectionDatabases.ConnDatabaseAccess Then
                        ' WHERE 1=2 matches no rows, so the recordset brings back only the table's
                        ' columns, ready for AddNew.
                        strSql = "SELECT * FROM [tblDCAllAccounts] WHERE 1=2"
                        blnOpenRecordset = OpenRecordSet(adoRecordSet, strSql, adoDatabase, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                    Else
                        ' On SQL Server, the table name gets the prefix from GetSQLTablesName
                        ' followed by the Enumeration part; Access uses the bare table name.
                        strSql = "SELECT * FROM [" & GetSQLTablesName() & "EnumerationtblDCAllAccounts] WHERE 1=2"
                        blnOpenRecordset = OpenRecordsetEx(adoDatabase, adoRecordSet, strSql)
                    End If


                    'AD store is not case sensitive so any variation of the property names can be used
                    'enumerate through the property names

                    If blnOpenRecordset = True Then
                        For Each pnEnum As String In SearchResult.Properties.PropertyNames

                            mBlnCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                            If mBlnCollectionCanceled = False Then

                                strFieldName = CStr(pnEnum)
                                If String.Equals(strFieldName, "ObjectSID", StringComparison.InvariantCultureIgnoreCase) Then
                                    objValue = SearchResult.Properties("ObjectSID")(0)
                                    Dim aryData() As Byte
                                    ' Both arrays hold 101 bytes, enough for any binary SID. The
                                    ' SecurityIdentifier constructor reads the SID's length from
                                    ' its own header, so the unused tail bytes are ignored.
                                    ReDim tempArray(100)
                                    ReDim aryData(100)

                                    SearchResult.Properties("ObjectSID")(0).CopyTo(aryData, 0)
                                    aryData.CopyTo(tempArray, 0)

                                    oSid = New Security.Principal.SecurityIdentifier(tempArray, 0)
                                    strSid = oSid.ToString

                                    objNetworkUtility = New SELLETOCommon.Utilities
                                    strComputerNameOnly = String.Empty
                                    strComputerNameAbbreviated = String.Empty
                                    strSpecifiedComputerNetBios = String.Empty
                                    objNetworkUtility.GetNetBiosName(mstrHostName, Me.pstrUserName, Me.pstrPassword, strComputerNameOnly, strSpecifiedComputerNetBios, strComputerNameAbbreviated, IIf(Me.IsInteractive = "Y", True, False), False)

                                    ' The SID is resolved on the searched host. The text placed in
                                    ' strGroupName, such as SALES\Admins or Unknown Account, is
                                    ' what the row stores.
                                    TranslateAccountSidwithouttype(strSid, mstrHostName, strGroupName)

                                End If
                            Else
                                Exit For
                            End If
                        Next
                        objProcessingDlg.SetReportDescription("Collecting :" & Space(1) & strGroupName)
                        ' A new row is begun for every group, but only a row with a resolved name
                        ' is filled and saved with Update.
                        adoRecordSet.AddNew()
                        If Not String.IsNullOrEmpty(strGroupName) Then
                            adoRecordSet("DomainName") = strDomainName
                            adoRecordSet("Server Name") = strComputer
                            adoRecordSet("Account Name") = strGroupName
                            adoRecordSet("Account Type") = "Group"
                            adoRecordSet.Update()
                        End If

                        objProcessingDlg.SetReportDescription("Collecting data for group:" & Space(1) & strGroupName)

                    End If
                    ' CloseRecordset is called whenever the connection opened, whether or not the
                    ' recordset did.
                    CloseRecordset(adoRecordSet, True)
                End If
                ' A single result whose connection or recordset could not be opened marks the
                ' whole run failed, so no status is stored for it at the end.
                If Not (blnOpenConnection And blnOpenRecordset) Then mBlnCollectionFailed = True
                CloseConnection(adoDatabase)
            Else
                Exit For
            End If

        Next

        ' The search collection, the searcher and the directory entry are disposed here, since
        ' they hold directory handles outside managed memory.
        If adoDatabase IsNot Nothing Then adoDatabase = Nothing
        If adoRecordSet IsNot Nothing Then adoRecordSet = Nothing
        colGroupResults.Dispose()
        SearchADObjects.Dispose()
        SourceDirectory.Dispose()
        SourceDirectory = Nothing
        SearchADObjects = Nothing
        strSql = Nothing
        strComputer = Nothing
        strFieldName = Nothing
        objValue = Nothing
        strGroupName = Nothing
        strSid = Nothing


        Return blnRetVal
    End Function
    ''' <summary>
    ''' Follows the same per-result flow as EnumerateGroups, writing rows with Account Type User.
    ''' Under On Error Resume Next, a failed bind, search or database open is logged where it is
    ''' detected and marks the run failed, and the affected accounts get no rows.
    ''' </summary>
    Public Function EnumerateUsers(ByVal mstrHostName As String, ByVal strDataBaseName As String, ByVal strDomainName As String) As Boolean
        'Purpose : To enumerate the users of the directory
        'Inputs: mstrHostName-String-Name of the Host System
        'strDataBaseName-String-Name of the Database
        'strDomainName-String-NetBIOS name of the Domain
        'Returns: Boolean
        'Description: Enumerates the user accounts found on the given domain controller
        'and stores their account names in the database.

        On Error Resume Next
        Dim blnRetVal As Boolean
        Dim adoDatabase As Object = Nothing
        Dim adoRecordSet As Object = Nothing
        Dim SearchADObjects As DirectorySearcher
        Dim strFilter As String
        Dim strAttributesArray(0) As String
        Dim blnOpenConnection As Boolean
        Dim strSql As String = String.Empty
        Dim strComputer As String = String.Empty
        Dim strAccountName As String = String.Empty
        Dim strSid As String = String.Empty
        Dim blnOpenRecordset As Boolean

        Dim strFieldName As String = String.Empty
        Dim SourceDirectory As DirectoryEntry
        strFilter = String.Empty
        strSid = String.Empty
        strAccountName = String.Empty
        blnOpenConnection = False
        blnOpenRecordset = False

        ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
        ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True

        objProcessingDlg.SetTitle("Collecting data ...")

        strComputer = "\\" & mstrHostName

        If Not String.IsNullOrEmpty(pstrUserName) And Not String.IsNullOrEmpty(pstrPassword) Then
            SourceDirectory = New DirectoryEntry("LDAP://" & mstrHostName, Me.pstrUserName, Me.pstrPassword)
        Else
            SourceDirectory = New DirectoryEntry("LDAP://" & mstrHostName)
        End If

        Dim SearchResult As System.DirectoryServices.SearchResult
        Dim objValue As Object
        Dim tempArray() As Byte
        Dim oSid As Security.Principal.SecurityIdentifier
        Dim objNetworkUtility As Utilities
        Dim strComputerNameOnly As String
        Dim strComputerNameAbbreviated As String
        Dim strSpecifiedComputerNetBios As String
        'Only want to get the following attributes back
        strAttributesArray(0) = "objectSid"

        'Set an LDAP filter - only want to find user objects
        strFilter = "(&(objectClass=user)(objectCategory=person))"
        ' The filter pairs objectClass=user with objectCategory=person because computer objects
        ' are also of class user. Only person user objects match.
        SearchADObjects = New DirectorySearcher(SourceDirectory, strFilter, strAttributesArray)
        SearchADObjects.CacheResults = False
        SearchADObjects.PageSize = 1000

        objProcessingDlg.EnableCancelButton(True)

        Dim colUserResults As SearchResultCollection = SearchADObjects.FindAll
        If colUserResults Is Nothing Then
            WriteToLog(Err.Number, Err.Description, TPL_CLASS_NAME, "EnumerateUsers")
            mBlnCollectionFailed = True
        End If
        For Each SearchResult In colUserResults
            mBlnCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
            If mBlnCollectionCanceled = False Then
                If BackEndDatabase = ConnectionDatabases.ConnDatabaseAccess Then
                    blnOpenConnection = OpenConnection(adoDatabase, strDataBaseName)
                Else
                    blnOpenConnection = OpenDBConnectionEx(adoDatabase, strDataBaseName)
                End If

                If blnOpenConnection Then
                    'Open the Recordset "tblDCAllAccounts"
                    If BackEndDatabase = ConnectionDatabases.ConnDatabaseAccess Then
                        strSql = "SELECT * FROM [tblDCAllAccounts] WHERE 1=2"
                        blnOpenRecordset = OpenRecordSet(adoRecordSet, strSql, adoDatabase, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                    Else
                        strSql = "SELECT * FROM [" & GetSQLTablesName() & "EnumerationtblDCAllAccounts] WHERE 1=2"
                        blnOpenRecordset = OpenRecordsetEx(adoDatabase, adoRecordSet, strSql)
                    End If


                    'AD store is not case sensitive so any variation of the property names can be used
                    'enumerate through the property names

                    If blnOpenRecordset = True Then
                        For Each pnEnum As String In SearchResult.Properties.PropertyNames
                            mBlnCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                            If mBlnCollectionCanceled = False Then

                                strFieldName = CStr(pnEnum)
                                If String.Equals(strFieldName, "ObjectSID", StringComparison.InvariantCultureIgnoreCase) Then
                                    objValue = SearchResult.Properties("ObjectSID")(0)
                                    Dim aryData() As Byte
                                    ReDim tempArray(100)
                                    ReDim aryData(100)

                                    SearchResult.Properties("ObjectSID")(0).CopyTo(aryData, 0)
                                    aryData.CopyTo(tempArray, 0)

                                    oSid = New Security.Principal.SecurityIdentifier(tempArray, 0)
                                    strSid = oSid.ToString

                                    objNetworkUtility = New SELLETOCommon.Utilities
                                    strComputerNameOnly = String.Empty
                                    strComputerNameAbbreviated = String.Empty
                                    strSpecifiedComputerNetBios = String.Empty
                                    objNetworkUtility.GetNetBiosName(mstrHostName, Me.pstrUserName, Me.pstrPassword, strComputerNameOnly, strSpecifiedComputerNetBios, strComputerNameAbbreviated, IIf(Me.IsInteractive = "Y", True, False), False)

                                    TranslateAccountSidwithouttype(strSid, mstrHostName, strAccountName)

                                End If
                            Else
                                Exit For
                            End If
                        Next
                        objProcessingDlg.SetReportDescription("Collecting :" & Space(1) & strAccountName)
                        ' Here AddNew itself waits for a resolved name, so no row is started for
                        ' an account that gave no name.
                        If Not String.IsNullOrEmpty(strAccountName) Then
                            adoRecordSet.AddNew()
                            adoRecordSet("DomainName") = strDomainName
                            adoRecordSet("Server Name") = strComputer
                            adoRecordSet("Account Name") = strAccountName
                            adoRecordSet("Account Type") = "User"
                            adoRecordSet.Update()
                        End If

                        objProcessingDlg.SetReportDescription("Collecting data for user:" & Space(1) & strAccountName)
                    End If
                    CloseRecordset(adoRecordSet, True)
                End If
                ' As for groups, any result whose connection or recordset failed to open marks the
                ' run failed.
                If Not (blnOpenConnection And blnOpenRecordset) Then mBlnCollectionFailed = True
                CloseConnection(adoDatabase)
            Else
                Exit For
            End If
        Next

        If adoDatabase IsNot Nothing Then adoDatabase = Nothing
        If adoRecordSet IsNot Nothing Then adoRecordSet = Nothing
        colUserResults.Dispose()
        SearchADObjects.Dispose()
        SourceDirectory.Dispose()
        SourceDirectory = Nothing
        SearchADObjects = Nothing
        strSql = Nothing
        strComputer = Nothing
        strFieldName = Nothing
        objValue = Nothing
        strAccountName = Nothing
        strSid = Nothing

        Return blnRetVal
    End Function
    ''' <summary>
    ''' Tests whether the current process identity can bind to the host over LDAP, without
    ''' credentials. The result is returned and also kept in pblnHasRights, and any exception,
    ''' whatever its cause, counts as no rights.
    ''' </summary>
    Public Function HasRights(ByVal strServerName As String) As Boolean
        Dim de As DirectoryEntry
        Dim blnConnected As Boolean = False
        Dim strConnection As String = String.Empty
        Dim strAdsPath As String = "LDAP://" + strServerName

        Try
            de = New DirectoryEntry(strAdsPath)
            ' Creating a DirectoryEntry does not contact the server. Reading Guid forces the bind,
            ' so a refused or unreachable host throws here.
            strConnection = de.Guid.ToString
            blnConnected = True
            Me.pblnHasRights = True
        Catch expADS As Exception
            blnConnected = False
            Me.pblnHasRights = False
        Finally
            If de IsNot Nothing Then de.Dispose()
            de = Nothing
        End Try
        Return blnConnected
    End Function

    ''' <summary>
    ''' The dialog's cancel event marks the run canceled; the enumeration loops also poll the
    ''' dialog's own flag directly.
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        mBlnCollectionCanceled = True
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It stores the running worker back in the shared field, so the
    ''' enumerations set options on the same object.
    ''' </summary>
    Private Sub BackGroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ProcessingDialog.mBackGroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
        ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
        ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True

        ' Cancellation is checked only once, before any work starts; later cancels reach the loops
        ' through the dialog's flag. Setting e.Cancel makes RunWorkerCompleted see Cancelled and
        ' skip the status.
        If ProcessingDialog.mBackGroundWorker.CancellationPending = True Then
            mBlnCollectionCanceled = True
            e.Cancel = True
            ProcessingDialog.mBackGroundWorker.ReportProgress(0)
        Else
            ' Any level other than DCGROUPS does nothing, and the worker completes at once.
            Select Case pstrCollectionLevel
                Case "DCGROUPS"
                    EnumerateObjects(pstrHostName, pstrDomainName, pstrUserName, pstrPassword)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Runs after DoWork returns. It closes the dialog and turns off its cancel button in every
    ''' case. It stores a status only when DoWork was not canceled and no enumeration marked the run
    ''' failed.
    ''' </summary>
    Private Sub BackGroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

        'Perform any clean up code that you need to do here. 
        'This event comes back on the main thread.
        Dim o As Object = Nothing
        Dim strComputer As String = String.Empty

        If e.Cancelled = True Then
            objProcessingDlg.CloseDialog()
        Else
            objProcessingDlg.CloseDialog()
            If mBlnCollectionCanceled = False Then
                mBlnCollectionComplete = True
            End If
            ' "D" is stored when the run finished without cancellation, and "C" when the user
            ' canceled during collection. A failed run stores none, so a later run collects again.
            Dim strStatus As String = "D"
            If mBlnCollectionComplete = False Then strStatus = "C"
            ' The status is keyed by the host in UNC form plus TPL_REPORT_NAME, and is written to
            ' the same Access file or SQL database the accounts went to. For example, host DC01
            ' with no cancel and no failure stores D under \\DC01.
            If Not mBlnCollectionFailed Then SetReportStatusForEnumeration("\\" & pstrHostName, "", TPL_REPORT_NAME, IIf(BackEndDatabase = ConnectionDatabases.ConnDatabaseAccess, CurrentPath("Enumeration.ark", True), GetSQLDBName()), strStatus)
        End If
        objProcessingDlg.EnableCancelButton(False)
    End Sub

End Class
