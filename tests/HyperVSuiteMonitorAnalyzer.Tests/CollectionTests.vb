Imports Hyper_V_Suite_Common

''' <summary>
''' Collection for a monitor task as the runner and the UI call it through the analyzer's
''' VMMonitor and ImportCounter, from the stand-in Hyper-V host (this machine: VMs WEB01 and SQL01).
''' </summary>
Public Class CollectionTests

    Private Shared ReadOnly ThisHost As String = Environment.MachineName

    <Fact>
    Public Sub VMSummaryOfTheTaskIsStoredInItsCollectorTable()
        Using data As New DataFolder
            Dim monitor As New VMMonitor
            monitor.GObj_DataHandler = data.Handler
            monitor.CollectDataofPerformanceCounter("Nightly", "WORKGROUP", ThisHost, "", "", New List(Of String) From {"WEB01"},
                                                    New List(Of String), New List(Of CounterInstance), New Dictionary(Of String, String),
                                                    New List(Of String) From {"CPU Usage %", "Maximum Memory (MB)", "Assigned Memory (MB)"})
            Dim rows = data.Rows(data.Handler.GStr_Path & "Nightly_HyperVCollector.lst", "select * from tblVMSummaryMonitor")
            Assert.Single(rows)
            Assert.Equal("WEB01", rows(0)("VM Name"))
            Assert.Equal(ThisHost, rows(0)("Host Name"))
            Assert.NotEqual("", rows(0)("Maximum Memory (MB)"))
            Assert.NotEqual("", rows(0)("Time Stamped Recorded"))
        End Using
    End Sub

    ''' <summary>The counters selected for a task and host in the monitor schedule.</summary>
    Private Shared Sub SelectCounters(ByVal data As DataFolder, ByVal task As String, ByVal ParamArray counters()() As String)
        Dim schedule As String = data.Database("MonitorSchedule")
        For Each c In counters
            data.Execute(schedule, "insert into tblSelectedCounters ([Domain Name],[Host Name],[Task Name],[Counter Name],[Counter Variable],[Counters],[Counter Path]) values ('WORKGROUP','" & ThisHost & "','" & task & "','" & c(0) & "','" & c(1) & "','" & c(2) & "','\" & c(0) & "\" & c(1) & "')")
        Next
    End Sub

    <Fact>
    Public Sub LiveHostMemoryCollectionWritesAReadingIntoTheTaskTable()
        Using data As New DataFolder
            SelectCounters(data, "Live", {"Memory", "Available MBytes", "Host Memory"})
            Dim monitor As New VMMonitor
            monitor.GObj_DataHandler = data.Handler
            Dim formClosed As Boolean = False
            Assert.True(monitor.Collect("", True, 0, ThisHost, "WORKGROUP", "Host Memory", formClosed, "", "", New List(Of String), True, "Live"))
            Assert.True(formClosed)
            ' Mono's own performance counters read 0 for this host.
            Dim rows = data.Rows(data.Handler.GStr_Path & "Live_HyperVCollector.lst", "select * from tblHostMonitorMemory")
            Assert.Equal("WORKGROUP", rows.Single()("Domain Name"))
            Assert.Equal("0", rows(0)("Available MBytes"))
        End Using
    End Sub

    <Fact>
    Public Sub ImportedLogSamplesGoToTheTaskTablesOfTheirGroups()
        Using data As New DataFolder
            SelectCounters(data, "Imported", {"Memory", "Available MBytes", "Host Memory"}, {"Memory", "Pages/sec", "Host Memory"}, {"Processor", "% Processor Time", "Host Processor"})
            Dim log As String = Path.Combine(data.Root, "DataCollector01.csv")
            File.WriteAllLines(log, {
                """(PDH-CSV 4.0) (Coordinated Universal Time)(0)"",""\\HV\Memory\Available MBytes"",""\\HV\Memory\Pages/sec"",""\\HV\Processor(_Total)\% Processor Time"",""\\HV\Processor(0)\% Processor Time"",""\\HV\LogicalDisk(C:)\Free Megabytes""",
                """12/14/2026 10:00:00.000"",""2048"",""5"",""12.5"",""10"",""100""",
                """12/14/2026 10:00:15.000"",""1024"","" "",""20"",""18"",""90"""})
            Dim import As New ImportCounter
            import.GObj_DataHandler = data.Handler
            import.HostName = ThisHost
            import.DataCollector = "Imported"
            import.DataCollectorSet = "Hyper-V Monitor"
            import.LogFiles = New List(Of String) From {log}
            import.Collect()
            Dim collector As String = data.Handler.GStr_Path & "Imported_HyperVCollector.lst"
            Dim memory = data.Rows(collector, "select * from tblHostMonitorMemory order by [Time Stamped Recorded]")
            Assert.Equal({"2048", "1024"}, memory.Select(Function(r) r("Available MBytes")).ToArray())
            ' A blank value is no sample.
            Assert.Equal({"5", ""}, memory.Select(Function(r) r("Pages/sec")).ToArray())
            Dim processor = data.Rows(collector, "select * from tblHostMonitorProcessor where [Instance Name] = '_Total' order by [Time Stamped Recorded]")
            Assert.Equal({"12.5", "20"}, processor.Select(Function(r) r("% Processor Time")).ToArray())
            Assert.Equal(4, data.Rows(collector, "select * from tblHostMonitorProcessor").Count)
        End Using
    End Sub

End Class
