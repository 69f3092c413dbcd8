' Holds a timestamp kept as text, a double value and a WPF brush.
Imports System.Windows.Media
Public Class PerformanceCharts
    Public Property strDatetime As String
    Public Property CounterValue As Double
    Public Property Color As SolidColorBrush
End Class
