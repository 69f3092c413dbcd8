''' <summary>
''' Acts on a window once it is shown (from the modal loop that shows it). After 20 s without it,
''' every open window is closed so that the test fails instead of hanging.
''' </summary>
Module Ui
    Public Sub WhenShown(ByVal name As String, ByVal act As Action(Of Form))
        Dim timer As New Timer With {.Interval = 100}
        Dim ticks As Integer = 0
        AddHandler timer.Tick, Sub()
                                   Dim found As Form = Nothing
                                   For Each f As Form In Application.OpenForms
                                       If f.Visible AndAlso (f.Name = name OrElse f.GetType().Name = name) Then found = f
                                   Next
                                   ticks += 1
                                   If found IsNot Nothing OrElse ticks > 200 Then
                                       timer.Stop()
                                       timer.Dispose()
                                       If found IsNot Nothing Then
                                           act(found)
                                       Else
                                           For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                               f.Close()
                                           Next
                                       End If
                                   End If
                               End Sub
        timer.Start()
    End Sub

    Public Function Find(Of T As Control)(ByVal parent As Control, ByVal name As String) As T
        Return CType(parent.Controls.Find(name, True)(0), T)
    End Function

    Public Sub Click(ByVal form As Form, ByVal text As String)
        For Each button As Button In form.Controls.OfType(Of Button)()
            If button.Text.Replace("&", "") = text Then
                button.PerformClick()
                Return
            End If
        Next
    End Sub
End Module
