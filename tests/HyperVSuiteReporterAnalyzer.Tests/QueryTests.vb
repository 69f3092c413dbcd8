''' <summary>
''' The report managers' queries read the rows the collectors wrote, with the custom view
''' (tblCustomView) and filter (tblFilter) saved for the report tab in HyperVInfo.src.
''' </summary>
Public Class QueryTests

    <Theory>
    <InlineData("Summary", "Summary", "tblSummaryInfo")>
    <InlineData("Summary", "Management", "tblManagementInfo")>
    <InlineData("CurrentStatus", "Summary", "tblCurrentStatus")>
    <InlineData("Memory", "Summary", "tblMemoryStatus")>
    <InlineData("Networking", "Summary", "tblVMNetworkingStatus")>
    <InlineData("Processor", "Summary", "tblProcessorInfo")>
    <InlineData("HardDisk", "Summary", "tblHardDiskInfo")>
    <InlineData("IntegrationServices", "Summary", "tblIntegerationServices")>
    <InlineData("DVDDrive", "Summary", "tblVMDVDDriveInfo")>
    <InlineData("Replication", "Summary", "tblReplicationInfo")>
    <InlineData("Snapshots", "Summary", "tblSnapshotsInfo")>
    Public Sub HostReportShowsTheSavedColumnsOfTheFilteredRows(ByVal resource As String, ByVal tab As String, ByVal table As String)
        Using f As New ReportFolder()
            f.Handler.CheckDb(resource)
            f.Handler.CheckDb("Filter")
            Dim database As String = f.Handler.DbName(resource)
            f.Execute(database,
                      "insert into " & table & " (DomainName, [Host Name], [VM Name], [State]) values ('WORKGROUP', 'HV1', 'WEB01', 'Running')",
                      "insert into " & table & " (DomainName, [Host Name], [VM Name], [State]) values ('WORKGROUP', 'HV1', 'SQL01', 'Turned off')",
                      "insert into " & table & " (DomainName, [Host Name], [VM Name], [State]) values ('WORKGROUP', 'HV2', 'APP01', 'Running')")
            f.Execute(f.Handler.DbName("Filter"),
                      "insert into tblCustomView (RLevel, DomainName, [Host Name], STab, SFields) values ('" & resource & "', 'WORKGROUP', 'HV1', '" & tab & "', '[VM Name], [State]')",
                      "insert into tblFilter (RLevel, DomainName, [Host Name], STab, Sno, Conditions) values ('" & resource & "', 'WORKGROUP', 'HV1', '" & tab & "', 1, '[State]=''Running''')")

            Dim report As Object = f.Report(resource, tab, host:="HV1")
            Dim rows = f.Rows(database, report.Query)

            Assert.True(report.IsCustomized)
            Assert.True(report.IsFiltered)
            Assert.Equal({"VM Name", "State"}, rows.Single().Keys.ToArray())
            Assert.Equal("WEB01", rows.Single()("VM Name"))
        End Using
    End Sub

    <Fact>
    Public Sub VMReportWithoutASavedViewShowsTheDefaultColumnsOfThatVM()
        Using f As New ReportFolder()
            f.Handler.CheckDb("CurrentStatus")
            Dim database As String = f.Handler.DbName("CurrentStatus")
            f.Execute(database,
                      "insert into tblCurrentStatus (DomainName, [Host Name], [VM Name], [State], [CPU Usage (%)]) values ('WORKGROUP', 'HV1', 'WEB01', 'Running', 12)",
                      "insert into tblCurrentStatus (DomainName, [Host Name], [VM Name], [State], [CPU Usage (%)]) values ('WORKGROUP', 'HV1', 'SQL01', 'Turned off', 0)")

            Dim report As Object = f.Report("CurrentStatus", "Summary", host:="HV1", vm:="WEB01")
            Dim row = f.Rows(database, report.Query).Single()

            Assert.False(report.IsCustomized)
            Assert.Equal("12", row("CPU Usage (%)"))
            Assert.Equal(10, row.Count)
        End Using
    End Sub
End Class
