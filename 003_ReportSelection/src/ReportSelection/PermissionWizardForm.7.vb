Imports ARKWECommon

Namespace ReportSelection
Partial Friend Class PermissionWizardForm
    Inherits System.Windows.Forms.Form

#Region "Code for Wizard Start Reading E-mail Address of Admin"

    ''' <summary>
    ''' Add Accounts List in the ListView
    ''' </summary>
    ''' <param name="strServerName"></param>
    ''' <param name="strDBName"></param>
    ''' <remarks></remarks>
    Public Sub AddDCAllAccountsListToListView(ByRef strServerName As String, ByRef strDBName As String)
        'Fills the list box with all the data in the table tblDCAllAccounts

        On Error Resume Next
        Dim strSQLAllDCAccounts As String = String.Empty

        ' Untyped variables are Object and late-bound, so the ADODB members used below are
        ' resolved only at run time.
        Dim cnAllDCAccounts, rsAllDCAccounts
        cnAllDCAccounts = Nothing
        rsAllDCAccounts = Nothing

        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            ' Server names are matched with a leading double backslash, so the store must hold
            ' them in that form: "SRV01" is looked up as "\\SRV01".
            strSQLAllDCAccounts = "Select [Account Name],[Account Type],[Server Name] from [tblDCAllAccounts] where [Server Name] = " & mGlob.Quotes("\\" & strServerName)
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            strSQLAllDCAccounts = "Select [Account Name],[Account Type],[Server Name] from [" & strDBName & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & "EnumerationtblDCAllAccounts] where [Server Name] = " & mGlob.Quotes("\\" & strServerName)
        End If

        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            cnAllDCAccounts = CreateObject("ADODB.Connection")
            rsAllDCAccounts = CreateObject("ADODB.Recordset")

            'Open the connection to the database
            'And Retrieve the data from the table tblDCAllAccounts in the RecordSet
            If mGlob.OpenConnection(cnAllDCAccounts, strDBName) Then
                ' Forward-only, client-side cursor: rows are read once, in order.
                If mGlob.OpenRecordSet(rsAllDCAccounts, strSQLAllDCAccounts, cnAllDCAccounts, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockBatchOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                    While Not rsAllDCAccounts.EOF
                        ' Cancelling keeps the rows added so far, and the connection is still
                        ' closed below.
                        If _cancelRequested Then Exit While
                        ' Rows whose account name ListItemPresent reports are skipped, so when
                        ' several servers share an account, the Server Name of the first row
                        ' loaded is kept.
                        If Not DomainTreeBuilder.ListItemPresent(lvwSelectedAccounts, rsAllDCAccounts("Account Name").value.ToString()) Then

                            '08-08-2008
                            'Added server name as tag to the account name list item
                            AddAccountItem(lvwSelectedAccounts, rsAllDCAccounts("Account Name").value.ToString(), rsAllDCAccounts("Account Type").Value.ToString(), rsAllDCAccounts("Server Name").value.ToString())
                            ' This picks the new item by assuming it was appended last. That holds
                            ' only while the list view is unsorted; with Sorting on, another row
                            ' would be selected.
                            lvwSelectedAccounts.Items(lvwSelectedAccounts.Items.Count - 1).Selected = True

                        End If
                        ' MoveNext sits outside the duplicate check so skipped rows still advance;
                        ' inside it, the first duplicate would loop forever.
                        rsAllDCAccounts.MoveNext()
                    End While
                End If
            End If

            ' This close runs whether or not the connection or recordset opened.
            mGlob.CloseConnection(cnAllDCAccounts)
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            'Open the connection to the database
            'And Retrieve the data from the table tblDCAllAccounts in the RecordSet
            If mGlob.OpenDBConnectionEx(cnAllDCAccounts, strDBName) Then
                If mGlob.OpenRecordsetEx(cnAllDCAccounts, rsAllDCAccounts, strSQLAllDCAccounts) Then
                    While Not rsAllDCAccounts.EOF
                        If _cancelRequested Then Exit While
                        If Not DomainTreeBuilder.ListItemPresent(lvwSelectedAccounts, rsAllDCAccounts("Account Name").value.ToString()) Then

                            '08-08-2008
                            'Added server name as tag to the account name list item
                            AddAccountItem(lvwSelectedAccounts, rsAllDCAccounts("Account Name").value.ToString(), rsAllDCAccounts("Account Type").Value.ToString(), rsAllDCAccounts("Server Name").value.ToString())
                            lvwSelectedAccounts.Items(lvwSelectedAccounts.Items.Count - 1).Selected = True

                        End If
                        rsAllDCAccounts.MoveNext()
                    End While
                End If

                ' On this path the close runs only when the connection opened.
                mGlob.CloseDBConnectionEx(cnAllDCAccounts)
            End If
        End If
    End Sub

    '08-08-2008
    'Added server name at the end of parameters list and added it as tag to the account name list item
    Private Sub AddAccountItem(ByRef obj As ListView, ByVal strMember As String, ByVal strMemberType As String, ByVal tag As String)
        ''1st parameter object list view other string as recieved from account name tag

        Dim ObjItem As ListViewItem = obj.Items.Add(strMember, strMember, "")

        If ObjItem.SubItems.Count > 1 Then
            ObjItem.SubItems(0).Text = strMemberType
            ObjItem.SubItems(0).Tag = tag
        Else
            ' Subitem 0 is the item's own text, so a new item has one subitem and lands here. The
            ' account type goes in at index 1 as the second column, and the server name is kept on
            ' that subitem's Tag, not on the item.
            Dim objSubItem As New ListViewItem.ListViewSubItem
            objSubItem.Text = strMemberType
            objSubItem.Tag = tag
            ObjItem.SubItems.Insert(1, objSubItem)
        End If
    End Sub

    ''' <summary>
    ''' AddAllWksAccountsListToListView
    ''' </summary>
    ''' <param name="ServerName"></param>
    ''' <param name="strDBName"></param>
    ''' <remarks></remarks>
    Public Sub AddAllWksAccountsListToListView(ByRef ServerName As String, ByRef strDBName As String)
        ' Any failing call or bad row raises nothing; execution carries on at the next statement,
        ' so the caller gets no sign of a failed load.
        On Error Resume Next

        'Fills the list box with all the data in the table tblAllAccounts
        Dim strSQLAllWksAccounts As String
        strSQLAllWksAccounts = String.Empty

        Dim cnAllWksAccounts, rsAllWksAccounts
        cnAllWksAccounts = Nothing
        rsAllWksAccounts = Nothing

        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            strSQLAllWksAccounts = "Select [Account Name],[Account Type],[Server Name] from [tblAllAccounts] where [Server Name]= " & mGlob.Quotes("\\" & ServerName)
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            strSQLAllWksAccounts = "Select [Account Name],[Account Type],[Server Name] from [" & strDBName & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & "EnumerationtblAllAccounts] where [Server Name]= " & mGlob.Quotes("\\" & ServerName)
        End If

        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            cnAllWksAccounts = CreateObject("ADODB.Connection")
            rsAllWksAccounts = CreateObject("ADODB.Recordset")

            'Open the connection to the database
            'And Retrieve the data from the table tblAllAccounts in the RecordSet
            If mGlob.OpenConnection(cnAllWksAccounts, strDBName) Then
                If mGlob.OpenRecordSet(rsAllWksAccounts, strSQLAllWksAccounts, cnAllWksAccounts, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockBatchOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                    While Not rsAllWksAccounts.EOF
                        If _cancelRequested Then Exit While
                        If Not DomainTreeBuilder.ListItemPresent(lvwSelectedAccounts, rsAllWksAccounts("Account Name").value.ToString()) Then

                            '08-08-2008
                            'Added server name as tag to the account name list item
                            AddAccountItem(lvwSelectedAccounts, rsAllWksAccounts("Account Name").value.ToString(), rsAllWksAccounts("Account Type").Value.ToString(), rsAllWksAccounts("Server Name").value.ToString())
                            lvwSelectedAccounts.Items(lvwSelectedAccounts.Items.Count - 1).Selected = True

                        End If
                        rsAllWksAccounts.MoveNext()
                    End While
                End If
            End If
            mGlob.CloseConnection(cnAllWksAccounts)
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            'Open the connection to the database
            'And Retrieve the data from the table tblAllAccounts in the RecordSet
            If mGlob.OpenDBConnectionEx(cnAllWksAccounts, strDBName) Then
                If mGlob.OpenRecordsetEx(cnAllWksAccounts, rsAllWksAccounts, strSQLAllWksAccounts) Then
                    While Not rsAllWksAccounts.EOF
                        If _cancelRequested Then Exit While
                        If Not DomainTreeBuilder.ListItemPresent(lvwSelectedAccounts, rsAllWksAccounts("Account Name").value.ToString()) Then

                            '08-08-2008
                            'Added server name as tag to the account name list item
                            AddAccountItem(lvwSelectedAccounts, rsAllWksAccounts("Account Name").value.ToString(), rsAllWksAccounts("Account Type").Value.ToString(), rsAllWksAccounts("Server Name").value.ToString())
                            lvwSelectedAccounts.Items(lvwSelectedAccounts.Items.Count - 1).Selected = True

                        End If
                        rsAllWksAccounts.MoveNext()
                    End While
                End If

                mGlob.CloseDBConnectionEx(cnAllWksAccounts)
            End If
        End If
    End Sub

    '10-07-2008
    '24.Added 05-18-2008 (To create named dictionaries)
    ''' <summary>
    ''' Added to create named dictionaries
    ''' </summary>
    ''' <param name="trvServers"></param>
    ''' <remarks></remarks>
    Public Sub GetSelectedServers(ByRef trvServers As TreeView)

        Dim nodeCurrent As TreeNode
        Dim arrSharedFolderList() As String = Nothing
        Dim strFolder As String
        strFolder = String.Empty

        Try
            'Clear the dictionaries that hold the required server names
            'During its session

            ProfileMap.Clear()
            ' Both maps are rebuilt on each call, so servers unchecked since the last call drop
            ' out.
            AccountMap.Clear()

            ' Only top-level nodes are listed here. SearchSubNodes walks each whole subtree, the
            ' node itself included, whether or not it is checked.
            For Each nodeCurrent In trvServers.Nodes

                If nodeCurrent.Checked Then

                    '10-07-2008
                    '24.Added 05-18-2008 (To create named dictionaries)
                    AddSelecetedServerstoDictionary(nodeCurrent)
                End If

                'Check if the Node is Child/SubChild
                SearchSubNodes(nodeCurrent)

            Next nodeCurrent

        Catch ex As Exception
            ' One failing node ends the loop; servers after it are not added.
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "GetSelectedServers")
        End Try

    End Sub

    '10-07-2008
    '24.Added 05-18-2008 (To create named dictionaries)
    ''' <summary>
    ''' Added to create named dictionaries
    ''' </summary>
    ''' <param name="CurrentNode"></param>
    ''' <remarks></remarks>
    Public Sub AddSelecetedServerstoDictionary(ByVal CurrentNode As TreeNode)

        Dim strServerName As String = String.Empty
        Dim strServerType As String = String.Empty
        Dim strParentTag As String = String.Empty
        Dim strParent As String = String.Empty

        Try
            'Add Selected Servers to the respective Dictionary

            'Added Scanserver
            strServerType = CurrentNode.Tag

            ' Only nodes whose Tag is "server", in any case, are taken; a missing Tag gives
            ' Nothing and fails the test.
            If String.Equals("server", strServerType, StringComparison.InvariantCultureIgnoreCase) Then
                strServerName = CurrentNode.Text

                'Parent of Servers
                'DC,Workstations

                'check parent
                If CurrentNode.Parent IsNot Nothing Then
                    strParentTag = CurrentNode.Parent.Tag
                    ' The value kept is the grandparent's text, not the DC or WKC group node. For
                    ' Domains > CORP > DC > SRV01 this stores "CORP" under "SRV01". A server with
                    ' a parent but no grandparent throws here and is logged and skipped.
                    strParent = CurrentNode.Parent.Parent.Text

                    'check parent tag
                    If String.Equals(strParentTag, "DC", StringComparison.InvariantCultureIgnoreCase) Then
                        'If dictionary dosent contains server name
                        'Make entry to the dictionary
                        If Not ProfileMap.ContainsKey(strServerName) Then
                            ' Every checked node reaches this method at least twice: once from the
                            ' caller's loop, and again when SearchSubNodes starts on that node.
                            ' The ContainsKey guard keeps Dictionary.Add from throwing on the
                            ' repeat, and the first parent text stored wins.
                            ProfileMap.Add(strServerName, strParent)
                        End If

                    ElseIf String.Equals(strParentTag, "WKC", StringComparison.InvariantCultureIgnoreCase) Then
                        'If dictionary dosent contains server name
                        'Make entry to the dictionary
                        If Not AccountMap.ContainsKey(strServerName) Then
                            AccountMap.Add(strServerName, strParent)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "AddSelecetedSeverstoDictionary")
        End Try

    End Sub

    '10-07-2008
    '24.Added 05-18-2008 (To create named dictionaries)
    ''' <summary>
    ''' search node & sub nodes
    ''' </summary>
    ''' <param name="PresentNode"></param>
    ''' <remarks></remarks>
    Public Sub SearchSubNodes(ByRef PresentNode As TreeNode)
        Dim CurrentNode As TreeNode

        Try
            'Check if the node is selected
            If PresentNode.Checked Then
                AddSelecetedServerstoDictionary(PresentNode)
            End If

            'Check if the current Node has any child
            If PresentNode.Nodes.Count > 0 Then
                For Each CurrentNode In PresentNode.Nodes
                    If CurrentNode.Checked Then
                        'ADD Server To List
                        AddSelecetedServerstoDictionary(CurrentNode)
                    End If
                    Call SearchSubNodes(CurrentNode)
                Next
            End If

        Catch ex As Exception
            ' An error in one subtree is logged and stops the walk of its remaining siblings at
            ' this level.
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "SearchSubNodes")
        End Try
    End Sub

    ''' <summary>
    ''' Checks whether any node of the tree is checked
    ''' </summary>
    ''' <param name="trv"></param>
    ''' <remarks></remarks>
    Private Function HasCheckedNodes(ByRef trv As System.Windows.Forms.TreeView) As Boolean
        Dim nd As TreeNode
        Dim blnServerChecked As Boolean = False
        For Each nd In trv.Nodes
            If nd.Checked Then
                blnServerChecked = True : Exit For
            End If
            FindCheckedNode(nd, blnServerChecked)
            If blnServerChecked Then Exit For
        Next
        ' False when the tree has no nodes or none is checked.
        HasCheckedNodes = blnServerChecked
    End Function

    ''' <summary>
    ''' Searches the node and its sub nodes for a checked node
    ''' </summary>
    ''' <param name="trvNode"></param>
    ''' <param name="blnServerChecked"></param>
    ''' <remarks></remarks>
    Private Sub FindCheckedNode(ByVal trvNode As TreeNode, ByRef blnServerChecked As Boolean)
        Dim nd As TreeNode
        ' A checked node ends the search; one hit is enough, so its children are not looked at.
        If trvNode.Checked Then
            blnServerChecked = True
        Else
            For Each nd In trvNode.Nodes
                FindCheckedNode(nd, blnServerChecked)
                If blnServerChecked Then Exit For
            Next
        End If
    End Sub


    ''' <summary>
    ''' Collect selected shared folders into collection FolderSelections
    ''' </summary>
    ''' <param name="trvShareFolder"></param>
    ''' <param name="blnIsCanelled"></param>
    ''' <param name="blnCollect"></param>
    ''' <remarks></remarks>
    Public Sub CollectSelectedShares(ByRef trvShareFolder As TreeView, ByVal blnIsCanelled As Boolean, ByVal blnCollect As Boolean)

        Dim tmpNode As System.Windows.Forms.TreeNode
        Dim strTmpScanServer As String = String.Empty
        Dim strShare As String = String.Empty
        Dim objSharedFolderInfo As SharedFolderInfo
        Dim strTmpServerName As String = ""
        Dim blnIncludeSubFolders As Boolean = False
        Dim intSubFolderLevel As Integer = 0

        Try
            For Each tmpNode In trvShareFolder.Nodes
                'Add folders selected, so that an entry can be made in the  bounded textbox
                If (Not tmpNode Is Nothing) And tmpNode.ImageKey = "checked1" And Not (tmpNode.Tag = "server" Or tmpNode.Tag = "scanserver") Then
                    '-The root node is having a blank string as a tag This node must be avoided,hence
                    'the empty tag check is used .
                    strShare = CStr(tmpNode.Tag)
                    ' Nodes reach here only when their ImageKey is "checked1"; the tree marks
                    ' selection by image, not by the Checked state.
                    If blnCollect = True Then
                        If Not (String.IsNullOrEmpty(strShare)) Then
                            If strShare = "#SHARE#" Then 'Shares carry the #SHARE# tag
                                objSharedFolderInfo = New SharedFolderInfo
                                objSharedFolderInfo.SharedFolderName = tmpNode.Text
                                blnIncludeSubFolders = objSharedFolderInfo.IncludeSubFolders
                                intSubFolderLevel = objSharedFolderInfo.SubFolderLevel
                                ' Keys are the lower-cased share name, so "Data" and "DATA" on
                                ' different servers both key "data" and collapse into the first
                                ' entry found. Contains is checked first because Add with an
                                ' existing key throws.
                                If Not FolderSelections.Contains(LCase(tmpNode.Text)) Then
                                    FolderSelections.Add(objSharedFolderInfo, LCase(tmpNode.Text))
                                End If
                                objSharedFolderInfo = Nothing
                            End If
                        End If
                    End If
                End If

                ' This branch runs whatever blnCollect is, so list items are added even when
                ' collection is off, unless blnIsCanelled is set.
                If tmpNode.ImageKey = "checked1" And Not (tmpNode.Tag = "server" Or tmpNode.Tag = "scanserver") Then
                    strTmpScanServer = CStr(tmpNode.Tag)
                    'If Generic Share is selected, then insert the ShareDIrectory path for the Entry
                    'into the respective Serve Folder mapping
                    If Not blnIsCanelled Then
                        If Not (String.IsNullOrEmpty(strTmpScanServer)) Then
                            ' Only tags starting with the marker string are taken as a generic
                            ' share; the text after the marker is trimmed into strShare.
                            If strTmpScanServer.StartsWith("*$^&@") Then
                                strShare = strTmpScanServer.Replace("*$^&@", "").Trim()
                                ' The owner name depends on the tree shape above the share. Under
                                ' a DC or WKC group (Domains > CORP > DC > SRV01 > Data) it is the
                                ' node above the group, "CORP", the same text that ProfileMap or
                                ' AccountMap stores for the server. Directly under Domains
                                ' (Domains > CORP > Data) it is the parent, "CORP". Otherwise it
                                ' is the grandparent. A node with fewer ancestors than a branch
                                ' reads throws, and the catch ends the whole loop.
                                If tmpNode.Parent.Parent.Tag = "WKC" Or tmpNode.Parent.Parent.Tag = "DC" Then
                                    AddSharedFolderItem(lvwFolders, tmpNode.Text, tmpNode.Parent.Parent.Parent.Text)
                                Else
                                    If tmpNode.Parent.Parent.Text = "Domains" Then
                                        'If Generic Share is selected, insert current scan server name in that case
                                        AddSharedFolderItem(lvwFolders, tmpNode.Text, tmpNode.Parent.Text)
                                    Else
                                        AddSharedFolderItem(lvwFolders, tmpNode.Text, tmpNode.Parent.Parent.Text)
                                    End If
                                End If
                            End If
                        End If
                    End If

                End If

                ' Every top-level node's subtree is searched, selected or not.
                Call SearchSharesSubNodes(tmpNode, blnIsCanelled, blnCollect)
            Next tmpNode

        Catch ex As Exception
            ' An error ends collection for all remaining top-level nodes; entries added before it
            ' stay.
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "CollectSelectedShares")
        End Try

    End Sub

#End Region

End Class
End Namespace
