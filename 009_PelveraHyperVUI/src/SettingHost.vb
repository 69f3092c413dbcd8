''' <summary>A host offered in the performance report's host list, ticked to be reported on.</summary>
Public Class SettingHost
    Public Property HostName As String
    Public Property IsChecked As Boolean

    Public Overrides Function ToString() As String
        Return HostName
    End Function
End Class
