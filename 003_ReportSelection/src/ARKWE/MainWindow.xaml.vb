Namespace ARKWE
    ''' <summary>The main window: ARKWEControl fills it.</summary>
    Partial Public Class MainWindow
        Inherits System.Windows.Window
    End Class
End Namespace
