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
        Return IO.File.ReadAllText(Path.Combine(s.RunFolder(report), file & ".CSV"))
    End Function

    ''' <summary>The task's criteria as the Power Export wizard saves a report's defaults: the first of each of the engine's lists.</summary>
    <Fact>
    Public Sub DomainControllersComeFromTheDirectory()
        Using s As New Scenario()
            Dim engine As New WelraTor.Reports With {.GObj_DataHandler = New WelraTor.DataHandler With {.GStr_Tab = "Reports-Report4"}}
            Assert.True(engine.IsCriteria2Required("Report4"))
            Dim csv As String = Export(s, "Report4", "List of Domain Controllers", {"arkwe.test"}, {engine.GetCriteria1(0)}, {engine.GetCriteria2(0)})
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
    Public Sub UnreachableServerGivesItsErrorRow()
        Using s As New Scenario()
            Dim csv As String = Export(s, "Report9", "List of User accounts", {"LAB\FILESRV01", "LAB\NOHOST"}, {"Built-in User", "Custom User"})
            Assert.Contains("""FILESRV01"",""Administrator"",""Built-in User""", csv)
            Assert.Contains("""NOHOST"",""Error: The RPC server is unavailable.", csv)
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

    ''' <summary>A group of the domain (criteria "DGarkwe.test\Sales" stripped to "DGSales", as the runner hands it on) through the report engine.</summary>
    <Fact>
    Public Sub GroupMembersOfTheDomainGroup()
        Using s As New Scenario()
            Dim handler As New WelraTor.DataHandler With {.GStr_Path = s.UserData & Path.DirectorySeparatorChar, .GStr_Resource = "Reports", .GStr_Tab = "Reports-Report114"}
            handler.CheckDb(".")
            Dim report As New WelraTor.Reports With {.GObj_DataHandler = handler}
            report.CollectBuiltinReports("Report114", 0, False, New Object() {"arkwe.test", Nothing}, , , , , , New Object() {"DGSales", Nothing})
            Dim cn As Object = CreateObject("ADODB.Connection")
            cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & handler.DbName("."))
            cn.Execute("Insert Into tblReportConfig (ReportID, Name, Detail, Detail1) Values ('Report114', 'User', 'Sales', 'arkwe.test')")
            Dim rows As New List(Of String)
            Dim rs As Object = cn.Execute(report.Query)
            Do While Not rs.EOF
                rows.Add(rs(0).Value & "|" & rs(1).Value & "|" & rs(2).Value & "|" & rs(3).Value)
                rs.MoveNext()
            Loop
            cn.Close()
            Assert.Equal({"arkwe.test\DC01|Sales|jsmith|User", "arkwe.test\DC01|Sales|mjones|User"}, rows.OrderBy(Function(r) r))
        End Using
    End Sub

    ''' <summary>
    ''' A group task on a domain ("DGarkwe.test\Sales") runs on the controller that the domain list
    ''' names (ARKMain.lst, as the domain enumeration fills it on Windows): its groups are the domain's.
    ''' </summary>
    <Fact>
    Public Sub GroupTaskOnTheDomainControllerGivesTheMembers()
        Using s As New Scenario()
            Dim main As New WelraTor.DataHandler With {.GStr_Path = s.UserData & Path.DirectorySeparatorChar}
            main.CheckDb("DomainList")
            Dim cn As Object = CreateObject("ADODB.Connection")
            cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & main.DbName("DomainList"))
            cn.Execute("Insert Into tblServers Values ('arkwe.test', 'DC01', 'DC')")
            cn.Close()
            Dim csv As String = Export(s, "Report114", "Members of Local Administrators group", {"arkwe.test"}, {"User"}, {"DGarkwe.test\Sales"})
            Assert.Contains("""DC01"",""Sales"",""jsmith"",""User""", csv)
            Assert.Contains("""DC01"",""Sales"",""mjones"",""User""", csv)
        End Using
    End Sub

    ''' <summary>A group-membership task on a domain hands the domain to the group collection, which stops at the Windows domain locator (README).</summary>
    <Fact>
    Public Sub GroupMembershipTaskHandsTheDomainToTheCollection()
        Using s As New Scenario()
            Assert.Contains("No data is available", Export(s, "Report18", "Group membership with nested groups", {"arkwe.test"}, {}))
            Assert.Contains("ARKWECommon.Utilities-GetPDCName", s.Log)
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
