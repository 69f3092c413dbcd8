''' <summary>
''' What the host report components (Resources, SystemInfo) add to StandardCollector: the hosts of
''' a call and the rows they write into the report database (DBFileName, an Access file). A server list holds hosts as given ("\\HOST", one empty slot at the end), written with
''' DomainName " " and the host without "\\"; a domain list holds domain names, whose computers
''' are read from the directory and written with DomainName = the domain. A host that cannot be
''' read gets one row whose key column starts with "Error", which the report queries let through.
''' </summary>
Public MustInherit Class HostCollector
    Inherits StandardCollector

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
                        Log(ex, host, "CollectHosts")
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

    ''' <summary>The names of a domain's computers; a domain that cannot be read is logged and gives none.</summary>
    Private Function DomainComputers(ByVal domain As String) As IEnumerable(Of String)
        Try
            Return Computers(domain).Select(Function(r) CStr(Value(r, "name"))).ToList()
        Catch ex As Exception
            Log(ex, domain, "CollectHosts")
            Return New String() {}
        End Try
    End Function

    ''' <summary>A WMI datetime ("yyyyMMddHHmmss...") or date ("yyyyMMdd") as a date, or Nothing.</summary>
    Protected Shared Function WmiDate(ByVal value As Object) As Object
        Dim text As String = CStr(If(value, ""))
        If text.Length < 8 OrElse Not IsNumeric(text.Substring(0, 8)) Then Return Nothing
        Return DateSerial(CInt(text.Substring(0, 4)), CInt(text.Substring(4, 2)), CInt(text.Substring(6, 2)))
    End Function
End Class
