' Keeps two stores ready, one for saved user account profiles and one for account enumeration, and
' opens the profile forms that work on them. ADConnectionManager.BackEndDatabase picks the
' backend: separate Access MDB files, or tables in one SQL Server database. Every public profile
' entry point first calls InitializeUserProfileDB, which finds any missing store and builds it
' through a Create method. It then refills the shared objUserProfileInfo with the path, log file
' and a reference to this instance, and passes it to frmUserProfiles. Domain and computer lists
' come from a late-bound COM helper. Errors are written to the log file rather than raised, so
' callers see False, an unchanged value or no dialog.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports SELLETOCommon

Namespace NorbeVo
Public Class UserProfile
    ''' <summary>
    ''' Backend selector, compared with ADConnectionManager.BackEndDatabase throughout. MDB (0)
    ''' keeps each store in its own Access file, found with Dir. SQL (1) keeps every store in one
    ''' SQL Server database, with table names that start with the GetSQLTablesName prefix.
    ''' InvokeUserProfileDialog compares with the literal 0 rather than this enum, so MDB must keep
    ''' the value 0.
    ''' </summary>
    Public Enum DatabaseOption
        MDB = 0
        SQL = 1
    End Enum
    Public Enum AuthenticationMode
        WindowsAuthentication = 0
        ' Use Windows Authentication
        SQLAuthentication = 1
        ' Use SQL Server Authentication
    End Enum
    Public Enum ServerEnumeration
        BrowserService = 0
        ActiveDirectory = 1
    End Enum

    ''' <summary>
    ''' Passed as the source name on every WriteToLogFile call in this class, so log entries can be
    ''' traced here; the method name goes in a separate argument.
    ''' </summary>
    Public Const MODULE_NAME As String = "UserProfile"
    Private mstrAppPath As String
    Private mstrErrorLogFileName As String
    Private mstrSecurityProductPath As String
    ''' <summary>
    ''' Access file for saved profiles in MDB mode. The existence check and creation resolve it
    ''' through mGlob.CurrentPath, but the forms and helpers get it joined to AppPath with
    ''' Path.Combine.
    ''' </summary>
    Public Const ENTERPRISE_USER_PROFILE_DATABASE As String = "SavedUserProfile.dat"
    Public Const ENTERPRISE_USER_PROFILE_HOSTS_DB_NAME As String = "UserprofileHost.lst"
    ''' <summary>
    ''' Access file that CreateAccountEnumerationDatabase fills with the account, share, error,
    ''' status and comparison tables; InitializeUserProfileDB checks for it by this name.
    ''' </summary>
    Public Const ENTERPRISE_ENUMERATOR As String = "Enumeration.ark"
    ''' <summary>
    ''' Fixed text that InitializeUserProfileDB logs when a Create method returns False. At that
    ''' point no exception was caught there, so the text stands in for Err.Description.
    ''' </summary>
    Private Const strUnableCreatingDatbase As String = "Unable to create profile database."
    ''' <summary>
    ''' One UserProfileInfo shared by every entry point. Each entry point overwrites AppPath,
    ''' ScanProfileMode, ErrorLogFileName, ProductVersion, ProfileObject and DatabasePath before
    ''' handing it to a form, so those fields always reflect the latest call.
    ''' </summary>
    Private objUserProfileInfo As New UserProfileInfo()

    ''' <summary>
    ''' Public field. EnumerateDomain has a parameter with the same name, and inside that method the
    ''' parameter hides this field, so setting the field does not change what EnumerateDomain passes
    ''' on.
    ''' </summary>
    Public iEnumerationMode As Integer = 0
    Private iContinueOnError As Integer = 0
    Private IsError21 As String = String.Empty
    Private strComputer As String = String.Empty
    Private iEntriesRead As Integer = 0
    Private strStartDomain As String = String.Empty
    ''' <summary>
    ''' The setter keeps the previous path when ISEmpty reports the trimmed value as empty, so a
    ''' blank assignment cannot clear it. In MDB mode this path goes into Path.Combine, which raises
    ''' while the path is still Nothing; the calling method then logs the error and opens no form.
    ''' </summary>
    Public Property AppPath() As String
        Get
            Return mstrAppPath
        End Get
        Set(ByVal Value As String)
            If ISEmpty(Trim(Value)) = False Then
                mstrAppPath = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Target of every error report in this class, with the same blank guard as AppPath.
    ''' GetDomains, EnumerateDomain and the host list, account enumeration and event report Create
    ''' methods skip logging when it is empty; the other methods pass it to WriteToLogFile
    ''' regardless.
    ''' </summary>
    Public Property ErrorLogFileName() As String
        Get
            Return mstrErrorLogFileName
        End Get
        Set(ByVal Value As String)
            If ISEmpty(Trim(Value)) = False Then
                mstrErrorLogFileName = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same blank guard as AppPath, but visible only inside the assembly.
    ''' </summary>
    Friend Property sSecurityProductPath() As String
        Get
            Return mstrSecurityProductPath
        End Get
        Set(ByVal Value As String)
            If ISEmpty(Trim(Value)) = False Then
                mstrSecurityProductPath = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Opens the profile list dialog. InitializeUserProfileDB runs first so the stores exist before
    ''' the form reads them. Its Boolean result is not checked, so the dialog still opens after a
    ''' failed creation, and that failure appears only in the log.
    ''' </summary>
    Public Sub InvokeUserProfileDialog()
        Dim strResourceFilePath As New List(Of String)()
        Try
            InitializeUserProfileDB()
            ' Create UserProfile database
            ' Initialize UserProfileInfo class
            objUserProfileInfo.AppPath = AppPath
            ' Mode 0 and version "9.0" are set the same way by every entry point that builds
            ' frmUserProfiles or reads profiles here.
            objUserProfileInfo.ScanProfileMode = 0
            objUserProfileInfo.ErrorLogFileName = ErrorLogFileName
            objUserProfileInfo.ProductVersion = "9.0"
            ' Gives the form a reference back to this instance.
            objUserProfileInfo.ProfileObject = Me
            ' The literal 0 equals DatabaseOption.MDB. With AppPath "C:\App", Path.Combine gives
            ' "C:\App\SavedUserProfile.dat"; in SQL mode the form gets the database name from
            ' GetSQLDBName instead.
            If (ADConnectionManager.BackEndDatabase = 0) Then
                objUserProfileInfo.DatabasePath = System.IO.Path.Combine(AppPath, ENTERPRISE_USER_PROFILE_DATABASE)
            Else
                objUserProfileInfo.DatabasePath = ADConnectionManager.GetSQLDBName()
            End If
            'Show Profile Dialog
            Dim frm As New frmUserProfiles(objUserProfileInfo)
            ' The profiles are reloaded before ShowDialog so the list is filled before the modal
            ' loop starts. Dispose follows because a form shown with ShowDialog is not disposed
            ' when it closes.
            frm.ReLoadProfiles()
            frm.ShowDialog()
            frm.Dispose()
        Catch ex As Exception
            ' Err.Number and Err.Description expose the caught exception through the VB error
            ' object, so the log gets a number and a text without reading ex.
            Helpers.CommonFunctions.WriteToLogFile(mstrErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "InvokeUserProfileDialog", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the account profile dialog was created, shown and disposed without an
    ''' exception. On any exception the function value keeps its default False and the error is
    ''' logged.
    ''' </summary>
    Public Function InvokeUserProfileManager() As Boolean
        Try
            InitializeUserProfileDB()
            ' Create UserProfile database
            ' Show Profile Dialog
            Dim frm As New frmAccountProfile()
            frm.ShowDialog()
            frm.Dispose()
            InvokeUserProfileManager = True
        Catch ex As Exception
            Helpers.CommonFunctions.WriteToLogFile(mstrErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "InvokeUserProfileManager", Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Checks the profile store first and then the enumeration store, creating whichever is
    ''' missing. In MDB mode a store exists when Dir finds its file; in SQL mode it exists when
    ''' CheckProfileTableExistence finds the named table in the GetSQLDBName database. The
    ''' enumeration store is checked and created even when the profile store failed, so one failure
    ''' does not block the other.
    ''' </summary>
    Public Function InitializeUserProfileDB() As Boolean
        'Purpose       :    This function Check and create the Profile database if needs
        'Input Params  :    None                          
        'Output        :    Boolean
        Dim bResult As Boolean = False
        Dim bUserProfileDatabaseExists As Boolean = False
        Dim bEnumeratorDatabaseExists As Boolean = False
        Dim strDatabaseName As String
        Try
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                strDatabaseName = ENTERPRISE_USER_PROFILE_DATABASE
                ' Dir returns an empty string when nothing matches, so Len = 0 means the file is
                ' missing. Adding the read-only, hidden and system attributes makes files that
                ' carry those attributes count as present.
                If Len(Dir(mGlob.CurrentPath(strDatabaseName, True), vbReadOnly + vbHidden + vbSystem)) = 0 Then ' if the database is not available then only check for the database
                    bUserProfileDatabaseExists = False
                Else
                    bUserProfileDatabaseExists = True
                End If
            Else
                ' The table name is the GetSQLTablesName prefix followed by the fixed name, as in
                ' the Create methods.
                bUserProfileDatabaseExists = Helpers.CommonFunctions.CheckProfileTableExistence(ADConnectionManager.GetSQLDBName, mstrErrorLogFileName, ADConnectionManager.GetSQLTablesName & "SCPRUSERtblSavedProfiles")
            End If

            If bUserProfileDatabaseExists = False Then
                ' IIf is an ordinary function, so both mGlob.CurrentPath and GetSQLDBName are
                ' evaluated whichever backend is active. CStr turns the Object result into the
                ' file path or database name the Create method expects.
                bResult = CreateSavedProfilesDatabase(CStr(IIf((ADConnectionManager.BackEndDatabase = DatabaseOption.MDB), mGlob.CurrentPath(ENTERPRISE_USER_PROFILE_DATABASE, True), ADConnectionManager.GetSQLDBName)))
                If bResult = False Then
                    Helpers.CommonFunctions.WriteToLogFile(mstrErrorLogFileName, Err.Number, strUnableCreatingDatbase, MODULE_NAME, "InitializeUserProfileDB", String.Empty)
                End If
            Else
                bResult = True
            End If

            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                strDatabaseName = ENTERPRISE_ENUMERATOR
                If Len(Dir(mGlob.CurrentPath(strDatabaseName, True), vbReadOnly + vbHidden + vbSystem)) = 0 Then ' if the database is not available then only check for the database
                    bEnumeratorDatabaseExists = False
                Else
                    bEnumeratorDatabaseExists = True
                End If
            Else
                ' In SQL mode the enumeration store counts as present when its shares table is
                ' found.
                bEnumeratorDatabaseExists = Helpers.CommonFunctions.CheckProfileTableExistence(ADConnectionManager.GetSQLDBName, mstrErrorLogFileName, ADConnectionManager.GetSQLTablesName & "EnumerationtblShares")

            End If

            If bEnumeratorDatabaseExists = False Then
                bResult = CreateAccountEnumerationDatabase(CStr(IIf((ADConnectionManager.BackEndDatabase = DatabaseOption.MDB), mGlob.CurrentPath(ENTERPRISE_ENUMERATOR, True), ADConnectionManager.GetSQLDBName)))
                If bResult = False Then
                    Helpers.CommonFunctions.WriteToLogFile(mstrErrorLogFileName, Err.Number, strUnableCreatingDatbase, MODULE_NAME, "InitializeUserProfileDB", String.Empty)
                End If
            Else
                bResult = True
            End If

        Catch ex As Exception
            ' Catches exceptions from the existence checks and the path or name lookups. The
            ' Create methods catch their own, so their failures arrive as False instead; bResult
            ' keeps whatever value it had when the exception was raised.
            Helpers.CommonFunctions.WriteToLogFile(mstrErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "InitializeUserProfileDB", String.Empty)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Builds the saved profile store: a main table with one row per profile, and a details table
    ''' keyed by the same profile, type, scan profile and host columns. In MDB mode an existing file
    ''' is taken as complete without looking at its tables. In SQL mode a missing database is
    ''' created with both tables, and in an existing database both tables are added only when the
    ''' main table is missing. The SQL branch returns True whenever no exception was raised.
    ''' </summary>
    Private Function CreateSavedProfilesDatabase(ByVal strDBFileName As String) As Boolean
        'Purpose       : This function creates the user profile database
        'Inputs        : Filename of the Database
        'Outputs       : Returns True for success and False for failure
        Dim lErrNumber As Integer
        Dim strErrDescription As String
        Dim cnAccess As Object = Nothing
        Dim bDBExists As Boolean
        bDBExists = False
        'The database is not available hence create it.
        Try
            If (ADConnectionManager.BackEndDatabase = DatabaseOption.MDB) Then
                ' Unlike the check in InitializeUserProfileDB, system files are not matched here.
                If Len(Dir(strDBFileName, vbReadOnly + vbHidden)) = 0 Then
                    If Helpers.CommonFunctions.CreateMDB(strDBFileName, mstrErrorLogFileName) = False Then
                        ' Returning inside Try still runs Finally; cnAccess is still Nothing at
                        ' this point, so nothing is closed.
                        Return False
                    End If

                    ' Open an instance of connection as we will use it heavily for multiple purposes.
                    If OpenConnection(cnAccess, strDBFileName) Then
                        'Create the tables if it's not already created in the database.

                        cnAccess.Execute("Create table [tblUserSavedProfiles] ([Profile Name] Text(255), [Profile Type] Number,[Scan Profile Name] Text(255), [Version] Text(20),[Is UserAccount] YesNo,[Is LocalGroup] YesNo ,[Is GlobalGroup] YesNo,[Host Name] Text(255),DomainName Text(255))")
                        ' The details table repeats Profile Name, Profile Type, Scan Profile Name
                        ' and Host Name from the main table, but Profile Name is 150 characters
                        ' here against 255 there.
                        cnAccess.Execute("Create table [tblUserSavedProfileDetails] ([Profile Name] Text(150), [Profile Type] Number, [Scan Profile Name] Text(255), [Account Name] text(255) ,[Account Type] Text(150),[Host Name] Text(255))")

                        bDBExists = True
                    End If
                    CloseConnection(cnAccess)
                Else    'DB exists..
                    bDBExists = True
                End If
            Else
                If Helpers.CommonFunctions.CheckSQLExistence(strDBFileName, mstrErrorLogFileName) = False Then
                    'Create the new database
                    If Helpers.CommonFunctions.CreateSQLDatabase(strDBFileName, mstrErrorLogFileName) Then
                        If OpenDBConnectionEx(cnAccess, strDBFileName) Then
                            ' The SQL types follow the Access ones: Text(n) becomes nvarchar(n),
                            ' Number becomes Integer and YesNo becomes bit. The prefix sits inside
                            ' the brackets, so prefix and fixed name form one identifier.
                            cnAccess.Execute("Create table [" & ADConnectionManager.GetSQLTablesName & "SCPRUSERtblUserSavedProfiles] ([Profile Name] nvarchar(255), [Profile Type] Integer,[Scan Profile Name] nvarchar(255), [Version] nvarchar(20),[Is UserAccount] Bit,[Is LocalGroup] bit ,[Is GlobalGroup] bit,[Host Name] nvarchar(255),DomainName nvarchar(255))")
                            cnAccess.Execute("Create table [" & ADConnectionManager.GetSQLTablesName & "SCPRUSERtblUserSavedProfileDetails] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Scan Profile Name] nvarchar(255), [Account Name] nvarchar(255) ,[Account Type] nvarchar(150),[Host Name] nvarchar(255))")
                            bDBExists = True
                        End If
                    End If
                Else
                    'Open DB Connection
                    If OpenDBConnectionEx(cnAccess, strDBFileName) Then
                        Dim strTableName As String = ADConnectionManager.GetSQLTablesName & "SCPRUSERtblUserSavedProfiles"
                        ' Only the main table is probed. When it is missing both CREATE statements
                        ' run, so an existing details table without the main one makes the second
                        ' CREATE raise, and the Catch logs it.
                        If Helpers.CommonFunctions.ResourceTableExistsSQL(cnAccess, strTableName, mstrErrorLogFileName) = False Then
                            cnAccess.Execute("Create table [" & ADConnectionManager.GetSQLTablesName & "SCPRUSERtblUserSavedProfiles] ([Profile Name] nvarchar(255), [Profile Type] Integer,[Scan Profile Name] nvarchar(255), [Version] nvarchar(20),[Is UserAccount] Bit,[Is LocalGroup] bit ,[Is GlobalGroup] bit,[Host Name] nvarchar(255),DomainName nvarchar(255))")
                            cnAccess.Execute("Create table [" & ADConnectionManager.GetSQLTablesName & "SCPRUSERtblUserSavedProfileDetails] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Scan Profile Name] nvarchar(255), [Account Name] nvarchar(255) ,[Account Type] nvarchar(150),[Host Name] nvarchar(255))")
                            bDBExists = True
                        End If
                    End If
                    bDBExists = True
                End If
            End If
        Catch ex As Exception
            lErrNumber = Err.Number
            strErrDescription = Err.Description
            Helpers.CommonFunctions.WriteToLogFile(mstrErrorLogFileName, lErrNumber, strErrDescription, MODULE_NAME, "CreateSavedProfilesDatabase", Nothing)
        Finally
            ' Closes the connection the way it was opened: CloseConnection for Access and
            ' CloseDBConnectionEx for SQL. This runs only when an Open call assigned a connection
            ' object.
            If cnAccess IsNot Nothing Then
                If (ADConnectionManager.BackEndDatabase = DatabaseOption.MDB) Then
                    CloseConnection(cnAccess)
                Else
                    CloseDBConnectionEx(cnAccess)
                End If
            End If

        End Try
        Return bDBExists
    End Function

    ''' <summary>
    ''' Builds a store for server host names grouped by domain, plus a list of domains. It follows
    ''' the same MDB and SQL cases as CreateSavedProfilesDatabase, and only tblServers is probed in
    ''' an existing SQL database.
    ''' </summary>
    Private Function CreateHostListDatabase(ByVal strDBFileName As String) As Boolean
        'Purpose       : This function creates the user profile database
        'Inputs        : Filename of the Database
        'Outputs       : Returns True for success and False for failure
        Dim lErrNumber As Integer
        Dim strErrDescription As String
        Dim cnAccess As Object = Nothing
        Dim bDBExists As Boolean

        bDBExists = False
        'The database is not available hence create it.
        Try
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                If Len(Dir(strDBFileName, vbReadOnly + vbHidden)) = 0 Then
                    If Helpers.CommonFunctions.CreateMDB(strDBFileName, mstrErrorLogFileName) = True Then
                        If OpenConnection(cnAccess, strDBFileName) Then
                            cnAccess.Execute("Create table [tblServers] (DomainName Text(255), [Host Name] Text(255))")
                            cnAccess.Execute("Create table [tblDomains] (DomainName Text(255))")
                            bDBExists = True
                        End If
                        CloseConnection(cnAccess)
                    End If
                    ' Exit Try jumps past the rest of the Try body to Finally and then to Return.
                    ' The result is therefore True only if the file was created and both tables
                    ' were made.
                    Exit Try
                Else    'DB exists..
                    bDBExists = True
                End If
            Else
                If Helpers.CommonFunctions.CheckSQLExistence(strDBFileName, mstrErrorLogFileName) = False Then
                    'Create the new database
                    If Helpers.CommonFunctions.CreateSQLDatabase(strDBFileName, mstrErrorLogFileName) Then
                        If OpenDBConnectionEx(cnAccess, strDBFileName) Then
                            cnAccess.Execute("Create table [" & ADConnectionManager.GetSQLTablesName & "SCPRUSERtblServers] (DomainName nvarchar(255), [Host Name] nvarchar(255))")
                            cnAccess.Execute("Create table [" & ADConnectionManager.GetSQLTablesName & "SCPRUSERtblDomains] (DomainName nvarchar(255))")
                            bDBExists = True
                            CloseDBConnectionEx(cnAccess)
                        End If
                    End If
                Else
                    If OpenDBConnectionEx(cnAccess, strDBFileName) Then
                        Dim strTableName As String = ADConnectionManager.GetSQLTablesName & "SCPRUSERtblServers"
                        If Helpers.CommonFunctions.ResourceTableExistsSQL(cnAccess, strTableName, mstrErrorLogFileName) = False Then
                            cnAccess.Execute("Create table [" & ADConnectionManager.GetSQLTablesName & "SCPRUSERtblServers] (DomainName nvarchar(255), [Host Name] nvarchar(255))")
                            cnAccess.Execute("Create table [" & ADConnectionManager.GetSQLTablesName & "SCPRUSERtblDomains] (DomainName nvarchar(255))")
                            bDBExists = True
                            CloseDBConnectionEx(cnAccess)
                        End If
                    End If
                End If
                ' In SQL mode the result is True whenever no exception was raised, whichever of
                ' the branches above ran.
                bDBExists = True
            End If
        Catch ex As Exception
            lErrNumber = Err.Number
            strErrDescription = Err.Description
            If String.IsNullOrEmpty(mstrErrorLogFileName) = False Then
                Helpers.CommonFunctions.WriteToLogFile(mstrErrorLogFileName, lErrNumber, strErrDescription, MODULE_NAME, "CreateHostListDatabase", Nothing)
            End If
            ' On an exception this returns False directly; Finally still runs and closes any
            ' connection that is open.
            Return False
        Finally
            If cnAccess IsNot Nothing Then
                If (ADConnectionManager.BackEndDatabase = DatabaseOption.MDB) Then
                    CloseConnection(cnAccess)
                Else
                    CloseDBConnectionEx(cnAccess)
                End If
            End If
        End Try
        Return bDBExists
    End Function

    ''' <summary>
    ''' Builds the enumeration store with five tables: accounts with their SID per server, shares
    ''' with their paths, error entries, status rows with a report date, and comparison rows with
    ''' six value columns ordered by Sno. Memo in Access and nvarchar(max) in SQL hold unbounded
    ''' text. The MDB and SQL cases match CreateSavedProfilesDatabase.
    ''' </summary>
    Private Function CreateAccountEnumerationDatabase(ByVal strDBFileName As String) As Boolean
        'Purpose       : This function creates the user profile database
        'Inputs        : Filename of the Database
        'Outputs       : Returns True for success and False for failure
        Dim lErrNumber As Integer
        Dim strErrDescription As String
        Dim cnAccess As Object = Nothing
        Dim bDBExists As Boolean
        bDBExists = False
        'The database is not available hence create it.
        Try
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                If Len(Dir(strDBFileName, vbReadOnly + vbHidden)) = 0 Then
                    If Helpers.CommonFunctions.CreateMDB(strDBFileName, mstrErrorLogFileName) = False Then
                        Return False
                    End If
                    ' Open an instance of connection as we will use it heavily for multiple purposes.
                    If OpenConnection(cnAccess, strDBFileName) Then
                        'Create the table if it's not already created in the database.
                        cnAccess.execute("Create Table [tblAllAccounts] (DomainName Text(255),[Server Name] Text(255), [Account Name] Text(255), [Account Type] Text(25),[Account SID] Text(255))", , adExecuteNoRecords)
                        ' adExecuteNoRecords tells ADO the command returns no rows, so no
                        ' recordset is built for the DDL statement.
                        cnAccess.execute("Create Table [tblShares]      (DomainName Text(255), [Server Name] Text(255), [Share Name] Text(255), [Share Path] Text(255))", , adExecuteNoRecords)
                        cnAccess.execute("Create Table [tblError]  (Src Text(255), ReportName Text(255), ErrorNumber Long, ErrorItemName Text(255), ErrorMessage Memo)", , adExecuteNoRecords)
                        cnAccess.execute("Create Table [tblStatus] (Src Text(255), ReportName Text(255), ReportStatus Text(2),[ReportDate] Text(100))", , adExecuteNoRecords)
                        cnAccess.execute("Create Table [tblComparison] (Category Text(255), Property Text(255), Value1 Memo, Value2 Memo, Value3 Memo, Value4 Memo, Value5 Memo, Value6 Memo, Sno Integer)", , adExecuteNoRecords)

                        bDBExists = True
                    End If
                    CloseConnection(cnAccess)
                    ' Leaves the Try so Finally runs; the result then depends on whether all five
                    ' CREATE statements succeeded.
                    Exit Try
                Else    'DB exists..
                    bDBExists = True
                End If
            Else
                ' In SQL mode a new database gets all five tables, and an existing one is checked
                ' by its accounts table.
                If Helpers.CommonFunctions.CheckSQLExistence(strDBFileName, mstrErrorLogFileName) = False Then
                    'Create the new database
                    If Helpers.CommonFunctions.CreateSQLDatabase(strDBFileName, mstrErrorLogFileName) Then
                        If OpenDBConnectionEx(cnAccess, strDBFileName) Then
                            cnAccess.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & "EnumerationtblAllAccounts] (DomainName nvarchar(255),[Server Name] nvarchar(255), [Account Name] nvarchar(255), [Account Type] nvarchar(25),[Account SID] nvarchar(255))", , adExecuteNoRecords)
                            cnAccess.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & "EnumerationtblShares](DomainName nvarchar(255), [Server Name] nvarchar(255), [Share Name] nvarchar(255), [Share Path] nvarchar(255))", , adExecuteNoRecords)
                            cnAccess.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & "EnumerationtblError]  (Src nvarchar(255), ReportName nvarchar(255), ErrorNumber Integer, ErrorItemName nvarchar(255), ErrorMessage nvarchar(max))", , adExecuteNoRecords)
                            cnAccess.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & "EnumerationtblStatus] (Src nvarchar(255), ReportName nvarchar(255), ReportStatus nvarchar(2),[ReportDate] nvarchar(100))", , adExecuteNoRecords)
                            cnAccess.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & "EnumerationtblComparison] (Category nvarchar(255), Property nvarchar(255), Value1 nvarchar(max), Value2 nvarchar(max), Value3 nvarchar(max), Value4 nvarchar(max), Value5 nvarchar(max), Value6 nvarchar(max), Sno Integer)", , adExecuteNoRecords)
                            bDBExists = True
                            CloseDBConnectionEx(cnAccess)
                        End If
                    End If
                Else
                    'Open DB Connection
                    If OpenDBConnectionEx(cnAccess, strDBFileName) Then
                        Dim strTableName As String = ADConnectionManager.GetSQLTablesName & "EnumerationtblAllAccounts"
                        ' Only EnumerationtblAllAccounts is probed. When it is missing all five
                        ' tables are created, so if any of the other four already exists, its
                        ' CREATE raises and the method returns False through the Catch.
                        If Helpers.CommonFunctions.ResourceTableExistsSQL(cnAccess, strTableName, mstrErrorLogFileName) = False Then
                            cnAccess.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & "EnumerationtblAllAccounts] (DomainName nvarchar(255),[Server Name] nvarchar(255), [Account Name] nvarchar(255), [Account Type] nvarchar(25),[Account SID] nvarchar(255))", , adExecuteNoRecords)
                            cnAccess.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & "EnumerationtblShares](DomainName nvarchar(255), [Server Name] nvarchar(255), [Share Name] nvarchar(255), [Share Path] nvarchar(255))", , adExecuteNoRecords)
                            cnAccess.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & "EnumerationtblError]  (Src nvarchar(255), ReportName nvarchar(255), ErrorNumber Integer, ErrorItemName nvarchar(255), ErrorMessage nvarchar(max))", , adExecuteNoRecords)
                            cnAccess.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & "EnumerationtblStatus] (Src nvarchar(255), ReportName nvarchar(255), ReportStatus nvarchar(2),[ReportDate] nvarchar(100))", , adExecuteNoRecords)
                            cnAccess.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & "EnumerationtblComparison] (Category nvarchar(255), Property nvarchar(255), Value1 nvarchar(max), Value2 nvarchar(max), Value3 nvarchar(max), Value4 nvarchar(max), Value5 nvarchar(max), Value6 nvarchar(max), Sno Integer)", , adExecuteNoRecords)
                            CloseDBConnectionEx(cnAccess)
                        End If
                        bDBExists = True
                    End If
                    ' An existing SQL database yields True whenever no exception was raised,
                    ' whether or not tables were added.
                    bDBExists = True
                End If
            End If
        Catch ex As Exception
            lErrNumber = Err.Number
            strErrDescription = Err.Description
            If String.IsNullOrEmpty(mstrErrorLogFileName) = False Then
                Helpers.CommonFunctions.WriteToLogFile(mstrErrorLogFileName, lErrNumber, strErrDescription, MODULE_NAME, "CreateAccountEnumerationDatabase", Nothing)
            End If
            Return False
        Finally
            If cnAccess IsNot Nothing Then
                If (ADConnectionManager.BackEndDatabase = DatabaseOption.MDB) Then
                    CloseConnection(cnAccess)
                Else
                    CloseDBConnectionEx(cnAccess)
                End If
            End If
        End Try
        Return bDBExists
    End Function

    ''' <summary>
    ''' Creates the same five tables as CreateAccountEnumerationDatabase, except that the status
    ''' table has no ReportDate column. In SQL mode the table names use the same Enumeration prefix,
    ''' so both methods target the same tables, and whichever runs first decides the status table's
    ''' columns.
    ''' </summary>
    Private Function CreateEventReportsDatabase(ByVal strDBFileName As String) As Boolean
        'Purpose       : This function creates the user profile database
        'Inputs        : Filename of the Database
        'Outputs       : Returns True for success and False for failure
        Dim lErrNumber As Integer
        Dim strErrDescription As String
        Dim cnAccess As Object = Nothing
        Dim bDBExists As Boolean
        bDBExists = False
        'The database is not available hence create it.
        Try

            If (ADConnectionManager.BackEndDatabase = DatabaseOption.MDB ) Then
                If Len(Dir(strDBFileName, vbReadOnly + vbHidden)) = 0 Then
                    If Helpers.CommonFunctions.CreateMDB(strDBFileName, mstrErrorLogFileName) = False Then
                        ' Exit Function returns the default False; Finally runs with cnAccess
                        ' still Nothing.
                        Exit Function
                    End If

                    'Open an instance of connection as we will use it heavily for multiple purposes.
                    If OpenConnection(cnAccess, strDBFileName) Then
                        'Create the tables if it is not already created in the database.
                        cnAccess.execute("Create Table [tblAllAccounts] (DomainName Text(255),[Server Name] Text(255), [Account Name] Text(255), [Account Type] Text(25),[Account SID] Text(255))", , adExecuteNoRecords)
                        cnAccess.execute("Create Table [tblShares]      (DomainName Text(255), [Server Name] Text(255), [Share Name] Text(255), [Share Path] Text(255))", , adExecuteNoRecords)
                        cnAccess.execute("Create Table [tblError]  (Src Text(255), ReportName Text(255), ErrorNumber Long, ErrorItemName Text(255), ErrorMessage Memo)", , adExecuteNoRecords)
                        cnAccess.execute("Create Table [tblStatus] (Src Text(255), ReportName Text(255), ReportStatus Text(2))", , adExecuteNoRecords)
                        cnAccess.execute("Create Table [tblComparison] (Category Text(255), Property Text(255), Value1 Memo, Value2 Memo, Value3 Memo, Value4 Memo, Value5 Memo, Value6 Memo, Sno Integer)", , adExecuteNoRecords)
                        bDBExists = True
                    End If
                    CloseConnection(cnAccess)
                    Exit Try
                Else    'DB exists..
                    bDBExists = True
                End If
            Else
                If Helpers.CommonFunctions.CheckSQLExistence(strDBFileName, mstrErrorLogFileName) = False Then  'Create the new database
                    If Helpers.CommonFunctions.CreateSQLDatabase(strDBFileName, mstrErrorLogFileName) Then
                        If OpenDBConnectionEx(cnAccess, strDBFileName) Then
                            cnAccess.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & "EnumerationtblAllAccounts] (DomainName nvarchar(255),[Server Name] nvarchar(255), [Account Name] nvarchar(255), [Account Type] nvarchar(25),[Account SID] nvarchar(255))", , adExecuteNoRecords)
                            cnAccess.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & "EnumerationtblShares](DomainName nvarchar(255), [Server Name] nvarchar(255), [Share Name] nvarchar(255), [Share Path] nvarchar(255))", , adExecuteNoRecords)
                            cnAccess.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & "EnumerationtblError]  (Src nvarchar(255), ReportName nvarchar(255), ErrorNumber Integer, ErrorItemName nvarchar(255), ErrorMessage nvarchar(max))", , adExecuteNoRecords)
                            cnAccess.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & "EnumerationtblStatus] (Src nvarchar(255), ReportName nvarchar(255), ReportStatus nvarchar(2))", , adExecuteNoRecords)
                            cnAccess.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & "EnumerationtblComparison] (Category nvarchar(255), Property nvarchar(255), Value1 nvarchar(max), Value2 nvarchar(max), Value3 nvarchar(max), Value4 nvarchar(max), Value5 nvarchar(max), Value6 nvarchar(max), Sno Integer)", , adExecuteNoRecords)
                            bDBExists = True
                            CloseDBConnectionEx(cnAccess)
                        End If
                    End If
                Else
                    'Open DB Connection
                    If OpenDBConnectionEx(cnAccess, strDBFileName) Then
                        Dim strTableName As String = ADConnectionManager.GetSQLTablesName & "EnumerationtblAllAccounts"
                        If Helpers.CommonFunctions.ResourceTableExistsSQL(cnAccess, strTableName, mstrErrorLogFileName) = False Then
                            cnAccess.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & "EnumerationtblAllAccounts] (DomainName nvarchar(255),[Server Name] nvarchar(255), [Account Name] nvarchar(255), [Account Type] nvarchar(25),[Account SID] nvarchar(255))", , adExecuteNoRecords)
                            cnAccess.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & "EnumerationtblShares](DomainName nvarchar(255), [Server Name] nvarchar(255), [Share Name] nvarchar(255), [Share Path] nvarchar(255))", , adExecuteNoRecords)
                            cnAccess.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & "EnumerationtblError]  (Src nvarchar(255), ReportName nvarchar(255), ErrorNumber Integer, ErrorItemName nvarchar(255), ErrorMessage nvarchar(max))", , adExecuteNoRecords)
                            cnAccess.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & "EnumerationtblStatus] (Src nvarchar(255), ReportName nvarchar(255), ReportStatus nvarchar(2))", , adExecuteNoRecords)
                            cnAccess.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & "EnumerationtblComparison] (Category nvarchar(255), Property nvarchar(255), Value1 nvarchar(max), Value2 nvarchar(max), Value3 nvarchar(max), Value4 nvarchar(max), Value5 nvarchar(max), Value6 nvarchar(max), Sno Integer)", , adExecuteNoRecords)
                            CloseDBConnectionEx(cnAccess)
                        End If
                        bDBExists = True
                    End If
                    bDBExists = True
                End If
            End If

        Catch ex As Exception
            lErrNumber = Err.Number
            strErrDescription = Err.Description
            If String.IsNullOrEmpty(mstrErrorLogFileName) = False Then
                Helpers.CommonFunctions.WriteToLogFile(mstrErrorLogFileName, lErrNumber, strErrDescription, MODULE_NAME, "CreateHostListDatabase", Nothing)
            End If
            ' Returns False on any exception after logging; Finally closes the connection if one
            ' was opened.
            Return False
        Finally
            If cnAccess IsNot Nothing Then
                If (ADConnectionManager.BackEndDatabase = DatabaseOption.MDB) Then
                    CloseConnection(cnAccess)
                Else
                    CloseDBConnectionEx(cnAccess)
                End If
            End If
        End Try
        Return bDBExists
    End Function

    ''' <summary>
    ''' Creates the late-bound COM helper by ProgID on each call and passes both ByRef arguments
    ''' straight to GetDomainList, so the helper fills the caller's variables. The return value is
    ''' whatever GetDomainList returns, or False if anything raised.
    ''' </summary>
    Public Function GetDomains(ByRef varDomains As Object, ByRef varEntriesRead As Object) As Boolean
        'Purpose       : Enumerates the specified domains
        'Inputs        : Domain Handle
        'Outputs       : Assigns the resource structure to the object argument & Returns true if the function is successful
        On Error GoTo ErrHandler
        Dim bResult As Boolean
        Dim ScanProfileHelper As Object
        ' CreateObject resolves the ProgID at run time and raises when the class is not
        ' registered, which sends control to ErrHandler.
        ScanProfileHelper = CreateObject("NTFSSecurityAuditorDomainScannerHelper.ScanProfileHelper")
        ' The log file is copied to the helper only when set, so the helper keeps its own default
        ' otherwise.
        If ISEmpty(mstrErrorLogFileName) = False Then
            ScanProfileHelper.ErrorLogFileName = mstrErrorLogFileName
        End If
        bResult = ScanProfileHelper.GetDomainList(varDomains, varEntriesRead)
' ExitHandler is reached both on success and after ErrHandler resumes, so the function value is
' assigned and the helper reference is dropped on every path.
ExitHandler:
        GetDomains = bResult
        ScanProfileHelper = Nothing
        Exit Function

ErrHandler:
        If ISEmpty(mstrErrorLogFileName) = False Then
            Helpers.CommonFunctions.WriteToLogFile(mstrErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "GetDomains", Nothing)
        End If
        bResult = False
        ' Resume clears the error state and continues at ExitHandler with bResult set to False.
        Resume ExitHandler
    End Function
    ''' <summary>
    ''' Asks the COM helper for the computers under strHostName. The helper fills varEntriesRead and
    ''' varServerNames through the ByRef arguments, and the iEnumerationMode parameter, not the
    ''' class field of the same name, is forwarded unchanged.
    ''' </summary>
    Friend Function EnumerateDomain(ByVal strHostName As String, ByRef varServerNames As Object, ByRef varEntriesRead As Object, ByVal iEnumerationMode As Integer) As Boolean
        'Purpose       : Enumerates the specified resources
        'Inputs        : Resource Type & Resource Renumerator Handle
        'Returns       : Assigns the resource structure to the object argument & Returns true if the function is successful
        'Modifications :
        '10/16/2007    : v.4.0 - Added parameter iEnumerationMode
        '--------------------------------------------------------------------------------------------------------
        On Error GoTo ErrHandler
        Dim bResult As Boolean
        Dim ScanProfileHelper As Object
        ' Clearing the caller's list first means a reused variable holds Nothing, not a previous
        ' result, if the helper raises before assigning it.
        If Not IsNothing(varServerNames) Then
            varServerNames = Nothing
        End If
        ScanProfileHelper = CreateObject("NTFSSecurityAuditorDomainScannerHelper.ScanProfileHelper")
        If ISEmpty(mstrErrorLogFileName) = False Then
            ScanProfileHelper.ErrorLogFileName = mstrErrorLogFileName
        End If
        ScanProfileHelper.GetComputerList(strHostName, varEntriesRead, varServerNames, iEnumerationMode)
        ' The result is True whenever GetComputerList returns without raising; the method's own
        ' return value is not read.
        bResult = True ' to replace the result from the method GetComputerList()
ExitHandler:
        ScanProfileHelper = Nothing
        EnumerateDomain = bResult
        Exit Function
ErrHandler:
        If ISEmpty(mstrErrorLogFileName) = False Then
            Helpers.CommonFunctions.WriteToLogFile(mstrErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "EnumerateDomain", Nothing)
        End If
        ' Any error, including a failed CreateObject, ends here and the function reports False.
        bResult = False
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Prepares the stores and the shared info, then reads the saved profile names from
    ''' DatabasePath into the caller's list through GetUserSavedProfileListFromDB. On an exception
    ''' the error is logged and the list is left as it was at that point.
    ''' </summary>
    Public Sub GetSavedUserProfile(ByRef lstProfileList As List(Of String))
        Dim strResourceFilePath As New List(Of String)()
        Try
            InitializeUserProfileDB()
            ' Create UserProfile database
            ' Initialize UserProfileInfo class
            objUserProfileInfo.AppPath = AppPath
            objUserProfileInfo.ScanProfileMode = 0
            objUserProfileInfo.ErrorLogFileName = ErrorLogFileName
            objUserProfileInfo.ProductVersion = "9.0"
            objUserProfileInfo.ProfileObject = Me
            If (ADConnectionManager.BackEndDatabase = DatabaseOption.MDB) Then
                objUserProfileInfo.DatabasePath = System.IO.Path.Combine(AppPath, ENTERPRISE_USER_PROFILE_DATABASE)
            Else
                objUserProfileInfo.DatabasePath = ADConnectionManager.GetSQLDBName
            End If
            Dim frm As New frmUserProfiles(objUserProfileInfo)
            ' The database path and log file come from the shared info filled just above, so they
            ' follow the current backend setting.
            Helpers.CommonFunctions.GetUserSavedProfileListFromDB(objUserProfileInfo.DatabasePath, lstProfileList, objUserProfileInfo.ErrorLogFileName)

        Catch ex As Exception
            Helpers.CommonFunctions.WriteToLogFile(mstrErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "GetSavedUserProfile", Nothing)
        End Try
    End Sub


    ''' <summary>
    ''' Prepares the stores, then has frmUserProfiles create a profile without showing the form. The
    ''' name is passed ByRef, so the form method can hand a value back through the caller's
    ''' variable.
    ''' </summary>
    Public Sub CreateNewAccountProfile(ByRef strNewProfileName As String)
        Try
            InitializeUserProfileDB()
            ' Create UserProfile database
            ' Initialize UserProfileInfo class
            objUserProfileInfo.AppPath = AppPath
            objUserProfileInfo.ScanProfileMode = 0
            objUserProfileInfo.ErrorLogFileName = ErrorLogFileName
            objUserProfileInfo.ProductVersion = "9.0"
            objUserProfileInfo.ProfileObject = Me
            If (ADConnectionManager.BackEndDatabase = DatabaseOption.MDB) Then
                objUserProfileInfo.DatabasePath = System.IO.Path.Combine(AppPath, ENTERPRISE_USER_PROFILE_DATABASE)
            Else
                objUserProfileInfo.DatabasePath = ADConnectionManager.GetSQLDBName
            End If
            Dim frm As New frmUserProfiles(objUserProfileInfo)
            ' The form is disposed after the call because it was never shown; if
            ' CreateNewAccountProfile raises, the Catch logs the error under this method's name.
            frm.CreateNewAccountProfile(strNewProfileName)
            frm.Dispose()
        Catch ex As Exception
            Helpers.CommonFunctions.WriteToLogFile(mstrErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "CreateNewAccountProfile", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when frmUserProfiles.EditProfile reports success for the named profile.
    ''' Any exception during preparation or editing is logged and the result stays False.
    ''' </summary>
    Public Function EditExistingProfile(ByVal ProfileName As String) As Boolean
        Dim objfrm As frmUserProfiles
        Dim result As Boolean = False
        Try
            InitializeUserProfileDB()
            ' Create UserProfile database
            ' Initialize UserProfileInfo class
            objUserProfileInfo.AppPath = AppPath
            objUserProfileInfo.ScanProfileMode = 0
            objUserProfileInfo.ErrorLogFileName = ErrorLogFileName
            objUserProfileInfo.ProductVersion = "9.0"
            objUserProfileInfo.ProfileObject = Me
            If (ADConnectionManager.BackEndDatabase = DatabaseOption.MDB) Then
                objUserProfileInfo.DatabasePath = System.IO.Path.Combine(AppPath, ENTERPRISE_USER_PROFILE_DATABASE)
            Else
                objUserProfileInfo.DatabasePath = ADConnectionManager.GetSQLDBName
            End If
            objfrm = New frmUserProfiles(objUserProfileInfo)
            If objfrm.EditProfile(ProfileName) Then
                result = True
            End If
            objfrm.Dispose()
        Catch ex As Exception
            Helpers.CommonFunctions.WriteToLogFile(mstrErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "InvokeUserProfileDialog", Nothing)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Fills the caller's dictionary with the accounts saved under the named profile. It returns
    ''' True only when GetUserProfileSavedAccounts succeeds and the dictionary ends with at least
    ''' one key, so a profile with no saved accounts gives False just like a failed read.
    ''' </summary>
    Public Function GetProfileDetails(ByVal profilename As String, ByRef dctAccount As Dictionary(Of String, List(Of String))) As Boolean
        Dim result As Boolean = False
        Try
            InitializeUserProfileDB()
            ' Create UserProfile database
            ' Initialize UserProfileInfo class
            objUserProfileInfo.AppPath = AppPath
            objUserProfileInfo.ScanProfileMode = 0
            objUserProfileInfo.ErrorLogFileName = ErrorLogFileName
            objUserProfileInfo.ProductVersion = "9.0"
            objUserProfileInfo.ProfileObject = Me
            If (ADConnectionManager.BackEndDatabase = DatabaseOption.MDB) Then
                objUserProfileInfo.DatabasePath = System.IO.Path.Combine(AppPath, ENTERPRISE_USER_PROFILE_DATABASE)
            Else
                objUserProfileInfo.DatabasePath = ADConnectionManager.GetSQLDBName
            End If
            If Helpers.CommonFunctions.GetUserProfileSavedAccounts(profilename, objUserProfileInfo.DatabasePath, dctAccount, objUserProfileInfo.ErrorLogFileName) Then
                ' If dctAccount is still Nothing here, reading Keys raises; the Catch logs it and
                ' the function returns False.
                If dctAccount.Keys.Count > 0 Then
                    result = True
                End If
            End If
        Catch ex As Exception
            Helpers.CommonFunctions.WriteToLogFile(mstrErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "InvokeUserProfileDialog", Nothing)
        End Try
        Return result
    End Function


End Class
' UserProfile
End Namespace
