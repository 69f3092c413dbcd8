Public Class RunTests

    Private Shared Sub Dump(s As Scenario)
        Dim files = Directory.GetFiles(s.Root, "*", SearchOption.AllDirectories)
        Console.WriteLine(String.Join(vbLf, files))
        Console.WriteLine(s.Log)
        For Each f In files.Where(Function(x) x.EndsWith(".txt") OrElse x.ToLower.EndsWith(".csv"))
            Console.WriteLine("== " & f) : Console.WriteLine(File.ReadAllText(f))
        Next
    End Sub

    <Fact>
    Public Sub ProbeInventory()
        Using s As New Scenario()
            s.AddTask("Dom", "Inventory", "Domains-Domains")
            s.Execute("Insert Into tblSchedules ([TaskName], [Src Name], [RLevel], [STab]) Values ('Dom', 'arkwe.test', 'Domain', 'Domains-Domains')",
                      "Update tblScheduledReports Set [Export] = 'Y'")
            s.Run("Dom")
            Dump(s)
        End Using
    End Sub

    <Fact>
    Public Sub ProbePermissions()
        Using s As New Scenario()
            Dim share = Path.Combine(s.Root, "share")
            Directory.CreateDirectory(Path.Combine(share, "a"))
            File.WriteAllText(Path.Combine(share, "one.txt"), "1")
            s.AddTask("Perms", "Built-in", "Report211")
            s.Execute("Insert Into tblSharedFoldersList ([TaskName], [ReportID], [Server Name], [Folder Path], [Folder Level], [Include subFolders], DomainName) Values ('Perms', 'Report211', 'HV01', " & Scenario.Q(share) & ", 0, True, 'arkwe.test')",
                      "Insert Into tblFolderPermReportLevelOptions ([TaskName], [ReportID], [Hide Identical Permissions], [Include Membership], [Include SID]) Values ('Perms', 'Report211', 'N', 'N', 'N')",
                      "Update tblScheduledReports Set [Export] = 'Y'")
            s.Run("Perms")
            Dump(s)
        End Using
    End Sub
End Class
