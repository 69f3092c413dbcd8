''' <summary>
''' Carries one counter reading as settable properties: its host, VM, instance, name, category,
''' numeric value and timestamp, with no validation or behavior.
''' </summary>
Public Class AnalyzerCounter
    Public Property HostName As String
    Public Property VMName As String
    Public Property InstanceName As String
    Public Property CounterName As String
    Public Property CounterValue As Double
    Public Property CounterCategory As String
    Public Property GeneratedDateTime As DateTime

End Class
