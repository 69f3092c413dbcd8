Imports System.IO.Compression
Imports System.Text.RegularExpressions

''' <summary>
''' "ARKWE WindowsSchedule.exe &lt;task&gt;" behind its licence check, against Access files of the
''' ADODB stand-in, the directory stand-in (arkwe.test) and the SMTP sink.
''' </summary>
Public Class RunTests

    <Fact>
    Public Sub BuiltinTaskExportsAndMailsIntoItsDatedFolder()
        Using s As New Scenario()
            Dim subject As String = "Weekly DCs " & Guid.NewGuid().ToString("N")
            s.AddTask("Weekly DCs", "Built-in", "Report4")
            s.Execute("Insert Into tblSchedules ([TaskName], [Src Name], [RLevel], [STab]) Values ('Weekly DCs', 'arkwe.test', 'Domain', 'Report4')",
                      "Update tblScheduledReports Set [Email] = 'Y', [To Address] = 'ops@arkwe.test', [From Address] = 'reports@arkwe.test', [Mail Subject] = " & Scenario.Q(subject) & ", [Mail Body] = 'Weekly run', [SMTP Server] = '127.0.0.1:2525', [Is Zip] = 'Y'")
            s.Run("Weekly DCs")
            Dim folder As String = s.RunFolder("Weekly DCs")
            Assert.Matches("^\d{4}-\d{2}-\d{2} \d{2}\.\d{2}\.\d{2}$", Path.GetFileName(folder))
            Dim info As String = File.ReadAllText(Path.Combine(folder, "TaskInfo(List of Domain Controllers).txt"))
            Assert.Contains("Task Name: Weekly DCs", info)
            Assert.Contains("Report Name: List of Domain Controllers", info)
            Assert.Contains("Ended at: ", info)
            Assert.Contains("""DomainName"",""ServerName"",""ServerType"",""OSType""", File.ReadAllText(Path.Combine(folder, "List of Domain Controllers.CSV")))
            Assert.Empty(Directory.GetFiles(folder, "*.ark"))
            Dim mail As String = MailWithSubject(subject)
            Assert.NotNull(mail)
            Assert.Contains("To: ops@arkwe.test", mail)
            Assert.Contains("From: reports@arkwe.test", mail)
            Assert.Contains("Weekly run", mail)
            Assert.Contains("filename=""List of Domain Controllers.zip""", mail)
        End Using
    End Sub

    ''' <summary>
    ''' A report whose criteria cannot be read (the query fails: its table is missing) is neither
    ''' exported nor mailed, by either generator (host input option 0 or 1), and the run is logged as failed.
    ''' </summary>
    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    Public Sub FailedQueryStopsTheReportAndFailsTheRun(ByVal hostInputOption As Integer)
        Using s As New Scenario()
            Dim subject As String = "Users " & Guid.NewGuid().ToString("N")
            s.AddTask("Users", "Built-in", "Report9")
            s.Execute("Insert Into tblSchedules ([TaskName], [Src Name], [RLevel], [STab]) Values ('Users', 'arkwe.test', 'Domain', 'Report9')",
                      "Insert Into tblReportHostInputSettings ([TaskName], [Report Name], [Host Input Option], [Profile Name], [Profile Type]) Values ('Users', 'Report9', " & hostInputOption & ", 'Lab', 0)",
                      "Update tblScheduledReports Set [Email] = 'Y', [To Address] = 'ops@arkwe.test', [From Address] = 'reports@arkwe.test', [Mail Subject] = " & Scenario.Q(subject) & ", [SMTP Server] = '127.0.0.1:2525'",
                      "Drop Table tblCriteria1")
            s.Run("Users")
            Assert.Empty(Directory.GetFiles(s.RunFolder("Users"), "*.CSV"))
            Assert.Null(MailWithSubject(subject))
            Assert.Contains("Schedule Failed - Users - ", s.Log)
        End Using
    End Sub

    ''' <summary>A run folder that cannot be made (the export path lies under a file) fails the run instead of ending it as done.</summary>
    <Fact>
    Public Sub RunFolderThatCannotBeMadeFailsTheRun()
        Using s As New Scenario()
            File.WriteAllText(Path.Combine(s.Root, "file"), "")
            s.AddTask("Weekly DCs", "Built-in", "Report4")
            s.Execute("Insert Into tblSchedules ([TaskName], [Src Name], [RLevel], [STab]) Values ('Weekly DCs', 'arkwe.test', 'Domain', 'Report4')",
                      "Update tblScheduledReports Set [Export Path] = " & Scenario.Q(Path.Combine(s.Root, "file", "Exports")))
            s.Run("Weekly DCs")
            Assert.Contains("Schedule Failed - Weekly DCs - ", s.Log)
            Assert.DoesNotContain("Schedule End", s.Log)
        End Using
    End Sub

    ''' <summary>A permission report for chosen accounts whose account list cannot be read is neither exported nor mailed, and the run is logged as failed.</summary>
    <Fact>
    Public Sub PermissionReportWhoseAccountsCannotBeReadFailsTheRun()
        Using s As New Scenario()
            Dim subject As String = "Account perms " & Guid.NewGuid().ToString("N")
            s.AddTask("Account perms", "Built-in", "Report222")
            s.Execute("Update tblScheduledReports Set [Email] = 'Y', [To Address] = 'ops@arkwe.test', [From Address] = 'reports@arkwe.test', [Mail Subject] = " & Scenario.Q(subject) & ", [SMTP Server] = '127.0.0.1:2525'",
                      "Insert Into tblSharedFoldersList ([TaskName], [ReportID], [Server Name], [Folder Path], [Folder Level], [Include subFolders], DomainName) Values ('Account perms', 'Report222', 'HV01', " & Scenario.Q(s.Root) & ", 0, False, 'arkwe.test')",
                      "Insert Into tblFolderPermReportLevelOptions ([TaskName], [ReportID], [Hide Identical Permissions], [Include Membership], [Include SID]) Values ('Account perms', 'Report222', 'N', 'N', 'N')",
                      "Drop Table tblAccountsList")
            s.Run("Account perms")
            Assert.Empty(Directory.GetFiles(s.RunFolder("Account perms"), "*.CSV"))
            Assert.Null(MailWithSubject(subject))
            Assert.Contains("Schedule Failed - Account perms - ", s.Log)
        End Using
    End Sub

    <Fact>
    Public Sub PrinterThatIsNotInstalledSkipsTheReport()
        Using s As New Scenario()
            Dim subject As String = "Printed " & Guid.NewGuid().ToString("N")
            s.AddTask("Printed", "Built-in", "Report4")
            s.Execute("Insert Into tblSchedules ([TaskName], [Src Name], [RLevel], [STab]) Values ('Printed', 'arkwe.test', 'Domain', 'Report4')",
                      "Update tblScheduledReports Set [Print] = 'Y', [Printer] = 'Office Laser', [Email] = 'Y', [To Address] = 'ops@arkwe.test', [From Address] = 'reports@arkwe.test', [Mail Subject] = " & Scenario.Q(subject) & ", [SMTP Server] = '127.0.0.1:2525'")
            s.Run("Printed")
            Dim folder As String = s.RunFolder("Printed")
            Assert.True(File.Exists(Path.Combine(folder, "TaskInfo(List of Domain Controllers).txt")))
            Assert.Empty(Directory.GetFiles(folder, "*.CSV"))
            Assert.Null(MailWithSubject(subject))
        End Using
    End Sub

    <Fact>
    Public Sub InventoryTaskExportsTheResourceReport()
        Using s As New Scenario()
            s.AddTask("Domain inventory", "Inventory", "Domains-Domains")
            s.Execute("Insert Into tblSchedules ([TaskName], [Src Name], [RLevel], [STab]) Values ('Domain inventory', 'arkwe.test', 'Domain', 'Domains-Domains')")
            s.Run("Domain inventory")
            Dim folder As String = s.RunFolder("Domain inventory")
            Assert.Contains("Task Name: Domain inventory", File.ReadAllText(Path.Combine(folder, "TaskInfo(Domains-Domains).txt")))
            Assert.Contains("Source,arkwe.test", File.ReadAllText(Path.Combine(folder, "arkwe.test-Domains-Domains.CSV")))
        End Using
    End Sub

    ''' <summary>An inventory task whose schedule rows cannot be read (the query fails: its table is missing) ends.</summary>
    <Fact>
    Public Sub InventoryTaskWhoseSchedulesCannotBeReadEnds()
        Using s As New Scenario()
            s.AddTask("Domain inventory", "Inventory", "Domains-Domains")
            s.Execute("Drop Table tblSchedules")
            Dim run = Task.Run(Sub() s.Run("Domain inventory"))
            Assert.True(run.Wait(TimeSpan.FromSeconds(60)), "the run did not end")
        End Using
    End Sub

    <Fact>
    Public Sub PermissionTaskExportsThroughTheScheduleExporter()
        Using s As New Scenario()
            Dim share As String = Path.Combine(s.Root, "share")
            Directory.CreateDirectory(Path.Combine(share, "a"))
            Dim subject As String = "Share perms " & Guid.NewGuid().ToString("N")
            s.AddTask("Share perms", "Built-in", "Report211")
            s.Execute("Update tblScheduledReports Set [Email] = 'Y', [To Address] = 'ops@arkwe.test', [From Address] = 'reports@arkwe.test', [Mail Subject] = " & Scenario.Q(subject) & ", [Mail Body] = 'Folder rights', [SMTP Server] = '127.0.0.1:2525'",
                      "Insert Into tblSharedFoldersList ([TaskName], [ReportID], [Server Name], [Folder Path], [Folder Level], [Include subFolders], DomainName) Values ('Share perms', 'Report211', 'HV01', " & Scenario.Q(share) & ", 0, True, 'arkwe.test')",
                      "Insert Into tblFolderPermReportLevelOptions ([TaskName], [ReportID], [Hide Identical Permissions], [Include Membership], [Include SID]) Values ('Share perms', 'Report211', 'N', 'N', 'N')")
            s.Run("Share perms")
            Dim folder As String = s.RunFolder("Share perms")
            Assert.Contains("""Folder Path"",""Sub-Folders"",""Owner"",""User Name""", File.ReadAllText(Path.Combine(folder, "List of permissions for folders.CSV")))
            Assert.Contains("Task Name: Share perms", File.ReadAllText(Path.Combine(folder, "TaskInfo.txt")))
            Assert.Contains("Task ended at: ", File.ReadAllText(Path.Combine(folder, "TaskStatus.txt")))
            ' Mono reads no ACLs: the walk reached the share and its folder.
            Assert.Equal(2, Regex.Matches(s.Log, "GetFolderObjectPermissions\t5").Count)
            ' The mail goes to the task's recipient with its subject and body.
            Dim mail As String = MailWithSubject(subject)
            Assert.Contains("To: ops@arkwe.test", mail)
            Assert.Contains("From: reports@arkwe.test", mail)
            Assert.Contains("Folder rights", mail)
            Assert.Contains("filename=""List of permissions for folders.csv""", mail)
        End Using
    End Sub

    <Theory>
    <InlineData("CSV")>
    <InlineData("HTML")>
    <InlineData("XLSX")>
    Public Sub ExportStopsAtTheEvaluationCap(ByVal format As String)
        Using s As New Scenario()
            Dim database As String = Path.Combine(s.Root, "ARKBR.ark")
            CreateObject("ADOX.Catalog").Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & database)
            Dim cn As Object = CreateObject("ADODB.Connection")
            cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & database)
            cn.Execute("Create Table tblUsers (UserName Text(50))")
            For i As Integer = 1 To 15
                cn.Execute("Insert Into tblUsers Values ('user" & i & "')")
            Next
            cn.Close()
            Dim form As New ReportExportForm()
            Scenario.Set(form, "_taskName", "Users")
            ScheduleModule.BackEndDatabase = 0
            Scenario.Invoke(form, "ExportReportInSchedule", "List of User accounts", "Select UserName From tblUsers", database, s.ExportRoot, format, "ARKWE", "")
            Dim file As String = Path.Combine(s.ExportRoot, "List of User accounts." & format)
            Dim text As String
            If format = "XLSX" Then
                Using zip As New ZipArchive(IO.File.OpenRead(file))
                    text = String.Concat(zip.Entries.Select(Function(e) New StreamReader(e.Open()).ReadToEnd()))
                End Using
            Else
                text = IO.File.ReadAllText(file)
            End If
            Assert.Contains("user10", text)
            Assert.DoesNotContain("user11", text)
        End Using
    End Sub

    <Theory>
    <InlineData("Monthly shares")>
    <InlineData("")>
    Public Sub TaskThatIsNotScheduledFindsNoBackEnd(ByVal task As String)
        Using s As New Scenario()
            s.AddTask("Weekly DCs", "Built-in", "Report4")
            ' The start ends here (nothing is run) when the task has no entry in Schedules.XML.
            Assert.Equal("", ScheduleModule.FindTaskBackEndDB(ARKWECommon.mGlob.CurrentPath("Schedules.XML"), task, False))
            Assert.False(CBool(Scenario.Invoke(New ReportExportForm(), "QueryHasRows", "Select * from tblScheduleMain where lcase(TaskName) = " & ScheduleModule.Quotes(LCase(task)), s.Info)))
        End Using
    End Sub

    <Fact>
    Public Sub StartStopsAtTheLicenceCheck()
        Using s As New Scenario()
            s.AddTask("Weekly DCs", "Built-in", "Report4")
            Dim form As New ReportExportForm()
            Scenario.Invoke(form, "OnFormLoad", form, EventArgs.Empty)
            Assert.False(CBool(Scenario.Get(form, "_initializationOk")))
            Assert.Contains("ARKWE - Power Export Task - ", s.Log)
            Assert.False(Directory.Exists(Path.Combine(s.ExportRoot, "Weekly DCs")))
        End Using
    End Sub

    ''' <summary>A grid filled under a custom header holds the data rows alone, with no empty first row.</summary>
    <Fact>
    Public Sub GridWithACustomHeaderHoldsOnlyTheDataRows()
        Using s As New Scenario()
            Dim database As String = Path.Combine(s.Root, "ARKBR.ark")
            CreateObject("ADOX.Catalog").Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & database)
            Dim cn As Object = CreateObject("ADODB.Connection")
            cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & database)
            cn.Execute("Create Table tblUsers (UserName Text(50))")
            cn.Execute("Insert Into tblUsers Values ('user1')")
            cn.Execute("Insert Into tblUsers Values ('user2')")
            cn.Close()
            Dim form As New ReportExportForm()
            ScheduleModule.BackEndDatabase = 0
            form.FillDGrid(form.ResultGrid, "Select UserName From tblUsers Order By UserName", database, vbTab & "User Name", False, True)
            Assert.Equal("User Name", form.ResultGrid.Columns(0).HeaderText)
            Assert.Equal(2, form.ResultGrid.RowCount)
            Assert.Equal("user1", CStr(form.ResultGrid.Rows(0).Cells(0).Value))
            Assert.Equal("user2", CStr(form.ResultGrid.Rows(1).Cells(0).Value))
        End Using
    End Sub

    ''' <summary>A task's shared folders reach the run's report database with their server.</summary>
    <Fact>
    Public Sub SharedFolderRowsReachTheRunDatabaseWithTheirServer()
        Using s As New Scenario()
            s.AddTask("Share perms", "Built-in", "Report211")
            s.Execute("Insert Into tblSharedFoldersList ([TaskName], [ReportID], [Server Name], [Folder Path], [Folder Level], [Include subFolders], DomainName) Values ('Share perms', 'Report211', 'HV01', " & Scenario.Q(s.Root) & ", 0, True, 'arkwe.test')")
            Dim handler As New WelraTor.DataHandler With {.GStr_Path = s.UserData & Path.DirectorySeparatorChar}
            handler.CheckDb("Reports")
            Dim form As New ReportExportForm()
            ScheduleModule.BackEndDatabase = 0
            Scenario.Set(form, "_taskName", "Share perms")
            Scenario.Set(form, "_dataHandler", handler)
            Dim cn As Object = CreateObject("ADODB.Connection")
            cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & s.Info)
            Dim rs As Object = CreateObject("ADODB.Recordset")
            rs.CursorLocation = 3
            rs.Open("Select * From tblScheduledReports Where TaskName = 'Share perms'", cn, 0, 1)
            Scenario.Set(form, "_recordset", rs)
            Try
                Scenario.Invoke(form, "WriteSharedFoldersList")
            Finally
                rs.Close()
                cn.Close()
            End Try
            Dim target As Object = CreateObject("ADODB.Connection")
            target.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & handler.DbName("Reports"))
            Dim copied As Object = target.Execute("Select [Server Name], [Folder Path] From tblSharedFoldersList Where TaskName = 'Share perms'")
            Dim server As String = If(copied.EOF, "(no row)", CStr(If(IsDBNull(copied("Server Name").Value), "(null)", copied("Server Name").Value)))
            target.Close()
            Assert.Equal("HV01", server)
        End Using
    End Sub
End Class
