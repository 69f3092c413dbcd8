''' <summary>
''' Built-in tasks whose reports the suite's report components (ARKRpt70.ARKStandardReports,
''' ARKRpt70.UsersGroups) collect: the runner behind its licence check, against the directory
''' stand-in (arkwe.test) and the WMI stand-in hosts (stubs/wmi/hosts.xml).
''' </summary>
Public Class StandardReportTests

    ''' <summary>Runs a task of one report on the sources given and returns its exported CSV.</summary>
    Private Shared Function Export(ByVal s As Scenario, ByVal report As String, ByVal file As String, ByVal sources() As String, ByVal criteria1() As String, Optional ByVal criteria2() As String = Nothing) As String
        s.AddTask(report, "Built-in", report)
        For Each source As String In sources
            s.Execute("Insert Into tblSchedules ([TaskName], [Src Name], [RLevel], [STab]) Values (" & Scenario.Q(report) & ", " & Scenario.Q(source) & ", 'Domain', " & Scenario.Q(report) & ")")
        Next
        For Each value As String In criteria1
            s.Execute("Insert Into tblCriteria1 (TaskName, ReportID, Criteria1) Values (" & Scenario.Q(report) & ", " & Scenario.Q(report) & ", " & Scenario.Q(value) & ")")
        Next
        For Each value As String In If(criteria2, {})
            s.Execute("Insert Into tblCriteria2 (TaskName, ReportID, Criteria2) Values (" & Scenario.Q(report) & ", " & Scenario.Q(report) & ", " & Scenario.Q(value) & ")")
        Next
        s.Run(report)
        IO.File.WriteAllText("/tmp/h1dbg-" & report & ".log", s.Log & vbLf & IO.File.ReadAllText(Path.Combine(s.RunFolder(report), file & ".CSV")))
        Return IO.File.ReadAllText(Path.Combine(s.RunFolder(report), file & ".CSV"))
    End Function

    <Fact>
    Public Sub DomainControllersComeFromTheDirectory()
        Using s As New Scenario()
            Dim csv As String = Export(s, "Report4", "List of Domain Controllers", {"arkwe.test"}, {"Windows Server 2019"}, {"Primary Domain Controller"})
            Assert.Contains("""arkwe.test"",""DC01"",""Primary Domain Controller"",""Windows Server 2019""", csv)
            Assert.DoesNotContain("HV01", csv)
        End Using
    End Sub

    <Fact>
    Public Sub DomainUsersAreListedWithTheirType()
        Using s As New Scenario()
            Dim csv As String = Export(s, "Report9", "List of User accounts", {"arkwe.test"}, {"Built-in User", "Custom User"})
            Assert.Contains("""arkwe.test\DC01"",""Administrator"",""Built-in User""", csv)
            Assert.Contains("""arkwe.test\DC01"",""jsmith"",""Custom User""", csv)
            Assert.Contains("""arkwe.test\DC01"",""bwhite"",""Custom User""", csv)
            Assert.DoesNotContain("DC01$", csv)
        End Using
    End Sub

    <Fact>
    Public Sub DisabledUsersAreTheDisabledAccounts()
        Using s As New Scenario()
            Dim csv As String = Export(s, "Report11", "List of disabled user accounts", {"arkwe.test"}, {"Custom User"}, {"Disabled"})
            Assert.Contains("""arkwe.test\DC01"",""mjones"",""Custom User"",""Disabled""", csv)
            Assert.DoesNotContain("jsmith", csv)
        End Using
    End Sub

    <Fact>
    Public Sub GroupMembersOfTheDomainGroup()
        Using s As New Scenario()
            Dim csv As String = Export(s, "Report114", "Members of Local Administrators group", {"arkwe.test"}, {"User", "Group"}, {"DGarkwe.test\Sales"})
            Assert.Contains("""arkwe.test\DC01"",""Sales"",""jsmith"",""User""", csv)
            Assert.Contains("""arkwe.test\DC01"",""Sales"",""mjones"",""User""", csv)
            Assert.DoesNotContain("bwhite", csv)
        End Using
    End Sub

    <Fact>
    Public Sub LoggedOnUsersOfTwoHosts()
        Using s As New Scenario()
            Dim csv As String = Export(s, "Report301", "List of currently logged on users", {"LAB\" & Environment.MachineName, "LAB\FILESRV01"}, {})
            Assert.Contains("""" & Environment.MachineName & """,""LAB\Administrator""", csv)
            Assert.Contains("""" & Environment.MachineName & """,""LAB\jdoe""", csv)
            Assert.Contains("""FILESRV01"",""LAB\fileops""", csv)
        End Using
    End Sub
End Class
