''' <summary>
''' Wraps one frmProgressDialog1 form, which must be assigned through ProgressDialog before anything
''' else has an effect, and tracks whether it is currently shown in bIsRunning. ShowDialog or
''' ShowDialog_WithParent set that flag, hand the form a back-reference to this wrapper and display
''' it. The setters then write straight into the form's progress bar, description label and cancel
''' button, but only while the flag is set. CloseDialog clears the flag and closes the form. A
''' cancel click on the form is relayed to callers as onReportCollectionCanceled.
''' </summary>
Public Class ProcessingDialog1

    Private Const PROCEDURE = "PrepareReport"
    ''' <summary>
    ''' Gate for every setter below: when False they silently do nothing, so they have no effect
    ''' before ShowDialog and none after CloseDialog.
    ''' </summary>
    Private bIsRunning As Boolean
    Public Event onReportCollectionCanceled()

    ''' <summary>
    ''' WithEvents makes the form's OnCancelClicked reach objProgressDlg_OnCancelClicked, and the
    ''' handler follows whichever form is currently assigned.
    ''' </summary>
    Private WithEvents objProgressDlg As frmProgressDialog1

    Dim bIsInitialized As Boolean
    Dim lCurrentCount As Integer
    Dim bIncludeProgressBar As Boolean
    Dim lMaxCount As Integer

    Public Sub ShowProgressBar(ByVal blnShow As Boolean)
        If Me.objProgressDlg IsNot Nothing Then
            If bIsRunning Then
                bIncludeProgressBar = blnShow
                Me.objProgressDlg.pbrProgress.Visible = blnShow
            End If
        End If
    End Sub

    ''' <summary>
    ''' A second call while running closes the current form and builds a fresh one instead of
    ''' reusing it. Schedule mode shows the form without blocking; otherwise ShowDialog blocks until
    ''' the form closes.
    ''' </summary>
    Public Sub ShowDialog(ByVal IsScheduleMode As Boolean)
        If Me.objProgressDlg IsNot Nothing Then
            If Not bIsRunning Then
                bIsRunning = True
            Else
                ' in this situation a bug was solved'
                Me.objProgressDlg.Close()
                Dim f = New frmProgressDialog1
                ' Assigning the WithEvents field detaches the cancel handler from the old form and
                ' attaches it to the new one.
                Me.objProgressDlg = f
            End If
            Me.objProgressDlg.gProcessingInfo = Me

            If IsScheduleMode Then
                Me.objProgressDlg.Show()
            Else
                Me.objProgressDlg.ShowDialog()
            End If

            ' Pumps pending window messages so the form is painted before control returns to the
            ' caller.
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Unlike ShowDialog, this sets the flag unconditionally and never replaces the form; the
    ''' parent becomes the modal owner.
    ''' </summary>
    Public Sub ShowDialog_WithParent(ByVal parent As System.Windows.Forms.Form)
        If Me.objProgressDlg IsNot Nothing Then
            bIsRunning = True
            Me.objProgressDlg.gProcessingInfo = Me
            Me.objProgressDlg.ShowDialog(parent)
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' The flag is cleared before Close, so any setter called afterwards is a no-op.
    ''' </summary>
    Public Sub CloseDialog()
        If Me.objProgressDlg IsNot Nothing Then
            If bIsRunning Then
                bIsRunning = False
                Me.objProgressDlg.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Typed Object, but the value is stored in a frmProgressDialog1 field, so anything other than
    ''' such a form or Nothing fails at assignment.
    ''' </summary>
    Public Property ProgressDialog() As Object
        Get
            ProgressDialog = Me.objProgressDlg
        End Get
        Set(ByVal Value As Object)
            Me.objProgressDlg = Value
        End Set
    End Property
    Dim mDataCollectorObject As Object
    Public Property DataCollectorObject() As Object
        Get
            DataCollectorObject = mDataCollectorObject
        End Get
        Set(ByVal Value As Object)
            mDataCollectorObject = Value
        End Set
    End Property


    Dim bCancelButtonEnabled As Boolean
    Public Property CancelButtonEnabled() As Boolean
        Get
            CancelButtonEnabled = bCancelButtonEnabled
        End Get
        Set(ByVal Value As Boolean)
            bCancelButtonEnabled = Value
        End Set
    End Property


    Dim bCancelButtonVisible As Boolean
    Public Property CancelButtonVisible() As Boolean
        Get
            CancelButtonVisible = bCancelButtonVisible
        End Get
        Set(ByVal Value As Boolean)
            bCancelButtonVisible = Value
        End Set
    End Property


    Public ReadOnly Property CallBackProcedureName() As String
        Get
            ' Always return a string constant for the procedure name.
            CallBackProcedureName = PROCEDURE
        End Get

    End Property

    ''' <summary>
    ''' Defaults: not running, cancel button recorded as enabled and visible.
    ''' </summary>
    Private Sub setupProgressDialog()
        bIsRunning = False
        bCancelButtonEnabled = True
        bCancelButtonVisible = True
    End Sub

    Public Sub New()
        setupProgressDialog()

    End Sub


    Private Sub objProgressDlg_OnCancelClicked() Handles objProgressDlg.OnCancelClicked
        ' Guards against an event arriving after the form reference was cleared.
        If Me.objProgressDlg Is Nothing Then
            Exit Sub
        End If
        RaiseEvent onReportCollectionCanceled()
    End Sub
    ''' <summary>
    ''' Refresh repaints the label at once, so the text shows even while the caller keeps the UI
    ''' thread busy.
    ''' </summary>
    Public Sub SetReportDescription(ByVal strDescription As String)
        If Me.objProgressDlg IsNot Nothing Then
            If bIsRunning Then
                Me.objProgressDlg.lblOverallProcessDescription.Text = strDescription
                Me.objProgressDlg.lblOverallProcessDescription.Refresh()
            End If
        End If
    End Sub

    Public Sub SetReportItemDescription(ByVal strDescription As String)
        If Me.objProgressDlg IsNot Nothing Then
            If bIsRunning Then
            End If
        End If

    End Sub
    ''' <summary>
    ''' Keeps bCancelButtonEnabled in step with the real button, but only while running.
    ''' </summary>
    Public Sub EnableCancelButton(ByVal blnEnable As Boolean)
        If Me.objProgressDlg IsNot Nothing Then
            If bIsRunning Then
                bCancelButtonEnabled = blnEnable
                Me.objProgressDlg.cmdCancel.Enabled = blnEnable
            End If
        End If
    End Sub
    Public Sub ShowCancelButton(ByVal blnShow As Boolean)
        If Me.objProgressDlg IsNot Nothing Then
            If bIsRunning Then
                bCancelButtonVisible = blnShow
                Me.objProgressDlg.cmdCancel.Visible = blnShow
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns 0 when there is no form or it is not running; otherwise it returns the form's window
    ''' handle as a 32-bit integer.
    ''' </summary>
    Public Function GetCancelDialogHWND() As Integer
        GetCancelDialogHWND = 0
        If Me.objProgressDlg IsNot Nothing Then
            If bIsRunning Then
                GetCancelDialogHWND = Me.objProgressDlg.Handle.ToInt32
            End If
        End If

    End Function


End Class
