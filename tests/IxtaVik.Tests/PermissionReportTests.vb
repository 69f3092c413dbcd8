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
End Class
