''' <summary>
''' The collectors' processing dialog, shown as in schedule mode (not modal), so that a test can
''' drive it from the thread that made its window, where the collector's job runs.
''' </summary>
<Collection("IxtaVik")>
Public Class ProcessingDialogTests

    ''' <summary>The job runs on the dialog's own thread (its Activated handler), so its progress is set there.</summary>
    <Fact>
    Public Sub ProgressSetOnTheDialogThreadIsShown()
        Dim dialog As New ProcessingDialog With {.IsScheduleMode = True, .ProgressDialog = New frmProgressDialog(), .DataCollectorObject = Me}
        dialog.ShowDialog()
        dialog.SetProgress(1, 4)
        Assert.Equal(" 25% Completed", dialog.ProgressDialog.Text)
        dialog.CloseDialog()
    End Sub

    ''' <summary>The job the dialog starts when it is activated: none here.</summary>
    Public Sub PrepareReport()
    End Sub
End Class
