' Progress window that, on its first activation, disables its cancel button and starts its
' BackgroundWorker, then closes itself when the worker completes, first showing a message box if
' the worker failed. The cancel button raises OnCancelClicked, which ProcessingDialog1 relays,
' then requests worker cancellation and closes with DialogResult Cancel. ProcessingDialog1 sets
' gProcessingInfo before showing the form and reaches directly into pbrProgress, cmdCancel and
' lblOverallProcessDescription.
Imports System.Threading.Thread
Imports System.ComponentModel

Public Class frmProgressDialog1

    Public gProcessingInfo As ProcessingDialog1

    'to prevent the problem 
    'of loading the form'
    Dim bTwiceActivated As Boolean
    Dim bIsRunning As Boolean
    Dim bIncludeProgressBar As Boolean
    Dim sCaption As String
    Public Event OnCancelClicked()

    Private Sub frmProgressDialg_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated

        ' Activated fires each time the form regains focus; the flag limits the startup steps to
        ' the first activation after Load.
        If bTwiceActivated Then Exit Sub
        bTwiceActivated = True
        Me.Refresh()

        Me.Cursor = Cursors.Default
        System.Windows.Forms.Application.DoEvents()

        ' Any earlier enable is overridden here; ProcessingDialog1.EnableCancelButton can turn the
        ' button back on.
        Me.cmdCancel.Enabled = False
        'Reset
        If Not Me.BackgroundWorker1.IsBusy Then
            Me.BackgroundWorker1.RunWorkerAsync()
            bIsRunning = True
        End If
    End Sub

    Private Sub frmProgressDialg_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        bTwiceActivated = False
    End Sub

    Public Property IncludeProgressBar() As Boolean
        Get
            IncludeProgressBar = bIncludeProgressBar
        End Get
        Set(ByVal Value As Boolean)
            ' The setter can only show the bar; setting False records the value but leaves the bar
            ' visible.
            If Value Then
                Me.pbrProgress.Visible = Value
            End If
            bIncludeProgressBar = Value
        End Set
    End Property

    ''' <summary>
    ''' CInt throws OverflowException for counts above Integer.MaxValue.
    ''' </summary>
    Public Sub InitializeProgressBar(ByVal maxCount As Long)
        Me.pbrProgress.Style = ProgressBarStyle.Continuous
        Me.pbrProgress.Maximum = CInt(maxCount)

    End Sub

    ''' <summary>
    ''' Despite its name, this runs when the BackgroundWorker is disposed and closes the form.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles BackgroundWorker1.Disposed
        Me.Close()
    End Sub

    Private Sub backgroundWorker1_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles BackgroundWorker1.DoWork

    End Sub
    Private Sub backgroundWorker1_ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged

    End Sub
    Private Sub backgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        ' On cancellation nothing happens here, because CloseClick has already closed the form.
        If e.Cancelled Then
            'The user canceled the operation.
        ElseIf e.Error IsNot Nothing Then
            ' There was an error during the operation.
            Dim msg As String = String.Format("An error occurred: {0}", e.Error.Message)
            MessageBox.Show(msg)
            Me.Close()
        Else
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Raising the event first lets ProcessingDialog1's listeners react before the form closes.
    ''' CancelAsync only sets CancellationPending; the work itself must check it.
    ''' </summary>
    Private Sub CloseClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        RaiseEvent OnCancelClicked()
        Me.BackgroundWorker1.CancelAsync()

        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Sets the button directly, without updating the flag that ProcessingDialog1 records.
    ''' </summary>
    Public Function CancelButtonEnabled(ByVal blnCancelEnabled As Boolean)
        If blnCancelEnabled Then
            Me.cmdCancel.Enabled = True
        Else
            Me.cmdCancel.Enabled = False
        End If

    End Function
End Class
