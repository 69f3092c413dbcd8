' Holds simple data classes for logged-on user sessions, SMTP settings and a task's open stream
' writers with its start and end times. ValidatorStreamInfo turns the two time strings into an
' elapsed-time text, so both must be set before GetTotalTimeElapsed is called.
Imports System.IO
Imports System.Data.SqlClient
Imports System.ComponentModel
Public Class LoggedOnUsersDetails
    Public userName As String
    Public sessionStartTime As DateTime
End Class

Public Class EmailSettings
    Property SMTPServer As String
    Property FromAddress As String
End Class

Public Class ValidatorStreamInfo
    Property OpenStream As StreamWriter
    Property OpenValidatorStream As StreamWriter
    Property OpenTaskUpdaterStream As StreamWriter
    Property TaskStartTime As String
    Property TaskEndTime As String
    ''' <summary>
    ''' Returns an empty string if either time is missing or cannot be parsed; parse errors are
    ''' logged through WriteToLog and not rethrown.
    ''' </summary>
    Public Function GetTotalTimeElapsed() As String
        Dim timeElapsed As String = String.Empty
        Try
            If Not String.IsNullOrEmpty(TaskStartTime) AndAlso Not String.IsNullOrEmpty(TaskEndTime) Then
                Dim ts As TimeSpan
                ' Both strings are parsed with the current culture, so they must be in that
                ' culture's date format.
                Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
                Dim dtfinish As DateTime = Convert.ToDateTime(TaskEndTime, culture)
                ts = dtfinish.Subtract(Convert.ToDateTime(TaskStartTime, culture))
                ' Example: start 10:00:00 and end 11:02:03 on the next day give "01.01:02:03".
                timeElapsed = String.Format("{0:00}.{1:00}:{2:00}:{3:00}", ts.Days, ts.Hours, ts.Minutes, ts.Seconds)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ValidatorStreamInfo", "GetTotalTimeElapsed")
        End Try
        Return timeElapsed
    End Function
End Class
