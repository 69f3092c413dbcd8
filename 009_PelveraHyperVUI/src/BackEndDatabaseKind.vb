''' <summary>
''' Values of ADConnectionManager.BackEndDatabase under the names the Hyper-V UI gives them: 0 the
''' Access file database (HyperVMain.lst through ADODB), 1 SQL Server.
''' </summary>
Public Enum BackEndDatabaseKind As Integer
    Access = 0
    AccessDatabase = 0
    MSAccess = 0
    MicrosoftAccess = 0
    Microsoft_Access = 0
    MDB = 0
    OLDMDB = 0
    HyperVMain = 0
    eAccess = 0
    AccessDB = 0
    MDBDatabase = 0
    XML = 0

    SQL = 1
    SQLDB = 1
    MSSQL = 1
    MSSqlServer = 1
    SQLServer = 1
    SQLDatabase = 1
    Microsoft_SqlServer = 1
    eMSSqlServer = 1
    bedSqlDatabase = 1
    MicrosoftSQL = 1
End Enum

''' <summary>
''' Where a report takes its hosts from: the network (0) or a scan profile (1).
''' </summary>
Public Enum ReportHostInputOptionEnum As Integer
    HostInputOptionFromNetwork = 0
    HostInputOptionFromScanProfile = 1
End Enum

''' <summary>
''' Values of ADConnectionManager.EnumerationMode under the names the Hyper-V UI gives them: 0 the
''' browser service (NT domain enumeration), 1 Active Directory.
''' </summary>
Public Enum EnumerationModeKind As Integer
    BrowserService = 0
    NativeAPIs = 0
    Browserwise = 0
    BrowserMode = 0
    Browser = 0
    NT_API = 0
    DomainBased = 0
    UnderNT4Domain = 0
    Domain = 0
    ActiveDirectory = 1
    UsingActiveDirectory = 1
    ADwise = 1
    FromAD = 1
    AD_API = 1
    ADBased = 1
    Active = 1
    ADS = 1
    LDAPDirectory = 1
    Computers = 1
    ServerPendingNames = 1
    UserDefinedServer = 1
    UseSQLDB = 1
    Current = 1
End Enum

''' <summary>Values of ADConnectionManager.CurrentAuthMode: 0 Windows, 1 SQL Server authentication.</summary>
Public Enum AuthenticationModeKind As Integer
    WindowsAuthentication = 0
    IntegratedSecurity = 0
    SQLAuthentication = 1
    SqlPasswordAuthentication = 1
    SQLServerAuthentication = 1
End Enum

''' <summary>The connection settings' kinds under the ADConnection names some pieces use.</summary>
Public Class ADConnectionKinds
    Public Enum AuthenticationMode As Integer
        IntegratedSecurity = AuthenticationModeKind.IntegratedSecurity
        SQLServerAuthentication = AuthenticationModeKind.SQLServerAuthentication
    End Enum
    Public Enum Database As Integer
        MDB = BackEndDatabaseKind.MDB
        SQL = BackEndDatabaseKind.SQL
    End Enum
    Public Enum DisplayModule As Integer
        ShowAll = Hyper_V_Suite_Common.DisplayModules.ShowAll
        LicensedOnly = Hyper_V_Suite_Common.DisplayModules.LicensedOnly
    End Enum
End Class

Namespace Global.Hyper_V_Suite_Common
    ''' <summary>Values of ADConnectionManager.BackEndDatabase under the names the monitor pieces give them.</summary>
    Public Enum TypebackEndDatabase As Integer
        MSAccess = 0
        MSSQLServer = 1
    End Enum
End Namespace

''' <summary>The back end and SQL Server sign-in under the names the start-up check (frmSplash) gives them.</summary>
Public Class PublicVariables
    Public Enum DataBaseType As Integer
        MDB = BackEndDatabaseKind.MDB
        SQLSERVER2008 = BackEndDatabaseKind.SQL
    End Enum
    Public Enum AuthMode As Integer
        WINDOWS = AuthenticationModeKind.WindowsAuthentication
        SQLSERVER = AuthenticationModeKind.SQLServerAuthentication
    End Enum
End Class

''' <summary>
''' How the settings check a SQL Server with CheckSQLExistence (its authentication argument):
''' signing in as the SQL user given (Check, 1) or with the Windows account (GetSystems, 0).
''' </summary>
Public Enum SQLActionEvent As Integer
    GetSystems = 0
    Check = 1
End Enum
