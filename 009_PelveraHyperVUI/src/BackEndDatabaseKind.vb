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
    SQL = 1
    SQLDB = 1
    MSSQL = 1
    MSSqlServer = 1
    SQLServer = 1
    SQLDatabase = 1
    Microsoft_SqlServer = 1
    eMSSqlServer = 1
    bedSqlDatabase = 1
End Enum

''' <summary>
''' Where a report takes its hosts from: the network (0) or a scan profile (1).
''' </summary>
Public Enum ReportHostInputOptionEnum As Integer
    HostInputOptionFromNetwork = 0
    HostInputOptionFromScanProfile = 1
End Enum
