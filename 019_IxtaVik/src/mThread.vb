''' <summary>
''' Creates the progress window on the thread that runs it; PrepareReport hands run to the window's
''' Invoke when the window belongs to another thread.
''' </summary>
Friend Class mThread
    Public span As frmProgressDialog

    Public Sub run()
        span = New frmProgressDialog
    End Sub
End Class
