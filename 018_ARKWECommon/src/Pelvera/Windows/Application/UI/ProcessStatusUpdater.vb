Imports System.Threading

Namespace Global.Pelvera.Windows.Application.UI

    ''' <summary>
    ''' Where ProcessStart runs: on a thread of its own while the status window stays responsive, or
    ''' on the thread that called StartProcess (for work that touches that thread's controls).
    ''' </summary>
    Public Enum ProcessStartThreadUsage
        newThread = 0
        baseThread = 1
    End Enum

    Public Class ProcessStartEventArgs
        Inherits EventArgs

        Private ReadOnly mProcessName As String
        Private ReadOnly mArgument As Object

        Public Sub New(ByVal processName As String, ByVal argument As Object)
            mProcessName = processName
            mArgument = argument
        End Sub

        ''' <summary>
        ''' The name given to StartProcess; handlers dispatch on it.
        ''' </summary>
        Public ReadOnly Property ProcessName() As String
            Get
                Return mProcessName
            End Get
        End Property

        Public ReadOnly Property Argument() As Object
            Get
                Return mArgument
            End Get
        End Property
    End Class

    Public Class ProcessCancelEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' Runs one named piece of work behind a modal status window (UpdaterUI). StartProcess shows the
    ''' window over the owner, raises ProcessStart and closes the window when the handler returns;
    ''' it returns to the caller only then. OnProcessStatusUpdate sets the window's status text from
    ''' any thread. The Cancel button (CanCancel) raises ProcessCancel; CancelProcess ends the work.
    ''' </summary>
    Public Class ProcessStatusUpdater

        Public Event ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs)
        Public Event ProcessCancel(ByVal sender As Object, ByVal e As ProcessCancelEventArgs)

        Private ReadOnly mThreadUsage As ProcessStartThreadUsage
        Private ReadOnly mUI As ProcessStatusForm
        Private mWorker As Thread
        Private mCancelled As Boolean

        Public Sub New(ByVal topMost As Boolean, Optional ByVal threadUsage As ProcessStartThreadUsage = ProcessStartThreadUsage.newThread)
            mThreadUsage = threadUsage
            mUI = New ProcessStatusForm()
            mUI.TopMost = topMost
            AddHandler mUI.CancelClicked, Sub() RaiseEvent ProcessCancel(Me, New ProcessCancelEventArgs())
        End Sub

        ''' <summary>
        ''' The status window; the owner of prompts and message boxes shown while the work runs.
        ''' </summary>
        Public ReadOnly Property UpdaterUI() As Global.System.Windows.Forms.Form
            Get
                Return mUI
            End Get
        End Property

        Public Property CanCancel() As Boolean
            Get
                Return mUI.cmdCancel.Visible
            End Get
            Set(ByVal value As Boolean)
                OnUI(Sub() mUI.cmdCancel.Visible = value)
            End Set
        End Property

        Public Property MarqueeStyle() As Boolean
            Get
                Return mUI.pbStatus.Style = Global.System.Windows.Forms.ProgressBarStyle.Marquee
            End Get
            Set(ByVal value As Boolean)
                OnUI(Sub() mUI.pbStatus.Style = If(value, Global.System.Windows.Forms.ProgressBarStyle.Marquee, Global.System.Windows.Forms.ProgressBarStyle.Blocks))
            End Set
        End Property

        Public Property ShowProgressBar() As Boolean
            Get
                Return mUI.pbStatus.Visible
            End Get
            Set(ByVal value As Boolean)
                OnUI(Sub() mUI.pbStatus.Visible = value)
            End Set
        End Property

        ''' <summary>
        ''' True once CancelProcess has ended the current work.
        ''' </summary>
        Public ReadOnly Property Cancelled() As Boolean
            Get
                Return mCancelled
            End Get
        End Property

        ''' <summary>
        ''' Shows the status window modally over owner (a window, or Nothing) and runs ProcessStart
        ''' with processName and argument; returns when the work has ended.
        ''' </summary>
        Public Sub StartProcess(ByVal owner As Object, ByVal processName As String, ByVal argument As Object)
            Dim args As New ProcessStartEventArgs(processName, argument)
            mCancelled = False
            mUI.lblStatus.Text = String.Empty
            mUI.PendingStart = Sub()
                                   If mThreadUsage = ProcessStartThreadUsage.baseThread Then
                                       Try
                                           RaiseEvent ProcessStart(Me, args)
                                       Finally
                                           mUI.Close()
                                       End Try
                                   Else
                                       mWorker = New Thread(Sub()
                                                                Try
                                                                    RaiseEvent ProcessStart(Me, args)
                                                                Catch ex As ThreadAbortException
                                                                    Thread.ResetAbort()
                                                                Finally
                                                                    OnUI(Sub() mUI.Close())
                                                                End Try
                                                            End Sub)
                                       mWorker.IsBackground = True
                                       mWorker.SetApartmentState(ApartmentState.STA)
                                       mWorker.Start()
                                   End If
                               End Sub
            Dim ownerWindow As Global.System.Windows.Forms.IWin32Window = TryCast(owner, Global.System.Windows.Forms.IWin32Window)
            If ownerWindow Is Nothing Then
                mUI.StartPosition = Global.System.Windows.Forms.FormStartPosition.CenterScreen
                mUI.ShowDialog()
            Else
                mUI.StartPosition = Global.System.Windows.Forms.FormStartPosition.CenterParent
                mUI.ShowDialog(ownerWindow)
            End If
            If mWorker IsNot Nothing Then
                mWorker.Join()
                mWorker = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Shows text as the current status; may be called from any thread.
        ''' </summary>
        Public Sub OnProcessStatusUpdate(ByVal text As String)
            OnUI(Sub()
                     mUI.lblStatus.Text = text
                     mUI.lblStatus.Refresh()
                 End Sub)
        End Sub

        ''' <summary>
        ''' Ends the running work: a worker thread is aborted and the status window closes.
        ''' </summary>
        Public Sub CancelProcess()
            mCancelled = True
            Dim worker As Thread = mWorker
            If worker IsNot Nothing AndAlso worker.IsAlive AndAlso worker IsNot Thread.CurrentThread Then
                worker.Abort()
            Else
                OnUI(Sub() mUI.Close())
            End If
        End Sub

        Private Sub OnUI(ByVal action As Action)
            If mUI.InvokeRequired Then
                mUI.Invoke(action)
            Else
                action()
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The status window of ProcessStatusUpdater: a status line, a progress bar and a Cancel button.
    ''' </summary>
    Friend Class ProcessStatusForm
        Inherits Global.System.Windows.Forms.Form

        Friend lblStatus As New Global.System.Windows.Forms.Label()
        Friend pbStatus As New Global.System.Windows.Forms.ProgressBar()
        Friend cmdCancel As New Global.System.Windows.Forms.Button()
        Friend PendingStart As Action
        Friend Event CancelClicked()

        Public Sub New()
            Me.Text = "Please wait"
            Me.FormBorderStyle = Global.System.Windows.Forms.FormBorderStyle.FixedDialog
            Me.ControlBox = False
            Me.ShowInTaskbar = False
            Me.ClientSize = New Size(380, 110)
            lblStatus.SetBounds(12, 10, 356, 40)
            pbStatus.SetBounds(12, 52, 356, 18)
            pbStatus.MarqueeAnimationSpeed = 30
            cmdCancel.SetBounds(293, 78, 75, 24)
            cmdCancel.Text = "Cancel"
            cmdCancel.Visible = False
            AddHandler cmdCancel.Click, Sub() RaiseEvent CancelClicked()
            Me.Controls.AddRange(New Global.System.Windows.Forms.Control() {lblStatus, pbStatus, cmdCancel})
        End Sub

        Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
            MyBase.OnVisibleChanged(e)
            If Me.Visible AndAlso PendingStart IsNot Nothing Then
                Dim start As Action = PendingStart
                PendingStart = Nothing
                Me.BeginInvoke(start)
            End If
        End Sub
    End Class

End Namespace
