' Code-behind for the login window: the cancel button closes the window, and any exception raised
' while closing is logged through WriteToLog instead of being rethrown.
Imports System.Windows.Controls
Imports Hyper_V_Suite_Common
Partial Public Class WLogin
    Public Event mLoginClosedEventHandler(ByVal sender As WLogin, ByVal e As EventArgs)
    Private Sub Btncancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Btncancel.Click
        Try
            Me.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ADAudit-mMainEx", "btncancel_Click")
        End Try
    End Sub
End Class
