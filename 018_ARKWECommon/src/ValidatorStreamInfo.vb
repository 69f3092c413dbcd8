''' <summary>
''' Carries one validation task's state: three writers, which this class holds but never opens or
''' closes, and the task's start and end times as text. Callers must set both times before calling
''' GetTotalTimeElapsed.
''' </summary>
Public Class ValidatorStreamInfo
    Private _OpenStream As System.IO.StreamWriter
    Private _OpenValidatorStream As System.IO.StreamWriter
    Private _OpenTaskUpdaterStream As System.IO.StreamWriter
    ''' <summary>
    ''' Times are kept as strings and parsed only when the elapsed time is asked for, so they must
    ''' be in a form the current culture can read.
    ''' </summary>
    Private _TaskStartTime As String
    Private _TaskEndTime As String

    Public Property OpenStream() As System.IO.StreamWriter
        Get
            Return _OpenStream
        End Get
        Set(ByVal value As System.IO.StreamWriter)
            _OpenStream = value
        End Set
    End Property

    Public Property OpenValidatorStream() As System.IO.StreamWriter
        Get
            Return _OpenValidatorStream
        End Get
        Set(ByVal value As System.IO.StreamWriter)
            _OpenValidatorStream = value
        End Set
    End Property

    Public Property OpenTaskUpdaterStream() As System.IO.StreamWriter
        Get
            Return _OpenTaskUpdaterStream
        End Get
        Set(ByVal value As System.IO.StreamWriter)
            _OpenTaskUpdaterStream = value
        End Set
    End Property

    Public Property TaskStartTime() As String
        Get
            Return _TaskStartTime
        End Get
        Set(ByVal value As String)
            _TaskStartTime = value
        End Set
    End Property

    Public Property TaskEndTime() As String
        Get
            Return _TaskEndTime
        End Get
        Set(ByVal value As String)
            _TaskEndTime = value
        End Set
    End Property

    Public Function GetTotalTimeElapsed() As String
        Dim strElapsedTime As String = String.Empty
        Dim tsElapsed As TimeSpan
        Dim objCulture As System.Globalization.CultureInfo
        Try
            ' If either time is missing, the result stays the empty string.
            If Not String.IsNullOrEmpty(TaskStartTime) AndAlso Not String.IsNullOrEmpty(TaskEndTime) Then
                objCulture = System.Globalization.CultureInfo.CurrentCulture
                ' Both times are parsed with the current culture, so text written under another
                ' culture may fail or be misread.
                Dim dtEndTime As DateTime = Convert.ToDateTime(TaskEndTime, objCulture)
                tsElapsed = dtEndTime.Subtract(Convert.ToDateTime(TaskStartTime, objCulture))
                ' Example: a start of 10:00:00 and an end of 12:03:05 the next day give 1 day
                ' 2:03:05, formatted as 01.02:03:05. An end before the start gives negative parts.
                Dim strFormat As String = "{0:00}.{1:00}:{2:00}:{3:00}"
                Dim arrValues(3) As Object
                arrValues(0) = tsElapsed.Days
                arrValues(1) = tsElapsed.Hours
                arrValues(2) = tsElapsed.Minutes
                arrValues(3) = tsElapsed.Seconds
                strElapsedTime = String.Format(strFormat, arrValues)
            End If
        Catch ex As Exception
            ' A parse failure is logged and the empty string is returned, because strElapsedTime
            ' is assigned only after every step succeeds.
            mGlob.WriteToLog(Err.Number, Err.Description, "ValidatorStreamInfo", "GetTotalTimeElapsed")
        End Try
        Return strElapsedTime
    End Function
End Class
