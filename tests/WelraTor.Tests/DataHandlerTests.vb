''' <summary>
''' Report database mapping, schema creation and migration of the Access files (DataHandler).
''' </summary>
Public Class DataHandlerTests
    Implements IDisposable

    Private ReadOnly mFolder As New TestFolder
    Private ReadOnly mHandler As New DataHandler

    Public Sub New()
        mHandler.GStr_Path = mFolder.Root
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mFolder.Dispose()
    End Sub

    <Fact>
    Public Sub DbNameMapsCategoriesToTheirFiles()
        mHandler.GStr_Resource = "Users and Groups"
        Assert.Equal(mFolder.Root & "ARKUser.ark", mHandler.DbName("."))
        Assert.Equal(mFolder.Root & "ARKInfo.src", mHandler.DbName("Schedule"))
        Assert.Equal("", mHandler.DbName("Unknown"))
    End Sub

    <Fact>
    Public Sub CheckDbCreatesTheSettingsDatabaseWithItsDefaults()
        Assert.True(mHandler.CheckDb("Filter"))

        Dim db As String = mHandler.DbName("Filter")
        Assert.Equal("Y", TestFolder.Scalar(db, "Select ShowTips from tblTipSetting"))
        Assert.Equal(5, CInt(TestFolder.Scalar(db, "Select Count(*) from tblCustomPropertySettings")))
        Assert.Equal("Host Name", TestFolder.Scalar(db, "Select Key1 from tblPrimaryKeyList where [Report Name] = 'Domains-Summary'"))
    End Sub

    <Fact>
    Public Sub CheckDbCreatesAReportDatabaseWithItsTables()
        Assert.True(mHandler.CheckDb("Services"))

        Dim db As String = mHandler.DbName("Services")
        Assert.Equal(0, CInt(TestFolder.Scalar(db, "Select Count(*) from tblStatus")))
    End Sub

    <Fact>
    Public Sub CheckDbFailsOnASettingsFileThatCannotBeOpened()
        File.WriteAllText(mHandler.DbName("Filter"), "not a database")
        Assert.False(mHandler.CheckDb("Filter"))
        Assert.False(mHandler.CheckDbWithCount("Filter", 0))
    End Sub

    ''' <summary>
    ''' A settings file from before the scan and scheduled-report tables: its schedule tables, then
    ''' the given statements.
    ''' </summary>
    Private Function OlderSettingsDatabase(ByVal ParamArray statements() As String) As String
        Assert.True(mHandler.CheckDb("DomainList"))
        Dim db As String = mHandler.DbName("Filter")
        Dim catalog As Object = CreateObject("ADOX.Catalog")
        catalog.Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & db)
        TestFolder.Execute(db, {
            "Create Table [tblSchedules] ([TaskName] Text(255), [Src Name] Text(255), [RLevel] Text(25), [STab] Text(50))",
            "Create Table [tblScheduleMast] ([TaskName] Text(255), [Src Name] Text(255), [Export] Text(1), [Export Path] Text(255), [Export Format] Text(25), [Print] Text(1), [Printer] Text(255), [File Name] Text(255), [Report Title] Text(255),[Email] text(6),[Email Format] text(6),[To Address] memo,[From Address] memo,[Mail Subject] Text(255),[Mail Body] memo,[SMTP Server] text(50),[Is Zip] text(6),[Display Name] memo)",
            "Create Table [tblScheduleMain] ([TaskName] Text(255))",
            "Create table tblDomScanOption ([TaskName] Text(255),DomainName Text(25), [Option Number] Integer)",
            "Create table tblDomSummaryHostsList ([TaskName] Text(255),DomainName Text(25), [Host Name] Text(25))"}.Concat(statements).ToArray())
        Return db
    End Function

    <Fact>
    Public Sub CheckDbMigratesAnOlderSettingsDatabase()
        Dim db As String = OlderSettingsDatabase(
            "Create Table [tblFilter] ([RLevel] Text(255), DomainName Text(25), [Host Name] Text(25), [STab] Text(255), [Sno] Integer, [Conditions] Memo)",
            "Create Table [tblCustomView] ([RLevel] Text(255), DomainName Text(25), [Host Name] Text(25), [STab] Text(255), [SFields] Memo)",
            "Create table tblCriteria1 ([TaskName] Text(255), [ReportID] Text(50), [Criteria1] Text (255))",
            "Insert into tblScheduleMast ([TaskName], [Src Name], [Export], [Export Format], [Print], [Printer], [File Name], [Report Title]) Values ('Weekly', 'Users-General', 'Y', 'CSV', 'N', '', 'users', 'All users')",
            "Insert into tblDomScanOption Values ('summary', 'CORP', 0)",
            "Insert into tblDomSummaryHostsList Values (Null, 'CORP', 'FS1')",
            "Insert into tblCriteria1 Values ('Weekly', 'Report3', 'OS type (ex: Windows 2000 Server)')")

        Assert.True(mHandler.CheckDb("Filter"))

        Assert.Equal("Users-General", TestFolder.Scalar(db, "Select [Report Name] from tblScheduledReports where [TaskName] = 'Weekly'"))
        Assert.Equal("Domains-Summary", TestFolder.Scalar(db, "Select [Report Name] from tblDomainScanOption where DomainName = 'CORP' And [Scan Option] = 0"))
        Assert.Equal("FS1", TestFolder.Scalar(db, "Select [Host Name] from tblDomainSummaryHostsList where DomainName = 'CORP'"))
        Assert.Equal("OS type (e.g. Windows 2000 Server)", TestFolder.Scalar(db, "Select Criteria1 from tblCriteria1"))
        Assert.Equal(0, CInt(TestFolder.Scalar(db, "Select Count([Host Input Option]) from tblSchedules")))
        Assert.Equal("Y", TestFolder.Scalar(db, "Select ShowTips from tblTipSetting"))
    End Sub

    ''' <summary>Scheduled reports without a printer are all migrated, and the criteria text after them is rewritten.</summary>
    <Fact>
    Public Sub CheckDbMigratesScheduledReportsWithoutAPrinter()
        Dim db As String = OlderSettingsDatabase(
            "Create table tblCriteria1 ([TaskName] Text(255), [ReportID] Text(50), [Criteria1] Text (255))",
            "Insert into tblScheduleMast ([TaskName], [Src Name], [Export], [Export Format], [Print], [File Name], [Report Title]) Values ('Weekly', 'Users-General', 'Y', 'CSV', 'N', 'users', 'All users')",
            "Insert into tblScheduleMast ([TaskName], [Src Name], [Export], [Export Format], [Print], [File Name], [Report Title]) Values ('Daily', 'Services-General', 'Y', 'CSV', 'N', 'services', 'All services')",
            "Insert into tblCriteria1 Values ('Weekly', 'Report3', 'OS type (ex: Windows 2000 Server)')")

        Assert.True(mHandler.CheckDb("Filter"))

        Assert.Equal(2, CInt(TestFolder.Scalar(db, "Select Count(*) from tblScheduledReports")))
        Assert.Equal("Services-General", TestFolder.Scalar(db, "Select [Report Name] from tblScheduledReports where [TaskName] = 'Daily'"))
        Assert.Equal("OS type (e.g. Windows 2000 Server)", TestFolder.Scalar(db, "Select Criteria1 from tblCriteria1"))
    End Sub

    ''' <summary>An older settings file without tblCriteria1 still gets the later tables.</summary>
    <Fact>
    Public Sub CheckDbMigratesAnOlderSettingsDatabaseWithoutCriteria()
        Dim db As String = OlderSettingsDatabase(
            "Insert into tblScheduleMast ([TaskName], [Src Name], [Export], [Export Format], [Print], [Printer], [File Name], [Report Title]) Values ('Weekly', 'Users-General', 'Y', 'CSV', 'N', '', 'users', 'All users')")

        Assert.True(mHandler.CheckDb("Filter"))

        Assert.Equal("Users-General", TestFolder.Scalar(db, "Select [Report Name] from tblScheduledReports where [TaskName] = 'Weekly'"))
        Assert.Equal(0, CInt(TestFolder.Scalar(db, "Select Count(*) from tblCriteria1")))
        Assert.Equal(0, CInt(TestFolder.Scalar(db, "Select Count(*) from tblReportHostInputSettings")))
        Assert.Equal(0, CInt(TestFolder.Scalar(db, "Select Count([Host Input Option]) from tblSchedules")))
    End Sub
End Class
