Namespace ARKWE
    ''' <summary>
    ''' The AD reporter's start: opens MainWindow, which hosts ARKWEControl; the WinForms dialogs
    ''' the control opens get the visual styles of the program.
    ''' </summary>
    Partial Public Class App
        Inherits System.Windows.Application

        Private Sub App_Startup(ByVal sender As Object, ByVal e As System.Windows.StartupEventArgs) Handles Me.Startup
            System.Windows.Forms.Application.EnableVisualStyles()
        End Sub
    End Class
End Namespace
