''' <summary>The share picker (a.ISIwn) opened the way frmShareProfile opens it to add servers' shares.</summary>
<Collection("NorbeVo")>
Public Class SharePickerTests

    Private Shared Function PermissionSearch() As ARKWECommon.SearchInfo
        Return New ARKWECommon.SearchInfo With {.IsPermissionsReport = True, .ReportID = "Report277", .ReportName = "Report277", .OperationMode = True,
            .HostSelectionDescriptionType = ARKWECommon.SearchInfo.PowerExportActionEnum.SelectServers, .IsSearchReport = True, .EnumObjectType = "1"}
    End Function

    <Fact>
    Public Sub OpensAndCancelClosesIt()
        Using data As New DataFolder()
            Dim picker As New a.ISIwn With {.gobjReportInfo = PermissionSearch()}
            ' Cancel once the form's own Activated handler (added first, so run first) has filled the tree.
            Dim activated As Boolean
            AddHandler picker.Activated, Sub() activated = True
            DataFolder.WhenOpen(Of a.ISIwn)(Sub(f) f.cmdCancel.PerformClick(), Function() activated)
            Assert.Equal(DialogResult.Cancel, picker.ShowDialog())
            ' Load read no saved host option for the report: the network tree option is on.
            Assert.True(picker.optScanOption0.Checked)
            ' Activated filled the tree: the scan profiles (none saved) above the domains, whose
            ' list is read through NetAPI, which cannot run here and is logged.
            Assert.Equal({"Scan Profiles (Computers)"}, picker.tvwEnterprise.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
            Assert.Contains("GetDomainList", data.Log)
        End Using
    End Sub

    <Fact>
    Public Sub OkWithoutReportInfoIsLoggedAndKeepsTheDialogOpen()
        Using data As New DataFolder()
            Dim picker As New a.ISIwn With {.gobjReportInfo = PermissionSearch()}
            Dim result As DialogResult = DialogResult.Abort
            DataFolder.WhenOpen(Of a.ISIwn)(Sub(f)
                                                Dim info As ARKWECommon.SearchInfo = f.gobjReportInfo
                                                f.gobjReportInfo = Nothing
                                                f.cmdOK.PerformClick()
                                                result = f.DialogResult
                                                ' Closing reads it again.
                                                f.gobjReportInfo = info
                                                f.cmdCancel.PerformClick()
                                            End Sub)
            picker.ShowDialog()
            Assert.Equal(DialogResult.None, result)
            Assert.Contains("frmEnterpriseWithShare-CmdOkClick", data.Log)
        End Using
    End Sub
End Class
