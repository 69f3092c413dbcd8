' Handles expansion and clicks in a dialog's server tree: a node is turned into an account
' collection and list-view fill for one server, and the image-based check marks are kept in step.
' tvwUserListServers_AfterExpand and tvwUserListServers_NodeMouseClick share the same chain of
' steps: take the domain from the node's ancestors, call Collect, record ServerName,
' ReferenceTreeNode and ISScanProfile, then call a list-view fill method. AfterExpand arms the cu
' flag and may call the click handler directly, so the flags blnIgnoreNodeClicks, cu and bjlbC
' decide whether a following click does anything. The click handler also flips the
' "checked1"/"unchecked1" images and pushes them to direct children. It updates the parent through
' SetParentNodeChkImage, adjusts the ct counter and enables cmdOK through IsAnyServerNodeChecked.
Option Strict Off
Option Explicit On
Imports ARKWECommon.ADConnectionManager
Imports System.DirectoryServices

Namespace NorbeVo
Partial Public Class frmAccLoadDlg
    Inherits System.Windows.Forms.Form

#Region "constants"
#End Region

    ''' <summary>
    ''' While True, tvwUserListServers_NodeMouseClick returns at its first test, so no click changes
    ''' images, counts or cmdOK; AfterExpand clears it before making its own synthetic click.
    ''' </summary>
    Private blnIgnoreNodeClicks As Boolean

    ''' <summary>
    ''' Running tally changed only by the click handler: a leaf click moves it by one, any other
    ''' click by the node's direct child count, upward when Node.Checked is True and downward
    ''' otherwise.
    ''' </summary>
    Private ct As Short
    ''' <summary>
    ''' Cleared on every expand; when True at a click on a node showing "checked1" or "unchecked1",
    ''' the click handler clears it and cu and returns without toggling anything.
    ''' </summary>
    Private bjlbC As Boolean
    ''' <summary>
    ''' Set True on every expand, so the next click on a node showing "checked1" or "unchecked1" is
    ''' swallowed: the click handler resets cu and bjlbC and returns early.
    ''' </summary>
    Private cu As Boolean

    ''' <summary>
    ''' The node's tag and first child decide the work: a "torch" first child starts a computer
    ''' search, a "server" node whose first child has SHARE_TAG starts an account collection, and so
    ''' does a "scanserver" node. The three tests are separate Ifs, so more than one block can run
    ''' for the same expand.
    ''' </summary>
    Private Sub tvwUserListServers_AfterExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwUserListServers.AfterExpand
        Dim bFound As Boolean
        Dim Node As TreeNode = e.Node
        ' Both guard flags are set before the "net" exit, so even expanding a "net" node makes the
        ' next checkbox-image click a no-op.
        bjlbC = False
        cu = True
        bFound = False
        If Node.ImageKey = "net" Then
            Exit Sub
        End If

        ' Collection for the expanded node happens only if bFound is True after
        ' FillTreeWithComputersEXForShares returns.
        If Node.FirstNode.ImageKey = "torch" Then
            Me.Text = "Searching servers in '" & Node.Text & "' domain..."
            FillTreeWithComputersEXForShares(tvwUserListServers, Node, bFound, False, "unchecked", "", True)
            If bFound Then
                Dim strDomain As String = String.Empty
                Dim strServer As String = String.Empty
                ' Here the node text is used as both server and domain; expanding "DOMAIN1" calls
                ' Collect("DOMAIN1", "DOMAIN1", ...).
                strDomain = Node.Text
                strServer = Node.Text
                ' Collect receives the configuration data, the path of ARKWEErrorLog.Log and a
                ' final flag. In this handler that flag is True for "server" and "scanserver"
                ' nodes under a DC_KEY parent and False on every other path.
                Collect(strServer, strDomain, ARKWECommon.mGlob.RetrieveDataFromConfiguration(), ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True), False)
                ServerName = strServer
                ReferenceTreeNode = Node
                ISScanProfile = False
                ' The third argument is picked by IIf: CurrentPath(ENUMERATION, True) when
                ' BackEndDatabase is 0, otherwise GetSQLDBName(). IIf is a function, so both
                ' candidates are evaluated on each call.
                AddAllWksAccountsListToListView(Node, strServer, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, ARKWECommon.mGlob.CurrentPath(ENUMERATION, True), ARKWECommon.ADConnectionManager.GetSQLDBName()), False)
            End If
            ' Pending window messages are processed before the title is cleared, so other events,
            ' clicks included, can run at this point.
            Application.DoEvents()
            Me.Text = ""
            ' The condition holds exactly when Node.Checked is True; the toggle below then sets it
            ' to False.
            If Node.Checked AndAlso (Node.Checked Or Not Node.Checked) Then
                blnIgnoreNodeClicks = False
                Node.Checked = IIf(Node.Checked, False, True)
                ' Checked is already False here, so the handler sees an unchecked node and does
                ' not take the expand path again. blnIgnoreNodeClicks was cleared just above, so this call is
                ' not dropped by the handler's first exit.
                tvwUserListServers_NodeMouseClick(tvwUserListServers, New TreeNodeMouseClickEventArgs(Node, MouseButtons.None, 0, 0, 0))
            End If
        End If

        ' The SHARE_TAG child is removed before collecting, so a repeat expand of the same node
        ' does not collect again unless another SHARE_TAG child comes first.
        If Node.Tag = "server" And Node.FirstNode.Tag = SHARE_TAG Then
            If Node.Nodes.ContainsKey(SHARE_TAG) Then
                Node.Nodes(SHARE_TAG).Remove()
            End If
            Me.Text = "Searching users and groups inServers/Workstations '" & Node.Text & "' ..."
            If Node.Tag = "server" Then
                ' For a "server" node the domain is the grandparent's text: server "SRV1" under a
                ' DC_KEY or WK_KEY node under "DOMAIN1" gives Collect("SRV1", "DOMAIN1", ...).
                ' Without a grandparent the domain stays String.Empty, and a parent tagged neither
                ' DC_KEY nor WK_KEY gets no collection.
                Dim strServer As String = Node.Text
                If Node.Parent IsNot Nothing Then
                    If Node.Parent.Tag = DC_KEY Then
                        If Node.Parent.Parent IsNot Nothing Then
                            Dim strDomain As String = String.Empty
                            If Node.Parent.Parent IsNot Nothing Then
                                strDomain = Node.Parent.Parent.Text
                            End If
                            Collect(strServer, strDomain, ARKWECommon.mGlob.RetrieveDataFromConfiguration(), ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True), True)
                            ServerName = strServer
                            ReferenceTreeNode = Node
                            ' ISScanProfile is False on every "server" path and True on every
                            ' "scanserver" path, and the last argument of the list-view fill
                            ' matches it.
                            ISScanProfile = False
                            AddAllWksAccountsListToListView(Node, strServer, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, ARKWECommon.mGlob.CurrentPath(ENUMERATION, True), ARKWECommon.ADConnectionManager.GetSQLDBName()), False)
                        Else
                            Dim strDomain As String = String.Empty
                            If Node.Parent.Parent IsNot Nothing Then
                                strDomain = Node.Parent.Parent.Text
                            End If
                            Collect(strServer, strDomain, ARKWECommon.mGlob.RetrieveDataFromConfiguration(), ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True), True)
                            ServerName = strServer
                            ReferenceTreeNode = Node
                            ISScanProfile = False
                            AddAllWksAccountsListToListView(Node, strServer, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, ARKWECommon.mGlob.CurrentPath(ENUMERATION, True), ARKWECommon.ADConnectionManager.GetSQLDBName()), False)
                        End If
                    ElseIf Node.Parent.Tag = WK_KEY Then
                        Dim strDomain As String = String.Empty
                        If Node.Parent.Parent IsNot Nothing Then
                            strDomain = Node.Parent.Parent.Text
                        End If
                        Collect(strServer, strDomain, ARKWECommon.mGlob.RetrieveDataFromConfiguration(), ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True), False)
                        ServerName = strServer
                        ReferenceTreeNode = Node
                        ISScanProfile = False
                        AddAllWksAccountsListToListView(Node, strServer, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, ARKWECommon.mGlob.CurrentPath(ENUMERATION, True), ARKWECommon.ADConnectionManager.GetSQLDBName()), False)
                    End If
                End If
            End If
            ' Same message pump as above, run before the title set for this search is cleared.
            Application.DoEvents()
            Me.Text = ""
        End If

        ' For "scanserver" nodes the USER_TAG child is removed, and the domain is taken from the
        ' parent rather than the grandparent.
        If Node.Tag = "scanserver" Then
            If Node.Nodes.ContainsKey(USER_TAG) Then
                Node.Nodes(USER_TAG).Remove()
            End If
            Me.Text = "Searching users and groups inServers/Workstations '" & Node.Text & "' ..."
            If Node.Tag = "scanserver" Then
                Dim strServer As String = Node.Text
                If Node.Parent IsNot Nothing Then
                    If Node.Parent.Tag = DC_KEY Then
                        If Node.Parent IsNot Nothing Then
                            ' Only a "scanserver" under a DC_KEY parent is filled through
                            ' AddDCAllAccountsListToListView; every other path in both handlers
                            ' uses AddAllWksAccountsListToListView. On this path ServerName is
                            ' also set before Collect rather than after.
                            Dim strDomain As String = Node.Parent.Text
                            ServerName = strServer
                            Collect(strServer, strDomain, ARKWECommon.mGlob.RetrieveDataFromConfiguration(), ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True), True)
                            ReferenceTreeNode = Node
                            ISScanProfile = True
                            AddDCAllAccountsListToListView(Node, strServer, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, ARKWECommon.mGlob.CurrentPath(ENUMERATION, True), ARKWECommon.ADConnectionManager.GetSQLDBName()), True)
                        Else
                            Dim strDomain As String = String.Empty
                            If Node.Parent IsNot Nothing Then
                                strDomain = Node.Parent.Text
                            End If
                            Collect(strServer, strDomain, ARKWECommon.mGlob.RetrieveDataFromConfiguration(), ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True), True)
                            ServerName = strServer
                            ReferenceTreeNode = Node
                            ISScanProfile = True
                            AddAllWksAccountsListToListView(Node, strServer, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, ARKWECommon.mGlob.CurrentPath(ENUMERATION, True), ARKWECommon.ADConnectionManager.GetSQLDBName()), True)
                        End If
                    ElseIf Node.Parent.Tag = WK_KEY Then
                        Dim strDomain As String = String.Empty
                        If Node.Parent IsNot Nothing Then
                            strDomain = Node.Parent.Text
                        End If
                        Collect(strServer, strDomain, ARKWECommon.mGlob.RetrieveDataFromConfiguration(), ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True), False)
                        ServerName = strServer
                        ReferenceTreeNode = Node
                        ISScanProfile = True
                        AddAllWksAccountsListToListView(Node, strServer, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, ARKWECommon.mGlob.CurrentPath(ENUMERATION, True), ARKWECommon.ADConnectionManager.GetSQLDBName()), True)
                    Else
                        Dim strDomain As String = String.Empty
                        If Node.Parent IsNot Nothing Then
                            strDomain = Node.Parent.Text
                        End If
                        Collect(strServer, strDomain, ARKWECommon.mGlob.RetrieveDataFromConfiguration(), ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True), False)
                        ServerName = strServer
                        ReferenceTreeNode = Node
                        ISScanProfile = True
                        AddAllWksAccountsListToListView(Node, strServer, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, ARKWECommon.mGlob.CurrentPath(ENUMERATION, True), ARKWECommon.ADConnectionManager.GetSQLDBName()), True)
                    End If
                End If
            End If
            If Node.Tag = ROOT_SCAN Then
                TraverseEachServerNodeAndEnumerateUsers(Node)
            End If
            Application.DoEvents()
            Me.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Runs for real clicks and for the synthetic one from AfterExpand. Once past the guard flags
    ''' it toggles the checkbox image and re-evaluates cmdOK, then repeats the collection logic of
    ''' AfterExpand for "server" and "scanserver" nodes. Last, it propagates images to children and
    ''' the parent and updates ct.
    ''' </summary>
    Private Sub tvwUserListServers_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwUserListServers.NodeMouseClick
        Dim NodeCount As Short
        Dim Node As TreeNode = e.Node
        ' With On Error Resume Next, any statement that throws is skipped and the next one runs,
        ' so a failing Collect or list fill does not stop the image and counter updates.
        On Error Resume Next
        ' While blnIgnoreNodeClicks is True every click is ignored, even synthetic ones.
        If blnIgnoreNodeClicks Then
            Exit Sub
        End If

        ' The cu and bjlbC guards apply only to nodes that show a checkbox image; clicks on any
        ' other node always reach the code below.
        If Node.ImageKey = "unchecked1" Or Node.ImageKey = "checked1" Then
            If cu Then
                cu = False
                bjlbC = False
                Exit Sub
            End If
            If bjlbC Then
                bjlbC = False
                cu = False
                Exit Sub
            End If
        End If

        ' Both ImageKey and SelectedImageKey are swapped, so the node shows the same mark whether
        ' selected or not; nodes with other image keys keep their images.
        tvwUserListServers.SelectedNode = Node
        If Node.ImageKey = "unchecked1" Then
            tvwUserListServers.SelectedNode.ImageKey = "checked1"
            tvwUserListServers.SelectedNode.SelectedImageKey = "checked1"
        ElseIf Node.ImageKey = "checked1" Then
            tvwUserListServers.SelectedNode.ImageKey = "unchecked1"
            tvwUserListServers.SelectedNode.SelectedImageKey = "unchecked1"
        End If
        ' cmdOK is recomputed after the toggle, so it reflects the image this click has just set.
        cmdOK.Enabled = IsAnyServerNodeChecked()

        ' A ROOT_SCAN node enumerates its servers only when this click has just checked it.
        If Node.Tag = ROOT_SCAN And Node.ImageKey = "checked1" Then
            TraverseEachServerNodeAndEnumerateUsers(Node)
        End If

        ' Unlike AfterExpand, this test confirms that FirstNode exists before reading its tag.
        If Node.Tag = "server" AndAlso Node.FirstNode IsNot Nothing AndAlso Node.FirstNode.Tag = SHARE_TAG Then
            If Node.Nodes.ContainsKey(SHARE_TAG) Then
                Node.Nodes(SHARE_TAG).Remove()
            End If
            Me.Text = "Searching users/groups in Servers/Workstations '" & Node.Text & "' ..."
            If Node.Tag = "server" Then
                Dim strServer As String = Node.Text
                If Node.Parent IsNot Nothing Then
                    If Node.Parent.Tag = DC_KEY Then
                        If Node.Parent.Parent IsNot Nothing Then
                            Dim strDomain As String = String.Empty
                            If Node.Parent.Parent IsNot Nothing Then
                                strDomain = Node.Parent.Parent.Text
                            End If
                            ' Every Collect call in this handler passes False as the last
                            ' argument, whatever the parent's tag.
                            Collect(strServer, strDomain, ARKWECommon.mGlob.RetrieveDataFromConfiguration(), ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True), False)
                            ServerName = strServer
                            ReferenceTreeNode = Node
                            ISScanProfile = False
                            AddAllWksAccountsListToListView(Node, strServer, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, ARKWECommon.mGlob.CurrentPath(ENUMERATION, True), ARKWECommon.ADConnectionManager.GetSQLDBName()), False)
                        Else
                            Dim strDomain As String = String.Empty
                            If Node.Parent.Parent IsNot Nothing Then
                                strDomain = Node.Parent.Parent.Text
                            End If
                            Collect(strServer, strDomain, ARKWECommon.mGlob.RetrieveDataFromConfiguration(), ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True), False)
                            ServerName = strServer
                            ReferenceTreeNode = Node
                            ISScanProfile = False
                            AddAllWksAccountsListToListView(Node, strServer, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, ARKWECommon.mGlob.CurrentPath(ENUMERATION, True), ARKWECommon.ADConnectionManager.GetSQLDBName()), False)
                        End If
                    ElseIf Node.Parent.Tag = WK_KEY Then
                        Dim strDomain As String = String.Empty
                        If Node.Parent.Parent IsNot Nothing Then
                            strDomain = Node.Parent.Parent.Text
                        End If
                        Collect(strServer, strDomain, ARKWECommon.mGlob.RetrieveDataFromConfiguration(), ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True), False)
                        ServerName = strServer
                        ReferenceTreeNode = Node
                        ISScanProfile = False
                        AddAllWksAccountsListToListView(Node, strServer, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, ARKWECommon.mGlob.CurrentPath(ENUMERATION, True), ARKWECommon.ADConnectionManager.GetSQLDBName()), False)
                    End If
                End If
            End If
            Application.DoEvents()
            Me.Text = ""
        End If

        ' Same "scanserver" handling as in AfterExpand, apart from the final Collect flag.
        If Node.Tag = "scanserver" Then
            If Node.Nodes.ContainsKey(USER_TAG) Then
                Node.Nodes(USER_TAG).Remove()
            End If
            Me.Text = "Searching users/groups in Servers/Workstations '" & Node.Text & "' ..."
            If Node.Tag = "scanserver" Then
                Dim strServer As String = Node.Text
                If Node.Parent IsNot Nothing Then
                    If Node.Parent.Tag = DC_KEY Then
                        If Node.Parent IsNot Nothing Then
                            Dim strDomain As String = Node.Parent.Text
                            ServerName = strServer
                            Collect(strServer, strDomain, ARKWECommon.mGlob.RetrieveDataFromConfiguration(), ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True), False)
                            ReferenceTreeNode = Node
                            ISScanProfile = True
                            AddDCAllAccountsListToListView(Node, strServer, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, ARKWECommon.mGlob.CurrentPath(ENUMERATION, True), ARKWECommon.ADConnectionManager.GetSQLDBName()), True)
                        Else
                            Dim strDomain As String = String.Empty
                            If Node.Parent IsNot Nothing Then
                                strDomain = Node.Parent.Text
                            End If
                            Collect(strServer, strDomain, ARKWECommon.mGlob.RetrieveDataFromConfiguration(), ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True), False)
                            ServerName = strServer
                            ReferenceTreeNode = Node
                            ISScanProfile = True
                            AddAllWksAccountsListToListView(Node, strServer, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, ARKWECommon.mGlob.CurrentPath(ENUMERATION, True), ARKWECommon.ADConnectionManager.GetSQLDBName()), True)
                        End If
                    ElseIf Node.Parent.Tag = WK_KEY Then
                        Dim strDomain As String = String.Empty
                        If Node.Parent IsNot Nothing Then
                            strDomain = Node.Parent.Text
                        End If
                        Collect(strServer, strDomain, ARKWECommon.mGlob.RetrieveDataFromConfiguration(), ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True), False)
                        ServerName = strServer
                        ReferenceTreeNode = Node
                        ISScanProfile = True
                        AddAllWksAccountsListToListView(Node, strServer, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, ARKWECommon.mGlob.CurrentPath(ENUMERATION, True), ARKWECommon.ADConnectionManager.GetSQLDBName()), True)
                    Else
                        Dim strDomain As String = String.Empty
                        If Node.Parent IsNot Nothing Then
                            strDomain = Node.Parent.Text
                        End If
                        Collect(strServer, strDomain, ARKWECommon.mGlob.RetrieveDataFromConfiguration(), ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True), False)
                        ServerName = strServer
                        ReferenceTreeNode = Node
                        ISScanProfile = True
                        AddAllWksAccountsListToListView(Node, strServer, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, ARKWECommon.mGlob.CurrentPath(ENUMERATION, True), ARKWECommon.ADConnectionManager.GetSQLDBName()), True)
                    End If
                End If
            End If
            If Node.Tag = ROOT_SCAN Then
                TraverseEachServerNodeAndEnumerateUsers(Node)
            End If
            Application.DoEvents()
            Me.Text = ""
        End If

        ' A leaf updates its parent's image and moves ct by one, then returns, skipping child
        ' propagation; ct follows the TreeView's Checked property, not the image key.
        If Node.GetNodeCount(False) = 0 Then
            SetParentNodeChkImage(Node)
            If Node.Checked Then
                ct = ct + 1
            Else
                ct = ct - 1
            End If
            Exit Sub
        End If

        ' Propagation reaches direct children only and sets just ImageKey, leaving their
        ' SelectedImageKey and all grandchildren unchanged.
        If Node.Tag = "server" Or Node.Tag = "scanserver" Then
            If Node.ImageKey = "checked1" Then
                If Node.Nodes.Count > 0 Then
                    For Each ChildNode As TreeNode In Node.Nodes
                        If ChildNode.ImageKey = "unchecked1" Then
                            ChildNode.ImageKey = "checked1"
                        End If
                    Next
                End If
            ElseIf Node.ImageKey = "unchecked1" Then
                If Node.Nodes.Count > 0 Then
                    For Each ChildNode As TreeNode In Node.Nodes
                        If ChildNode.ImageKey = "checked1" Then
                            ChildNode.ImageKey = "unchecked1"
                        End If
                    Next
                End If
            End If
        End If

        ' For a node with children, the parent is updated only when one exists.
        If Node.Parent IsNot Nothing Then
            SetParentNodeChkImage(Node)
        End If

        ' GetNodeCount(False) counts direct children only; a checked node with 3 children adds 3
        ' to ct, and an unchecked one with 3 subtracts 3.
        NodeCount = Node.GetNodeCount(False)
        If Node.Checked Then
            ct = ct + NodeCount
        Else
            ct = ct - NodeCount
        End If
    End Sub

    ''' <summary>
    ''' Returns True as soon as a checked server-type node is found. Roots are tested here, and each
    ''' root is then passed to AddParentCheckedNodeToCollection with the flag.
    ''' </summary>
    Private Function IsAnyServerNodeChecked() As Boolean
        Dim IsChecked As Boolean
        For Each RootNode As TreeNode In tvwUserListServers.Nodes
            ' The tag is copied into a String so that StartsWith can test the literal prefix used
            ' below.
            Dim NodeTag As String = RootNode.Tag
            ' A root counts only if it shows "checked1" and its tag is one of the listed values or
            ' begins with that prefix.
            If RootNode.ImageKey = "checked1" AndAlso (RootNode.Tag = "server" Or RootNode.Tag = "scanserver" Or RootNode.Tag = ROOT_SCAN Or RootNode.Tag = "scanuserserver" Or NodeTag.StartsWith("*$^&@")) Then
                IsChecked = True
                Exit For
            End If
            ' A root that does not match by itself is passed with IsChecked to
            ' AddParentCheckedNodeToCollection.
            AddParentCheckedNodeToCollection(RootNode, IsChecked)
            ' The loop ends once IsChecked is True after it, so later roots are not visited.
            If IsChecked Then
                Exit For
            End If
        Next
        ' False comes back when the tree has no roots or none is found, which leaves cmdOK
        ' disabled.
        Return IsChecked
    End Function

End Class
End Namespace
