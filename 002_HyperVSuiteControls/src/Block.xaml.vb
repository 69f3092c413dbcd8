Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Partial Public Class Block
    Inherits UserControl

    ''' <summary>
    ''' One segment of the Loading ring; its look is set in XAML.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Insert code required on object creation below this point.
    End Sub

End Class
