' Collects the servers checked in ReportTreeView into the SelectedDC and SelectedWk dictionaries,
' keyed by server name with the domain node's text as the value. When the status updater raises
' ProcessStart with "AddAllDCAccounts", each key in those dictionaries is used to query its
' accounts from an ADODB database or SQL Server (chosen by BackEndDatabase). Each account not
' already in lvwSelectedAccounts is appended and selected. GetSelectedServers has to run before
' that event, because the loaders read only the dictionaries and never the tree. Most methods
' catch errors and pass them to WriteToLog instead of raising them.
Imports Pelvera.Windows.Application.UI

Imports ARKWECommon.ADConnectionManager
Imports ARKWECommon.mGlob

Namespace ReportSelection
Partial Class PowerExportForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds both selections from ReportTreeView, not from the trvServers argument. A checked
    ''' top-level node is offered twice, here and again on entry to SearchSubNodes, and the
    ''' ContainsKey guards in AddSelecetedServerstoDictionary make the repeat harmless.
    ''' </summary>
    Public Sub GetSelectedServers(ByRef trvServers As TreeView)
        Dim svrTreeNode As TreeNode
        Dim strMessage As String()
        strMessage = Nothing

        Dim strServerType As String = String.Empty

        Try
            ' Clearing first makes servers that have been unchecked since the last call drop out
            ' of the selection.
            SelectedDC.Clear()
            SelectedWk.Clear()

            For Each svrTreeNode In ReportTreeView.Nodes
                If svrTreeNode.Checked = True Then
                    AddSelecetedServerstoDictionary(svrTreeNode)
                End If
                SearchSubNodes(svrTreeNode)
            Next

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "GetSelectedServers")
        End Try
    End Sub

    ''' <summary>
    ''' Only nodes whose Tag is "server" count; a Nothing tag becomes an empty string through CStr
    ''' and is ignored. The parent's tag chooses the dictionary and the grandparent's text is the
    ''' value. For example, a server node "SRV1" under a "DC" node under "CORP" adds SRV1 -&gt; CORP
    ''' to SelectedDC.
    ''' </summary>
    Public Sub AddSelecetedServerstoDictionary(ByVal CurrentNode As TreeNode)
        Dim strServerName, strDomainName As String
        Dim strParentType As String = String.Empty
        Dim strType As String = String.Empty
        strServerName = String.Empty
        strDomainName = String.Empty

        Try
            strType = CStr(CurrentNode.Tag)
            If String.Equals("server", strType, StringComparison.InvariantCultureIgnoreCase) = True Then
                strServerName = CurrentNode.Text
                If CurrentNode.Parent IsNot Nothing Then
                    strParentType = CStr(CurrentNode.Parent.Tag)
                    ' A server node whose parent is a root node has no grandparent, so this line
                    ' throws and the Catch logs and skips it.
                    strDomainName = CurrentNode.Parent.Parent.Text
                    If String.Equals(strParentType, "DC", StringComparison.InvariantCultureIgnoreCase) = True Then
                        ' Keys are server names alone, so the first domain recorded for a name is
                        ' kept and later ones are dropped.
                        If SelectedDC.ContainsKey(strServerName) = False Then
                            SelectedDC.Add(strServerName, strDomainName)
                        End If
                    ElseIf String.Equals(strParentType, "WKC", StringComparison.InvariantCultureIgnoreCase) = True Then
                        If SelectedWk.ContainsKey(strServerName) = False Then
                            SelectedWk.Add(strServerName, strDomainName)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "AddSelecetedSeverstoDictionary")
        End Try
    End Sub

    Public Sub SearchSubNodes(ByRef PresentNode As TreeNode)
        Dim trvNode As TreeNode
        Try
            If PresentNode.Checked Then
                AddSelecetedServerstoDictionary(PresentNode)
            End If
            If PresentNode.Nodes.Count > 0 Then
                For Each trvNode In PresentNode.Nodes
                    If trvNode.Checked = True Then
                        AddSelecetedServerstoDictionary(trvNode)
                    End If
                    SearchSubNodes(trvNode)
                Next
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "SearchSubNodes")
        End Try
    End Sub

    Public Sub AddAllItems()
        Try

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "AddAllItems")
        End Try
    End Sub

    Private Sub OnStatusUpdaterProcessStart(ByVal sender As Object, ByVal e As Pelvera.Windows.Application.UI.ProcessStartEventArgs) Handles objStatusUpdater.ProcessStart
        ' The work runs with a marquee bar and no cancel option, since the loaders report no
        ' progress count.
        objStatusUpdater.CanCancel = False
        objStatusUpdater.MarqueeStyle = True

        Try

            Dim strProcessName As String = e.ProcessName
            ' Any process name other than these two falls through and does nothing.
            Select Case strProcessName
                Case "AddItems"
                    AddAllItems()
                Case "AddAllDCAccounts"
                    For Each x As String In SelectedDC.Keys
                        ' IIf evaluates both of its arguments, so DbName and SingleSQLDbName are
                        ' both called on every iteration, and only one result is used.
                        AddDCAllAccountsListToListView(x, CStr(IIf(BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator"))))
                    Next

                    For Each y As String In SelectedWk.Keys
                        AddAllWksAccountsListToListView(y, CStr(IIf(BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator"))))
                    Next
            End Select

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "objStatusUpdater_ProcessStart")
        End Try
    End Sub

    ''' <summary>
    ''' Appends each source item whose text is not yet in the destination. An item created by
    ''' Items.Add starts with one subitem, so the Else branch normally runs and copies the source's
    ''' second column, text and Tag, into index 1.
    ''' </summary>
    Private Sub CopyNewAccountItems(ByRef DesktopListView As ListView, ByRef DestinationListView As ListView)
        Dim ChildDNSItems As New ListViewItem()
        Dim strServerName As String = String.Empty
        Dim strServerType As String = String.Empty

        Try
            For Each liDesktopListView As ListViewItem In DesktopListView.Items
                If DomainTreeBuilder.ListItemPresent(DestinationListView, liDesktopListView.Text) = False Then
                    ChildDNSItems = DestinationListView.Items.Add(liDesktopListView.Text, liDesktopListView.Text, "")
                    If ChildDNSItems.SubItems.Count > 2 Then
                        ' The source items need at least two subitems. If one has fewer, the line
                        ' throws, the Catch logs it and the remaining items are not copied.
                        strServerName = liDesktopListView.SubItems(1).Text
                        strServerType = CStr(liDesktopListView.SubItems(1).Tag)
                        ChildDNSItems.SubItems.Item(0).Text = strServerName
                        ChildDNSItems.SubItems.Item(0).Tag = strServerType
                    Else
                        Dim cItems As New ListViewItem.ListViewSubItem
                        strServerName = liDesktopListView.SubItems(1).Text
                        cItems.Text = strServerName
                        cItems.Tag = liDesktopListView.SubItems(1).Tag
                        ChildDNSItems.SubItems.Insert(1, cItems)
                    End If
                End If
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "AllSelectedEnumAccounts")
        End Try
    End Sub

    ''' <summary>
    ''' Fetches rows whose [Server Name] equals "\\" plus the name passed in; "SRV1" matches \\SRV1.
    ''' A BackEndDatabase of 0 reads tblDCAllAccounts, and 1 reads the EnumerationtblDCAllAccounts
    ''' table with its GetSQLTablesName prefix inside strDBName. Any other value leaves the query
    ''' empty and skips both branches.
    ''' </summary>
    Public Sub AddDCAllAccountsListToListView(ByRef strServerName As String, ByRef strDBName As String)
        ' With Resume Next, a failed open or field read does not reach the event handler's Catch;
        ' execution just moves on to the next statement.
        On Error Resume Next

        Dim objDBCon As Object
        Dim objRs As Object
        Dim strQuery As String = String.Empty
        objDBCon = Nothing
        objRs = Nothing

        If BackEndDatabase = 0 Then
            strQuery = "Select [Account Name],[Account Type],[Server Name] from [tblDCAllAccounts] where [Server Name] = " & mGlob.Quotes("\\" & strServerName)
        ElseIf BackEndDatabase = 1 Then
            strQuery = "Select [Account Name],[Account Type],[Server Name] from [" & strDBName & "].dbo.[" & GetSQLTablesName() & "EnumerationtblDCAllAccounts] where [Server Name] = " & mGlob.Quotes("\\" & strServerName)
        End If

        If BackEndDatabase = 0 Then
            objDBCon = CreateObject("ADODB.Connection")
            objRs = CreateObject("ADODB.Recordset")
            If OpenConnection(objDBCon, strDBName) = True Then
                If OpenRecordSet(objRs, strQuery, objDBCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockBatchOptimistic, CursorLocationEnum.adUseClient) = True Then
                    ' The loop stops early once _hasCustomSettings is true. Accounts already
                    ' listed by name are skipped.
                    While (Not objRs.EOF)
                        If _hasCustomSettings Then
                            Exit While
                        End If
                        If DomainTreeBuilder.ListItemPresent(lvwSelectedAccounts, objRs("Account Name").value.ToString()) = False Then
                            AddAccountItem(lvwSelectedAccounts, objRs("Account Name").value.ToString(), objRs("Account Type").value.ToString(), objRs("Server Name").value.ToString())
                            ' Count - 1 addresses the item just added, which relies on Items.Add
                            ' putting it last.
                            lvwSelectedAccounts.Items(lvwSelectedAccounts.Items.Count - 1).Selected = True
                        End If
                        objRs.MoveNext()
                    End While
                End If
            End If
            ' Runs whether or not the connection opened.
            CloseConnection(objDBCon)

        ElseIf BackEndDatabase = 1 Then
            If mGlob.OpenDBConnectionEx(objDBCon, strDBName) = True Then
                If OpenRecordsetEx(objDBCon, objRs, strQuery) = True Then
                    While (Not objRs.EOF)
                        If _hasCustomSettings Then
                            Exit While
                        End If
                        If DomainTreeBuilder.ListItemPresent(lvwSelectedAccounts, objRs("Account Name").value.ToString()) = False Then
                            AddAccountItem(lvwSelectedAccounts, objRs("Account Name").value.ToString(), objRs("Account Type").value.ToString(), objRs("Server Name").value.ToString())
                            lvwSelectedAccounts.Items(lvwSelectedAccounts.Items.Count - 1).Selected = True
                        End If
                        objRs.MoveNext()
                    End While
                End If
                ' Here the close happens only inside the branch where the open succeeded.
                mGlob.CloseDBConnectionEx(objDBCon)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Key and text are both the account name. The second column holds the account type, and that
    ''' subitem's Tag carries the server name. A new item has one subitem, so the Else branch is the
    ''' one that runs.
    ''' </summary>
    Private Sub AddAccountItem(ByRef DestinationListView As ListView, ByVal StrAccountName As String, ByVal StrAccountType As String, ByVal StrServerName As String)
        Dim ChildDNSItems As ListViewItem
        ChildDNSItems = DestinationListView.Items.Add(StrAccountName, StrAccountName, "")
        If ChildDNSItems.SubItems.Count > 1 Then
            ChildDNSItems.SubItems(0).Text = StrAccountType
            ChildDNSItems.SubItems(0).Tag = StrServerName
        Else
            Dim cItems As New ListViewItem.ListViewSubItem
            cItems.Text = StrAccountType
            cItems.Tag = StrServerName
            ChildDNSItems.SubItems.Insert(1, cItems)
        End If
    End Sub

    ''' <summary>
    ''' Same flow as AddDCAllAccountsListToListView, reading tblAllAccounts or the
    ''' EnumerationtblAllAccounts table for the selections in SelectedWk.
    ''' </summary>
    Public Sub AddAllWksAccountsListToListView(ByRef ServerName As String, ByRef strDBName As String)
        On Error Resume Next
        Dim objDBCon As Object
        Dim objRs As Object
        Dim strQuery As String = String.Empty
        objDBCon = Nothing
        objRs = Nothing

        If BackEndDatabase = 0 Then
            strQuery = "Select [Account Name],[Account Type],[Server Name] from [tblAllAccounts] where [Server Name]= " & mGlob.Quotes("\\" & ServerName)
        ElseIf BackEndDatabase = 1 Then
            strQuery = "Select [Account Name],[Account Type],[Server Name] from [" & strDBName & "].dbo.[" & GetSQLTablesName() & "EnumerationtblAllAccounts] where [Server Name]= " & mGlob.Quotes("\\" & ServerName)
        End If

        If BackEndDatabase = 0 Then
            objDBCon = CreateObject("ADODB.Connection")
            objRs = CreateObject("ADODB.Recordset")
            If OpenConnection(objDBCon, strDBName) = True Then
                If OpenRecordSet(objRs, strQuery, objDBCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockBatchOptimistic, CursorLocationEnum.adUseClient) = True Then
                    While (Not objRs.EOF)
                        If _hasCustomSettings Then
                            Exit While
                        End If
                        If DomainTreeBuilder.ListItemPresent(lvwSelectedAccounts, objRs("Account Name").value.ToString()) = False Then
                            AddAccountItem(lvwSelectedAccounts, objRs("Account Name").value.ToString(), objRs("Account Type").value.ToString(), objRs("Server Name").value.ToString())
                            lvwSelectedAccounts.Items(lvwSelectedAccounts.Items.Count - 1).Selected = True
                        End If
                        objRs.MoveNext()
                    End While
                End If
            End If
            CloseConnection(objDBCon)
        ElseIf BackEndDatabase = 1 Then
            If mGlob.OpenDBConnectionEx(objDBCon, strDBName) = True Then
                If OpenRecordsetEx(objDBCon, objRs, strQuery) = True Then
                    While (Not objRs.EOF)
                        If _hasCustomSettings Then
                            Exit While
                        End If
                        If DomainTreeBuilder.ListItemPresent(lvwSelectedAccounts, objRs("Account Name").value.ToString()) = False Then
                            AddAccountItem(lvwSelectedAccounts, objRs("Account Name").value.ToString(), objRs("Account Type").value.ToString(), objRs("Server Name").value.ToString())
                            lvwSelectedAccounts.Items(lvwSelectedAccounts.Items.Count - 1).Selected = True
                        End If
                        objRs.MoveNext()
                    End While
                End If
                mGlob.CloseDBConnectionEx(objDBCon)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True as soon as any node at any depth is checked, and False for an empty or fully
    ''' unchecked tree. bIsChild goes in ByRef so that the recursion can set it.
    ''' </summary>
    Private Function AnyNodeChecked(ByRef trvServers As TreeView) As Boolean
        Dim objNode As TreeNode
        Dim bIsChild As Boolean = False
        For Each objNode In trvServers.Nodes
            If objNode.Checked Then
                bIsChild = True
                Exit For
            End If
            SetCheckedFlag(objNode, bIsChild)
            If bIsChild Then
                Exit For
            End If
        Next
        AnyNodeChecked = bIsChild
    End Function

    ''' <summary>
    ''' Depth-first search that stops at the first checked node. It only ever sets IsChild to True
    ''' and never resets it, so the caller must pass in False.
    ''' </summary>
    Private Sub SetCheckedFlag(ByVal ParentNode As TreeNode, ByRef IsChild As Boolean)
        Dim ChildNode As TreeNode
        If ParentNode.Checked Then
            IsChild = True
            Exit Sub
        End If
        For Each ChildNode In ParentNode.Nodes
            SetCheckedFlag(ChildNode, IsChild)
            ' Stopping here keeps later siblings from being visited once a match is found.
            If IsChild Then
                Exit Sub
            End If
        Next
    End Sub


End Class
End Namespace
