''' <summary>
''' Holds one measured value with its time and host, counter, instance and VM labels; Generate
''' builds a fresh sample carrying only value and time.
''' </summary>
Public Class CollectorSample
    
    Public Property ByteCount As Double
    Public Property Timestamp As DateTime
    Public Property HostName As String
    Public Property Counter As String
    Public Property InstanceName As String
    Public Property VMName As String


    ''' <summary>
    ''' Reads no fields of the current instance, and the returned sample's four string labels stay
    ''' Nothing until the caller sets them.
    ''' </summary>
    Public Function Generate(ByVal value As Double, ByVal timeStamp As DateTime) As CollectorSample
        Dim result = New CollectorSample()
        With result
            .ByteCount = value
            .Timestamp = timeStamp
        End With
        Return result
    End Function
End Class
