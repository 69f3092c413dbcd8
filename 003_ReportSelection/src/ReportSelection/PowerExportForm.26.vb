' Gathers user accounts from checked nodes of a share tree into lvwSelectedAccounts, removes
' entries from the folder list, and reacts to the profile, format and error-validation controls of
' the export form. CollectSelectedUsers23 walks the tree's root nodes and hands each one to
' SearchSharesSubNodesUsers, which recurses through every descendant. Each node that qualifies
' goes to AddAccountIfMissing, whose name check keeps repeated visits from adding duplicates. The
' text "--Select a Profile--" means no profile: both profile change handlers skip it, and the
' reset handler writes it back. The format combo decides whether the task combo stays visible, and
' choosing SQL warns about reports that IsSqlExportApplicable rejects.
Imports System.Text
Imports ARKWECommon
Imports ARKWECommon.mGlob
Imports Microsoft.VisualBasic.Compatibility

Namespace ReportSelection
    Partial Friend Class PowerExportForm
        Inherits System.Windows.Forms.Form

        ''' <summary>
        ''' Visits PresentNode and then each child, recursing into every child, so the whole subtree
        ''' below PresentNode is covered. A node counts only when its ImageKey is "checked1", its
        ''' Tag is neither "server" nor "scanserver", and its Tag starts with the marker prefix.
        ''' Each child is tested in the loop here and again as PresentNode in its own recursive
        ''' call; the name check in AddAccountIfMissing stops the second visit from adding a
        ''' duplicate row.
        ''' </summary>
        Public Sub SearchSharesSubNodesUsers(ByRef PresentNode As System.Windows.Forms.TreeNode, ByVal blnIsCancelled As Boolean, ByVal blnCollect As Boolean)
            Dim ChildNode As System.Windows.Forms.TreeNode
            Dim strNodeTag As String = String.Empty
            Dim strNodeText As String = String.Empty
            Dim blnNodeChildExpand As Boolean = False
            Dim intNodeCounter As Integer = 0

            Try

                If Not (PresentNode Is Nothing) And PresentNode.ImageKey = "checked1" And Not (PresentNode.Tag = "server" Or PresentNode.Tag = "scanserver") Then
                    strNodeText = System.Convert.ToString(PresentNode.Tag)
                End If
                If PresentNode.ImageKey = "checked1" And Not (PresentNode.Tag = "server" Or PresentNode.Tag = "scanserver") Then
                    strNodeTag = System.Convert.ToString(PresentNode.Tag)
                End If

                ' All copies of the marker are removed and the remainder trimmed, so a tag of
                ' "*$^&@ acct1 " gives "acct1". When strNodeTag is still empty, the result is
                ' empty and nothing is added.
                Dim shadd As String = strNodeTag.Replace("*$^&@", "").Trim()
                If Not blnIsCancelled And Not String.IsNullOrEmpty(strNodeTag) Then
                    If strNodeTag.StartsWith("*$^&@") Then
                        ' A root node has no parent, so an empty domain is passed instead of
                        ' reading Parent.Text.
                        AddAccountIfMissing(lvwFolders, PresentNode.Text, shadd, If(PresentNode.Parent Is Nothing, "", PresentNode.Parent.Text))
                    End If
                End If


                If PresentNode.Nodes.Count > 0 Then
                    For Each ChildNode In PresentNode.Nodes
                        If Not ChildNode Is Nothing Then
                            strNodeText = String.Empty
                            strNodeText = System.Convert.ToString(ChildNode.Tag)
                            strNodeTag = String.Empty
                            If ChildNode.ImageKey = "checked1" And Not (ChildNode.Tag = "server" Or ChildNode.Tag = "scanserver") Then
                                strNodeTag = System.Convert.ToString(ChildNode.Tag)
                                Dim SharPath As String = strNodeTag.Replace("*$^&@", "").Trim()
                                If Not blnIsCancelled And Not String.IsNullOrEmpty(strNodeTag) Then
                                    If strNodeTag.StartsWith("*$^&@") Then
                                        ' ChildNode came from PresentNode.Nodes, so its Parent is
                                        ' PresentNode and can be read without a null check.
                                        AddAccountIfMissing(lvwFolders, ChildNode.Text, SharPath, ChildNode.Parent.Text)
                                    End If
                                End If
                            End If
                        End If

                        ' Recursion happens whether or not the child qualified, so checked
                        ' descendants under unchecked nodes are still found.
                        SearchSharesSubNodesUsers(ChildNode, blnIsCancelled, blnCollect)
                    Next
                End If
            Catch exp As Exception
                ' Any exception is logged through Err and ends processing at this level only; the
                ' caller's loop carries on with its next node.
                WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "SearchSharesSubNodesUsers")
            End Try
        End Sub
        ''' <summary>
        ''' Entry point for a full tree. Roots are not filtered by the "server" or "scanserver"
        ''' tags. A qualifying root is added with an empty domain, and then every root is searched
        ''' recursively.
        ''' </summary>
        Public Sub CollectSelectedUsers23(ByRef trvShareFolder As System.Windows.Forms.TreeView, ByVal blnIsCanelled As Boolean, ByVal blnCollect As Boolean)
            Dim SharePresentNode As System.Windows.Forms.TreeNode
            Dim strNodeTag As String = String.Empty
            Dim strNodeText As String = String.Empty
            Dim blnNodeChildExpand As Boolean = False
            Dim intNodeCounter As Integer = 0

            Try

                For Each SharePresentNode In trvShareFolder.Nodes
                    'Get Host Node Settings
                    If Not (SharePresentNode Is Nothing) And SharePresentNode.ImageKey = "checked1" Then
                        strNodeText = System.Convert.ToString(SharePresentNode.Tag)
                    End If

                    If SharePresentNode.ImageKey = "checked1" Then
                        ' strNodeTag is not reset between iterations, but it is only read inside
                        ' this block, right after being set from the current node.
                        strNodeTag = System.Convert.ToString(SharePresentNode.Tag)
                        Dim shadd As String = strNodeTag.Replace("*$^&@", "").Trim()
                        If Not blnIsCanelled And Not String.IsNullOrEmpty(strNodeTag) Then
                            If strNodeTag.StartsWith("*$^&@") Then

                                AddAccountIfMissing(lvwFolders, SharePresentNode.Text, shadd, "")
                            End If
                        End If

                    End If


                    ' This passes each root again to SearchSharesSubNodesUsers, which re-tests the
                    ' root itself. For a root that qualified above, the repeat add is stopped by
                    ' the duplicate-name check.
                    SearchSharesSubNodesUsers(SharePresentNode, blnIsCanelled, blnCollect)
                Next
            Catch exp As Exception
                WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "CollectSelectedUsers")
            End Try
        End Sub
        ''' <summary>
        ''' Same walk as SearchSharesSubNodesUsers, but without the "server" and "scanserver"
        ''' exclusion, and the domain is taken from the grandparent's text. Its recursive calls go
        ''' to SearchSharesSubNodesUsers, so this variant's rules apply only to PresentNode and its
        ''' direct children.
        ''' </summary>
        Public Sub SearchSharesSubNodesUsers23(ByRef PresentNode As System.Windows.Forms.TreeNode, ByVal blnIsCancelled As Boolean, ByVal blnCollect As Boolean)
            Dim ChildNode As System.Windows.Forms.TreeNode
            Dim strNodeTag As String = String.Empty
            Dim strNodeText As String = String.Empty
            Dim blnNodeChildExpand As Boolean = False
            Dim intNodeCounter As Integer = 0

            Try

                If Not (PresentNode Is Nothing) And PresentNode.ImageKey = "checked1" Then
                    strNodeText = System.Convert.ToString(PresentNode.Tag)
                End If
                If PresentNode.ImageKey = "checked1" Then
                    strNodeTag = System.Convert.ToString(PresentNode.Tag)
                End If

                Dim shadd As String = strNodeTag.Replace("*$^&@", "").Trim()
                If Not blnIsCancelled And Not String.IsNullOrEmpty(strNodeTag) Then
                    If strNodeTag.StartsWith("*$^&@") Then
                        ' Needs PresentNode to have a grandparent. Otherwise the access throws,
                        ' the Catch logs it, and the rest of this node's children are skipped.
                        AddAccountIfMissing(lvwFolders, PresentNode.Text, shadd, PresentNode.Parent.Parent.Text)
                    End If
                End If


                If PresentNode.Nodes.Count > 0 Then
                    For Each ChildNode In PresentNode.Nodes
                        If Not ChildNode Is Nothing Then
                            strNodeText = String.Empty
                            strNodeText = System.Convert.ToString(ChildNode.Tag)
                            strNodeTag = String.Empty
                            If ChildNode.ImageKey = "checked1" Then
                                strNodeTag = System.Convert.ToString(ChildNode.Tag)
                                Dim SharPath As String = strNodeTag.Replace("*$^&@", "").Trim()
                                If Not blnIsCancelled And Not String.IsNullOrEmpty(strNodeTag) Then
                                    If strNodeTag.StartsWith("*$^&@") Then

                                        ' For a direct child, Parent.Parent is PresentNode's own
                                        ' parent, so the child gets the same domain text as
                                        ' PresentNode.
                                        AddAccountIfMissing(lvwFolders, ChildNode.Text, SharPath, ChildNode.Parent.Parent.Text)
                                    End If
                                End If
                            End If

                        End If

                        SearchSharesSubNodesUsers(ChildNode, blnIsCancelled, blnCollect)
                    Next
                End If
            Catch exp As Exception
                WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "SearchSharesSubNodes")
            End Try
        End Sub
        ''' <summary>
        ''' Rows always go to lvwSelectedAccounts, whatever list is passed as targetList. An account
        ''' name already listed is ignored, so repeated tree visits never produce duplicate rows.
        ''' </summary>
        Private Sub AddAccountIfMissing(ByRef targetList As ListView, ByRef accountName As String, ByRef sharePath As String, ByVal domainName As String)
            Try
                If Not DomainTreeBuilder.ListItemPresent(lvwSelectedAccounts, accountName) Then
                    AddAccountItem(lvwSelectedAccounts, accountName, sharePath, domainName)
                    ' After an add, the list's last row is marked selected.
                    lvwSelectedAccounts.Items(lvwSelectedAccounts.Items.Count - 1).Selected = True
                End If

            Catch exp As Exception
                WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "AddCollectedUsersToListview")
            End Try
        End Sub
        ''' <summary>
        ''' Removes the selected folders, then allows moving forward only while at least one folder
        ''' remains.
        ''' </summary>
        Private Sub OnRemoveFolderClick(eventSender As Object, eventArgs As EventArgs) Handles ResetButton.Click
            RemoveListItem(lvwFolders)

            cmdNext.Enabled = (lvwFolders.Items.Count > 0)

        End Sub

        ''' <summary>
        ''' Removes every selected item, then selects a neighbour so the list keeps a selection.
        ''' intSelItemPos ends up holding the index of the last item removed, taken before its
        ''' removal.
        ''' </summary>
        Public Sub RemoveListItem(ByRef lvFolder As System.Windows.Forms.ListView)
            Dim SelectedItem As ListViewItem
            Dim intSelItemPos As Integer = 0

            Try
                If lvFolder.SelectedItems.Count > 0 Then
                    For Each SelectedItem In lvFolder.SelectedItems
                        intSelItemPos = SelectedItem.Index
                        lvFolder.Items.Remove(SelectedItem)
                    Next
                End If

                ' Example: in A, B, C, D, removing C (index 2) selects index 1, which is B.
                ' Removing A (index 0) selects the new first item. With nothing selected,
                ' intSelItemPos stays 0, so the first item is selected.
                If lvFolder.Items.Count > 0 Then
                    If intSelItemPos <> -1 Then
                        If intSelItemPos > lvFolder.Items.Count Then
                            lvFolder.Items(intSelItemPos).Selected = True
                        ElseIf intSelItemPos > 0 Then
                            lvFolder.Items(intSelItemPos - 1).Selected = True
                        ElseIf intSelItemPos = 0 Then
                            lvFolder.Items(0).Selected = True
                        Else
                            lvFolder.Items(lvFolder.Items.Count - 1).Selected = True
                        End If
                    Else
                        lvFolder.Items(lvFolder.Items.Count - 1).Selected = True
                    End If
                End If


                ' ResetButton state follows lvwFolders, not the list passed in.
                ResetButton.Enabled = (lvwFolders.Items.Count > 0)
                UpdateFolderControlsState()
            Catch exp As Exception
                WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "RemoveListItem")
                ' If an exception occurs, the last remaining item is selected so the list still
                ' has a selection.
                If lvFolder.Items.Count > 0 Then
                    lvFolder.Items(lvFolder.Items.Count - 1).Selected = True
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Plain removal of the selected items. Unlike RemoveListItem, it does not pick a new
        ''' selection or call UpdateFolderControlsState.
        ''' </summary>
        Public Sub RemoveListItem_y(ByRef lvFolder As System.Windows.Forms.ListView)
            Dim SelectedItem As ListViewItem

            Try
                If lvFolder.SelectedItems.Count > 0 Then
                    For Each SelectedItem In lvFolder.SelectedItems
                        lvFolder.Items.Remove(SelectedItem)
                    Next
                End If

                ResetButton.Enabled = (lvwFolders.Items.Count > 0)
            Catch exp As Exception
                WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "RemoveListItem")
            End Try
        End Sub


        ''' <summary>
        ''' Loads a saved account profile named by the combo text and appends its accounts to
        ''' lvwSelectedAccounts.
        ''' </summary>
        Private Sub OnSavedUserProfileChanged(eventSender As Object, eventArgs As EventArgs) Handles ReportTypeComboBox.SelectedIndexChanged
            Dim dctUserAccounts As New Dictionary(Of String, List(Of String))
            Try
                ' The placeholder text and empty text are skipped, so resetting the combo to the
                ' placeholder does not trigger a load.
                If (ReportTypeComboBox.Items.Count > 0) And (Not ReportTypeComboBox.Text.ToString() = "--Select a Profile--") And (Not ReportTypeComboBox.Text.ToString() = "") Then
                    DomainTreeBuilder.GetSavedUserAccounts(ReportTypeComboBox.Text, dctUserAccounts)
                    AddAccountsFromProfile(lvwSelectedAccounts, dctUserAccounts)
                End If
                ' Runs even when no profile was loaded, so the remove button always reflects the
                ' current list.
                UpdateRemoveButtonState()
            Catch exp As Exception
                WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "cboSavedUserProfiiles")
            End Try
        End Sub
        Private Sub OnCreateProfileClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
            DomainTreeBuilder.CreateAccountProfile(ReportTypeComboBox)
        End Sub
        Private Sub OnEditProfileClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
            Dim strProfileName As String = String.Empty
            Dim strProfileText As String = String.Empty
            Try

                If ReportTypeComboBox.Items.Count > 0 Then
                    ' Acts only when an item is selected and its VB6-style item data is not -1.
                    ' The profile name is the item's string.
                    If ((ReportTypeComboBox.SelectedIndex >= 0) AndAlso (Compatibility.VB6.Support.GetItemData(ReportTypeComboBox, ReportTypeComboBox.SelectedIndex) <> -1)) Then
                        strProfileName = Compatibility.VB6.Support.GetItemString(ReportTypeComboBox, ReportTypeComboBox.SelectedIndex)
                        DomainTreeBuilder.EditAccountProfile(strProfileName)
                    End If
                End If
            Catch exp As Exception
                WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "cmdEditUserProf_Click")
            End Try
        End Sub
        ''' <summary>
        ''' Clears the chosen accounts and puts the profile combo back to the placeholder. If that
        ''' raises SelectedIndexChanged, OnSavedUserProfileChanged skips the placeholder, so nothing
        ''' is reloaded.
        ''' </summary>
        Private Sub OnResetClick(eventSender As Object, eventArgs As EventArgs) Handles InfoButton.Click
            Try
                If lvwSelectedAccounts.Items.Count > 0 Then
                    lvwSelectedAccounts.Items.Clear()
                End If
                ReportTypeComboBox.Text = "--Select a Profile--"
                ' Outside Create mode, the accounts stored for a permissions task are reloaded.
                ' The task is found by the trimmed task name and the selected report node.
                If Not gTaskSettings.Mode = "Create" Then
                    If (gTaskSettings.ScheduledReportCategory = ReportCategory.BuiltinReportCategory_PERMISSIONS_REPORTS) Then

                        ' The table name comes from GetTableResName. The database name comes from
                        ' DbName when the backend is MDB, otherwise from SingleSQLDbName. A
                        ' missing selected report node throws and is logged.
                        DomainTreeBuilder.LoadAccountsListForScanProfilePowerExport(lvwSelectedAccounts, Trim(TxtTaskName.Text), tvwReports.SelectedNode.Name, IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, GObj_DataHandler.DbName("TempScheduleInfo"), GObj_DataHandler.SingleSQLDbName("TempScheduleInfo")), GObj_DataHandler.GetTableResName("TempScheduleInfo"))
                    End If
                End If
            Catch exp As Exception
                WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "cmdReset_Click")
            End Try
        End Sub
        ''' <summary>
        ''' Both tip handlers pass ReportTypeComboBox as the second argument; only the third control
        ''' differs.
        ''' </summary>
        Private Sub ShowUserProfileTip(eventSender As Object, eventArgs As EventArgs) Handles UpButton.Click
            DomainTreeBuilder.ShowTipForUserProfile(HelpToolTip2, ReportTypeComboBox, ReportTypeComboBox)
        End Sub
        Private Sub ShowShareProfileTip(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles SaveButton.Click
            DomainTreeBuilder.ShowTipForUserProfile(HelpToolTip2, ReportTypeComboBox, ReportFormatComboBox)
        End Sub
        ''' <summary>
        ''' Mirrors OnSavedUserProfileChanged for share profiles. Saved share paths with their
        ''' domains are appended to lvwFolders, and the folder controls and Next button are then
        ''' refreshed from the folder count.
        ''' </summary>
        Private Sub OnSavedShareProfileChanged(eventSender As Object, eventArgs As EventArgs) Handles ReportFormatComboBox.SelectedIndexChanged
            Dim lstShareDomainDetails As New List(Of ARKWECommon.ShareDomainWrapper)
            Try
                If (ReportFormatComboBox.Items.Count > 0) And (Not ReportFormatComboBox.Text.ToString() = "--Select a Profile--") And (Not ReportFormatComboBox.Text.ToString() = "") Then
                    DomainTreeBuilder.GetSavedShareFolders(ReportFormatComboBox.Text, lstShareDomainDetails)
                    AddSharesFromProfile(lvwFolders, lstShareDomainDetails)
                End If

                UpdateFolderControlsState()
                cmdNext.Enabled = (lvwFolders.Items.Count > 0)
            Catch exp As Exception
                WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "cboSavedUserProfiiles")
            End Try
        End Sub
        ''' <summary>
        ''' Each entry becomes a folder row through AddSharedFolderItem, which is also handed the
        ''' form-level _collectedFolders collection.
        ''' </summary>
        Public Sub AddSharesFromProfile(ByRef objListView As ListView, ByVal dctUserAccounts As List(Of ARKWECommon.ShareDomainWrapper))
            Try
                If dctUserAccounts.Count > 0 Then
                    For Each aDet In dctUserAccounts
                        ' The collection is created on first use. An empty list leaves it
                        ' untouched, even if it is still Nothing.
                        If _collectedFolders Is Nothing Then
                            _collectedFolders = New Collection
                        End If
                        AddSharedFolderItem(objListView, aDet.SharePath, _collectedFolders, aDet.DomainName)
                    Next
                End If
            Catch exp As Exception
                WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "AddSharesFromProfile")
            End Try
        End Sub

        ''' <summary>
        ''' Toggling a CheckBox raises both CheckedChanged and CheckStateChanged, so this logic and
        ''' RefreshErrorControlsState both run. Their assignments match, so the final state is the
        ''' same either way.
        ''' </summary>
        Private Sub UpdateErrorControlsState(eventSender As Object, eventArgs As EventArgs) Handles chkValidateError.CheckedChanged
            CustomOptionRadio.Enabled = chkValidateError.Checked
            DefaultOptionRadio.Enabled = chkValidateError.Checked
            ' The details button is enabled only while validation is on and the default option is
            ' chosen.
            ErrorDetailsButton.Enabled = chkValidateError.Checked And DefaultOptionRadio.Checked
        End Sub


        '******Check for SQL Export option visibility against the report selection
        Private Sub OnReportSelectionChanged(eventSender As Object, eventArgs As EventArgs) Handles IntervalComboBox.SelectedIndexChanged

            ' XLSX for a permissions report selects the first task entry if there is one. Any
            ' other format or category hides the task combo and its label.
            If IntervalComboBox.Text = "XLSX" And gTaskSettings.ScheduledReportCategory = ReportCategory.BuiltinReportCategory_PERMISSIONS_REPORTS Then

                If TaskComboBox.Items.Count > 0 Then
                    TaskComboBox.SelectedIndex = 0
                End If

            Else
                TaskComboBox.Visible = False
                StatusLabel.Visible = False

            End If
            If IntervalComboBox.SelectedItem = "SQL" Then
                If Me.cboReports.Items.Count > 0 Then
                    Dim strNotApplicableReports As New StringBuilder
                    ' Reports are checked only for standard tasks. For other task types the
                    ' builder stays empty and no message appears.
                    If gTaskSettings.TaskType = (DomainTreeBuilder.TaskType.TaskTypeStandard) Then
                        For Each selRpt In cboReports.Items
                            If Not IsSqlExportApplicable(selRpt) Then
                                strNotApplicableReports.AppendLine(selRpt)
                            End If
                        Next
                    End If
                    ' Unsupported reports are shown together in one message, one per line, rather
                    ' than one message per report.
                    If strNotApplicableReports.Length > 0 Then
                        MessageBox.Show("The SQL Export option is not applicable for the following selected report(s): " & vbNewLine & vbNewLine & strNotApplicableReports.ToString, "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    strNotApplicableReports = Nothing
                End If
            End If
        End Sub
        ''' <summary>
        ''' Returns True only for an exact match with one of the listed "Category-Report" names, so
        ''' "Events-Security" gives True and "Events-Setup" gives False.
        ''' </summary>
        Private Function IsSqlExportApplicable(ByVal reportName As String) As Boolean
            Dim isApplicable As Boolean = False
            Try
                Select Case reportName
                    Case "Domains-Shares", "Domains-Summary", "Domains-Applications", "Domains-Trust", "Shares and Resources-Shares", "Users and Groups-General", "Users and Groups-Logon", "Users and Groups-Status", "Users and Groups-User-Groups", "Users and Groups-Group-Members", "Users and Groups-Privileges", "Events-Application", "Events-Security", "Events-System", "NetworkConfigurations-IP Configuration", "NetworkConfigurations-Login Profiles", "NetworkConfigurations-Network Adapters", "NetworkConfigurations-Network Protocols", "OSInfos-Operating System Configuration", "OSInfos-Hot Fixes", "PrinterInfos-Printers", "IEConfigurations-Summary", "ComputerStatusInfos-Summary", "EnvironmentInfos-Summary", "HardwareInfos-Summary", "HardwareInfos-BIOS Info", "HardwareInfos-Processors", "HardwareInfos-Physical Memory", "HardwareInfos-Disk Drives", "DisplayConfigurations-Monitor Info", "DisplayConfigurations-Video Adapter Info", "Inventorysummary-System software info", "Inventorysummary-System hardware info"

                        isApplicable = True
                    Case Else
                        isApplicable = False
                End Select
            Catch ex As Exception
                ' isApplicable is still False when the Catch runs, so an error counts as not
                ' applicable.
                WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "IsSQLExportApplicableForScheduleMode")
            End Try

            Return isApplicable
        End Function

        Private Sub RefreshErrorControlsState(eventSender As Object, eventArgs As EventArgs) Handles chkValidateError.CheckStateChanged
            CustomOptionRadio.Enabled = chkValidateError.Checked
            DefaultOptionRadio.Enabled = chkValidateError.Checked
            ErrorDetailsButton.Enabled = chkValidateError.Checked And DefaultOptionRadio.Checked
        End Sub
    End Class
End Namespace
