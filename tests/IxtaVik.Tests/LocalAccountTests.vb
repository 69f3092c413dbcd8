''' <summary>
''' The users collector's machine-context jobs (GetLocalUsers, GetLocalGroups: a PrincipalContext of
''' the host, answered by the System.DirectoryServices.AccountManagement stand-in from the WMI
''' stand-in's hosts) for the file server FILESRV01 of lab.local (stubs/wmi/hosts.xml), its
''' administrator stored in the connection manager.
''' </summary>
<Collection("IxtaVik")>
Public Class LocalAccountTests

    ''' <summary>
    ''' The collector is set up by an interactive User-Groups run (whose WinNT path cannot run here
    ''' and is logged); its machine-context jobs then store the host's local users, its local groups
    ''' and their members.
    ''' </summary>
    <Fact>
    Public Sub LocalUsersAndGroupsOfAHostAreStored()
        Using data As New DataFolder()
            Dim db As String = data.NewDatabase("ARKUser.ark",
                "Create Table [tblUsers]      ([Server Name] Text(255), [User Name] Text(255))",
                "Create Table [tblAllGroups]      ([Server Name] Text(255), [Group Name] Text(255), [Description] Memo)",
                "Create Table [tblGroups]        ([Host Name] Text(255), [Member of] Text(255), [Membership Group Description] Memo, [Account Name] Text(255), [Display Name] Text(255), [Group Type] Text(10))")
            ADConnectionManager.ConnectionTable = New DataTable()
            Assert.True(ADConnectionManager.SaveInConnectionTable(Nothing, "lab.local", "lab.local", 0, False, "LAB\Administrator", False, "Connected", "Passw0rd!"))
            Dim users As New User With {.AppPath = data.Root, .IsInteractive = "Y", .IsDc = False}
            ActivateDialogWhenShown()
            users.CollectData("FILESRV01", "User-Groups", db, "lab.local", "Users-User-Groups")
            users.GetLocalUsers()
            users.GetLocalGroups()
            Assert.Equal({"\\FILESRV01|Administrator", "\\FILESRV01|Guest", "\\FILESRV01|filebackup"}, DataFolder.Rows(db, "Select [Server Name], [User Name] from tblUsers"))
            Assert.Equal({"\\FILESRV01|Administrators", "\\FILESRV01|Backup Operators"}, DataFolder.Rows(db, "Select [Server Name], [Group Name] from tblAllGroups"))
            Assert.Equal({"Administrators|Administrator", "Administrators|fileops", "Backup Operators|filebackup"}, DataFolder.Rows(db, "Select [Member of], [Account Name] from tblGroups"))
        End Using
    End Sub
End Class
