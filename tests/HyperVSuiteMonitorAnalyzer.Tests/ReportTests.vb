Imports Hyper_V_Suite_Common

''' <summary>
''' Performance reports of a monitor task as the UI asks the analyzer's PerformanceReport for them:
''' the readings in the task's collector file are summarized into the report file
''' (MonitorPerfReport.ark), one table per report and summary.
''' </summary>
Public Class ReportTests

    ' Two days of host memory readings, 3 and 4 December 2026 (a Thursday and a Friday).
    Private Shared Sub Collected(ByVal data As DataFolder)
        Dim collector As String = data.Database("DataCollector", "Nightly")
        data.Execute(collector, "Create Table [tblHostMonitorMemory] ([Domain Name] Text(255),[Host Name] Text(255),[Instance Name] Text(255),[Counter Category] Text(255),[Time Stamped Recorded] DateTime,[Available MBytes] Double,[Pages/sec] Double)",
                     "insert into tblHostMonitorMemory values ('WORKGROUP','HV01','','Memory',#2026-12-03 09:05:00#,1000,4)",
                     "insert into tblHostMonitorMemory values ('WORKGROUP','HV01','','Memory',#2026-12-03 09:20:00#,2000,6)",
                     "insert into tblHostMonitorMemory values ('WORKGROUP','HV01','','Memory',#2026-12-04 15:40:00#,4000,10)")
    End Sub

    ''' <summary>
    ''' The progress dialog runs the report when it is activated; with no window manager (Xvfb)
    ''' nothing activates it, so this does, as soon as it is open.
    ''' </summary>
    Private Shared Sub ActivateDialogWhenShown()
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each form As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms
                                       timer.Stop()
                                       form.GetType().GetMethod("OnActivated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form, {EventArgs.Empty})
                                       Exit For
                                   Next
                               End Sub
        timer.Start()
    End Sub

    Private Shared Function Report(ByVal data As DataFolder, ByVal type As String) As String
        Dim file As String = data.Database("PerformanceReports")
        Dim perf As New PerformanceReport
        perf.GObj_DataHandler = data.Handler
        perf.HostName = "HV01"
        perf.TaskName = "Nightly"
        perf.ISFromVM = False
        perf.SelectedCounterCategory = "Memory"
        perf.Counters = New Dictionary(Of String, String) From {{"Available MBytes", "Host Memory"}, {"Pages/sec", "Host Memory"}}
        perf.CounterInstance = New List(Of CounterInstance)
        perf.lstHost = New List(Of PerformanceCollection) From {New PerformanceCollection With {.HostName = "HV01", .TaskName = "Nightly"}}
        perf.lstReport = New Dictionary(Of String, String) From {{"Host Memory", "Host Memory"}}
        ActivateDialogWhenShown()
        perf.Collect("Host Memory", "", "", type, #12/1/2026#, #12/6/2026#)
        Return file
    End Function

    <Theory>
    <InlineData("Every 15 minutes of the day", "tblHostMemoryFifteenMinutesofday", "Summarize(By Every 15 minutes of the day)", "09:15-09:30", 2000.0, 6.0)>
    <InlineData("Every Half hour of the day", "tblHostMemoryHalfHourofday", "Summarize(By Every Half hour of the day)", "09:00-09:30", 1500.0, 5.0)>
    <InlineData("Every Hour of the day", "tblHostMemoryHourofday", "Summarize(By Every Hour of the day)", "15:00-16:00", 4000.0, 10.0)>
    <InlineData("Day", "tblHostMemoryDaily", "Summarize(By Day)", "12/03/2026", 1500.0, 5.0)>
    <InlineData("Day of week", "tblHostMemoryDayofWeek", "Summarize(By Day of week)", "Friday", 4000.0, 10.0)>
    <InlineData("Week", "tblHostMemoryWeekly", "Summarize(By Week)", "49", 2750.0, 7.5)>
    <InlineData("Month", "tblHostMemoryMontly", "Summarize(By Month)", "December", 2333.33, 6.67)>
    <InlineData("Do Not Summarize", "tblHostMemorySummarize", "Summarize(Raw Data)", "12/03/2026 09:05:00", 1000.0, 4.0)>
    Public Sub ReadingsAreSummarizedIntoTheReportTable(ByVal type As String, ByVal table As String, ByVal column As String, ByVal period As String, ByVal mbytes As Double, ByVal pages As Double)
        Using data As New DataFolder
            Collected(data)
            Dim file As String = Report(data, type)
            Dim row = data.Rows(file, "select * from [" & table & "] where [" & column & "] = '" & period & "'").Single()
            Assert.Equal(mbytes, Math.Round(CDbl(row("Available MBytes")), 2))
            ' "/" in a counter name is a space in the report's column.
            Assert.Equal(pages, Math.Round(CDbl(row("Pages sec")), 2))
        End Using
    End Sub

End Class
