''' <summary>
''' Services, shares and event logs of a computer, set up as the report engine's wrappers set
''' them up for an interactive run (this machine, described by the WMI stand-in).
''' </summary>
<Collection("IxtaVik")>
Public Class ServiceTests

    <Fact>
    Public Sub ServicesOfThisMachineAreStored()
        Using data As New DataFolder()
            Dim db As String = data.NewDatabase("ARKSrv.ark",
                "Create Table tblServices ([Host Name] TEXT(255), [Display Name] TEXT(255), [Service Name] TEXT(255), [StartUp] TEXT(255), [Service Type] TEXT(255), [Error Control] TEXT(255), [Path] MEMO, [Current State] TEXT(255), [Account] TEXT(255), [Group] TEXT(255))",
                "Create Table tblDependencies ([Host Name] TEXT(255), [Display Name] TEXT(255), Dependencies Text(255))")
            Dim services As New Service With {.IsInteractive = "Y"}
            ActivateDialogWhenShown()
            services.CollectData(Environment.MachineName, "Services", db)
            Console.WriteLine(String.Join(vbLf, DataFolder.Rows(db, "Select * from tblServices")))
            Console.WriteLine(String.Join(vbLf, DataFolder.Rows(db, "Select * from tblDependencies")))
            Console.WriteLine(String.Join(vbLf, DataFolder.Rows(db, "Select * from tblError")))
            Console.WriteLine(String.Join(vbLf, DataFolder.Rows(db, "Select * from tblStatus")))
        End Using
    End Sub
    <Fact>
    Public Sub SharesOfTheListedHosts()
        Using data As New DataFolder()
            Dim db As String = data.NewDatabase("ARKDom.ark",
                "Create Table [tblDisk]               (DomainName Text(255),[Host Name] TEXT(255), [Share Name] TEXT(255), [Share Type] Text(30), Comment Memo, Provider TEXT(255), Path MEMO, [Current Uses] TEXT(15), [Maximum Uses] TEXT(15), [IP Address] TEXT(255))",
                "Create Table [tblDiskSecurity]       (DomainName Text(255),[Server Name] TEXT(255), [SecShareName] TEXT(255), [User Name] TEXT(255), [Security] TEXT(255))",
                "Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))",
                "Insert into [tblDomainSummaryHostsList] Values ('ARKWE', '" & Environment.MachineName & "')")
            Dim shares As New SupportInfo With {.IsInteractive = "Y",
                .ShareDiskquery = "Select * from [tblDisk] where 1=2", .ShareSecurityQuery = "Select * from [tblDiskSecurity] where 1=2",
                .ScanProfileQuery = "Select * from [tblDomainSummaryHostsList] where DomainName='ARKWE'"}
            ActivateDialogWhenShown()
            shares.CollectSharesinDomain("DC01", "ARKWE", "", "", "Shares", db, 1, "")
            Console.WriteLine(String.Join(vbLf, DataFolder.Rows(db, "Select * from tblDisk")))
            Console.WriteLine(String.Join(vbLf, DataFolder.Rows(db, "Select * from tblError")))
            Console.WriteLine(String.Join(vbLf, DataFolder.Rows(db, "Select * from tblStatus")))
            Console.WriteLine(String.Join(vbLf, data.LogLines.Where(Function(l) l.Contains("Share"))))
        End Using
    End Sub
    <Fact>
    Public Sub RemoteEventLog()
        Using data As New DataFolder()
            Dim db As String = data.NewDatabase("ARKEvt.ark",
                "Create Table [tblSystem]      ([Host Name] TEXT(255), [Source] TEXT(255), [Computer Name] TEXT(255), [User Name] TEXT(255), [Event Date] DATE, [Event Time] TEXT(15), [Event ID] Text(15), [Event Type] TEXT(15), Category TEXT(255), Description MEMO)")
            Dim events As New Events With {.IsInteractive = "Y", .ConnectAsUser = "ARKWE\Administrator", .ConnectAsPassword = "Arkwe.Admin1"}
            ActivateDialogWhenShown()
            events.CollectData("DC01", "System", db)
            Console.WriteLine(String.Join(vbLf, DataFolder.Rows(db, "Select * from tblSystem")))
            Console.WriteLine(String.Join(vbLf, DataFolder.Rows(db, "Select * from tblError")))
            Console.WriteLine(String.Join(vbLf, DataFolder.Rows(db, "Select * from tblStatus")))
            Console.WriteLine(String.Join(vbLf, data.LogLines.Where(Function(l) l.Contains("Event"))))
        End Using
    End Sub
End Class
