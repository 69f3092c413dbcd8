' Wraps a ProgressDialog form so report-collection code can show it modally, change its title,
' labels, progress bar and cancel button, and read its controls and window handles. Every member
' returns early when no dialog is assigned, and most also do nothing unless ShowDialog has set
' mblnDialogShown, which CloseDialog clears again. Several setters check InvokeRequired and queue
' their updates onto the dialog's UI thread with BeginInvoke. A cancel click raises
' onReportCollectionCanceled, sets DomainTreeBuilder.isReportCancelled and writes "C" into the
' dialog's hidden text box, which callers can then read back.
Option Strict Off
Option Explicit On
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace ReportSelection
Friend Class ProgressDialogController
    Const dlgProcess As String = "Prepare"
    Dim mblnDialogShown As Boolean
    ''' <summary>
    ''' Shared, so every controller instance refers to the same BackgroundWorker.
    ''' </summary>
    Public Shared mBackGroundWorker As New BackgroundWorker
    Public Delegate Sub CollectionCanceledHandler()
    ''' <summary>
    ''' Raised from the dialog's cancel handler, before the static cancel flag and the hidden "C"
    ''' marker are set.
    ''' </summary>
    Event onReportCollectionCanceled As CollectionCanceledHandler
    Private WithEvents objProgressDlg As ReportSelection.ProgressDialog
    Dim mblnCancelRequested As Boolean
    Public mblnCollectionCanceled As Boolean = False
    Private blnCancelButtonEnabled As Boolean
    Private blnCancelButtonVisible As Boolean
    Private objDataCollector As Object
    Private mstrDialogCaption As String
    Dim mlngPreviousPercent As Integer
    Private mspbVisible As Boolean
    ''' <summary>
    ''' Last percentage written to the dialog title, so the title changes only when the rounded
    ''' percent changes; because it starts at 0, a first call that works out to 0% leaves the title
    ''' untouched.
    ''' </summary>
    Dim mlngLastPercent As Integer
    ''' <summary>
    ''' The setter stores the value with leading and trailing spaces removed.
    ''' </summary>
    Public Property DialogCaption() As String
        Get
            DialogCaption = mstrDialogCaption
        End Get
        Set(ByVal Value As String)
            mstrDialogCaption = Trim(Value)
        End Set
    End Property

    ''' <summary>
    ''' The setter casts to ReportSelection.ProgressDialog, so any other object type throws. Because
    ''' the field is WithEvents, assigning a new dialog moves the OnCancelClicked handler to it;
    ''' assigning Nothing makes every other member return early.
    ''' </summary>
    Public Property ProgressDialog() As Object
        Get
            ProgressDialog = objProgressDlg
        End Get
        Set(ByVal Value As Object)
            objProgressDlg = CType(Value, ReportSelection.ProgressDialog)
        End Set
    End Property

    Public Property DataCollectorObject() As Object
        Get
            DataCollectorObject = objDataCollector
        End Get
        Set(ByVal Value As Object)
            objDataCollector = Value
        End Set
    End Property

    Public Property CancelButtonEnabled() As Boolean
        Get
            CancelButtonEnabled = blnCancelButtonEnabled
        End Get
        Set(ByVal Value As Boolean)
            blnCancelButtonEnabled = Value
        End Set
    End Property

    Public Property CancelButtonVisible() As Boolean
        Get
            CancelButtonVisible = blnCancelButtonVisible
        End Get
        Set(ByVal Value As Boolean)
            blnCancelButtonVisible = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the constant "Prepare", which is also the name of the private routine that resets
    ''' this controller's state.
    ''' </summary>
    Public ReadOnly Property CallBackProcedureName() As String
        Get
            CallBackProcedureName = dlgProcess
        End Get
    End Property

    ''' <summary>
    ''' The flag is set before the modal call because ShowDialog blocks until the form closes, and
    ''' the update methods called while it is open check that flag. gProcessingInfo hands the dialog
    ''' a reference back to this controller; DoEvents runs only after the dialog has closed.
    ''' </summary>
    Public Sub ShowDialog()
        If objProgressDlg Is Nothing Then Exit Sub

        mblnDialogShown = True
        objProgressDlg.gProcessingInfo = Me
        objProgressDlg.ShowDialog()
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Clears the flag before closing, so updates that arrive afterwards are ignored; a second call
    ''' does nothing.
    ''' </summary>
    Public Sub CloseDialog()
        If objProgressDlg Is Nothing Then Exit Sub
        If mblnDialogShown Then
            mblnDialogShown = False
            objProgressDlg.Close()
        End If
    End Sub

#Region "Prepare"
    ''' <summary>
    ''' Resets the shown flag and records the cancel button as enabled and visible; these values are
    ''' only stored here and are not pushed to a dialog.
    ''' </summary>
    Private Sub Prepare()
        mblnDialogShown = False
        blnCancelButtonEnabled = True
        blnCancelButtonVisible = True
    End Sub
#End Region

    Public Sub New()
        Call Prepare()
    End Sub

#Region "objProgressDlg_OnCancelClicked"
    ''' <summary>
    ''' Order: listeners are notified first, then the static flag is set, then the hidden text box
    ''' gets its "C" marker through SetCancel.
    ''' </summary>
    Private Sub objProgressDlg_OnCancelClicked() Handles objProgressDlg.OnCancelClicked
        If objProgressDlg Is Nothing Then Exit Sub

        RaiseEvent onReportCollectionCanceled()
        DomainTreeBuilder.isReportCancelled = True
        SetCancel()
    End Sub
#End Region

#Region "Set report description"
    ''' <summary>
    ''' Sets report description (i.e., name of report)
    ''' </summary>
    Public Sub SetReportDescription(ByVal strDescription As String)
        ' When called from another thread, the label update is queued on its owning thread with
        ' BeginInvoke, which does not wait, so the text may change after this method returns.
        If objProgressDlg Is Nothing Then Exit Sub
        If mblnDialogShown Then
            If objProgressDlg.OverallDescriptionLabel.InvokeRequired() Then
                objProgressDlg.OverallDescriptionLabel.BeginInvoke(New MethodInvoker(Sub()
                                                                                           objProgressDlg.OverallDescriptionLabel.Text = strDescription
                                                                                           objProgressDlg.OverallDescriptionLabel.Refresh()
                                                                                       End Sub))
            Else
                objProgressDlg.OverallDescriptionLabel.Text = strDescription
                objProgressDlg.OverallDescriptionLabel.Refresh()
            End If
        End If
    End Sub
