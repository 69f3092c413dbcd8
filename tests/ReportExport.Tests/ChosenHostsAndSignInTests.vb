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
End Class
