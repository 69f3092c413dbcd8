Imports System.Xml.Linq

''' <summary>
''' The AD reporter's report lists as ARKWEControl joins them: the list item's Tag (from
''' ARKWEControl.xaml; the WPF control cannot load here) is the report key handed to the wizards
''' and, through BuiltinReportForm (which holds WPF views, so its engine calls are made here as it
''' makes them), to 021's Reports.
''' </summary>
Public Class ReportListTests
    ''' <summary>The Tag of the item of the control's list that shows this text.</summary>
    Private Shared Function ItemKey(ByVal list As String, ByVal text As String) As String
        Dim folder As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(folder.FullName, "003_ReportSelection"))
            folder = folder.Parent
        Loop
        Dim xaml As XDocument = XDocument.Load(Path.Combine(folder.FullName, "003_ReportSelection", "src", "ARKWE", "ARKWEControl.xaml"))
        Dim listBox As XElement = xaml.Descendants().Single(Function(e) CStr(e.Attribute(XName.Get("Name", "http://schemas.microsoft.com/winfx/2006/xaml"))) = list)
        Return (From item In listBox.Elements() Where item.Descendants().Any(Function(t) CStr(t.Attribute("Text")) = text) Select CStr(item.Attribute("Tag"))).Single()
    End Function

    ''' <summary>The engine as BuiltinReportForm.CollectReport hands it the report key.</summary>
    Private Shared Function Engine(ByVal key As String) As WelraTor.Reports
        MainModule.GObj_DataHandler.GStr_Resource = "Reports"
        MainModule.GObj_DataHandler.GStr_Tab = "Reports-" & key
        Return New WelraTor.Reports With {.GObj_DataHandler = MainModule.GObj_DataHandler, .EnumMode = ARKWECommon.ADConnectionManager.EnumerationMode}
    End Function

    ''' <summary>
    ''' File and Folder Permissions: the wizard, given two folders, closes with them and the
    ''' item's key; the engine's collection for that key reads the folder options the wizard saved
    ''' (Include sub-folders True, level 0, hide identical True) into each folder's status key. Mono
    ''' reads no NTFS ACLs, so the walk itself records nothing more.
    ''' </summary>
    <Fact>
    Public Sub TheFolderPermissionsItemCollectsTheWizardsFoldersWithTheirOptions()
        Dim folders() As String = {"\\localhost\data\a", "\\localhost\data\b"}
        Using data As New DataFolder()
            ARKWECommon.mGlob.GB_FullVersion = True
            Try
                Dim info As New ARKWE.BuiltinReportSelectionInfo With {.ReportName = "File and Folder Permissions", .ReportKey = ItemKey("PermissionsListBox", "File and Folder Permissions"), .ReportCategory = "PermissionsListBox", .IspermissionReport = True, .IsDialogCancelled = True}
                Using wizard As New PermissionWizardForm With {.BRSelectionInfoObject = info, .IsInputFromActionPane = True}
                    DataFolder.WhenOpen(Of PermissionWizardForm)(Sub(f)
                                                                     For Each folder As String In folders
                                                                         f.txtFolderPath.Text = folder
                                                                         f.cmdAddFolder.PerformClick()
                                                                     Next
                                                                     f.cmdCancel.PerformClick()
                                                                 End Sub)
                    wizard.ShowDialog()
                End Using
                Assert.False(info.IsDialogCancelled, data.Log)
                Assert.Equal("Report211", info.ReportKey)
                Assert.Equal(folders, DirectCast(info.SharedFolderList, Object()).Take(2).Cast(Of String)())

                Engine(info.ReportKey).Collect(info.ReportKey, 1, False, Nothing, Nothing, Nothing, info.SharedFolderList, "", Nothing, False)

                For Each folder As String In folders
                    Assert.Equal("D", TestScalar(MainModule.GObj_DataHandler.DbName("Reports"), "Select ReportStatus from tblStatus Where [Folder Path] = '" & folder & "|True|0|True' And ReportName = 'Report211'"))
                Next
            Finally
                ARKWECommon.mGlob.GB_FullVersion = False
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' A folder report that the built-in collector does not take (Report213, permissions of a
    ''' folder) goes to the permission component, which records the folder's sub-folders in the
    ''' report's folder table (Mono reads no NTFS ACLs: no access entries).
    ''' </summary>
    <Fact>
    Public Sub AFolderReportOfThePermissionComponentRecordsTheFolders()
        Using data As New DataFolder()
            Dim share As String = Path.Combine(data.Root, "share")
            Directory.CreateDirectory(Path.Combine(share, "Finance"))
            Dim reports As WelraTor.Reports = Engine("Report213")
            Assert.True(MainModule.GObj_DataHandler.CheckDb("Reports"))
            reports.Collect("Report213", 1, False, Nothing, Nothing, Nothing, New Object() {share, Nothing}, "", Nothing, False)
            Assert.Equal(Path.Combine(share, "Finance"), TestScalar(MainModule.GObj_DataHandler.DbName("Reports"), "Select [Folder Path] from " & reports.Tables(0)))
        End Using
    End Sub

    ''' <summary>
    ''' A Users and Groups and a Domains item collect, for the domain, the report the engine names
    ''' as the item does: the engine records that report's status for the domain, and the ARKRpt70
    ''' component the report's rows.
    ''' </summary>
    <Theory>
    <InlineData("UsersGroupsListBox", "Users", "List of User accounts", "Select UserName from tblUser Where UserName = 'jsmith'")>
    <InlineData("DomainsListBox", "Domain Controllers", "List of Domain Controllers", "Select ServerName from tblDomainMaster Where ServerName = 'DC01'")>
    Public Sub AListItemCollectsTheReportItNames(ByVal list As String, ByVal item As String, ByVal title As String, ByVal row As String)
        Using data As New DataFolder()
            Dim key As String = ItemKey(list, item)
            Dim reports As WelraTor.Reports = Engine(key)
            Assert.Equal(title, reports.GetReportName(key))
            Assert.True(MainModule.GObj_DataHandler.CheckDb("Reports"))

            reports.CollectBuiltinReports(key, 0, True, New Object() {"arkwe.test", Nothing}, New Object() {"", Nothing}, New Object() {"", Nothing}, Nothing, Nothing, Nothing, Nothing)

            Assert.Equal(key, TestScalar(MainModule.GObj_DataHandler.DbName("Reports"), "Select ReportName from tblStatus Where Src = 'arkwe.test'"))
            Assert.NotNull(TestScalar(MainModule.GObj_DataHandler.DbName("Reports"), row))
        End Using
    End Sub

    ''' <summary>
    ''' The permission wizard's Back and Remove as the form joins them: on the folders step of an
    ''' account report, Back returns to the accounts step with Next; Remove takes the selected
    ''' account off the list and disables Next.
    ''' </summary>
    <Fact>
    Public Sub TheWizardsBackAndRemoveButtonsWork()
        Using data As New DataFolder()
            Dim info As New ARKWE.BuiltinReportSelectionInfo With {.ReportName = "Permissions", .ReportKey = "Report222", .IspermissionReport = True, .IsDialogCancelled = True}
            Using wizard As New PermissionWizardForm With {.BRSelectionInfoObject = info, .IsInputFromActionPane = True}
                DataFolder.WhenOpen(Of PermissionWizardForm)(Sub(f)
                                                                 f.SearchTextBox.Text = "ARKWE\jsmith"
                                                                 DataFolder.Invoke(f, "AddTypedAccount", f, EventArgs.Empty)
                                                                 f.cmdCancel.PerformClick()
                                                                 Assert.True(f.frFolders.Visible)
                                                                 f.cmdOK.PerformClick()
                                                                 Assert.True(f.frSelectAccounts.Visible)
                                                                 Assert.Equal("Step 1 of 2", f.lblInfo.Text)
                                                                 Assert.Equal("&Next", f.cmdCancel.Text)
                                                                 f.lvwSelectedAccounts.Items(0).Selected = True
                                                                 f.cmdRemoveAccntFromList.PerformClick()
                                                                 Assert.Empty(f.lvwSelectedAccounts.Items)
                                                                 Assert.False(f.cmdCancel.Enabled)
                                                                 f.Close()
                                                             End Sub)
                wizard.ShowDialog()
            End Using
            Assert.True(info.IsDialogCancelled)
        End Using
    End Sub

    ''' <summary>Domains, which the engine has no report for, carries a key the engine names no report.</summary>
    <Fact>
    Public Sub TheDomainsItemOpensNoOtherReport()
        Using data As New DataFolder()
            Dim key As String = ItemKey("DomainsListBox", "Domains")
            Assert.Equal("", Engine(key).GetReportName(key))
        End Using
    End Sub

    ''' <summary>
    ''' An item's report wizard (Domain Controllers; Share Permissions, which the Permissions list
    ''' opens here, not in the permission wizard), Next on the domains step (All Domains; the domain
    ''' is added as the domain locator, which Mono lacks, would list it) and Finish on the criteria
    ''' step, which offers the report's types: with arkwe.test connected in the connection manager
    ''' (a shares report asks it for the domain's account), it closes with its selection, not
    ''' cancelled, though Mono raises FormClosed inside Close.
    ''' </summary>
    <Theory>
    <InlineData("DomainsListBox", "Domain Controllers", "Domains", "Windows Server 2019|Windows Server 2016|Windows Server 2012 R2|Windows Server 2012|Windows Server 2008 R2|Windows Server 2008")>
    <InlineData("PermissionsListBox", "Share Permissions", "PermissionsListBox", "Folder Share|Admin Share")>
    Public Sub TheReportWizardsFinishKeepsItsSelection(ByVal list As String, ByVal item As String, ByVal category As String, ByVal types As String)
        Using data As New DataFolder()
            ARKWECommon.ADConnectionManager.ConnectionTable = New DataTable()
            ARKWECommon.ADConnectionManager.SaveInConnectionTable(Nothing, "arkwe.test", "arkwe.test", 0, False, "CN=Administrator,CN=Users,DC=arkwe,DC=test", False, "Connected", "Arkwe.Admin1")
            Dim info As New ARKWE.BuiltinReportSelectionInfo With {.ReportName = item, .ReportKey = ItemKey(list, item), .ReportCategory = category, .IsDialogCancelled = True}
            Dim offered As New List(Of String)
            Using wizard As New ReportWizardForm With {.BRSelectionInfoObject = info, .IsInputFromActionPane = True}
                DataFolder.WhenOpen(Of ReportWizardForm)(Sub(f)
                                                             f.tvwDomServers.Nodes.Add("arkwe.test", "arkwe.test")
                                                             f.cmdCancel.PerformClick()
                                                             offered.AddRange(From n As TreeNode In f.tvwCriteria1.Nodes Select n.Text)
                                                             f.cmdCancel.PerformClick()
                                                             f.Close()
                                                         End Sub)
                wizard.ShowDialog()
            End Using
            ARKWECommon.ADConnectionManager.ConnectionTable = New DataTable()
            Assert.Equal(types.Split("|"c), offered)
            Assert.False(info.IsDialogCancelled, data.Log)
            Assert.Equal("arkwe.test", DirectCast(info.DomainList, Object())(0))
        End Using
    End Sub

    ''' <summary>A right-click on the report wizard's domain/server tree sets its advanced mode; a left-click clears it.</summary>
    <Fact>
    Public Sub ARightClickOnTheWizardsTreeSetsAdvancedMode()
        Using wizard As New ReportWizardForm()
            DataFolder.Invoke(wizard, "OnServerMouseDown", wizard.tvwDomServers, New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
            Assert.True(CBool(DataFolder.Get(wizard, "_isAdvancedMode")))
            DataFolder.Invoke(wizard, "OnServerMouseDown", wizard.tvwDomServers, New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
            Assert.False(CBool(DataFolder.Get(wizard, "_isAdvancedMode")))
        End Using
    End Sub

    Private Shared Function TestScalar(ByVal database As String, ByVal sql As String) As Object
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & database)
        Try
            Dim rs As Object = cn.Execute(sql)
            TestScalar = If(rs.EOF, Nothing, rs.Fields(0).Value)
            rs.Close()
        Finally
            cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' The Computers item (Report2) in standard mode, run for a domain alone as the report form and
    ''' the scheduled export call it (no server array): the domain's computers are collected and the
    ''' domain gets its status row.
    ''' </summary>
    <Fact>
    Public Sub TheComputersItemCollectsADomainGivenWithoutServers()
        Using data As New DataFolder()
            Dim key As String = ItemKey("DomainsListBox", "Computers")
            Dim reports As WelraTor.Reports = Engine(key)
            reports.EnumMode = 0
            Assert.True(MainModule.GObj_DataHandler.CheckDb("Reports"))

            reports.CollectBuiltinReports(key, 0, True, New Object() {"arkwe.test", Nothing}, New Object() {"", Nothing}, New Object() {"", Nothing}, Nothing, Nothing, Nothing, Nothing)

            Assert.NotNull(TestScalar(MainModule.GObj_DataHandler.DbName("Reports"), "Select ServerName from tblDomainMaster Where DomainName = 'arkwe.test'"))
            Assert.Equal(key, TestScalar(MainModule.GObj_DataHandler.DbName("Reports"), "Select ReportName from tblStatus Where Src = 'arkwe.test'"))
        End Using
    End Sub
End Class
