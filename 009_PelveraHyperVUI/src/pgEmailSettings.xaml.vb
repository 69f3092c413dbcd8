Imports System.Windows
Imports System.Windows.Controls
Partial Public Class pgEmailSettings
    Inherits Page


    ''' <summary>
    ''' Only builds the controls. This page holds no saving or loading logic.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.


    End Sub
End Class
