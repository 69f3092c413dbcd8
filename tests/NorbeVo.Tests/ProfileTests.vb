Imports NorbeVo

''' <summary>Share and account profiles saved from their dialogs and read back through ShareProfile / UserProfile.</summary>
<Collection("NorbeVo")>
Public Class ProfileTests

    Private Shared Function Shares(data As DataFolder) As ShareProfile
        Return New ShareProfile With {.AppPath = data.UserData, .ErrorLogFileName = Path.Combine(data.UserData, "ARKWEErrorLog.Log")}
    End Function

    Private Shared Function NewShareDialog(ByVal data As DataFolder) As frmShareProfile
        Dim profiles As ShareProfile = Shares(data)
        profiles.InitializeShareProfileDB()
        Return New frmShareProfile(New ShareProfileInfo With {.DatabasePath = Path.Combine(data.UserData, ShareProfile.ENTERPRISE_SHARE_PROFILE_DATABASE), .ErrorLogFile = profiles.ErrorLogFileName})
    End Function

    Private Shared Function SaveShares(ByVal dialog As frmShareProfile, ByVal name As String, ByVal path As String) As DialogResult
        Dim result As DialogResult = DialogResult.Abort
        DataFolder.WhenOpen(Of frmShareProfile)(Sub(f)
                                                    f.txtProfileName.Text = name
                                                    f.LoadExistingShares(New List(Of ARKWECommon.ShareDomainWrapper) From {New ARKWECommon.ShareDomainWrapper With {.SharePath = path, .DomainName = "ARKWE"}})
                                                    f.cmdOK.PerformClick()
                                                    result = f.DialogResult
                                                    If f.Visible Then f.Close()
                                                End Sub)
        dialog.ShowDialog()
        Return result
    End Function

    <Fact>
    Public Sub ShareProfileIsSavedAndLoadedBack()
        Using data As New DataFolder()
            Assert.Equal(DialogResult.OK, SaveShares(NewShareDialog(data), "Finance", "\\fs01\finance"))
            Dim names As New List(Of String)
            Shares(data).GetSavedShareProfile(names)
            Assert.Equal({"Finance"}, names)
            Dim saved As List(Of ARKWECommon.ShareDomainWrapper) = Nothing
            Assert.True(Shares(data).GetProfileDetails("Finance", saved))
            Assert.Equal("\\fs01\finance", saved.Single().SharePath)
            Assert.Equal("ARKWE", saved.Single().DomainName)
        End Using
    End Sub

    <Fact>
    Public Sub ANewShareProfileCannotTakeASavedName()
        Using data As New DataFolder()
            SaveShares(NewShareDialog(data), "Finance", "\\fs01\finance")
            Assert.Equal(DialogResult.None, SaveShares(NewShareDialog(data), "Finance", "\\fs02\other"))
            Dim saved As List(Of ARKWECommon.ShareDomainWrapper) = Nothing
            Shares(data).GetProfileDetails("Finance", saved)
            Assert.Equal("\\fs01\finance", saved.Single().SharePath)
        End Using
    End Sub

    ''' <summary>
    ''' A changed profile whose new share the store refuses (a path longer than the Share Path column,
    ''' 255 characters, which the stand-in store enforces through a check) keeps the dialog open.
    ''' </summary>
    <Fact>
    Public Sub AChangedProfileThatIsNotSavedKeepsTheDialogOpen()
        Using data As New DataFolder()
            Dim info As ShareProfileInfo = NewShareDialog(data).ShareInfo
            Dim cn As Object = CreateObject("ADODB.Connection")
            cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & info.DatabasePath)
            cn.Execute("Drop Table [tblShareSavedProfileDetails]")
            cn.Execute("Create table [tblShareSavedProfileDetails] ([Profile Name] Text(150), [Share Path] Text(255), DomainName text(255), Check (Len([Share Path]) <= 255))")
            cn.Execute("Insert into [tblShareSavedProfileDetails] values ('Finance', '\\fs01\finance', 'ARKWE')")
            cn.Close()
            Using manager As New frmShareProfileManager(info)
                Assert.Equal(DialogResult.None, SaveShares(manager.OpenProfile("Finance"), "Finance", "\\fs01\" & New String("f"c, 300)))
            End Using
        End Using
    End Sub

    ''' <summary>A second import whose file dialog is cancelled reads no file.</summary>
    <Fact>
    Public Sub ACancelledImportReadsNoFile()
        Using data As New DataFolder()
            Dim list As String = Path.Combine(data.UserData, "shares.txt")
            File.WriteAllText(list, "\\fs01\finance")
            Dim count As Integer = -1
            DataFolder.WhenOpen(Of frmShareProfile)(Sub(f)
                                                        ' The file of an earlier import.
                                                        GetType(frmShareProfile).GetField("mstrFilePath", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(f, list)
                                                        ' Cancels the file dialog (and any window opened after it).
                                                        Dim closer As New Timer With {.Interval = 100}
                                                        AddHandler closer.Tick, Sub() If Form.ActiveForm IsNot Nothing AndAlso Form.ActiveForm IsNot f Then Form.ActiveForm.Close()
                                                        closer.Start()
                                                        f.cmdImportFolderUNCPathFromFile.PerformClick()
                                                        closer.Stop()
                                                        count = f.lvwFolders.Items.Count
                                                        f.Close()
                                                    End Sub)
            NewShareDialog(data).ShowDialog()
            Assert.Equal(0, count)
        End Using
    End Sub

    Private Shared Function Accounts(ByVal data As DataFolder) As UserProfile
        Return New UserProfile With {.AppPath = data.UserData, .ErrorLogFileName = Path.Combine(data.UserData, "ARKWEErrorLog.Log")}
    End Function

    ''' <summary>In the account loader: a server with two accounts, one of them clicked, then OK.</summary>
    Private Shared Sub PickAccountInLoader(ByVal loader As frmAccLoadDlg)
        Dim server As TreeNode = loader.tvwUserListServers.Nodes.Add("DDC01", "DC01", "unchecked1", "unchecked1")
        server.Tag = "server"
        frmAccLoadDlg.AddItem(server, "Administrator", "User", False)
        frmAccLoadDlg.AddItem(server, "Domain Admins", "GlobalGroup", False)
        Dim click As New TreeNodeMouseClickEventArgs(server.Nodes(0), MouseButtons.Left, 1, 0, 0)
        GetType(TreeView).GetMethod("OnNodeMouseClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(loader.tvwUserListServers, {click})
        loader.cmdOK.PerformClick()
    End Sub

    <Fact>
    Public Sub AccountsPickedInTheLoaderAreSavedAsAProfileAndLoadedBack()
        Using data As New DataFolder()
            DataFolder.WhenOpen(Of frmUserProfiles)(Sub(f)
                                                        f.txtProfileName.Text = "Admins"
                                                        DataFolder.WhenOpen(Of frmAccLoadDlg)(AddressOf PickAccountInLoader)
                                                        f.cmdAddAccounts.PerformClick()
                                                        f.cmdSave.PerformClick()
                                                        f.cmdClose.PerformClick()
                                                    End Sub)
            Dim name As String = String.Empty
            Accounts(data).CreateNewAccountProfile(name)
            Assert.Equal("Admins", name)
            Dim saved As Dictionary(Of String, List(Of String)) = Nothing
            Assert.True(Accounts(data).GetProfileDetails("Admins", saved))
            Assert.Equal({"Administrator|User"}, saved("DC01"))
            Assert.Single(saved)
        End Using
    End Sub

    <Fact>
    Public Sub AnAccountProfileWithoutANameIsNotSaved()
        Using data As New DataFolder()
            DataFolder.WhenOpen(Of frmUserProfiles)(Sub(f)
                                                        f.AddAccount("DC01", "Administrator", "User")
                                                        f.cmdSave.PerformClick()
                                                        f.cmdClose.PerformClick()
                                                    End Sub)
            Dim name As String = String.Empty
            Accounts(data).CreateNewAccountProfile(name)
            Assert.Equal(String.Empty, name)
            Dim names As New List(Of String)
            Accounts(data).GetSavedUserProfile(names)
            Assert.Empty(names)
        End Using
    End Sub
End Class
