''' <summary>
''' The directory collectors against the loopback directory (stubs/directory: arkwe.test on
''' 127.0.0.1:389, its domain controller DC01 resolving there), set up as the report engine's
''' wrappers set them up for an interactive run.
''' </summary>
<Collection("IxtaVik")>
Public Class DirectoryTests
    Private Const Admin As String = "CN=Administrator,CN=Users,DC=arkwe,DC=test"
    Private Const Password As String = "Arkwe.Admin1"

    Private Shared Function UsersDatabase(ByVal data As DataFolder) As String
        Return data.NewDatabase("ARKUser.ark",
            "Create Table [tblGroups]        ([Host Name] Text(255), [Member of] Text(255), [Membership Group Description] Memo, [Account Name] Text(255), [Display Name] Text(255), [Group Type] Text(10))",
            "Create Table [tblAllGroups]      ([Server Name] Text(255), [Group Name] Text(255), [Description] Memo)")
    End Function

    Private Shared Sub CollectGroupMembers(ByVal data As DataFolder, ByVal db As String, ByVal password As String)
        Dim users As New User With {.AppPath = data.Root, .IsInteractive = "Y", .IsDc = True, .ConnectAsUser = Admin, .ConnectAsPassword = password}
        ActivateDialogWhenShown()
        users.CollectData("DC01", "Group-Members", db, "ARKWE", "Users-Group-Members")
    End Sub

    <Fact>
    Public Sub GroupsOfTheDomainAndTheirPrimaryMembersAreStored()
        Using data As New DataFolder()
            Dim db As String = UsersDatabase(data)
            CollectGroupMembers(data, db, Password)
            Dim groups = DataFolder.Rows(db, "Select [Group Name] from tblAllGroups")
            Dim members = DataFolder.Rows(db, "Select [Member of], [Account Name] from tblGroups")
            Console.WriteLine(String.Join(vbLf, groups))
            Console.WriteLine(String.Join(vbLf, members))
            Console.WriteLine(String.Join(vbLf, data.LogLines))
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRecordedAsAnError()
        Using data As New DataFolder()
            Dim db As String = UsersDatabase(data)
            CollectGroupMembers(data, db, "wrong")
            Console.WriteLine(String.Join(vbLf, DataFolder.Rows(db, "Select * from tblError")))
            Console.WriteLine(String.Join(vbLf, DataFolder.Rows(db, "Select * from tblStatus")))
            Console.WriteLine(String.Join(vbLf, DataFolder.Rows(db, "Select * from tblAllGroups")))
        End Using
    End Sub
    <Fact>
    Public Sub AccountEnumerationOfTheDomainController()
        Using data As New DataFolder()
            Dim db As String = data.NewDatabase(Path.Combine("ARKWE 9.x", "Enumeration.ark"),
                "Create Table [tblDCAllAccounts] (DomainName Text(255),[Server Name] Text(255), [Account Name] memo, [Account Type] Text(25),[Account SID] Text(255))")
            Dim enumeration As New ADObjectEnumeration With {.IsInteractive = "Y", .AppPath = data.Root}
            ActivateDialogWhenShown()
            enumeration.CollectObjects("DC01", "ARKWE", Admin, Password)
            Console.WriteLine(String.Join(vbLf, DataFolder.Rows(db, "Select * from tblDCAllAccounts")))
            Console.WriteLine(String.Join(vbLf, DataFolder.Rows(db, "Select * from tblStatus")))
            Console.WriteLine(String.Join(vbLf, data.LogLines.Where(Function(l) l.Contains("ADObjectEnumeration"))))
        End Using
    End Sub
    Private Shared Function Domains(ByVal data As DataFolder, ByVal db As String, ByVal key As String) As Domains
        Dim collector As New Domains With {.AppPath = data.Root, .DomainName = "ARKWE", .HostName = "DC01", .ConnectAsUser = Admin,
                                           .ConnectAsPassword = Password, .IsInteractive = True}
        ActivateDialogWhenShown()
        collector.Collectdata("ARKWE", key, db, 1)
        Return collector
    End Function

    <Fact>
    Public Sub DomainSummaryOfTheListedHosts()
        Using data As New DataFolder()
            Dim db As String = data.NewDatabase("ARKDom.ark",
                "Create Table [tblDomainSummary] (DomainName Text(255), [Host Name] Text(255), [Attribute] Text(255))",
                "Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))",
                "Insert into [tblDomainSummaryHostsList] Values ('ARKWE', '" & Environment.MachineName & "')",
                "Insert into [tblDomainSummaryHostsList] Values ('ARKWE', 'HV01')")
            Domains(data, db, "Summary")
            Console.WriteLine(String.Join(vbLf, DataFolder.Rows(db, "Select * from tblDomainSummary")))
            Console.WriteLine(String.Join(vbLf, DataFolder.Rows(db, "Select * from tblError")))
            Console.WriteLine(String.Join(vbLf, DataFolder.Rows(db, "Select * from tblStatus")))
        End Using
    End Sub

    <Fact>
    Public Sub DomainTrusts()
        Using data As New DataFolder()
            Dim db As String = data.NewDatabase("ARKDom.ark",
                "Create Table [tblTrust] (DomainName TEXT(255), [Domain Names] TEXT(255), [Trusted] Text(3), [Trusting] Text(3))")
            Domains(data, db, "Trust")
            Console.WriteLine(String.Join(vbLf, DataFolder.Rows(db, "Select * from tblTrust")))
            Console.WriteLine(String.Join(vbLf, DataFolder.Rows(db, "Select * from tblError")))
            Console.WriteLine(String.Join(vbLf, DataFolder.Rows(db, "Select * from tblStatus")))
        End Using
    End Sub
End Class
