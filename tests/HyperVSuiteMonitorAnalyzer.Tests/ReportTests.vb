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
    <InlineData("Do Not Summarize", "tblHostMemorySummarize", "Summarize(Raw Data)", "12/04/2026 15:40:00", 4000.0, 10.0)>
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

    <Theory>
    <InlineData("Every 15 minutes of the day", "tblHostMemoryFifteenMinutesofday", "Summarize(By Every 15 minutes of the day)", "10:00-10:15")>
    <InlineData("Every Half hour of the day", "tblHostMemoryHalfHourofday", "Summarize(By Every Half hour of the day)", "10:00-10:30")>
    <InlineData("Every Hour of the day", "tblHostMemoryHourofday", "Summarize(By Every Hour of the day)", "10:00-11:00")>
    <InlineData("Day", "tblHostMemoryDaily", "Summarize(By Day)", "12/05/2026")>
    Public Sub AReadingOfOnlyTheSecondCounterIsSummarizedUnderThatCounter(ByVal type As String, ByVal table As String, ByVal column As String, ByVal period As String)
        Using data As New DataFolder
            Collected(data)
            ' A reading without Available MBytes (the first counter), as imported logs can have.
            data.Execute(data.Database("DataCollector", "Nightly"),
                         "insert into tblHostMonitorMemory values ('WORKGROUP','HV01','','Memory',#2026-12-05 10:05:00#,NULL,8)")
            Dim file As String = Report(data, type)
            Dim row = data.Rows(file, "select * from [" & table & "] where [" & column & "] = '" & period & "'").Single()
            Assert.Equal(8.0, CDbl(row("Pages sec")))
            ' An empty counter cell is stored as 0 (FillDataTableinDB).
            Assert.Equal(0.0, CDbl(row("Available MBytes")))
        End Using
    End Sub

    <Fact>
    Public Sub AWeeklyHostReportHasOneRowAWeekForEachHost()
        Using data As New DataFolder
            Collected(data)
            data.Execute(data.Database("DataCollector", "Nightly"),
                         "insert into tblHostMonitorMemory values ('WORKGROUP','HV02','','Memory',#2026-12-03 10:05:00#,500,1)")
            Dim file As String = data.Database("PerformanceReports")
            Dim perf As New PerformanceReport With {.HostName = "HV01", .TaskName = "Nightly", .ISFromVM = False, .SelectedCounterCategory = "Memory",
                .Counters = New Dictionary(Of String, String) From {{"Available MBytes", "Host Memory"}, {"Pages/sec", "Host Memory"}},
                .CounterInstance = New List(Of CounterInstance),
                .lstHost = New List(Of PerformanceCollection) From {New PerformanceCollection With {.HostName = "HV01", .TaskName = "Nightly"}, New PerformanceCollection With {.HostName = "HV02", .TaskName = "Nightly"}},
                .lstReport = New Dictionary(Of String, String) From {{"Host Memory", "Host Memory"}}}
            perf.GObj_DataHandler = data.Handler
            ActivateDialogWhenShown()
            perf.Collect("Host Memory", "", "", "Week", #12/1/2026#, #12/6/2026#)
            Dim rows = data.Rows(file, "select * from [tblHostMemoryWeekly] where [Summarize(By Week)] = '49'")
            Assert.Equal({"HV01|2750", "HV02|500"}, rows.Select(Function(r) r("Host Name") & "|" & Math.Round(CDbl(r("Available MBytes")), 2)).OrderBy(Function(v) v))
        End Using
    End Sub

    <Fact>
    Public Sub TheRawVMSummaryReportHasEveryIntervalWithEachCounter()
        Using data As New DataFolder
            Dim collector As String = data.Database("DataCollector", "Nightly")
            ' The runner's collection (014) makes the task's VM summary table; no VM is read here.
            Dim monitor As New VMMonitor
            monitor.GObj_DataHandler = data.Handler
            monitor.CollectDataofPerformanceCounter("Nightly", "WORKGROUP", "HV01", "", "", New List(Of String), New List(Of String), New List(Of CounterInstance),
                                                    New Dictionary(Of String, String), New List(Of String) From {"CPU Usage %", "Maximum Memory (MB)"})
            For Each vm As String In {"WEB01", "SQL01"}
                For i As Integer = 1 To 4
                    data.Execute(collector, "insert into tblVMSummaryMonitor ([Domain Name],[Host Name],[VM Name],[CPU Usage %],[Maximum Memory (MB)],[Time Stamped Recorded]) values ('WORKGROUP','HV01','" & vm & "'," & i & "," & (1000 * i + If(vm = "WEB01", 0, 500)) & ",#2026-12-03 09:0" & i & ":00#)")
                Next
            Next
            Dim file As String = data.Database("PerformanceReports")
            ' CollectReportData of the report window, for the VM Summary of WEB01 and SQL01.
            Dim perf As New PerformanceReport With {.HostName = "HV01", .VMName = "WEB01", .TaskName = "Nightly", .ISFromVM = True, .SelectedCounterCategory = "VM Summary",
                .Counters = New Dictionary(Of String, String) From {{"CPU Usage %", "VM Summary"}, {"Maximum Memory (MB)", "VM Summary"}},
                .lstHost = New List(Of PerformanceCollection), .lstReport = New Dictionary(Of String, String) From {{"VM Summary", "VM Summary"}},
                .lstVM = New List(Of PerformanceCollection) From {New PerformanceCollection With {.HostName = "HV01", .VMName = "WEB01", .TaskName = "Nightly"}, New PerformanceCollection With {.HostName = "HV01", .VMName = "SQL01", .TaskName = "Nightly"}}}
            perf.GObj_DataHandler = data.Handler
            ActivateDialogWhenShown()
            perf.Collect("VM Summary", "", "", "Do Not Summarize", #12/1/2026#, #12/6/2026#)

            Dim rows = data.Rows(file, "select * from [tblVMSummarySummarize]")
            Assert.Equal({"SQL01|1|1500", "SQL01|2|2500", "SQL01|3|3500", "SQL01|4|4500", "WEB01|1|1000", "WEB01|2|2000", "WEB01|3|3000", "WEB01|4|4000"},
                         rows.Select(Function(r) r("VM Name") & "|" & r("CPU Usage %") & "|" & r("Maximum Memory (MB)")).OrderBy(Function(v) v))
        End Using
    End Sub

    <Fact>
    Public Sub AHostsHalfHourVMSummaryPutsEachDiskReadingInItsColumns()
        Using data As New DataFolder
            data.Execute(data.Database("DataCollector", "Nightly"), "Create Table [tblVMSummaryMonitor] ([Host Name] Text(255),[VM Name] Text(255),[Hard Disk Name] Text(255),[Time Stamped Recorded] DateTime,[CPU Usage %] Double)",
                         "insert into tblVMSummaryMonitor values ('HV01','WEB01','web.vhdx',#2026-12-03 09:05:00#,40)")
            Dim file As String = data.Database("PerformanceReports")
            data.Execute(file, "Create Table [tblHostSummary] ([Host Name] Text(255),[Hard Disk Name] Text(255),[Summarize(Every Half Hourly)] Text(255),[CPU Usage %] Double)")
            ' The data layer's host aggregation (no caller reaches it), with the fields CollectData sets.
            Dim perf As New Hyper_V_Suite_Monitor_DataCom.PerformanceReport With {.HostName = "HV01", .CounterInstance = New List(Of CounterInstance), .Valuelist = New List(Of KeyValuePair(Of String, Double)),
                .Counters = New Dictionary(Of String, String) From {{"CPU Usage %", "VM Summary"}}}
            Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            For Each field In {Tuple.Create("dtStartDate", CObj(#12/3/2026 9:00:00 AM#)), Tuple.Create("dtEndDate", CObj(#12/3/2026 10:00:00 AM#)), Tuple.Create("PerformanceDB", CObj(file)), Tuple.Create("_objProcessingDlg", CObj(New IxtaVik.ProcessingDialog))}
                perf.GetType().GetField(field.Item1, flags).SetValue(perf, field.Item2)
            Next
            perf.GetType().GetMethod("AggregateVMSummaryByhalfanHour", flags).Invoke(perf, {"VM Summary", "", "", False, "tblHostSummary", New List(Of PerformanceCollection) From {New PerformanceCollection With {.HostName = "HV01", .TaskName = "Nightly"}}})
            Assert.Equal({"HV01|web.vhdx|12/03/2026(09:00-09:30)|40"}, data.Rows(file, "select * from [tblHostSummary]").Select(Function(r) r("Host Name") & "|" & r("Hard Disk Name") & "|" & r("Summarize(Every Half Hourly)") & "|" & r("CPU Usage %")))
        End Using
    End Sub

    <Fact>
    Public Sub ANewReportSettingsFileHoldsTheTipFlagAndTheDefaultProperties()
        Using data As New DataFolder
            Dim file As String = data.Database("Filter")
            Assert.Equal({"Y"}, data.Rows(file, "select * from tblTipSetting").Select(Function(r) r("ShowTips")).ToArray())
            Assert.Equal({"ActionPaneAlertMSG", "AutoHideMode", "ShowActionPane", "ShowConfigPane", "Startup"},
                         data.Rows(file, "select * from tblCustomPropertySettings where [Property Value] = 'Y' order by [Property Name]").Select(Function(r) r("Property Name")).ToArray())
        End Using
    End Sub

End Class
