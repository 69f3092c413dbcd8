' Backs a wizard form for building a folder-permission report, working from a selection tree whose
' "shares" and "dc" branches collect the servers the user picked in two server trees. Clicking,
' Enter or Space toggles a node's image key, and the node is added to or removed from the matching
' branch; the IsInitialized flag set by key handlers makes the next click handler return early.
' Share paths for the chosen servers are read from tblShares into lvwFolders, and each path is
' paired with a SharedFolderInfo kept in a collection under the lowercased path. The list is later
' saved to tblSharedFoldersList or copied into SelectedReport. Enumeration routines build one
' credential entry per server, check the backend tables, then hand the list to an Enumerator.
Imports SELLETO
Imports WelraTor
Imports SELLETOCommon

Namespace ReportSelection
Partial Friend Class PermissionWizardForm
    Inherits System.Windows.Forms.Form
#Region "Declaration"

#End Region

#Region "Functions/Subs"

    ''' <summary>
    ''' Writes one row per list item into tblSharedFoldersList for reportId. The list item's text
    ''' must also be a key in folderColl, as AddFolderToList arranges. Under On Error Resume Next,
    ''' an item whose key is missing from the collection leaves Err set and is skipped rather than
    ''' saved.
    ''' </summary>
    Private Sub SaveSharedFolders(ByRef lvw As ListView, ByRef reportId As String, ByRef folderColl As Collection, ByRef databasePath As String)
        On Error Resume Next
        Dim index As Short
        Dim rs As Object = Nothing
        Dim folderInfo As SharedFolderInfo
        Dim cn As Object = Nothing
        Dim serverName As String
        Dim domainName As String
        ' The report's filter goes to DomainTreeBuilder.Zap before any rows are added, so the rows
        ' written below are all that this report gets from this call.
        DomainTreeBuilder.Zap("tblSharedFoldersList", databasePath, "[ReportID] = " & mGlob.Quotes(reportId))
        cn = CreateObject("ADODB.Connection")
        If OpenConnection(cn, databasePath) Then
            rs = CreateObject("ADODB.Recordset")
            ' The 1=2 condition returns no rows, so the recordset only supplies the table's
            ' columns for AddNew and Update.
            If OpenRecordSet(rs, "Select * from [tblSharedFoldersList] where 1=2", cn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                With lvw
                    For index = 0 To .Items.Count - 1
                        ' Err is cleared on each pass so that the check after the collection
                        ' lookup reflects only this item's lookup.
                        Err.Clear()
                        ' VB Collection keys compare without regard to case, so the item's
                        ' mixed-case text finds the entry that AddFolderToList stored under the
                        ' lowercased path.
                        folderInfo = folderColl.Item(.Items.Item(index).Text)
                        If Err.Number = 0 Then
                            rs.AddNew()
                            ' The server name is the text between the leading double backslash and
                            ' the next backslash. For "\\srv01\data", InStr from position 3 finds
                            ' the backslash at 8, so Mid takes 5 characters from position 3 and
                            ' gives "srv01".
                            serverName = Mid(.Items.Item(index).Text, 3, (InStr(3, .Items.Item(index).Text, "\") - 3))
                            domainName = .Items.Item(index).Tag
                            ' The item Tag holds the domain name given to AddFolderToList, and the
                            ' marker string is removed before the value is stored.
                            domainName = domainName.Replace("*$^&@", "")
                            rs("Server Name") = serverName
                            rs("Folder Path") = .Items.Item(index).Text
                            rs("Include subFolders") = folderInfo.IncludeSubFolders
                            rs("Folder Level") = folderInfo.SubFolderLevel
                            rs("ReportID") = reportId
                            rs("DomainName") = domainName
                            rs.Update()
                        End If
                    Next
                End With
                CloseRecordset(rs, True)
            End If
            CloseConnection(cn)
        End If
    End Sub
    ''' <summary>
    ''' Gathers the paths in the list into SelectedReport along with the membership and SID options.
    ''' The form closes only when at least one path exists. Errors are logged and resumed at L0, so
    ''' the cursor and window update state are still reset.
    ''' </summary>
    Private Sub PrepareFolderPermissionsReport(ByRef reportId As String, ByRef lvw As ListView)
        On Error GoTo L1
        Dim index As Short
        Dim folderCount As Integer
        Dim folderList() As Object = Nothing
        Me.Refresh()
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        folderCount = 0
        For index = 0 To lvw.Items.Count - 1
            folderCount = folderCount + 1
            ' ReDim Preserve keeps the earlier entries while the array grows. Each pass sizes it
            ' to folderCount + 1 slots and fills index folderCount - 1, so after 3 items it has 4
            ' slots and index 3 stays empty.
            ReDim Preserve folderList(folderCount)
            folderList(folderCount - 1) = lvw.Items.Item(index).Text
        Next
        SelectedReport.IncludeMembership = IIf(chkIncludeMembership.Checked, True, False)
        SelectedReport.IncludeSID = IIf(chkIncludeSID.Checked, True, False)
        ' With no paths, the user is warned and the form stays open with IsDialogCancelled
        ' unchanged.
        If folderCount > 0 Then
            SelectedReport.SharedFolderCounter = CStr(folderCount)
            SelectedReport.GroupsRequired = False
            SelectedReport.SharedFolderList = folderList
            SelectedReport.IsDialogCancelled = False
            ' Window updating is unlocked before Close, and again at L0 on every exit path.
            DomainTreeBuilder.LockWindowUpdate(0)
            Me.Close()
        Else
            MessageBox.Show("Select atleast one shared Folder", "SELLETO", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        End If
L0:
        If Not IsNothing(folderList) Then
            folderList = Nothing
        End If
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        DomainTreeBuilder.LockWindowUpdate(0)
        Exit Sub
L1:
        mGlob.WriteToLog(Err.Number, Err.Description, "frmBRWizardForPermission", "PrepareFolderPermissionsReport")
        Resume L0
    End Sub
    ''' <summary>
    ''' Returns True as soon as any child server of parentNode has no status row for the report. It
    ''' returns False when every server has a row or when the node has no children.
    ''' </summary>
    Private Function IsReportStatusMissing(ByRef parentNode As TreeNode, ByRef reportKey As String, ByRef databasePath As String) As Boolean
        Dim reportName As String
        Dim childNode As TreeNode
        Dim serverName As String
        Dim isMissing As Boolean
        Dim query As String
        query = String.Empty
        isMissing = False
        ' The report name is the text after the first dash, so "12-Shares" gives "Shares". With no
        ' dash, InStr returns 0 and Mid keeps the whole key.
        reportName = Mid(reportKey, InStr(reportKey, "-") + 1)
        If parentNode.GetNodeCount(False) > 0 Then
            childNode = parentNode.FirstNode
            Do While childNode IsNot Nothing
                ' A "DOMAIN\server" node yields the part after the first backslash. Otherwise the
                ' first character is dropped, so "\fs01" gives "fs01".
                If InStr(childNode.Text, "\") <> 0 Then
                    serverName = Mid(childNode.Text, InStr(childNode.Text, "\") + 1)
                Else
                    serverName = Mid(childNode.Text, 2)
                End If
                ' BackEndDatabase 0 queries tblStatus and 1 queries the SQL-prefixed BRtblStatus.
                ' For any other value the query from the previous child, or the empty string on
                ' the first, is checked.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    query = "Select * from tblStatus where [Src] = " & mGlob.Quotes("\\" & serverName) & " " & " And [ReportName] = " & mGlob.Quotes(reportName)
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    query = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "BRtblStatus] where [Src] = " & mGlob.Quotes("\\" & serverName) & " " & " And [ReportName] = " & mGlob.Quotes(reportName)
                End If
                If Not mGlob.HasData(query, databasePath) Then
                    isMissing = True
                    Exit Do
                End If
                childNode = childNode.NextNode
            Loop
        End If
        IsReportStatusMissing = isMissing
    End Function
    ''' <summary>
    ''' Reads the server names under the "dc" branch of the selection tree and prepares an
    ''' Enumerator tagged for user-group enumeration. It then checks the backend tables for the
    ''' "Enumerator" resource by the form of database in use.
    ''' </summary>
    Private Sub EnumerateUserGroups()
        Dim parentNode As TreeNode, index As Short
        Dim enumeratorObj As Enumerator, childNode As TreeNode, serverName As String
        Dim serverList() As String = Nothing

        ' The resource and tab strings are set on the shared data handler before the Enumerator
        ' receives it.
        GObj_DataHandler.GStr_Resource = "Reports"
        GObj_DataHandler.GStr_Tab = "Reports-Enumeration-UserGroups"
        enumeratorObj = New Enumerator
        enumeratorObj.GObj_DataHandler = GObj_DataHandler
        parentNode = tvwSelected.Nodes.Item("dc")
        If Not IsNothing(parentNode) Then
            If Not parentNode.GetNodeCount(False) = 0 Then
                ' The array is sized only when children exist. With none, FirstNode is Nothing and
                ' the loop never indexes the array.
                ReDim serverList(parentNode.GetNodeCount(False) - 1)
            End If
            index = 0
            childNode = parentNode.FirstNode
            Do While Not childNode Is Nothing
                serverName = childNode.Text
                ' A "DOMAIN\server" entry keeps only the part after the first backslash, and an
                ' entry without one is used unchanged.
                If InStr(serverName, "\") <> 0 Then
                    serverName = Mid(serverName, InStr(serverName, "\") + 1)
                End If
                serverList(index) = serverName
                childNode = childNode.NextNode
                index = index + 1
            Loop
            If ADConnectionManager.BackEndDatabase = 0 Then
                GObj_DataHandler.CheckDb("Enumerator")
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                GObj_DataHandler.CheckSQLDBTables("Enumerator")
            End If
        End If
        enumeratorObj = Nothing
        serverList = Nothing
    End Sub
    ''' <summary>
    ''' Builds a comma-separated list of quoted account types from the three checkboxes, then
    ''' refreshes the account list buttons. With User and the local group checked, the list is
    ''' "'User','" followed by the local group checkbox text and "'", and the trailing comma is cut
    ''' off.
    ''' </summary>
    Private Sub BuildAccountTypeFilter(ByRef lvw As ListView, ByRef reportId As String, ByRef databasePath As String)
        On Error Resume Next
        Dim accountTypes As String
        accountTypes = ""
        If chkUser.CheckState = CheckState.Checked Then
            accountTypes = accountTypes & "'User',"
        End If
        If chkGlobalGroup.CheckState = CheckState.Checked Then
            accountTypes = accountTypes & "'" & chkGlobalGroup.Text & "',"
        End If
        If chkLocalGroup.CheckState = CheckState.Checked Then
            accountTypes = accountTypes & "'" & chkLocalGroup.Text & "',"
        End If
        ' The trailing comma is trimmed only when something was added, since Left with a negative
        ' length would fail on an empty string.
        If Not mGlob.ISEmpty(accountTypes) Then
            accountTypes = Strings.Left(accountTypes, Len(accountTypes) - 1)
        End If
        UpdateRemoveButtonStates()
    End Sub
    ''' <summary>
    ''' Resolves credentials for each "DOMAIN\server" string in sharedFoldersColl and passes the
    ''' whole credential list to the Enumerator's share collection in one call. Nothing is
    ''' enumerated when the list is Nothing.
    ''' </summary>
    Private Sub EnumerateSharesForServers(ByVal sharedFoldersColl As List(Of String))
        Dim enumeratorObj As Enumerator, serverList() As String = Nothing
        Dim i As Integer
        Dim credentialList As List(Of DomainUserNameandPasswordInfo) = New List(Of DomainUserNameandPasswordInfo)
        GObj_DataHandler.GStr_Resource = "Reports"
        GObj_DataHandler.GStr_Tab = "Reports-Enumeration-Shares"
        enumeratorObj = New Enumerator
        enumeratorObj.GObj_DataHandler = GObj_DataHandler
        If Not IsNothing(sharedFoldersColl) Then
            If sharedFoldersColl.Count > 0 Then
                ReDim serverList(sharedFoldersColl.Count - 1)
            End If
            For i = 0 To (sharedFoldersColl.Count - 1)
                Dim serverName As String = String.Empty
                Dim resourceList As List(Of String) = New List(Of String)
                serverName = sharedFoldersColl(i).ToString()
                Dim credentialInfo As New DomainUserNameandPasswordInfo
                Dim fullName As String = String.Empty
                fullName = serverName
                ' For "CORP\fs01" the server becomes "fs01" and the domain NetBIOS name "CORP". An
                ' entry with no backslash keeps its full text as the server and an empty domain.
                If InStr(serverName, "\") <> 0 Then
                    serverName = Mid(serverName, InStr(serverName, "\") + 1)
                End If
                serverList(i) = serverName
                Dim domainNetBIOSName As String = String.Empty
                If InStr(fullName, "\") <> 0 Then
                    domainNetBIOSName = Mid(fullName, 1, InStr(fullName, "\") - 1)
                End If
                ' The form's window handle is passed with the server and domain to look up the
                ' credentials for that computer. One entry is added per server, in list order.
                credentialInfo = DomainTreeBuilder.GetComputerDomainNameUserNamePasswordList(serverName, Me.Handle.ToInt32, domainNetBIOSName)
                credentialList.Add(credentialInfo)
            Next
            ' The backend tables are checked after all credentials are gathered and before
            ' collection starts.
            If ADConnectionManager.BackEndDatabase = 0 Then
                GObj_DataHandler.CheckDb("Enumerator")
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                GObj_DataHandler.CheckSQLDBTables("Enumerator")
            End If
            enumeratorObj.CollectFolderWithDictionary(credentialList, False)
        End If
        enumeratorObj = Nothing
        serverList = Nothing
    End Sub
    ''' <summary>
    ''' Does the same work as EnumerateSharesForServers, but takes its servers from the children of
    ''' the "shares" branch of the selection tree instead of a list argument.
    ''' </summary>
    Private Sub EnumerateSharesFromSelection()
        Dim parentNode As TreeNode, index As Short
        Dim credentialList As List(Of DomainUserNameandPasswordInfo) = New List(Of DomainUserNameandPasswordInfo)
        Dim enumeratorObj As Enumerator, childNode As TreeNode, serverName As String, serverList() As String = Nothing

        GObj_DataHandler.GStr_Resource = "Reports"
        GObj_DataHandler.GStr_Tab = "Reports-Enumeration-Shares"
        enumeratorObj = New Enumerator
        enumeratorObj.GObj_DataHandler = GObj_DataHandler

        parentNode = tvwSelected.Nodes.Item("shares")
        If Not parentNode Is Nothing Then
            If Not parentNode.GetNodeCount(False) = 0 Then
                ReDim serverList(parentNode.GetNodeCount(False) - 1)
            End If
            index = 0
            childNode = parentNode.FirstNode
            Do While Not childNode Is Nothing
                Dim domainNetBIOSName As String
                Dim info As DomainUserNameandPasswordInfo
                Dim fullName As String = String.Empty
                serverName = childNode.Text
                fullName = childNode.Text
                info = New DomainUserNameandPasswordInfo
                If InStr(serverName, "\") <> 0 Then
                    serverName = Mid(serverName, InStr(serverName, "\") + 1)
                End If
                serverList(index) = serverName
                domainNetBIOSName = String.Empty
                If InStr(fullName, "\") <> 0 Then
                    domainNetBIOSName = Mid(fullName, 1, InStr(fullName, "\") - 1)
                End If
                ' The loop advances to the next node before the credential lookup, which uses only
                ' the strings already taken from the current node.
                childNode = childNode.NextNode
                info = DomainTreeBuilder.GetComputerDomainNameUserNamePasswordList(serverName, Me.Handle.ToInt32, domainNetBIOSName)
                credentialList.Add(info)
                index = index + 1
            Loop
            If ADConnectionManager.BackEndDatabase = 0 Then
                GObj_DataHandler.CheckDb("Enumerator")
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                GObj_DataHandler.CheckSQLDBTables("Enumerator")
            End If
            enumeratorObj.CollectFolderWithDictionary(credentialList, False)
        End If
        enumeratorObj = Nothing
        serverList = Nothing
    End Sub
    ''' <summary>
    ''' Fills lvwFolders from tblShares with the shares of every server under the "shares" branch,
    ''' then selects the first row. The rows are added through AddFolderToList with the form's
    ''' FolderSelections collection.
    ''' </summary>
    Private Sub LoadSharedFoldersFromDatabase(ByRef lvw As ListView, ByRef databasePath As String, ByRef folderColl As Collection)
        On Error Resume Next
        ' This procedure returns the Share Paths from the share permission information and fills it in the listview 'lvwFolders'
        Dim rs As Object
        Dim cn As Object
        Dim parentNode As TreeNode
        Dim serverName As String
        Dim serverFilter As String
        serverFilter = "" : rs = Nothing : cn = Nothing : parentNode = Nothing
        parentNode = tvwSelected.Nodes.Item("shares")
        If Not parentNode Is Nothing Then
            If parentNode.GetNodeCount(False) > 0 Then
                Dim childNode As TreeNode = parentNode.FirstNode
                Do While Not childNode Is Nothing
                    serverName = childNode.Text
                    If InStr(serverName, "\") <> 0 Then
                        serverName = Mid(serverName, InStr(serverName, "\") + 1)
                    End If
                    ' Each server is quoted with a leading double backslash to match the stored
                    ' server name. Children "CORP\fs01" and "fs02" give the quoted "\\fs01" and
                    ' "\\fs02", each followed by a comma.
                    serverFilter = serverFilter & mGlob.Quotes("\\" & serverName) & ","
                    childNode = childNode.NextNode
                Loop
            End If
        End If
        ' The last comma is cut and the list is wrapped in parentheses for the IN clause. With no
        ' servers selected, no query runs and the list keeps its current rows.
        If Len(serverFilter) <> 0 Then
            serverFilter = "(" & Strings.Left(serverFilter, Len(serverFilter) - 1) & ")"
            cn = CreateObject("ADODB.Connection")
            If OpenConnection(cn, databasePath) Then
                rs = CreateObject("ADODB.Recordset")
                If OpenRecordSet(rs, "Select * from [tblShares] where [Server Name] in " & serverFilter, cn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient) Then
                    Do While Not rs.EOF
                        AddFolderToList(lvwFolders, rs("Share Path").Value, FolderSelections, rs("DomainName").Value)
                        rs.MoveNext()
                    Loop
                    CloseRecordset(rs, True)
                End If
                CloseConnection(cn)
            End If
        End If
        If lvwFolders.Items.Count > 0 Then
            lvwFolders.Items.Item(0).Selected = True
        End If
    End Sub
    ''' <summary>
    ''' Each folder option control is enabled only while lvwFolders has rows. cmdCancel also needs
    ''' DomainTreeBuilder to report a selected shared folder in the list.
    ''' </summary>
    Private Sub UpdateActionButtonStates()
        cmdEditFolderSettings.Enabled = (lvwFolders.Items.Count > 0)
        chkSelectAllFolders.Enabled = (lvwFolders.Items.Count > 0)
        chkHideIdenticalPermissions.Enabled = (lvwFolders.Items.Count > 0)
        chkIncludeMembership.Enabled = (lvwFolders.Items.Count > 0)
        chkIncludeSID.Enabled = ((lvwFolders.Items.Count > 0))
        cmdCancel.Enabled = ((lvwFolders.Items.Count > 0) And DomainTreeBuilder.IsAnySharedFolderSelectedInListview(lvwFolders))
        ResetButton.Enabled = (lvwFolders.Items.Count > 0)
    End Sub
    ''' <summary>
    ''' Adds a path to the list view and the settings collection unless the list already holds it.
    ''' The list key is the lowercased path, so "\\FS01\Data" and "\\fs01\data" count as one entry.
    ''' </summary>
    Private Sub AddFolderToList(ByRef lvw As ListView, ByRef folderPath As String, ByRef folderColl As Collection, ByVal domainName As String)
        On Error Resume Next
        If Not lvw Is Nothing Then
            Dim includeSubFolders As Boolean
            Dim subFolderLevel As Short
            Dim item As System.Windows.Forms.ListViewItem
            Err.Clear()
            ' Looking up a missing key in a ListView's item collection returns Nothing, and that
            ' result is the signal to add the row.
            item = lvw.Items(LCase(folderPath))
            If item Is Nothing Then
                ' The domain name is passed as the item's image key and also kept in Tag, which
                ' SaveSharedFolders reads back.
                item = lvw.Items.Add(LCase(folderPath), folderPath, domainName)
                item.Tag = domainName
                Err.Clear()
                Dim folderInfo As New SharedFolderInfo
                folderInfo.SharedFolderName = folderPath
                includeSubFolders = folderInfo.IncludeSubFolders
                subFolderLevel = folderInfo.SubFolderLevel
                ' The settings object is stored under the same lowercased key that the list uses.
                ' The list's default include-subfolders and level values come from a newly created
                ' SharedFolderInfo.
                folderColl.Add(folderInfo, LCase(folderPath))
                folderInfo = Nothing
                ' A new item's SubItems holds only its own text, so the inserts at positions 1 and
                ' 2 are what create the include-subfolders and level columns.
                If item.SubItems.Count > 1 Then
                    item.SubItems.Item(0).Text = includeSubFolders
                Else
                    item.SubItems.Insert(1, New ListViewItem.ListViewSubItem(Nothing, includeSubFolders))
                End If
                ' A level of 0 is shown as "All", and any other level is shown as its number.
                If subFolderLevel = 0 Then
                    If item.SubItems.Count > 2 Then
                        item.SubItems.Item(1).Text = "All"
                    Else
                        item.SubItems.Insert(2, New ListViewItem.ListViewSubItem(Nothing, "All"))
                    End If
                Else
                    If item.SubItems.Count > 2 Then
                        item.SubItems.Item(1).Text = subFolderLevel
                    Else
                        item.SubItems.Insert(2, New ListViewItem.ListViewSubItem(Nothing, subFolderLevel))
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The remove button and cmdCancel are both enabled exactly when lvwSelectedAccounts has at
    ''' least one row.
    ''' </summary>
    Private Sub UpdateRemoveButtonStates()
        If lvwSelectedAccounts.Items.Count > 0 Then
            cmdRemoveAccntFromList.Enabled = True
        Else
            cmdRemoveAccntFromList.Enabled = False
        End If
        If lvwSelectedAccounts.Items.Count > 0 Then
            cmdCancel.Enabled = True
        Else
            cmdCancel.Enabled = False
        End If
    End Sub
#End Region

#Region "Events"

    ''' <summary>
    ''' Runs after a node expands. A first child with the "torch" image key marks a node whose
    ''' computers have not been loaded yet, and it is then filled with computers using the
    ''' "unchecked" image. DoEvents lets the tree repaint before the handler returns.
    ''' </summary>
    Private Sub SharedFolderTreeBeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwSharedFolderListServers.AfterExpand
        Dim expandedNode As TreeNode
        expandedNode = e.Node
        If expandedNode.FirstNode.ImageKey = "torch" Then
            Call DomainTreeBuilder.FillTreeWithComputers1(tvwSharedFolderListServers, expandedNode, False, "unchecked", "", True)
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub
    ''' <summary>
    ''' The navigation keys End, Home and the four arrows set IsInitialized, so the next
    ''' OnSharedTreeNodeClick only clears the flag and does nothing else. Every other key clears it.
    ''' </summary>
    Private Sub OnSharedTreeKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tvwSharedFolderListServers.KeyDown
        Dim KeyCode As Short = e.KeyCode
        Dim Shift As Short = e.KeyData \ &H10000
        Select Case KeyCode
            Case System.Windows.Forms.Keys.End, System.Windows.Forms.Keys.Home, System.Windows.Forms.Keys.Left, System.Windows.Forms.Keys.Up, _
                System.Windows.Forms.Keys.Right, System.Windows.Forms.Keys.Down
                IsInitialized = True
            Case Else
                IsInitialized = False
        End Select
    End Sub
    Private Sub OnSharedTreeKeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tvwSharedFolderListServers.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        ' Enter (13) or Space (32) toggles the selected node as if it were clicked. The flag is
        ' cleared first so that the call is not swallowed.
        If KeyAscii = 13 Or KeyAscii = 32 Then
            KeyAscii = 0
            IsInitialized = False
            OnSharedTreeNodeClick(tvwSharedFolderListServers, New System.Windows.Forms.TreeNodeMouseClickEventArgs(tvwSharedFolderListServers.SelectedNode, System.Windows.Forms.MouseButtons.None, 0, 0, 0))
        End If
        ' Setting KeyAscii to 0 for these keys marks the event handled, so the tree does not also
        ' process the character.
        e.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Toggles a node between the "unchecked" and "checked" image keys and mirrors the change in
    ''' the "shares" branch. Nodes with any other image key are not checkable and are left
    ''' untouched.
    ''' </summary>
    Private Sub OnSharedTreeNodeClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwSharedFolderListServers.NodeMouseClick
        Dim clickedNode As TreeNode
        clickedNode = e.Node
        On Error Resume Next
        If IsInitialized Then
            IsInitialized = False
            Exit Sub
        End If
        ' Check for Checkmark click
        If (Not (clickedNode.ImageKey = "unchecked")) And _
             (Not (clickedNode.ImageKey = "checked")) Then
            Exit Sub
        End If
        clickedNode.ImageKey = IIf((clickedNode.ImageKey = "unchecked"), "checked", "unchecked")
        clickedNode.SelectedImageKey = clickedNode.ImageKey
        If clickedNode.ImageKey = "unchecked" Then
            ' Unchecking removes the first node found anywhere in the selection tree whose name
            ' matches. Checking adds a child under "shares" whose name and text are both the
            ' clicked node's name.
            tvwSelected.Nodes.Remove(tvwSelected.Nodes.Find(clickedNode.Name, True)(0))
        ElseIf clickedNode.ImageKey = "checked" Then
            tvwSelected.Nodes.Item("shares").Nodes.Add(clickedNode.Name, clickedNode.Name)
        End If
        ' cmdCancel is enabled only while at least one share server is selected.
        cmdCancel.Enabled = tvwSelected.Nodes.Item("shares").GetNodeCount(False) > 0
    End Sub
    ''' <summary>
    ''' Does the same lazy fill as the share tree, but the user tree loads its computers with the
    ''' "greencomputer" image instead of checkboxes.
    ''' </summary>
    Private Sub UserTreeBeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwUserListServers.AfterExpand
        Dim expandedNode As TreeNode
        expandedNode = e.Node
        If expandedNode.FirstNode.ImageKey = "torch" Then
            Call DomainTreeBuilder.FillTreeWithComputers1(tvwUserListServers, expandedNode, False, "greencomputer", "", True)
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub
    Private Sub OnUserTreeKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tvwUserListServers.KeyDown
        Dim KeyCode As Short = e.KeyCode
        Dim Shift As Short = e.KeyData \ &H10000
        ' Unlike the share tree, every key press here clears the flag, so key navigation never
        ' suppresses the next node click.
        IsInitialized = False
    End Sub
    ''' <summary>
    ''' Enter (13) or Space (32) acts as a click on the selected node, and the zeroed KeyAscii marks
    ''' the key as handled.
    ''' </summary>
    Private Sub OnUserTreeKeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tvwUserListServers.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = 13 Or KeyAscii = 32 Then
            KeyAscii = 0
            IsInitialized = False
            OnUserTreeNodeClick(tvwUserListServers, New System.Windows.Forms.TreeNodeMouseClickEventArgs(tvwUserListServers.SelectedNode, System.Windows.Forms.MouseButtons.None, 0, 0, 0))
        End If
        e.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    Private Sub OnTreeMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvwUserListServers.MouseDown
        ' The MouseButtons value is divided by &H100000, so Left (&H100000) gives 1 and Right
        ' (&H200000) gives 2. IsLoading is therefore True only for a right-button press.
        Dim Button As Short = e.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
        Dim x As Single = e.X
        Dim y As Single = e.Y
        IsLoading = (Button = 2)
    End Sub
    ''' <summary>
    ''' DomainTreeBuilder.ClearChildNodes is called on the "dc" branch. A child named "DC" plus the
    ''' node's name is then added, but only when the clicked node has the "greencomputer" image.
    ''' cmdCancel follows whether "dc" has children.
    ''' </summary>
    Private Sub OnUserTreeNodeClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwUserListServers.NodeMouseClick
        Dim clickedNode As TreeNode
        clickedNode = e.Node
        On Error Resume Next
        If IsInitialized Then
            IsInitialized = False
            Exit Sub
        End If
        Err.Clear()
        Call DomainTreeBuilder.ClearChildNodes(tvwSelected, tvwSelected.Nodes("dc"))
        Err.Clear()
        If clickedNode.ImageKey = "greencomputer" Then
            tvwSelected.Nodes.Item("dc").Nodes.Add("DC" & clickedNode.Name, clickedNode.Name)
        End If
        cmdCancel.Enabled = tvwSelected.Nodes.Item("dc").GetNodeCount(False) > 0
    End Sub
    Private Sub OnFolderPathTextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtFolderPath.TextChanged

        ' Trim makes an all-space path count as empty, which keeps the Add button disabled.
        cmdAddFolder.Enabled = (Len(Trim(txtFolderPath.Text)) <> 0)

    End Sub
    Private Sub OnFolderPathKeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtFolderPath.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        ' Enter in the path box runs the same handler as clicking the Add button.
        If KeyAscii = 13 Then
            OnAddFolderClicked(cmdAddFolder, New System.EventArgs())
        End If
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub
#End Region

End Class
End Namespace
