''' <summary>
''' Report criteria and query building: saved filters (tblFilter) narrow a category's query, and
''' the built-in reports build their conditions from the chosen criteria (tblReportConfig).
''' </summary>
Public Class CriteriaTests
    Implements IDisposable

    Private ReadOnly mFolder As New TestFolder
    Private ReadOnly mHandler As New DataHandler

    Public Sub New()
        mHandler.GStr_Path = mFolder.Root
        mHandler.GStr_Domain = "ARKWE"
        mHandler.GStr_Host = ""
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mFolder.Dispose()
    End Sub

    <Fact>
    Public Sub SavedFilterNarrowsTheCategoryQuery()
        Assert.True(mHandler.CheckDb("Filter"))
        TestFolder.Execute(mHandler.DbName("Filter"),
            "Insert into tblFilter Values ('OSInfos', 'ARKWE', '', 'OSInfos-Operating System Configuration', 1, '[Version] = ''10.0.14393''')",
            "Insert into tblFilter Values ('OSInfos', 'ARKWE', '', 'OSInfos-Operating System Configuration', 2, ' Or [Version] = ''6.3.9600''')",
            "Insert into tblFilter Values ('OSInfos', 'OTHER', '', 'OSInfos-Operating System Configuration', 1, '[Version] = ''5.2''')")
        mHandler.GStr_Resource = "OSInfos"
        mHandler.GStr_Tab = "OSInfos-Operating System Configuration"
        Assert.True(mHandler.CheckDb("OSInfos"))
        Dim db As String = mHandler.DbName("OSInfos")
        TestFolder.Execute(db,
            "Insert into tblOperatingSystemConfiguration (DomainName, [Host Name], [Version]) Values ('ARKWE', 'HV01', '10.0.14393')",
            "Insert into tblOperatingSystemConfiguration (DomainName, [Host Name], [Version]) Values ('ARKWE', 'FS01', '6.3.9600')",
            "Insert into tblOperatingSystemConfiguration (DomainName, [Host Name], [Version]) Values ('ARKWE', 'WS01', '10.0.19045')")
        Dim report As New OSInfo
        report.GObj_DataHandler = mHandler

        Assert.True(report.IsFiltered)
        Assert.EndsWith(" Where DomainName='ARKWE' And ([Version] = '10.0.14393' Or [Version] = '6.3.9600')", report.Query)
        Assert.Equal(2, CInt(TestFolder.Scalar(db, Replace(report.Query, "Select distinct ", "Select Count(*) from (Select distinct ") & ")")))
    End Sub

    <Fact>
    Public Sub ChosenAccountTypesAddTheirErrorRowsToTheUserReport()
        mHandler.GStr_Resource = "Reports"
        mHandler.GStr_Tab = "Reports-Report8"
        Assert.True(mHandler.CheckDb("Reports"))
        TestFolder.Execute(mHandler.DbName("Reports"),
            "Insert into tblReportConfig ([ReportID], [Name]) Values ('Report8', 'Custom User')",
            "Insert into tblReportConfig ([ReportID], [Name]) Values ('Report8', 'Local Group')")
        Dim report As New Reports
        report.GObj_DataHandler = mHandler

        Assert.Contains("From tbluser where (type in (Select name from tblReportConfig where name is not null) or UserName like 'Error:%' or GroupName like 'Error:%') And ReportID = 'Report8'", report.Query)
        Assert.StartsWith("Select distinct iif(DomainName =' ', [ServerName] , DomainName & '\' & [ServerName])as [Domain or Server]", report.Query)
    End Sub
End Class
