' Drives a multi-step wizard: ShowStep hides every panel, then shows and fills the one for
' _currentStep, picking the path by whether account selection is required or folders mode is on.
' When the Next button reads "&Finish", it instead saves the schedule and task data, confirms with
' a message box, records the task in the schedules XML file and closes the form if the save
' worked. Shared state such as _currentStep, _totalSteps, _isInitialLoad, _folderHierarchyLoaded
' and gTaskSettings carries choices from one call to the next. TryGetUniqueTempTaskName loads the
' scheduler COM component, then tries numbered temporary task names until one is free.
Imports Microsoft.Win32
Imports VB = Microsoft.VisualBasic
Imports vb2 = Microsoft.VisualBasic.Compatibility
Imports ARKWECommon.mGlob
Imports System.Security
Imports System.Security.AccessControl
Imports ARKWECommon.ADConnectionManager
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Drawing
Namespace ReportSelection
Partial Friend Class PowerExportForm
    Inherits System.Windows.Forms.Form

#Region "VARIABLES"

    ''' <summary>
    ''' Set True after LoadSharedFolders first runs in step 2 or 3. Later visits to those steps
    ''' still refresh lvwFolders through PopulateSharedFolders but skip reloading the hierarchy.
    ''' </summary>
    Dim _folderHierarchyLoaded As Boolean 'used to determine whether the data in lvwFolder(Control) has been loaded or not
    ''' <summary>
    ''' Set in step 2 on the initial load from the selected report's ID. Folders or files picks the
    ''' wording of lblHideIdenticalPerm; any other value leaves that label as it was.
    ''' </summary>
    Dim _reportObjectType As AppConstants.PermissionObjectType
