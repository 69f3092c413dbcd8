' Wraps a frmProgressDialog form and exposes a small API for showing report progress, descriptions
' and a Cancel button. The form is assigned through ProgressDialog, then ShowDialog or
' ShowDialog_WithParent sets blnDialogLoaded. Only after that do the Set, Show, Enable and Get
' members act on the form; before it, or after CloseDialog, they do nothing or return Nothing or
' 0. A Cancel click on the form is re-raised as onReportCollectionCanceled, which
' PerformanceReport handles.
Option Strict Off
Option Explicit On

Public Class ProcessingDialog

    ''' <summary>
    ''' Exposed only through the read-only CallBackProcedureName property.
    ''' </summary>
    Private Const CALLBACK_PROCEDURE_NAME As String = "PrepareReport"
    ''' <summary>
    ''' Gate checked by every method that touches the form; set by the show methods and cleared by
    ''' CloseDialog.
    ''' </summary>
    Private blnDialogLoaded As Boolean

    Public Event onReportCollectionCanceled()
    Private WithEvents objProgressDlg As frmProgressDialog

    Private blnShowCancelButton As Boolean
    Private blnCancelButtonEnabled As Boolean
    Private blnCancelButtonVisible As Boolean
    Private objDataCollectorObject As Object

    Private lngMaxProgressValue As Integer
    Private blnProgressBarVisible As Boolean
    ''' <summary>
    ''' Last percentage written to the title, so the title is rewritten only when the rounded
    ''' percentage changes.
    ''' </summary>
    Private lngCurrentPercentComplete As Integer

    Private blnSchedule As Boolean

    ''' <summary>
    ''' The flag and the bar change only while the form is loaded; calls made earlier are dropped,
    ''' not remembered.
    ''' </summary>
    Public Sub ShowProgressBar(ByVal blnShow As Boolean)
        If (Not objProgressDlg Is Nothing) Then
            If blnDialogLoaded Then
                blnProgressBarVisible = blnShow
                objProgressDlg.pbrProgress.Visible = blnShow
            End If
        End If
    End Sub

    Public Sub SetMaxProgressBarValue(ByVal lngValue As Integer)

        ' The handler is empty, so any error while setting the range ends the sub silently.
        On Error GoTo ErrorHandler

        ' Values of 0 or less leave the bar as it is. Minimum is set before Maximum, and Value is
        ' reset so the bar starts empty in the new range.
        If (lngValue > 0) Then
            If (Not objProgressDlg Is Nothing) Then
                If blnDialogLoaded Then
                    objProgressDlg.pbrProgress.Minimum = 0
                    objProgressDlg.pbrProgress.Maximum = lngValue
                    objProgressDlg.pbrProgress.Value = 0
                End If
            End If
        End If
ExitHere:
        Exit Sub

ErrorHandler:

    End Sub

    Public Sub SetTitle(ByVal strTitle As String)
        If (Not objProgressDlg Is Nothing) Then
            If blnDialogLoaded Then
                objProgressDlg.Text = strTitle
                objProgressDlg.Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Updates the bar, the percent title and the "Finished n of m" label from a completed count
    ''' and a total.
    ''' </summary>
    Public Sub SetProgress(ByVal lngCompleted As Integer, ByVal lngTotal As Integer)

        On Error GoTo ErrorHandler

        Dim lngPercentComplete As Integer
        Dim strTitleText As String
        Dim strProgText As String

        ' The lngTotal > 0 check guards the division below; a negative count or a zero total does
        ' nothing.
        If lngCompleted >= 0 And lngTotal > 0 Then
            If (Not objProgressDlg Is Nothing) Then
                If blnDialogLoaded Then
                    ' 1 of 3 gives 100/3 = 33.33, and CInt rounds it to 33; 2 of 3 gives 66.67,
                    ' rounded to 67. Value takes the raw count, so the bar's Maximum must already
                    ' be lngTotal, set through SetMaxProgressBarValue; if the count is out of
                    ' range, the error skips the label updates.
                    lngPercentComplete = CInt((lngCompleted * 100) / lngTotal)
                    objProgressDlg.pbrProgress.Value = lngCompleted

                    If lngCurrentPercentComplete <> lngPercentComplete Then
                        lngCurrentPercentComplete = lngPercentComplete
                        strTitleText = Space$(1) & lngPercentComplete & "% Complete"
                        objProgressDlg.Text = strTitleText
                    End If

                    strProgText = "Finished " & lngCompleted & " of " & lngTotal

                    objProgressDlg.lblCurrentProcessDescription.Text = strProgText
                    objProgressDlg.lblCurrentProcessDescription.Refresh()
                End If
            End If
        End If
ExitHere:
        Exit Sub

ErrorHandler:

    End Sub

    ''' <summary>
    ''' The flag is set before showing because a modal ShowDialog blocks until the form closes, and
    ''' progress updates made while it is open must pass the gate. gProcessingInfo gives the form a
    ''' reference back to this object.
    ''' </summary>
    Public Sub ShowDialog()
        If (Not objProgressDlg Is Nothing) Then
            blnDialogLoaded = True
            objProgressDlg.gProcessingInfo = Me
            ' Schedule mode shows the form without blocking, so the caller keeps running.
            If (IsScheduleMode) Then
                objProgressDlg.Show()
            Else
                objProgressDlg.ShowDialog()
            End If

            ' Lets a form shown without blocking paint before control returns; after a modal show,
            ' this runs only once the form has closed.
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub

    Public Sub ShowDialog_WithParent(ByVal parent As Windows.Forms.Form)
        If (Not objProgressDlg Is Nothing) Then
            blnDialogLoaded = True
            objProgressDlg.gProcessingInfo = Me
            objProgressDlg.ShowDialog(parent)
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' The flag is cleared before Close, so calls made after this one become no-ops.
    ''' </summary>
    Public Sub CloseDialog()

        If (Not objProgressDlg Is Nothing) Then
            If blnDialogLoaded Then
                blnDialogLoaded = False
                objProgressDlg.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Typed Object, but assigning it sets the WithEvents field, which hooks the new form's
    ''' OnCancelClicked handler. Under Option Strict Off, a value that is not a frmProgressDialog
    ''' fails only at run time.
    ''' </summary>
    Public Property ProgressDialog() As Object
        Get
            ProgressDialog = objProgressDlg
        End Get
        Set(ByVal Value As Object)
            objProgressDlg = Value
        End Set
    End Property

    Public Property DataCollectorObject() As Object
        Get
            DataCollectorObject = objDataCollectorObject
        End Get
        Set(ByVal Value As Object)
            objDataCollectorObject = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the flag only and does not touch the form; EnableCancelButton updates both the flag
    ''' and the button.
    ''' </summary>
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

    Public ReadOnly Property CallBackProcedureName() As String
        Get
            CallBackProcedureName = CALLBACK_PROCEDURE_NAME
        End Get
    End Property

    ''' <summary>
    ''' Called from the constructor: the form starts unloaded and the Cancel button starts enabled
    ''' and visible.
    ''' </summary>
    Private Sub SetInitialState()
        blnDialogLoaded = False
        blnCancelButtonEnabled = True
        blnCancelButtonVisible = True
    End Sub
    Public Sub New()
        MyBase.New()
        SetInitialState()
    End Sub
    ''' <summary>
    ''' Forwards the form's Cancel click to listeners of this class.
    ''' </summary>
    Private Sub objProgressDlg_OnCancelClicked() Handles objProgressDlg.OnCancelClicked
        If (Not objProgressDlg Is Nothing) Then
            RaiseEvent onReportCollectionCanceled()
        End If
    End Sub
    Public Sub SetReportDescription(ByVal strDescription As String)
        If (Not objProgressDlg Is Nothing) Then
            If blnDialogLoaded Then
                objProgressDlg.lblOverallProcessDescription.Text = strDescription
                objProgressDlg.lblOverallProcessDescription.Refresh()
            End If
        End If
    End Sub
    Public Sub SetReportItemDescription(ByVal strDescription As String)
        If (Not objProgressDlg Is Nothing) Then
            If blnDialogLoaded Then
                objProgressDlg.lblCurrentProcessDescription.Text = strDescription
                objProgressDlg.lblCurrentProcessDescription.Refresh()
            End If
        End If
    End Sub
    Public Sub EnableCancelButton(ByVal blnEnable As Boolean)
        If (Not objProgressDlg Is Nothing) Then
            If blnDialogLoaded Then
                blnCancelButtonEnabled = blnEnable
                objProgressDlg.cmdCancel.Enabled = blnEnable
            End If
        End If
    End Sub
    Public Sub ShowCancelButton(ByVal blnShow As Boolean)
        If (Not objProgressDlg Is Nothing) Then
            If blnDialogLoaded Then
                blnCancelButtonVisible = blnShow
                objProgressDlg.cmdCancel.Visible = blnShow
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the RichTextBox itself, so a caller can write to it directly; returns Nothing until
    ''' the form is shown.
    ''' </summary>
    Public Function GetReportNameIndicatorTextControl() As System.Windows.Forms.RichTextBox
        GetReportNameIndicatorTextControl = Nothing

        If (Not objProgressDlg Is Nothing) Then
            If blnDialogLoaded Then
                GetReportNameIndicatorTextControl = objProgressDlg.txtOverallProcessDescription
            End If
        End If

    End Function

    Public Function GetReportItemIndicatorTextControl() As System.Windows.Forms.RichTextBox
        GetReportItemIndicatorTextControl = Nothing

        If (Not objProgressDlg Is Nothing) Then
            If blnDialogLoaded Then
                GetReportItemIndicatorTextControl = objProgressDlg.txtCurrentProcessDescription
            End If

        End If

    End Function

    ''' <summary>
    ''' Each HWND getter returns the native handle as an Integer, or 0 while the form is not loaded.
    ''' </summary>
    Public Function GetCancelDialogHWND() As Integer
        GetCancelDialogHWND = 0

        If (Not objProgressDlg Is Nothing) Then
            If blnDialogLoaded Then
                GetCancelDialogHWND = objProgressDlg.Handle.ToInt32()
            End If
        End If
    End Function
    Public Function GetCancelButtonHWND() As Integer
        GetCancelButtonHWND = 0

        If (Not objProgressDlg Is Nothing) Then
            If blnDialogLoaded Then
                GetCancelButtonHWND = objProgressDlg.cmdCancel.Handle.ToInt32
            End If
        End If
    End Function

    Public Function GetReportNameIndicatorHWND() As Integer
        GetReportNameIndicatorHWND = 0

        If (Not objProgressDlg Is Nothing) Then
            If blnDialogLoaded Then
                GetReportNameIndicatorHWND = objProgressDlg.txtOverallProcessDescription.Handle.ToInt32
            End If
        End If

    End Function

    Public Function GetReportItemIndicatorHWND() As Integer
        GetReportItemIndicatorHWND = 0

        If (Not objProgressDlg Is Nothing) Then
            If blnDialogLoaded Then
                GetReportItemIndicatorHWND = objProgressDlg.txtCurrentProcessDescription.Handle.ToInt32()
            End If
        End If
    End Function

    ''' <summary>
    ''' Read by ShowDialog to choose a modal or non-blocking show; it must be set before that call.
    ''' </summary>
    Public Property IsScheduleMode() As Boolean
        Get
            IsScheduleMode = blnSchedule
        End Get
        Set(ByVal Value As Boolean)
            blnSchedule = Value
        End Set
    End Property
End Class
