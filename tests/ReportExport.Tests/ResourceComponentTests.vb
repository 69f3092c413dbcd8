''' <summary>
''' Built-in tasks whose reports the resource components (ARKRpt70.Resources, ARKRpt70.SystemInfo)
''' collect from the WMI stand-in hosts, and the share-folder validation of a permission task,
''' which creates NTFSSecurityAuditorRPT.Resources before it checks the folders.
''' </summary>
Public Class ResourceComponentTests

    ''' <summary>A built-in task of one report on the hosts given as "ARKWE\HOST" (the selected servers).</summary>
    Private Shared Function RunOnHosts(ByVal s As Scenario, ByVal task As String, ByVal report As String, ByVal fileName As String, ParamArray hosts() As String) As String
        s.AddTask(task, "Built-in", report)
        For Each host As String In hosts
            s.Execute("Insert Into tblSchedules ([TaskName], [Src Name], [RLevel], [STab], [Option]) Values (" & Scenario.Q(task) & ", " & Scenario.Q("ARKWE\" & host) & ", 'ARKWE', " & Scenario.Q(report) & ", 'Selected')")
        Next
        s.Run(task)
        Return File.ReadAllText(Path.Combine(s.RunFolder(task), fileName & ".CSV"))
    End Function

    <Fact>
    Public Sub DriveTaskExportsTheFixedDrivesOfEachHost()
        Using s As New Scenario()
            Dim csv As String = RunOnHosts(s, "Drives", "Report303", "List of machines with their logical drives and their size", "HVHOST02", Environment.MachineName, "WS01")
            Assert.Matches("""HVHOST02"",""C:"",""286070\.\d+"",""\d+\.\d+"",""102400\.00""", csv)
            Assert.Contains("""" & Environment.MachineName & """,""D:"",", csv)
            ' WS01 is not a stand-in host: it answers as an unreachable one.
            Assert.Contains("""WS01"",""Error: The RPC server is unavailable.", csv)
        End Using
    End Sub

    <Fact>
    Public Sub ApplicationTaskExportsTheInstalledProducts()
        Using s As New Scenario()
            Dim csv As String = RunOnHosts(s, "Applications", "Report305", "List of applications installed in a machine", Environment.MachineName)
            Assert.Contains("""" & Environment.MachineName & """,""Microsoft Office Professional Plus 2016"",""16.0.4266.1001"",""C:\Program Files\Microsoft Office\"",", csv)
        End Using
    End Sub

    <Fact>
    Public Sub MissingShareStopsThePermissionTaskAndMailsTheValidation()
        Using s As New Scenario()
            Dim share As String = Path.Combine(s.Root, "missing share")
            Dim subject As String = "Validation " & Guid.NewGuid().ToString("N")
            s.AddTask("Checked perms", "Built-in", "Report211")
            s.Execute("Insert Into tblSharedFoldersList ([TaskName], [ReportID], [Server Name], [Folder Path], [Folder Level], [Include subFolders], DomainName) Values ('Checked perms', 'Report211', 'HV01', " & Scenario.Q(share) & ", 0, True, 'arkwe.test')",
                      "Insert Into tblFolderPermReportLevelOptions ([TaskName], [ReportID], [Hide Identical Permissions], [Include Membership], [Include SID], [CanValidate], [SkipCollection], [ValdSMTPServer], [ValdMailBody], [ValdMailSubject], [ValdFromAddress], [ValdToAddress]) " &
                      "Values ('Checked perms', 'Report211', 'N', 'N', 'N', 'Y', 'Y', '127.0.0.1:2525', 'A share folder could not be read.', " & Scenario.Q(subject) & ", 'reports@arkwe.test', 'ops@arkwe.test')")
            s.Run("Checked perms")
            ' The folder is flagged in the validation file, and the task stops before collecting.
            Assert.Contains("Processing folder path: " & share & " resulted in error", File.ReadAllText(Path.Combine(s.RunFolder("Checked perms"), "Validation Info.txt")))
            Assert.Contains("Report generation has been stopped", s.Log)
            Dim mail As String = MailWithSubject(subject)
            Assert.NotNull(mail)
            Assert.Contains("To: ops@arkwe.test", mail)
            Assert.Contains("A share folder could not be read.", mail)
            Assert.Contains("filename=""Validation Info.txt""", mail)
        End Using
    End Sub
End Class
