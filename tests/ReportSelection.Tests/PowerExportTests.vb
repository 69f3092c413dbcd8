Public Class PowerExportTests
    <Fact>
    Public Sub Explore()
        Using data As New DataFolder()
            Dim settings As New ExportTaskSettings With {.Mode = "Create", .TaskType = DomainTreeBuilder.TaskType.TaskTypeBuiltin, .ScheduledReportCategory = PowerExportForm.ReportCategory.BuiltinReportCategory_DOMAIN_USER_RESOURCE_REPORTS}
            DomainTreeBuilder.MoveDataForTaskEx("Temp", settings)
            Dim form As New PowerExportForm()
            form.SelectedBuiltinReportName = "Domains"
            form.gTaskSettings = settings
            form.Show()
            Application.DoEvents()
            Console.WriteLine("step " & CStr(DataFolder.Get(form, "_currentStep")) & " next=" & form.cmdNext.Text & " enabled=" & form.cmdNext.Enabled)
            For Each c As Control In form.Controls
                Console.WriteLine(c.Name & " visible=" & c.Visible)
            Next
            Console.WriteLine("tvwReports nodes=" & form.tvwReports.Nodes.Count)
            For Each n As TreeNode In form.tvwReports.Nodes
                Console.WriteLine(" node " & n.Name & " " & n.Text & " children " & n.Nodes.Count)
            Next
            Console.WriteLine(data.Log)
            form.Close()
        End Using
    End Sub
End Class
