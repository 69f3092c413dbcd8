<Collection("HyperVSuiteCommon")>
Public Class SettingsTests

    ''' <summary>
    ''' The data folder is the configured folder with "Hyper-V" added once; the settings files of
    ''' the suite are written there: SQLServerDetails.xml (one row, replaced) and
    ''' MonitorSchedules.XML (one row a task, updated in place, removed by name).
    ''' </summary>
    <Fact>
    Public Sub DataFolderAndSettingsFiles()
        Using data As New DataFolder()
            Assert.Equal(data.UserData & "\Settings", mGlob.CurrentPath("Settings", True))
            data.Write(data.UserData)
            Assert.Equal(data.UserData & "\x.lst", mGlob.CurrentPath("x.lst", True))

            Directory.CreateDirectory(mGlob.CurrentPath("Settings", True))
            Dim sqlSettings As String = Path.Combine(mGlob.CurrentPath("Settings", True), SQL_SERVER_SETTINGS)
            mGlob.CheckandCreateDatabaseSettings(sqlSettings, "MDB")
            mGlob.CheckandCreateDatabaseSettings(sqlSettings, "SQL", True, "127.0.0.1", "sa", 1, False, "LicensedOnly")
            Dim ds As New DataSet()
            ds.ReadXml(sqlSettings)
            Assert.Equal(1, ds.Tables(0).Rows.Count)
            Assert.Equal({"SQL", "True", "127.0.0.1", "sa", "1", "False", "LicensedOnly"}, ds.Tables(0).Rows(0).ItemArray.Select(Function(v) v.ToString()).ToArray())

            Dim schedules As String = Path.Combine(mGlob.CurrentPath("Settings", True), MONITOR_SCHEDULE_DETAILS)
            mGlob.CheckandCreateTaskSettings(schedules, "Nightly", "MDB", True, 0)
            mGlob.CheckandCreateTaskSettings(schedules, "Hourly", "MDB", True, 0)
            mGlob.CheckandCreateTaskSettings(schedules, "Nightly", "SQL", False, 1)
            mGlob.RemoveFromTaskXML(schedules, "Hourly")
            ds = New DataSet()
            ds.ReadXml(schedules)
            Assert.Equal("Nightly|SQL|False|1", String.Join("|", ds.Tables(0).Rows.Cast(Of DataRow)().Single().ItemArray))
            Assert.Equal("", data.Log)
        End Using
    End Sub

    ''' <summary>
    ''' Without ARKWEConfiguration.xml the data folder falls back to Documents\Hyper-V (the shell
    ''' folder lookup is not there under Mono).
    ''' </summary>
    <Fact>
    Public Sub WithoutConfigurationTheDataFolderFallsBackToDocuments()
        Using data As New DataFolder()
            data.Remove()
            Assert.Equal(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Hyper-V"), mGlob.RetrieveDataFromConfiguration())
        End Using
    End Sub

    ''' <summary>
    ''' A settings file that is not XML is left as it was and the failure goes to the error log,
    ''' which starts with the product header.
    ''' </summary>
    <Fact>
    Public Sub ABrokenSettingsFileIsLoggedInTheErrorLog()
        Using data As New DataFolder()
            Dim file As String = Path.Combine(data.UserData, "SQLServerDetails.xml")
            IO.File.WriteAllText(file, "not xml")
            mGlob.CheckandCreateDatabaseSettings(file, "MDB")
            Assert.Equal("not xml", IO.File.ReadAllText(file))
            Dim log As String = data.Log
            Assert.StartsWith(Space(24) & DefaultCaption, log)
            Assert.Contains(CopyRight, log)
            Assert.Matches("\d\d-\d\d-\d{4} \d\d:\d\d:\d\d   ARKWEHyper-V-Common-mGlob-CreateDatabaseXMLFile\t", log)
        End Using
    End Sub

    ''' <summary>
    ''' A task's own log (WriteToLogFile) carries the host name; an empty path writes nothing.
    ''' </summary>
    <Fact>
    Public Sub TaskLogCarriesTheHostName()
        Using data As New DataFolder()
            Dim file As String = Path.Combine(data.UserData, "Task.log")
            mGlob.WriteToLogFile(file, 5, "Access denied", "Collector", "Connect", "HV01")
            mGlob.WriteToLogFile("", 5, "Access denied", "Collector", "Connect", "HV01")
            Dim lines As String() = IO.File.ReadAllLines(file)
            Assert.Equal("", lines(7))
            Assert.EndsWith("   Collector-Connect" & vbTab & "HV01" & vbTab & "5" & vbTab & "Access denied", lines(8))
        End Using
    End Sub
End Class
