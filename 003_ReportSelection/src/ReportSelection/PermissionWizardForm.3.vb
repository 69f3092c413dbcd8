' Runs a report wizard for folder and file permission reports. Each toggle call reads the current
' step and the selected report's number, then shows that step's panel and prepares its data. Keys
' of the form "Report" plus digits become numbers: 201 to 299 take the permission path, and
' numbers above 220 add an account-selection stage. When the cancel button reads "&Finish", the
' same call instead saves the selections and builds the report. IsBusy, IsProcessing,
' FolderSelections and CurrentStep carry state between calls, and only the Finish path changes
' CurrentStep here.
Imports ARKWECommon
Namespace ReportSelection
Partial Class PermissionWizardForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

    ''' <summary>
    ''' Shows the panel for the current step or, when the cancel button reads "&amp;Finish", saves
    ''' and runs the report. For 201–220 reports, step 2 is the folder list; above 220, step 2 is
    ''' account selection and step 3 the folder list. The Finish path exits early, so the step code
    ''' below runs only on ordinary steps.
    ''' </summary>
    Public Sub ToggleFrames()

        Dim my_Key As String
        my_Key = ""

        Dim my_UserFileName As String
        my_UserFileName = ""
        Dim x As New List(Of String)
        Dim dict As New Dictionary(Of String, List(Of String))
        ' blnFinishing records that the Finish path has begun, so the Catch block knows whether
        ' the buttons were disabled and must be given back.
        Dim blnFinishing As Boolean = False
        Try
            Dim lngRetVal As Integer
            Dim lngReportNo As Int16
            Dim intResponse As Int16
            Call UpdatePermissionStepText()
            ' The number is the key without "Report": "Report224" gives 224. An empty or
            ' non-numeric rest makes CShort throw. Control then jumps to the Catch block, where
            ' blnFinishing is still False, so the error is only logged.
            lngReportNo = CShort((Replace(SelectedReport.ReportKey, "Report", "")))
            ' These five reports hide the membership and SID options, but their check states are
            ' still read and saved on Finish.
            If (SelectedReport.ReportKey = "Report213" Or SelectedReport.ReportKey = "Report214" Or SelectedReport.ReportKey = "Report215" Or SelectedReport.ReportKey = "Report224" Or SelectedReport.ReportKey = "Report225") Then
                chkIncludeMembership.Visible = False
                chkIncludeSID.Visible = False
            Else
                chkIncludeMembership.Visible = True
                chkIncludeSID.Visible = True
            End If
            ' Before a Finish on a file-level permission report, the user is warned if
            ' identical-permission files are not being hidden. No returns before anything is
            ' saved. Yes clears IsProcessing, so a later Finish skips the question until step 2
            ' sets it again.
            If (lngReportNo > 200 And lngReportNo < 300) Then
                If cmdCancel.Text = "&Finish" Then
                    If CurrentSelection = AppConstants.PermissionObjectType.ObjectTypeFiles Then
                        If IsProcessing = True Then
                            If chkHideIdenticalPermissions.CheckState = System.Windows.Forms.CheckState.Unchecked Then
                                intResponse = MsgBox("You have chosen to include files that have the same permissions as that of the parent folder for viewing. This may consume significantly high memory resources depending on the number of files processed." & vbNewLine & vbNewLine & "Do you wish to proceed?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "ARKWE")
                                If (intResponse = MsgBoxResult.No) Then Return
                                IsProcessing = False
                            End If
                        End If
                    End If
                End If
            End If
            ' CurrentStep is reset first, so the wizard is back at its first step once the report
            ' is built. The Exit Sub at the end keeps the step-panel code below from running.
            If (cmdCancel.Text = "&Finish") Then
                Me.CurrentStep = Me.InitialStep
                lngReportNo = CShort((Replace(SelectedReport.ReportKey, "Report", "")))

                ' Redraw is locked while the panels are hidden so they vanish without partial
                ' repaints. The lock is released before the long-running saves, and the Catch
                ' block releases it again if an error lands in between.
                DomainTreeBuilder.LockWindowUpdate(Me.Handle.ToInt32())
                blnFinishing = True
                Me.cmdOK.Enabled = False
                Me.cmdClose.Enabled = False
                ' cmdCancel stays disabled after the save, since only cmdOK and cmdClose are
                ' re-enabled below. Finish cannot run twice from this button unless it fails.
                Me.cmdCancel.Enabled = False
                Me.frFolders.Visible = False
                Me.frSelectAccounts.Visible = False
                DomainTreeBuilder.LockWindowUpdate(0)
                lngReportNo = CShort((Replace(SelectedReport.ReportKey, "Report", "")))
                ' Only permission reports (201–299) are saved and built. Each save picks the MDB
                ' or SQL routine; any other back-end value skips that save, but
                ' PrepareFolderPermissionsReport still runs.
                If (lngReportNo > 200 And lngReportNo < 300) Then

                    ' Example: Report224 gives 224, so lvwSelectedAccounts is saved first;
                    ' Report213 gives 213 and goes straight to the folder save.
                    If lngReportNo > 220 Then
                        If (ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) Then
                            Call DomainTreeBuilder.SaveAccountsListForScanProfile(Me.lvwSelectedAccounts, String.Empty, SelectedReport.ReportKey, GObj_DataHandler.DbName("Reports"))
                        ElseIf (ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL) Then
                            Call DomainTreeBuilder.SaveAccountsListForScanProfileSQL(Me.lvwSelectedAccounts, String.Empty, SelectedReport.ReportKey, ADConnectionManager.GetSQLDBName())
                        End If
                    End If
                    If (ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) Then
                        Call Me.SaveSharedFolders(Me.lvwFolders, SelectedReport.ReportKey, FolderSelections, GObj_DataHandler.DbName("Reports"))
                    ElseIf (ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL) Then
                        Call Me.SaveSharedFoldersToDatabase(Me.lvwFolders, SelectedReport.ReportKey, FolderSelections, ADConnectionManager.GetSQLDBName())
                    End If
                    If (ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) Then
                        ' After the table name come the membership and SID check states, then
                        ' fixed "Y" flags and empty strings. The SQL call passes the same values
                        ' with the SQL database name.
                        Call DomainTreeBuilder.SaveFolderPermBuiltinReportLevelOptions(GObj_DataHandler.DbName("Reports"), SelectedReport.ReportKey, Me.chkHideIdenticalPermissions.CheckState = System.Windows.Forms.CheckState.Checked, GObj_DataHandler.GetTableResName("Reports"), Me.chkIncludeMembership.CheckState = System.Windows.Forms.CheckState.Checked, Me.chkIncludeSID.CheckState = System.Windows.Forms.CheckState.Checked, "Y", "Y", "", "", "", "", "")
                    ElseIf (ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL) Then
                        Call DomainTreeBuilder.SaveFolderPermBuiltinReportLevelOptionsSQL(ADConnectionManager.GetSQLDBName(), SelectedReport.ReportKey, Me.chkHideIdenticalPermissions.CheckState = System.Windows.Forms.CheckState.Checked, GObj_DataHandler.GetTableResName("Reports"), Me.chkIncludeMembership.CheckState = System.Windows.Forms.CheckState.Checked, Me.chkIncludeSID.CheckState = System.Windows.Forms.CheckState.Checked, "Y", "Y", "", "", "", "", "")
                    End If
                    Call Me.PrepareFolderPermissionsReport(SelectedReport.ReportKey, Me.lvwFolders)
                End If
                ' Buttons come back only after PrepareFolderPermissionsReport returns; if any save
                ' throws, the Catch block restores them instead.
                Me.cmdOK.Enabled = True
                Me.cmdClose.Enabled = True
                AllowEdits = False
                Exit Sub
            End If


            If (SelectedReport.ReportKey <> "") Then
                lngReportNo = CShort((Replace(SelectedReport.ReportKey, "Report", "")))
            End If
            ' Step 1 shows only the report-selection panel, with OK disabled.
            If (Me.CurrentStep = 1) Then
                Me.fraReportSelection.Visible = True
                Me.frUserListServerSelection.Visible = False
                Me.frSelectAccounts.Visible = False
                Me.frShareListServerSelection.Visible = False
                Me.frFolders.Visible = False
                cmdOK.Enabled = False
            ElseIf (Me.CurrentStep = 2) Then
                Me.fraReportSelection.Visible = False
                If (lngReportNo > 200 And lngReportNo < 300) Then
                    If lngReportNo > 220 Then
                        Me.frSelectAccounts.Visible = True
                        Me.frSelectAccounts.BringToFront()


                    End If
                    ' IsBusy gates the one-time setup of the permission step: object type, the
                    ' hide-identical option (checked by default), the IsProcessing flag for the
                    ' Finish warning, folder selections, server tree and account filters. IsBusy
                    ' is cleared below when the step equals InitialStep, and this block is then
                    ' skipped until IsBusy is set again.
                    If (IsBusy = True) Then
                        ' The object type chooses the check box wording and decides whether the
                        ' Finish warning can fire, as that warning only applies to files.
                        CurrentSelection = DomainTreeBuilder.GetPermReportObjectTypeForID(SelectedReport.ReportKey)
                        Me.chkHideIdenticalPermissions.CheckState = System.Windows.Forms.CheckState.Checked
                        IsProcessing = True
                        If (CurrentSelection = AppConstants.PermissionObjectType.ObjectTypeFolders) Then
                            Me.chkHideIdenticalPermissions.Text = "&Do not display folders that have the same permissions as the parent folder"
                        ElseIf (CurrentSelection = AppConstants.PermissionObjectType.ObjectTypeFiles) Then
                            Me.chkHideIdenticalPermissions.Text = "&Do not display files that have the same permissions as the parent folder"
                        End If
                        ' An existing collection is kept, so earlier folder selections survive a
                        ' return to this step.
                        If (FolderSelections Is Nothing) Then
                            FolderSelections = New Collection()
                        End If
                        Call Me.PopulateServerTree(Me.tvwSelected)
                        ' The folder list is configured only when it has no rows, so rows already
                        ' loaded are not rebuilt.
                        If Me.lvwFolders.Items.Count = 0 Then
                            Call Me.ConfigureFoldersList(Me.lvwFolders)
                        End If
                        Me.lvwAccountsList.Items.Clear()
                        Me.chkUser.CheckState = System.Windows.Forms.CheckState.Checked
                        Me.chkLocalGroup.CheckState = System.Windows.Forms.CheckState.Checked
                        Me.chkGlobalGroup.CheckState = System.Windows.Forms.CheckState.Checked

                        my_UserFileName = GObj_DataHandler.DbName("Enumerator")
                        ' Dir returns an empty string when nothing matches, hidden, read-only and
                        ' system files included. A missing enumerator database is then passed to
                        ' CheckDb for MDB or CheckSQLDBTables for SQL.
                        If (Len(Dir(my_UserFileName, FileAttribute.Hidden Or FileAttribute.ReadOnly Or FileAttribute.System)) = 0) Then
                            If (ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) Then
                                Call GObj_DataHandler.CheckDb("Enumerator")
                            ElseIf (ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL) Then
                                Call GObj_DataHandler.CheckSQLDBTables("Enumerator")
                            End If
                        End If
                    End If
                End If
                ' Reports above 220 stay on account selection. 201–220 go to the folder list, and
                ' Finish is enabled only if the "shares" node has at least one direct child.
                If (lngReportNo > 200 And lngReportNo < 300) Then
                    If lngReportNo > 220 Then
                        Me.frSelectAccounts.Visible = True
                        frShareListServerSelection.Visible = False
                    Else
                        Me.cmdCancel.Enabled = Me.tvwSelected.Nodes("shares").GetNodeCount(False) > 0
                        Me.frSelectAccounts.Visible = False
                        Me.frFolders.Visible = True
                        Me.frFolders.BringToFront()
                        Me.frShareListServerSelection.Visible = False
                        Me.frUserListServerSelection.Visible = False
                    End If
                End If
                Me.fraReportSelection.Visible = False
                If (IsInputFromActionPane) Then
                    Me.cmdOK.Enabled = False
                Else
                    Me.cmdOK.Enabled = True
                End If

                ' When this step is the first step, the cancel button becomes Finish, so the next
                ' call takes the save path above.
                If Me.CurrentStep = Me.InitialStep Then
                    Me.IsBusy = False
                    Me.cmdCancel.Text = "&Finish"
                End If
                ' Below 220 with an empty folder list, IsInputFromProgram is set only while
                ' IsInputFromActionPane is read. It is False again before ProcessServerShareInput
                ' runs.
                If (lngReportNo < 220) Then
                    If (Me.lvwFolders.Items.Count = 0) Then
                        Dim objLvwDr As Object
                        objLvwDr = New Object
                        Me.IsInputFromProgram = True
                        Dim bln As Boolean
                        bln = IsInputFromActionPane
                        Me.IsInputFromProgram = False
                    End If
                End If
                ' Runs for every report that reaches step 2, whatever its number.
                Call ProcessServerShareInput()

            ElseIf (Me.CurrentStep = 3) Then
                ' Step 3 hides these four panels. Only reports above 220 go on to the folder list
                ' and ProcessSpecicUserShareInput; the rest get no further changes.
                Me.frUserListServerSelection.Visible = False
                Me.frSelectAccounts.Visible = False
                Me.frFolders.Visible = False
                Me.fraReportSelection.Visible = False
                If (lngReportNo > 200 And lngReportNo < 300) Then
                    If lngReportNo > 220 Then
                        Me.frUserListServerSelection.Visible = False
                        Me.frShareListServerSelection.Visible = False
                        Me.frSelectAccounts.Visible = False
                        Me.frSelectAccounts.SendToBack()
                        Me.fraReportSelection.Visible = False
                        Me.frFolders.Visible = True
                        If (lngReportNo > 200 And lngReportNo < 300) Then
                            If lngReportNo > 220 Then
                                If (Me.lvwFolders.Items.Count = 0) Then
                                    Dim objLvwDr As Object
                                    objLvwDr = New Object
                                    Me.IsInputFromProgram = True
                                    Me.IsInputFromProgram = False
                                End If
                                Call Me.ProcessSpecicUserShareInput()
                            End If
                        End If

                    End If
                End If
            ElseIf (Me.CurrentStep = 4) Then
            ElseIf (Me.CurrentStep = 5) Then
            End If
            ' Applied after any step, so reaching InitialStep by any branch arms the Finish path.
            If CurrentStep = InitialStep Then
                cmdCancel.Text = "&Finish"
            End If
        Catch ex As Exception
            ' Errors are logged; a failed Finish also restores the buttons and tells the user.
            ' Panels may be left partly updated, and the wait cursor is not reset here.
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "ToggleFrames")
            ' Releasing the redraw lock here covers an error thrown between the lock and unlock
            ' calls on the Finish path.
            If blnFinishing Then
                DomainTreeBuilder.LockWindowUpdate(0)
                Me.cmdOK.Enabled = True
                Me.cmdClose.Enabled = True
                Me.cmdCancel.Enabled = True
                MsgBox(ex.Message, MsgBoxStyle.Critical, "ARKWE")
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Alternative toggle that fills the server trees itself and enumerates users, groups and
    ''' shares on demand. For reports above 220 it runs: step 2 server trees, step 3 accounts, step
    ''' 4 share servers, step 5 folders. For 201–220: step 2 share servers, step 3 folders. Finish
    ''' makes no back-end check and uses the Reports database name for every save.
    ''' </summary>
    Public Sub ToggleFrames_12_5_2010()

        Dim my_Key As String
        my_Key = ""

        Dim my_UserFileName As String
        my_UserFileName = ""
        Try
            Dim lngRetVal As Integer
            Dim lngReportNo As Int16
            Dim intResponse As Int16
            Call UpdatePermissionStepText()
            lngReportNo = CShort((Replace(SelectedReport.ReportKey, "Report", "")))
            If (lngReportNo > 200 And lngReportNo < 300) Then
                If cmdCancel.Text = "&Finish" Then
                    If CurrentSelection = AppConstants.PermissionObjectType.ObjectTypeFiles Then
                        If IsProcessing = True Then
                            If chkHideIdenticalPermissions.CheckState = System.Windows.Forms.CheckState.Unchecked Then
                                intResponse = MsgBox("You have chosen to include files that have the same permissions as that of the parent folder for viewing. This may consume significantly high memory resources depending on the number of files processed." & vbNewLine & vbNewLine & "Do you wish to proceed?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "ARKWE")
                                If (intResponse = MsgBoxResult.No) Then Return
                                IsProcessing = False
                            End If
                        End If
                    End If
                End If
            End If
            If (cmdCancel.Text = "&Finish") Then
                Me.CurrentStep = Me.InitialStep
                lngReportNo = CShort((Replace(SelectedReport.ReportKey, "Report", "")))

                DomainTreeBuilder.LockWindowUpdate(Me.Handle.ToInt32())
                Me.cmdOK.Enabled = False
                Me.cmdClose.Enabled = False
                Me.cmdCancel.Enabled = False
                Me.frFolders.Visible = False
                Me.frSelectAccounts.Visible = False
                DomainTreeBuilder.LockWindowUpdate(0)
                lngReportNo = CShort((Replace(SelectedReport.ReportKey, "Report", "")))
                If (lngReportNo > 200 And lngReportNo < 300) Then
                    ' Accounts are saved against the first child of the "dc" node, minus
                    ' everything up to and including the first backslash: "ABC\SRV1" gives "SRV1".
                    ' InStr returns 0, read as False, when there is no backslash, so the text is
                    ' used whole. With no child node, no accounts are saved.
                    If lngReportNo > 220 Then
                        If Me.tvwSelected.Nodes.Item("dc").FirstNode IsNot Nothing Then
                            my_Key = Me.tvwSelected.Nodes.Item("dc").FirstNode.Text
                            If (InStr(my_Key, "\")) Then
                                my_Key = Mid(my_Key, InStr(my_Key, "\") + 1)
                            End If
                            Call DomainTreeBuilder.SaveAccountsList(Me.lvwSelectedAccounts, String.Empty, SelectedReport.ReportKey, my_Key, GObj_DataHandler.DbName("Reports"), "")
                        End If
                    End If
                    Call Me.SaveSharedFolders(Me.lvwFolders, SelectedReport.ReportKey, FolderSelections, GObj_DataHandler.DbName("Reports"))
                    ' The table-name argument is an empty string, whereas ToggleFrames passes
                    ' GetTableResName("Reports").
                    Call DomainTreeBuilder.SaveFolderPermBuiltinReportLevelOptions(GObj_DataHandler.DbName("Reports"), SelectedReport.ReportKey, Me.chkHideIdenticalPermissions.CheckState = System.Windows.Forms.CheckState.Checked, "", Me.chkIncludeMembership.CheckState = System.Windows.Forms.CheckState.Checked, Me.chkIncludeSID.CheckState = System.Windows.Forms.CheckState.Checked, "Y", "Y", "", "", "", "", "")
                    Call Me.PrepareFolderPermissionsReport(SelectedReport.ReportKey, Me.lvwFolders)
                End If
                Me.cmdOK.Enabled = True
                Me.cmdClose.Enabled = True
                AllowEdits = False
                Exit Sub
            End If


            If (SelectedReport.ReportKey <> "") Then
                lngReportNo = CShort((Replace(SelectedReport.ReportKey, "Report", "")))
            End If
            If (Me.CurrentStep = 1) Then
                Me.fraReportSelection.Visible = True
                Me.frUserListServerSelection.Visible = False
                Me.frSelectAccounts.Visible = False
                Me.frShareListServerSelection.Visible = False
                Me.frFolders.Visible = False
                cmdOK.Enabled = False
            ElseIf (Me.CurrentStep = 2) Then
                If (lngReportNo > 200 And lngReportNo < 300) Then
                    ' And binds tighter than Or, so the tree is filled when it is empty or when
                    ' IsBusy is set. An empty tree with IsBusy False still fills; a filled tree
                    ' with IsBusy False is left alone.
                    If ((lngReportNo > 220) And ((Me.tvwUserListServers.Nodes.Count = 0) Or (Me.tvwUserListServers.Nodes.Count <> 0) And (IsBusy = True))) Then
                        Call DomainTreeBuilder.FillTreeWithDomains(Me.tvwUserListServers, False, False, "computers", False)
                    End If
                    ' The share-server tree follows the same rule but is filled for every
                    ' permission report, 201–220 included.
                    If ((Me.tvwSharedFolderListServers.Nodes.Count = 0) Or (Me.tvwSharedFolderListServers.Nodes.Count <> 0) And (IsBusy = True)) Then
                        Call DomainTreeBuilder.FillTreeWithDomains(Me.tvwSharedFolderListServers, False, False, "computers", False)
                    End If
                    If (IsBusy = True) Then
                        CurrentSelection = DomainTreeBuilder.GetPermReportObjectTypeForID(SelectedReport.ReportKey)
                        Me.chkHideIdenticalPermissions.CheckState = System.Windows.Forms.CheckState.Checked
                        IsProcessing = True
                        If (CurrentSelection = AppConstants.PermissionObjectType.ObjectTypeFolders) Then
                            Me.chkHideIdenticalPermissions.Text = "&Do not display folders that have the same permissions as the parent folder"
                        ElseIf (CurrentSelection = AppConstants.PermissionObjectType.ObjectTypeFiles) Then
                            Me.chkHideIdenticalPermissions.Text = "&Do not display files that have the same permissions as the parent folder"
                        End If
                        If (FolderSelections Is Nothing) Then
                            FolderSelections = New Collection()
                        End If
                        Call Me.PopulateServerTree(Me.tvwSelected)
                        ' Here the folder list is always reconfigured and the selected accounts
                        ' cleared, so earlier picks do not survive a new setup.
                        Call Me.ConfigureFoldersList(Me.lvwFolders)
                        Me.lvwAccountsList.Items.Clear()
                        Me.lvwSelectedAccounts.Items.Clear()
                        Me.chkUser.CheckState = System.Windows.Forms.CheckState.Checked
                        Me.chkLocalGroup.CheckState = System.Windows.Forms.CheckState.Checked
                        Me.chkGlobalGroup.CheckState = System.Windows.Forms.CheckState.Checked

                        my_UserFileName = GObj_DataHandler.DbName("Enumerator")
                        ' The attribute flags are distinct bits, so combining them with + gives
                        ' the same mask as Or.
                        If (Len(Dir(my_UserFileName, FileAttribute.ReadOnly + FileAttribute.Hidden + FileAttribute.System)) = 0) Then
                            Call GObj_DataHandler.CheckDb("Enumerator")
                        End If
                    End If
                End If

                ' Finish is enabled only if the relevant node ("dc" above 220, "shares" otherwise)
                ' has a direct child.
                If (lngReportNo > 200 And lngReportNo < 300) Then
                    If lngReportNo > 220 Then
                        Me.cmdCancel.Enabled = Me.tvwSelected.Nodes("dc").GetNodeCount(False) > 0
                        Me.frSelectAccounts.Visible = True
                        Me.frShareListServerSelection.Visible = False
                    Else
                        Me.cmdCancel.Enabled = Me.tvwSelected.Nodes("shares").GetNodeCount(False) > 0
                        Me.frShareListServerSelection.Visible = True
                        Me.frUserListServerSelection.Visible = False
                    End If
                End If
                ' Whatever the branch above set, step 2 ends with the folder, account and report
                ' panels hidden. For 201–220 the share-server panel chosen above is what remains.
                Me.frFolders.Visible = False
                Me.frSelectAccounts.Visible = False
                Me.fraReportSelection.Visible = False
                If (IsInputFromActionPane) Then
                    Me.cmdOK.Enabled = False
                Else
                    Me.cmdOK.Enabled = True
                End If

                If Me.CurrentStep = Me.InitialStep Then
                    Me.IsBusy = False
                    Me.cmdCancel.Text = "&Finish"
                End If

            ElseIf (Me.CurrentStep = 3) Then
                ' Step 3 is the account stage above 220 and the folder stage for 201–220. Both
                ' enumerate only when IsReportStatusMissing finds no stored result, then load from
                ' the enumerator database.
                If SelectedReport.ReportKey <> "" Then
                    lngReportNo = CShort((Replace(SelectedReport.ReportKey, "Report", "")))
                End If
                If (lngReportNo > 200 And lngReportNo < 300) Then
                    If lngReportNo > 220 Then
                        If Me.tvwSelected.Nodes.Item("dc").FirstNode IsNot Nothing Then
                            my_Key = Me.tvwSelected.Nodes.Item("dc").FirstNode.Text
                            ' With a backslash, the text after it is kept; without one, the first
                            ' character is dropped, so "XSRV1" becomes "SRV1". With no child node,
                            ' my_Key stays empty for BuildAccountTypeFilter.
                            If (InStr(my_Key, "\")) Then
                                my_Key = Mid(my_Key, InStr(my_Key, "\") + 1)
                            Else
                                my_Key = Mid(my_Key, 2)
                            End If

                        End If

                        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                        ' IIf evaluates both branches, so both database-name calls run before the
                        ' one matching the back end is used.
                        If (Me.IsReportStatusMissing(Me.tvwSelected.Nodes.Item("dc"), "Reports-Enumeration-UserGroups", CStr(IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, GObj_DataHandler.DbName("Enumerator"), GObj_DataHandler.SingleSQLDbName("Enumerator"))))) Then
                            If Me.tvwSelected.Nodes.Item("dc").FirstNode IsNot Nothing Then
                                Call Me.EnumerateUserGroups()
                            End If
                        End If
                        Call Me.BuildAccountTypeFilter(Me.lvwAccountsList, my_Key, GObj_DataHandler.DbName("Enumerator"))
                        Cursor.Current = System.Windows.Forms.Cursors.Default
                        ' Finish becomes available only once at least one account is in the
                        ' selected list.
                        If (Me.lvwSelectedAccounts.Items.Count > 0) Then
                            Me.cmdCancel.Enabled = True
                        Else
                            Me.cmdCancel.Enabled = False
                        End If
                    Else
                        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                        If (Me.IsReportStatusMissing(Me.tvwSelected.Nodes.Item("shares"), "Reports-Enumeration-Shares", CStr(IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, GObj_DataHandler.DbName("Enumerator"), GObj_DataHandler.SingleSQLDbName("Enumerator"))))) Then
                            Call Me.EnumerateSharesFromSelection()
                        End If
                        ' lvwFolders is loaded with FolderSelections. Finish is enabled only when
                        ' a folder in the list is selected.
                        Call Me.LoadSharedFoldersFromDatabase(Me.lvwFolders, GObj_DataHandler.DbName("Enumerator"), Me.FolderSelections)
                        Call Me.UpdateActionButtonStates()
                        Me.cmdCancel.Enabled = DomainTreeBuilder.IsAnySharedFolderSelectedInListview(Me.lvwFolders)
                        Cursor.Current = System.Windows.Forms.Cursors.Default
                    End If
                End If
                ' Clearing IsBusy stops step 2 from rerunning its one-time setup on a return;
                ' trees that are still empty are filled again.
                IsBusy = False

                Me.frUserListServerSelection.Visible = False
                Me.frShareListServerSelection.Visible = False
                Me.fraReportSelection.Visible = False
                ' Panels by number: above 220 shows accounts, 100 and 200–220 show folders, and
                ' 101–199 leave both panels unchanged.
                If (lngReportNo >= 100) Then

                    If (lngReportNo > 100 And lngReportNo < 200) Then
                    Else
                        If (lngReportNo > 220) Then
                            Me.frSelectAccounts.Visible = True
                            Me.frFolders.Visible = False
                        Else
                            Me.frFolders.Visible = True
                            Me.frSelectAccounts.Visible = False
                        End If
                    End If
                End If
            ElseIf (Me.CurrentStep = 4) Then
                ' Only reports above 220 get a step 4 panel: share-server selection, with Finish
                ' enabled once the "shares" node has a child.
                Me.frUserListServerSelection.Visible = False
                Me.frSelectAccounts.Visible = False
                Me.frFolders.Visible = False
                Me.fraReportSelection.Visible = False
                If (lngReportNo > 200 And lngReportNo < 300) Then
                    If (lngReportNo > 220) Then
                        Me.cmdCancel.Enabled = Me.tvwSelected.Nodes("shares").GetNodeCount(False) > 0
                        Me.frShareListServerSelection.Visible = True
                    End If
                End If
            ElseIf (Me.CurrentStep = 5) Then
                ' Step 5 runs for 221–299 and loads folders the way step 3 does for 201–220,
                ' ending on the folder panel.
                If (lngReportNo > 200 And lngReportNo < 300 And lngReportNo > 220) Then
                    Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                    If (Me.IsReportStatusMissing(Me.tvwSelected.Nodes.Item("shares"), "Reports-Enumeration-Shares", CStr(IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, GObj_DataHandler.DbName("Enumerator"), GObj_DataHandler.SingleSQLDbName("Enumerator"))))) Then
                        Call Me.EnumerateSharesFromSelection()
                    End If
                    Call Me.LoadSharedFoldersFromDatabase(Me.lvwFolders, GObj_DataHandler.DbName("Enumerator"), Me.FolderSelections)
                    Call Me.UpdateActionButtonStates()
                    Me.cmdCancel.Enabled = DomainTreeBuilder.IsAnySharedFolderSelectedInListview(Me.lvwFolders)
                    Cursor.Current = System.Windows.Forms.Cursors.Default
                    Me.frUserListServerSelection.Visible = False
                    Me.frShareListServerSelection.Visible = False
                    Me.frSelectAccounts.Visible = False
                    Me.fraReportSelection.Visible = False
                    Me.frFolders.Visible = True

                End If
            End If
            If CurrentStep = InitialStep Then
                cmdCancel.Text = "&Finish"
            End If
        Catch ex As Exception
            ' Errors are written to the log by number and description; this routine shows the user
            ' no message.
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "ToggleFrame_12_5_5_2010")
        End Try

    End Sub
End Class
End Namespace
