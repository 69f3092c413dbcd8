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
            DataFolder.WhenOpen(Of a.ISIwn)(Sub(f) f.cmdCancel.PerformClick())
            Assert.Equal(DialogResult.Cancel, picker.ShowDialog())
            ' Load read no saved host option for the report: the network tree option is on.
            Assert.True(picker.optScanOption0.Checked)
            ' Activated ran once; Mono has no user32 LockWindowUpdate, so the tree fill stops at
            ' its first window lock, is logged once, and the dialog stays usable.
            Assert.Equal(1, data.Log.Split({vbLf}, StringSplitOptions.None).Count(Function(l) l.Contains("Form_Activate")))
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
