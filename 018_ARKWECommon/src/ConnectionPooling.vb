''' <summary>
''' Back ends of ADConnectionManager.BackEndDatabase: the Access file database (ARKMain.lst through
''' ADODB) or SQL Server.
''' </summary>
Public Enum OperatingMode As Integer
    ACCESS = 0
    SQL = 1
End Enum

''' <summary>
''' The back end values as the database helpers of Utilities compare them.
''' </summary>
Public Class clsConnectionPooling
    Public Const Access As Integer = OperatingMode.ACCESS
    Public Const SQL As Integer = OperatingMode.SQL
End Class

''' <summary>
''' The logon the program runs under.
''' </summary>
Public Class CoreAD
    ''' <summary>The current Windows user; Name is DOMAIN\user.</summary>
    Public Shared ReadOnly Property User() As System.Security.Principal.WindowsIdentity
        Get
            Return System.Security.Principal.WindowsIdentity.GetCurrent()
        End Get
    End Property
End Class

Partial Public Class ADConnectionManager
    ''' <summary>
    ''' Values of CurrentAuthMode: Windows (integrated) or SQL Server authentication.
    ''' </summary>
    Public Enum AuthMode As Integer
        Windows = 0
        WindowsAuth = 0
        Sql = 1
        SQLAuth = 1
    End Enum
End Class
