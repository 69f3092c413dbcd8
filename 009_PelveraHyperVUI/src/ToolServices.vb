Imports System.Windows.Input

''' <summary>
''' Services of the tool window for work a window starts on another thread: the application's
''' busy pointer, which the window clears when the work has ended.
''' </summary>
Public Class ToolServices
    Public Sub StartProgressBar()
        Mouse.OverrideCursor = Cursors.AppStarting
    End Sub
End Class