#End Region

#Region "Set report item description"
    ''' <summary>
    ''' Sets report item description (i.e., item name)
    ''' </summary>
    Public Sub SetReportItemDescription(ByVal strDescription As String)
        ' Same pattern as SetReportDescription, applied to the current-item label.
        If objProgressDlg Is Nothing Then Exit Sub
        If mblnDialogShown Then
            If objProgressDlg.CurrentDescriptionLabel.InvokeRequired() Then
                objProgressDlg.CurrentDescriptionLabel.BeginInvoke(New MethodInvoker(Sub()
                                                                                           objProgressDlg.CurrentDescriptionLabel.Text = strDescription
                                                                                           objProgressDlg.CurrentDescriptionLabel.Refresh()
                                                                                       End Sub))
            Else
                objProgressDlg.CurrentDescriptionLabel.Text = strDescription
                objProgressDlg.CurrentDescriptionLabel.Refresh()
            End If
        End If
    End Sub
#End Region

#Region "EnableCancelButton"
    ''' <summary>
    ''' When marshalled, both the stored flag and the button state are changed together on the UI
    ''' thread.
    ''' </summary>
    Public Sub EnableCancelButton(ByVal blnEnable As Boolean)
        If objProgressDlg Is Nothing Then Exit Sub
        If mblnDialogShown Then
            If objProgressDlg.CancelButton.InvokeRequired() Then
                objProgressDlg.CancelButton.BeginInvoke(New MethodInvoker(Sub()
                                                                                blnCancelButtonEnabled = blnEnable
                                                                                objProgressDlg.CancelButton.Enabled = blnEnable
                                                                            End Sub))
            Else
                blnCancelButtonEnabled = blnEnable
                objProgressDlg.CancelButton.Enabled = blnEnable
            End If
        End If
    End Sub
#End Region

#Region "ShowCancelButton"
    ''' <summary>
    ''' Unlike the other setters, this one sets the button's visibility directly with no
    ''' InvokeRequired check.
    ''' </summary>
    Public Sub ShowCancelButton(ByVal blnShow As Boolean)
        If objProgressDlg Is Nothing Then Exit Sub
        If mblnDialogShown Then
            blnCancelButtonVisible = blnShow
            objProgressDlg.CancelButton.Visible = blnShow
        End If
    End Sub
#End Region

#Region "Get hidden text box HWND"
    ''' <summary>
    ''' Returns 0 when no dialog is assigned or it is not shown; otherwise returns the handle
    ''' converted to a 32-bit integer. Reading Handle creates the window if it does not exist yet.
    ''' </summary>
    Public Function GetHiddenTextBoxHWND() As Integer
        GetHiddenTextBoxHWND = 0
        If objProgressDlg Is Nothing Then Exit Function
        If mblnDialogShown Then GetHiddenTextBoxHWND = objProgressDlg._txtHidden.Handle.ToInt32()
    End Function
#End Region

#Region "Get report name indicator - richtext - control"
    ''' <summary>
    ''' Returns Nothing unless a dialog is assigned and currently shown.
    ''' </summary>
    Public Function GetReportNameIndicatorTextControl() As RichTextBox
        GetReportNameIndicatorTextControl = Nothing
        If objProgressDlg Is Nothing Then Exit Function
        If mblnDialogShown Then GetReportNameIndicatorTextControl = objProgressDlg._txtOverallProcessDescription
    End Function
