''' <summary>
''' The report scheduler's schedule page: task name, run-as account and password, schedule type
''' (ejr) with its interval, days of the month (ekb), week of the month (eke) and week day (ekf).
''' </summary>
Partial Public Class pgScheduleSettings
    Inherits System.Windows.Controls.Page

    Public objScheduleInfo As New ScheduleInfo
    Public userPassword As String

    ''' <summary>
    ''' Fills the schedule choices in the order the scheduler reads them by index: the schedule
    ''' types, the days 1-31, the weeks of a month and the week days.
    ''' </summary>
    Public Sub LoadScheduledItems()
        ejr.Items.Clear()
        For Each strType As String In New String() {"Daily", "Weekly", "Monthly", "Once", "At System startup", "At Logon", "When idle"}
            ejr.Items.Add(strType)
        Next
        ekb.Items.Clear()
        For iDay As Integer = 1 To 31
            ekb.Items.Add(iDay.ToString)
        Next
        eke.Items.Clear()
        For Each strWeek As String In New String() {"First", "Second", "Third", "Fourth", "Last"}
            eke.Items.Add(strWeek)
        Next
        ekf.Items.Clear()
        For Each strDay As String In New String() {"Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday", "Sunday"}
            ekf.Items.Add(strDay)
        Next
    End Sub

    Private Sub ejq_PasswordChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ejq.PasswordChanged
        userPassword = ejq.Password
    End Sub
End Class
