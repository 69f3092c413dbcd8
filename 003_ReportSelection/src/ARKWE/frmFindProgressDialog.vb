' Shows progress for a find operation and starts the search from inside its own Activated handler.
' The caller assigns gProcessingInfo before showing the form, and the form reads its cancel-button
' and label-visibility settings from it. On first activation the dialog applies those settings. If
' the callback name is "SearchGrid", it then runs the search on the data collector object. Cancel
' clicks are only passed on through OnCancelClicked.
Imports Microsoft.VisualBasic.Compatibility

Namespace ARKWE
Public Class frmFindProgressDialog
    ''' <summary>
    ''' Activated and Resize both dereference this, so it has to be set before the form is shown.
    ''' </summary>
    Public gProcessingInfo As FindProcessingDialog
    ''' <summary>
    ''' True means the Activated work has already run; Load resets it to False, so the work runs
    ''' once per load.
    ''' </summary>
    Private mFirstTime As Boolean
    Private mCurrentProgressLabelVisible As Boolean

    Public Event OnCancelClicked()

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        ' Only the event is raised; stopping the search is left to subscribers.
        RaiseEvent OnCancelClicked()
    End Sub

    Private Sub frmFindProgressDialog_Activated(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles Me.Activated
        ' Handler for the Activated event.
        If mFirstTime Then
            Exit Sub
        End If

        ' This is set before the search starts, so a re-activation during the long SearchGrid call
        ' does not start it again.
        mFirstTime = True

        Me.cmdCancel.Enabled = True

        If gProcessingInfo.CancelButtonEnabled = False Then
            Me.cmdCancel.Enabled = False
        End If

        'Show/Hide the current process label
        mCurrentProgressLabelVisible = gProcessingInfo.CurrentProgressLabelVisible
        Me.lblCurrentProcessDescription.Visible = mCurrentProgressLabelVisible
        Me.Refresh()

        Me.Cursor = System.Windows.Forms.Cursors.Default

        ' DoEvents lets the form paint before the search occupies the UI thread.
        System.Windows.Forms.Application.DoEvents()
        ' Any other callback name leaves the dialog idle.
        Select Case gProcessingInfo.CallBackProcedureName
            Case "SearchGrid"
                gProcessingInfo.DataCollectorObject.SearchGrid()
        End Select
    End Sub

    Private Sub frmFindProgressDialog_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        mFirstTime = False
        mCurrentProgressLabelVisible = False
        Me.lblCurrentProcessDescription.Visible = False

    End Sub

    Private Sub frmFindProgressDialog_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Resize
        ' Errors are skipped, so a resize before gProcessingInfo is set does not throw.
        On Error Resume Next

        ' This centres the button; a client width of 300 and a button width of 80 give Left 110.
        Me.cmdCancel.Left = CInt((Me.ClientRectangle.Width - Me.cmdCancel.Width) / 2)
        Me.cmdCancel.Top = Me.ClientRectangle.Height - Me.cmdCancel.Height - 4

        ' Shrink the width of the labels as necessary.
        Me.lblOverallProcessDescription.Width = Me.ClientRectangle.Width - 60
        Me.lblCurrentProcessDescription.Width = Me.ClientRectangle.Width - 60
        mCurrentProgressLabelVisible = gProcessingInfo.CurrentProgressLabelVisible
        If mCurrentProgressLabelVisible = True Then
            ' The label positions are fixed twip values converted to pixels; when the current
            ' label is hidden, the existing layout is kept.
            Me.lblOverallProcessDescription.Top = CInt(VB6.TwipsToPixelsY(120))
            Me.lblCurrentProcessDescription.Top = CInt(VB6.TwipsToPixelsY(780))
            Me.lblOverallProcessDescription.Height = CInt(VB6.TwipsToPixelsY(585))
            Me.lblCurrentProcessDescription.Height = CInt(VB6.TwipsToPixelsY(555))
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