#End Region

#Region "Get report item indicator - richtext - control"
    Public Function GetReportItemIndicatorTextControl() As RichTextBox
        GetReportItemIndicatorTextControl = Nothing
        If objProgressDlg Is Nothing Then Exit Function
        If mblnDialogShown Then GetReportItemIndicatorTextControl = objProgressDlg.txtCurrentProcessDescription
    End Function
#End Region

#Region "GetCancelDialogHWND"
    ''' <summary>
    ''' Each of the HWND getters below follows the same rule: 0 unless a dialog is assigned and
    ''' shown.
    ''' </summary>
    Public Function GetCancelDialogHWND() As Integer
        GetCancelDialogHWND = 0
        If objProgressDlg Is Nothing Then Exit Function
        If mblnDialogShown Then GetCancelDialogHWND = objProgressDlg.Handle.ToInt32()
    End Function
#End Region

#Region "GetCancelButtonHWND"
    Public Function GetCancelButtonHWND() As Integer
        GetCancelButtonHWND = 0
        If objProgressDlg Is Nothing Then Exit Function
        If mblnDialogShown Then GetCancelButtonHWND = objProgressDlg.CancelButton.Handle.ToInt32()
    End Function
#End Region

#Region "GetReportNameIndicatorHWND"
    Public Function GetReportNameIndicatorHWND() As Integer
        GetReportNameIndicatorHWND = 0
        If objProgressDlg Is Nothing Then Exit Function
        If mblnDialogShown Then GetReportNameIndicatorHWND = objProgressDlg._txtOverallProcessDescription.Handle.ToInt32()
    End Function
#End Region

#Region "GetReportItemIndicatorHWND"
    Public Function GetReportItemIndicatorHWND() As Integer
        GetReportItemIndicatorHWND = 0
        If objProgressDlg Is Nothing Then Exit Function
        If mblnDialogShown Then GetReportItemIndicatorHWND = objProgressDlg.txtCurrentProcessDescription.Handle.ToInt32()
    End Function
#End Region

#Region "ShowProgressBar"
    ''' <summary>
    ''' mspbVisible records the last requested visibility; it is updated on the UI thread together
    ''' with the bar itself.
    ''' </summary>
    Public Sub ShowProgressBar(ByVal blnShow As Boolean)
        If objProgressDlg Is Nothing Then Exit Sub
        If mblnDialogShown Then
            If objProgressDlg.OverallProgressBar.InvokeRequired Then
                objProgressDlg.OverallProgressBar.BeginInvoke(New MethodInvoker(Sub()
                                                                                      mspbVisible = blnShow
                                                                                      objProgressDlg.OverallProgressBar.Visible = blnShow
                                                                                  End Sub))
            Else
                mspbVisible = blnShow
                objProgressDlg.OverallProgressBar.Visible = blnShow
            End If

        End If
    End Sub
#End Region

#Region "Show marquee"
    ''' <summary>
    ''' True switches the bar to marquee style and False back to blocks. This is done without an
    ''' InvokeRequired check.
    ''' </summary>
    Public Sub ShowMarquee(ByVal blnShow As Boolean)
        If objProgressDlg Is Nothing Then Exit Sub
        If mblnDialogShown Then objProgressDlg.OverallProgressBar.Style = If(blnShow, ProgressBarStyle.Marquee, ProgressBarStyle.Blocks)
    End Sub
#End Region

