''' <summary>
''' The directory collectors against the loopback directory (stubs/directory: arkwe.test on
''' 127.0.0.1:389, its domain controller DC01 resolving there), set up as the report engine's
''' wrappers set them up for an interactive run.
''' </summary>
<Collection("IxtaVik")>
Public Class DirectoryTests
    Private Const Admin As String = "CN=Administrator,CN=Users,DC=arkwe,DC=test"
    Private Const Password As String = "Arkwe.Admin1"

    Private Shared Function GroupMembers(ByVal data As DataFolder, ByVal password As String) As String
        Dim db As String = data.NewDatabase("ARKUser.ark",
            "Create Table [tblGroups]        ([Host Name] Text(255), [Member of] Text(255), [Membership Group Description] Memo, [Account Name] Text(255), [Display Name] Text(255), [Group Type] Text(10))",
            "Create Table [tblAllGroups]      ([Server Name] Text(255), [Group Name] Text(255), [Description] Memo)")
        Dim users As New User With {.AppPath = data.Root, .IsInteractive = "Y", .IsDc = True, .ConnectAsUser = Admin, .ConnectAsPassword = password}
        ActivateDialogWhenShown()
        users.CollectData("DC01", "Group-Members", db, "ARKWE", "Users-Group-Members")
        Return db
    End Function

    ''' <summary>
    ''' Every group of the domain is stored. Their members are not: Mono's DirectorySearcher has no
    ''' Tombstone, so each group's member lookup stops there and is logged.
    ''' </summary>
    <Fact>
    Public Sub GroupsOfTheDomainControllerAreStored()
        Using data As New DataFolder()
            Dim db As String = GroupMembers(data, Password)
            Dim groups = DataFolder.Rows(db, "Select [Server Name], [Group Name] from tblAllGroups")
            Assert.Equal(12, groups.Count)
            Assert.Contains("\\DC01|Hyper-V Operators", groups)
            Assert.Contains("\\DC01|Backup Operators", groups)
            Assert.Equal(12, data.LogLines.Count(Function(l) l.Contains("UserDataCom-GetGroupMembers1")))
            Assert.Equal({"\\DC01|D"}, DataFolder.Rows(db, "Select Src, ReportStatus from tblStatus"))
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordIsStoredAsTheHostsError()
        Using data As New DataFolder()
            Dim db As String = GroupMembers(data, "Wrong.Password")
            Assert.Empty(DataFolder.Rows(db, "Select * from tblAllGroups"))
            Assert.Equal({"DC01|Invalid Credentials"}, DataFolder.Rows(db, "Select Src, ErrorMessage from tblError"))
        End Using
    End Sub

    ''' <summary>
    ''' The account enumeration binds and finds the domain's 12 groups and 7 users; their names come
    ''' from LookupAccountSid (advapi32), which cannot run here, so each is logged and no row stored.
    ''' </summary>
    <Fact>
    Public Sub AccountEnumerationOfTheDomainControllerNamesAccountsBySid()
        Using data As New DataFolder()
            Dim db As String = data.NewDatabase(Path.Combine("ARKWE 9.x", "Enumeration.ark"),
                "Create Table [tblDCAllAccounts] (DomainName Text(255),[Server Name] Text(255), [Account Name] memo, [Account Type] Text(25),[Account SID] Text(255))")
            Dim enumeration As New ADObjectEnumeration With {.IsInteractive = "Y", .AppPath = data.Root}
            ActivateDialogWhenShown()
            enumeration.CollectObjects("DC01", "ARKWE", Admin, Password)
            Assert.Empty(DataFolder.Rows(db, "Select * from tblDCAllAccounts"))
            Assert.Equal(19, data.LogLines.Count(Function(l) l.Contains("ADObjectEnumeration-TranslateAccountSidwithouttype")))
            Assert.Equal({"\\DC01|Enumeration-UserGroupsDC|D"}, DataFolder.Rows(db, "Select Src, ReportName, ReportStatus from tblStatus"))
        End Using
    End Sub

    ''' <summary>A second account enumeration collects once, not again with the first run's handlers.</summary>
    <Fact>
    Public Sub ASecondAccountEnumerationCollectsOnce()
        Using data As New DataFolder()
            data.NewDatabase(Path.Combine("ARKWE 9.x", "Enumeration.ark"),
                "Create Table [tblDCAllAccounts] (DomainName Text(255),[Server Name] Text(255), [Account Name] memo, [Account Type] Text(25),[Account SID] Text(255))")
            For run As Integer = 1 To 2
                Dim enumeration As New ADObjectEnumeration With {.IsInteractive = "Y", .AppPath = data.Root}
                ActivateDialogWhenShown()
                enumeration.CollectObjects("DC01", "ARKWE", Admin, Password)
            Next
            Assert.Equal(38, data.LogLines.Count(Function(l) l.Contains("ADObjectEnumeration-TranslateAccountSidwithouttype")))
        End Using
    End Sub

    ''' <summary>A refused bind is logged, and the run records no status, so that a later run collects again.</summary>
    <Fact>
    Public Sub AccountEnumerationWithAWrongPasswordRecordsNoStatus()
        Using data As New DataFolder()
            Dim db As String = data.NewDatabase(Path.Combine("ARKWE 9.x", "Enumeration.ark"),
                "Create Table [tblDCAllAccounts] (DomainName Text(255),[Server Name] Text(255), [Account Name] memo, [Account Type] Text(25),[Account SID] Text(255))")
            Dim enumeration As New ADObjectEnumeration With {.IsInteractive = "Y", .AppPath = data.Root}
            ActivateDialogWhenShown()
            enumeration.CollectObjects("DC01", "ARKWE", Admin, "Wrong.Password")
            Assert.Empty(DataFolder.Rows(db, "Select * from tblStatus"))
            Assert.Contains(data.LogLines, Function(l) l.Contains("ADObjectEnumeration-EnumerateGroups"))
            Assert.Contains(data.LogLines, Function(l) l.Contains("ADObjectEnumeration-EnumerateUsers"))
        End Using
    End Sub

    Private Shared Sub CollectDomain(ByVal data As DataFolder, ByVal db As String, ByVal key As String)
        Dim collector As New Domains With {.AppPath = data.Root, .DomainName = "ARKWE", .HostName = "DC01", .ConnectAsUser = Admin,
                                           .ConnectAsPassword = Password, .IsInteractive = True}
        ActivateDialogWhenShown()
        collector.Collectdata("ARKWE", key, db, 1)
    End Sub

    ''' <summary>
    ''' This machine answers over WMI; HV01 resolves but has no WMI host in the stand-in, as a
    ''' computer whose RPC server is unavailable.
    ''' </summary>
    <Fact>
    Public Sub DomainSummaryOfTheListedHosts()
        Using data As New DataFolder()
            Dim db As String = data.NewDatabase("ARKDom.ark",
                "Create Table [tblDomainSummary] (DomainName Text(255), [Host Name] Text(255), [Attribute] Text(255))",
                "Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))",
                "Insert into [tblDomainSummaryHostsList] Values ('ARKWE', '" & Environment.MachineName & "')",
                "Insert into [tblDomainSummaryHostsList] Values ('ARKWE', 'HV01')")
            CollectDomain(data, db, "Summary")
            Dim summary = DataFolder.Rows(db, "Select [Host Name], Attribute from tblDomainSummary")
            Assert.Contains(Environment.MachineName & "|Server Type: Member Server", summary)
            Assert.Contains(Environment.MachineName & "|OS: Microsoft Windows Server 2016 Datacenter Build 14393", summary)
            Assert.Contains(Environment.MachineName & "|Role: LM Server", summary)
            Assert.Equal({"HV01|The RPC server is unavailable. (Exception from HRESULT: 0x800706BA)"}, DataFolder.Rows(db, "Select Src, ErrorMessage from tblError"))
        End Using
    End Sub

    ''' <summary>Trusts are read through Domain.GetDomain, which Mono does not implement.</summary>
    <Fact>
    Public Sub DomainTrustsEndInTheDomainsError()
        Using data As New DataFolder()
            Dim db As String = data.NewDatabase("ARKDom.ark",
                "Create Table [tblTrust] (DomainName TEXT(255), [Domain Names] TEXT(255), [Trusted] Text(3), [Trusting] Text(3))")
            CollectDomain(data, db, "Trust")
            Assert.Empty(DataFolder.Rows(db, "Select * from tblTrust"))
            Assert.Equal({"ARKWE|Trusted domain information"}, DataFolder.Rows(db, "Select Src, ErrorItemName from tblError"))
        End Using
    End Sub
End Class
