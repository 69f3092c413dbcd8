' Drives the report-export wizard one page at a time and saves the task when the wizard is
' finished. Each call hides every frame and shows the one that matches `_currentStep`, along with
' the domain/server mode flags and the account flags. The step count depends on those flags. When
' the last step is reached, the Next button turns into "&Finish". The next call then saves the
' schedule and the database entry, writes the task settings to Schedules.XML, and closes the form.
Imports Pelvera.Windows.Management
Imports Pelvera.DirectoryServices
Imports ARKWE.WindowsDomainScanner

Imports ARKWECommon
Imports ARKWECommon.mSettings
Imports ARKWECommon.mdlCommonModule
Imports ARKWECommon.mGlob

Namespace ReportSelection
Partial Friend Class PowerExportForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set once step 1 has loaded the scheduled reports, so later visits to step 1 do not reload
    ''' the list and lose the user's checks.
    ''' </summary>
    Dim _emailEnabled As Boolean
    ''' <summary>
    ''' True until step 2 has run once. It keeps the report scan, the tree rebuild and the initial
    ''' schedule-row load to the first visit of step 2.
    ''' </summary>
    Dim _isInitialLoad As Boolean
    ''' <summary>
    ''' Only read here as a comparison with "Domains". That choice decides whether domain mode is
    ''' taken from the "Domains" node of `tvwReports`.
    ''' </summary>
    Dim _lastErrorMessage As String

    ''' <summary>
    ''' Called after `_currentStep` changes, and again when Next reads "&amp;Finish". Hiding all
    ''' frames first means exactly the frame chosen below is visible, or only the summary while
    ''' finishing.
    ''' </summary>
    Private Sub ShowCurrentStep()

        Dim iEnumerationMode As Integer
        Dim bIsTaskAlreadyTakingLong As Boolean
        Dim blnHasADReports As Boolean
        Dim blnActiveReports As Short
        Dim tvwTmp As TreeView


        Dim NextNode As TreeNode = Nothing

        ' The finish branch can be slow because of saving and file writes, so the wait cursor is
        ' shown only for it. The step path resets the cursor at the end.
        If cmdNext.Text = "&Finish" Then
            Cursor.Current = Cursors.WaitCursor
        End If

        ' Cleared on every call and set back to True only when the schedule page is shown. It
        ' therefore stays True only while that page is current.
        _isInitializing = False

        ' Locks updates on the form's handle while frames are swapped. Both exits from this method
        ' release the lock with 0.
        DomainTreeBuilder.LockWindowUpdate(Me.Handle.ToInt32)

        UpdateActionLabel()
        UpdateDescription()

        fraReportType.Visible = False
        fraReports.Visible = False
        fraDomainReport.Visible = False
        fraServerReport.Visible = False
        fraExportSettings.Visible = False
        fraCriteria.Visible = False
        fraServerSelForUserList.Visible = False
        fraUserListSelection.Visible = False
        fraServerSelForShareList.Visible = False
        fraScheduleSettings.Visible = False
        fraSummary.Visible = False


        ' "&Finish" is set at the bottom of an earlier call when `_currentStep` reaches
        ' `_totalSteps`. This branch therefore runs on the click that follows the last page.
        If cmdNext.Text = "&Finish" Then

            fraSummary.Visible = True
            gTaskSettings.IsDirty = True
            gTaskSettings.TaskName = Trim(TxtTaskName.Text)
            _scheduleSettings.m_strTaskName = Trim(TxtTaskName.Text)

            ' A negative `_customDataIndex` means no custom data was selected. For example, -1
            ' gives False and 0 gives True.
            gTaskSettings.HasCustomData = ((_customDataIndex >= 0))

            _scheduleSettings.m_strTaskParameters = Trim(TxtTaskName.Text)

            ' The result of `SaveSchedule` gates every later save step and the final close. On
            ' failure the form stays open with `TaskError` set.
            blnHasADReports = SaveSchedule((gTaskSettings.Mode))
            gTaskSettings.TaskError = Not blnHasADReports

            If (blnHasADReports = True) Then

                If (gTaskSettings.Mode = "Create") Then
                    SaveTaskInDatabase(Trim(TxtTaskName.Text), IsDeliveryOnly)
                End If

                ' A new task passes an empty name to `PurgeRemovedReports`, while an edited task
                ' passes its own name.
                If gTaskSettings.Mode <> "Create" Then
                    PurgeRemovedReports(cboReports, IsDeliveryOnly, Trim(TxtTaskName.Text), (gTaskSettings.HasCustomData))
                Else
                    PurgeRemovedReports(cboReports, IsDeliveryOnly, "", (gTaskSettings.HasCustomData))
                End If

                If IsDomainMode Then
                    RenameTreeNodes(tvwDomainReports, IsDeliveryOnly, False)
                End If

                If IsServerMode Then
                    RenameTreeNodes(tvwServerReports, IsDeliveryOnly, False)
                End If

                bIsTaskAlreadyTakingLong = IIf(gTaskSettings.TaskType = DomainTreeBuilder.TaskType.TaskTypeStandard, True, False)

                ' Both list-selection flags are reset before `MoveDataForTaskEx` copies
                ' `gTaskSettings`.
                gTaskSettings.HasReportRequiringSharesListSelection = False
                gTaskSettings.HasReportRequiringUsersListSelection = False

                DomainTreeBuilder.MoveDataForTaskEx("Source", gTaskSettings)

                Dim sSource As String = String.Empty
                'Ability to configure default backend DB
                Dim bCreateNewBackEndDB As Boolean = False

                ' Maps the configured back end to the source string stored with the task. Only SQL
                ' can ask for a new back-end database, and only when multiple-database creation is
                ' configured. MDB always passes False.
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    sSource = "MDB"
                ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                    sSource = "SQL"


                    If ADConnectionManager.SQLDatabaseCreation = mGlob.SQLDatabaseCreation.MultipleDB Then
                        bCreateNewBackEndDB = True
                    Else
                        bCreateNewBackEndDB = False
                    End If

                End If

                ' Only ActiveDirectory and BrowserService are copied. Any other mode leaves
                ' `iEnumerationMode` at 0.
                If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                    iEnumerationMode = mGlob.ServerEnumeration.ActiveDirectory
                ElseIf ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService Then
                    iEnumerationMode = mGlob.ServerEnumeration.BrowserService
                End If

                ' Both modes write the same settings into Schedules.XML. Only the confirmation
                ' message differs.
                If gTaskSettings.Mode = "Create" Then
                    CheckandCreateTaskSettings(CurrentPath("Schedules.XML", True), Trim(TxtTaskName.Text), sSource, bCreateNewBackEndDB, iEnumerationMode)
                    MsgBox("Task created successfully.", MsgBoxStyle.Information, "ARKWE")
                Else
                    CheckandCreateTaskSettings(CurrentPath("Schedules.XML", True), Trim(TxtTaskName.Text), sSource, bCreateNewBackEndDB, iEnumerationMode)
                    MsgBox(mGlob.Quotes(Trim(TxtTaskName.Text)) & " has been updated.", MsgBoxStyle.Information, "ARKWE")
                End If

            End If

            DomainTreeBuilder.LockWindowUpdate(0)
            ' Marks the finish as attempted. The form closes only when the save succeeded,
            ' otherwise the user stays on the summary.
            _finishPending = True
            If blnHasADReports = True Then
                Me.Close()
            End If
            Exit Sub
        End If


        Select Case _currentStep

            Case 1
                ' On the first visit, loads the scheduled reports with "unchecked" and refreshes
                ' the Next button. Back is disabled because this is the first page.
                If Not _emailEnabled Then

                    LoadScheduledReports("unchecked")
                    _emailEnabled = True
                    UpdateNextButtonState()

                End If
                cmdBack.Enabled = False
                fraReports.Visible = True
                fraReports.BringToFront()

            Case 2

                ' The category combo is locked once the user leaves the report list.
                cboReportCategory.Enabled = False
                cboReportCategory.BackColor = System.Drawing.SystemColors.Control
                RequiresAccounts = False

                If _isInitialLoad = True Then
                    PopulateReportList()

                    ' Domain mode follows whether the first child under the "Domains" node, or any
                    ' child of it, is checked.
                    If _lastErrorMessage = "Domains" Then
                        IsDomainMode = IsNodeOrChildChecked(tvwReports.Nodes("Domains").FirstNode, 3)
                    Else
                        IsDomainMode = False
                    End If

                    IsServerMode = False

                    ' The server scan starts at the first top node and walks its siblings until
                    ' one is checked. When the "Domains" branch was taken, `NextNode` stays
                    ' Nothing and the scan does not run.
                    If _lastErrorMessage <> "Domains" Then
                        NextNode = tvwReports.Nodes.Item(0)
                    End If
                    Do While Not NextNode Is Nothing And IsServerMode = False
                        IsServerMode = IsNodeOrChildChecked(NextNode, 3)
                        NextNode = NextNode.NextNode
                    Loop

                    If IsDomainMode = True Then
                        RefreshDomainTree(False)
                        RebuildReportCriteria(tvwDomainReports)
                    End If

                    If IsServerMode = True Then
                        LoadServerReports(False)
                        RebuildReportCriteria(tvwServerReports)
                    End If
                End If

                ' Both modes give 7 pages: reports, domain, server, criteria, export, schedule,
                ' summary. One mode gives 6, and no mode leaves 0.
                _totalSteps = 0
                If IsDomainMode = True And IsServerMode = True Then
                    _totalSteps = 7
                ElseIf IsDomainMode = True Or IsServerMode = True Then
                    _totalSteps = 6
                End If
                lblInfo.Text = "Step " & _currentStep & " of " & _totalSteps
                UpdateActionLabel()
                UpdateDescription()
                ' Places the action label 10 pixels to the right of the step label, whose width
                ' changes with the text.
                lblAction.Left = lblInfo.Left + lblInfo.Width + 10
                ' Domain reports take priority on this page. The server page moves to step 3 when
                ' both modes are active.
                If IsDomainMode = True Then
                    fraDomainReport.Visible = True
                    tvwDomainReports.Focus()
                    tvwTmp = tvwDomainReports
                    blnActiveReports = 0
                ElseIf IsServerMode = True Then
                    fraServerReport.Visible = True
                    tvwServerReports.Focus()
                    tvwTmp = tvwServerReports
                    blnActiveReports = 1
                End If

                ' If `ValidateTreeSelection` returns False on the first visit, the grid is filled
                ' with schedule rows for the tree's selected node. This relies on `tvwTmp` having
                ' a selected node.
                If _isInitialLoad = True AndAlso (IsDomainMode = True Or IsServerMode = True) Then
                    If ValidateTreeSelection(tvwTmp, IsDeliveryOnly) = False Then
                        If IsDomainMode = True Then
                            LoadDomainScheduleRows(grdDomains, tvwTmp.SelectedNode.Name, IsDeliveryOnly)
                        ElseIf IsServerMode = True Then
                            LoadComputerScheduleRows(grdServers, tvwTmp.SelectedNode.Name, IsDeliveryOnly)
                        End If
                    End If
                End If
                If _isInitialLoad = True Then
                    _isInitialLoad = False
                End If

            ' The criteria tree is rebuilt on every visit. With both modes this page shows server
            ' reports, otherwise it shows criteria.
            Case 3
                PopulateReportTree(tvwCriteriaSettings)

                If IsDomainMode = True And IsServerMode = True Then
                    fraServerReport.Visible = True
                    tvwServerReports.Focus()
                    tvwTmp = tvwServerReports
                    blnActiveReports = 1
                    ' The server schedule rows are loaded once per set of `_foldersLoaded`, which
                    ' is cleared right after.
                    If _foldersLoaded = True Then
                        If ValidateTreeSelection(tvwTmp, IsDeliveryOnly) = False Then
                            LoadComputerScheduleRows(grdServers, tvwServerReports.SelectedNode.Name, IsDeliveryOnly)
                        End If
                        _foldersLoaded = False
                    End If

                ElseIf IsDomainMode = True Or IsServerMode = True Then
                    fraCriteria.Visible = True
                    tvwCriteriaSettings.Focus()
                End If

            ' Steps 4 to 8 show the same pages at different step numbers depending on the mode.
            ' Criteria is at step 4 with both modes and at step 3 with one mode, so each later
            ' page moves by one.
            Case 4
                If IsDomainMode = True And IsServerMode = True Then
                    fraCriteria.Visible = True
                    tvwCriteriaSettings.Focus()
                ElseIf IsDomainMode = True Or IsServerMode = True Then
                    LoadSettings(_exportOptions)
                    fraExportSettings.Visible = True
                    RequiresDeliveryValidation = True
                    ChkExport.Focus()
                ElseIf RequiresAccounts = True Then
                    If AccountSelectionRequired = True Then
                        fraServerSelForShareList.Visible = True
                    ElseIf _foldersMode = True Then
                        fraExportSettings.Visible = True
                    End If
                End If
            Case 5
                If IsDomainMode = True And IsServerMode = True Then
                    LoadSettings(_exportOptions)
                    fraExportSettings.Visible = True
                    RequiresDeliveryValidation = True
                    ChkExport.Focus()
                ElseIf IsDomainMode = True Or IsServerMode = True Then
                    ' A schedule is loaded only when no existing schedule is picked in
                    ' `cboScheduleTask`. New tasks get the defaults, and edited tasks reload their
                    ' stored details by name.
                    If cboScheduleTask.SelectedIndex = -1 Then
                        _scheduleSettings = New ScheduleSettings
                        If gTaskSettings.Mode = "Create" Then
                            LoadDefaultSchedule(_scheduleSettings)
                        Else
                            LoadTaskDetails(Trim(TxtTaskName.Text), _scheduleSettings)
                        End If
                        UpdateScheduleLabel()
                    End If
                    fraScheduleSettings.Visible = True
                    ' Set after the schedule frame is shown, and cleared at the start of the next
                    ' call.
                    _isInitializing = True
                    TxtTaskName.Focus()
                End If
            Case 6

                If IsDomainMode = True And IsServerMode = True Then

                    If cboScheduleTask.SelectedIndex = -1 Then
                        _scheduleSettings = New ScheduleSettings
                        If gTaskSettings.Mode = "Create" Then
                            LoadDefaultSchedule(_scheduleSettings)
                        Else
                            LoadTaskDetails(Trim(TxtTaskName.Text), _scheduleSettings)
                        End If
                        UpdateScheduleLabel()
                    End If
                    fraScheduleSettings.Visible = True
                    _isInitializing = True
                    TxtTaskName.Focus()

                ElseIf IsDomainMode = True Or IsServerMode = True Then
                    ' With one mode, step 6 is the last page. For example, `_totalSteps` = 6 makes
                    ' the button read "&Finish" after this summary is filled.
                    FillSummary()
                    fraSummary.Visible = True
                    txtSchedule.Focus()
                ElseIf RequiresAccounts = True Then
                    If AccountSelectionRequired = True Then
                        fraExportSettings.Visible = True
                        ChkExport.Focus()
                        RequiresDeliveryValidation = True
                    ElseIf _foldersMode = True Then
                        FillSummary()
                        fraSummary.Visible = True
                        txtSchedule.Focus()
                    End If
                End If

            Case 7
                ' This is the summary for the two-mode path. The one-mode path ends at step 6, so
                ' `_totalSteps` is 7 here.
                If IsDomainMode = True Or IsServerMode = True Then
                    FillSummary()
                    fraSummary.Visible = True
                    txtSchedule.Focus()
                ElseIf RequiresAccounts = True Then
                    If AccountSelectionRequired = True Then
                        If cboScheduleTask.SelectedIndex = -1 Then
                            _scheduleSettings = New ScheduleSettings
                            If gTaskSettings.Mode = "Create" Then
                                LoadDefaultSchedule(_scheduleSettings)
                            Else
                                LoadTaskDetails(Trim(TxtTaskName.Text), _scheduleSettings)
                            End If
                            UpdateScheduleLabel()
                        End If
                        fraScheduleSettings.Visible = True
                        _isInitializing = True
                        TxtTaskName.Focus()
                    End If
                End If

            ' Step 8 is reached only on the account-selection path and shows its summary.
            Case 8
                If RequiresAccounts = True Then
                    If AccountSelectionRequired = True Then
                        FillSummary()
                        fraSummary.Visible = True
                        txtSchedule.Focus()
                    End If
                End If
        End Select

        ' Switching the caption here is what sends the next call into the save branch.
        ' `_finishPending` is cleared until that branch sets it again.
        If _currentStep = _totalSteps Then
            cmdNext.Text = "&Finish"
            _finishPending = False
        End If

        Cursor.Current = Cursors.Default

        ' Releases the update lock taken at the start so the newly shown frame repaints.
        DomainTreeBuilder.LockWindowUpdate(0)

    End Sub

End Class
End Namespace