#Region "GetHiddenTextBoxText"
    ''' <summary>
    ''' Returns "" when the dialog is not shown; after SetCancel has run, the text is "C".
    ''' </summary>
    Public Function GetHiddenTextBoxText() As String
        GetHiddenTextBoxText = ""
        If objProgressDlg Is Nothing Then Exit Function
        If mblnDialogShown Then GetHiddenTextBoxText = objProgressDlg._txtHidden.Text
    End Function
#End Region

#Region "SetTitle"
    Public Sub SetTitle(ByVal strTitle As String)
        If objProgressDlg Is Nothing Then Exit Sub

        If mblnDialogShown Then
            If objProgressDlg.InvokeRequired Then
                objProgressDlg.BeginInvoke(New MethodInvoker(Sub()
                                                                   objProgressDlg.Text = strTitle
                                                                   objProgressDlg.Refresh()
                                                               End Sub))
            Else
                objProgressDlg.Text = strTitle
                objProgressDlg.Refresh()
            End If

        End If
    End Sub
#End Region

#Region "SetCancel"
    ''' <summary>
    ''' Clearing first and then writing "C" leaves exactly that marker in the hidden box, which
    ''' GetHiddenTextBoxText and GetHiddenItemrTextControl expose to callers that poll for
    ''' cancellation.
    ''' </summary>
    Public Sub SetCancel()
        If objProgressDlg Is Nothing Then Exit Sub
        If mblnDialogShown Then
            objProgressDlg._txtHidden.Clear()
            objProgressDlg._txtHidden.Text = "C"
            objProgressDlg._txtHidden.Refresh()
        End If
    End Sub
#End Region

#Region "Get hidden item or report rich text - control"
    ''' <summary>
    ''' Returns the hidden text box that carries the cancel marker, or Nothing when the dialog is
    ''' not shown.
    ''' </summary>
    Public Function GetHiddenItemrTextControl() As TextBox
        GetHiddenItemrTextControl = Nothing
        If objProgressDlg Is Nothing Then Exit Function
        If mblnDialogShown Then GetHiddenItemrTextControl = objProgressDlg._txtHidden
    End Function
#End Region

#Region "SetProgress"
    Public Sub SetProgress(ByVal lngCompleted As Integer, ByVal lngTotal As Integer)
        If objProgressDlg Is Nothing Then Exit Sub
        Try
            ' These locals are captured by the queued lambda and are only assigned when it runs on
            ' the UI thread.
            Dim lngPercent As Integer
            Dim strItemStatus As String
            Dim strPercentText As String
            ' A negative completed count or a total of 0 skips the update, which also avoids
            ' dividing by zero. And evaluates both comparisons; AndAlso then short-circuits on the
            ' shown flag.
            If lngCompleted >= 0 And lngTotal > 0 AndAlso mblnDialogShown Then
                'Current position in bar (in percent)
                If objProgressDlg.CurrentDescriptionLabel.InvokeRequired Then
                    Call objProgressDlg.CurrentDescriptionLabel.BeginInvoke(New MethodInvoker(Sub()
                                                                                                    ' Example: 3 of 8 gives 37.5, which CInt rounds to
                                                                                                    ' 38, so the title becomes " 38% Completed" and the
                                                                                                    ' label reads "Finished 3 of 8".
                                                                                                    lngPercent = CInt(lngCompleted * 100 / lngTotal)
                                                                                                    ' The bar receives the raw completed count, not the
                                                                                                    ' percent, so its Maximum must already equal the
                                                                                                    ' total, which SetMaxProgressBarValue sets up.
                                                                                                    objProgressDlg.OverallProgressBar.Value = lngCompleted
                                                                                                    If mlngLastPercent <> lngPercent Then
                                                                                                        mlngLastPercent = lngPercent
                                                                                                        strPercentText = Space(1) & CStr(lngPercent) & "% Completed"
                                                                                                        objProgressDlg.Text = strPercentText
                                                                                                    End If
                                                                                                    strItemStatus = "Finished " & CStr(lngCompleted) & " of " & CStr(lngTotal)
                                                                                                    objProgressDlg.CurrentDescriptionLabel.Text = strItemStatus
                                                                                                    objProgressDlg.CurrentDescriptionLabel.Refresh()
                                                                                                End Sub))
                Else
                    objProgressDlg.CurrentDescriptionLabel.Text = ""
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "SetMaxProgressBarValue"

    ''' <summary>
    ''' Any error jumps to ErrHandler at the end, so a failure here simply returns without reporting
    ''' anything.
    ''' </summary>
    Public Sub SetMaxProgressBarValue(ByVal lngValue As Integer)
        On Error GoTo ErrHandler

        ' A zero or negative value leaves the bar's current range unchanged.
        If lngValue <= 0 Then Exit Sub

        If objProgressDlg Is Nothing Then Exit Sub

        If mblnDialogShown Then
            ' Minimum and Maximum are set before Value is reset to 0, so the bar starts empty
            ' within the new range, for example 0 to 8 for eight items.
            objProgressDlg.OverallProgressBar.Minimum = 0
            objProgressDlg.OverallProgressBar.Maximum = lngValue
            objProgressDlg.OverallProgressBar.Value = 0
        End If
ErrHandler:
    End Sub
#End Region


End Class
End Namespace
