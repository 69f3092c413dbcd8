' Back-end and enumeration switches that the collectors (019) read from ADConnectionManager.
' 0 is the Access back end and the API enumeration path, as the callers' branches show.
Partial Public Class ADConnectionManager

    Public Enum BackEndDatabaseType As Integer
        Access = 0
        SQLServer = 1
    End Enum

    Public Enum BackEndType As Integer
        BE_MSAccess = 0
        BE_SQLServer = 1
    End Enum

    Public Enum enumBackEndDatabase As Integer
        MSACCESS = 0
        MSSQL = 1
    End Enum

    Public Enum enumBy As Integer
        API = 0
        AD = 1
    End Enum

    Public Enum ConnectionMethod As Integer
        APIConnection = 0
        ADConnection = 1
    End Enum

End Class
