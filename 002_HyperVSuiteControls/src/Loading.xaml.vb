Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows

Public Partial Class Loading
    Inherits UserControl

    ''' <summary>
    ''' The XAML Loaded trigger starts the spin, which repeats forever.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Insert code required on object creation below this point.

    End Sub
End Class
