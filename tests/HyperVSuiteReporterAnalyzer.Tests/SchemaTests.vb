''' <summary>The Access databases (.ark/.src files) DataHandler.CheckDb lays out for each report category.</summary>
Public Class SchemaTests

    <Theory>
    <InlineData("Summary", "VMSummaryInfo.ark", "tblSummaryInfo,tblManagementInfo,tblStatus,tblError,tblServers")>
    <InlineData("Processor", "VMProcessorInfo.ark", "tblProcessorInfo,tblNUMATopology,tblConfiguration,tblStatus")>
    <InlineData("Networking", "VMNetworkingStatus.ark", "tblVMNetworkingStatus,tblAdvancedFeatures,tblStatus")>
    <InlineData("HardDisk", "VMHardDiskInfo.ark", "tblHardDiskInfo,tblHardDiskACL,tblStatus")>
    <InlineData("Snapshots", "VMSnapshotsInfo.ark", "tblSnapshotsInfo,tblSnapshotsACLInfo,tblSnapshotMemoryInfo,tblSnapshotAllInfo,tblStatus")>
    <InlineData("Filter", "HyperVInfo.src", "tblFilter,tblCustomView,tblScheduledReports,tblScheduleTaskDetails,tblHostsCredential")>
    Public Sub CheckDbCreatesTheDatabaseOfACategory(ByVal category As String, ByVal file As String, ByVal tables As String)
        Using f As New ReportFolder()
            Assert.True(f.Handler.CheckDb(category))
            Dim database As String = f.Handler.DbName(category)
            Assert.Equal(f.Folder & "\" & file, database)
            For Each table In tables.Split(","c)
                Assert.Empty(f.Rows(database, "select * from [" & table & "]"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub CheckDbLeavesAnExistingSettingsFileAndItsRows()
        Using f As New ReportFolder()
            f.Handler.CheckDb("Filter")
            Dim database As String = f.Handler.DbName("CustomView")
            f.Execute(database, "insert into tblCustomView (RLevel, DomainName, STab, SFields) values ('Memory', 'WORKGROUP', 'Summary', '[VM Name]')")
            Assert.True(f.Handler.CheckDb("CustomView"))
            Assert.Equal("[VM Name]", f.Rows(database, "select SFields from tblCustomView").Single()("SFields"))
        End Using
    End Sub
End Class
