' Pairs a text label with the WPF brush used to colour it.
Imports System.Windows.Media
Public Class CollectionSeries
    Public Property Legend As String
    Public Property Color As SolidColorBrush
End Class
