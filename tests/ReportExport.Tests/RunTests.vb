Public Class RunTests

    <Fact>
    Public Sub Probe()
        Using s As New Scenario()
            s.AddTask("Weekly DCs", "Built-in", "Report4")
            s.Execute("Insert Into tblSchedules ([TaskName], [Src Name], [RLevel], [STab]) Values ('Weekly DCs', 'arkwe.test', 'Domain', 'Report4')",
                      "Update tblScheduledReports Set [Email] = 'Y', [To Address] = 'ops@arkwe.test', [From Address] = 'reports@arkwe.test', [Mail Subject] = 'probe', [Mail Body] = 'b', [SMTP Server] = '127.0.0.1:2525'")
            s.Run("Weekly DCs")
            Dim files = Directory.GetFiles(s.Root, "*", SearchOption.AllDirectories)
            Console.WriteLine(String.Join(vbLf, files))
            Console.WriteLine(s.Log)
            For Each f In files.Where(Function(x) x.EndsWith(".txt") OrElse x.EndsWith(".csv"))
                Console.WriteLine("== " & f) : Console.WriteLine(File.ReadAllText(f))
            Next
        End Using
    End Sub
End Class
