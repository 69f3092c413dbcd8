Imports System.IO
Imports System.Management

''' <summary>
''' The registry support component (ProgId ARKSupport70.ARKInfo): lists the subkeys of a registry
''' key of a host (WMI StdRegProv.EnumKey in root\default) into tblRegistryEnum of the database
''' given, one "branch" row per subkey, and records the collection's status in tblStatus (Src
''' "\\HOST", ReportName = the key): "D" when listed, "E" with a tblError row when the host or key
''' cannot be read.
''' </summary>
<System.Runtime.InteropServices.ProgId("ARKSupport70.ARKInfo")>
Public Class ARKInfo
    Public Property bstrInteractive As String
    Public Property ErrorLogFileName As String

    Private Shared ReadOnly Hives As New Dictionary(Of String, UInteger)(StringComparer.OrdinalIgnoreCase) From {
        {"HKEY_CLASSES_ROOT", &H80000000UI}, {"HKEY_CURRENT_USER", &H80000001UI}, {"HKEY_LOCAL_MACHINE", &H80000002UI},
        {"HKEY_USERS", &H80000003UI}, {"HKEY_CURRENT_CONFIG", &H80000005UI}}

    ''' <summary>displayType is the report window's choice of view; the key list is the same for each.</summary>
    Public Function EnumRegistryKey(ByVal host As String, ByVal key As String, ByVal dbFile As String, ByVal displayType As Object) As Boolean
        If Not File.Exists(dbFile) Then CreateObject("ADOX.Catalog").Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dbFile)
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dbFile)
        Try
            For Each table As String In {"tblRegistryEnum ([Host Name] Text(255), [Root Key] Text(255), [Sub Key] Text(255), [Key Type] Text(50))",
                                         "tblStatus (Src Text(255), ReportName Text(255), ReportStatus Text(2), [ReportDate] Text(100))",
                                         "tblError (Src Text(255), ReportName Text(255), ErrorNumber Long, ErrorItemName Text(255), ErrorMessage Memo)"}
                Try
                    cn.Execute("Create Table " & table, , 128)
                Catch ex As Exception
                End Try
            Next
            Dim status As String = "D"
            Try
                Dim root As String = key.Split("\"c)(0)
                Dim scope As New ManagementScope("\\" & host & "\root\default")
                scope.Connect()
                Dim registry As New ManagementClass(scope, New ManagementPath("StdRegProv"), Nothing)
                Dim args As ManagementBaseObject = registry.GetMethodParameters("EnumKey")
                args("hDefKey") = Hives(root)
                args("sSubKeyName") = If(key.Contains("\"), key.Substring(root.Length + 1), "")
                Dim result As ManagementBaseObject = registry.InvokeMethod("EnumKey", args, Nothing)
                If CUInt(result("ReturnValue")) <> 0 Then Throw New IOException("The key " & key & " cannot be read (error " & CUInt(result("ReturnValue")) & ").")
                For Each name As String In If(CType(result("sNames"), String()), New String() {})
                    Insert(cn, "tblRegistryEnum", "[Host Name], [Root Key], [Sub Key], [Key Type]", "\\" & host, key, name, "branch")
                Next
            Catch ex As Exception
                status = "E"
                Insert(cn, "tblError", "Src, ReportName, ErrorNumber, ErrorItemName, ErrorMessage", "\\" & host, key, Err.Number, key, ex.Message)
                Try
                    File.AppendAllText(ErrorLogFileName, Format(Now, "MM-dd-yyyy HH:mm:ss") & "   ARKInfo-EnumRegistryKey" & vbTab & Err.Number & vbTab & ex.Message & vbCrLf)
                Catch logError As Exception
                End Try
            End Try
            Insert(cn, "tblStatus", "Src, ReportName, ReportStatus, ReportDate", "\\" & host, key, status, Format(Now, "dd MMM yyyy HH:mm:ss"))
            Return status = "D"
        Finally
            cn.Close()
        End Try
    End Function

    Private Shared Sub Insert(ByVal cn As Object, ByVal table As String, ByVal columns As String, ParamArray values() As Object)
        Dim cmd As Object = CreateObject("ADODB.Command")
        cmd.ActiveConnection = cn
        cmd.CommandText = "Insert Into " & table & " (" & columns & ") Values (" & String.Join(", ", values.Select(Function(v) "?")) & ")"
        For Each value As Object In values
            If TypeOf value Is Integer Then
                cmd.Parameters.Append(cmd.CreateParameter("", 3, 1, 4, value))
            Else
                cmd.Parameters.Append(cmd.CreateParameter("", 202, 1, Math.Max(1, Len(CStr(value))), CStr(value)))
            End If
        Next
        cmd.Execute(, , 128)
    End Sub
End Class
