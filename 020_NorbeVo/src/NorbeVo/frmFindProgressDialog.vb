' Shows progress while a search runs and forwards Cancel clicks to its owner through
' OnCancelClicked. The owner must set gProcessingInfo before the form is shown. On the first
' activation that settings object drives the cancel button state and the visibility of the
' current-step label. It then runs the named callback synchronously on the UI thread.
Namespace NorbeVo
Public Class frmFindProgressDialog
    Inherits System.Windows.Forms.Form

    Public gProcessingInfo As FindProcessingDialog

    ''' <summary>
    ''' Activated fires each time the form regains focus, so this flag limits the setup and the
    ''' callback to the first activation after Load.
    ''' </summary>
    Private FormOnLoadHasBeenProcessed As Boolean
    Private OldValue As Boolean

    Public Event OnCancelClicked()

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        RaiseEvent OnCancelClicked()
    End Sub

    Private Sub frmFindProgressDialog_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated

        If FormOnLoadHasBeenProcessed Then Exit Sub
        FormOnLoadHasBeenProcessed = True
        cmdCancel.Enabled = True
        If gProcessingInfo.CancelButtonEnabled = False Then cmdCancel.Enabled = False
        OldValue = gProcessingInfo.CurrentProgressLabelVisible
        lblCurrentProcessDescription.Visible = OldValue
        Refresh()
        Cursor = System.Windows.Forms.Cursors.Default

        ' Lets the dialog paint before the search blocks the UI thread.
        System.Windows.Forms.Application.DoEvents()

        ' Only "SearchGrid" is handled, and any other name does nothing.
        Select Case gProcessingInfo.CallBackProcedureName
            Case "SearchGrid"
                gProcessingInfo.DataCollectorObject.SearchGrid()
        End Select


    End Sub

    Private Sub frmFindProgressDialog_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        FormOnLoadHasBeenProcessed = False
        OldValue = False
        lblCurrentProcessDescription.Visible = False
    End Sub

    Private Sub frmFindProgressDialog_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
        On Error Resume Next
        ' Width 300 and button 75 give 112.5, which is stored as 112 because the Integer
        ' conversion rounds half to even.
        cmdCancel.Left = (Me.ClientRectangle.Width - cmdCancel.Width) / 2
        cmdCancel.Top = Me.ClientRectangle.Height - cmdCancel.Height - 100 / 15
        lblOverallProcessDescription.Width = Me.ClientRectangle.Width - 60
        lblCurrentProcessDescription.Width = Me.ClientRectangle.Width - 60
        OldValue = gProcessingInfo.CurrentProgressLabelVisible

        ' The labels are repositioned only while the current-step label is shown, and otherwise
        ' the designer layout is kept.
        If OldValue = True Then
            lblOverallProcessDescription.Top = 120
            lblCurrentProcessDescription.Top = 780
            lblOverallProcessDescription.Height = 585
            lblCurrentProcessDescription.Height = 555
        End If

    End Sub

    Private Sub lblCurrentProcessDescription_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblCurrentProcessDescription.Click
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Sub lblOverallProcessDescription_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblOverallProcessDescription.Click
        System.Windows.Forms.Application.DoEvents()
    End Sub
End Class
End Namespace
