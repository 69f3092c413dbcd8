''' <summary>
''' Values of ADConnectionManager.BackEndDatabase under the names the report managers compare it
''' with: 0 is the Access file database (the .ark/.src/.lst files through ADODB), 1 SQL Server.
''' </summary>
Public Enum BackEndDatabaseKind
    Access = 0
    AccessDB = 0
    MSAccess = 0
    mdbType = 0
    Type_MSAccess = 0
    None = 0
    SQLServer = 1
End Enum

Partial Public Module mMain
    ''' <summary>The Access back end, as VmMemoryStatusInfo names it.</summary>
    Public Const EXCEL_DB As Integer = BackEndDatabaseKind.Access
End Module
