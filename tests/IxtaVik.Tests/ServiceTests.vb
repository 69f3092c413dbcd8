''' <summary>
''' Services, shares and event logs of a computer, set up as the report engine's wrappers set
''' them up for an interactive run.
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
            Dim host As String = "\\" & Environment.MachineName
            Assert.Equal({host & "|RpcSs|Running|Event Log", host & "|Spooler|Stopped|", host & "|vmms|Running|"},
                         DataFolder.Rows(db, "Select [Host Name], [Service Name], [Current State], [Group] from tblServices order by [Service Name]"))
            Assert.Equal({host & "|Hyper-V Virtual Machine Management|RpcSs", host & "|Print Spooler|RpcSs"},
                         DataFolder.Rows(db, "Select * from tblDependencies order by [Display Name]"))
        End Using
    End Sub

    ''' <summary>
    ''' The share walk reads each listed host's shares through NetAPI (NetShareEnum), which cannot
    ''' run here: the host's enumeration stops there and is logged, and no share is stored.
    ''' </summary>
    <Fact>
    Public Sub SharesOfTheListedHostsStopAtTheShareEnumeration()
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
            Assert.Empty(DataFolder.Rows(db, "Select * from tblDisk"))
            Assert.Contains(data.LogLines, Function(l) l.Contains("SupportInfo-EnumerateSharesInCompuer") AndAlso l.Contains("netapi32"))
        End Using
    End Sub

    ''' <summary>
    ''' A remote event log is read through EventLog(log, computer); Mono's EventLog has no remote
    ''' logs and gives an empty one, so the run ends done with no rows and no error.
    ''' </summary>
    <Fact>
    Public Sub RemoteEventLogIsReadEmpty()
        Using data As New DataFolder()
            Dim db As String = data.NewDatabase("ARKEvt.ark",
                "Create Table [tblSystem]      ([Host Name] TEXT(255), [Source] TEXT(255), [Computer Name] TEXT(255), [User Name] TEXT(255), [Event Date] DATE, [Event Time] TEXT(15), [Event ID] Text(15), [Event Type] TEXT(15), Category TEXT(255), Description MEMO)")
            Dim events As New Events With {.IsInteractive = "Y", .ConnectAsUser = "ARKWE\Administrator", .ConnectAsPassword = "Arkwe.Admin1"}
            ActivateDialogWhenShown()
            events.CollectData("DC01", "System", db)
            Assert.Empty(DataFolder.Rows(db, "Select * from tblSystem"))
            Assert.Empty(DataFolder.Rows(db, "Select * from tblError"))
            Assert.Equal({"DC01|System|D"}, DataFolder.Rows(db, "Select Src, ReportName, ReportStatus from tblStatus"))
        End Using
    End Sub

    ''' <summary>A share walk that fails (netapi32 is absent here) leaves its run marked cancelled, not done.</summary>
    <Fact>
    Public Sub AFailedShareEnumerationIsNotRecordedAsDone()
        Using data As New DataFolder()
            Dim db As String = data.NewDatabase("Enumeration.ark",
                "Create Table [tblShares] ([Server Name] Text(255), [Share Name] Text(255), [Share Path] Text(255))")
            Dim shares As New Enumerator()
            ActivateDialogWhenShown()
            shares.CollectData(Environment.MachineName, "Enumeration-Shares", db)
            Assert.Empty(DataFolder.Rows(db, "Select * from tblShares"))
            Assert.Contains(data.LogLines, Function(l) l.Contains("EnumerateShares"))
            Assert.Equal({"\\" & Environment.MachineName & "|Enumeration-Shares|C"},
                         DataFolder.Rows(db, "Select Src, ReportName, ReportStatus from tblStatus"))
        End Using
    End Sub
End Class
