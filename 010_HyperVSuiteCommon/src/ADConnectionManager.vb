''' <summary>
''' The Hyper-V suite's name for the connection manager. Everything stands in 018's
''' ARKWECommon.ADConnectionManager (one class, one set of shared state); this adds only what the
''' Hyper-V callers use besides: the back-end values and the "IsHost" flag of a connection.
''' </summary>
Public Class ADConnectionManager
    Inherits ARKWECommon.ADConnectionManager

    ''' <summary>
    ''' Values of BackEndDatabase under the names the Hyper-V code gives them (also BackEndDB and
    ''' DatabaseType): the Access file database (HyperVMain.lst through ADODB) or SQL Server.
    ''' </summary>
    Public Enum DBType As Integer
        Access = 0
        AccessDatabase = 0
        AccessDB = 0
        MSAccess = 0
        NTFSDB = 0
        SQL = 1
        SQLDB = 1
        MSSQL = 1
        MSSQLDB = 1
        SqlServer = 1
        MSSqlServer = 1
        SQLExpress = 1
    End Enum

    ''' <summary>
    ''' SaveInConnectionTable of 018, and the row is marked as a host (True) or a domain (False)
    ''' in the "IsHost" column that the Hyper-V connection lists filter on.
    ''' </summary>
    Public Overloads Shared Function SaveInConnectionTable(ByVal parent As IWin32Window, ByVal DomainName As String, ByVal ForestName As String, ByVal OptionSelected As Integer, ByVal IsLogonContext As Boolean,
                                                           ByVal Username As String, ByVal IsSaveAplet As Boolean, ByVal Status As String, ByVal password As String, ByVal IsEditMode As Boolean, ByVal IsHost As Boolean) As Boolean
        If Not ARKWECommon.ADConnectionManager.SaveInConnectionTable(parent, DomainName, ForestName, OptionSelected, IsLogonContext, Username, IsSaveAplet, Status, password, IsEditMode) Then Return False
        Return MarkHost(DomainName, IsHost)
    End Function

    Public Overloads Shared Function SaveInConnectionTableForEnumDomains(ByVal DomainName As String, ByVal ForestName As String, ByVal OptionSelected As Integer, ByVal IsLogonContext As Boolean, ByVal Username As String,
                                                                         ByVal IsSaveAplet As Boolean, ByVal Status As String, ByVal password As String, ByVal IsEditMode As Boolean, ByVal IsHost As Boolean) As Boolean
        If Not ARKWECommon.ADConnectionManager.SaveInConnectionTableForEnumDomains(DomainName, ForestName, OptionSelected, IsLogonContext, Username, IsSaveAplet, Status, password, IsEditMode) Then Return False
        Return MarkHost(DomainName, IsHost)
    End Function

    ' Rows saved before the column existed count as domains.
    Private Shared Function MarkHost(ByVal DomainName As String, ByVal IsHost As Boolean) As Boolean
        Try
            If Not ConnectionTable.Columns.Contains("IsHost") Then
                ConnectionTable.Columns.Add("IsHost", GetType(Boolean)).DefaultValue = False
                For Each row As DataRow In ConnectionTable.Rows
                    row("IsHost") = False
                Next
            End If
            ConnectionTable.Rows.Find(DomainName)("IsHost") = IsHost
            ConnectionTable.AcceptChanges()
            Return True
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-ADConnectionManager", "MarkHost")
            Return False
        End Try
    End Function
End Class
