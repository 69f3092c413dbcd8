Imports Hyper_V_Suite_Common

''' <summary>
''' The collector's own rules: the task's tables are made once and kept, logs that need relog
''' (not on this machine) import nothing, and a raw VM summary keeps each counter in its column.
''' </summary>
Public Class CollectorTests

    Private Shared ReadOnly ThisHost As String = Environment.MachineName

    Private Shared Function NewDataFolder() As String
        Dim root As String = Path.Combine(Path.GetTempPath(), "HyperVMonitorDataComTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(root, "Hyper-V"))
        mGlob.CommonAppDataPath = root
        ARKWECommon.mGlob.CommonAppDataPath = root
        File.WriteAllText(Path.Combine(root, "ARKWEConfiguration.xml"), "<?xml version=""1.0""?><Configuration><CommonAppDataPath>" & root & "</CommonAppDataPath></Configuration>")
        ADConnectionManager.BackEndDatabase = 0
        Return root
    End Function

    Private Shared Function Count(ByVal file As String, ByVal table As String, Optional ByVal where As String = "") As Integer
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file)
        Dim rs As Object = cn.Execute("select count(*) from [" & table & "]" & where)
        Count = CInt(rs.Fields(0).Value)
        cn.Close()
    End Function

    <Fact>
    Public Sub EachCollectionOfATaskAddsToTheTablesMadeAtItsFirst()
        Dim root As String = NewDataFolder()
        Try
            For i As Integer = 1 To 2
                Dim monitor As New VMMonitor
                monitor.CollectPerformanceCounterforHost("Hourly", "WORKGROUP", "", ThisHost, "", "", New List(Of String) From {"WEB01", "SQL01"},
                                                         New List(Of String), New List(Of CounterInstance), New Dictionary(Of String, String),
                                                         New List(Of String) From {"CPU Usage %"})
            Next
            Assert.Equal(4, Count(mGlob.CurrentPath("Hourly_HyperVCollector.lst", True), "tblVMSummaryMonitor"))
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

    ''' <summary>
    ''' Raw VM summary of one disk: the second counter has a reading where the first has none,
    ''' and that reading stays in the second counter's column.
    ''' </summary>
    <Fact>
    Public Sub ALaterCounterWithMoreReadingsKeepsThemInItsOwnColumn()
        Dim root As String = NewDataFolder()
        Try
            Dim collector As String = mGlob.CurrentPath("Raw_HyperVCollector.lst", True)
            Dim reports As String = mGlob.CurrentPath("MonitorPerfReport.ark", True)
            CreateObject("ADOX.Catalog").Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & collector)
            CreateObject("ADOX.Catalog").Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & reports)
            Dim cn As Object = CreateObject("ADODB.Connection")
            cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & collector)
            cn.Execute("Create Table [tblVMSummaryMonitor] ([Host Name] Text(255),[VM Name] Text(255),[Hard Disk Name] Text(255),[CPU Usage %] Double,[Memory Demand (MB)] Double,[Time Stamped Recorded] DateTime)")
            cn.Execute("insert into tblVMSummaryMonitor values ('HV01','WEB01','web01.vhdx',5,512,#2026-12-03 09:05:00#)")
            cn.Execute("insert into tblVMSummaryMonitor values ('HV01','WEB01','web01.vhdx',Null,640,#2026-12-03 09:20:00#)")
            cn.Close()
            Dim perf As New PerformanceReport With {.ISFromVM = True,
                .Counters = New Dictionary(Of String, String) From {{"CPU Usage %", "VM Summary"}, {"Memory Demand (MB)", "VM Summary"}},
                .lstVM = New List(Of PerformanceCollection) From {New PerformanceCollection With {.HostName = "HV01", .VMName = "WEB01", .TaskName = "Raw"}}}
            perf.CollectData("VM Summary", "", "", "Do Not Summarize", reports, collector, #12/1/2026#, #12/6/2026#)
            ' The 09:20 row holds 640 as Memory Demand and no CPU Usage.
            Assert.Equal(1, Count(reports, "tblVMSummarySummarize", " where [Memory Demand (MB)] = 640 and [CPU Usage %] is null"))
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub ABinaryLogIsConvertedByRelogAndWithoutItNothingIsImported()
        Dim root As String = NewDataFolder()
        Try
            Dim schedule As String = mGlob.CurrentPath("ScheduleMonitor.lst", True)
            CreateObject("ADOX.Catalog").Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & schedule)
            Dim cn As Object = CreateObject("ADODB.Connection")
            cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & schedule)
            cn.Execute("Create Table [tblSelectedCounters] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [Task Name] Text(255),[Counter Name] memo,[Counter Variable] memo,[Counters] Text(255),[Counter Path] memo)")
            cn.Execute("insert into tblSelectedCounters values ('WORKGROUP','" & ThisHost & "','','Imported','Memory','Available MBytes','Host Memory','\Memory\Available MBytes')")
            cn.Close()
            Dim log As String = Path.Combine(root, "DataCollector01.blg")
            File.WriteAllBytes(log, {0, 1, 2, 3})
            Dim import As New ImportCounter With {.HostName = ThisHost, .DataCollector = "Imported", .LogFiles = New List(Of String) From {log}}
            import.CollectData()
            ' The task's table is made, and stays empty.
            Assert.Equal(0, Count(mGlob.CurrentPath("Imported_HyperVCollector.lst", True), "tblHostMonitorMemory"))
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

End Class
