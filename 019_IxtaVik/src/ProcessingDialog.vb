' Wraps one frmProgressDialog so that report code, often on another thread, can set its title,
' progress bar, description texts and cancel button. Each cross-thread update is queued to the
' form's UI thread with BeginInvoke; same-thread calls write the control directly. The caller
' first assigns the form through ProgressDialog, then opens it with ShowDialog or
' ShowDialog_WithParent, which raise mblnDialogVisible and hand the form this object through
' gProcessingInfo. CloseDialog lowers the flag again, so later updates become no-ops.
Imports System.Windows.Forms

''' <summary>
''' This class drives a frmProgressDialog window from worker threads. Every update is ignored until
''' ShowDialog or ShowDialog_WithParent marks the window visible.
''' </summary>
Public Class ProcessingDialog
    ''' <summary>
    ''' Exposed only through CallBackProcedureName; nothing else in this class reads it.
    ''' </summary>
    Const mstrCallBackProcedureName As String = "PrepareReport"
    ''' <summary>
    ''' Gate checked by nearly every member: set only by the two show methods, cleared by SetDefault
    ''' and CloseDialog.
    ''' </summary>
    Private mblnDialogVisible As Boolean
    Public Event onReportCollectionCanceled()
    Public mblnCollectionCanceled As Boolean = False
    ''' <summary>
    ''' Holds the form that every update targets; while it is Nothing, each member returns early or
    ''' returns its empty value.
    ''' </summary>
    Private WithEvents objProgressDlg As frmProgressDialog
    Private mblnDialogInitialized As Boolean
    Private mblnCancelButtonEnabled As Boolean
    Private mblnCancelButtonVisible As Boolean
    Private mDataCollectorObject As Object
    Private mlngReportDescription As Integer
    Private mblnProgressVisible As Boolean
    ''' <summary>
    ''' Last percentage written to the title bar, so the title changes only when the rounded
    ''' percentage moves; it starts at 0, so a first update at 0% leaves the title alone.
    ''' </summary>
    Private mlngCurrentProgressBarPercentage As Integer
    ''' <summary>
    ''' Shared, so every ProcessingDialog instance refers to the same worker object.
    ''' </summary>
    Public Shared mBackGroundWorker As New System.ComponentModel.BackgroundWorker
    Private mblnIsScheduleMode As Boolean
    ''' <summary>
    ''' The remembered flag changes only when the update is actually applied, and in the
    ''' cross-thread case only once the queued delegate runs.
    ''' </summary>
    Public Sub ShowProgressBar(ByVal blnShow As Boolean)
        If Not objProgressDlg Is Nothing Then
            If mblnDialogVisible Then
                If objProgressDlg.pbrProgress.InvokeRequired Then
                    objProgressDlg.pbrProgress.BeginInvoke(Sub()
                                                             mblnProgressVisible = blnShow
                                                             objProgressDlg.pbrProgress.Visible = blnShow
                                                         End Sub)
                Else
                    mblnProgressVisible = blnShow
                    objProgressDlg.pbrProgress.Visible = blnShow
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' The argument only gates the call (zero or negative does nothing); the range is always reset
    ''' to 0..100 because SetProgress writes percentages, not raw counts. Any error jumps to the end
    ''' label and is dropped.
    ''' </summary>
    Public Sub SetMaxProgressBarValue(ByVal lngValue As Integer)
        On Error GoTo ErrorHandler
        If lngValue > 0 Then
            If Not objProgressDlg Is Nothing Then
                If mblnDialogVisible Then
                    objProgressDlg.pbrProgress.Minimum = 0
                    objProgressDlg.pbrProgress.Maximum = 100
                    objProgressDlg.pbrProgress.Value = 0
                End If
            End If
        End If
ErrorHandler:
    End Sub

    ''' <summary>
    ''' The cross-thread path also repaints the form at once; the same-thread path relies on the
    ''' next normal repaint.
    ''' </summary>
    Public Sub SetTitle(ByVal strTitle As String)
        If Not objProgressDlg Is Nothing Then
            If mblnDialogVisible Then
                If objProgressDlg.InvokeRequired Then
                    objProgressDlg.BeginInvoke(Sub()
                                                   objProgressDlg.Text = strTitle
                                                   objProgressDlg.Refresh()
                                               End Sub)
                Else
                    objProgressDlg.Text = strTitle
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Converts a completed/total pair into a whole percentage for the bar and title, plus a
    ''' "Finished X of Y" label. Exceptions in the direct path are swallowed by the empty Catch; a
    ''' queued delegate runs later on the UI thread, outside this Try.
    ''' </summary>
    Public Sub SetProgress(ByVal lngCompleted As Integer, ByVal lngTotal As Integer)
        Try
            ' A negative count or a zero total is ignored, which also keeps the division below
            ' from dividing by zero.
            If lngCompleted >= 0 And lngTotal > 0 Then
                If Not objProgressDlg Is Nothing Then
                    If objProgressDlg.lblCurrentProcessDescription.InvokeRequired Then
                        Dim lngCurrent As Integer
                        Dim sValue As String
                        Dim strLabel As String
                        objProgressDlg.lblCurrentProcessDescription.BeginInvoke(Sub()
                                                                  ' Visibility is tested when the delegate runs, not
                                                                  ' when it is queued, so updates still pending after
                                                                  ' CloseDialog are dropped.
                                                                  If mblnDialogVisible Then
                                                                      ' Math.Round uses banker's rounding before the
                                                                      ' implicit narrowing to Integer: 3 of 8 gives 37.5,
                                                                      ' which becomes 38, while 1 of 8 gives 12.5, which
                                                                      ' becomes 12.
                                                                      lngCurrent = Math.Round((lngCompleted * 100) / lngTotal)
                                                                      objProgressDlg.pbrProgress.Value = lngCurrent
                                                                      ' Skips rewriting the title when repeated calls land
                                                                      ' on the same rounded percentage.
                                                                      If mlngCurrentProgressBarPercentage <> lngCurrent Then
                                                                          mlngCurrentProgressBarPercentage = lngCurrent
                                                                          sValue = Space(1) & lngCurrent & "% Completed"
                                                                          objProgressDlg.Text = sValue
                                                                      End If
                                                                      strLabel = "Finished " & lngCompleted & " of " & lngTotal
                                                                      objProgressDlg.lblCurrentProcessDescription.Text = strLabel
                                                                      objProgressDlg.lblCurrentProcessDescription.Refresh()
                                                                  End If
                                                              End Sub)
                    ElseIf mblnDialogVisible Then
                        ' Already on the UI thread (the job runs in the dialog's Activated
                        ' handler): the same update, made directly.
                        Dim lngCurrent As Integer = Math.Round((lngCompleted * 100) / lngTotal)
                        objProgressDlg.pbrProgress.Value = lngCurrent
                        If mlngCurrentProgressBarPercentage <> lngCurrent Then
                            mlngCurrentProgressBarPercentage = lngCurrent
                            objProgressDlg.Text = Space(1) & lngCurrent & "% Completed"
                        End If
                        objProgressDlg.lblCurrentProcessDescription.Text = "Finished " & lngCompleted & " of " & lngTotal
                        objProgressDlg.lblCurrentProcessDescription.Refresh()
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The flag and back-reference are set before showing because the modal ShowDialog blocks this
    ''' thread until the form closes; any updates during that time come from other threads or the
    ''' form's own handlers. In schedule mode the modeless Show returns at once instead. DoEvents
    ''' then pumps pending window messages.
    ''' </summary>
    Public Sub ShowDialog()
        If Not objProgressDlg Is Nothing Then
            mblnDialogVisible = True
            objProgressDlg.gProcessingInfo = Me
            If IsScheduleMode = True Then
                'only show form for abort function; abort form won't be capture by window application API (otherwise, will stuck at schedule mode)
                objProgressDlg.Show()
            Else
                objProgressDlg.ShowDialog()
            End If
            Application.DoEvents()
        End If
    End Sub
    ''' <summary>
    ''' Always modal, owned by the given parent, and IsScheduleMode is not consulted; it blocks
    ''' until the form closes, just as ShowDialog does.
    ''' </summary>
    Public Sub ShowDialog_WithParent(ByVal parent As Form)
        If Not objProgressDlg Is Nothing Then
            mblnDialogVisible = True
            objProgressDlg.gProcessingInfo = Me
            objProgressDlg.ShowDialog(parent)
            Application.DoEvents()
        End If
    End Sub
    ''' <summary>
    ''' Lowering the flag before Close makes later setters, and SetProgress delegates still queued,
    ''' do nothing; a second call finds the flag already false and does nothing.
    ''' </summary>
    Public Sub CloseDialog()
        If Not objProgressDlg Is Nothing Then
            If mblnDialogVisible Then
                mblnDialogVisible = False
                objProgressDlg.Close()
            End If
        End If
    End Sub

    Public Property ProgressDialog As Object
        Get
            Return objProgressDlg
        End Get
        Set(ByVal value As Object)
            ' The value is converted to frmProgressDialog on assignment, so any other type throws
            ' InvalidCastException. Because the field is WithEvents, replacing it moves the event
            ' handlers to the new form.
            objProgressDlg = value
        End Set
    End Property
    Public Property DataCollectorObject() As Object
        Get
            Return mDataCollectorObject
        End Get
        Set(ByVal value As Object)
            mDataCollectorObject = value
        End Set
    End Property
    Public Property CancelButtonEnabled() As Boolean
        Get
            Return mblnCancelButtonEnabled
        End Get
        Set(ByVal value As Boolean)
            mblnCancelButtonEnabled = value
        End Set
    End Property
    Public Property CancelButtonVisible() As Boolean
        Get
            Return mblnCancelButtonVisible
        End Get
        Set(ByVal value As Boolean)
            mblnCancelButtonVisible = value
        End Set
    End Property
    Public ReadOnly Property CallBackProcedureName() As String
        Get
            Return mstrCallBackProcedureName
        End Get
    End Property
    ''' <summary>
    ''' Both cancel-button flags start true. They only record state here; the shown code never
    ''' copies them onto the form.
    ''' </summary>
    Private Sub SetDefault()
        mblnDialogVisible = False
        mblnCancelButtonEnabled = True
        mblnCancelButtonVisible = True
    End Sub
    Public Sub New()
        SetDefault()
    End Sub
    ''' <summary>
    ''' Same-thread calls set the text without the forced Refresh used on the cross-thread path.
    ''' </summary>
    Public Sub SetReportDescription(ByVal strDescription As String)
        If Not objProgressDlg Is Nothing Then
            If mblnDialogVisible Then
                If objProgressDlg.txtOverallProcessDescription.InvokeRequired Then
                    objProgressDlg.txtOverallProcessDescription.BeginInvoke(Sub()
                                                                        objProgressDlg.txtOverallProcessDescription.Text = strDescription
                                                                        objProgressDlg.txtOverallProcessDescription.Refresh()
                                                                    End Sub)
                Else
                    objProgressDlg.txtOverallProcessDescription.Text = strDescription
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Both paths refresh the label immediately, so the new text shows even while the UI thread is
    ''' busy.
    ''' </summary>
    Public Sub SetReportItemDescription(ByVal strDescription As String)
        If Not objProgressDlg Is Nothing Then
            If mblnDialogVisible Then
                If objProgressDlg.lblCurrentProcessDescription.InvokeRequired Then
                    objProgressDlg.lblCurrentProcessDescription.BeginInvoke(Sub()
                                                              objProgressDlg.lblCurrentProcessDescription.Text = strDescription
                                                              objProgressDlg.lblCurrentProcessDescription.Refresh()
                                                          End Sub)
                Else
                    objProgressDlg.lblCurrentProcessDescription.Text = strDescription
                    objProgressDlg.lblCurrentProcessDescription.Refresh()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' The stored flag changes at once on the calling thread, while the control itself may change
    ''' later when the queued delegate runs.
    ''' </summary>
    Public Sub EnableCancelButton(ByVal blnEnable As Boolean)
        If Not objProgressDlg Is Nothing Then
            If mblnDialogVisible Then
                mblnCancelButtonEnabled = blnEnable
                If objProgressDlg.btnCancel.InvokeRequired Then
                    objProgressDlg.btnCancel.BeginInvoke(Sub()
                                                             objProgressDlg.btnCancel.Enabled = blnEnable
                                                         End Sub)
                Else
                    objProgressDlg.btnCancel.Enabled = blnEnable
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Unlike EnableCancelButton, this sets Visible directly with no InvokeRequired check.
    ''' </summary>
    Public Sub ShowCancelButton(ByVal blnShow As Boolean)
        If Not objProgressDlg Is Nothing Then
            If mblnDialogVisible Then
                mblnCancelButtonVisible = blnShow
                objProgressDlg.btnCancel.Visible = blnShow
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing when there is no form or it is not marked visible, so callers must test the
    ''' result before use.
    ''' </summary>
    Public Function GetReportNameIndicatorTextControl() As RichTextBox
        Dim txtReportNameIndicator As RichTextBox = Nothing
        If Not objProgressDlg Is Nothing Then
            If mblnDialogVisible Then
                txtReportNameIndicator = objProgressDlg.txtOverallProcessDescription
            End If
        End If
        Return txtReportNameIndicator
    End Function
    ''' <summary>
    ''' Returns txtCurrentProcessDescription, a different control from the
    ''' lblCurrentProcessDescription label that SetReportItemDescription and SetProgress write to.
    ''' </summary>
    Public Function GetReportItemIndicatorTextControl() As RichTextBox
        Dim txtIndicatorReportItemDescription As RichTextBox = Nothing
        If Not objProgressDlg Is Nothing Then
            If mblnDialogVisible Then
                txtIndicatorReportItemDescription = objProgressDlg.txtCurrentProcessDescription
            End If
        End If
        Return txtIndicatorReportItemDescription
    End Function
    ''' <summary>
    ''' Returns 0 when there is no form or it is not marked visible. IntPtr.ToInt32 throws
    ''' OverflowException if a 64-bit handle value does not fit in 32 bits.
    ''' </summary>
    Public Function GetCancelDialogHWND() As Integer
        Dim lngHWND As Integer = 0
        If Not objProgressDlg Is Nothing Then
            If mblnDialogVisible Then
                lngHWND = objProgressDlg.Handle.ToInt32()
            End If
        End If
        Return lngHWND
    End Function
    Public Function GetCancelButtonHWND() As Integer
        Dim lngHWND As Integer = 0
        If Not objProgressDlg Is Nothing Then
            If mblnDialogVisible Then
                lngHWND = objProgressDlg.btnCancel.Handle.ToInt32()
            End If
        End If
        Return lngHWND
    End Function
    Public Function GetReportNameIndicatorHWND() As Integer
        Dim lngHWND As Integer = 0
        If Not objProgressDlg Is Nothing Then
            If mblnDialogVisible Then
                lngHWND = objProgressDlg.txtOverallProcessDescription.Handle.ToInt32()
            End If
        End If
        Return lngHWND
    End Function
    Public Function GetReportItemIndicatorHWND() As Integer
        Dim lngHWND As Integer = 0
        If Not objProgressDlg Is Nothing Then
            If mblnDialogVisible Then
                lngHWND = objProgressDlg.txtCurrentProcessDescription.Handle.ToInt32()
            End If
        End If
        Return lngHWND
    End Function
    ''' <summary>
    ''' Read only by ShowDialog, where True selects the modeless Show instead of the modal
    ''' ShowDialog.
    ''' </summary>
    Public Property IsScheduleMode() As Boolean
        Get
            Return mblnIsScheduleMode
        End Get
        Set(ByVal value As Boolean)
            mblnIsScheduleMode = value
        End Set
    End Property

End Class
