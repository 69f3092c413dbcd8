' Adds a nested class to the VMSettingsReport user control that pairs an Image control with a Name
' string.
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Partial Public Class VMSettingsReport
    Inherits System.Windows.Controls.UserControl

#Region "Classes"
    Class MyTreeItem
        ''' <summary>
        ''' The type is a WPF Image control, not a bitmap source.
        ''' </summary>
        Public Property Img As System.Windows.Controls.Image
        Public Property Name As String
    End Class
#End Region

End Class
