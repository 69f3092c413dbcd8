''' <summary>
''' Holds one measurement record: a numeric byte count, a timestamp kept as text, and the host,
''' counter and instance names it belongs to. Generate creates a new record carrying only the value
''' and timestamp, leaving the three names for the caller to set.
''' </summary>
Public Class PerfCounter
    Private _ByteCount As Double
    Public Property ByteCount() As Double
        Get
            Return _ByteCount
        End Get
        Set(value As Double)
            _ByteCount = value
        End Set
    End Property

    ''' <summary>
    ''' Stored exactly as supplied with no parsing or format check, so comparing records by time
    ''' requires the caller to convert it.
    ''' </summary>
    Private _Timestamp As String
    Public Property Timestamp() As String
        Get
            Return _Timestamp
        End Get
        Set(value As String)
            _Timestamp = value
        End Set
    End Property

    Private _HostName As String
    Public Property HostName() As String
        Get
            Return _HostName
        End Get
        Set(value As String)
            _HostName = value
        End Set
    End Property

    Private _Counter As String
    Public Property Counter() As String
        Get
            Return _Counter
        End Get
        Set(value As String)
            _Counter = value
        End Set
    End Property

    Private _InstanceName As String
    Public Property InstanceName() As String
        Get
            Return _InstanceName
        End Get
        Set(value As String)
            _InstanceName = value
        End Set
    End Property

    ''' <summary>
    ''' Reads none of this instance's fields; Generate(512, ts) returns a new object with ByteCount
    ''' 512 and Timestamp ts, while HostName, Counter and InstanceName stay Nothing.
    ''' </summary>
    Public Function Generate(ByVal value As Double, ByVal timeStamp As String) As PerfCounter
        Dim result As New PerfCounter
        With result
            .ByteCount = value
            .Timestamp = timeStamp
        End With
        Return result
    End Function


End Class
