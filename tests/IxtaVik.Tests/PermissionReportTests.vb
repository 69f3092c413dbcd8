''' <summary>
''' The NTFS permission reports (BuiltinReports) over a local folder tree, called the way the
''' report engine calls them for Report214 (folders) and Report215 (files): one share per array
''' slot, plus the empty trailing slot the engine's ReDim Preserve leaves. Mono reads no NTFS
''' ACLs (Directory/File.GetAccessControl throw PlatformNotSupportedException, which the
''' collectors log as access denied), so each item the walk reaches shows up as one logged
''' failure of the per-item collector.
''' </summary>
<Collection("IxtaVik")>
Public Class PermissionReportTests

    Private Shared Function Attempts(ByVal data As DataFolder, ByVal collector As String) As Integer
        Return data.LogLines.Count(Function(l) l.Contains("Built-in Reports-" & collector))
    End Function

    ''' <summary>Set up as the scheduled export runner sets it: not interactive, with a progress stream.</summary>
    Private Shared Function Report(ByVal data As DataFolder) As BuiltinReports
        Return New BuiltinReports With {.AppPath = data.Root, .IsInteractive = "N",
            .ValidatorInfo = New ValidatorStreamInfo With {.OpenStream = New StreamWriter(Path.Combine(data.Root, "Progress.txt"))}}
    End Function

    ''' <summary>The report set up as Report, writing its permission rows to the folder security
    ''' table of a fresh PowerSearch.dat (returned in db), with all inheritance and audit outcomes.</summary>
    Private Shared Function SecurityReport(ByVal data As DataFolder, ByRef db As String) As BuiltinReports
        db = data.NewDatabase("PowerSearch.dat", "Create Table [tblSecurity] (TaskName Text(255), [Host Name] Text(255), SecShareName Text(255), [SecFolder/FileName] Text(255), [SecFolder/FilePath] Text(255), [User/Group Name] Text(255), Permissions Memo, [Additional Permissions] Memo, [Extra Permissions] Memo, [Special Permissions] Memo, [Special Extra Permissions] Memo, SID Text(255), [Access Control Type] Text(50), Inherited Text(10), [Object Type] Text(50))")
        Dim rpt As BuiltinReports = Report(data)
        rpt.FolderSecurityTable = "tblSecurity"
        rpt.AuditReportInfoSelection = New AuditInfoSelection()
        Return rpt
    End Function

    <Fact>
    Public Sub FolderReportVisitsEveryFolderOfTheShare()
        Using data As New DataFolder()
            Dim root As String = data.MakeFolder("")
            data.MakeFolder(Path.Combine("a", "b"))
            data.MakeFolder("c")
            Report(data).GetShareFolderPermissions({root, Nothing}, {True, Nothing}, {0, Nothing}, "tblMain", "tblSecurity", False, {"", Nothing})
            ' The share root, a, a/b and c.
            Assert.Equal(4, Attempts(data, "GetFolderObjectEffectivePermission"))
            ' The collector logs an unreadable ACL (error 5) as access denied and goes on.
            Assert.Contains(data.LogLines, Function(l) l.Contains("GetFolderObjectEffectivePermission" & vbTab & "5" & vbTab & "Access is denied"))
        End Using
    End Sub

    <Fact>
    Public Sub CancelTextStopsTheWalkAfterTheShareRoot()
        Using data As New DataFolder()
            Dim root As String = data.MakeFolder("")
            data.MakeFolder("a")
            data.MakeFolder("c")
            Dim rpt As BuiltinReports = Report(data)
            rpt.PermissionReportCancel.Text = "Cancel"
            rpt.GetShareFolderPermissions({root, Nothing}, {True, Nothing}, {0, Nothing}, "tblMain", "tblSecurity", False, {"", Nothing})
            Assert.Equal(1, Attempts(data, "GetFolderObjectEffectivePermission"))
        End Using
    End Sub

    <Fact>
    Public Sub FileReportVisitsFilesAndFolders()
        Using data As New DataFolder()
            Dim root As String = data.MakeFolder("")
            Dim a As String = data.MakeFolder("a")
            File.WriteAllText(Path.Combine(root, "one.txt"), "1")
            File.WriteAllText(Path.Combine(a, "two.txt"), "2")
            Report(data).GetShareFilePermissions({root, Nothing}, {True, Nothing}, {0, Nothing}, "tblMain", "tblSecurity", False, {"", Nothing})
            ' The share root, one.txt, a and a/two.txt.
            Assert.Equal(4, Attempts(data, " GetFileObjectEffectivePermission"))
        End Using
    End Sub

    <Fact>
    Public Sub FileReportWithALevelStopsAtThatDepth()
        Using data As New DataFolder()
            Dim root As String = data.MakeFolder("")
            Dim a As String = data.MakeFolder("a")
            File.WriteAllText(Path.Combine(root, "one.txt"), "1")
            File.WriteAllText(Path.Combine(a, "two.txt"), "2")
            Report(data).GetShareFilePermissions({root, Nothing}, {True, Nothing}, {1, Nothing}, "tblMain", "tblSecurity", False, {"", Nothing})
            ' The share root, then what lies one level down (a and one.txt); a/two.txt is deeper.
            Assert.Equal(3, Attempts(data, " GetFileObjectEffectivePermission"))
        End Using
    End Sub
    ''' <summary>Only the relative IDs 501 and 514 (Guest, Domain Guests) make an account a guest, not an ID such as 1501.</summary>
    <Fact>
    Public Sub AnAccountWhoseIdEndsIn501IsNoGuest()
        Using data As New DataFolder()
            Dim rpt As BuiltinReports = Report(data)
            Assert.False(rpt.IsGuestAccount("S-1-5-21-1004336348-1177238915-682003330-1501"))
            Assert.True(rpt.IsGuestAccount("S-1-5-21-1004336348-1177238915-682003330-501"))
        End Using
    End Sub

    ''' <summary>An audit entry stored with no permission names (deny Full Control is stored so) reads as Full Control.</summary>
    <Fact>
    Public Sub EmptyStoredAuditPermissionsReadAsFullControl()
        Using data As New DataFolder()
            Dim rpt As BuiltinReports = Report(data)
            rpt.IsAuditReport = True
            Dim present As New List(Of String)
            rpt.SearchForAllEqualityPermissions(New List(Of String), "S-1-1-0", "", present, New List(Of String))
            Assert.Equal({"Full Control"}, present)
        End Using
    End Sub

    ''' <summary>An inherited failure audit entry, with both Failure and All selected, gives one Failure row and no All row.</summary>
    <Fact>
    Public Sub FailureAuditRightsAreReportedOnceUnderFailure()
        Using data As New DataFolder()
            Dim db As String = Nothing
            Dim rpt As BuiltinReports = SecurityReport(data, db)
            rpt.BasicPermissions = New List(Of String) From {"Read"}
            rpt.SearchAllItemsForAuditPrincipalPermissions(New Dictionary(Of String, String) From {{"S-1-1-0$Failure", "Read"}}, New Dictionary(Of String, String), False, True, "S-1-1-0", "Everyone", data.Root, "share", "folder", "localhost", "Folder", True)
            Assert.Equal({"Failure|Yes"}, DataFolder.Rows(db, "Select [Access Control Type], Inherited from tblSecurity"))
        End Using
    End Sub

    ''' <summary>An inherited failure audit entry held only as an advanced right is read from its "$Failure" key.</summary>
    <Fact>
    Public Sub InheritedAdvancedFailureAuditEntryIsReported()
        Using data As New DataFolder()
            Dim db As String = Nothing
            Dim rpt As BuiltinReports = SecurityReport(data, db)
            rpt.SearchForAuditAllAdvancedPermissions(New List(Of String), New List(Of String), New Dictionary(Of String, String) From {{"S-1-1-0$Failure", "Traverse Folder"}}, "Everyone", data.Root, "S-1-1-0", BuiltinReports.FAILURE, "share", "folder", "localhost", "Folder", New List(Of String), New List(Of String))
            Assert.Equal({"Failure|Yes"}, DataFolder.Rows(db, "Select [Access Control Type], Inherited from tblSecurity"))
        End Using
    End Sub

    ''' <summary>In the advanced mode a basic deny right with no advanced entry is still reported, as an allow right is.</summary>
    <Fact>
    Public Sub BasicDenyRightWithoutAdvancedEntryIsReported()
        Using data As New DataFolder()
            Dim db As String = Nothing
            Dim rpt As BuiltinReports = SecurityReport(data, db)
            rpt.SearchForAllAdvancedPermissions1(New List(Of String) From {"Read"}, New List(Of String), New Dictionary(Of String, String), "Everyone", data.Root, "S-1-1-0", BuiltinReports.DENY_ONLY, "share", "folder", "localhost", "Folder", New List(Of String), New List(Of String), False)
            Assert.Equal({"Deny|Yes"}, DataFolder.Rows(db, "Select [Access Control Type], Inherited from tblSecurity"))
        End Using
    End Sub
End Class
