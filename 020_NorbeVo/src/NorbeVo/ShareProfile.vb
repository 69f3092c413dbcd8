' Keeps the share-profile stores ready and opens the share-profile forms on top of them. The
' stores live in an Access file or in a SQL Server database, chosen by
' SELLETOCommon.ADConnectionManager.BackEndDatabase. InitializeShareProfileDB checks the
' saved-profile store and the host-enumeration store, and calls the matching private Create method
' only for a store it finds missing. The dialog and profile methods run that check first, then
' fill a ShareProfileInfo with the app path, log file and database location and pass it to
' frmShareProfile, frmShareProfileManager or a CommonFunctions helper. Domain and computer lists
' come from a late-bound COM helper, and failures are written to the error log instead of being
' raised.
Imports Microsoft.Win32

Namespace NorbeVo
''' <summary>
''' Set AppPath and ErrorLogFileName before calling the dialog or database methods. Path.Combine
''' throws on a Nothing AppPath, and the catch blocks only log that, so an unset path ends the call
''' without any visible error.
''' </summary>
Public Class ShareProfile
    #Region "ENUMS"
    Enum DatabaseOption
        MDB
        SQL
    End Enum

    Enum AuthenticationMode
        WindowsAuthentication
        SQLAuthentication
    End Enum

    Enum ServerEnumeration
        BrowserService
        ActiveDirectory
    End Enum

    #End Region 
    ''' <summary>
    ''' Passed as the source name in every log entry written here, so log lines can be traced back
    ''' to this class.
    ''' </summary>
    Public Const MODULE_NAME As String = "ShareProfile"
    #Region "PRIVATE/PUBLIC VARIABLES DECLARATION"
    Private mAppPath As String
    Private mErrorLogFile As String

    Private mDatabaseFile As String
    ''' <summary>
    ''' File name of the Access saved-profile store. The dialog methods join it to AppPath, while
    ''' InitializeShareProfileDB resolves it through mGlob.CurrentPath, so those two paths can
    ''' differ.
    ''' </summary>
    Public Const ENTERPRISE_SHARE_PROFILE_DATABASE As String = "SavedShareProfile.dat"
    Public Const ENTERPRISE_SHARE_PROFILE_HOSTS_DB_NAME As String = "ShareprofileHost.lst"

    ''' <summary>
    ''' Access file name that InitializeShareProfileDB checks for the host list and passes to
    ''' CreateHostListDatabase when the file is absent.
    ''' </summary>
    Public Const ENTERPRISE_ENUMERATOR As String = "Enumeration.ark"
    ''' <summary>
    ''' The same message is logged when either store fails to create, so the log entry alone does
    ''' not say which store failed.
    ''' </summary>
    Private Const mADUnableToCreateProfileDB As String = "Unable to create profile database."
    #End Region
    
    #Region " PRIVATE VARIABLES DECLARATION "
    ''' <summary>
    ''' Shared settings object that most public methods overwrite on each call (app path, mode, log
    ''' file and database path), so values from an earlier call are replaced, not merged.
    ''' </summary>
    Private objNewShareProfile As New ShareProfileInfo
    Public iEnumerationMode As Integer = 0
    #End Region

    #Region "Properties"
    #Region "Configuration related properties..."
    Public Property AppPath() As String
        Get
            Return mAppPath
        End Get
        Set
            ' Values that ISEmpty rejects after trimming are ignored and the previous path is
            ' kept. For example, setting "   " leaves an earlier "C:\App" in place.
            If Helpers.CommonFunctions.ISEmpty(Trim(Value)) = False Then
                mAppPath = Value
            End If
        End Set
    End Property

    Public Property ErrorLogFileName() As String
        Get
            Return mErrorLogFile
        End Get
        Set
            ' Same rule as AppPath: a blank value keeps the old log file. Most logging below reads
            ' mErrorLogFile directly, so this property is the only way to change where errors go.
            If Helpers.CommonFunctions.ISEmpty(Trim(Value)) = False Then
                mErrorLogFile = Value
            End If
        End Set
    End Property

    ''' <summary> Database Path </summary>
    Friend Property DatabaseFile() As String
        Get
            Return mDatabaseFile
        End Get
        Set
            ' A blank value is ignored, so the stored path can only be replaced by a non-empty
            ' one.
            If Helpers.CommonFunctions.ISEmpty(Trim(Value)) = False Then
                mDatabaseFile = Value
            End If
        End Set
    End Property
    #End Region

    #Region "Supportive properties for the class..."

    #End Region
    #End Region
    
    #Region "PUBlIC FUNCTIONS CALLED FROM LINK APPLICATIONS"
    ''' <summary>
    ''' Makes sure both stores exist, fills the shared profile settings in Create mode, and shows
    ''' the share-profile form modally.
    ''' </summary>
    Public Sub InvokeShareProfileDialog()
        Dim lstDialogTitle As New List(Of String)
        Try
            ' Run before the form opens so that the form finds its tables already created.
            InitializeShareProfileDB()

            'Assign the current options to the structure to pass it into Profile manager.
            objNewShareProfile.AppPath = AppPath
            objNewShareProfile.ScanProfileMode = ShareProfileInfo.Modes.Create
            objNewShareProfile.ErrorLogFile = ErrorLogFileName

            ' Picks the store location by backend. With MSACCESS and AppPath "C:\App", the path
            ' becomes "C:\App\SavedShareProfile.dat"; otherwise it is the SQL database name from
            ' ADConnectionManager.
            If (SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.enumBackEndDatabase.MSACCESS) Then
                objNewShareProfile.DatabasePath = IO.Path.Combine(AppPath, ENTERPRISE_SHARE_PROFILE_DATABASE)
            Else
                objNewShareProfile.DatabasePath = SELLETOCommon.ADConnectionManager.GetSQLDBName()
            End If


            Dim FolderProfile As New frmShareProfile(objNewShareProfile)

            ' ShowDialog blocks until the user closes the form. A form shown modally is not
            ' disposed on close, so Dispose is called explicitly here.
            FolderProfile.ShowDialog()
            FolderProfile.Dispose()
        Catch objException As Exception
            ' The Err object holds the caught exception's number and text. The procedure name
            ' logged here is a fixed string, not this method's name.
            Helpers.CommonFunctions.WriteToLogFile(mErrorLogFile, Err.Number, Err.Description, MODULE_NAME, "InvokeUserProfileDialog", Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the profile manager form with a fresh settings object and reports whether the form
    ''' ran.
    ''' </summary>
    Public Function InvokeShareProfileManager() As Boolean
        Dim objShareProfileManager As frmShareProfileManager
        ' This local object hides the shared field, so the manager gets its own instance, and
        ' ScanProfileMode is left as ShareProfileInfo sets it.
        Dim objNewShareProfile As New ShareProfileInfo
        Try
            InitializeShareProfileDB()
            objNewShareProfile.ErrorLogFile = ErrorLogFileName
            objNewShareProfile.AppPath = AppPath

            If (SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.enumBackEndDatabase.MSACCESS) Then
                objNewShareProfile.DatabasePath = IO.Path.Combine(AppPath, ENTERPRISE_SHARE_PROFILE_DATABASE)
            Else
                objNewShareProfile.DatabasePath = SELLETOCommon.ADConnectionManager.GetSQLDBName()
            End If

            objShareProfileManager = New frmShareProfileManager(objNewShareProfile)
            objShareProfileManager.ShowDialog()
            objShareProfileManager.Dispose()
            ' Reached only when initialization, display and disposal all finish without an
            ' exception; otherwise the function keeps its default False.
            InvokeShareProfileManager = True
        Catch objException As Exception
            Helpers.CommonFunctions.WriteToLogFile(mErrorLogFile, Err.Number, Err.Description, MODULE_NAME, "InvokeUserProfileManager", Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Checks whether the profile database and the host list database exist and creates them with their tables when they are missing.
    ''' </summary>
    ''' <returns>Returns true if the databases exist or were created, else false.</returns>
    Public Function InitializeShareProfileDB() As Boolean
        ' Holds the result that is returned. The host-list stage assigns it last, so a failure in
        ' the profile stage shows up only in the log.
        Dim bDBSuccess As Boolean = False
        Dim bProfileExists As Boolean = False
        Dim bHostlist As Boolean = False
        Try
            If (SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.enumBackEndDatabase.MSACCESS) Then
                ' Dir returns an empty string when nothing matches, so a length of 0 means the
                ' file is missing. The Hidden, ReadOnly and System flags let files with those
                ' attributes still count as present.
                If (Len(Dir(SELLETOCommon.mGlob.CurrentPath(ENTERPRISE_SHARE_PROFILE_DATABASE, True), FileAttribute.Hidden Or FileAttribute.ReadOnly Or FileAttribute.System)) = 0) Then
                    bProfileExists = False
                Else
                    bProfileExists = True
                End If
            Else
                ' For SQL Server the check looks for a table under the configured table-name
                ' prefix instead of a file.
                bProfileExists = Helpers.CommonFunctions.CheckProfileTableExistence(
                                                 SELLETOCommon.ADConnectionManager.GetSQLDBName,
                                                 mErrorLogFile,
                                                 String.Concat(SELLETOCommon.ADConnectionManager.GetSQLTablesName, "SCPRUSERtblSavedProfiles"))

            End If

            If bProfileExists = False Then
                ' IIf evaluates both of its arguments, so CurrentPath and GetSQLDBName are both
                ' called whichever backend is active, and only the selected value is passed on.
                bDBSuccess = CreateSavedShareProfilesDatabase(
                     CStr(IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.enumBackEndDatabase.MSACCESS, SELLETOCommon.mGlob.CurrentPath(ENTERPRISE_SHARE_PROFILE_DATABASE, True), SELLETOCommon.ADConnectionManager.GetSQLDBName)))
                If Not bDBSuccess Then
                    Helpers.CommonFunctions.WriteToLogFile(mErrorLogFile, Err.Number, mADUnableToCreateProfileDB, MODULE_NAME, "InitializeShareProfileDB", String.Empty)
                End If
            Else
                bDBSuccess = True
            End If
            
            If (SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.enumBackEndDatabase.MSACCESS) Then
                ' The host list is tested by the ENTERPRISE_ENUMERATOR file name, which is also
                ' the path passed to CreateHostListDatabase below.
                If (Len(Dir(SELLETOCommon.mGlob.CurrentPath(ENTERPRISE_ENUMERATOR, True), FileAttribute.Hidden Or FileAttribute.ReadOnly Or FileAttribute.System)) = 0) Then
                    bHostlist = False
                Else
                    bHostlist = True
                End If
            Else
                ' The SQL host-list check tests only the shares table under the prefix.
                bHostlist = Helpers.CommonFunctions.CheckProfileTableExistence(
                                                  SELLETOCommon.ADConnectionManager.GetSQLDBName,
                                                  mErrorLogFile,
                                                  String.Concat(SELLETOCommon.ADConnectionManager.GetSQLTablesName, "EnumerationtblShares"))

            End If

            If bHostlist = False Then
                ' Replaces the profile-stage result: once this stage runs, the method returns true
                ' or false according to the host-list creation alone.
                bDBSuccess = CreateHostListDatabase(
                     CStr(IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.enumBackEndDatabase.MSACCESS, SELLETOCommon.mGlob.CurrentPath(ENTERPRISE_ENUMERATOR, True), SELLETOCommon.ADConnectionManager.GetSQLDBName)))
                If Not bDBSuccess Then
                    Helpers.CommonFunctions.WriteToLogFile(mErrorLogFile, Err.Number, mADUnableToCreateProfileDB, MODULE_NAME, "InitializeShareProfileDB", String.Empty)
                End If
            Else
                bDBSuccess = True
            End If

        Catch excp As Exception
            Helpers.CommonFunctions.WriteToLogFile(mErrorLogFile, Err.Number, Err.Description, MODULE_NAME, "InitializeShareProfileDB", String.Empty)
        End Try

        ' Stays False if an exception was thrown before any stage assigned a result.
        Return bDBSuccess
    End Function

   
    ''' <summary>
    ''' Creates the saved-profile store at strDatabasePath. For Access this is a new file with one
    ''' table; for SQL Server it creates the database if needed and adds the prefixed details table
    ''' when it is absent.
    ''' </summary>
    Private Function CreateSavedShareProfilesDatabase(ByVal strDatabasePath As String) As Boolean
        Dim iErrNumber As Integer
        Dim strErrDescription As String
        Dim objDatabaseConnection As Object = Nothing
        Dim bCreateSuccess As Boolean = False

        Try
            If (SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.enumBackEndDatabase.MSACCESS) Then
                ' These flags omit System, unlike the check in InitializeShareProfileDB. A file
                ' with only the System attribute is therefore treated as missing here, and
                ' CreateMDB is attempted.
                If Len(Dir(strDatabasePath, FileAttribute.Hidden Or FileAttribute.ReadOnly)) = 0 Then
                    If Not Helpers.CommonFunctions.CreateMDB(strDatabasePath, mErrorLogFile) Then
                        ' Exit Try skips the rest of the block but still runs Finally, so a failed
                        ' CreateMDB returns False with nothing to close.
                        Exit Try
                    End If

                    If SELLETOCommon.mGlob.OpenConnection(objDatabaseConnection, strDatabasePath) Then
                        ' Columns are profile name (150 characters), share path and domain name
                        ' (255 each). The create only runs when OpenConnection reports success.
                        objDatabaseConnection.Execute("Create table [tblShareSavedProfileDetails] ([Profile Name] Text(150), [Share Path] Text(255), DomainName text(255))")
                        bCreateSuccess = True
                    End If

                    'Close the database connection
                    SELLETOCommon.mGlob.CloseConnection(objDatabaseConnection)
                Else
                    ' An existing file counts as success without checking that the table inside it
                    ' exists.
                    bCreateSuccess = True
                End If
            Else
                If Not Helpers.CommonFunctions.CheckSQLExistence(strDatabasePath, mErrorLogFile) Then
                    If Helpers.CommonFunctions.CreateSQLDatabase(strDatabasePath, mErrorLogFile) Then
                        If SELLETOCommon.mGlob.OpenDBConnectionEx(objDatabaseConnection, strDatabasePath) Then
                            ' The table name is prefix plus fixed suffix. For example, a prefix of
                            ' "X_" gives [X_SCPRSHAREtblShareSavedProfileDetails].
                            objDatabaseConnection.Execute(String.Concat("Create table [", SELLETOCommon.ADConnectionManager.GetSQLTablesName, "SCPRSHAREtblShareSavedProfileDetails] ([Profile Name] nvarchar(150), [Share Path] nvarchar(255), DomainName nvarchar(255))"))
                            bCreateSuccess = True
                        End If
                    End If
                Else
                    ' The database already exists, so the table is created only if
                    ' ResourceTableExistsSQL does not find it.
                    If SELLETOCommon.mGlob.OpenDBConnectionEx(objDatabaseConnection, strDatabasePath) Then
                        If Not Helpers.CommonFunctions.ResourceTableExistsSQL(objDatabaseConnection, String.Concat(SELLETOCommon.ADConnectionManager.GetSQLTablesName, "SCPRSHAREtblShareSavedProfileDetails"), mErrorLogFile) Then
                            objDatabaseConnection.Execute(String.Concat("Create table [", SELLETOCommon.ADConnectionManager.GetSQLTablesName, "SCPRSHAREtblShareSavedProfileDetails] ([Profile Name] nvarchar(150), [Share Path] nvarchar(255), DomainName nvarchar(255))"))
                            bCreateSuccess = True
                        End If
                    End If
                    ' With an existing database, success is reported whether or not the connection
                    ' opened or the table had to be created.
                    bCreateSuccess = True
                End If
            End If
                
        
        Catch objException As Exception
            ' Copies Err into locals before the logging call, which could otherwise change the Err
            ' values.
            iErrNumber = Err.Number
            strErrDescription = Err.Description

            Helpers.CommonFunctions.WriteToLogFile(mErrorLogFile, iErrNumber, strErrDescription, MODULE_NAME, "CreateSavedShareProfilesDatabase", Nothing)
        Finally
            'Close the database connection
            If objDatabaseConnection IsNot Nothing Then
                ' Closes the connection with the method matching how it was opened:
                ' CloseConnection for OpenConnection on Access, CloseDBConnectionEx for
                ' OpenDBConnectionEx on SQL Server.
                If (SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.enumBackEndDatabase.MSACCESS) Then
                    SELLETOCommon.mGlob.CloseConnection(objDatabaseConnection)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(objDatabaseConnection)
                End If
            End If
        End Try
        Return bCreateSuccess
    End Function


    ''' <summary>
    ''' Creates the host-enumeration store with five tables: accounts, shares, errors, status and
    ''' comparison. On SQL Server each table name carries the Enumeration prefix after the
    ''' configured table prefix.
    ''' </summary>
    Private Function CreateHostListDatabase(ByVal strDatabasePath As String) As Boolean
        Dim iErrNumber As Integer
        Dim strErrDescription As String
        Dim objDatabaseConnection As Object = Nothing
        Dim bCreateSuccess As Boolean = False

        Try
            If (SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.enumBackEndDatabase.MSACCESS) Then
                ' If the Access file already exists, nothing runs and the result stays False.
                ' InitializeShareProfileDB only calls this after its own check found the file
                ' missing.
                If Len(Dir(strDatabasePath, FileAttribute.Hidden Or FileAttribute.ReadOnly)) = 0 Then
                    If Helpers.CommonFunctions.CreateMDB(strDatabasePath, mErrorLogFile) Then
                        If SELLETOCommon.mGlob.OpenConnection(objDatabaseConnection, strDatabasePath) Then
                            ' adExecuteNoRecords tells ADO that the command returns no rows. The
                            ' empty second argument is the records-affected output, which is not
                            ' needed here.
                            objDatabaseConnection.execute("Create Table [tblAllAccounts] (DomainName Text(255),[Server Name] Text(255), [Account Name] Text(255), [Account Type] Text(25),[Account SID] Text(255))", , adExecuteNoRecords)
                      
                            objDatabaseConnection.execute("Create Table [tblShares]      (DomainName Text(255), [Server Name] Text(255), [Share Name] Text(255), [Share Path] Text(255))", , adExecuteNoRecords)
                            
                            ' The Long and Memo types are Access types; the SQL branch uses
                            ' Integer and nvarchar(max) for the same columns.
                            objDatabaseConnection.execute("Create Table [tblError]  (Src Text(255), ReportName Text(255), ErrorNumber Long, ErrorItemName Text(255), ErrorMessage Memo)", , adExecuteNoRecords)
                      
                            objDatabaseConnection.execute("Create Table [tblStatus] (Src Text(255), ReportName Text(255), ReportStatus Text(2),[ReportDate] Text(100))", , adExecuteNoRecords)
                            objDatabaseConnection.execute("Create Table [tblComparison] (Category Text(255), Property Text(255), Value1 Memo, Value2 Memo, Value3 Memo, Value4 Memo, Value5 Memo, Value6 Memo, Sno Integer)", , adExecuteNoRecords)
                    
                            
                            bCreateSuccess = True
                        End If
                        'Close the database connection
                        SELLETOCommon.mGlob.CloseConnection(objDatabaseConnection)
                    End If
                End If
            Else
                ' The SQL database is created first when it does not exist; the tables are then
                ' added over a new connection.
                If Not Helpers.CommonFunctions.CheckSQLExistence(strDatabasePath, mErrorLogFile) Then
                    If Helpers.CommonFunctions.CreateSQLDatabase(strDatabasePath, mErrorLogFile) Then
                        If SELLETOCommon.mGlob.OpenDBConnectionEx(objDatabaseConnection, strDatabasePath) Then
                            objDatabaseConnection.execute(String.Concat("Create Table [", SELLETOCommon.ADConnectionManager.GetSQLTablesName, "EnumerationtblAllAccounts] (DomainName nvarchar(255),[Server Name] nvarchar(255), [Account Name] nvarchar(255), [Account Type] nvarchar(25),[Account SID] nvarchar(255))"), , adExecuteNoRecords)

                            objDatabaseConnection.execute(String.Concat("Create Table [", SELLETOCommon.ADConnectionManager.GetSQLTablesName, "EnumerationtblShares](DomainName nvarchar(255), [Server Name] nvarchar(255), [Share Name] nvarchar(255), [Share Path] nvarchar(255))"), , adExecuteNoRecords)

                            objDatabaseConnection.execute(String.Concat("Create Table [", SELLETOCommon.ADConnectionManager.GetSQLTablesName, "EnumerationtblError]  (Src nvarchar(255), ReportName nvarchar(255), ErrorNumber Integer, ErrorItemName nvarchar(255), ErrorMessage nvarchar(max))"), , adExecuteNoRecords)

                            objDatabaseConnection.execute(String.Concat("Create Table [", SELLETOCommon.ADConnectionManager.GetSQLTablesName, "EnumerationtblStatus] (Src nvarchar(255), ReportName nvarchar(255), ReportStatus nvarchar(2),[ReportDate] nvarchar(100))"), , adExecuteNoRecords)
                            objDatabaseConnection.execute(String.Concat("Create Table [", SELLETOCommon.ADConnectionManager.GetSQLTablesName, "EnumerationtblComparison] (Category nvarchar(255), Property nvarchar(255), Value1 nvarchar(max), Value2 nvarchar(max), Value3 nvarchar(max), Value4 nvarchar(max), Value5 nvarchar(max), Value6 nvarchar(max), Sno Integer)"), , adExecuteNoRecords)

                            bCreateSuccess = True
                            SELLETOCommon.mGlob.CloseDBConnectionEx(objDatabaseConnection)
                        End If
                    End If
                Else
                    If SELLETOCommon.mGlob.OpenDBConnectionEx(objDatabaseConnection, strDatabasePath) Then
                        ' Only the accounts table is probed. When it is missing, all five tables
                        ' are created. When it exists, the other four are assumed to exist as
                        ' well.
                        If Not Helpers.CommonFunctions.ResourceTableExistsSQL(objDatabaseConnection, String.Concat(SELLETOCommon.ADConnectionManager.GetSQLTablesName, "EnumerationtblAllAccounts"), mErrorLogFile) Then
                            objDatabaseConnection.execute(String.Concat("Create Table [", SELLETOCommon.ADConnectionManager.GetSQLTablesName, "EnumerationtblAllAccounts] (DomainName nvarchar(255),[Server Name] nvarchar(255), [Account Name] nvarchar(255), [Account Type] nvarchar(25),[Account SID] nvarchar(255))"), , adExecuteNoRecords)

                            objDatabaseConnection.execute(String.Concat("Create Table [", SELLETOCommon.ADConnectionManager.GetSQLTablesName, "EnumerationtblShares](DomainName nvarchar(255), [Server Name] nvarchar(255), [Share Name] nvarchar(255), [Share Path] nvarchar(255))"), , adExecuteNoRecords)

                            objDatabaseConnection.execute(String.Concat("Create Table [", SELLETOCommon.ADConnectionManager.GetSQLTablesName, "EnumerationtblError]  (Src nvarchar(255), ReportName nvarchar(255), ErrorNumber Integer, ErrorItemName nvarchar(255), ErrorMessage nvarchar(max))"), , adExecuteNoRecords)

                            objDatabaseConnection.execute(String.Concat("Create Table [", SELLETOCommon.ADConnectionManager.GetSQLTablesName, "EnumerationtblStatus] (Src nvarchar(255), ReportName nvarchar(255), ReportStatus nvarchar(2),[ReportDate] nvarchar(100))"), , adExecuteNoRecords)
                            objDatabaseConnection.execute(String.Concat("Create Table [", SELLETOCommon.ADConnectionManager.GetSQLTablesName, "EnumerationtblComparison] (Category nvarchar(255), Property nvarchar(255), Value1 nvarchar(max), Value2 nvarchar(max), Value3 nvarchar(max), Value4 nvarchar(max), Value5 nvarchar(max), Value6 nvarchar(max), Sno Integer)"), , adExecuteNoRecords)

                            SELLETOCommon.mGlob.CloseDBConnectionEx(objDatabaseConnection)
                        End If
                        bCreateSuccess = True
                    End If
                    ' Once the SQL database exists, success is reported even if the connection
                    ' could not be opened.
                    bCreateSuccess = True
                End If
            End If
           
        Catch objException As Exception
            iErrNumber = Err.Number
            strErrDescription = Err.Description
            ' Logging is skipped when no log file is set, so a failure here would then leave no
            ' record.
            If Not String.IsNullOrEmpty(mErrorLogFile) Then
                Helpers.CommonFunctions.WriteToLogFile(mErrorLogFile, iErrNumber, strErrDescription, MODULE_NAME, "CreateHostListDatabase", Nothing)
            End If
            ' Makes sure a failure partway through the table creates returns False.
            bCreateSuccess = False
        Finally
            'Close the database connection
            If objDatabaseConnection IsNot Nothing Then
                If (SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.enumBackEndDatabase.MSACCESS) Then
                    SELLETOCommon.mGlob.CloseConnection(objDatabaseConnection)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(objDatabaseConnection)
                End If
            End If
        End Try
        Return bCreateSuccess
    End Function

    #Region "ENUMERATION FUNCTIONS"
    ''' <summary> 
    ''' This function retrieves the domains through the domain scanner helper.
    ''' </summary>
    ''' <param name="varDomains">Gets domain information</param>
    ''' <param name="varEntriesRead">Gets domain access status count</param>
    ''' <returns>True/False</returns>
    Public Function GetDomains(ByRef varDomains As Object, ByRef varEntriesRead As Object) As Boolean
        ' Uses classic On Error handling: any failure jumps to ErrHandler, which logs it and
        ' resumes at ProcExit to release the helper and return.
        On Error GoTo ErrHandler
        Dim bRetVal As Boolean = False
        Dim objScanProfileHelper As Object
        ' Late-bound COM creation by ProgID. If the component is not registered, the error jumps
        ' to ErrHandler and the method returns False.
        objScanProfileHelper = CreateObject("NTFSSecurityAuditorDomainScannerHelper.ScanProfileHelper")
        If Not Helpers.CommonFunctions.ISEmpty(mErrorLogFile) Then
            objScanProfileHelper.ErrorLogFileName = mErrorLogFile
        End If

        ' The domain list and entry count are filled by the helper through the ByRef arguments,
        ' and its return value becomes this method's result.
        bRetVal = objScanProfileHelper.GetDomainList(varDomains, varEntriesRead)
ProcExit:
        GetDomains = bRetVal
        objScanProfileHelper = Nothing
        Exit Function
ErrHandler:
        If Not Helpers.CommonFunctions.ISEmpty(mErrorLogFile) Then
            Helpers.CommonFunctions.WriteToLogFile(mErrorLogFile, Err.Number, Err.Description, MODULE_NAME, "GetDomains", Nothing)
        End If

        bRetVal = False
        ' Resume clears the pending error and continues at ProcExit, so the helper reference is
        ' released on the error path too.
        Resume ProcExit
    End Function

    ''' <summary>
    ''' Computer enumeration occured here.
    ''' </summary>
    ''' <param name="strDomain">Domain name string</param>
    ''' <param name="varHostServers">List of computers object using by reference</param>
    ''' <param name="varEntriesRead">Total no of entries</param>
    ''' <param name="iEnumMode">Mode of enumeration</param>
    ''' <returns>True/false</returns>
    Friend Function EnumerateDomain(ByVal strDomain As String, ByRef varHostServers As Object, ByRef varEntriesRead As Object, ByVal iEnumMode As Integer) As Boolean
        On Error GoTo ErrHandler
        Dim bRetVal As Boolean = False

        ' Clears the caller's previous list first, so a failed enumeration does not leave stale
        ' computers in varHostServers.
        If Not IsNothing(varHostServers) Then
            varHostServers = Nothing
        End If
        Dim objScanProfileHelper As Object
        objScanProfileHelper = CreateObject("NTFSSecurityAuditorDomainScannerHelper.ScanProfileHelper")

        If Not Helpers.CommonFunctions.ISEmpty(mErrorLogFile) Then
            objScanProfileHelper.ErrorLogFileName = mErrorLogFile
        End If

        ' iEnumMode is passed through unchanged. The helper fills the computer list and entry
        ' count by reference.
        objScanProfileHelper.GetComputerList(strDomain, varEntriesRead, varHostServers, iEnumMode)
        ' True means only that GetComputerList returned without raising an error; its own return
        ' value is not checked.
        bRetVal = True
ProcExit:
        objScanProfileHelper = Nothing
        EnumerateDomain = bRetVal
        Exit Function
ErrHandler:
        If Not Helpers.CommonFunctions.ISEmpty(mErrorLogFile) Then
            Helpers.CommonFunctions.WriteToLogFile(mErrorLogFile, Err.Number, Err.Description, MODULE_NAME, "EnumerateDomain", Nothing)
        End If
        bRetVal = False
        Resume ProcExit
    End Function

    ''' <summary>
    ''' Refreshes the shared settings and loads the saved profile names from the selected store into
    ''' the caller's list.
    ''' </summary>
    Public Sub GetSavedShareProfile(ByRef lstProfileList As List(Of String))
        Dim strProfileList As New List(Of String)

        Try
            InitializeShareProfileDB()

            'Assign the current options to the structure to pass it into Profile manager.
            objNewShareProfile.AppPath = AppPath
            objNewShareProfile.ScanProfileMode = ShareProfileInfo.Modes.Create
            objNewShareProfile.ErrorLogFile = ErrorLogFileName

            If (SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.enumBackEndDatabase.MSACCESS) Then
                objNewShareProfile.DatabasePath = IO.Path.Combine(AppPath, ENTERPRISE_SHARE_PROFILE_DATABASE)
            Else
                objNewShareProfile.DatabasePath = SELLETOCommon.ADConnectionManager.GetSQLDBName()
            End If


            Dim FolderProfile As New frmShareProfile(objNewShareProfile)
            ' The helper reads profile names from objNewShareProfile.DatabasePath and writes them
            ' into lstProfileList, which is passed by reference.
            Helpers.CommonFunctions.GetShareSavedProfileListFromDB(objNewShareProfile.DatabasePath, lstProfileList, objNewShareProfile.ErrorLogFile)
        Catch excp As Exception 
            Helpers.CommonFunctions.WriteToLogFile(mErrorLogFile, Err.Number, Err.Description, MODULE_NAME, "GetSavedUserProfile", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Ensures both stores exist, then refreshes the shared profile settings in Create mode.
    ''' </summary>
    Public Sub CreateNewAccountProfile(ByRef strNewProfileName As String)
        Try
            InitializeShareProfileDB()

            objNewShareProfile.AppPath = AppPath
            objNewShareProfile.ScanProfileMode = ShareProfileInfo.Modes.Create
            objNewShareProfile.ErrorLogFile = ErrorLogFileName

            If (SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.enumBackEndDatabase.MSACCESS) Then
                objNewShareProfile.DatabasePath = IO.Path.Combine(AppPath, ENTERPRISE_SHARE_PROFILE_DATABASE)
            Else
                objNewShareProfile.DatabasePath = SELLETOCommon.ADConnectionManager.GetSQLDBName()
            End If


            Dim FolderProfile As New frmShareProfile(objNewShareProfile)

            ' The form is constructed with the settings and released without being shown.
            FolderProfile = Nothing
        Catch objException As Exception
            Helpers.CommonFunctions.WriteToLogFile(mErrorLogFile, Err.Number, Err.Description, MODULE_NAME, "CreateNewAccountProfile", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Ensures the stores exist and rebuilds the shared settings before constructing a profile form
    ''' on them.
    ''' </summary>
    Public Function EditExistingProfile(ByVal ProfileName As String) As Boolean
        Dim FolderProfile As frmShareProfile
        Dim bEditSuccess As Boolean = False

        Try
            InitializeShareProfileDB()

            'Assign the current options to the structure to pass it into Profile manager.
            objNewShareProfile.AppPath = AppPath
            objNewShareProfile.ScanProfileMode = ShareProfileInfo.Modes.Create
            objNewShareProfile.ErrorLogFile = ErrorLogFileName

            If (SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.enumBackEndDatabase.MSACCESS) Then
                objNewShareProfile.DatabasePath = IO.Path.Combine(AppPath, ENTERPRISE_SHARE_PROFILE_DATABASE)
            Else
                objNewShareProfile.DatabasePath = SELLETOCommon.ADConnectionManager.GetSQLDBName()
            End If


            FolderProfile = New frmShareProfile(objNewShareProfile)

        Catch objException As Exception
            Helpers.CommonFunctions.WriteToLogFile(mErrorLogFile, Err.Number, Err.Description, MODULE_NAME, "InvokeUserProfileDialog", Nothing)
        End Try

        Return bEditSuccess
    End Function

    ''' <summary>
    ''' Reads the shares saved under profilename into dctAccount and reports whether any were found.
    ''' </summary>
    Public Function GetProfileDetails(ByVal profilename As String, ByRef dctAccount As List(Of SELLETOCommon.ShareDomainWrapper)) As Boolean
        Dim bGetSavedDetailsSuccess As Boolean = False
        Try
            InitializeShareProfileDB()

            'Assign the current options to the structure to pass it into Profile manager.
            objNewShareProfile.AppPath = AppPath
            objNewShareProfile.ScanProfileMode = ShareProfileInfo.Modes.Create
            objNewShareProfile.ErrorLogFile = ErrorLogFileName

            If (SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.enumBackEndDatabase.MSACCESS) Then
                objNewShareProfile.DatabasePath = IO.Path.Combine(AppPath, ENTERPRISE_SHARE_PROFILE_DATABASE)
            Else
                objNewShareProfile.DatabasePath = SELLETOCommon.ADConnectionManager.GetSQLDBName()
            End If

            ' Replaces the caller's list with the one loaded from the store chosen above for the
            ' current backend.
            dctAccount = Helpers.CommonFunctions.GetShareProfileSavedShares(profilename, objNewShareProfile.DatabasePath)

            ' An empty list returns False just as a failure does. If the list came back Nothing,
            ' the Count call would throw into the Catch, which logs the error and also returns
            ' False.
            If dctAccount.Count > 0 Then
                bGetSavedDetailsSuccess = True
            End If
        Catch objException As Exception
            Helpers.CommonFunctions.WriteToLogFile(mErrorLogFile, Err.Number, Err.Description, MODULE_NAME, "InvokeUserProfileDialog", Nothing)
        End Try
        Return bGetSavedDetailsSuccess
    End Function

    #End Region 
    #End Region


End Class
End Namespace
