''' <summary>
''' Holds four independent string values (a host name, a counter name, a counter variable and
''' attributes), each exposed as a read/write property over its own private field. There is no
''' validation or logic, so setters accept Nothing or empty strings unchanged, and any property
''' never set returns Nothing.
''' </summary>
Public Class CounterClass

    Dim _hostName As String
    Public Property HostName() As String
        Get
            HostName = _hostName
        End Get
        Set(ByVal value As String)
            _hostName = value
        End Set
    End Property

    Dim _counterName As String
    Public Property CounterName() As String
        Get
            CounterName = _counterName
        End Get
        Set(ByVal value As String)
            _counterName = value
        End Set
    End Property

    Dim _counterVariable As String
    Public Property CounterVariable() As String
        Get
            CounterVariable = _counterVariable
        End Get
        Set(ByVal value As String)
            _counterVariable = value
        End Set
    End Property

    Dim _attributes As String
    Public Property Attributes() As String
        Get
            Attributes = _attributes
        End Get
        Set(ByVal value As String)
            _attributes = value
        End Set
    End Property

End Class
