' Keeps the power-export form's chosen hosts, held in the SelectedDC and SelectedWk dictionaries,
' in step with a report's rows in tblHostsListForObjectEnum and with the check marks in
' ReportTreeView. Each database routine works against either an MDB or a SQL back end, picking the
' matching open, recordset and close helpers from mGlob. SaveReportEnumeration replaces a report's
' rows with one row per dictionary entry, stored as value\key and tagged DC or WKC.
' LoadSelectedHosts reads those rows back into the dictionaries by splitting at the first
' backslash. After a tree node expands, SelectExistingInputs checks the server nodes whose text
' matches a stored key, and the tree's key and mouse handlers re-evaluate whether Next is enabled;
' the share routines walk a share tree to fill _collectedFolders and lvwFolders.
Imports ARKWECommon
Imports ARKWECommon.mGlob

Namespace ReportSelection
Partial Friend Class PowerExportForm
    Inherits System.Windows.Forms.Form

#Region "Declarations"

    ''' <summary>
    ''' When True, the next OnTreeNodeMouseClick only resets it and skips the Next-button update;
    ''' every assignment in this file sets it to False.
    ''' </summary>
    Private _isEditMode As Boolean
#End Region

#Region "Properties"
    ''' <summary>
    ''' Appends the values, not the keys, of SelectedDC and then SelectedWk to the caller's list,
    ''' skipping any value the list already holds. Example: two SelectedDC entries that both map to
    ''' "GRP" add "GRP" only once.
    ''' </summary>
    Public Sub SelectExistingDomains(ByRef DomainsList As List(Of String))
        Dim Workgroup As String
        Dim Domain As String
        Dim wrkgroups As String
        Dim Domains As String
        Try

            For Each Domains In SelectedDC.Keys
                Workgroup = String.Empty
                SelectedDC.TryGetValue(Domains, Workgroup)
                If Not DomainsList.Contains(Workgroup) Then DomainsList.Add(Workgroup)
            Next

            For Each wrkgroups In SelectedWk.Keys
                Domain = String.Empty
                SelectedWk.TryGetValue(wrkgroups, Domain)
                If Not DomainsList.Contains(Domain) Then DomainsList.Add(Domain)
            Next
        Catch ex As Exception
            ' An exception is logged here, and whatever was appended before it stays in the
            ' caller's list.
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "SelectExistingDomains")
        End Try
    End Sub
#End Region

#Region "Routines"
    ''' <summary>
    ''' Replaces this report's host rows with one row per entry of SelectedDC (profile DC) and then
    ''' SelectedWk (profile WKC), opening and closing an empty recordset for each row.
    ''' </summary>
    Private Sub SaveReportEnumeration(ByVal ReportName As String, ByRef EnumObjectType As String)

        Dim Execute As Boolean
        Dim Conn As Object = Nothing
        Dim Rs As Object = Nothing
        Dim RecAffected As Boolean
        Dim ReportData As String = ReportName
        Execute = False
        RecAffected = False
        Dim TableName As String = String.Empty
        ' Only the MDB and SQL back ends open a connection; for any other value Execute stays
        ' False and nothing is deleted or written. TableName stays empty for MDB, so the table
        ' name is prefixed only for SQL.
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            Conn = CreateObject("ADODB.Connection")
            Execute = mGlob.OpenConnection(Conn, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"))
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            Execute = mGlob.OpenDBConnectionEx(Conn, MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            TableName = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If
        Dim selDC As String : Dim server As String
        Dim selworkgroup As String : Dim workgrp As String
        ' Runs before the connection check, and the loops below read SelectedDC and SelectedWk
        ' after this call.
        GetSelectedServers(ReportTreeView)
        If Execute Then
            ' Deleting the existing rows for this report and type first means that repeated saves
            ' replace the rows instead of adding to them.
            Conn.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & TableName & "tblHostsListForObjectEnum] where [Report Name] = " & mGlob.Quotes(ReportData) & " and [Enum Object Type] = " & mGlob.Quotes(EnumObjectType), , adExecuteNoRecords)

            For Each selDC In SelectedDC.Keys
                ReportData = ReportName
                server = String.Empty
                SelectedDC.TryGetValue(selDC, server)
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    Rs = CreateObject("ADODB.Recordset")
                    ' The condition 1=2 returns no rows, which gives an empty recordset with the
                    ' table's columns to AddNew into. On the MDB path the table is named without
                    ' the SQL prefix.
                    RecAffected = mGlob.OpenRecordSet(Rs, "Select * from tblHostsListForObjectEnum where 1=2", Conn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                    RecAffected = mGlob.OpenRecordsetEx(Conn, Rs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & TableName & "tblHostsListForObjectEnum] where 1=2")
                End If

                If RecAffected Then
                    Rs.AddNew()
                    ' Host Name is stored as value\key. Example: value "HOSTA" with key "PC7"
                    ' gives "HOSTA\PC7", which LoadSelectedHosts splits back at the first
                    ' backslash.
                    Rs("Host Name") = server & "\" & selDC
                    Rs("Report Name") = ReportData
                    Rs("Enum Object Type") = "Reports-Enumeration-UserGroups"
                    Rs("HostOption") = 0
                    ' The DC profile sends this row back into SelectedDC when LoadSelectedHosts
                    ' reads it; WKC rows go to SelectedWk.
                    Rs("ProfileName") = "DC"
                    Rs.Update()
                    ' Each row's recordset is closed with the helper that matches the back end
                    ' before the next entry opens a new one.
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                        mGlob.CloseRecordset(Rs, True)
                    Else
                        mGlob.CloseRecordsetEx(Rs)
                    End If
                End If
            Next

            For Each selworkgroup In SelectedWk.Keys
                workgrp = String.Empty
                SelectedWk.TryGetValue(selworkgroup, workgrp)
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    Rs = CreateObject("ADODB.Recordset")
                    RecAffected = mGlob.OpenRecordSet(Rs, "Select * from tblHostsListForObjectEnum where 1=2", Conn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                    RecAffected = mGlob.OpenRecordsetEx(Conn, Rs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & TableName & "tblHostsListForObjectEnum] where 1=2")
                End If

                If RecAffected Then
                    Rs.AddNew()
                    Rs("Host Name") = workgrp & "\" & selworkgroup
                    Rs("Report Name") = ReportData
                    Rs("Enum Object Type") = "Reports-Enumeration-UserGroups"
                    Rs("HostOption") = 0
                    Rs("ProfileName") = "WKC"
                    Rs.Update()
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                        mGlob.CloseRecordset(Rs, True)
                    Else
                        mGlob.CloseRecordsetEx(Rs)
                    End If
                End If

            Next
            ' The connection is closed only on the path where it was opened.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseConnection(Conn)
            Else
                mGlob.CloseDBConnectionEx(Conn)
            End If
        End If

    End Sub

    'used to get the values from "tblHostsListForObjectEnum"
    Private Sub LoadSelectedHosts(ByRef data As String)
        ' Any failing statement is skipped and execution continues, so the cursor reset and the
        ' final LockWindowUpdate call are still reached.
        On Error Resume Next

        Dim IsEOF, Connected As Boolean
        Dim Conn As Object = Nothing
        Dim rs As Object = Nothing
        Dim RecAffected As Boolean
        Connected = False
        RecAffected = False
        Dim strsql As String
        Dim TableName As String = String.Empty
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            Conn = CreateObject("ADODB.Connection")
            Connected = mGlob.OpenConnection(Conn, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"))
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            Connected = mGlob.OpenDBConnectionEx(Conn, MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            TableName = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If
        Dim strServerComputer As String
        Dim allServers As String
        Dim strworkgrp As String
        Dim LType As String = String.Empty
        ' Selects every row for the report whatever its Enum Object Type; for MDB, TableName is
        ' empty, so only the tables prefix is added.
        strsql = "Select * from [" & ADConnectionManager.GetSQLTablesName() & TableName & "tblHostsListForObjectEnum] where [Report Name] = " & mGlob.Quotes(data)
        If Connected Then

            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                rs = CreateObject("ADODB.Recordset")
                RecAffected = mGlob.OpenRecordSet(rs, strsql, Conn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                RecAffected = mGlob.OpenRecordsetEx(Conn, rs, strsql)
            End If
            If RecAffected Then
                IsEOF = rs.EOF
                While Not rs.EOF
                    LType = rs("ProfileName").Value.ToString
                    allServers = rs("Host Name").Value
                    ' Example: "HOSTA\PC7" gives "PC7" here, which becomes the dictionary key, and
                    ' "HOSTA" on the next line, which becomes the value.
                    strworkgrp = Mid(allServers, InStr(allServers, Chr(92)) + 1) 'It removes the computer name
                    strServerComputer = Mid(allServers, 1, InStr(allServers, Chr(92)) - 1) 'It removes the work group name
                    If LType = "DC" Then
                        ' Keys that already exist are kept as they are, so the rows merge into the
                        ' current dictionaries instead of replacing them. Empty keys are dropped,
                        ' and rows whose profile is neither DC nor WKC are ignored.
                        If SelectedDC.ContainsKey(strworkgrp) = False And Not String.IsNullOrEmpty(strworkgrp) Then
                            SelectedDC.Add(strworkgrp, strServerComputer)
                        End If
                    ElseIf LType = "WKC" Then
                        If SelectedWk.ContainsKey(strworkgrp) = False And Not String.IsNullOrEmpty(strworkgrp) Then
                            SelectedWk.Add(strworkgrp, strServerComputer)
                        End If
                    End If
                    rs.MoveNext()
                End While
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    mGlob.CloseRecordset(rs, True)
                Else
                    mGlob.CloseRecordsetEx(rs)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseConnection(Conn)
            Else
                mGlob.CloseDBConnectionEx(Conn)
            End If
        End If

        ' Called with 0 at the end whether or not any rows were read.
        DomainTreeBuilder.LockWindowUpdate(0)
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub


#End Region

#Region "Dialog Events"


    ''' <summary>
    ''' Runs when a tree node is expanded: it loads computers under the node if needed, re-checks
    ''' the stored selections, and refreshes Next.
    ''' </summary>
    Private Sub OnFolderTreeAfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles ReportTreeView.AfterExpand
        Dim TempNode As TreeNode = e.Node
        ' A first child with image key "torch" marks a node whose computers are not loaded yet.
        ' FillTreeWithComputers1 fills the node, and DoEvents lets the tree handle pending
        ' messages before the check pass.
        If TempNode.FirstNode.ImageKey = "torch" Then
            DomainTreeBuilder.FillTreeWithComputers1(ReportTreeView, TempNode, False, "greencomputer", "", True)
            System.Windows.Forms.Application.DoEvents()
        End If
        ' Runs on every expand, so nodes that have just been added get checked when their text
        ' matches a key in SelectedDC or SelectedWk.
        SelectExistingInputs()
        'based on the checkbox's value, Next button is enabled
        If MonthlyOptionRadio.Checked Then
            cmdNext.Enabled = AnyNodeChecked(ReportTreeView)
        End If
    End Sub

    Private Sub OnTreeKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ReportTreeView.KeyDown
        Dim KeyCode As Short = e.KeyCode
        Dim Shift As Short = e.KeyData \ &H10000

        ' Every key-down in the tree clears the flag, so the node click that follows is processed.
        _isEditMode = False

    End Sub

    Private Sub OnTreeKeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ReportTreeView.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)

        ' Keys.Return is 13 and Keys.Space is 32, the character codes of Enter and Space. Either
        ' key runs the node-click logic on the selected node and is then swallowed.
        If KeyAscii = System.Windows.Forms.Keys.Return Or KeyAscii = System.Windows.Forms.Keys.Space Then
            KeyAscii = 0
            _isEditMode = False

            Call OnTreeNodeMouseClick(ReportTreeView, New System.Windows.Forms.TreeNodeMouseClickEventArgs(ReportTreeView.SelectedNode, System.Windows.Forms.MouseButtons.None, 0, 0, 0))

        End If

        ' Other keys are written back unchanged and are not marked as handled.
        e.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            e.Handled = True
        End If

    End Sub

    Private Sub OnTreeMouseDown2(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ReportTreeView.MouseDown
        ' Dividing by &H100000 turns the MouseButtons flag into a small number. Example: Right
        ' (&H200000) gives 2 and Left (&H100000) gives 1.
        Dim Button As Short = e.Button \ &H100000
        Dim Shift As Short = CShort(System.Windows.Forms.Control.ModifierKeys \ &H10000)
        Dim x As Single = e.X
        Dim y As Single = e.Y

        ' True only for a right-button press; any other button sets it to False.
        _domainsChanged = (Button = System.Windows.Forms.MouseButtons.Right \ &H100000)

    End Sub

    Private Sub OnTreeNodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles ReportTreeView.NodeMouseClick
        Dim node As TreeNode = e.Node
        On Error Resume Next

        'This handles the checked event from keydown, If user using Keyboard
        If _isEditMode = True Then
            ' While the flag is set, the click is consumed here and Next keeps its current state.
            _isEditMode = False
            Exit Sub
        End If
        Err.Clear()
        'based on the checkbox's value, Next button is enabled
        If MonthlyOptionRadio.Checked Then
            ' Next is re-evaluated only when the monthly option is selected; otherwise its state
            ' is left unchanged.
            cmdNext.Enabled = AnyNodeChecked(ReportTreeView)
        End If
    End Sub

    Private Sub OnFormLoad(ByVal sender As Object, ByVal e As EventArgs) Handles ExecuteButton.Click

        ' Runs on ExecuteButton.Click. The domain tree is filled only in the Based_On_AD enumeration mode;
        ' otherwise the tree is left as it is.
        If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
            Dim ADserverName As String = ""
            ' check for the credential
            ADConnectionManager.GetBindingOptions(ADserverName, False)
            ' FillTreeWithDomains runs again on each click in this mode, after the binding options
            ' have been read.
            DomainTreeBuilder.FillTreeWithDomains(ReportTreeView, False, False, "computers", True)
        End If

    End Sub

#End Region

    'used to check the Nodes if previously selectedServer/WorkgroupComputers
    Public Sub SelectExistingInputs()
        Dim strTempComputer As String
        Dim selworkgroup As String
        Try
            ' CheckServerNode's result is ignored, so a key with no matching node, for example one
            ' under a branch that is not yet expanded, is skipped silently. Nodes that are already
            ' checked are never unchecked here.
            For Each strTempComputer In SelectedDC.Keys
                CheckServerNode(strTempComputer, ReportTreeView)
            Next
            For Each selworkgroup In SelectedWk.Keys
                CheckServerNode(selworkgroup, ReportTreeView)
            Next
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "SelectExistingInputs")
        End Try

    End Sub

    ''' <summary>
    ''' Checks the first node, in depth-first order per root, that has Tag "server" and text equal
    ''' to ServerName, and returns whether one was found.
    ''' </summary>
    Private Function CheckServerNode(ByVal ServerName As String, ByRef trvServers As TreeView) As Boolean
        Dim Found As Boolean = False
        Dim ServerNode As TreeNode
        For Each ServerNode In trvServers.Nodes
            ' A node needs both the "server" tag and the exact text to match. The recursive call
            ' below tests the root again and then its descendants.
            If ServerNode.Tag = "server" And ServerNode.Text = ServerName Then
                ServerNode.Checked = True
                Found = True
                Exit For
            End If
            CheckServerNodeRecursive(ServerName, ServerNode, Found)
            If Found Then
                Exit For
            End If
        Next
        Return Found
    End Function

    ''' <summary>
    ''' Found is shared by reference across all recursion levels, so once one node is checked every
    ''' level stops without visiting the remaining siblings.
    ''' </summary>
    Private Sub CheckServerNodeRecursive(ByVal ServerName As String, ByVal ParentNode As TreeNode, ByRef Found As Boolean)
        If ParentNode.Text = ServerName And ParentNode.Tag = "server" Then
            ParentNode.Checked = True
            Found = True
            Exit Sub
        End If
        Dim ChildNode As TreeNode
        For Each ChildNode In ParentNode.Nodes
            CheckServerNodeRecursive(ServerName, ChildNode, Found)
            If Found Then
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks only the root-level nodes, starting at the first, and acts on the first one whose text
    ''' equals strNodeText. The tree must have at least one root node. With blnUncheck False the node is
    ''' expanded; with True it is unchecked and the click handler reruns so Next reflects the
    ''' change.
    ''' </summary>
    Private Sub ExpandOrCheckNode(ByRef strNodeText As String, Optional ByRef blnUncheck As Boolean = False)
        Dim blnSearching As Boolean
        Dim currentNode As TreeNode = ReportTreeView.Nodes.Item(0)
        blnSearching = True
        While blnSearching = True And currentNode IsNot Nothing
            If currentNode.Text = strNodeText Then
                If blnUncheck = False Then
                    currentNode.Expand()
                Else
                    currentNode.Checked = False
                    ' Rerunning the click handler updates Next after the uncheck; if _isEditMode
                    ' is True at that moment, the call only clears the flag.
                    Call OnTreeNodeMouseClick(ReportTreeView, New System.Windows.Forms.TreeNodeMouseClickEventArgs(currentNode, System.Windows.Forms.MouseButtons.None, 0, 0, 0))
                End If
                ' After a match the loop still moves to the next root and then stops, so a later
                ' root with the same text is left alone.
                blnSearching = False
            End If
            currentNode = currentNode.NextNode
        End While

    End Sub

    ''' <summary>
    ''' Walks the root nodes of trvShareFolder. When blnCollect is set, it gathers marked shares
    ''' into _collectedFolders; when blnIsCanelled is False, it lists checked folders in lvwFolders;
    ''' it then hands each root to SearchSharesSubNodes for the deeper levels.
    ''' </summary>
    Public Sub CollectSelectedShares_org(ByRef trvShareFolder As TreeView, ByVal blnIsCanelled As Boolean, ByVal blnCollect As Boolean)
        Dim blnIncludeSubFolders As Boolean
        Dim intSubFolderLevel As Integer
        Dim objShareInfo As ARKWECommon.SharedFolderInfo
        Dim strTag As String
        Dim strCheckedTag As String = String.Empty
        strTag = String.Empty
        blnIncludeSubFolders = False
        intSubFolderLevel = 0
        Dim ShareNode As TreeNode
        Try
            For Each ShareNode In trvShareFolder.Nodes
                ' A root is collected only when its ImageKey is "checked1" and its tag is exactly
                ' "#SHARE#". Entries are keyed by lower-cased text, so "Data" and "data" share one
                ' entry.
                If Not ShareNode Is Nothing And ShareNode.ImageKey = "checked1" Then
                    strTag = CStr(ShareNode.Tag)
                    If blnCollect AndAlso Not String.IsNullOrEmpty(strTag) AndAlso strTag = "#SHARE#" Then
                        objShareInfo = New ARKWECommon.SharedFolderInfo
                        objShareInfo.SharedFolderName = ShareNode.Text
                        blnIncludeSubFolders = objShareInfo.IncludeSubFolders
                        intSubFolderLevel = objShareInfo.SubFolderLevel
                        If Not _collectedFolders.Contains(LCase(ShareNode.Text)) Then
                            _collectedFolders.Add(objShareInfo, LCase(ShareNode.Text))
                        End If
                        objShareInfo = Nothing
                    End If
                End If
                ' The list-view step uses the Checked property rather than the image key, requires
                ' a tag that starts with the marker prefix, and passes the grandparent node's
                ' text.
                If ShareNode.Checked Then
                    strCheckedTag = CStr(ShareNode.Tag)
                    If Not blnIsCanelled AndAlso Not String.IsNullOrEmpty(strCheckedTag) AndAlso strCheckedTag.StartsWith("*$^&@") Then
                        AddSharedFolderToListView(lvwFolders, ShareNode.Text, ShareNode.Parent.Parent.Text)
                    End If
                End If
                ' Every root, whether it matched or not, is passed on so that its subtree is
                ' examined.
                SearchSharesSubNodes(ShareNode, blnIsCanelled, blnCollect)
            Next
        Catch ex As Exception
            ' An exception is logged, and the remaining roots are not visited.
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "CollectSelectedShares")
        End Try
    End Sub

    ''' <summary>
    ''' Examines PresentNode and then each direct child with the same two checks, then recurses into
    ''' each child. Both checks depend on ImageKey "checked1" and a tag that starts with the marker
    ''' prefix.
    ''' </summary>
    Public Sub SearchSharesSubNodes_org(ByRef PresentNode As TreeNode, ByVal blnIsCancelled As Boolean, ByVal blnCollect As Boolean)
        Dim blnIncludeSubFolders As Boolean
        Dim intSubFolderLevel As Integer
        Dim objShareInfo As ARKWECommon.SharedFolderInfo
        Dim strTag As String
        Dim strCheckedTag As String = String.Empty
        strTag = String.Empty
        blnIncludeSubFolders = False
        intSubFolderLevel = 0
        Dim ChildNode As TreeNode
        Try
            ' For collection, the node needs image key "checked1" and the prefixed tag; entries
            ' are keyed by lower-cased text so case variants do not add twice.
            If Not PresentNode Is Nothing And PresentNode.ImageKey = "checked1" Then
                strTag = CStr(PresentNode.Tag)
                If blnCollect AndAlso Not String.IsNullOrEmpty(strTag) AndAlso strTag.StartsWith("*$^&@") Then
                    objShareInfo = New ARKWECommon.SharedFolderInfo
                    objShareInfo.SharedFolderName = PresentNode.Text
                    blnIncludeSubFolders = objShareInfo.IncludeSubFolders
                    intSubFolderLevel = objShareInfo.SubFolderLevel
                    If Not _collectedFolders.Contains(LCase(PresentNode.Text)) Then
                        _collectedFolders.Add(objShareInfo, LCase(PresentNode.Text))
                    End If
                    objShareInfo = Nothing
                End If
            End If
            If PresentNode.ImageKey = "checked1" Then
                strCheckedTag = CStr(PresentNode.Tag)
            End If
            ' strCheckedTag stays empty unless the image key is "checked1", so only nodes with
            ' that image can reach the list view.
            If Not blnIsCancelled AndAlso Not String.IsNullOrEmpty(strCheckedTag) AndAlso strCheckedTag.StartsWith("*$^&@") Then
                AddSharedFolderToListView(lvwFolders, PresentNode.Text, PresentNode.Parent.Parent.Text)
            End If
            ' Each child is checked for collection and for the list view here, and is then passed
            ' to SearchSharesSubNodes to handle its own subtree.
            If PresentNode.Nodes.Count > 0 Then
                For Each ChildNode In PresentNode.Nodes
                    If ChildNode IsNot Nothing Then
                        strTag = String.Empty
                        strTag = CStr(ChildNode.Tag)
                        If blnCollect AndAlso ChildNode.ImageKey = "checked1" AndAlso Not String.IsNullOrEmpty(strTag) AndAlso strTag.StartsWith("*$^&@") Then
                            objShareInfo = New ARKWECommon.SharedFolderInfo
                            objShareInfo.SharedFolderName = ChildNode.Text
                            blnIncludeSubFolders = objShareInfo.IncludeSubFolders
                            intSubFolderLevel = objShareInfo.SubFolderLevel
                            If Not _collectedFolders.Contains(LCase(ChildNode.Text)) Then
                                _collectedFolders.Add(objShareInfo, LCase(ChildNode.Text))
                            End If
                            objShareInfo = Nothing
                        End If
                        ' Reset for every child, so the tag of one child does not carry over to
                        ' the next.
                        strCheckedTag = String.Empty
                        If ChildNode.ImageKey = "checked1" Then
                            strCheckedTag = CStr(ChildNode.Tag)
                            If Not blnIsCancelled AndAlso Not String.IsNullOrEmpty(strCheckedTag) AndAlso strCheckedTag.StartsWith("*$^&@") Then
                                AddSharedFolderToListView(lvwFolders, ChildNode.Text, ChildNode.Parent.Parent.Text)
                            End If
                        End If
                    End If
                    SearchSharesSubNodes(ChildNode, blnIsCancelled, blnCollect)
                Next
            End If
        Catch ex As Exception
            ' An exception is logged, and the rest of this subtree is skipped.
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "SearchSharesSubNodes")
        End Try
    End Sub

End Class
End Namespace
