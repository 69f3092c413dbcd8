' Fills a form's tree view with domain nodes and walks that tree to gather accounts from every
' node tagged "scanserver". Domains come from a stored table when
' ADConnectionManager.EnumerationMode is 0, or from ADConnectionManager when it is 1.
' BackEndDatabase picks the store: 0 means the ARKMain.lst list file and 1 means SQL tables named
' with the GetSQLTablesName prefix. FillTreeWithDomainsEXWithSeperator wraps each fill in a wait
' cursor, a redraw lock and the Processing flag. The two traversal methods call Collect for each
' scan server and then load its accounts into the list view, rewriting the shared ServerName and
' ReferenceTreeNode fields each time.
Imports Microsoft.Win32
Imports ARKWECommon
Imports System.DirectoryServices

Namespace NorbeVo
Partial Public Class frmAccLoadDlg
    Inherits System.Windows.Forms.Form

    Private Sub cboHostOption_SelectedIndexChanged(ByVal o As System.Object, ByVal [as] As System.EventArgs)
        Try
            ' Any change of host option throws away the current tree, so nodes from an earlier
            ' option never stay mixed with a later scan.
            Me.tvwUserListServers.Nodes.Clear()

            ' tsAdd is shown only in EnumerationMode 1, the same mode its Click handler checks before
            ' doing anything.
            If ADConnectionManager.EnumerationMode = 1 Then
                Me.tsAdd.Visible = True
            Else
                Me.tsAdd.Visible = False
            End If
        Catch ex As Exception
            ' The error is logged from the VB Err object, not from ex, and the handler returns
            ' normally, so the form stays usable.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cboHostOption_SelectedIndexChanged")
        End Try

    End Sub

    ''' <summary>
    ''' Does nothing unless EnumerationMode is 1. It fills the tree with scan-profile computers
    ''' first and then adds domains with AB_Forced False, so the wrapper does not clear the nodes
    ''' just added.
    ''' </summary>
    Private Sub cmdScan_Click(ByVal o As System.Object, ByVal [as] As System.EventArgs) Handles tsAdd.Click

        If ADConnectionManager.EnumerationMode = 1 Then
            Dim StrHostName As String = ""
            Dim BContext As Boolean = False
            ADConnectionManager.GetBindingOptions(StrHostName, BContext, Nothing)

            FillTreeWithScanProfileComputersWithDomains(Me.tvwUserListServers, False, False, "computers", True, True)
            FillTreeWithDomainsEXWithSeperator(Me.tvwUserListServers, False, False, "computers", False)
        End If
    End Sub

    ''' <summary>
    ''' Checks only the direct children of RootNode, never the root itself. The whole walk,
    ''' including the deeper recursion, sits inside one Try, so the first exception is logged and
    ''' every node not yet reached is skipped.
    ''' </summary>
    Public Sub TraverseEachServerNodeAndEnumerateUsers(ByRef RootNode As TreeNode)
        Try
            If (RootNode.Nodes.Count > 0) Then
                For Each subnode As TreeNode In RootNode.Nodes
                    ' The parent's tag decides which loader runs: a DC_KEY parent uses the
                    ' domain-controller account loader, and a WK_KEY or any other parent uses the
                    ' workstation loader. Example: node "SRV1" under a DC_KEY node with Text
                    ' "CORP" calls Collect("SRV1", "CORP", ...) and then
                    ' AddDCAllAccountsListToListView.
                    If ((subnode.Tag = "scanserver") AndAlso (subnode.Parent IsNot Nothing)) Then
                        If (subnode.Parent.Tag = DC_KEY) Then
                            If (subnode.Parent IsNot Nothing) Then
                                Dim dname As String = subnode.Parent.Text
                                ServerName = subnode.Text

                                ' Collect always runs before the list-view call, with the parent's
                                ' text as the domain name and the error-log path from CurrentPath.
                                Collect(subnode.Text, dname, RetrieveDataFromConfiguration(), CurrentPath("ARKWEErrorLog.Log", True), False)
                                ReferenceTreeNode = subnode
                                ' ISScanProfile is set only on this DC path and is never cleared
                                ' here, so once a DC server has been handled it stays True for the
                                ' rest of the walk.
                                ISScanProfile = True
                                ' The last argument depends on the back end: with BackEndDatabase
                                ' 0 it is the ENUMERATION file path from CurrentPath, otherwise it
                                ' is the SQL database name.
                                AddDCAllAccountsListToListView(subnode, subnode.Text, IIf(ADConnectionManager.BackEndDatabase = 0, CurrentPath(ENUMERATION, True), ADConnectionManager.GetSQLDBName), True)
                            Else
                                Dim dname As String = String.Empty
                                If (subnode.Parent IsNot Nothing) Then
                                    dname = subnode.Parent.Text
                                End If

                                Collect(subnode.Text, dname, RetrieveDataFromConfiguration(), CurrentPath("ARKWEErrorLog.Log", True), False)
                                ServerName = subnode.Text
                                ReferenceTreeNode = subnode
                                AddAllWksAccountsListToListView(subnode, subnode.Text, IIf(ADConnectionManager.BackEndDatabase = 0, CurrentPath(ENUMERATION, True), ADConnectionManager.GetSQLDBName), True)
                            End If
                        ElseIf (subnode.Parent.Tag = WK_KEY) Then
                            Dim dname As String = String.Empty
                            If (subnode.Parent IsNot Nothing) Then
                                dname = subnode.Parent.Text
                            End If

                            Collect(subnode.Text, dname, RetrieveDataFromConfiguration(), CurrentPath("ARKWEErrorLog.Log", True), False)
                            ' ServerName and ReferenceTreeNode are overwritten for each server, so
                            ' after the walk they refer to the last server handled.
                            ServerName = subnode.Text
                            ReferenceTreeNode = subnode
                            AddAllWksAccountsListToListView(subnode, subnode.Text, IIf(ADConnectionManager.BackEndDatabase = 0, CurrentPath(ENUMERATION, True), ADConnectionManager.GetSQLDBName), True)
                        Else
                            Dim dname As String = String.Empty
                            If (subnode.Parent IsNot Nothing) Then
                                dname = subnode.Parent.Text
                            End If

                            Collect(subnode.Text, dname, RetrieveDataFromConfiguration(), CurrentPath("ARKWEErrorLog.Log", True), False)
                            ServerName = subnode.Text
                            ReferenceTreeNode = subnode
                            AddAllWksAccountsListToListView(subnode, subnode.Text, IIf(ADConnectionManager.BackEndDatabase = 0, CurrentPath(ENUMERATION, True), ADConnectionManager.GetSQLDBName), True)
                        End If
                    End If
                    ' The children of every child are passed on, whether or not it is a scan server,
                    ' so servers nested deeper in the tree are still reached.
                    For Each childnode As TreeNode In subnode.Nodes
                        TraverseSubNodeAndEnumerateUsers(childnode)
                    Next
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadSharesToTreeView")
        End Try
    End Sub

    ''' <summary>
    ''' Handles one node like the top-level walk, except that ISScanProfile is left untouched, then
    ''' recurses into its children, so parents are handled before their children. It has no error
    ''' handling of its own, so any exception passes up to the caller's Catch. Children are
    ''' enumerated only after the node itself is handled, so nodes added beneath it during that step
    ''' are visited too.
    ''' </summary>
    Public Sub TraverseSubNodeAndEnumerateUsers(ByRef SubNode As TreeNode)

        If ((SubNode.Tag = "scanserver") AndAlso (SubNode.Parent IsNot Nothing)) Then

            If (SubNode.Parent.Tag = DC_KEY) Then
                If (SubNode.Parent IsNot Nothing) Then
                    Dim dname As String = SubNode.Parent.Text
                    ServerName = SubNode.Text

                    Collect(SubNode.Text, dname, RetrieveDataFromConfiguration(), CurrentPath("ARKWEErrorLog.Log", True), False)
                    ReferenceTreeNode = SubNode
                    AddDCAllAccountsListToListView(SubNode, SubNode.Text, IIf(ADConnectionManager.BackEndDatabase = 0, CurrentPath(ENUMERATION, True), ADConnectionManager.GetSQLDBName), True)
                Else
                    Dim dname As String = String.Empty
                    If (SubNode.Parent IsNot Nothing) Then
                        dname = SubNode.Parent.Text
                    End If

                    Collect(SubNode.Text, dname, RetrieveDataFromConfiguration(), CurrentPath("ARKWEErrorLog.Log", True), False)
                    ServerName = SubNode.Text
                    ReferenceTreeNode = SubNode
                    AddAllWksAccountsListToListView(SubNode, SubNode.Text, IIf(ADConnectionManager.BackEndDatabase = 0, CurrentPath(ENUMERATION, True), ADConnectionManager.GetSQLDBName), True)

                End If
            ElseIf (SubNode.Parent.Tag = WK_KEY) Then
                Dim dname As String = String.Empty
                If (SubNode.Parent IsNot Nothing) Then
                    dname = SubNode.Parent.Text
                End If

                Collect(SubNode.Text, dname, RetrieveDataFromConfiguration(), CurrentPath("ARKWEErrorLog.Log", True), False)
                ServerName = SubNode.Text
                ReferenceTreeNode = SubNode
                AddAllWksAccountsListToListView(SubNode, SubNode.Text, IIf(ADConnectionManager.BackEndDatabase = 0, CurrentPath(ENUMERATION, True), ADConnectionManager.GetSQLDBName), True)
            Else
                Dim dname As String = String.Empty
                If (SubNode.Parent IsNot Nothing) Then
                    dname = SubNode.Parent.Text
                End If

                Collect(SubNode.Text, dname, RetrieveDataFromConfiguration(), CurrentPath("ARKWEErrorLog.Log", True), False)
                ServerName = SubNode.Text
                ReferenceTreeNode = SubNode
                AddAllWksAccountsListToListView(SubNode, SubNode.Text, IIf(ADConnectionManager.BackEndDatabase = 0, CurrentPath(ENUMERATION, True), ADConnectionManager.GetSQLDBName), True)


            End If

        End If
        If (SubNode.Nodes.Count > 0) Then
            For Each subnode1 As TreeNode In SubNode.Nodes
                TraverseSubNodeAndEnumerateUsers(subnode1)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Shows the wait cursor and locks redrawing of the tree's form window through
    ''' mGlob.LockWindowUpdate, then unlocks it by passing 0 once the fill returns. Processing is
    ''' True only while the fill runs. AB_Forced clears the tree before the source is queried. Any
    ''' EnumerationMode other than 0 or 1 leaves the tree unfilled.
    ''' </summary>
    Public Sub FillTreeWithDomainsEXWithSeperator(ByRef ATTreeView As TreeView, ByRef ABOnlyDomains As Boolean, Optional ByRef ABWithRoot As Boolean = True, Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False)
        Cursor.Current = Cursors.WaitCursor
        ATTreeView.Refresh()
        mGlob.LockWindowUpdate(ATTreeView.FindForm().Handle.ToInt32())
        Processing = True
        If AB_Forced Then
            ATTreeView.Nodes.Clear()
        End If
        ' Nodes added later refer to images by key, such as "dots" and "torch", so img16by16 must
        ' be attached to the tree.
        ATTreeView.ImageList = img16by16

        If ADConnectionManager.EnumerationMode = 0 Then
            GetDomainsEXWithSeperator(ATTreeView, ABOnlyDomains, ABWithRoot, AStr_SelPict, AB_Forced)
        ElseIf ADConnectionManager.EnumerationMode = 1 Then
            ADConnectionManager.GetADDomainsEXWithSeperator(ATTreeView, ABOnlyDomains, ABWithRoot, AStr_SelPict, AB_Forced)
        End If

        Processing = False
        mGlob.LockWindowUpdate(0)
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Reads domain names from tblDomains or from the prefixed MainDBtblDomains SQL table and adds
    ''' one node per row. The result is set to True at the start and never changed, so it returns
    ''' True on every path, including after a logged error.
    ''' </summary>
    Private Function GetDomainsEXWithSeperator(ByRef ATTreeView As TreeView, ByRef ABOnlyDomains As Boolean, ByRef ABWithRoot As Boolean, ByRef AStr_SelPict As String, ByRef AB_Forced As Boolean) As Boolean
        ' Any error jumps to L1, which logs it and resumes at L0, so the recordset and connection
        ' are closed either way.
        On Error GoTo L1
        Dim bConnOpen As Boolean
        Dim objConn As Object, objRs As Object
        Dim DomainNode As New TreeNode
        Dim SlashNode As New TreeNode
        Dim bRsOpen As Boolean
        Dim strSQL As String = String.Empty

        bConnOpen = False
        bRsOpen = False
        GetDomainsEXWithSeperator = True

        ' A forced refresh empties both the domain and server tables, which makes the HasData
        ' check below fail and the domain list be rebuilt.
        If AB_Forced Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                Zap("tblDomains", CurrentPath("ARKMain.lst", True), "")
                Zap("tblServers", CurrentPath("ARKMain.lst", True), "")
                strSQL = "Select * from [tblDomains]"
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]", ADConnectionManager.GetSQLDBName(), "")
                ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]", ADConnectionManager.GetSQLDBName(), "")
                strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"
            End If
        ElseIf ADConnectionManager.BackEndDatabase = 0 Then
            strSQL = "Select * from [tblDomains]"
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"
        End If

        ' The domain table is refilled only when it has no rows. Example: a forced call with
        ' BackEndDatabase 0 empties tblDomains, HasData returns False, and GetDomainList rebuilds
        ' ARKMain.lst before the read below.
        If Not HasData(strSQL, CStr(IIf(ADConnectionManager.BackEndDatabase = 1, ADConnectionManager.GetSQLDBName(), CurrentPath("ARKMain.lst", True)))) Then
            ' TreeLastRefreshed is recorded only for calls that use the "greencomputer" picture.
            If AStr_SelPict = "greencomputer" Then
                TreeLastRefreshed = Now
            End If
            ARKWECommon.Utilities.GetDomainList(CurrentPath("ARKMain.lst", True))
        End If

        objConn = CreateObject("ADODB.Connection", "")
        objRs = CreateObject("ADODB.Recordset", "")
        If ADConnectionManager.BackEndDatabase = 0 Then
            objConn = CreateObject("ADODB.Connection", "")
            objRs = CreateObject("ADODB.Recordset", "")
            bConnOpen = OpenConnection(objConn, CurrentPath("ARKmain.lst", True))
            If bConnOpen Then
                ' A forward-only, read-only, client-side recordset is used because the rows are
                ' read once, in order.
                bRsOpen = OpenRecordSet(objRs, "Select * from [tblDomains]", objConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            End If
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            bConnOpen = OpenDBConnectionEx(objConn, ADConnectionManager.GetSQLDBName())
            If bConnOpen Then
                bRsOpen = OpenRecordsetEx(objConn, objRs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]")
            End If
        End If

        If bConnOpen Then
            If bRsOpen Then
                Do While Not objRs.EOF
                    ' With ABWithRoot, the tree must already have a node at index 0. The Domains
                    ' header and the domain nodes are both added as its children, so domains sit
                    ' beside the header rather than under it. Without ABWithRoot, the header is a
                    ' top-level node and the domains become its children. A missing root raises an
                    ' error that goes to L1.
                    If ABWithRoot Then
                        If Not ATTreeView.Nodes(0).Nodes.ContainsKey("Slash") Then
                            SlashNode = ATTreeView.Nodes(0).Nodes.Add("Slash", "Domains", AStr_SelPict, AStr_SelPict)
                            SlashNode.ImageKey = "dots"
                            SlashNode.SelectedImageKey = "dots"
                            SlashNode.NodeFont = New Font("Tahoma", 8, FontStyle.Bold)
                            SlashNode.Text &= ""
                        End If
                        ' Nodes are keyed by DomainName, so a domain already in the tree is reused
                        ' rather than added twice.
                        If Not ATTreeView.Nodes(0).Nodes.ContainsKey(objRs("DomainName").Value) Then
                            DomainNode = ATTreeView.Nodes(0).Nodes.Add(objRs("DomainName").Value, objRs("DomainName").Value, AStr_SelPict, AStr_SelPict)
                        Else
                            DomainNode = ATTreeView.Nodes(0).Nodes(CStr(objRs("DomainName").Value))
                        End If
                    Else
                        If Not ATTreeView.Nodes.ContainsKey("Slash") Then
                            SlashNode = ATTreeView.Nodes.Add("Slash", "Domains", AStr_SelPict, AStr_SelPict)
                            SlashNode.ImageKey = "dots"
                            SlashNode.SelectedImageKey = "dots"
                            SlashNode.NodeFont = New Font("Tahoma", 8, FontStyle.Bold)
                            SlashNode.Text &= ""
                        End If
                        If Not ATTreeView.Nodes("Slash").Nodes.ContainsKey(objRs("DomainName").Value) Then
                            DomainNode = ATTreeView.Nodes("Slash").Nodes.Add(objRs("DomainName").Value, objRs("DomainName").Value, AStr_SelPict, AStr_SelPict)
                        Else
                            DomainNode = ATTreeView.Nodes("Slash").Nodes(CStr(objRs("DomainName").Value))
                        End If
                    End If

                    If Not ABOnlyDomains Then
                        ' Unless only domains are wanted, each domain gets a single "Searching
                        ' computers..." placeholder with the torch image, even when the tree is
                        ' filled again.
                        If Not DomainNode.Nodes.ContainsKey("Searching computers...") Then
                            DomainNode.Nodes.Add("Searching computers...", "Searching computers...", "torch", "torch")
                        End If
                        If ATTreeView.FindForm().Name = "frmChooseComputers" Then
                            ' On a form named frmChooseComputers, the node's key becomes "D" plus
                            ' the domain name, so CORP becomes DCORP.
                            DomainNode.Name = "D" & DomainNode.Text
                        End If
                    Else
                        DomainNode.Name = DomainNode.Text
                    End If
                    objRs.MoveNext()
                Loop
            End If
        End If
        ' SlashNode is the header only if the header was added during this call; otherwise it is
        ' still the unattached node created at its declaration.
        SlashNode.Expand()

L0:
        ' Cleanup uses the close routines that match the back end the objects were opened with.
        If ADConnectionManager.BackEndDatabase = 0 Then
            CloseRecordset(objRs, True)
            CloseConnection(objConn)
        Else
            CloseRecordsetEx(objRs)
            CloseDBConnectionEx(objConn)
        End If
        Exit Function

L1:
        WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomainsEXWithSeperator")
        ' Resume L0 clears the error and sends control to the cleanup, so the caller never sees
        ' the exception.
        Resume L0
    End Function

End Class
End Namespace
