' Shows a dialog in which the user ticks servers, scan-profile computers and their user and group
' accounts in one tree view, then confirms with OK. DomainTreeBuilder fills the tree when the form
' loads. Account children are loaded only on demand: expanding a server node, or ticking a root
' scan node, first runs an Enumerator collection for that server and then reads its rows back from
' the Enumerator database, adding each row as a child node through AddItem. Ticks are tracked with
' the "checked1"/"unchecked1" image keys, and blnUserServerSelected walks the tree to decide
' whether OK is enabled and accepted. ServerName, ReferenceTreeNode and ISScanProfile are set
' before each load so objStatusUpdater_ProcessStart can repeat the same load later.
Imports System
Imports Microsoft.VisualBasic
Imports System.Security.Permissions
Imports System.Drawing
Imports System.Windows.Forms
Imports Pelvera.Windows.Application.UI
Imports System.Windows.Forms.ListViewItem
Imports ARKWECommon
Imports WelraTor
Imports ReportSelection
Namespace ARKWE
''' <summary>
''' Modal picker form. Callers read DialogResult, which is OK only when at least one qualifying node
''' carries the "checked1" image; otherwise it is Cancel.
''' </summary>
Public Class frmAccLoadDlg
    Inherits System.Windows.Forms.Form

#Region " Constants, Member Variables And Public Events "

    ''' <summary>
    ''' Passed to mGlob.WriteToLog by every handler here as the module part of each log entry.
    ''' </summary>
    Public Const MODULE_NAME As String = "frmAccLoadDlg"

    ''Variables for frmAccLoadDlg

    Public Delegate Sub AddNodeToTree(ByVal RefeNode As TreeNode, ByVal values As String, ByVal [Type] As String, ByVal isProfile As Boolean)
    ''' <summary>
    ''' Backing field for SelectedOption. Inside this class only that property reads or writes it.
    ''' </summary>
    Dim strSelectedOption As String = String.Empty
    ''' <summary>
    ''' When True, tvwUserListServers_NodeMouseClick returns at once. AfterExpand sets it to False
    ''' before it raises its own synthetic click.
    ''' </summary>
    Private blnmultiselectcanceled As Boolean
    ''' <summary>
    ''' Running tally changed by NodeMouseClick. A click on a leaf adds or subtracts exactly one,
    ''' according to the node's Checked property after the click.
    ''' </summary>
    Private intCount As Short
    ''' <summary>
    ''' Set True by AfterCollapse. NodeMouseClick then swallows the next click on a node with a
    ''' check image, so the click tied to the collapse does not toggle that node.
    ''' </summary>
    Private blnChildNodeUnckecked As Boolean
    ''' <summary>
    ''' Set True by AfterExpand and cleared by AfterCollapse. It plays the same swallowing role as
    ''' blnChildNodeUnckecked, but for the click tied to an expand.
    ''' </summary>
    Private blnUnckeckAllParent As Boolean
    Public Const SERVER_PROFILE As String = "Load Accounts from Server"
    Public Const SCAN_PROFILE_SERVERS As String = "Load Accounts from a Scan Profile (Computers)"
    Public Const SCAN_PROFILE_USERS As String = "Load Accounts from a Scan Profile (Users/Groups)"
    ''' <summary>
    ''' Declared WithEvents so that its ProcessStart event reaches objStatusUpdater_ProcessStart.
    ''' Both account loaders also send one "Loading account: ..." line per row through
    ''' OnProcessStatusUpdate.
    ''' </summary>
    Private WithEvents objStatusUpdater As ProcessStatusUpdater = New ProcessStatusUpdater(True)
    ''' <summary>
    ''' Tested before each recordset row in both account loaders. When True, the loop stops early
    ''' and only the nodes already added remain.
    ''' </summary>
    Private blnCancel As Boolean = False
    ''' <summary>
    ''' True while the node being loaded comes from the scan-profile branch ("scanserver"). It is
    ''' read back in objStatusUpdater_ProcessStart.
    ''' </summary>
    Private _IsScanProfile As Boolean = False
    ''' <summary>
    ''' Starts as a detached node, so ReferenceTreeNode is never Nothing even before any server has
    ''' been expanded.
    ''' </summary>
    Dim _ReferenceNode As New TreeNode
    Private _ServerName As String = String.Empty
    ''' <summary>
    ''' Name of the last server whose accounts were collected. The traversal methods also assign
    ''' _ServerName directly just before setting this property to the same value.
    ''' </summary>
    Public Property ServerName() As String
        Get
            Return _ServerName
        End Get
        Set(ByVal value As String)
            _ServerName = value
        End Set
    End Property
    ''' <summary>
    ''' Parent node that received the last batch of account children. objStatusUpdater_ProcessStart
    ''' adds rows under it again.
    ''' </summary>
    Public Property ReferenceTreeNode() As TreeNode
        Get
            Return _ReferenceNode
        End Get
        Set(ByVal value As TreeNode)
            _ReferenceNode = value
        End Set
    End Property
    ''' <summary>
    ''' Forwarded as the IsProfile argument to the account loaders when
    ''' objStatusUpdater_ProcessStart reruns a load.
    ''' </summary>
    Public Property ISScanProfile() As Boolean
        Get
            Return _IsScanProfile
        End Get
        Set(ByVal value As Boolean)
            _IsScanProfile = value
        End Set
    End Property
#End Region
#Region "Properties"
    Public Property SelectedOption() As String
        Get
            Return strSelectedOption
        End Get
        Set(ByVal value As String)
            strSelectedOption = value
        End Set
    End Property
#End Region

#Region " Form Events "
    ''' <summary>
    ''' Accepts only when blnUserServerSelected finds a ticked server, scan node or account.
    ''' Otherwise it shows a prompt and the dialog stays open, so DialogResult remains unset.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click
        If blnUserServerSelected() Then
            DialogResult = DialogResult.OK
            Close()

        Else
            MessageBox.Show("Select at least one user/group account.", "Admin Report Kit for Windows Enterprise", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
    ''' <summary>
    ''' Order matters here: the tree is cleared once, then the scan-profile computers are added
    ''' before the domains. Only after both fills is OK enabled, according to what is already
    ''' ticked. Any exception is logged and the form still opens with whatever was filled.
    ''' </summary>
    Private Sub frmAccLoadDlg_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' The Add Domains button is offered only in Active Directory enumeration mode, because
            ' its handler does nothing in any other mode.
            If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                Me.AddDomainsButton.Visible = True
            Else
                Me.AddDomainsButton.Visible = False
            End If
            Me.tvwUserListServers.Nodes.Clear()
            DomainTreeBuilder.FillTreeWithScanProfileComputersWithDomains(Me.tvwUserListServers, False, False, "computers", True, True)
            DomainTreeBuilder.FillTreeWithDomainsEXWithSeperator(Me.tvwUserListServers, False, False, "computers", False)
            Me.OkButton.Enabled = blnUserServerSelected()
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "frmAccLoadDlg_Load")
        End Try
    End Sub
    ''' <summary>
    ''' A collapse arms the child flag and disarms the parent flag. Whichever flag is set,
    ''' NodeMouseClick consumes both on the next click on a check-image node.
    ''' </summary>
    Private Sub tvwUserListServers_AfterCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwUserListServers.AfterCollapse
        blnChildNodeUnckecked = True
        blnUnckeckAllParent = False
    End Sub
    ''' <summary>
    ''' Loads accounts the first time a node is opened. Each load sets ServerName, ReferenceTreeNode
    ''' and ISScanProfile, calls a collection method and only then reads the rows back. Placeholder
    ''' children ("#SHARE#", "#USER_NAME#") are removed first, so a later expand no longer matches
    ''' and the load is not repeated.
    ''' </summary>
    Private Sub tvwUserListServers_AfterExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwUserListServers.AfterExpand
        Dim objNode As TreeNode = e.Node
        Dim blnResult As Boolean
        Dim blnNetNodeTag As Boolean
        blnChildNodeUnckecked = False
        blnUnckeckAllParent = True
        Dim strTemp As String = String.Empty
        blnResult = False
        blnNetNodeTag = False
        ' "net" nodes are left to the builder's own content, and the method returns before
        ' FirstNode is inspected.
        If objNode.ImageKey = "net" Then
            Return
        End If
        ' A first child with the "torch" image marks a node whose computers have not been filled
        ' yet, so the builder fills them under this node.
        If objNode.FirstNode.ImageKey = "torch" Then
            DomainTreeBuilder.FillTreeWithComputersEXForShares(Me.tvwUserListServers, objNode, blnNetNodeTag, False, "unchecked", "", True)
            ' This branch runs only if blnNetNodeTag is True after the fill call. The node's own
            ' text is then used both as the server and as the domain argument of
            ' CollectAllPrincipalAccounts.
            If blnNetNodeTag Then
                ServerName = objNode.Text
                CollectAllPrincipalAccounts(objNode.Text, objNode.Text, False)
                ReferenceTreeNode = objNode
                ISScanProfile = False
                ' IIf is an ordinary function, so DbName and SingleSQLDbName are both evaluated.
                ' The MDB name is used for an MDB back end and the SQL name for any other back
                ' end.
                AddAllWksAccountsListToListView(objNode, objNode.Text, IIf(ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), False)
            End If

            ' Lets the tree repaint and pending messages run after a possibly long load, before
            ' the check handling below.
            Application.DoEvents()
            If objNode.Checked Then
                If objNode.Checked Or objNode.Checked = False Then
                    blnmultiselectcanceled = False
                    objNode.Checked = IIf(objNode.Checked, False, True)
                    Call tvwUserListServers_NodeMouseClick(tvwUserListServers, New TreeNodeMouseClickEventArgs(objNode, MouseButtons.None, 0, 0, 0))
                End If
            End If
        End If


        ' Matches server nodes that still hold the "#SHARE#" placeholder as their first child. Tag
        ' is an Object, so these comparisons are late-bound string comparisons, and And evaluates
        ' both sides.
        If objNode.Tag = "server" And objNode.FirstNode.Tag = "#SHARE#" Then
            If objNode.Nodes.ContainsKey("#SHARE#") Then
                ' The placeholder is removed by key before accounts are added, so only real
                ' account nodes remain under the server.
                objNode.Nodes.Item("#SHARE#").Remove()
            End If

            If objNode.Tag = "server" Then
                Dim strServerName As String
                strServerName = objNode.Text
                Dim strDomainName As String
                If Not objNode.Parent Is Nothing Then
                    ' For a DC parent, the domain is the grandparent's text. Example: grandparent
                    ' "CORP" and node "SRV1" give CollectAllUserAndGroupAccounts("SRV1", "CORP"),
                    ' then a read of tblDCAllAccounts where [Server Name] is "\\SRV1" wrapped by
                    ' mGlob.Quotes.
                    If objNode.Parent.Tag = "DC" Then
                        If Not objNode.Parent.Parent Is Nothing Then
                            strDomainName = objNode.Parent.Parent.Text
                            ServerName = strServerName
                            CollectAllUserAndGroupAccounts(strServerName, strDomainName, False)
                            ReferenceTreeNode = objNode
                            ISScanProfile = False
                            AddDCAllAccountsListToListView(objNode, strServerName, IIf(ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), False)
                        Else
                            ' With no grandparent, the domain stays empty, and the workstation
                            ' path is used instead of the DC path.
                            Dim Dname As String = String.Empty
                            If Not objNode.Parent.Parent Is Nothing Then
                                Dname = objNode.Parent.Parent.Text
                            End If
                            ' CollectAllPrincipalAccounts takes the domain first and the server
                            ' second. This is the reverse of CollectAllUserAndGroupAccounts.
                            CollectAllPrincipalAccounts(Dname, strServerName, False)
                            ServerName = strServerName
                            ReferenceTreeNode = objNode
                            ISScanProfile = False

                            AddAllWksAccountsListToListView(objNode, strServerName, IIf(ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), False)
                        End If
                    ElseIf objNode.Parent.Tag = "WKC" Then
                        ' Under a "WKC" parent the domain also comes from the grandparent, and
                        ' accounts are read from tblAllAccounts instead of the DC table.
                        Dim strDomain As String = String.Empty
                        If Not objNode.Parent.Parent Is Nothing Then
                            strDomain = objNode.Parent.Parent.Text
                        End If
                        CollectAllPrincipalAccounts(strDomain, strServerName, False)
                        ServerName = strServerName
                        ReferenceTreeNode = objNode
                        ISScanProfile = False

                        AddAllWksAccountsListToListView(objNode, strServerName, IIf(ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), False)
                    End If
                End If
            End If
            Application.DoEvents()
        End If
        ' Scan-profile servers carry a "#USER_NAME#" placeholder. Their domain is the direct
        ' parent's text, not the grandparent's. The collectors receive False as the profile flag,
        ' while the loaders and ISScanProfile receive True.
        If objNode.Tag = "scanserver" Then
            If objNode.Nodes.ContainsKey("#USER_NAME#") Then
                objNode.Nodes.Item("#USER_NAME#").Remove()
            End If
            If objNode.Tag = "scanserver" Then
                Dim strServerName As String
                strServerName = objNode.Text
                Dim strDomainName As String
                If Not objNode.Parent Is Nothing Then
                    ' Example: a "scanserver" node "SRV1" under a "DC" parent "CORP" gives
                    ' CollectAllUserAndGroupAccounts("SRV1", "CORP"), then the DC table read with
                    ' IsProfile True.
                    If objNode.Parent.Tag = "DC" Then
                        If Not objNode.Parent Is Nothing Then
                            strDomainName = objNode.Parent.Text
                            ServerName = strServerName
                            CollectAllUserAndGroupAccounts(strServerName, strDomainName, False)
                            ReferenceTreeNode = objNode
                            ISScanProfile = True
                            AddDCAllAccountsListToListView(objNode, strServerName, IIf(ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), True)
                        Else
                            Dim Dname As String = String.Empty
                            If Not objNode.Parent Is Nothing Then
                                Dname = objNode.Parent.Text
                            End If
                            CollectAllPrincipalAccounts(Dname, strServerName, False)
                            ServerName = strServerName
                            ReferenceTreeNode = objNode
                            ISScanProfile = True

                            AddAllWksAccountsListToListView(objNode, strServerName, IIf(ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), True)
                        End If
                    ElseIf objNode.Parent.Tag = "WKC" Then
                        Dim strDomain As String = String.Empty
                        If Not objNode.Parent Is Nothing Then
                            strDomain = objNode.Parent.Text
                        End If
                        CollectAllPrincipalAccounts(strDomain, strServerName, False)
                        ServerName = strServerName
                        ReferenceTreeNode = objNode
                        ISScanProfile = True

                        AddAllWksAccountsListToListView(objNode, strServerName, IIf(ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), True)
                    Else
                        ' Any parent tag other than "DC" or "WKC" falls back to the workstation
                        ' collection and the tblAllAccounts read.
                        Dim DmName As String = String.Empty
                        If Not objNode.Parent Is Nothing Then
                            DmName = objNode.Parent.Text
                        End If
                        CollectAllPrincipalAccounts(DmName, strServerName, False)
                        ServerName = strServerName
                        ReferenceTreeNode = objNode
                        ISScanProfile = True
                        AddAllWksAccountsListToListView(objNode, strServerName, IIf(ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), True)
                    End If
                End If
            End If
            If objNode.Tag = "rootscan" Then
                TraverseEachServerNodeAndEnumerateUsers(objNode)
            End If
            ' Yields to the message loop after the scan-profile load so the new child nodes are
            ' drawn.
            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Toggles the custom check image of the clicked node, updates OK, enumerates a ticked root
    ''' scan node, pushes the state to direct children of server nodes, and refreshes parent images.
    ''' On Error Resume Next means any failing statement is skipped and the handler carries on with
    ''' the next one.
    ''' </summary>
    Private Sub tvwUserListServers_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwUserListServers.NodeMouseClick
        Dim ix As Short
        Dim objNode As TreeNode = e.Node
        Dim tn As TreeNode

        '1btt5BA_Notes_0003-For Default Selection
        On Error Resume Next

        ' Lets a caller suppress the whole handler while the flag is set.
        If blnmultiselectcanceled Then
            Exit Sub
        End If

        ' Only nodes showing a check image can swallow a click. Example: after an expand,
        ' blnUnckeckAllParent is True, so the next click on an "unchecked1" node clears both flags
        ' and leaves the image as "unchecked1".
        If objNode.ImageKey = "unchecked1" Or objNode.ImageKey = "checked1" Then
            If blnUnckeckAllParent Then
                blnUnckeckAllParent = False
                blnChildNodeUnckecked = False
                Exit Sub
            End If
            If blnChildNodeUnckecked Then
                blnChildNodeUnckecked = False
                blnUnckeckAllParent = False
                Exit Sub
            End If
        End If
        '1btt5BA_Notes_0003-For Default Selection
        '*************** Change the state on mouse click ***************************
        tvwUserListServers.SelectedNode = objNode
        ' Nodes with any other image key keep their image, but they still go through the OK
        ' refresh and the parent and count handling below.
        If objNode.ImageKey = "unchecked1" Then
            tvwUserListServers.SelectedNode.ImageKey = "checked1"
            tvwUserListServers.SelectedNode.SelectedImageKey = "checked1"
        ElseIf objNode.ImageKey = "checked1" Then
            tvwUserListServers.SelectedNode.ImageKey = "unchecked1"
            tvwUserListServers.SelectedNode.SelectedImageKey = "unchecked1"
        End If
        Me.OkButton.Enabled = blnUserServerSelected()
        ' Ticking a root scan node enumerates every scan server beneath it. Unticking it does not
        ' remove accounts that were already loaded.
        If objNode.Tag = "rootscan" And objNode.ImageKey = "checked1" Then
            TraverseEachServerNodeAndEnumerateUsers(objNode)
        End If
        '*************** If the Child has no nodes ***************************
        If objNode.GetNodeCount(False) = 0 Then
            DomainTreeBuilder.SetParentNodeChkImage(objNode)
            If objNode.Checked = True Then
                intCount = intCount + 1
            Else
                intCount = intCount - 1
            End If
            Exit Sub
        End If
        ''ur1BtncC_Notes_0002-To clear the left over #USER_NAME# node While Selection TV Level Change
        If objNode.Tag = "server" Or objNode.Tag = "scanserver" Then
            If objNode.ImageKey = "checked1" Then
                If objNode.Nodes.Count > 0 Then
                    For Each tn In objNode.Nodes
                        If tn.ImageKey = "unchecked1" Then
                            tn.ImageKey = "checked1"
                        End If
                    Next
                End If
            ElseIf objNode.ImageKey = "unchecked1" Then
                If objNode.Nodes.Count > 0 Then
                    For Each tn In objNode.Nodes
                        If tn.ImageKey = "checked1" Then
                            tn.ImageKey = "unchecked1"
                        End If
                    Next
                End If
            End If

        End If
        '*************** Find checked or unchecked ***************************
        'if a child node is checked or unchecked then the parent nodes are correspondingly checked or unchecked.
        If Not objNode.Parent Is Nothing Then
            ' Lets DomainTreeBuilder recompute the ancestors' check images from this node's new
            ' state.
            DomainTreeBuilder.SetParentNodeChkImage(objNode)
        End If
        '*************** Count the total number of items selected ***************************
        If objNode.Checked = True Then
            intCount = intCount + ix
        Else
            intCount = intCount - ix
        End If
    End Sub
    Private Function blnUserServerSelected() As Boolean
        Dim objNode As TreeNode
        Dim blnChecked As Boolean
        Dim strnode As String

        For Each objNode In tvwUserListServers.Nodes
            ' The tag is converted to a string here so that the prefix test can call StartsWith.
            strnode = CStr(objNode.Tag)
            If objNode.ImageKey = "checked1" AndAlso (objNode.Tag = "server" _
                Or objNode.Tag = "scanserver" _
                Or objNode.Tag = "rootscan" _
                Or objNode.Tag = "scanuserserver" _
                Or strnode.StartsWith("*$^&@")) Then
                blnChecked = True
                Exit For
            Else
                ' A root node that is not itself a qualifying ticked node is searched again
                ' through findNextLevels. That call rechecks the node and then descends into its
                ' children.
                findNextLevels(objNode, blnChecked)
                If blnChecked Then
                    Exit For
                End If
            End If
        Next
        blnUserServerSelected = blnChecked
    End Function
    ''' <summary>
    ''' blnChecked is ByRef and shared across the whole recursion. Once any call sets it, every
    ''' caller up the stack stops iterating.
    ''' </summary>
    Private Sub findNextLevels(ByVal objNode As TreeNode, ByRef blnChecked As Boolean)
        Dim childNode As TreeNode
        Dim strnodetext As String
        strnodetext = CStr(objNode.Tag)
        If objNode.ImageKey = "checked1" Then
            If objNode.Tag = "server" _
                Or objNode.Tag = "scanserver" _
                Or objNode.Tag = "rootscan" _
                Or objNode.Tag = "scanuserserver" _
                Or strnodetext.StartsWith("*$^&@") Then
                blnChecked = True
                Exit Sub
            End If
        End If
        For Each childNode In objNode.Nodes
            findNextLevels(childNode, blnChecked)
            If blnChecked Then
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' The report number is taken from DomainTreeBuilder.REPORT_ID by removing "Report". Example:
    ''' "Report221" gives 221, which passes the check against 220. CShort throws if what remains is
    ''' not numeric or does not fit a Short.
    ''' </summary>
    Public Sub ProcessManualUserServerInput(ByVal strServerName As String, ByVal blnIsRefresh As Boolean, ByVal ReferenceNode As TreeNode)
        Dim INT_REPORT_ID As Short = CShort(Replace(DomainTreeBuilder.REPORT_ID, "Report", ""))
        If INT_REPORT_ID > 220 Then
            Dim strCheack As New List(Of String)
            If Not strCheack.Contains(strServerName) Then
                strCheack.Add(strServerName)
            End If
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            System.Windows.Forms.Cursor.Current = Cursors.Default
        End If
    End Sub

#End Region

#Region "TVMOD"
    ''' <summary>
    ''' Prepares the shared data handler's resource and tab and builds an Enumerator wired to the
    ''' data handler, connection manager and this form's window handle. It then makes sure the
    ''' Enumerator store exists and collects users and groups for the server with the domain's
    ''' credentials. Callers follow this with a read of tblDCAllAccounts for the same server.
    ''' </summary>
    Private Sub CollectAllUserAndGroupAccounts(ByVal strServerName As String, ByVal StrDomainname As String, ByVal blnIsProfile As Boolean)
        Dim objEnumer As Enumerator
        Dim strUsrname As String
        Dim strPass As String
        Try
            MainModule.GObj_DataHandler.GStr_Resource = "Reports"
            MainModule.GObj_DataHandler.GStr_Tab = "Reports-Enumeration-UserGroups"
            objEnumer = New Enumerator()
            objEnumer.GObj_DataHandler = MainModule.GObj_DataHandler
            objEnumer.ConnectionMGRObject = AppConstants.gobjConnectionMGR
            objEnumer.PermissionsReportFolderNameWindowHandle = Me.Handle.ToInt32

            ' The Enumerator database or tables are checked for the active back end before
            ' collection. A back end that is neither MDB nor SQL gets no check.
            If ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB Then
                MainModule.GObj_DataHandler.CheckDb("Enumerator")
            ElseIf ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL Then
                MainModule.GObj_DataHandler.CheckSQLDBTables("Enumerator")
            End If
            strUsrname = String.Empty
            strPass = String.Empty
            ' If no binding options are found for the domain, the method returns without
            ' collecting. The caller still goes on to read whatever rows the table already holds.
            If ADConnectionManager.GetBindingOptions(StrDomainname, False, Nothing) Then
                ADConnectionManager.GetUserNamePasswordForDomain(StrDomainname, strUsrname, strPass)
            Else
                Exit Sub
            End If
            With objEnumer
                .CollectUsersAndGroups(strServerName, StrDomainname, strUsrname, strPass, blnIsProfile)
                objEnumer = Nothing
            End With
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CollectAllUserAndGroupAccounts")
        End Try
    End Sub
    Public Sub AddAllItems()
        Try
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AddAllItems")
        End Try
    End Sub
    ''' <summary>
    ''' Reruns a load chosen by process name, using the ServerName, ReferenceTreeNode and
    ''' ISScanProfile stored by the last expand or traversal. Cancel is turned off and a marquee is
    ''' shown because the loaders report no percentage.
    ''' </summary>
    Private Sub objStatusUpdater_ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles objStatusUpdater.ProcessStart
        objStatusUpdater.CanCancel = False
        objStatusUpdater.MarqueeStyle = True
        Try

            Select Case e.ProcessName
                Case "AddItems"
                    AddAllItems()
                Case "AddAllDCAccounts"
                    AddDCAllAccountsListToListView(ReferenceTreeNode, ServerName, IIf(ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), Me.ISScanProfile)
                Case "AddAllWKAccounts"
                    AddAllWksAccountsListToListView(ReferenceTreeNode, ServerName, IIf(ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), Me.ISScanProfile)
            End Select
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "objStatusUpdater_ProcessStart")
        End Try
    End Sub
    ''' <summary>
    ''' Copies every item from lvAllAccounts into lvNewAccounts unless ListItemPresent already finds
    ''' its text there. Each copy keeps the source's sub-item 1 text and tag.
    ''' </summary>
    Private Sub AllSelectedEnumAccounts(ByRef lvAllAccounts As ListView, ByRef lvNewAccounts As ListView)
        Dim objListItem As ListViewItem = New ListViewItem
        Dim objAllListviewAccountItem As ListViewItem
        Dim strAccountName As String = String.Empty
        Dim strAccountType As String = String.Empty
        Try
            For Each objAllListviewAccountItem In lvAllAccounts.Items
                If Not DomainTreeBuilder.ListItemPresent(lvNewAccounts, objAllListviewAccountItem.Text) Then
                    objListItem = lvNewAccounts.Items.Add(objAllListviewAccountItem.Text, objAllListviewAccountItem.Text, "")
                    ' A fresh item from Items.Add has a single sub-item, so the insert branch is
                    ' the one normally taken. Example: source text "S-1-5-21-...-500" with
                    ' sub-item "Administrator" gives a new item whose sub-item 1 is
                    ' "Administrator" with the same tag.
                    If objListItem.SubItems.Count > 2 Then
                        strAccountName = objAllListviewAccountItem.SubItems(1).Text
                        strAccountType = CStr(objAllListviewAccountItem.SubItems(1).Tag)
                        objListItem.SubItems(0).Text = strAccountName
                        objListItem.SubItems(0).Tag = strAccountType
                    Else
                        Dim objListSubItems As New ListViewItem.ListViewSubItem()
                        strAccountName = objAllListviewAccountItem.SubItems(1).Text
                        objListSubItems.Text = strAccountName
                        objListSubItems.Tag = objAllListviewAccountItem.SubItems(1).Tag
                        objListItem.SubItems.Insert(1, objListSubItems)
                    End If
                End If
            Next
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AllSelectedEnumAccounts")
        End Try
    End Sub
#End Region
#Region "NODE ADD ROUTINES"
    ''' <summary>
    ''' Reads the DC account rows for one server and adds each row as a child tree node of
    ''' ReferenceNode through AddItem. AddItem skips names already present, so rerunning this adds
    ''' no duplicates. On Error Resume Next skips any failing step, so a bad row or connection
    ''' leaves the tree partly filled without an error.
    ''' </summary>
    Public Sub AddDCAllAccountsListToListView(ByVal ReferenceNode As TreeNode, ByRef strServerName As String, ByRef strDBName As String, ByVal IsProfile As Boolean)
        On Error Resume Next
        Dim RsTemp As Object
        Dim sqlstr As String = String.Empty
        Dim Connection As Object
        RsTemp = Nothing
        Connection = Nothing
        If ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB Then
            ' Stored server names carry a leading "\\". Example: "SRV1" is matched as "\\SRV1"
            ' after mGlob.Quotes wraps it.
            sqlstr = "Select [Account Name],[Account Type],[Server Name] from [tblDCAllAccounts] where [Server Name] = " & mGlob.Quotes("\\" + strServerName)
        Else
            If ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL Then
                ' The SQL table name joins the database, the prefix from GetSQLTablesName and
                ' "EnumerationtblDCAllAccounts". Example: database "EnumDB" with prefix "X_" gives
                ' [EnumDB].dbo.[X_EnumerationtblDCAllAccounts].
                sqlstr = "Select [Account Name],[Account Type],[Server Name] from [" & strDBName & "].dbo.[" & ADConnectionManager.GetSQLTablesName & "EnumerationtblDCAllAccounts] where [Server Name] = " & mGlob.Quotes("\\" + strServerName)
            End If
        End If
        If ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB Then
            Connection = CreateObject("ADODB.Connection")
            RsTemp = CreateObject("ADODB.Recordset")
            If mGlob.OpenConnection(Connection, strDBName) Then
                If mGlob.OpenRecordSet(RsTemp, sqlstr, Connection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockBatchOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                    While Not (RsTemp.EOF)
                        If blnCancel Then
                            Exit While
                        End If
                        objStatusUpdater.OnProcessStatusUpdate("Loading account: " & RsTemp("Account Name").value.ToString)
                        ' Invoke runs AddItem on the form's thread and waits for it. When the
                        ' caller is already on that thread, as it is from AfterExpand, the
                        ' delegate runs directly.
                        Invoke(New AddNodeToTree(AddressOf AddItem), ReferenceNode, RsTemp("Account Name").value.ToString, RsTemp("Account Type").value.ToString, IsProfile)
                        RsTemp.MoveNext()
                    End While
                End If
            End If
            ' In the MDB path the connection is closed even when opening it failed. In the SQL
            ' path below it is closed only after a successful open.
            mGlob.CloseConnection(Connection)
        ElseIf ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL Then
            If mGlob.OpenDBConnectionEx(Connection, strDBName) Then
                If mGlob.OpenRecordsetEx(Connection, RsTemp, sqlstr) Then
                    While Not (RsTemp.EOF)
                        If blnCancel Then
                            Exit While
                        End If
                        objStatusUpdater.OnProcessStatusUpdate("Loading account: " & RsTemp("Account Name").value.ToString)
                        Invoke(New AddNodeToTree(AddressOf AddItem), ReferenceNode, RsTemp("Account Name").value.ToString, RsTemp("Account Type").value.ToString, IsProfile)
                        RsTemp.MoveNext()
                    End While
                End If
                mGlob.CloseDBConnectionEx(Connection)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Adds a list item keyed and captioned by strRID, then attaches the server name and account
    ''' type as sub-item 1. A new item has one sub-item, so the insert branch runs.
    ''' </summary>
    Private Sub AddDCAccountsListToListView(ByRef lvAccounts As ListView, ByVal strRID As String, ByVal strServerName As String, ByVal strAccType As String)
        Dim objItem As ListViewItem = lvAccounts.Items.Add(strRID, strRID, "")
        If objItem.SubItems.Count > 1 Then
            objItem.SubItems(0).Text = strServerName
            objItem.SubItems(0).Tag = strAccType
        Else
            Dim objSubItem As New ListViewItem.ListViewSubItem()
            objSubItem.Text = strServerName
            objSubItem.Tag = strAccType
            objItem.SubItems.Insert(1, objSubItem)
        End If
    End Sub
    ''' <summary>
    ''' Same flow as AddDCAllAccountsListToListView, but it reads tblAllAccounts (or its prefixed
    ''' SQL table) for workstation and member-server accounts.
    ''' </summary>
    Public Sub AddAllWksAccountsListToListView(ByVal ReferenceNode As TreeNode, ByRef ServerName As String, ByRef strDBName As String, ByVal IsProfile As Boolean)
        On Error Resume Next

        Dim RsTemp As Object
        Dim sqlstr As String = String.Empty
        Dim Connection As Object
        RsTemp = Nothing
        Connection = Nothing
        If ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB Then
            sqlstr = "Select [Account Name],[Account Type],[Server Name] from [tblAllAccounts] where [Server Name]= " & mGlob.Quotes("\\" + ServerName)
        Else
            If ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL Then
                sqlstr = "Select [Account Name],[Account Type],[Server Name] from [" & strDBName & "].dbo.[" & ADConnectionManager.GetSQLTablesName & "EnumerationtblAllAccounts] where [Server Name]= " & mGlob.Quotes("\\" + ServerName)
            End If
        End If

        If ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB Then
            Connection = CreateObject("ADODB.Connection")
            RsTemp = CreateObject("ADODB.Recordset")
            If mGlob.OpenConnection(Connection, strDBName) Then
                If mGlob.OpenRecordSet(RsTemp, sqlstr, Connection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockBatchOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                    While Not (RsTemp.EOF)
                        If blnCancel Then
                            Exit While
                        End If
                        objStatusUpdater.OnProcessStatusUpdate("Loading account: " & RsTemp("Account Name").value.ToString)
                        Invoke(New AddNodeToTree(AddressOf AddItem), ReferenceNode, RsTemp("Account Name").value.ToString, RsTemp("Account Type").value.ToString, IsProfile)
                        RsTemp.MoveNext()
                    End While
                End If
            End If
            mGlob.CloseConnection(Connection)
        ElseIf ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL Then
            If mGlob.OpenDBConnectionEx(Connection, strDBName) Then
                If mGlob.OpenRecordsetEx(Connection, RsTemp, sqlstr) Then
                    While Not (RsTemp.EOF)
                        If blnCancel Then
                            Exit While
                        End If
                        objStatusUpdater.OnProcessStatusUpdate("Loading account: " & RsTemp("Account Name").value.ToString)
                        Invoke(New AddNodeToTree(AddressOf AddItem), ReferenceNode, RsTemp("Account Name").value.ToString, RsTemp("Account Type").value.ToString, IsProfile)
                        RsTemp.MoveNext()
                    End While
                End If
                mGlob.CloseDBConnectionEx(Connection)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Collects principal accounts for a single server. The Enumerator takes parallel arrays of
    ''' servers, user names and passwords, and only slot 0 is filled. The resource is set to "Power
    ''' Search", whereas CollectAllUserAndGroupAccounts uses "Reports".
    ''' </summary>
    Private Sub CollectAllPrincipalAccounts(ByVal strDomainName As String, ByVal strServerName As String, ByVal blnIsProfile As Boolean)
        Dim intIndex As Short
        Dim objEnumer As Enumerator
        Dim strServer As String
        Dim arrServers() As String = Nothing
        Dim arrPasswords() As String
        Dim arrUserNames() As String = Nothing
        Dim strUsrname As String
        Dim strPass As String
        arrPasswords = Nothing
        intIndex = 0
        Try
            MainModule.GObj_DataHandler.GStr_Resource = "Power Search"
            MainModule.GObj_DataHandler.GStr_Tab = "Reports-Enumeration-UserGroups"
            objEnumer = New Enumerator()
            objEnumer.GObj_DataHandler = MainModule.GObj_DataHandler
            intIndex = 0
            ' With intIndex at 0, each ReDim gives two slots, 0 and 1. Slot 1 stays Nothing in all
            ' three arrays.
            ReDim arrServers(intIndex + 1)
            ReDim arrUserNames(intIndex + 1)
            ReDim arrPasswords(intIndex + 1)
            strServer = strServerName
            ' Only the text after the first backslash is kept as the server. Example: "CORP\SRV1"
            ' becomes "SRV1".
            If InStr(strServer, "\") <> 0 Then
                strServer = Mid(strServer, InStr(strServer, "\") + 1)
            End If
            arrServers(intIndex) = strServer
            strUsrname = String.Empty
            strPass = String.Empty
            If ADConnectionManager.GetBindingOptions(strDomainName, False, Nothing) Then
                ADConnectionManager.GetUserNamePasswordForDomain(strDomainName, strUsrname, strPass)
                arrUserNames(intIndex) = strUsrname
                arrPasswords(intIndex) = strPass
            Else
                ' Without binding options the method returns before Collect, and the Finally block
                ' still clears the locals.
                Exit Sub
            End If
            If ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB Then
                MainModule.GObj_DataHandler.CheckDb("Enumerator")
            ElseIf ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL Then
                MainModule.GObj_DataHandler.CheckSQLDBTables("Enumerator")
            End If
            objEnumer.Collect(arrServers, arrUserNames, arrPasswords, blnIsProfile)
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CollectAllPrincipalAccounts")
        Finally
            objEnumer = Nothing
            arrServers = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Fills a DataGridView with DC account rows for several servers at once. strServerName is
    ''' placed inside IN ( ... ) as given, so the caller must pass an already quoted,
    ''' comma-separated list such as '\\SRV1','\\SRV2'. Rows already bound to the grid are merged
    ''' into the new result, so earlier selections remain.
    ''' </summary>
    Public Sub LoadDCAllAccountsListToListView(ByRef objgrdview As DataGridView, ByRef strServerName As String, ByRef strDBName As String)
        On Error Resume Next
        Dim objAdapterOLEDB As OleDb.OleDbDataAdapter
        Dim objConnOLEDB As OleDb.OleDbConnection
        Dim objConnSql As System.Data.SqlClient.SqlConnection
        Dim objData As DataSet
        Dim objadptrSql As System.Data.SqlClient.SqlDataAdapter
        Dim strSql As String = String.Empty
        Dim dtSelectedRecords As DataTable
        If ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB Then
            strSql = "Select [Account Name],[Account Type],[Server Name] as [Server Name] from [tblDCAllAccounts] where [Server Name] in  (" & strServerName & ")"
        ElseIf ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL Then
            strSql = "Select [Account Name],[Account Type],[Server Name] as [Server Name]  from [" & strDBName & "].dbo.[" & ADConnectionManager.GetSQLTablesName & "EnumerationtblDCAllAccounts] where [Server Name] in  (" & strServerName & ")"
        End If
        objConnOLEDB = Nothing
        objAdapterOLEDB = Nothing
        objConnSql = Nothing
        dtSelectedRecords = New DataTable
        ' An existing DataSource is taken as the current DataTable, so that its rows can be merged
        ' after the fill.
        If Not objgrdview.DataSource Is Nothing Then
            dtSelectedRecords = objgrdview.DataSource
        Else
            objgrdview.DataSource = Nothing
        End If
        If ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB Then
            If DomainTreeBuilder.OpenOLEDBConnection(objConnOLEDB, strDBName) Then
                objAdapterOLEDB = New OleDb.OleDbDataAdapter(strSql, objConnOLEDB)
                objData = New DataSet()
                objAdapterOLEDB.Fill(objData, "ResultTable")
                ' The merge happens only when the grid already held rows. A first load simply
                ' binds the fresh table.
                If Not dtSelectedRecords Is Nothing And dtSelectedRecords.Rows.Count > 0 Then
                    objData.Tables.Item("ResultTable").Merge(dtSelectedRecords)
                End If
                objgrdview.DataSource = objData.Tables.Item("ResultTable")
            End If
            DomainTreeBuilder.CloseOLEDBConnection(objConnOLEDB)
        ElseIf ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL Then
            If DomainTreeBuilder.OpenSQLConnection(objConnSql, "") Then
                objadptrSql = New SqlClient.SqlDataAdapter(strSql, objConnSql)
                objData = New DataSet()
                objadptrSql.Fill(objData, "ResultTable")
                If Not dtSelectedRecords Is Nothing And dtSelectedRecords.Rows.Count > 0 Then
                    objData.Tables.Item("ResultTable").Merge(dtSelectedRecords)
                End If
                objgrdview.DataSource = objData.Tables.Item("ResultTable")
                objadptrSql = Nothing
            End If
            DomainTreeBuilder.CloseSQLConnection(objConnSql, False)
        End If
    End Sub

    Private Sub tvwUserListServers_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' In Active Directory mode only, it refreshes the binding options for an empty domain name and
    ''' rebuilds the domain part of the tree.
    ''' </summary>
    Private Sub tsRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
            ADConnectionManager.GetBindingOptions("", False, Nothing)
            DomainTreeBuilder.FillTreeWithDomains(Me.tvwUserListServers, False, False, "computers", False)
        End If
    End Sub

    Public Shared Sub AddItem(ByVal ReferenceNode As TreeNode, ByVal values As String, ByVal [Type] As String, ByVal isProfile As Boolean)
        Try
            If Not ReferenceNode.Nodes.ContainsKey("*$^&@" & values) Then
                ReferenceNode.Nodes.Add("*$^&@" & values, values, "unchecked1", "unchecked1")
                ReferenceNode.Nodes.Item("*$^&@" & values).Tag = "*$^&@" & [Type]
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AddItem")
        End Try
    End Sub
#End Region
#Region "Search"
    ''' <summary>
    ''' A search runs only when the box holds more than white space. The untrimmed text is what is
    ''' matched.
    ''' </summary>
    Private Sub cmdFind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FindButton.Click
        If Not String.IsNullOrEmpty(SearchTextBox.Text.Trim) Then
            FindTreeViewItem(SearchTextBox.Text, tvwUserListServers, False)
        End If
    End Sub

    ''' <summary>
    ''' Highlights matching nodes in yellow and resets non-matching check-image or "users" nodes to
    ''' white. Nodes with other image keys keep their color. A node matches if its text contains the
    ''' search text (case-sensitive) or equals it ignoring case. Example: "adm" matches "adm-srv"
    ''' and "ADM" but not "Administrators".
    ''' </summary>
    Public Function FindTreeViewItem(ByVal strItemText As String, ByRef tvwItem As TreeView, Optional ByVal blnIgnore As Boolean = False)
        Dim _blnResult As Boolean = False
        'This function finds the TreeView Parent Nodes as well as all the child nodes.
        Try
            Dim tn As TreeNode
            For Each tn In tvwItem.Nodes
                If tn.ImageKey = "checked1" Or tn.ImageKey = "unchecked1" Or tn.ImageKey = "users" Then
                    Dim _strText As String
                    _strText = tn.Text
                    If _strText.Contains(strItemText) Or _strText.StartsWith(strItemText) Or _
                        String.Equals(tn.Text, strItemText, StringComparison.InvariantCultureIgnoreCase) Then
                        tn.BackColor = Color.Yellow
                    Else
                        tn.BackColor = Color.White
                    End If
                End If
                ' Each root node is recolored again by SearchSubNodes with the same rule, so its
                ' color does not change, and then the search descends through all of its levels.
                SearchSubNodes(tn, strItemText, blnIgnore)
            Next
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FindTreeViewItem")
        End Try
        Return _blnResult
    End Function

    ''' <summary>
    ''' Applies the same match rule as FindTreeViewItem to this node, then recurses through every
    ''' descendant. An exception at any node is logged and stops only that node's branch.
    ''' </summary>
    Public Sub SearchSubNodes(ByRef Node As TreeNode, ByVal strSearchText As String, ByVal blnIgnore As Boolean)
        'This function finds the childnodes recursively.
        Try
            If Node.ImageKey = "checked1" Or Node.ImageKey = "unchecked1" Or Node.ImageKey = "users" Then
                Dim _strText As String
                _strText = Node.Text
                If _strText.Contains(strSearchText) Or _strText.StartsWith(strSearchText) Or _
                    String.Equals(Node.Text, strSearchText, StringComparison.InvariantCultureIgnoreCase) Then
                    Node.BackColor = Color.Yellow
                Else
                    Node.BackColor = Color.White
                End If
            End If
            If (Node.Nodes.Count > 0) Then
                Dim childNode As TreeNode
                For Each childNode In Node.Nodes
                    SearchSubNodes(childNode, strSearchText, blnIgnore)
                Next
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SearchSubNodes")
        End Try
    End Sub
#End Region

#Region "Controls"

    ''' <summary>
    ''' Only the search text is cleared. Yellow highlights stay until the next Find recolors the
    ''' nodes.
    ''' </summary>
    Private Sub cmdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearButton.Click
        SearchTextBox.Clear()
    End Sub

#End Region

    ''' <summary>
    ''' Empties the tree and resets the Add Domains button for the current enumeration mode. Nothing
    ''' is refilled here.
    ''' </summary>
    Private Sub cboHostOption_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Me.tvwUserListServers.Nodes.Clear()

            If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                Me.AddDomainsButton.Visible = True
            Else
                Me.AddDomainsButton.Visible = False
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cboHostOption_SelectedIndexChanged")
        End Try

    End Sub


    ''' <summary>
    ''' Refreshes the binding options, then adds the scan-profile computers and the domains, in the
    ''' same order as on load. Unlike the Load handler, this one does not clear the tree first.
    ''' </summary>
    Private Sub tsAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddDomainsButton.Click
        If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
            ADConnectionManager.GetBindingOptions("", False, Nothing)
            DomainTreeBuilder.FillTreeWithScanProfileComputersWithDomains(Me.tvwUserListServers, False, False, "computers", True, True)
            DomainTreeBuilder.FillTreeWithDomainsEXWithSeperator(Me.tvwUserListServers, False, False, "computers", False)
        End If
    End Sub

#Region "Lstritems"
    ''' <summary>
    ''' Enumerates every "scanserver" node directly under RootNode. It then hands each grandchild to
    ''' TraverseSubNodeAndEnumerateUsers, so scan servers at any depth are loaded. Each server is
    ''' collected and then read back, in the same way as an expand. The first exception stops the
    ''' rest of the traversal and is logged.
    ''' </summary>
    Public Sub TraverseEachServerNodeAndEnumerateUsers(ByRef RootNode As TreeNode)
        Dim objChildNode As TreeNode
        Dim strDomainname As String
        Dim strDomainNme As String
        Dim strDmNme As String
        Try
            If RootNode.Nodes.Count > 0 Then
                For Each objChildNode In RootNode.Nodes
                    If objChildNode.Tag = "scanserver" Then
                        If Not objChildNode.Parent Is Nothing Then
                            _ServerName = objChildNode.Text
                            ' The domain is the direct parent's text, as in the scan-profile
                            ' branch of AfterExpand. The collectors get False as the profile flag
                            ' and the loaders get True.
                            If objChildNode.Parent.Tag = "DC" Then
                                If Not objChildNode.Parent Is Nothing Then
                                    strDomainname = objChildNode.Parent.Text
                                    ServerName = _ServerName
                                    CollectAllUserAndGroupAccounts(_ServerName, strDomainname, False)
                                    ReferenceTreeNode = objChildNode
                                    ISScanProfile = True
                                    AddDCAllAccountsListToListView(objChildNode, _ServerName, IIf(ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), True)
                                Else
                                    strDomainNme = String.Empty
                                    If Not objChildNode.Parent Is Nothing Then
                                        strDomainNme = objChildNode.Parent.Text
                                    End If
                                    CollectAllPrincipalAccounts(strDomainNme, _ServerName, False)
                                    ServerName = _ServerName
                                    ReferenceTreeNode = objChildNode
                                    AddAllWksAccountsListToListView(objChildNode, _ServerName, IIf(ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), True)
                                End If
                            ElseIf objChildNode.Parent.Tag = "WKC" Then
                                strDmNme = String.Empty
                                If Not objChildNode.Parent Is Nothing Then
                                    strDmNme = objChildNode.Parent.Text
                                End If
                                CollectAllPrincipalAccounts(strDmNme, _ServerName, False)
                                ServerName = _ServerName
                                ReferenceTreeNode = objChildNode
                                AddAllWksAccountsListToListView(objChildNode, _ServerName, IIf(ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), True)
                            Else
                                strDmNme = String.Empty
                                If Not objChildNode.Parent Is Nothing Then
                                    strDmNme = objChildNode.Parent.Text
                                End If
                                CollectAllPrincipalAccounts(strDmNme, _ServerName, False)
                                ServerName = _ServerName
                                ReferenceTreeNode = objChildNode
                                AddAllWksAccountsListToListView(objChildNode, _ServerName, IIf(ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), True)
                            End If
                        End If
                    End If
                    For Each objSubNode As TreeNode In objChildNode.Nodes
                        Call TraverseSubNodeAndEnumerateUsers(objSubNode)
                    Next
                Next
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadSharesToTreeView")
        End Try
    End Sub

    ''' <summary>
    ''' Recursive depth-first pass that enumerates this node if it is a "scanserver" and then visits
    ''' all of its children. Account nodes just added under a server are also visited, but their
    ''' "*$^&amp;@" tags never match, so nothing more is loaded for them.
    ''' </summary>
    Public Sub TraverseSubNodeAndEnumerateUsers(ByRef SubNode As TreeNode)
        Dim objChildNode As TreeNode
        Dim strDomainname As String
        Dim strDomainNme As String
        If SubNode.Tag = "scanserver" Then
            If Not SubNode.Parent Is Nothing Then
                _ServerName = SubNode.Text
                ' A DC parent takes the user-and-group collection and the DC table. A "WKC" parent
                ' or any other parent takes the principal-account collection and tblAllAccounts.
                If SubNode.Parent.Tag = "DC" Then
                    If Not SubNode.Parent Is Nothing Then
                        strDomainname = SubNode.Parent.Text
                        ServerName = _ServerName
                        CollectAllUserAndGroupAccounts(_ServerName, strDomainname, False)
                        ReferenceTreeNode = SubNode
                        AddDCAllAccountsListToListView(SubNode, _ServerName, IIf(ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), True)
                    Else
                        strDomainNme = String.Empty
                        If Not SubNode.Parent Is Nothing Then
                            strDomainNme = SubNode.Parent.Text
                        End If
                        CollectAllPrincipalAccounts(strDomainNme, _ServerName, False)
                        ServerName = _ServerName
                        ReferenceTreeNode = SubNode
                        AddAllWksAccountsListToListView(SubNode, _ServerName, IIf(ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), True)
                    End If
                ElseIf (SubNode.Parent.Tag = "WKC") Then
                    Dim strDmName As String = String.Empty
                    If Not SubNode.Parent Is Nothing Then
                        strDmName = SubNode.Parent.Text
                    End If
                    CollectAllPrincipalAccounts(strDmName, _ServerName, False)
                    ServerName = _ServerName
                    ReferenceTreeNode = SubNode
                    AddAllWksAccountsListToListView(SubNode, _ServerName, IIf(ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), True)
                Else
                    Dim Dmnme As String = String.Empty
                    If Not SubNode.Parent Is Nothing Then
                        Dmnme = SubNode.Parent.Text
                    End If
                    CollectAllPrincipalAccounts(Dmnme, _ServerName, False)
                    ServerName = _ServerName
                    ReferenceTreeNode = SubNode
                    AddAllWksAccountsListToListView(SubNode, _ServerName, IIf(ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), True)
                End If
            End If
        End If
        If CInt(SubNode.Nodes.Count) > 0 Then
            For Each objChildNode In SubNode.Nodes
                Call TraverseSubNodeAndEnumerateUsers(objChildNode)
            Next
        End If
    End Sub

#End Region
End Class
End Namespace