#End Region

    ''' <summary>
    ''' Reads _currentStep and _totalSteps but never changes _currentStep, so the step must be set
    ''' before the call. It also needs a node selected in tvwReports, because its Name is read
    ''' without a check. There are two paths: Finish saves and closes, and any other step shows that
    ''' step's panel.
    ''' </summary>
    Private Sub ShowStep()
        Dim reportId As String = String.Empty
        Dim isStandardTask As Boolean
        Dim isSaved As Boolean
        Dim isCommonDatabase As Boolean
        Dim enumModeValue As Integer
        Dim databaseType As String

        Dim reportList As List(Of String)
        Dim reportMap As Dictionary(Of String, List(Of String))

        reportList = New List(Of String)
        reportMap = New Dictionary(Of String, List(Of String))

        ' The wait cursor is shown only on the Finish path. The step path resets the cursor to
        ' Default at its end.
        If cmdNext.Text = "&Finish" Then 'User Clicks finish after completing schedule settings
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        End If

        'Flag variable to indicate user is in schedule screen
        _isInitializing = False
        ' Cleared on every call. Only the shared-folder branches of steps 2 and 3 set it True
        ' again, so it reflects the panel now shown.
        RequiresSharedFolders = False
        'Lock the screen change
        LockWindowUpdate(Me.Handle.ToInt32)

        UpdateActionLabel2()
        UpdateDescriptionLabel()
        'enable / disable elements as needed

        fraReportType.Visible = False


        ' Hiding every frame first means only the frame chosen below ends up visible.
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

        ' The node name holds the report ID string, for example "Report224", and the checks below
        ' compare against it.
        reportId = tvwReports.SelectedNode.Name

        ' These five reports hide the group-membership and SID options. Every other report shows
        ' them again, so moving between reports never leaves them hidden.
        If reportId = "Report213" Or reportId = "Report214" Or reportId = "Report215" Or reportId = "Report224" Or reportId = "Report225" Then
            chkIncludeMembership.Visible = False
            chkIncludeSid.Visible = False
        Else
            chkIncludeMembership.Visible = True
            chkIncludeSid.Visible = True
        End If

        ' Report213 also hides the validation checkbox, the default/custom radio pair and the
        ' error-details button.
        If reportId = "Report213" Then

            chkValidateError.Visible = False
            DefaultOptionRadio.Visible = False
            CustomOptionRadio.Visible = False
            ErrorDetailsButton.Visible = False
        Else
            chkValidateError.Visible = True
            DefaultOptionRadio.Visible = True
            CustomOptionRadio.Visible = True
            ErrorDetailsButton.Visible = True


        End If

        ' Finish branch. The task name is trimmed once per use and copied into both gTaskSettings
        ' and _scheduleSettings before anything is saved.
        If cmdNext.Text = "&Finish" Then
            fraSummary.Visible = True
            gTaskSettings.IsDirty = True
            gTaskSettings.TaskName = Trim(TxtTaskName.Text)
            Me._scheduleSettings.m_strTaskName = Trim(TxtTaskName.Text)
            ' _customDataIndex of 0 or more means custom data is selected; -1 means none.
            gTaskSettings.HasCustomData = _customDataIndex >= 0
            Me._scheduleSettings.m_strTaskParameters = Trim(TxtTaskName.Text)


            ' The result sets TaskError and gates all later saving, the confirmation and closing
            ' the form.
            isSaved = SaveSchedule(gTaskSettings.Mode)
            If isSaved = False Then
                gTaskSettings.TaskError = True
            Else
                gTaskSettings.TaskError = False
            End If

            If isSaved Then
                '==========================================================
                'SAVE DATA FOR THE TASK
                '==========================================================
                If gTaskSettings.Mode = "Create" Then
                    ' Only a new task gets its database row here, before PurgeRemovedReports runs.
                    SaveTaskInDatabase(Trim(TxtTaskName.Text), IsDeliveryOnly)
                End If

                ' In Edit mode the existing task name is passed. In Create mode an empty name is
                ' passed.
                If gTaskSettings.Mode <> "Create" Then
                    PurgeRemovedReports(cboReports, IsDeliveryOnly, Trim(TxtTaskName.Text), gTaskSettings.HasCustomData)
                Else
                    PurgeRemovedReports(cboReports, IsDeliveryOnly, "", gTaskSettings.HasCustomData)
                End If
                '==========================================================
                If RequiresAccounts Then
                    SaveTempSchedule(tvwReports.SelectedNode.Name, IsDeliveryOnly, False, tvwReports.SelectedNode.Text, tvwReports.SelectedNode.Text)
                End If


                isStandardTask = VB.IIf(gTaskSettings.TaskType = DomainTreeBuilder.TaskType.TaskTypeStandard, True, False)

                If Not (tvwReports.SelectedNode Is Nothing) Then
                    Dim reportNumber As Short

                    ' Strips the "Report" prefix, and VB converts the rest to Short implicitly, so
                    ' the name must be "Report" followed by a number in Short range. Example:
                    ' "Report224" gives 224 > 220, so both flags are True. "Report213" gives users
                    ' False and shares True. Exactly 200 or 220, or anything below 200, leaves
                    ' both flags unchanged.
                    reportNumber = Replace(tvwReports.SelectedNode.Name, "Report", "")

                    If reportNumber > 220 Then
                        gTaskSettings.HasReportRequiringUsersListSelection = True
                        gTaskSettings.HasReportRequiringSharesListSelection = True
                    ElseIf reportNumber > 200 And reportNumber < 220 Then
                        gTaskSettings.HasReportRequiringUsersListSelection = False
                        gTaskSettings.HasReportRequiringSharesListSelection = True
                    End If
                End If

                ' Runs after the list-selection flags above are set on gTaskSettings.
                MoveDataForTaskEx("Source", gTaskSettings)
                '==========================================================
                databaseType = String.Empty

                enumModeValue = 0
                isCommonDatabase = False
                ' Backend 0 maps to "MDB" and 1 to "SQL". SQL with SingleDB creation marks the
                ' database as common. Any other backend value leaves databaseType empty and
                ' isCommonDatabase False.
                If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
                    databaseType = "MDB"
                ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = 1 Then
                    databaseType = "SQL"
                    If ARKWECommon.ADConnectionManager.SQLDatabaseCreation = ARKWECommon.mGlob.SQLDatabaseCreation.SingleDB Then
                        isCommonDatabase = True
                    Else
                        isCommonDatabase = False
                    End If
                End If
                ' Only modes 0 and 1 are copied; any other value leaves enumModeValue at 0.
                If ARKWECommon.ADConnectionManager.EnumerationMode = 0 Then
                    enumModeValue = 0
                ElseIf ARKWECommon.ADConnectionManager.EnumerationMode = 1 Then
                    enumModeValue = 1
                End If
                ' Create shows a fixed message. Edit names the task in quotes, e.g. a task
                ' "Weekly" gives "Weekly" has been updated.
                If (gTaskSettings.Mode = "Create") Then
                    VB.MsgBox("Task created successfully.", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "ARKWE")
                Else
                    VB.MsgBox(Quotes(Trim(TxtTaskName.Text)) & " has been updated.", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "ARKWE")
                End If

                ' Writes the task's backend type, common-database flag and enumeration mode under
                ' the task name in Schedules.XML.
                CheckandCreateTaskSettings(CurrentPath("Schedules.XML", True), Trim(TxtTaskName.Text), databaseType, isCommonDatabase, enumModeValue)
            End If
            'LockWindowUpdate our screen
            LockWindowUpdate(0)
            'This flag is set to True whenever schedule is being created or Edited
            _finishPending = True
            ' On a failed save the form stays open with TaskError True, so the user can change
            ' settings and press Finish again.
            If isSaved Then
                Me.Close() 'Unload Me
            End If
        Else
            ' Step numbers mean different panels per path. With account selection: 2 users, 3
            ' shares, 4 export, 5 schedule, 6 save and summary. Folders-only: 2 shares, 3 export,
            ' 4 schedule, 5 save and summary.
            Select Case _currentStep

                Case 1 'Report category Search screen
                    ' _emailEnabled guards LoadScheduledReports, so the report list loads only on
                    ' the first visit to step 1. Back is disabled because step 1 is the first
                    ' step.
                    If _emailEnabled = False Then
                        LoadScheduledReports("Report")
                        _emailEnabled = True
                        UpdateNextButtonState()
                    End If
                    cmdBack.Enabled = False
                    fraReports.Visible = True
                    fraReports.BringToFront()

                Case 2 'Report Type Selection

                    ' The category is locked once the user moves past step 1.
                    cboReportCategory.Enabled = False
                    cboReportCategory.BackColor = SystemColors.Control
                    IsDomainMode = False
                    _foldersLoaded = False
                    RequiresAccounts = True
                    ' Only on the first arrival at step 2. _isInitialLoad is cleared at the end of
                    ' this case, so the report list and titles are not rebuilt when the user
                    ' returns here with Back.
                    If _isInitialLoad Then
                        PopulateReportList()
                        UpdatePermissionsReportTitles()
                        _reportObjectType = GetPermReportObjectTypeForID(tvwReports.SelectedNode.Name)

                        If _reportObjectType = AppConstants.PermissionObjectType.ObjectTypeFolders Then
                            lblHideIdenticalPerm.Text = "&Do not display folders that have the same permissions as the parent folder"
                        ElseIf _reportObjectType = AppConstants.PermissionObjectType.ObjectTypeFiles Then
                            lblHideIdenticalPerm.Text = "&Do not display files that have the same permissions as the parent folder"
                        End If


                    End If
                    ' Because it was just reset to 0, the inner checks always pass. Account
                    ' selection gives 6 steps and folders mode 5. With neither, it stays 0.
                    _totalSteps = 0
                    If _collectedFolders Is Nothing Then
                        _collectedFolders = New Collection
                    End If

                    If AccountSelectionRequired = True Then
                        If _totalSteps = 0 Then
                            _totalSteps = 6
                        End If
                    ElseIf _foldersMode Then
                        If _totalSteps = 0 Then
                            _totalSteps = 5
                        End If
                    End If

                    ' For example, "Step 2 of 6" on the account-selection path.
                    lblInfo.Text = "Step " & _currentStep & " of " & _totalSteps

                    UpdateActionLabel2()

                    Me.UpdateDescriptionLabel()
                    ' Places lblAction 10 pixels to the right of lblInfo's right edge, using
                    ' lblInfo's width after its new text is set.
                    lblAction.Left = (lblInfo.Left + lblInfo.Width) + 10
                    If AccountSelectionRequired = True Then
                        fraUserListSelection.Visible = True
                        fraUserListSelection.BringToFront()
                        If AccountSelectionRequired Then
                            ' In Edit mode the saved accounts load into lvwSelectedAccounts only
                            ' while _accountsLoaded is False.
                            If gTaskSettings.Mode = "Edit" And _accountsLoaded = False Then

                                ' IIf picks the MDB name when the backend is 0 and the single SQL
                                ' database name otherwise. IIf evaluates both arguments, so both
                                ' name lookups are called.
                                LoadAccountsListForScanProfilePowerExport(lvwSelectedAccounts, Trim(TxtTaskName.Text), tvwReports.SelectedNode.Name, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"), MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo")), MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo"))
                                UpdateRemoveButtonState()
                            End If
                        End If
                    ElseIf _foldersMode Then
                        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                        ' Loads computer domains for this report only when HasUnreportedHosts
                        ' finds hosts not yet covered by share enumeration.
                        If HasUnreportedHosts(tvwReports.SelectedNode.Name, "Reports-Enumeration-Shares", IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), MainModule.GObj_DataHandler.GetTableResName("Enumerator")) Then
                            LoadComputerDomains(tvwReports.SelectedNode.Name)
                        End If
                        ' Refreshes lvwFolders and _collectedFolders on every visit. The folder
                        ' hierarchy itself loads only once, guarded by _folderHierarchyLoaded.
                        PopulateSharedFolders(lvwFolders, tvwReports.SelectedNode.Name, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), _collectedFolders, MainModule.GObj_DataHandler.GetTableResName("Enumerator"))
                        If _folderHierarchyLoaded = False Then
                            LoadSharedFolders(lvwFolders, tvwReports.SelectedNode.Name, _collectedFolders)
                            _folderHierarchyLoaded = True
                        End If
                        UpdateFolderControlsState()
                        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

                        fraServerSelForShareList.Visible = True
                        RequiresSharedFolders = True
                        txtFolderPath.Focus()
                    End If
                    If _isInitialLoad Then
                        _isInitialLoad = False
                    End If
                Case 3
                    If AccountSelectionRequired = True Then
                        ' On the account-selection path, step 3 is the share selection and repeats
                        ' the same loading sequence as folders-only step 2.
                        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

                        fraServerSelForShareList.Visible = True
                        fraServerSelForShareList.BringToFront()
                        If AccountSelectionRequired Then
                            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                            If HasUnreportedHosts(tvwReports.SelectedNode.Name, "Reports-Enumeration-Shares", IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), MainModule.GObj_DataHandler.GetTableResName("Enumerator")) Then
                                LoadComputerDomains(tvwReports.SelectedNode.Name)
                            End If
                            PopulateSharedFolders(lvwFolders, tvwReports.SelectedNode.Name, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), _collectedFolders, MainModule.GObj_DataHandler.GetTableResName("Enumerator"))
                            If _folderHierarchyLoaded = False Then
                                LoadSharedFolders(lvwFolders, tvwReports.SelectedNode.Name, _collectedFolders)
                                _folderHierarchyLoaded = True
                            End If
                            UpdateFolderControlsState()
                            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

                            fraServerSelForShareList.Visible = True
                            RequiresSharedFolders = True
                        ElseIf _foldersMode Then
                            ' A schedule is loaded only when no existing schedule is chosen in
                            ' cboScheduleTask (SelectedIndex -1). Create loads defaults and Edit
                            ' loads the stored task's details.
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


                            ' Set after the schedule panel is shown, marking that the schedule
                            ' screen is active; it is set False again at the start of the next
                            ' call.
                            _isInitializing = True
                            Me.TxtTaskName.Focus()
                        End If
                    ElseIf _foldersMode Then
                        ' Folders-only step 3: export options load from _exportOptions, and
                        ' RequiresDeliveryValidation marks that delivery settings must be checked.
                        LoadSettings(_exportOptions)
                        fraExportSettings.Visible = True
                        ChkExport.Focus()
                        RequiresDeliveryValidation = True
                    End If

                Case 4
                    ' Folders-only step 4 is the schedule screen. It uses the same SelectedIndex
                    ' -1 rule as the other schedule steps.
                    If _foldersMode AndAlso Not AccountSelectionRequired Then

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
                        Me.TxtTaskName.Focus()
                    End If
                    ' Account-selection step 4 is the export settings screen.
                    If AccountSelectionRequired = True Then

                        LoadSettings(_exportOptions)
                        fraExportSettings.Visible = True
                        ChkExport.Focus()
                        RequiresDeliveryValidation = True
                    End If



                Case 5
                    ' Account-selection step 5 is the schedule screen.
                    If AccountSelectionRequired Then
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
                        Me.TxtTaskName.Focus()
                    End If
                    ' Folders-only step 5 is the last step. It writes the folders and report
                    ' options to the TempScheduleInfo table, then shows the summary.
                    If _foldersMode AndAlso Not AccountSelectionRequired Then
                        SaveSharedFolders(lvwFolders, tvwReports.SelectedNode.Name, Trim(TxtTaskName.Text), _collectedFolders, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"), MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo")), MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo"))
                        ' Passes the checkbox states as Booleans and the validation flag as
                        ' "Y"/"N". The next argument is "Y" when the custom option is not
                        ' selected, meaning the default option is used. The mail server, subject,
                        ' body and addresses come from the Validation properties.
                        SaveFolderPermBuiltinReportLevelOptions(IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"), MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo")), tvwReports.SelectedNode.Name, chkHideIdenticalPermissions.CheckState = CheckState.Checked, MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo"), chkIncludeMembership.CheckState = CheckState.Checked, chkIncludeSid.CheckState = CheckState.Checked, IIf(chkValidateError.Checked, "Y", "N"), IIf(CustomOptionRadio.Checked = False, "Y", "N"), ValidationMailServer, ValidationMailSubject, ValidationMailBody, ValidationFromAddress, ValidationToAddress)
                        FillSummary()
                        fraSummary.Visible = True
                        Me.txtSchedule.Focus()

                    End If



                Case 6
                    If AccountSelectionRequired Then
                        ' Account-selection step 6 saves folders, report options and then the
                        ' selected accounts, all to TempScheduleInfo, before filling the summary.
                        SaveSharedFolders(lvwFolders, tvwReports.SelectedNode.Name, Trim(TxtTaskName.Text), _collectedFolders, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"), MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo")), MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo"))
                        SaveFolderPermBuiltinReportLevelOptions(IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"), MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo")), tvwReports.SelectedNode.Name, chkHideIdenticalPermissions.CheckState = CheckState.Checked, MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo"), chkIncludeMembership.CheckState = CheckState.Checked, chkIncludeSid.CheckState = CheckState.Checked, IIf(chkValidateError.Checked, "Y", "N"), IIf(CustomOptionRadio.Checked = False, "Y", "N"), ValidationMailServer, ValidationMailSubject, ValidationMailBody, ValidationFromAddress, ValidationToAddress)
                        SaveSelectedAccounts(Trim(TxtTaskName.Text), tvwReports.SelectedNode.Name, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"), MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo")), MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo"))
                        FillSummary()
                        fraSummary.Visible = True
                        Me.txtSchedule.Focus()

                    End If

                ' Step 7 has no panel. Neither path sets _totalSteps above 6.
                Case 7

            End Select

            ' Reaching the last step relabels Next to "&Finish", so the next call takes the save
            ' branch at the top. _finishPending is cleared until that save runs.
            If _currentStep = _totalSteps Then
                cmdNext.Text = "&Finish"
                _finishPending = False
            End If

            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

            LockWindowUpdate(0)
        End If

    End Sub

    ''' <summary>
    ''' Returns False with taskName empty if the scheduler COM component cannot be created.
    ''' Otherwise it returns True with the first free name. On Error Resume Next makes error checks
    ''' depend on Err.Number, so Err is cleared before the creation is tested.
    ''' </summary>
    Private Function TryGetUniqueTempTaskName(ByRef taskName As String) As Boolean
        On Error Resume Next
        Dim keepSearching As Boolean
        Dim taskIndex As Short
        Dim scheduler As Object

        ' These defaults are what the caller gets if the function exits early.
        TryGetUniqueTempTaskName = False
        taskName = ""
        Err.Clear()
        ' The component is created by its ProgID through late binding. A creation failure is shown
        ' to the user, logged, and ends the function.
        scheduler = CreateObject("ARKWEScheduleMgr.JobScheduler")
        If Err.Number <> 0 Then
            MsgBox("Unable to load the schedule component. ARKWE may not work properly.", MsgBoxStyle.Critical, "ARKWE")
            WriteToLog(Err.Number, Err.Description, "PowerExport", "GetUniqueTempTaskName")
            Err.Clear()
            Exit Function
        End If
        taskIndex = 0
        keepSearching = True
        ' The loop ends only through Exit Do, which happens when IsTaskExists reports the name is
        ' not taken.
        Do While keepSearching
            ' Names run "__@ARKVolatileTask0@__", "__@ARKVolatileTask1@__", and so on, taking the
            ' lowest index not in use.
            taskName = "__@ARKVolatileTask" & taskIndex & "@__"
            If Not IsTaskExists(taskName) Then
                Exit Do
            End If
            taskIndex = taskIndex + 1
        Loop
        ' Reached only after a free name has been stored in taskName.
        TryGetUniqueTempTaskName = True
    End Function


#Region "Windows Form Designer generated code "
#End Region
End Class
End Namespace
