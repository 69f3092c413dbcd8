Imports System.Windows.Controls

Public Class Sample
    Inherits UserControl

    ''' <summary>
    ''' The control has no content beyond the empty grid in its markup.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
