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
            Dim dh As New WelraTor.DataHandler
            dh.GStr_Path = data.UserData & "\"
            Console.WriteLine("checkdb " & dh.CheckDb("DomainList") & " " & dh.CheckDb("TempScheduleInfo") & " " & dh.CheckDb("Schedule"))
            Console.WriteLine(String.Join(",", Directory.GetFiles(data.UserData)))
            Dim cn As Object = CreateObject("ADODB.Connection")
            cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dh.DbName("DomainList"))
            Dim rs As Object = cn.Execute("SELECT * FROM tblDomains")
            For i As Integer = 0 To rs.Fields.Count - 1 : Console.Write(rs.Fields(i).Name & ";") : Next
            Console.WriteLine()
            rs = cn.Execute("SELECT * FROM tblServers")
            For i As Integer = 0 To rs.Fields.Count - 1 : Console.Write(rs.Fields(i).Name & ";") : Next
            Console.WriteLine()
            cn.Execute("INSERT INTO tblDomains ([DomainName]) VALUES ('ARKWE')")
            cn.Close()
            Dim picker As New a.ISIwn
            picker.gobjReportInfo = New ARKWECommon.SearchInfo With {.ReportName = "Report277", .ReportID = "Report277", .AllowDomainSelection = True, .MaximumServerSelection = -1, .IsPermissionsReport = True, .IsSearchReport = True, .OperationMode = True, .TempReportName = "Report277", .EnumObjectType = "1"}
            Dim sb As New Text.StringBuilder
            AddHandler picker.Activated, Sub() Console.WriteLine("activated")
            AddHandler picker.Shown, Sub()
                                         Application.DoEvents()
                                         picker.GetType().GetMethod("OnActivated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(picker, {EventArgs.Empty})
                                         Application.DoEvents()
                                         Dump(picker.tvwEnterprise.Nodes, "", sb)
                                         picker.cmdCancel.PerformClick()
                                     End Sub
            Console.WriteLine("result " & picker.ShowDialog().ToString())
            Console.WriteLine(sb.ToString())
            Console.WriteLine("LOG: " & data.Log)
        End Using
    End Sub
End Class
