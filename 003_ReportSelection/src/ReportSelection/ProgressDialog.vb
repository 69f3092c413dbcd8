' Shows the progress of a data collector and lets the user ask to cancel it. On the first
' activation after Load, it calls the collector's callback method by name through gProcessingInfo,
' and _isValidated limits that call to once per load. Text written into the hidden text boxes is
' copied into the visible labels, and Application.DoEvents is called so they repaint during the
' work. Cancelling only sets flags on the controller and does not stop anything directly.
Option Strict Off

Imports ARKWECommon
Imports IxtaVik

Namespace ReportSelection
Partial Friend Class ProgressDialog
    Public Event OnCancelClicked As CancelRequestedHandler
    Dim _isValidated As Boolean
    Public WithEvents gProcessingInfo As ProgressDialogController

    Private mCallOnMicroSoftComposer As New BuiltinReportForm

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CancelButton.Click
        ' Cancellation is only requested: the controller's shared worker is marked as cancellable
        ' and mblnCollectionCanceled is set. The button is then disabled so the request can be
        ' made once.
        ProgressDialogController.mBackGroundWorker.WorkerSupportsCancellation = True
        mGlob.WriteToLog(Err.Number, "Progress Dialog: Cancel requested", "IxtaVik", "frmProgressDialog")

        _txtOverallProcessDescription.Enabled = False
        txtCurrentProcessDescription.Enabled = False
        gProcessingInfo.mblnCollectionCanceled = True

        CancelButton.Enabled = False
    End Sub
    Private Sub frmProgressDialog_Activated(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated

        Try

            ' Activated fires each time the form regains focus. The flag makes the callback run
            ' only on the first activation after Load, and only once a controller has been
            ' assigned.
            If Not _isValidated AndAlso gProcessingInfo IsNot Nothing Then
                _isValidated = True

                If gProcessingInfo.CancelButtonEnabled = False Then
                    CancelButton.Enabled = False
                End If
                ' The dialog repaints, restores the cursor and pumps messages before the callback,
                ' so it is drawn before the collector's work begins.
                Refresh()
                Cursor = Cursors.Default
                Application.DoEvents()

                'Call the callback procedure in the data collector dll
                Call CallByName(gProcessingInfo.DataCollectorObject, gProcessingInfo.CallBackProcedureName, CallType.Method)

            End If

        Catch ex As Exception
            ' If the callback fails, its message is logged and the dialog closes itself.
            mGlob.WriteToLog(Err.Number, "Progress Dialog: data collector callback failed - " & ex.Message, "IxtaVik", "frmProgressDialog")
            Close()
        End Try

    End Sub
    Private Sub frmProgressDialog_FormClosed(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed

    End Sub
    Private Sub frmProgressDialog_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        _isValidated = False

        _txtOverallProcessDescription.Visible = False
        txtCurrentProcessDescription.Visible = False

        _txtOverallProcessDescription.Enabled = True
        txtCurrentProcessDescription.Enabled = True

        ' The caption starts as "0% Completed" with one leading space.
        Text = Space(1) & "0% Completed"
    End Sub
    Private Sub lblCurrentProcessDescription_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CurrentDescriptionLabel.TextChanged
        Application.DoEvents()
    End Sub
    Private Sub lblOverallProcessDescription_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles OverallDescriptionLabel.TextChanged
        Application.DoEvents()
    End Sub

    Private Sub txtCurrentProcessDescription_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCurrentProcessDescription.TextChanged
        ' The hidden text box is the input, and its text is mirrored into the visible label.
        CurrentDescriptionLabel.Text = txtCurrentProcessDescription.Text
    End Sub

    Private Sub txtHidden_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _txtHidden.TextChanged
        Application.DoEvents()
    End Sub

    Private Sub txtOverallProcessDescription_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _txtOverallProcessDescription.TextChanged

        OverallDescriptionLabel.Text = _txtOverallProcessDescription.Text
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Signature for the OnCancelClicked event. It takes no arguments.
    ''' </summary>
    Public Delegate Sub CancelRequestedHandler()
End Class
End Namespace
