''' <summary>
''' The runner's progress count: one step per report row of the task, up to Maximum.
''' </summary>
Public Class VssProgressControl
    Public Property Maximum As Integer
    Public Property Value As Integer

    Public Sub Initialize()
        Value = 0
    End Sub

    Public Sub Increment()
        If Value < Maximum Then Value += 1
    End Sub
End Class
