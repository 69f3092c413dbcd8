<Collection("NorbeVo")>
Public Class SharePickerTests

    Private Shared Sub Dump(ByVal nodes As TreeNodeCollection, ByVal indent As String, ByVal sb As Text.StringBuilder)
        For Each n As TreeNode In nodes
            sb.AppendLine(indent & n.Name & " | " & n.Text & " | " & CStr(n.Tag) & " | " & n.ImageKey)
            Dump(n.Nodes, indent & "  ", sb)
        Next
    End Sub

    <Fact>
    Public Sub Explore()
        Using data As New DataFolder()
            Dim picker As New a.ISIwn
            picker.gobjReportInfo = New ARKWECommon.SearchInfo With {.ReportName = "Report277", .ReportID = "Report277", .AllowDomainSelection = True, .MaximumServerSelection = -1, .IsPermissionsReport = True, .IsSearchReport = True, .OperationMode = True, .TempReportName = "Report277", .EnumObjectType = "1"}
            picker.Show()
            Application.DoEvents()
            Dim sb As New Text.StringBuilder
            Dump(picker.tvwEnterprise.Nodes, "", sb)
            Console.WriteLine(sb.ToString())
            Console.WriteLine("LOG: " & data.Log)
            Console.WriteLine(String.Join(",", Directory.GetFiles(data.UserData)))
            picker.Close()
        End Using
    End Sub
End Class
