Imports System.Windows.Media

''' <summary>An entry of the settings list: its caption and icon.</summary>
Public Class SettingsItem
    Public Property Text As String
    Public Property ImageSource As ImageSource
End Class
