Imports System.Windows.Forms

''' <summary>
''' The processing dialog starts its collector's job when it is activated; with no window manager
''' (Xvfb) nothing activates it, so this does, as soon as it is open (from the modal loop that
''' shows it). After 30 s without it, every open window is closed so that a test fails instead
''' of hanging.
''' </summary>
Module Ui
    Public Sub ActivateDialogWhenShown()
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
        Dim ticks As Integer = 0
        AddHandler timer.Tick, Sub()
                                   ticks += 1
                                   For Each form As Form In Application.OpenForms
                                       timer.Stop()
                                       form.GetType().GetMethod("OnActivated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form, {EventArgs.Empty})
                                       WhenStuck()
                                       Exit Sub
                                   Next
                                   If ticks > 300 Then timer.Stop()
                               End Sub
        timer.Start()
    End Sub

    Private Sub WhenStuck()
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 30000}
        AddHandler timer.Tick, Sub()
                                   timer.Stop()
                                   For Each form As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                       form.Close()
                                   Next
                               End Sub
        timer.Start()
    End Sub
End Module
