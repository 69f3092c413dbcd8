''' <summary>
''' Collection through the report managers as the scheduled run (017) drives them: CheckDb for the
''' category, then Collect without a window, from the stand-in Hyper-V host (this machine, with
''' the VMs WEB01 and SQL01) into the category's database, read back through the report's Query.
''' </summary>
Public Class CollectTests

    Private Shared ReadOnly ThisHost As String = Environment.MachineName

    Private Shared Function Collect(ByVal f As ReportFolder, ByVal report As Object, Optional ByVal refresh As Boolean = True) As String
        Dim status As String = ""
        Dim generated As String = ""
        f.Handler.CheckDb(".")
        Assert.True(report.Collect(status, refresh, 0, , , generated))
        Return status
    End Function

    ''' <param name="expect">Text the report's rows hold; "" for the permission tabs, whose NTFS
    ''' reading over \\host\c$ cannot run here.</param>
    <Theory>
    <InlineData("Summary", "Summary", "Windows Server 2016 Standard")>
    <InlineData("Summary", "Management", "Restart if previously active")>
    <InlineData("CurrentStatus", "Summary", "Running")>
    <InlineData("Memory", "Summary", "4096")>
    <InlineData("Networking", "Summary", "External LAN")>
    <InlineData("Networking", "Advanced Features", "Source")>
    <InlineData("Processor", "Summary", "64 bit capable")>
    <InlineData("Processor", "NUMA Topology", "8192 MB")>
    <InlineData("Processor", "Configuration", "Disabled")>
    <InlineData("HardDisk", "Summary", "WEB01.vhdx")>
    <InlineData("HardDisk", "Permissions", "")>
    <InlineData("IntegrationServices", "Summary", "Enabled")>
    <InlineData("Replication", "Summary", "HVHOST02")>
    <InlineData("Snapshots", "Summary", "WEB01 - Before update")>
    <InlineData("Snapshots", "Memory", "2048 MB")>
    <InlineData("Snapshots", "Network", "Network Adapter: [Static MAC:00155D010A01]")>
    <InlineData("Snapshots", "Replication", "Replicating")>
    <InlineData("Snapshots", "Processor", "WEB01 - Before update")>
    <InlineData("Snapshots", "Integration Services", "WEB01 - Before update")>
    <InlineData("Snapshots", "Management Actions", "0 Seconds")>
    <InlineData("Snapshots", "Permissions", "")>
    <InlineData("Snapshots", "Show All", "Startup Memory (MB) =2048")>
    <InlineData("VMSettings", "VMSettings", "C:\ISO\tools.iso")>
    Public Sub HostReportIsCollectedFromTheHost(ByVal resource As String, ByVal tab As String, ByVal expect As String)
        Using f As New ReportFolder()
            Dim report As Object = f.Report(resource, tab, host:=ThisHost)

            Assert.Equal("Done", Collect(f, report))

            Dim rows = f.Rows(f.Handler.DbName(resource), report.Query)
            If expect <> "" Then Assert.Contains(rows, Function(r) r.ContainsValue(expect))
        End Using
    End Sub

    <Fact>
    Public Sub RefreshReplacesOnlyTheEarlierRowsOfThatHost()
        Using f As New ReportFolder()
            f.Handler.CheckDb("DVDDrive")
            Dim database As String = f.Handler.DbName("DVDDrive")
            f.Execute(database,
                      "insert into tblVMDVDDriveInfo (DomainName, [Host Name], [VM Name]) values ('WORKGROUP', '" & ThisHost & "', 'OLD01')",
                      "insert into tblVMDVDDriveInfo (DomainName, [Host Name], [VM Name]) values ('WORKGROUP', 'HV2', 'APP01')")

            Collect(f, f.Report("DVDDrive", "Summary", host:=ThisHost))

            Dim vms = f.Rows(database, "select [VM Name] from tblVMDVDDriveInfo order by [VM Name]").Select(Function(r) r("VM Name"))
            Assert.Equal({"APP01", "SQL01", "WEB01"}, vms.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub DomainReportIsCollectedFromTheHostsChosenForTheDomain()
        Using f As New ReportFolder()
            f.Handler.CheckDb("Summary")
            f.Execute(f.Handler.DbName("Summary"), "insert into tblDomainSummaryHostsList (DomainName, [Host Name]) values ('WORKGROUP', '" & ThisHost & "')")
            Dim report As Object = f.Report("Summary", "Summary")
            Dim status As String = ""

            report.Collect(status, True, 0, 1)

            Assert.Equal("Done", status)
            Dim vms = f.Rows(f.Handler.DbName("Summary"), report.Query).Select(Function(r) r("VM Name"))
            Assert.Equal({"SQL01", "WEB01"}, vms.OrderBy(Function(v) v).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub WithoutRefreshAFinishedCollectionIsReused()
        Using f As New ReportFolder()
            Dim report As Object = f.Report("Memory", "Summary", host:=ThisHost, vm:="WEB01")
            Collect(f, report)
            f.Execute(f.Handler.DbName("Memory"), "update tblMemoryStatus set [Startup Memory (MB)] = 1")

            Assert.Equal("Done", Collect(f, report, refresh:=False))
            Assert.Equal("1", f.Rows(f.Handler.DbName("Memory"), report.Query).Single()("Startup Memory (MB)"))
        End Using
    End Sub

    <Fact>
    Public Sub AnUnknownHostGivesNoRowsAndItsErrorIsCleared()
        Using f As New ReportFolder()
            Dim report As Object = f.Report("HardDisk", "Summary", host:="NOSUCHHOST")

            Assert.Equal("Done", Collect(f, report))

            Assert.Empty(f.Rows(f.Handler.DbName("HardDisk"), report.Query))
            Assert.Empty(f.Rows(f.Handler.DbName("HardDisk"), "select * from tblError"))
            Assert.Contains("Unable to Bind to computer", f.Log)
        End Using
    End Sub

    <Fact>
    Public Sub NothingSelectedCollectsNothingAndKeepsTheStoredRows()
        Using f As New ReportFolder()
            f.Handler.CheckDb("Summary")
            f.Execute(f.Handler.DbName("Summary"), "insert into tblSummaryInfo (DomainName, [Host Name], [VM Name]) values ('WORKGROUP', 'HV1', 'WEB01')")
            Dim report As Object = f.Report("Summary", "Summary", host:="HV1")
            mVariables.IS_RESOURCE_HOST = False

            Assert.Equal("", Collect(f, report))
            Assert.Single(f.Rows(f.Handler.DbName("Summary"), "select * from tblSummaryInfo"))
            Assert.Empty(f.Rows(f.Handler.DbName("Summary"), "select * from tblStatus"))
        End Using
    End Sub

    ''' <summary>Each report manager returns when its final status read fails too.</summary>
    <Theory>
    <InlineData("Summary", "Summary")>
    <InlineData("CurrentStatus", "Summary")>
    <InlineData("Memory", "Summary")>
    <InlineData("Networking", "Summary")>
    <InlineData("Processor", "Summary")>
    <InlineData("HardDisk", "Summary")>
    <InlineData("IntegrationServices", "Summary")>
    <InlineData("DVDDrive", "Summary")>
    <InlineData("Replication", "Summary")>
    <InlineData("Snapshots", "Summary")>
    <InlineData("VMSettings", "VMSettings")>
    Public Sub CollectWithoutADataHandlerReturns(ByVal resource As String, ByVal tab As String)
        Using f As New ReportFolder()
            Dim report As Object = f.Report(resource, tab, host:=ThisHost)
            report.GObj_DataHandler = Nothing
            Dim run = System.Threading.Tasks.Task.Run(Sub()
                                                          Dim status As String = "", generated As String = ""
                                                          report.Collect(status, True, 0, , , generated)
                                                      End Sub)
            Assert.True(run.Wait(TimeSpan.FromSeconds(30)), resource & ": Collect did not return")
        End Using
    End Sub

    <Fact>
    Public Sub VMSettingsShowsOnlyTheRowsOfTheSavedFilter()
        Using f As New ReportFolder()
            f.Handler.CheckDb("Filter")
            f.Execute(f.Handler.DbName("Filter"),
                      "insert into tblFilter (RLevel, DomainName, [Host Name], STab, Sno, Conditions) values ('VMSettings', 'WORKGROUP', '" & ThisHost & "', 'VMSettings', 1, '[Attributes]=''Startup Memory (MB)''')")
            Dim report As Object = f.Report("VMSettings", "VMSettings", host:=ThisHost)
            Assert.Equal("Done", Collect(f, report))

            Dim rows = f.Rows(f.Handler.DbName("VMSettings"), report.Query)

            Assert.NotEmpty(rows)
            Assert.All(rows, Sub(r) Assert.Equal("Startup Memory (MB)", r("Attributes")))
        End Using
    End Sub
End Class
