Imports Hyper_V_Suite_Common

''' <summary>
''' Each job collects from the stand-in Hyper-V host (this machine: VMs WEB01 and SQL01) into a
''' report database, as 015 calls the collectors: properties, then CollectData, which returns
''' when the progress dialog has run PrepareReport.
''' </summary>
Public Class CollectorTests

    Private Shared ReadOnly ThisHost As String = Environment.MachineName

    Private Shared Sub Collect(ByVal collector As Object, ByVal db As ReportDatabase, ByVal tab As String, Optional ByVal vm As String = Nothing, Optional ByVal host As String = Nothing, Optional ByVal scanOption As Short = 0)
        mVariables.IS_RESOURCE_DOMAIN = (vm Is Nothing AndAlso host Is Nothing AndAlso scanOption > 0)
        mVariables.IS_RESOURCE_VM = vm IsNot Nothing
        mVariables.IS_RESOURCE_HOST = Not mVariables.IS_RESOURCE_DOMAIN AndAlso Not mVariables.IS_RESOURCE_VM
        collector.AppPath = db.Folder & "\"
        collector.DomainName = "WORKGROUP"
        collector.HostName = If(host, ThisHost)
        If vm IsNot Nothing Then collector.VMName = vm
        collector.CollectData("Report", "Report", tab, db.File, scanOption, True, 1)
    End Sub

    Private Shared Function VMs(ByVal db As ReportDatabase, ByVal table As String) As String()
        Return db.Rows("select [VM Name] from " & table & " order by [VM Name]").Select(Function(r) r("VM Name")).ToArray()
    End Function

    <Fact>
    Public Sub SummaryOfAHostHasARowForEachVMAndItsStatus()
        Using db As New ReportDatabase("Summary")
            Collect(New VMSummaryInfo(), db, "Summary")
            Dim rows = db.Rows("select * from tblSummaryInfo order by [VM Name]")
            Assert.Equal({"SQL01", "WEB01"}, rows.Select(Function(r) r("VM Name")).ToArray())
            Assert.Equal("Running", rows(1)("State"))
            Assert.Equal("OK", rows(1)("Heartbeat"))
            Assert.Equal("No", rows(1)("Clustered"))
            Assert.Equal("D", db.Rows("select ReportStatus from tblStatus")(0)("ReportStatus"))
        End Using
    End Sub

    <Fact>
    Public Sub ManagementActionsOfOneVM()
        Using db As New ReportDatabase("Summary")
            Collect(New VMSummaryInfo(), db, "Management", vm:="WEB01")
            Dim rows = db.Rows("select * from tblManagementInfo")
            Assert.Single(rows)
            Assert.NotEqual("", rows(0)("Automatic Start Action"))
            Assert.Equal("WEB01", db.Rows("select Src from tblStatus")(0)("Src"))
        End Using
    End Sub

    <Fact>
    Public Sub CurrentStatusOfAHost()
        Using db As New ReportDatabase("CurrentStatus")
            Collect(New VMCurrentStatusInfo(), db, "Summary")
            Dim rows = db.Rows("select * from tblCurrentStatus where [VM Name] = 'WEB01'")
            Assert.NotEqual("", rows.Single()("Up Time"))
        End Using
    End Sub

    <Fact>
    Public Sub ReplicationOfAHost()
        Using db As New ReportDatabase("Replication")
            Collect(New VMReplicationStatusInfo(), db, "Summary")
            Assert.Equal({"SQL01", "WEB01"}, VMs(db, "tblReplicationInfo"))
        End Using
    End Sub

    ''' <summary>mfunctions.GetReplicationDetails gives WEB01's replication state (3), not its NUMA node count (1).</summary>
    <Fact>
    Public Sub ReplicationDetailsOfAVMGiveItsReplicationState()
        Dim args As Object() = {ThisHost, "WEB01", "", "", ""}
        GetType(VMSummaryInfo).Assembly.GetType("ARKWE_Hyper_V_reporter.DataCom.mfunctions").GetMethod("GetReplicationDetails").Invoke(Nothing, args)
        Assert.Equal("3", args(4))
    End Sub

    <Fact>
    Public Sub MemoryOfAHost()
        Using db As New ReportDatabase("Memory")
            Collect(New VMMemoryStatusInfo(), db, "Summary")
            Assert.Equal({"SQL01", "WEB01"}, VMs(db, "tblMemoryStatus"))
        End Using
    End Sub

    <Fact>
    Public Sub NetworkingOfAHost()
        Using db As New ReportDatabase("Networking")
            Collect(New VMNetworkingStatusInfo(), db, "Summary")
            Assert.Contains("WEB01", VMs(db, "tblVMNetworkingStatus"))
        End Using
    End Sub

    <Fact>
    Public Sub ProcessorOfAHost()
        Using db As New ReportDatabase("Processor")
            Collect(New VMProcessorInfo(), db, "Summary")
            Assert.Contains("WEB01", VMs(db, "tblProcessorInfo"))
        End Using
    End Sub

    <Fact>
    Public Sub HardDisksOfAHost()
        Using db As New ReportDatabase("HardDisk")
            Collect(New VMHardDiskInfo(), db, "Summary")
            Assert.Contains("WEB01", VMs(db, "tblHardDiskInfo"))
        End Using
    End Sub

    <Fact>
    Public Sub IntegrationServicesOfAHost()
        Using db As New ReportDatabase("IntegrationServices")
            Collect(New VMIntegerationServicesInfo(), db, "Summary")
            Assert.Contains("WEB01", VMs(db, "tblIntegerationServices"))
        End Using
    End Sub

    <Fact>
    Public Sub DVDDrivesOfAHost()
        Using db As New ReportDatabase("DVDDrive")
            Collect(New VMDVDDriveInfo(), db, "Summary")
            Assert.Contains("WEB01", VMs(db, "tblVMDVDDriveInfo"))
        End Using
    End Sub

    ''' <summary>Every tab of the snapshots report, for a whole host.</summary>
    <Theory>
    <InlineData("Summary", "tblSnapshotsInfo")>
    <InlineData("Memory", "tblSnapshotMemoryInfo")>
    <InlineData("Network", "tblSnapshotNetworkInfo")>
    <InlineData("Processor", "tblSnapshotProcessorInfo")>
    <InlineData("Replication", "tblSnapshotReplicationInfo")>
    <InlineData("Integration Services", "tblSnapshotIntegrationInfo")>
    <InlineData("Management Actions", "tblSnapshotManagementInfo")>
    <InlineData("Show All", "tblSnapshotAllInfo")>
    Public Sub SnapshotsOfAHost(ByVal tab As String, ByVal table As String)
        Using db As New ReportDatabase("Snapshots")
            Collect(New VMSnapshotsInfo(), db, tab)
            Assert.Contains("WEB01", VMs(db, table))
        End Using
    End Sub

    <Fact>
    Public Sub VMSettingsOfAHostMakeAColumnForEachVM()
        Using db As New ReportDatabase("VMSettings")
            Collect(New VMSettingsInfo(), db, "VMSettings")
            Dim rows = db.Rows("select * from [" & ThisHost & "-tblAllSettingInfo]")
            Assert.True(rows.Count > 0)
            Assert.True(rows(0).ContainsKey("WEB01"))
        End Using
    End Sub

    <Fact>
    Public Sub AnUnknownHostIsRecordedAsAnError()
        Using db As New ReportDatabase("Summary")
            Collect(New VMSummaryInfo(), db, "Summary", host:="NOSUCHHOST")
            Assert.Empty(db.Rows("select * from tblSummaryInfo"))
            Assert.Equal("NOSUCHHOST", db.Rows("select Src from tblError")(0)("Src"))
        End Using
    End Sub

    <Fact>
    Public Sub ADomainSummaryCollectsItsChosenHosts()
        Using db As New ReportDatabase("CurrentStatus")
            db.Execute("insert into tblDomainSummaryHostsList (DomainName, [Host Name]) values ('WORKGROUP', '" & ThisHost & "')")
            Collect(New VMCurrentStatusInfo(), db, "Summary", scanOption:=1)
            Assert.Equal({"SQL01", "WEB01"}, VMs(db, "tblCurrentStatus"))
            Assert.Equal("WORKGROUP", db.Rows("select Src from tblStatus")(0)("Src"))
        End Using
    End Sub

    <Fact>
    Public Sub AdvancedFeaturesOfAVMOnAHostThatIsNotHyperVWriteNoRow()
        Using db As New ReportDatabase("Networking")
            Collect(New VMNetworkingStatusInfo(), db, "Advanced Features", vm:="WEB01", host:="FILESRV01")
            Assert.Empty(db.Rows("select * from tblAdvancedFeatures"))
        End Using
    End Sub

    ''' <summary>Show All of one VM and the host's Management Actions read the snapshot's actions on a v2 host.</summary>
    <Fact>
    Public Sub ShowAllOfOneVMHasTheSnapshotsStopAction()
        Using db As New ReportDatabase("Snapshots")
            Collect(New VMSnapshotsInfo(), db, "Show All", vm:="WEB01")
            Dim actions = db.Rows("select [Management Actions] from tblSnapshotAllInfo where [VM Name] = 'WEB01'").Select(Function(r) r("Management Actions")).ToArray()
            Assert.Contains("Automatic Start Action =Nothing", actions)
            Assert.Contains("Automatic Stop Action =Shutdown", actions)
        End Using
    End Sub

    <Fact>
    Public Sub SnapshotManagementActionsOfAV2Host()
        Using db As New ReportDatabase("Snapshots")
            Collect(New VMSnapshotsInfo(), db, "Management Actions")
            Dim row = db.Rows("select * from tblSnapshotManagementInfo where [Snapshot Name] = 'WEB01 - Before update'").Single()
            Assert.Equal("Nothing", row("Automatic Start Action"))
            Assert.Equal("Shutdown", row("Automatic Stop Action"))
        End Using
    End Sub

    <Fact>
    Public Sub SnapshotMemoryBufferOfAHostIsAPercentage()
        Using db As New ReportDatabase("Snapshots")
            Collect(New VMSnapshotsInfo(), db, "Memory")
            Dim row = db.Rows("select * from tblSnapshotMemoryInfo where [Snapshot Name] = 'WEB01 - Before update'").Single()
            Assert.Equal("2048 MB", row("Startup Memory"))
            Assert.Equal("20", row("Memory Buffer"))
        End Using
    End Sub
End Class
