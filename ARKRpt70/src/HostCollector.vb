Imports System.DirectoryServices
Imports System.IO
Imports System.Management

''' <summary>
''' What the host report components (Resources, SystemInfo) share: the properties every caller sets,
''' the hosts of a call and the rows they write into the report database (DBFileName, an Access
''' file). A server list holds hosts as given ("\\HOST", one empty slot at the end), written with
''' DomainName " " and the host without "\\"; a domain list holds domain names, whose computers
''' are read from the directory and written with DomainName = the domain. A host that cannot be
''' read gets one row whose key column starts with "Error", which the report queries let through.
''' </summary>
Public MustInherit Class HostCollector
    Public Property WndHandle As Integer
    Public Property ProductName As String
    Public Property ProductCopyright As String
    Public Property ErrorLogFileName As String
    Public Property DBFileName As String

    ''' <summary>Calls collect(host) for each host of the list and writes the rows it returns into table.</summary>
    Protected Sub CollectHosts(ByVal list As Object, ByVal isDomain As Boolean, ByVal table As String, ByVal keyColumn As String,
                               ByVal collect As Func(Of String, IEnumerable(Of Dictionary(Of String, Object))))
        If Not IsArray(list) Then Exit Sub
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBFileName)
        Try
            For Each source As Object In CType(list, Array)
                If Trim(CStr(If(source, ""))) = "" Then Continue For
                Dim domain As String = If(isDomain, CStr(source), " ")
                Dim hosts As IEnumerable(Of String) = If(isDomain, DomainComputers(domain), {CStr(source).TrimStart("\"c)})
                For Each host As String In hosts
                    Dim rows As List(Of Dictionary(Of String, Object))
                    Try
                        rows = collect(host).ToList()
                    Catch ex As Exception
                        Log(host, ex.Message)
                        rows = New List(Of Dictionary(Of String, Object)) From {New Dictionary(Of String, Object) From {{keyColumn, "Error: " & ex.Message}}}
                    End Try
                    For Each row As Dictionary(Of String, Object) In rows
                        row("DomainName") = domain
                        row("Server Name") = host
                        AddRow(cn, table, row)
                    Next
                Next
            Next
        Finally
            cn.Close()
        End Try
    End Sub

    ''' <summary>Appends one row to a table of the open connection, or to the open recordset rs when one is given.</summary>
    Protected Shared Sub AddRow(ByVal cn As Object, ByVal table As String, ByVal row As Dictionary(Of String, Object), Optional ByVal rs As Object = Nothing)
        Dim own As Boolean = rs Is Nothing
        If own Then
            rs = CreateObject("ADODB.Recordset")
            rs.Open("Select * from " & If(table.StartsWith("["), table, "[" & table & "]") & " Where 1=2", cn, 1, 3)
        End If
        rs.AddNew()
        For Each field As KeyValuePair(Of String, Object) In row
            rs.Fields(field.Key).Value = If(field.Value, DBNull.Value)
        Next
        rs.Update()
        If own Then rs.Close()
    End Sub

    ''' <summary>
    ''' The computers of a domain (its DNS name), searched in its directory with the connection
    ''' manager's account when one is set, else as the caller.
    ''' </summary>
    Private Function DomainComputers(ByVal domain As String) As IEnumerable(Of String)
        Dim user As String = ARKWECommon.ADConnectionManager.ServerEnumUserName
        Using root As New DirectoryEntry("LDAP://" & domain & "/DC=" & domain.Replace(".", ",DC="), If(user = "", Nothing, user),
                                         If(user = "", Nothing, ARKWECommon.ADConnectionManager.ServerEnumPassword)),
              searcher As New DirectorySearcher(root, "(objectCategory=computer)", {"name"})
            Try
                Return searcher.FindAll().Cast(Of SearchResult)().Select(Function(r) CStr(r.Properties("name")(0))).ToList()
            Catch ex As Exception
                Log(domain, ex.Message)
                Return New String() {}
            End Try
        End Using
    End Function

    ''' <summary>The instances a WQL query returns from a host's root\cimv2.</summary>
    Protected Shared Function Wmi(ByVal host As String, ByVal wql As String) As IEnumerable(Of ManagementBaseObject)
        Dim scope As New ManagementScope("\\" & host & "\root\cimv2")
        scope.Connect()
        Using searcher As New ManagementObjectSearcher(scope, New ObjectQuery(wql))
            Return searcher.Get().Cast(Of ManagementBaseObject)().ToList()
        End Using
    End Function

    ''' <summary>A WMI datetime ("yyyyMMddHHmmss...") or date ("yyyyMMdd") as a date, or Nothing.</summary>
    Protected Shared Function WmiDate(ByVal value As Object) As Object
        Dim text As String = CStr(If(value, ""))
        If text.Length < 8 OrElse Not IsNumeric(text.Substring(0, 8)) Then Return Nothing
        Return DateSerial(CInt(text.Substring(0, 4)), CInt(text.Substring(4, 2)), CInt(text.Substring(6, 2)))
    End Function

    Protected Sub Log(ByVal source As String, ByVal message As String)
        Try
            File.AppendAllText(ErrorLogFileName, Format(Now, "MM-dd-yyyy HH:mm:ss") & "   " & [GetType]().Name & "-" & source & vbTab & message & vbCrLf)
        Catch ex As Exception
        End Try
    End Sub
End Class
