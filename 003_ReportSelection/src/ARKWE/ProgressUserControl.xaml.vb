' Wraps a ReportSelection.ProgressDialog form so report-collection code can open it, push
' progress, titles and descriptions into it, and hear when the user cancels. The caller assigns
' the dialog through ProgressDialog, opens it with ShowDialog or ShowDialog_WithParent, and
' finishes with CloseDialog. Every setter and handle getter checks that a dialog is assigned and
' that m_blnDialogShown is set; otherwise it does nothing, or returns Nothing or 0.
Namespace ARKWE
Partial Public Class ProgressUserControl
    Inherits System.Windows.Controls.UserControl
    ''' <summary>
    ''' Only returned by CallBackProcedureName; no procedure of this name is called in this class.
    ''' </summary>
    Private Const CALLBACK_NAME As String = "PrepareReport"

#Region "Private Variables"
    ''' <summary>
    ''' Set to True by both show methods and cleared only by CloseDialog, so updates made before
    ''' showing or after closing are silently dropped.
    ''' </summary>
    Private m_blnDialogShown As Boolean
    ''' <summary>
    ''' Raised from this control's cancel button and from the dialog's own OnCancelClicked event.
    ''' </summary>
    Public Event onReportCollectionCanceled()
    ''' <summary>
    ''' Declared WithEvents, so assigning a new dialog through ProgressDialog moves the
    ''' OnCancelClicked subscription to that form.
    ''' </summary>
    Private WithEvents objProgressDlg As ReportSelection.ProgressDialog
    Private m_blnIsDataAlreadyCollected As Boolean
    Private m_blnCancelButtonEnabled As Boolean
    Private m_blnCancelButtonVisible As Boolean
    Private m_objDataCollectorObj As Object
    Private m_lngCurrentProgressValue As Integer

    Private m_blnProgressbarVisible As Boolean
    Private m_lngProgressPercentValue As Integer
#End Region

#Region "UI Controls"
    ''' <summary>
    ''' Listeners run before the close, so they still see an open dialog; if a listener throws, the
    ''' close is skipped and the exception is swallowed.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            RaiseEvent onReportCollectionCanceled()
            CloseDialog()
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Internal Events used by the Progress Dialogue Module"

    ''' <summary>
    ''' Before the dialog is shown, the request is dropped and not remembered.
    ''' </summary>
    Public Sub ShowProgressBar(ByVal blnShow As Boolean)
        If Not objProgressDlg Is Nothing Then
            If m_blnDialogShown Then
                m_blnProgressbarVisible = blnShow
                objProgressDlg.OverallProgressBar.Visible = blnShow
            End If
        End If
    End Sub

    ''' <summary>
    ''' Values of zero or less are ignored. The bar runs from 0 to lngValue and restarts at 0, and
    ''' SetProgress later writes raw counts into it, so lngValue should equal the total those calls
    ''' use.
    ''' </summary>
    Public Sub SetMaxProgressBarValue(ByVal lngValue As Integer)
        On Error GoTo ErrorHandler
        If lngValue > 0 Then
            If Not objProgressDlg Is Nothing Then
                If m_blnDialogShown Then
                    objProgressDlg.OverallProgressBar.Minimum = 0
                    objProgressDlg.OverallProgressBar.Maximum = lngValue
                    objProgressDlg.OverallProgressBar.Value = 0
                End If
            End If
        End If
ErrorHandler:
        Exit Sub
    End Sub
    Public Sub SetTitle(ByVal strTitle As String)
        If Not objProgressDlg Is Nothing Then
            If m_blnDialogShown Then
                objProgressDlg.Text = strTitle
                objProgressDlg.Refresh()
            End If
        End If
    End Sub
    ''' <summary>
    ''' The bar takes lngCompleted itself, not the percent. A negative count or a total of zero or
    ''' less changes nothing, which also rules out dividing by zero; On Error ends the call silently
    ''' on any failure.
    ''' </summary>
    Public Sub SetProgress(ByVal lngCompleted As Integer, ByVal lngTotal As Integer)
        On Error GoTo ErrorHandler
        Dim lngPercent As Integer
        Dim strPercent As String
        Dim strProcessedQty As String

        If lngCompleted >= 0 And lngTotal > 0 Then
            If Not objProgressDlg Is Nothing Then
                If m_blnDialogShown Then
                    ' Floating division, then CInt rounding: 1 of 3 gives 33.33, which becomes 33,
                    ' and 2 of 3 gives 66.67, which becomes 67.
                    lngPercent = CInt(lngCompleted * 100 / lngTotal)
                    objProgressDlg.OverallProgressBar.Value = lngCompleted
                    ' The title is rewritten only when the whole percent changes, and the stored
                    ' percent starts at 0, so SetProgress(0, 10) leaves the title as it was; the
                    ' count label below is updated on every call.
                    If m_lngProgressPercentValue <> lngPercent Then
                        m_lngProgressPercentValue = lngPercent
                        strPercent = Space(1) & CStr(lngPercent) & "% Completed"
                        objProgressDlg.Text = strPercent
                    End If
                    strProcessedQty = "Finished " & lngCompleted & " of " & lngTotal
                    objProgressDlg.CurrentDescriptionLabel.Text = strProcessedQty
                    objProgressDlg.CurrentDescriptionLabel.Refresh()
                End If
            End If
        End If
