Imports System.Windows.Controls
Imports System.Windows.Controls.DataVisualization
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.ComponentModel


Partial Public Class chartcontrol
    Inherits UserControl

    ''' <summary>
    ''' Only loads the XAML; no series or axes are added here.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
