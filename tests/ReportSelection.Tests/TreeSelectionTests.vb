''' <summary>
''' What the wizards gather from their share trees, as their Next and Finish do: shares and accounts
''' are picked by their "checked1" image, and servers carry the tag "server".
''' </summary>
Public Class TreeSelectionTests
    Private Shared Function Node(ByVal text As String, ByVal checked As Boolean, ByVal tag As Object, ByVal ParamArray children() As TreeNode) As TreeNode
        Return New TreeNode(text, children) With {.ImageKey = If(checked, "checked1", "unchecked1"), .Tag = tag}
    End Function

    ''' <summary>An unticked share under a server is not collected for the export.</summary>
    <Fact>
    Public Sub AnUncheckedShareIsNotCollected()
        Using data As New DataFolder()
            Using form As New PowerExportForm()
                Dim folders As New Collection()
                DataFolder.Set(form, "_collectedFolders", folders)
                Dim tree As New TreeView()
                tree.Nodes.Add(Node("ARKWE", False, Nothing, Node("FS01", False, "server", Node("Data", False, "*$^&@\\FS01\Data"), Node("Public", True, "*$^&@\\FS01\Public"))))
                form.CollectSelectedShares(tree, False, True)
                Assert.Equal(1, folders.Count)
                Assert.Equal("Public", DirectCast(folders(1), ARKWECommon.SharedFolderInfo).SharedFolderName)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Ticked accounts at the top of the tree, after a ticked node with no tag, are collected by both
    ''' wizards (they have no server above them).
    ''' </summary>
    <Fact>
    Public Sub TickedAccountsAtTheTopOfTheTreeAreCollected()
        Using data As New DataFolder()
            Dim tree As New TreeView()
            tree.Nodes.Add(Node("Workgroup", True, Nothing))
            tree.Nodes.Add(Node("jsmith", True, "*$^&@\\FS01\Data"))
            Using form As New PowerExportForm()
                form.CollectSelectedUsers(tree, False, False)
                Assert.Equal(1, form.lvwSelectedAccounts.Items.Count)
                Assert.Equal("jsmith", form.lvwSelectedAccounts.Items(0).Text)
            End Using
            Using wizard As New PermissionWizardForm()
                wizard.CollectSelectedUsers(tree, False, False)
                Assert.Equal(1, wizard.lvwSelectedAccounts.Items.Count)
                Assert.Equal("jsmith", wizard.lvwSelectedAccounts.Items(0).Text)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Shares read again for a server whose share nodes are already in the share dialog's tree (a
    ''' rescan) keep their shared-folder entries.
    ''' </summary>
    <Fact>
    Public Sub ReloadedSharesKeepTheirSharedFolderInfo()
        Using data As New DataFolder()
            MainModule.GObj_DataHandler.CheckDb("Enumerator")
            Dim db As String = MainModule.GObj_DataHandler.DbName("Enumerator")
            Dim cn As Object = CreateObject("ADODB.Connection")
            cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & db)
            cn.Execute("Insert into tblShares (DomainName,[Server Name],[Share Name],[Share Path]) values ('xARKWE', '\\FS01', 'Data', 'Data')")
            cn.Close()
            Using form As New ARKWE.frmEnterpriseWithShares()
                form.colSharedFoldersInfo = New Collection()
                Dim server As New TreeNode("FS01")
                For pass As Integer = 1 To 2
                    DataFolder.Invoke(form, "LoadSharesFromDatabase", New List(Of String) From {"ARKWE\FS01"}, server, db, "", True, False)
                Next
                Assert.Equal(1, server.Nodes.Count)
                Assert.Equal(1, form.colSharedFoldersInfo.Count)
            End Using
        End Using
    End Sub

    ''' <summary>Each host category of the filter tree lists its own reports (Users and Groups, Shares and Resources too).</summary>
    <Fact>
    Public Sub EveryHostCategoryListsItsOwnReports()
        Using data As New DataFolder()
            Dim tree As New TreeView()
            DomainTreeBuilder.LoadCategories(tree, False)
            Assert.Equal(New String() {"Shares"}, tree.Nodes("Shares and Resources").Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray())
            Assert.Contains(tree.Nodes("Users and Groups").Nodes.Cast(Of TreeNode)(), Function(n) n.Text = "Group-Members")
        End Using
    End Sub
End Class
