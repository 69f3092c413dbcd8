''' <summary>
''' The runner's jobs that rest on what the schedule manager saved beside the task: the hosts
''' chosen for an inventory report, the saved domain connection, the SQL Server sign-in and the
''' printer.
''' </summary>
Public Class ChosenHostsAndSignInTests

    ''' <summary>Scan option 1 ("selected hosts"): the chosen stand-in hosts are collected, the unknown one is logged.</summary>
    <Fact>
    Public Sub InventoryTaskCollectsTheChosenHosts()
        Using s As New Scenario()
            Const report As String = "OSInfos-Operating System Configuration"
            s.AddTask("OS inventory", "Inventory", report)
            s.Execute("Insert Into tblSchedules ([TaskName], [Src Name], [RLevel], [STab]) Values ('OS inventory', 'arkwe.test', 'Domain', " & Scenario.Q(report) & ")",
                      "Insert Into tblDomainScanOption Values ('OS inventory', " & Scenario.Q(report) & ", 'arkwe.test', 1)",
                      "Insert Into tblDomainSummaryHostsList Values ('OS inventory', " & Scenario.Q(report) & ", 'arkwe.test', 'FILESRV01')",
                      "Insert Into tblDomainSummaryHostsList Values ('OS inventory', " & Scenario.Q(report) & ", 'arkwe.test', 'HVHOST02')",
                      "Insert Into tblDomainSummaryHostsList Values ('OS inventory', " & Scenario.Q(report) & ", 'arkwe.test', 'NOSUCHHOST')")
            s.Run("OS inventory")
            Dim csv As String = File.ReadAllText(Directory.GetFiles(s.RunFolder("OS inventory"), "*.CSV").Single())
            Assert.Contains("FILESRV01", csv)
            Assert.Contains("HVHOST02", csv)
            Assert.Contains("Could not resolve host 'NOSUCHHOST'", s.Log)
        End Using
    End Sub

    ''' <summary>A SQL Server task signing in with SQL Server authentication hands that mode to the exporter (which numbers it 2).</summary>
    <Fact>
    Public Sub SqlServerSignInReachesTheExporter()
        Using s As New Scenario()
            Dim form As New ReportExportForm()
            Scenario.Set(form, "_taskName", "SQL users")
            ScheduleModule.BackEndDatabase = 1
            ScheduleModule.SQLServerName = "127.0.0.1,1"
            ScheduleModule.SQLServerUserName = "sa"
            ScheduleModule.SQLServerUserPassword = "Stand-in#1"
            ScheduleModule.CurrentAuthMode = ARKWECommon.mGlob.AuthenticationMode.SQLAuthentication
            Try
                Scenario.Invoke(form, "ExportReportInSchedule", "List of User accounts", "Select UserName From tblUsers", "ARKWE", s.ExportRoot, "CSV", "ARKWE", "")
            Finally
                ScheduleModule.BackEndDatabase = 0
            End Try
            Assert.Equal(Pelvera.ReportServices.AuthenticationMode.SQLAuthentication, Pelvera.ReportServices.mGlob.CurrentAuthMode)
        End Using
    End Sub

    ''' <summary>
    ''' A permission task's SQL Server stage hands the exporter the SQL Server sign-in too. No SQL Server
    ''' here: the task collects on Access, and the back end turns to SQL Server as the export begins.
    ''' </summary>
    <Fact>
    Public Sub PermissionTaskHandsTheExporterTheSqlServerSignIn()
        Using s As New Scenario()
            s.AddTask("SQL perms", "Built-in", "Report211")
            s.Execute("Insert Into tblSharedFoldersList ([TaskName], [ReportID], [Server Name], [Folder Path], [Folder Level], [Include subFolders], DomainName) Values ('SQL perms', 'Report211', 'HV01', " & Scenario.Q(s.Root) & ", 0, False, 'arkwe.test')",
                      "Insert Into tblFolderPermReportLevelOptions ([TaskName], [ReportID], [Hide Identical Permissions], [Include Membership], [Include SID]) Values ('SQL perms', 'Report211', 'N', 'N', 'N')")
            ScheduleModule.SQLServerName = "127.0.0.1,1"
            ScheduleModule.CurrentAuthMode = ARKWECommon.mGlob.AuthenticationMode.SQLAuthentication
            Dim form As New ReportExportForm()
            AddHandler form.txtStatus.TextChanged, Sub() If form.txtStatus.Text = "Exporting report..." Then ScheduleModule.BackEndDatabase = 1
            Try
                s.Run("SQL perms", form)
            Finally
                ScheduleModule.BackEndDatabase = 0
            End Try
            Assert.Equal(Pelvera.ReportServices.AuthenticationMode.SQLAuthentication, Pelvera.ReportServices.mGlob.CurrentAuthMode)
        End Using
    End Sub

    ''' <summary>
    ''' The runner's start reads the saved arkwe.test connection: the collectors' lookup for the domain
    ''' gives its account and stored password, and the directory takes them.
    ''' </summary>
    <Fact>
    Public Sub SavedDomainConnectionGivesTheAccount()
        Using s As New Scenario()
            Const account As String = "CN=Administrator,CN=Users,DC=arkwe,DC=test"
            Dim store As String = Pelvera.Windows.Management.StoredCredential.StoreFolder
            Pelvera.Windows.Management.StoredCredential.StoreFolder = s.Root
            ARKWECommon.ProfileManagment.AddProfile(account, "Arkwe.Admin1")
            ARKWECommon.ADConnectionManager.SaveInConnectionTableForEnumDomains("arkwe.test", "arkwe.test", 0, False, account, True, "Connected", "")
            ARKWECommon.ADConnectionManager.ConnectionTable.WriteXml(Path.Combine(s.UserData, "Settings", "ConnectionDetails.xml"))
            ARKWECommon.ADConnectionManager.ConnectionTable = New DataTable("Profile Details")
            s.AddTask("Domain inventory", "Inventory", "Domains-Domains")
            s.Execute("Insert Into tblSchedules ([TaskName], [Src Name], [RLevel], [STab]) Values ('Domain inventory', 'arkwe.test', 'Domain', 'Domains-Domains')")
            s.Run("Domain inventory")
            Dim user As String = "", password As String = ""
            ARKWECommon.ADConnectionManager.GetUserNamePasswordForDomain("arkwe.test", user, password)
            ARKWECommon.ADConnectionManager.ConnectionTable = New DataTable("Profile Details")
            Pelvera.Windows.Management.StoredCredential.StoreFolder = store
            Assert.Equal(account, user)
            Using entry As New DirectoryServices.DirectoryEntry("LDAP://arkwe.test", user, password)
                Assert.NotNull(New DirectoryServices.DirectorySearcher(entry, "(sAMAccountName=Administrator)").FindOne())
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The report grid goes to the print component for the task's printer; a printer that is not
    ''' installed (this machine has none) is refused and logged, and nothing is printed.
    ''' </summary>
    <Fact>
    Public Sub PrintingRefusesAPrinterThatIsNotInstalled()
        Using s As New Scenario()
            Dim form As New ReportExportForm()
            Scenario.Set(form, "_printerName", "Office Laser")
            ScheduleModule.ReportExportPath = s.ExportRoot
            form.ResultGrid.Columns.Add("ServerName", "ServerName")
            form.ResultGrid.Rows.Add("DC01")
            form.PrintReport("List of Domain Controllers", form.ResultGrid)
            Assert.Contains("PrintReport" & vbTab & vbTab & "5" & vbTab & "The printer 'Office Laser' is not installed.", File.ReadAllText(Path.Combine(s.ExportRoot, "ARKWEErrorLog.Log")))
        End Using
    End Sub
End Class
