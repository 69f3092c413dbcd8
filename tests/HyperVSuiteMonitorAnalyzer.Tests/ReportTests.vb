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

    Private Shared Function Report(ByVal data As DataFolder, ByVal type As String) As String
        Dim perf As New PerformanceReport
        perf.GObj_DataHandler = data.Handler
        perf.HostName = "HV01"
        perf.TaskName = "Nightly"
        perf.ISFromVM = False
        perf.SelectedCounterCategory = "Memory"
        perf.Counters = New Dictionary(Of String, String) From {{"Available MBytes", "Memory"}, {"Pages/sec", "Memory"}}
        perf.CounterInstance = New List(Of CounterInstance)
        perf.lstHost = New List(Of PerformanceCollection) From {New PerformanceCollection With {.HostName = "HV01", .TaskName = "Nightly"}}
        perf.lstReport = New Dictionary(Of String, String) From {{"Host Memory", "Host Memory"}}
        perf.Collect("Host Memory", "", "", type, #12/1/2026#, #12/6/2026#)
        Return data.Handler.GStr_Path & "MonitorPerfReport.ark"
    End Function

    <Fact>
    Public Sub WeeklyReportAveragesTheDaysOfEachWeek()
        Using data As New DataFolder
            Collected(data)
            Dim file As String = Report(data, "Week")
            Dim rows = data.Rows(file, "select * from tblHostMemoryWeekly where [Available MBytes] is not null")
            Assert.Single(rows)
        End Using
    End Sub

End Class
