Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Threading

Partial Public Class SmallLoading
    Inherits UserControl

    Private ReadOnly _timer As DispatcherTimer
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _timer = New DispatcherTimer(DispatcherPriority.ContextIdle, Dispatcher)
        ' 36 degrees every 75 ms gives one full turn per 750 ms.
        _timer.Interval = New TimeSpan(0, 0, 0, 0, 75)
    End Sub
    'starts the animation timer
    Private Sub StartAnimation()
        ' Every start adds a Tick handler, so each start must be matched by a stop.
        AddHandler _timer.Tick, AddressOf AnimationTimerTick
        _timer.Start()
    End Sub
    'stops the animation timer
    Private Sub StopAnimation()
        _timer.Stop()
        RemoveHandler _timer.Tick, AddressOf AnimationTimerTick
    End Sub
    'rotates the spinner to create the animation effect
    Private Sub AnimationTimerTick(sender As Object, e As System.EventArgs)
        SpinnerRotate.Angle = (SpinnerRotate.Angle + 36) Mod 360
    End Sub
    Private Sub WaitingPctVisible_Changed(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' NewValue carries the new IsVisible value, so the timer runs only while shown.
        Dim waitingIsVisible As Boolean = CBool(e.NewValue)
        If waitingIsVisible Then
            StartAnimation()
        Else
            StopAnimation()
        End If
    End Sub
    'Sets the dots to the correct location in a circle
    Private Sub Canvas_Loaded(sender As Object, e As RoutedEventArgs)
        'Correctly position the dot as a point on a circle
        Utility(Dot1, Math.PI, 0, Math.PI * 2 / 5.0)
        Utility(Dot2, Math.PI, 2, Math.PI * 2 / 5.0)
        Utility(Dot3, Math.PI, 4, Math.PI * 2 / 5.0)
        Utility(Dot4, Math.PI, 6, Math.PI * 2 / 5.0)
    End Sub
    'Math calculating the correct position on the circle
    Private Sub Utility(elli As Shapes.Ellipse, theta As Double, offset As Double, stepsize As Double)
        ' Top-left corners lie on a circle of radius 5 around (5,5); Dot1 at theta pi lands at
        ' Left 5, Top 0.
        elli.SetValue(Canvas.LeftProperty, 5 + Math.Sin(theta + (offset * stepsize)) * 5)
        elli.SetValue(Canvas.TopProperty, 5 + Math.Cos(theta + (offset * stepsize)) * 5)
    End Sub
    'Removes handler for animation timer
    Private Sub Canvas_Unloaded(sender As Object, e As RoutedEventArgs)
        StopAnimation()
    End Sub
End Class
