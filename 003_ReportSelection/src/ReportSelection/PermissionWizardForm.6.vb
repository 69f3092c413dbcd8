' Lets the user build the list of accounts and servers for a permission report, then stores and
' reloads those choices. Accounts reach lvwSelectedAccounts from typed input, from a saved profile
' dictionary or from another list view, and each path checks DomainTreeBuilder.ListItemPresent
' first so no name is added twice. Checked computer nodes are gathered by a recursive tree walk
' into a dictionary that maps each server to its parent node's text. Shared-folder rows are
' written to the database through mGlob's ADO helpers. The status updater's start event dispatches
' long jobs by process name, and its cancel event sets a flag.
Imports ARKWECommon
Imports Pelvera.Windows.Application.UI
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6.Support
Namespace ReportSelection
Partial Friend Class PermissionWizardForm
    Inherits System.Windows.Forms.Form
    'Changes For - Manual Loading
    'Changes For - Manual Loading
    'Changes For Status updater

    Private Sub AddTypedAccount(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles PrintButton.Click

        ' blnValidAccount stays False when the trimmed input is empty, so an empty box falls
        ' through to the invalid-format message.
        Dim blnValidAccount As Boolean
        Dim strSelAccName As String
        Dim strAccountName As String = String.Empty


        '//AddItems to listview
        strSelAccName = Trim(SearchTextBox.Text)
        If Not String.IsNullOrEmpty(strSelAccName) Then
            blnValidAccount = DomainTreeBuilder.IsValidAccountNameForPermissionReport(strSelAccName)

        End If
        If blnValidAccount Then
            ' The duplicate check runs before adding; the item key is the lowercased name and the
            ' displayed text keeps the original case.
            If DomainTreeBuilder.ListItemPresent(lvwSelectedAccounts, strSelAccName) = False Then
                lvwSelectedAccounts.Items.Add(LCase(strSelAccName), strSelAccName, "")
                ' The box is cleared only after a successful add, so a rejected entry stays in
                ' place for correction.
                SearchTextBox.Text = String.Empty
            Else
                MessageBox.Show(mGlob.Quotes(strSelAccName) & " already exists in the list.", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Else
            MessageBox.Show("Enter a valid account name in Domain Name\Account Name format.", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

        ' Whatever happened above, the first item is reselected and the remove button follows
        ' whether the list has any items.
        If lvwSelectedAccounts.Items.Count > 0 Then
            cmdRemoveAccntFromList.Enabled = True
            lvwSelectedAccounts.Items(0).Selected = True
        Else
            cmdRemoveAccntFromList.Enabled = False
        End If
        ' Focus only goes back when the box is enabled, because WinForms does not focus a disabled
        ' control.
        If SearchTextBox.Enabled = True Then SearchTextBox.Focus()
        'Code Change For Enable Disable Browsing Buttons And Filter
        UpdateRemoveButtonStates()
        'Code End For Enable Disable Browsing Buttons And Filter

        If lvwSelectedAccounts.Items.Count > 0 Then
            ' cmdCancel is enabled exactly when at least one account has been selected.
            cmdCancel.Enabled = True
        Else
            cmdCancel.Enabled = False
        End If

    End Sub
    Private Sub ShowAccountInputTooltip(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles HelpButton.Click

        Dim strBody As String
        Dim objWindow As System.Windows.Forms.IWin32Window
        Dim strTitle As String
        Dim objIcon As System.Windows.Forms.ToolTipIcon

        ' The help text gives one accepted format for each account kind: builtin, domain,
        ' well-known SID and local.
        strBody = "Enter user or group account names for which you" & vbCrLf & "would like to view permissions on files/folders. " & vbCrLf & vbCrLf & _
        "Example. " & vbCrLf & _
        "For Builtin account, BUILTIN\Administrators" & vbCrLf & _
        "For domain account, <Domain Name>\<Account Name>" & vbCrLf & _
        "For WellKnown SID, <Account Name>" & vbCrLf & _
        "For Local account, <Server Name>\<Account Name>"

        objWindow = SearchTextBox
        strTitle = "Specify User/Group Accounts"
        objIcon = ToolTipIcon.Info

        ' ShowBalloonTip takes the window ByRef, so the value it hands back is copied into
        ' SearchTextBox after each call.
        ShowBalloonTip(strBody, objWindow, strTitle, objIcon)
        SearchTextBox = objWindow

        objWindow = SearchTextBox
        objIcon = ToolTipIcon.Info

        ' The same balloon is shown a second time with the same text, title and icon on the same
        ' text box.
        ShowBalloonTip(strBody, objWindow, strTitle, objIcon)
        SearchTextBox = objWindow
    End Sub
    ''' <summary>
    ''' FolderToolTip is set up again on every call, as a balloon with AliceBlue background and the
    ''' given title and icon, then shown on objWindow for 10000 ms.
    ''' </summary>
    Private Sub ShowBalloonTip(ByVal strBody As String, ByRef objWindow As System.Windows.Forms.IWin32Window, Optional ByVal strTitle As String = "", Optional ByRef objIcon As System.Windows.Forms.ToolTipIcon = ToolTipIcon.None)
        With FolderToolTip
            .ToolTipTitle = strTitle
            .ToolTipIcon = objIcon
            .ShowAlways = False
            .IsBalloon = True
            .BackColor = Color.AliceBlue
            .Show(strBody, objWindow, 10000)
        End With
    End Sub
    ''' <summary>
    ''' Any mouse press on the form clears every tip on FolderToolTip, so a balloon closes before
    ''' its 10-second timeout.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)

        FolderToolTip.RemoveAll()

    End Sub
    Private Sub AccountInputKeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles SearchTextBox.KeyDown


        ' Key value 13 is Enter; pressing it adds the typed account through the same handler as
        ' the button.
        If eventArgs.KeyValue = 13 Then
            AddTypedAccount(PrintButton, New System.EventArgs())
        End If

    End Sub
    ''' <summary>
    ''' Clicking inside the account box also removes any open balloon, matching the form-level
    ''' OnMouseDown override.
    ''' </summary>
    Private Sub ClearTooltipsOnMouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles SearchTextBox.MouseDown

        FolderToolTip.RemoveAll()

    End Sub
    Private Sub CreateProfileClick(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles ClearButton.Click
        Try

            ' Exceptions from profile creation are logged here.
            DomainTreeBuilder.CreateAccountProfile(Me.ReportCombo)

        Catch ex As Exception
            ' Inside a Catch, VB fills Err.Number and Err.Description from the caught exception,
            ' so these log calls record that exception.
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "cmdCreateAccountProf_Click")
        End Try

    End Sub
    Private Sub UpdateCancelButtonState(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles ReportCombo.SelectedIndexChanged

        ' The rule applies only when AllAccountsRadio is checked and the combo has items;
        ' otherwise cmdCancel keeps its state.
        If Me.AllAccountsRadio.Checked Then
            If Me.ReportCombo.Items.Count > 0 Then
                ' Both combos need a selection; the report combo must not be on the "--Select a
                ' Profile--" placeholder and the saved-profile combo text must not be empty.
                If (Me.ReportCombo.SelectedItem IsNot Nothing AndAlso Me.SavedProfilesComboBox.SelectedItem IsNot Nothing) AndAlso ((Me.ReportCombo.SelectedItem.ToString <> "--Select a Profile--") AndAlso (Me.SavedProfilesComboBox.SelectedItem.ToString <> "")) Then
                    Me.cmdCancel.Enabled = True
                Else
                    Me.cmdCancel.Enabled = False
                End If
            End If
        End If
    End Sub
    Private Sub EditProfileClick(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles EditProfileButton.Click

        Dim strSelectedProfile As String = String.Empty
        Dim strServerName As String = String.Empty
        Try

            If Me.ReportCombo.Items.Count > 0 Then
                If Me.ReportCombo.SelectedIndex >= 0 Then
                    ' An entry whose item data is -1 is never passed to EditAccountProfile;
                    ' otherwise the visible text of the selected entry is used as the profile
                    ' name.
                    If VB6.GetItemData(Me.ReportCombo, Me.ReportCombo.SelectedIndex) <> -1 Then
                        strSelectedProfile = VB6.GetItemString(Me.ReportCombo, Me.ReportCombo.SelectedIndex)
                        DomainTreeBuilder.EditAccountProfile(strSelectedProfile)
                    End If
                End If
            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "cmdEditAccountProf_Click")
        End Try

    End Sub
    ''' <summary>
    ''' Each dictionary key is an account name; its list gives the second column text at index 0 and
    ''' that subitem's Tag at index 1. Extra list entries are ignored.
    ''' </summary>
    Public Sub AddAccountsFromProfile(ByRef objListView As ListView, ByVal dctUserAccounts As Generic.Dictionary(Of String, Generic.List(Of String)))
        Try
            If dctUserAccounts.Keys.Count > 0 Then
                Dim strAccountName As String
                Dim objListItem As ListViewItem
                Dim objprimarySmtpAddresses As Generic.List(Of String)
                For Each strAccountName In dctUserAccounts.Keys
                    ' TryGetValue replaces this new list with the stored one; the new list is only
                    ' what remains if the key has no value.
                    objprimarySmtpAddresses = New Generic.List(Of String)
                    dctUserAccounts.TryGetValue(strAccountName, objprimarySmtpAddresses)
                    ' Accounts already in the list view are skipped, so loading a profile twice
                    ' adds nothing new.
                    If DomainTreeBuilder.ListItemPresent(objListView, strAccountName) = False Then

                        objListItem = objListView.Items.Add(strAccountName, strAccountName, "")

                        ' An item made by Items.Add with only a text has one subitem, its own
                        ' text, so new items take the Else branch and get a second column
                        ' inserted.
                        If objListItem.SubItems.Count > 1 Then

                            If objprimarySmtpAddresses.Count > 0 Then
                                objListItem.SubItems(0).Text = objprimarySmtpAddresses.Item(0).ToString
                                If objprimarySmtpAddresses.Count >= 2 Then
                                    objListItem.SubItems(0).Tag = objprimarySmtpAddresses.Item(1).ToString
                                End If

                            End If
                        Else
                            Dim objListSubItem As New ListViewItem.ListViewSubItem
                            If objprimarySmtpAddresses.Count > 0 Then
                                objListSubItem.Text = objprimarySmtpAddresses.Item(0).ToString
                                If objprimarySmtpAddresses.Count >= 2 Then
                                    objListSubItem.Tag = objprimarySmtpAddresses.Item(1).ToString
                                End If
                            End If

                            objListItem.SubItems.Insert(1, objListSubItem)
                        End If

                    End If
                Next
            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "AddAccountFromProfile")
        End Try

    End Sub
    ''' <summary>
    ''' Writes one row per shared-folder list item for lngReportID into BRtblSharedFoldersList, with
    ''' settings from objMyCollection looked up by the item's text.
    ''' </summary>
    Private Sub SaveSharedFoldersToDatabase(ByRef objListView As ListView, ByRef lngReportID As String, ByRef objMyCollection As Collection, ByRef strFilePath As String)
        ' With On Error Resume Next, each failing statement is skipped; the loop depends on this
        ' to spot items missing from the collection.
        On Error Resume Next
        Dim lngCounter As Short
        Dim objAdodbConnection As Object = Nothing
        Dim objSharedFolderInfo As SharedFolderInfo
        Dim objAdodbRecordSet As Object = Nothing
        Dim strDomainName As String = String.Empty
        Dim strServerName As String
        Dim strSelFilePath As String = String.Empty

        ' ZapSQLTable runs on the same table with a ReportID filter before any rows are added; the
        ' table name gets ADConnectionManager's prefix.
        DomainTreeBuilder.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "BRtblSharedFoldersList]", strFilePath, "[ReportID] = " & mGlob.Quotes(lngReportID))
        If (mGlob.OpenDBConnectionEx(objAdodbConnection, strFilePath) = True) Then
            ' The condition 1=2 matches no rows, giving an empty recordset that carries the
            ' table's columns for AddNew.
            If (mGlob.OpenRecordsetEx(objAdodbConnection, objAdodbRecordSet, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "BRtblSharedFoldersList] where 1=2")) Then

                For lngCounter = 0 To (objListView.Items.Count - 1)

                    ' Err is reset before each lookup so the check below reflects only this item's
                    ' collection access.
                    Err.Clear()
                    objSharedFolderInfo = objMyCollection(objListView.Items(lngCounter).Text)
                    ' A text with no entry in the collection raises an error on lookup, so that
                    ' item gets no row.
                    If Err.Number = 0 Then
                        objAdodbRecordSet.AddNew()
                        ' The server name runs from the third character to the next backslash; for
                        ' "\\SRV01\Share" InStr returns 8, giving Mid(text, 3, 5) = "SRV01".
                        strServerName = Mid(objListView.Items(lngCounter).Text, 3, InStr(3, objListView.Items(lngCounter).Text, "\") - 3)
                        strDomainName = CType(objListView.Items(lngCounter).Tag, String)
                        ' The item's Tag holds the domain with a "*$^&@" marker, which is removed
                        ' before saving.
                        strDomainName = strDomainName.Replace("*$^&@", "")
                        objAdodbRecordSet("Server Name") = strServerName
                        objAdodbRecordSet("Folder Path") = objListView.Items(lngCounter).Text
                        objAdodbRecordSet("Include subFolders") = objSharedFolderInfo.IncludeSubFolders
                        objAdodbRecordSet("Folder Level") = objSharedFolderInfo.SubFolderLevel
                        objAdodbRecordSet("ReportID") = lngReportID
                        objAdodbRecordSet("DomainName") = strDomainName
                        objAdodbRecordSet.Update()
                    End If
                Next lngCounter
                mGlob.CloseRecordsetEx(objAdodbRecordSet)
            End If
            mGlob.CloseDBConnectionEx(objAdodbConnection)
        End If
    End Sub
    Private Sub NoOpClickHandler(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
    End Sub
    Private Sub NoOpPaintHandler(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.PaintEventArgs) Handles frUserListServerSelection.Paint
    End Sub
    Private Sub AddDomainsClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles BackButton.Click

        Try
            If (ARKWECommon.ADConnectionManager.EnumerateDomainsInForest()) Then
                DomainTreeBuilder.FillTreeWithDomains(Me.tvwUserListServers, False, False, "computers", False)
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "cmdAddDomain_Click")
        End Try
    End Sub
    Private Sub AddDomainsToolClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ToolbarButton.Click

        Try

            Dim strBindingServer As String = ""
            Dim blnBindingFlag As Boolean

            ARKWECommon.ADConnectionManager.GetBindingOptions(strBindingServer, blnBindingFlag, Nothing)
            DomainTreeBuilder.FillTreeWithDomains(Me.tvwUserListServers, False, False, "computers", True)
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "tsAdd_Click")
        End Try

    End Sub
    Private Sub NoOpToolbarPaintHandler(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.PaintEventArgs) Handles frFolders.Paint
    End Sub

    ''' <summary>
    ''' Walks the top-level nodes, or with blnHasRootNode the children of the second top-level node,
    ''' checking selection by checkbox or by the "checked" image key.
    ''' </summary>
    Public Function EnumerateAndValidateHostSelection(ByRef objTreeview As TreeView, ByRef blnHasRootNode As Boolean) As Boolean

        On Error GoTo ErrorHandler
        Dim blnSelect As Boolean = False
        Dim blnSelectParent As Boolean
        Dim blnIsChildSelected As Boolean
        Dim blnUseCheckBox As Boolean
        Dim objCurrentNode As Windows.Forms.TreeNode
        Dim objCurrentChildNode As Windows.Forms.TreeNode
        Dim lngSelectedNodesCount As Integer
        Dim dctSelectedComputers As New Generic.Dictionary(Of String, String)
        Dim blnRes As Boolean
        Dim strParentName As String = String.Empty

        If objTreeview IsNot Nothing Then
            If objTreeview.Nodes.Count > 0 Then
                If blnHasRootNode Then
                    objCurrentNode = objTreeview.Nodes(1).FirstNode
                Else
                    objCurrentNode = objTreeview.Nodes(0)
                End If
                If objCurrentNode IsNot Nothing Then
                    'CheckMark
                    Do While (Not objCurrentNode Is Nothing)
                        objCurrentChildNode = objCurrentNode.FirstNode
                        ' A parent whose first child has the "torch" image key has its children
                        ' skipped, and only the parent's own selection is checked.
                        If (objCurrentChildNode.ImageKey <> "torch") Then
                            Do While Not objCurrentChildNode Is Nothing
                                blnIsChildSelected = False
                                If (objTreeview.CheckBoxes) Then
                                    blnIsChildSelected = objCurrentChildNode.Checked
                                Else
                                    ' Without checkboxes, selection is read from the image: a node
                                    ' counts as selected only when its ImageKey is "checked".
                                    blnIsChildSelected = CType(IIf(objCurrentChildNode.ImageKey = "checked", True, False), Boolean)
                                End If
                                If blnIsChildSelected Then
                                    If Not objCurrentChildNode.Parent Is Nothing Then
                                        strParentName = objCurrentChildNode.Parent.Text
                                        blnIsChildSelected = True
                                    End If
                                End If
                                objCurrentChildNode = objCurrentChildNode.NextNode()
                            Loop
                        End If

                        blnSelectParent = False
                        If (objTreeview.CheckBoxes) Then
                            blnSelectParent = objCurrentNode.Checked
                        Else
                            blnSelectParent = CType(IIf(objCurrentNode.ImageKey = "checked", True, False), Boolean)
                        End If

                        If blnSelectParent Then
                            strParentName = objCurrentNode.Text
                        End If
                        objCurrentNode = objCurrentNode.NextNode
                    Loop
                    ' The result comes only from blnRes; strParentName and the selection flags
                    ' found in the walk do not feed into it.
                    If blnRes Then
                        EnumerateAndValidateHostSelection = True
                    Else
                        EnumerateAndValidateHostSelection = False
                    End If
                End If
            End If
        End If


        Exit Function
' On Error GoTo sends any runtime error here; it is logged and the function returns its default of
' False.
ErrorHandler:
        mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "EnumerateAndValidateHostSelection")

    End Function
    ''' <summary>
    ''' Adds each checked top-level node, then SearchSubNodes goes down every branch, so checked
    ''' nodes at any depth reach SelectedComputers.
    ''' </summary>
    Public Sub CollectSelectedEvalServers(ByRef tvwItems As System.Windows.Forms.TreeView, ByRef SelectedComputers As Generic.Dictionary(Of String, String))
        Dim oNode As System.Windows.Forms.TreeNode
        Try
            For Each oNode In tvwItems.Nodes
                If oNode.Checked = True Then
                    AddSelecetedPermisisonstoDictionary(oNode, SelectedComputers)
                End If
                ' SearchSubNodes checks this node again, so it can be offered twice; the
                ' ContainsKey guard in the add method keeps one entry.
                SearchSubNodes(oNode, SelectedComputers)


            Next

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "CollectSelectedEvalServers")
        End Try
    End Sub
    ''' <summary>
    ''' Only nodes whose SelectedImageKey is "greencomputer", in any letter case, are recorded, so
    ''' checked domain or container nodes add nothing.
    ''' </summary>
    Public Sub AddSelecetedPermisisonstoDictionary(ByVal CurrentNode As System.Windows.Forms.TreeNode, ByRef SelectedComputers As Generic.Dictionary(Of String, String))
        Dim strServerName As String = String.Empty
        Dim strImageKey As String = String.Empty
        Dim strParentName As String = String.Empty

        Try
            strImageKey = CurrentNode.SelectedImageKey
            If String.Equals("greencomputer", strImageKey, StringComparison.InvariantCultureIgnoreCase) Then
                strServerName = CurrentNode.Text
                ' A root node has no parent, so its entry maps to an empty string.
                If CurrentNode.Parent IsNot Nothing Then
                    strParentName = CurrentNode.Parent.Text
                End If
                ' The first parent seen for a server name wins; later nodes with the same text are
                ' ignored, not overwritten.
                If SelectedComputers.ContainsKey(strServerName) = False Then
                    SelectedComputers.Add(strServerName, strParentName)
                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "AddSelecetedPermisisonstoList")
        End Try
    End Sub
    ''' <summary>
    ''' Depth-first recursion: each child is tested here and again as PresentNode in its own call,
    ''' and the add method's duplicate guard absorbs the repeats.
    ''' </summary>
    Public Sub SearchSubNodes(ByRef PresentNode As System.Windows.Forms.TreeNode, ByRef SelectedComputers As Generic.Dictionary(Of String, String))
        Dim ONode As System.Windows.Forms.TreeNode
        Try

            If PresentNode.Checked = True Then
                AddSelecetedPermisisonstoDictionary(PresentNode, SelectedComputers)
            End If

            If PresentNode.Nodes.Count > 0 Then
                For Each ONode In PresentNode.Nodes

                    If ONode.Checked = True Then
                        AddSelecetedPermisisonstoDictionary(ONode, SelectedComputers)
                    End If
                    SearchSubNodes(ONode, SelectedComputers)

                Next
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "SearchSubNodes")
        End Try

    End Sub
    ''' <summary>
    ''' Scans only the sibling chain that starts at the first root node, not nested nodes, and stops
    ''' at the first node whose text matches.
    ''' </summary>
    Private Sub SelectSharedFolderServerNode(ByRef strComputerName As String, Optional ByRef blnSelect As Boolean = False)
        Dim blnWorking As Boolean = True
        Dim objAllNodes As Windows.Forms.TreeNode

        objAllNodes = Me.tvwSharedFolderListServers.Nodes(0)
        Do While (blnWorking And Not (objAllNodes Is Nothing))

            If (objAllNodes.Text = strComputerName) Then
                If blnSelect = False Then
                    objAllNodes.Expand()
                Else
                    ' Setting Checked to False first ensures the assignment of True is a real
                    ' change, even if the node was already checked.
                    objAllNodes.Checked = False
                    objAllNodes.Checked = True

                    ' A synthetic click with no button and zero coordinates sends the node through
                    ' the same handler a real click in tvwSharedFolderListServers uses.
                    OnSharedTreeNodeClick(tvwSharedFolderListServers, New Windows.Forms.TreeNodeMouseClickEventArgs(objAllNodes, Windows.Forms.MouseButtons.None, 0, 0, 0))
                End If
                blnWorking = False
            End If
            objAllNodes = objAllNodes.NextNode
        Loop

    End Sub
    Private Sub LoadDomainAccountsClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ApplyButton.Click

        'Code Change For Adding Multiple Domains
        Dim objLoadDialog As New ARKWE.frmAccLoadDlg

        ' Users are taken from the dialog's own tree only when it closes with OK; on Cancel
        ' nothing is collected.
        Dim dr As DialogResult = DialogResult.None
        Try
            dr = objLoadDialog.ShowDialog
            If dr = Windows.Forms.DialogResult.OK Then
                CollectSelectedUsers(objLoadDialog.tvwUserListServers, False, False)
            End If
            objLoadDialog.Dispose()
            ' Setting the variable to Nothing after Dispose stops the Finally block from disposing
            ' it again; if an exception came first, Finally does the disposal.
            objLoadDialog = Nothing
            UpdateRemoveButtonStates()
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "cmdLoadDomainAccounts_Click")
        Finally
            If objLoadDialog IsNot Nothing Then objLoadDialog.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Servers are collected from tvwUserListServers only while GroupRadio is checked, but button
    ''' states are refreshed in every case.
    ''' </summary>
    Private Sub RefreshSelectedServersClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Try
            If GroupRadio.Checked Then
                GetSelectedServers(tvwUserListServers)
            End If
            UpdateRemoveButtonStates()
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "cmdLoadDomainAccounts_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Records the cancel request in _cancelRequested; this handler stops nothing itself.
    ''' </summary>
    Private Sub OnStatusProcessCancel(ByVal sender As Object, ByVal e As Pelvera.Windows.Application.UI.ProcessCancelEventArgs) Handles objStatusUpdater.ProcessCancel
        _cancelRequested = True
    End Sub
    Public Sub AddAllItems()
        Try

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "AddAllItems")

        End Try

    End Sub
    ''' <summary>
    ''' Cancelling is switched off and the bar set to marquee before any work starts, since the job
    ''' length is not known here.
    ''' </summary>
    Private Sub OnStatusProcessStart(ByVal sender As Object, ByVal e As Pelvera.Windows.Application.UI.ProcessStartEventArgs) Handles objStatusUpdater.ProcessStart
        objStatusUpdater.CanCancel = False
        objStatusUpdater.MarqueeStyle = True

        Dim strComputerName As String
        Dim strWorkstationName As String

        Try

            Dim strProcessName As String = e.ProcessName
            ' The process name picks the job; names other than "AddItems" and "AddAllDCAccounts"
            ' do nothing.
            Select Case strProcessName
                Case "AddItems"
                    AddAllItems()

                Case "AddAllDCAccounts"
                    For Each strComputerName In SelectedDC.Keys   'Use for each as collection count doesnot work
                        ' BackEndDatabase = 0 selects the DbName path for "Enumerator", any other
                        ' value the SingleSQLDbName path; it is worked out again on every pass.
                        Dim strFilePath As String = IIf(ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator"))
                        AddDCAllAccountsListToListView(strComputerName, strFilePath)
                    Next

                    ' Workstations are handled only after all domain controllers in SelectedDC,
                    ' with the same database path choice.
                    For Each strWorkstationName In SelectedWk.Keys   'Use for each as collection count doesnot work
                        Dim strFilePath As String = IIf(ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator"))
                        AddAllWksAccountsListToListView(strWorkstationName, strFilePath)
                    Next
            End Select

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "objStatusUpdater_ProcessStart")
        End Try
    End Sub

    ''' <summary>
    ''' Copies each source account missing from lvwDestination, with the source's second column text
    ''' and Tag.
    ''' </summary>
    Private Sub MergeSelectedAccounts(ByRef lvwSource As ListView, ByRef lvwDestination As ListView)

        Dim objListItem As New ListViewItem
        Dim strTagItem As String
        Dim strText As String = String.Empty

        strTagItem = String.Empty

        Dim objSourceItem As ListViewItem
        Dim objListSubItem As ListViewItem.ListViewSubItem

        Try

            For Each objSourceItem In lvwSource.Items


                ' The presence check makes the merge add only; accounts already in the destination
                ' keep their existing columns.
                If DomainTreeBuilder.ListItemPresent(lvwDestination, objSourceItem.Text) = False Then

                    objListItem = lvwDestination.Items.Add(objSourceItem.Text, objSourceItem.Text, "")

                    ' A newly added item has one subitem, so the Else branch normally runs and
                    ' inserts the copied column at index 1.
                    If objListItem.SubItems.Count > 2 Then
                        ' Each source item must have a second subitem; if one does not, the access
                        ' throws, the error is logged and the rest of the merge is skipped.
                        strText = objSourceItem.SubItems(1).Text
                        strTagItem = objSourceItem.SubItems(1).Tag
                        objListItem.SubItems(0).Text = strText
                        objListItem.SubItems(0).Tag = strTagItem
                    Else
                        objListSubItem = New ListViewItem.ListViewSubItem
                        strText = objSourceItem.SubItems(1).Text
                        objListSubItem.Text = strText
                        objListSubItem.Tag = objSourceItem.SubItems(1).Tag
                        objListItem.SubItems.Insert(1, objListSubItem)
                    End If

                End If
            Next

        Catch ex As Exception

            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "AllSelectedEnumAccounts")

        End Try

    End Sub

End Class
End Namespace
