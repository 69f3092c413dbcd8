' Shows a progress window that starts a processing job the first time it is activated and relays
' status text to labels while keeping the window responsive. The Activated handler reads settings
' from the gProcessingInfo object, then calls the method it names on its data collector object.
' Hidden text boxes act as relays: text written to them is copied to the visible labels, and
' DoEvents lets the window repaint. Cancel sets a flag on gProcessingInfo and changes the shared
' background worker.
Imports ARKWECommon

Public Class frmProgressDialog

    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Must be assigned before the form is activated, or the job never starts.
    ''' </summary>
    Public WithEvents gProcessingInfo As ProcessingDialog

    Private mblnFormShown As Boolean

    Private Sub frmProgressDialog_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated

        'This prevents the work below from running each time the form is activated

        If mblnFormShown Then Exit Sub
        ' Exits without setting the flag, so a later activation still starts the job once this
        ' object is assigned.
        If gProcessingInfo Is Nothing Then Exit Sub

        mblnFormShown = True

        If gProcessingInfo.CancelButtonEnabled = False Then
            Me.btnCancel.Enabled = False
        End If

        ' Paints the form and processes pending messages before the job runs synchronously inside
        ' this handler.
        Me.Refresh()
        Me.Cursor = System.Windows.Forms.Cursors.Default
        System.Windows.Forms.Application.DoEvents()
        ' Late-bound call with no arguments; the name must match a callable method on the
        ' collector object, or it fails at run time.
        CallByName(gProcessingInfo.DataCollectorObject, gProcessingInfo.CallBackProcedureName, CallType.Method)

    End Sub

    Private Sub frmProgressDialog_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        mblnFormShown = False
        Me.txtOverallProcessDescription.Visible = False
        Me.txtCurrentProcessDescription.Visible = False
        Me.txtOverallProcessDescription.Enabled = True
        Me.txtCurrentProcessDescription.Enabled = True
        Me.Text = Space(1) & "0% Completed"

    End Sub

    Private Sub lblCurrentProcessDescription_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblCurrentProcessDescription.TextChanged
        System.Windows.Forms.Application.DoEvents()

    End Sub

    Private Sub lblOverallProcessDescription_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblOverallProcessDescription.TextChanged
        System.Windows.Forms.Application.DoEvents()

    End Sub

    Private Sub txtCurrentProcessDescription_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCurrentProcessDescription.TextChanged

        ' Relays the hidden text to the visible label.
        Me.lblCurrentProcessDescription.Text = txtCurrentProcessDescription.Text

    End Sub

    Private Sub txtHidden_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtHidden.TextChanged
        System.Windows.Forms.Application.DoEvents()

    End Sub


    Private Sub txtOverallProcessDescription_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtOverallProcessDescription.TextChanged
        Me.lblOverallProcessDescription.Text = Me.txtOverallProcessDescription.Text
        System.Windows.Forms.Application.DoEvents()

    End Sub

    Private Sub frmProgressDialog_SizeChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.SizeChanged


    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        ' Set through the ProcessingDialog type rather than the gProcessingInfo instance.
        ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True

        Call mGlob.WriteToLog(Err.Number, "Progress Dialog: Cancel requested", "IxtaVik", "frmProgressDialog")

        Me.txtOverallProcessDescription.Enabled = False
        Me.txtCurrentProcessDescription.Enabled = False
        ' Cancelling only sets this flag and the worker setting; the job stops only if the running
        ' code checks them.
        gProcessingInfo.mblnCollectionCanceled = True

        ' Disabled so cancel can be requested only once.
        Me.btnCancel.Enabled = False
    End Sub

    Public Sub New()

        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub
End Class