ErrorHandler:
        Exit Sub
    End Sub
    ''' <summary>
    ''' The flag is set before opening so that updates made while the form is up are applied. With
    ''' IsScheduleMode, Show opens the form modeless and returns at once; otherwise Windows Forms
    ''' ShowDialog is modal and returns only after the form closes.
    ''' </summary>
    Public Sub ShowDialog()
        If Not objProgressDlg Is Nothing Then
            m_blnDialogShown = True

            If IsScheduleMode Then
                objProgressDlg.Show()
            Else
                objProgressDlg.ShowDialog()
            End If
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub
    ''' <summary>
    ''' Always opens modally and owned by parent, whatever IsScheduleMode says.
    ''' </summary>
    Public Sub ShowDialog_WithParent(ByVal parent As System.Windows.Forms.Form)
        If Not objProgressDlg Is Nothing Then
            m_blnDialogShown = True

            objProgressDlg.ShowDialog(parent)


            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub
    ''' <summary>
    ''' The flag is cleared before Close, so a repeated call, or one made before showing, does
    ''' nothing.
    ''' </summary>
    Public Sub CloseDialog()
        If Not objProgressDlg Is Nothing Then
            If m_blnDialogShown Then
                m_blnDialogShown = False
                objProgressDlg.Close()
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Typed as Object, but the setter casts with CType, so any value other than a
    ''' ReportSelection.ProgressDialog or Nothing throws InvalidCastException.
    ''' </summary>
    Public Property ProgressDialog() As Object
        Get
            Return objProgressDlg
        End Get
        Set(ByVal Value As Object)
            objProgressDlg = CType(Value, ReportSelection.ProgressDialog)
        End Set
    End Property

    Public Property DataCollectorObject() As Object
        Get
            Return m_objDataCollectorObj
        End Get
        Set(ByVal Value As Object)
            m_objDataCollectorObj = Value
        End Set
    End Property

    ''' <summary>
    ''' These setters only change the remembered flag; the real button changes through
    ''' EnableCancelButton or ShowCancelButton while the dialog is shown.
    ''' </summary>
    Public Property CancelButtonEnabled() As Boolean
        Get
            CancelButtonEnabled = Me.m_blnCancelButtonEnabled
        End Get
        Set(ByVal Value As Boolean)
            Me.m_blnCancelButtonEnabled = Value
        End Set
    End Property
    Public Property CancelButtonVisible() As Boolean
        Get
            CancelButtonVisible = Me.m_blnCancelButtonVisible
        End Get
        Set(ByVal Value As Boolean)
            Me.m_blnCancelButtonVisible = Value
        End Set
    End Property
    Public ReadOnly Property CallBackProcedureName() As String
        Get
            Return CALLBACK_NAME
        End Get
    End Property

    Private Sub Initialize()

        m_blnDialogShown = False
        m_blnCancelButtonEnabled = True
        m_blnCancelButtonVisible = True

    End Sub

    Public Sub New()
        Initialize()
    End Sub

    ''' <summary>
    ''' Unlike btnCancel_Click, this raises the event and does not close the dialog.
    ''' </summary>
    Private Sub objProgressDlg_OnCancelClicked() Handles objProgressDlg.OnCancelClicked

        If Not (objProgressDlg Is Nothing) Then
            RaiseEvent onReportCollectionCanceled()
        End If

    End Sub

    Public Sub SetReportDescription(ByVal strDescription As String)
        If Not objProgressDlg Is Nothing Then
            If m_blnDialogShown Then
                objProgressDlg.OverallDescriptionLabel.Text = strDescription
                objProgressDlg.OverallDescriptionLabel.Refresh()
            End If
        End If
    End Sub

    Public Sub SetReportItemDescription(ByVal strDescription As String)
        If Not objProgressDlg Is Nothing Then
            If m_blnDialogShown Then
                objProgressDlg.CurrentDescriptionLabel.Text = strDescription
                objProgressDlg.CurrentDescriptionLabel.Refresh()
            End If
        End If
    End Sub
    ''' <summary>
    ''' The flag changes only together with the real button, so while the dialog is hidden both stay
    ''' as they were.
    ''' </summary>
    Public Sub EnableCancelButton(ByVal blnEnable As Boolean)
        If Not objProgressDlg Is Nothing Then
            If m_blnDialogShown Then
                m_blnCancelButtonEnabled = blnEnable
                objProgressDlg.CancelButton.Enabled = blnEnable
            End If
        End If
    End Sub

    Public Sub ShowCancelButton(ByVal blnShow As Boolean)
        If Not objProgressDlg Is Nothing Then
            If m_blnDialogShown Then
                m_blnCancelButtonVisible = blnShow
                objProgressDlg.CancelButton.Visible = blnShow
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when no dialog is assigned or it is not shown;
    ''' GetReportItemIndicatorTextControl does the same for the current-item box.
    ''' </summary>
    Public Function GetReportNameIndicatorTextControl() As System.Windows.Forms.RichTextBox
        Dim txtReportNameDescription As System.Windows.Forms.RichTextBox
        txtReportNameDescription = Nothing
        If Not objProgressDlg Is Nothing Then
            If Me.m_blnDialogShown Then
                txtReportNameDescription = objProgressDlg._txtOverallProcessDescription
            End If
        End If
        GetReportNameIndicatorTextControl = txtReportNameDescription
    End Function

    Public Function GetReportItemIndicatorTextControl() As System.Windows.Forms.RichTextBox
        Dim txtReportItemDescription As System.Windows.Forms.RichTextBox
        txtReportItemDescription = Nothing
        If Not objProgressDlg Is Nothing Then
            If Me.m_blnDialogShown Then
                txtReportItemDescription = objProgressDlg.txtCurrentProcessDescription
            End If
        End If
        GetReportItemIndicatorTextControl = txtReportItemDescription
    End Function

    ''' <summary>
    ''' Like the three handle getters below, 0 means no dialog is assigned or it is not shown.
    ''' </summary>
    Public Function GetCancelDialogHWND() As Integer
        Dim lngDialogHWND As Integer
        lngDialogHWND = 0
        If Not objProgressDlg Is Nothing Then
            If Me.m_blnDialogShown Then
                lngDialogHWND = objProgressDlg.Handle.ToInt32()
            End If
        End If
        GetCancelDialogHWND = lngDialogHWND
    End Function

    Public Function GetCancelButtonHWND() As Integer
        Dim lngButtonHWND As Integer
        lngButtonHWND = 0
        If Not objProgressDlg Is Nothing Then
            If Me.m_blnDialogShown Then
                lngButtonHWND = objProgressDlg.CancelButton.Handle.ToInt32()
            End If
        End If
        GetCancelButtonHWND = lngButtonHWND
    End Function

    Public Function GetReportNameIndicatorHWND() As Integer
        Dim lngItemHWND As Integer
        lngItemHWND = 0
        If Not objProgressDlg Is Nothing Then
            If Me.m_blnDialogShown Then
                lngItemHWND = objProgressDlg._txtOverallProcessDescription.Handle.ToInt32()
            End If
        End If
        GetReportNameIndicatorHWND = lngItemHWND
    End Function

    Public Function GetReportItemIndicatorHWND() As Integer
        Dim lngItemHWND As Integer
        lngItemHWND = 0
        If Not objProgressDlg Is Nothing Then
            If Me.m_blnDialogShown Then
                lngItemHWND = objProgressDlg.txtCurrentProcessDescription.Handle.ToInt32()
            End If
        End If
        GetReportItemIndicatorHWND = lngItemHWND
    End Function
    Private m_blnIsScheduleMode As Boolean
    ''' <summary>
    ''' Read only by ShowDialog to choose between modeless and modal opening; ShowDialog_WithParent
    ''' ignores it.
    ''' </summary>
    Public Property IsScheduleMode() As Boolean
        Get
            Return m_blnIsScheduleMode
        End Get
        Set(ByVal value As Boolean)
            m_blnIsScheduleMode = value
        End Set
    End Property

End Class
End Namespace
