' Drives the pages of a report-export task wizard and saves the task when it finishes.
' NavigateNext hides every page frame, then shows the one for the step already held in
' _currentStep. On the last step it saves the schedule, records the task, purges removed reports,
' writes Schedules.XML and closes the form. Helpers copy checked report nodes from tvwReports into
' the domain, server and criteria trees, clear state on close, and react to schedule and
' report-type options. State shared across calls includes _currentStep, _totalSteps, IsDomainMode,
' IsServerMode, _isInitialLoad, _emailEnabled, _foldersLoaded, _scheduleSettings and
' gTaskSettings.
#Region "Namespaces"

Imports ARKWECommon
Imports ARKWECommon.mGlob

#End Region

Namespace ReportSelection
Partial Friend Class PowerExportForm
	Inherits System.Windows.Forms.Form
	
    ''' <summary>
    ''' Shows the page for _currentStep, or runs the save sequence when the Next button already
    ''' reads "&amp;Finish". That caption is set at the end of an earlier call, once _currentStep
    ''' reaches _totalSteps.
    ''' </summary>
    Private Sub NavigateNext()
        Dim index As Short
        Dim atvwCurrent As System.Windows.Forms.TreeView
        Dim blnMoveToNextControl As Boolean
        Dim lAccessType As String
        Dim SQLDatabaseCreation As Boolean
        Dim EnumerationMode As Integer

        ' The wait cursor is set only on the finishing pass. The step-page path resets the cursor
        ' to Default near the end of this method.
        If cmdNext.Text = "&Finish" Then
            Cursor.Current = Cursors.WaitCursor
        End If

        _isInitializing = False
        ' Redraw stays suspended while frames are toggled. Both exit paths, the Finish branch and
        ' the normal end, release it with LockWindowUpdate(0).
        DomainTreeBuilder.LockWindowUpdate(Me.Handle.ToInt32)

        UpdateActionLabel()

        UpdateDescription()

        'hide all frames
        fraReportType.Visible = False

        fraReports.Visible = False

        fraDomainReport.Visible = False

        fraServerReport.Visible = False

        fraExportSettings.Visible = False

        fraCriteria.Visible = False

        fraScheduleSettings.Visible = False

        fraSummary.Visible = False

        fraServerSelForUserList.Visible = False

        fraUserListSelection.Visible = False

        fraServerSelForShareList.Visible = False


        If cmdNext.Text = "&Finish" Then
            'display Summary
            fraSummary.Visible = True

            'save info
            gTaskSettings.IsDirty = True

            ' The trimmed task name goes into both gTaskSettings and _scheduleSettings. The task
            ' type is Standard when IsDeliveryOnly, otherwise Builtin.
            gTaskSettings.TaskName = Trim$(TxtTaskName.Text)
            _scheduleSettings.m_strTaskName = Trim$(TxtTaskName.Text)
            gTaskSettings.TaskType = IIf(IsDeliveryOnly, DomainTreeBuilder.TaskType.TaskTypeStandard, DomainTreeBuilder.TaskType.TaskTypeBuiltin)
            _scheduleSettings.m_strTaskParameters = Trim(Me.TxtTaskName.Text)

            ' The SaveSchedule result gates every later save step, and TaskError stores its
            ' inverse. On failure the form stays open, but redraw is still released and
            ' _finishPending is still set.
            blnMoveToNextControl = SaveSchedule(gTaskSettings.Mode)

            gTaskSettings.TaskError = Not blnMoveToNextControl

            If blnMoveToNextControl Then

                ' Only Create mode inserts a row into tblScheduleMain. Edit mode passes the task
                ' name to PurgeRemovedReports, while Create passes an empty name.
                If gTaskSettings.Mode = "Create" Then
                    SaveTaskInDatabase(Trim$(TxtTaskName.Text), IsDeliveryOnly)
                End If

                If gTaskSettings.Mode <> "Create" Then
                    PurgeRemovedReports(cboReports, IsDeliveryOnly, Trim$(TxtTaskName.Text), gTaskSettings.HasCustomData)
                Else
                    PurgeRemovedReports(cboReports, IsDeliveryOnly, "", gTaskSettings.HasCustomData)
                End If

                If IsDomainMode = True Then
                    RenameTreeNodes(tvwDomainReports, IsDeliveryOnly, False)
                End If

                If IsServerMode = True Then
                    RenameTreeNodes(tvwServerReports, IsDeliveryOnly, False)
                End If


                SQLDatabaseCreation = CBool(IIf(gTaskSettings.TaskType = DomainTreeBuilder.TaskType.TaskTypeStandard, True, False))

                ' Both list-selection flags are cleared before MoveDataForTaskEx copies the dialog
                ' data into gTaskSettings.
                gTaskSettings.HasReportRequiringSharesListSelection = False
                gTaskSettings.HasReportRequiringUsersListSelection = False
                'move dialog data to global type variable
                DomainTreeBuilder.MoveDataForTaskEx("Source", gTaskSettings)

                ' Backend 0 maps to "MDB" and 1 to "SQL". The creation flag is True only for SQL
                ' with MultipleDB. Any other backend value leaves the access type empty and the
                ' flag False.
                lAccessType = String.Empty
                SQLDatabaseCreation = False
                If ADConnectionManager.BackEndDatabase = 0 Then
                    lAccessType = "MDB"
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    lAccessType = "SQL"
                    If ADConnectionManager.SQLDatabaseCreation = mGlob.SQLDatabaseCreation.MultipleDB Then
                        SQLDatabaseCreation = True
                    Else
                        SQLDatabaseCreation = False
                    End If
                End If

                ' EnumerationMode stays 0 unless the manager reports 1.
                If ADConnectionManager.EnumerationMode = 0 Then
                    EnumerationMode = 0
                ElseIf ADConnectionManager.EnumerationMode = 1 Then
                    EnumerationMode = 1
                End If

                If gTaskSettings.Mode = "Create" Then
                    MsgBox("Task created successfully.", MsgBoxStyle.Information, "ARKWE")
                Else
                    MsgBox(mGlob.Quotes(Trim$(TxtTaskName.Text)) & " has been updated.", MsgBoxStyle.Information, "ARKWE")
                End If

                ' Runs after the confirmation message and writes the per-task settings into
                ' Schedules.XML, at the path CurrentPath resolves.
                CheckandCreateTaskSettings(CurrentPath("Schedules.XML", True), Trim$(TxtTaskName.Text), lAccessType, SQLDatabaseCreation, EnumerationMode)
            End If

            DomainTreeBuilder.LockWindowUpdate(0)
            ' Close is called only when the schedule saved. Otherwise the user stays on the
            ' summary page.
            _finishPending = True
            If blnMoveToNextControl Then
                Close()
            End If
            Exit Sub
        End If

        'LOCAL INDEX FOR WHICH FRAME TO MAKE VISIBLE
        Select Case _currentStep
            ' Report categories and scheduled reports load only once, guarded by _emailEnabled.
            ' OnReportTypeChanged resets that flag so that changing the type reloads them. Back is
            ' disabled on this first page.
            Case 1 'move to Choose Report page
                Dim lSeq As String
                If Not _emailEnabled Then
                    LoadReportCategories()
                    lSeq = "unchecked"
                    LoadScheduledReports(lSeq)
                    UpdateNextButtonState()
                    _emailEnabled = True
                End If

                cmdBack.Enabled = False


                fraReports.Visible = True
                fraReports.BringToFront()

            ' On the first visit, this builds the report list and derives the modes from checked
            ' nodes. _totalSteps becomes 6 when both modes are on, otherwise 5. Domain only gives
            ' 1 reports, 2 domain, 3 export, 4 schedule, 5 summary. Both modes give 2 domain, 3
            ' server, 4 export, 5 schedule, 6 summary.
            Case 2 'Move to the appropriate Top level page
                If _isInitialLoad = True Then
                    PopulateReportList()

                    ' The domain check starts at the first child of "Domains", while the server
                    ' check passes the "Servers Reports" node itself.
                    IsDomainMode = IsNodeOrChildChecked(tvwReports.Nodes("Domains").FirstNode, 3)

                    IsServerMode = IsNodeOrChildChecked(tvwReports.Nodes("Servers Reports"), 3)

                    'set buttons
                    _totalSteps = CShort(IIf(IsDomainMode = True And IsServerMode = True, 6, 5))

                    lblInfo.Text = "Step " & _currentStep & " of " & _totalSteps

                    UpdateActionLabel()
                    UpdateDescription()

                    If IsDomainMode = True Then
                        RefreshDomainTree(True)

                    End If

                    If IsServerMode = True Then
                        LoadServerReports(True)

                    End If

                End If

                ' When both modes are on, the domain page comes first and the server page follows
                ' in step 3.
                If IsDomainMode Then
                    fraDomainReport.Visible = True
                    tvwDomainReports.Focus()
                    atvwCurrent = tvwDomainReports
                    index = 0

                Else
                    fraServerReport.Visible = True
                    tvwServerReports.Focus()
                    atvwCurrent = tvwServerReports
                    index = 1
                End If

                ' When ValidateTreeSelection returns False, this loads the schedule rows for the
                ' selected node into the matching grid. It reads atvwCurrent.SelectedNode.Name, so
                ' a node must be selected.
                If ValidateTreeSelection(atvwCurrent, IsDeliveryOnly) = False Then
                    If IsDomainMode = True Then
                        LoadDomainScheduleRows(grdDomains, atvwCurrent.SelectedNode.Name, IsDeliveryOnly)
                    Else
                        LoadComputerScheduleRows(grdServers, atvwCurrent.SelectedNode.Name, IsDeliveryOnly)
                    End If

                End If

                ' Cleared so later visits to step 2 show the trees without rebuilding them.
                If _isInitialLoad Then
                    _isInitialLoad = False
                End If

            ' In two-mode runs this step is the server page. Rows load only if
            ' AddServerReportNodes added a checked node (_foldersLoaded), and the flag is then
            ' cleared so this happens once.
            Case 3
                If Me.IsDomainMode = True And Me.IsServerMode = True Then
                    'see if servers page needs to be displayed 1st
                    fraServerReport.Visible = True
                    tvwServerReports.Focus()
                    atvwCurrent = tvwServerReports
                    index = 1
                    If _foldersLoaded = True Then
                        If ValidateTreeSelection(atvwCurrent, IsDeliveryOnly) = False Then
                            LoadComputerScheduleRows(grdServers, atvwCurrent.SelectedNode.Name, IsDeliveryOnly)
                        End If
                        _foldersLoaded = False
                    End If

                Else
                    ' In single-mode runs step 3 is the export page. Opening it marks delivery
                    ' settings for validation.
                    LoadSettings(_exportOptions)
                    'move to the Export settings page
                    fraExportSettings.Visible = True
                    ChkExport.Focus()

                    RequiresDeliveryValidation = True
                End If

            Case 4 'export settings or schedule time page
                If Me.IsDomainMode = True And Me.IsServerMode = True Then
                    LoadSettings(_exportOptions)
                    'move to the Export settings page
                    fraExportSettings.Visible = True
                    ChkExport.Focus()

                    RequiresDeliveryValidation = True

                Else
                    ' The schedule is rebuilt only when no schedule is picked in cboScheduleTask,
                    ' here and in step 5.
                    If cboScheduleTask.SelectedIndex = -1 Then
                        ' A fresh ScheduleSettings replaces any earlier one, unless the user
                        ' picked a schedule in cboScheduleTask. Create mode loads defaults, and
                        ' edit mode loads the stored task by trimmed name.
                        _scheduleSettings = New ScheduleSettings()
                        If gTaskSettings.Mode = "Create" Then
                            LoadDefaultSchedule(_scheduleSettings)
                        Else
                            LoadTaskDetails(Trim$(TxtTaskName.Text), _scheduleSettings)
                        End If
                        UpdateScheduleLabel()
                    End If

                    fraScheduleSettings.Visible = True
                    TxtTaskName.Focus()

                    ' Set after the schedule page is shown. Every call to NavigateNext resets it
                    ' to False at the start.
                    _isInitializing = True
                End If

            Case 5 'schedule time page or summary page
                If Me.IsDomainMode = True And Me.IsServerMode = True Then
                    If cboScheduleTask.SelectedIndex = -1 Then
                        _scheduleSettings = New ScheduleSettings()
                        If gTaskSettings.Mode = "Create" Then
                            LoadDefaultSchedule(_scheduleSettings)
                        Else
                            LoadTaskDetails(Trim$(TxtTaskName.Text), _scheduleSettings)
                        End If
                        UpdateScheduleLabel()
                    End If

                    fraScheduleSettings.Visible = True
                    TxtTaskName.Focus()

                    _isInitializing = True

                Else
                    ' In single-mode runs step 5 is the last page, the summary.
                    FillSummary()
                    fraSummary.Visible = True
                    txtSchedule.Focus()

                End If

            ' This step is reached only when both modes are on, giving 6 steps.
            Case 6 'show summary page
                FillSummary()
                fraSummary.Visible = True
                txtSchedule.Focus()

        End Select

        'enable/disable Finish button
        If _currentStep = _totalSteps Then
            ' Switching the caption makes the next call take the Finish branch. _finishPending is
            ' cleared until that save runs.
            cmdNext.Text = "&Finish"
            _finishPending = False
        End If

        Cursor.Current = Cursors.Default

        DomainTreeBuilder.LockWindowUpdate(0)

    End Sub

	''' <summary>
	''' Inserts one row (task name, task type) into the schedule main table over ADO. The table name
	''' is the GetSQLTablesName prefix plus the resource name; the resource name is empty for the
	''' MDB backend. The caller passes IsDeliveryOnly as e_IsInventory, which selects "Inventory"
	''' and otherwise "Built-in".
	''' </summary>
	Private Sub SaveTaskInDatabase(ByRef e_TaskName As String, ByRef e_IsInventory As Boolean)
		' Any error is logged under "SaveTaskInDB" and jumps to ExitHandler, which closes the
		' connection with the helper that matches the backend.
		On Error GoTo ErrorHandler
		Dim blnConnected As Boolean
		Dim objConnection As Object = Nothing
		Dim objCommand As Object
		blnConnected = False
		Dim lTableResName As String = String.Empty

		If ADConnectionManager.BackEndDatabase = 0 Then
			objConnection = CreateObject("ADODB.Connection")
			blnConnected = OpenConnection(objConnection, MainModule.GObj_DataHandler.DbName("Schedule"))
		ElseIf ADConnectionManager.BackEndDatabase = 1 Then
			blnConnected = mGlob.OpenDBConnectionEx(objConnection, MainModule.GObj_DataHandler.SingleSQLDbName("Schedule"))
			lTableResName = MainModule.GObj_DataHandler.GetTableResName("Schedule")
		End If

		Dim lTaskType As String = CStr(IIf(e_IsInventory, "Inventory", "Built-in"))

		If blnConnected Then
			objCommand = CreateObject("ADODB.Command")
			objCommand.ActiveConnection = objConnection
			' The INSERT has no column list, so the table's columns must be exactly the task name
			' and the task type, in that order.
			objCommand.CommandText = "Insert Into [" & ADConnectionManager.GetSQLTablesName() & lTableResName & "tblScheduleMain] Values (?, ?)"
			' 202 is adVarWChar and 1 is adParamInput. The size is forced to at least 1, so an
			' empty name still declares a valid parameter length.
			objCommand.Parameters.Append(objCommand.CreateParameter("TaskName", 202, 1, Math.Max(1, Len(e_TaskName)), e_TaskName))
			objCommand.Parameters.Append(objCommand.CreateParameter("TaskType", 202, 1, Len(lTaskType), lTaskType))
			objCommand.Execute(, , adExecuteNoRecords)

			If ADConnectionManager.BackEndDatabase = 0 Then
				CloseConnection(objConnection)
			Else
				mGlob.CloseDBConnectionEx(objConnection)
			End If
		End If

' Reached on both the success path and the error path.
ExitHandler:
		If ADConnectionManager.BackEndDatabase = 0 Then
			CloseConnection(objConnection)
			Exit Sub
		End If
		mGlob.CloseDBConnectionEx(objConnection)
		Exit Sub

ErrorHandler:
		WriteToLog(Err.Number, Err.Description, "frmPowerExport", "SaveTaskInDB")
		Resume ExitHandler

	End Sub

	''' <summary>
	''' Rebuilds e_Trv with a "Domains" and/or "Servers Reports" top node, depending on the modes.
	''' Each top node gets one child per node in tvwDomainReports or tvwServerReports.
	''' </summary>
	Private Sub PopulateReportTree(ByRef e_Trv As Object)
		Dim Counter As Short
		Dim lTrvNode As System.Windows.Forms.TreeNode

		e_Trv.Nodes.Clear()

		If IsDomainMode = True Then

			lTrvNode = e_Trv.Nodes.Add("Domains", "Domain Reports", "computers", "computers")

			For Counter = 0 To tvwDomainReports.Nodes.Count - 1
				lTrvNode.Nodes.Add(tvwDomainReports.Nodes(Counter).Name, tvwDomainReports.Nodes(Counter).Text, "report", "report")
			Next

			lTrvNode.Expand()

		End If

		If IsServerMode = True Then
			lTrvNode = e_Trv.Nodes.Add("Servers Reports", "Server Reports", "computer", "computer")

			For Counter = 0 To tvwServerReports.Nodes.Count - 1
				lTrvNode.Nodes.Add(tvwServerReports.Nodes(Counter).Name, tvwServerReports.Nodes(Counter).Text, "report", "report")
			Next

			lTrvNode.Expand()

		End If

		DomainTreeBuilder.EnableTreeviewTooltips(e_Trv)


		'SET FOCUS ON FIRST NODE
		If e_Trv.Nodes.Count > 0 Then
			' Selects the first child of the first top node, then replays a click on
			' tvwCriteriaSettings' selected node, whichever tree was passed in.
			If e_Trv.Nodes(0).Nodes.Count > 0 Then
				e_Trv.SelectedNode = e_Trv.Nodes(0).FirstNode
				OnCriteriaNodeClicked(tvwCriteriaSettings, New System.Windows.Forms.TreeNodeMouseClickEventArgs(tvwCriteriaSettings.SelectedNode, System.Windows.Forms.MouseButtons.None, 0, 0, 0))
			End If

		End If

	End Sub
	
	''' <summary>
	''' Gives every column the same width. By operator precedence this is Width/Cols - 1 - (15*Cols
	''' - 1). For example, Width 3000 and Cols 3 give 1000 - 1 - 44 = 955. With Cols 0 the loop does
	''' not run.
	''' </summary>
	Private Sub ResizeGridColumns(ByRef e_DataGrid As Object)

		Dim Counter As Short

		For Counter = 0 To e_DataGrid.Cols - 1
			e_DataGrid.set_ColWidth(Counter, e_DataGrid.Width / e_DataGrid.Cols - 1 - (15 * e_DataGrid.Cols - 1))
		Next


	End Sub

	''' <summary>
	''' Walks e_CurrentNode and its following siblings and adds only the checked ones to e_Trv. The
	''' key is always the node Name. The display text is the Name when e_UseDatabaseIndex is set,
	''' otherwise the Text, mapped through GetDisplayTabNameFromInternalTabName. Because
	''' e_CurrentNode is ByRef, the caller's variable ends as Nothing.
	''' </summary>
	Private Sub AddCheckedReportNodes(ByRef e_Trv As Object, ByRef e_CurrentNode As System.Windows.Forms.TreeNode, ByRef e_UseDatabaseIndex As Boolean)

		Do While Not e_CurrentNode Is Nothing
			Dim CurrentNode As System.Windows.Forms.TreeNode

			Dim lKey As String
			Dim lTextDisplay As String

			With e_Trv

				If e_UseDatabaseIndex = True Then
					lTextDisplay = e_CurrentNode.Name
					lKey = e_CurrentNode.Name
				Else
					lTextDisplay = e_CurrentNode.Text
					lKey = e_CurrentNode.Name
				End If


				If e_CurrentNode.Checked = True Then
					CurrentNode = Nothing

					lTextDisplay = DomainTreeBuilder.GetDisplayTabNameFromInternalTabName(lTextDisplay)

					CurrentNode = .Nodes.Add(lKey, lTextDisplay, "report", "report")

				End If
				e_CurrentNode = e_CurrentNode.NextNode

			End With
		Loop
	End Sub
	
	''' <summary>
	''' Sets the title boxes and mode flags from the report selected in tvwReports. With no
	''' selection, both flags stay False and the titles stay empty.
	''' </summary>
	Private Sub UpdatePermissionsReportTitles()
		txtPermissionsReportTitle0.Text = ""
		txtPermissionsReportTitle1.Text = ""
		txtPermissionsReportTitle2.Text = ""

		AccountSelectionRequired = False
		_foldersMode = False

		Dim lReportIndex As Short
		Dim lCurrentNode As System.Windows.Forms.TreeNode
		lCurrentNode = tvwReports.SelectedNode

		If Not lCurrentNode Is Nothing Then
			Dim lReportTitle As String
			Dim lReportUniqueID As String
			lReportTitle = lCurrentNode.Text
			lReportUniqueID = lCurrentNode.Name

			' The node Name must be "Report" followed by a number; otherwise CShort throws. For
			' example, "Report205" gives 205.
			lReportIndex = CShort(Replace(lReportUniqueID, "Report", ""))

			AccountSelectionRequired = False
			_foldersMode = False

			' Indexes above 220 require account selection, and 201 to 219 switch on folders mode.
			' Indexes of 220 or of 200 and below set neither flag.
			If (lReportIndex > 220) And lReportIndex Then
				AccountSelectionRequired = True
			ElseIf lReportIndex > 200 And lReportIndex < 220 Then
				_foldersMode = True
			End If

			txtPermissionsReportTitle0.Text = lCurrentNode.Text
			txtPermissionsReportTitle1.Text = lCurrentNode.Text
			txtPermissionsReportTitle2.Text = lCurrentNode.Text
		End If

	End Sub
	
	''' <summary>
	''' Rebuilds tvwServerReports from the checked report nodes.
	''' </summary>
	Private Sub LoadServerReports(ByRef blnOnLoadEvent As Boolean)

		'**********PURPOSE***********
		'This procedure fills the server reports treeview
		'with the reports checked in the Reports treeview
		Dim lCurrentNode As System.Windows.Forms.TreeNode = Nothing

		tvwServerReports.Nodes.Clear()

		' On load, the walk starts at the first child under "Servers Reports" and passes each
		' node's FirstNode, so the nodes added are the checked grandchildren. Otherwise it starts
		' at the first root node, unless _lastErrorMessage is "Domains".
		If blnOnLoadEvent = True Then
			lCurrentNode = tvwReports.Nodes("Servers Reports").FirstNode
		Else
			If _lastErrorMessage <> "Domains" Then
				lCurrentNode = tvwReports.Nodes(0)
			End If
		End If
		Do While Not lCurrentNode Is Nothing
			AddServerReportNodes(tvwServerReports, lCurrentNode.FirstNode, blnOnLoadEvent)

			lCurrentNode = lCurrentNode.NextNode
		Loop

	End Sub
	
	''' <summary>
	''' Works like AddCheckedReportNodes, but also sets _foldersLoaded when any checked node is
	''' added. Afterwards it selects the first node of e_Trv and replays a click on
	''' tvwServerReports. LoadServerReports calls it once per category, so this selection repeats
	''' each time.
	''' </summary>
	Private Sub AddServerReportNodes(ByRef e_Trv As Object, ByRef e_CurrentNode As System.Windows.Forms.TreeNode, ByRef e_UseDatabaseIndex As Boolean)

		Do While Not e_CurrentNode Is Nothing
			Dim CurrentNode As System.Windows.Forms.TreeNode

			Dim lKey As String
			Dim lTextDisplay As String

			With e_Trv

				If e_UseDatabaseIndex = True Then
					lTextDisplay = e_CurrentNode.Name
					lKey = e_CurrentNode.Name
				Else
					lTextDisplay = e_CurrentNode.Text
					lKey = e_CurrentNode.Name
				End If


				If e_CurrentNode.Checked = True Then

					lTextDisplay = DomainTreeBuilder.GetDisplayTabNameFromInternalTabName(lTextDisplay)

					CurrentNode = .Nodes.Add(lKey, lTextDisplay, "report", "report")

					_foldersLoaded = True

				End If
				e_CurrentNode = e_CurrentNode.NextNode
			End With
		Loop

		DomainTreeBuilder.EnableTreeviewTooltips(e_Trv)


		'SET FOCUS ON FIRST NODE
		If e_Trv.Nodes.Count > 0 Then
			e_Trv.SelectedNode = e_Trv.Nodes(0)
			OnServerNodeMouseClick(tvwServerReports, New System.Windows.Forms.TreeNodeMouseClickEventArgs(tvwServerReports.SelectedNode, System.Windows.Forms.MouseButtons.None, 0, 0, 0))
		End If

	End Sub

	''' <summary>
	''' Drops the per-form settings objects and clears the shared mail fields on DomainTreeBuilder,
	''' so the next opening of the form starts empty. Errors here are ignored.
	''' </summary>
	Private Sub OnFormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
		On Error Resume Next

		_scheduleSettings = Nothing
		_reportSettings = Nothing
		_exportOptions = Nothing
		_additionalMailSettings = Nothing
		_backupSettings = Nothing

		DomainTreeBuilder.strfromaddress = String.Empty
		DomainTreeBuilder.strmailbody = String.Empty
		DomainTreeBuilder.strmailserver = String.Empty
		DomainTreeBuilder.strmailsubject = String.Empty

		ClearCollection(_collectedFolders)

		ClearCollection(_reportCache)

	End Sub
	
	''' <summary>
	''' Removes item 1 repeatedly, since VB Collection indexes start at 1, until the collection is
	''' empty. Through ByRef it then sets the caller's reference to Nothing. A Nothing argument
	''' returns at once.
	''' </summary>
	Private Sub ClearCollection(ByRef e_Collection As Collection)

		If e_Collection Is Nothing Then
			Exit Sub

		End If

		Do While e_Collection.Count > 0
			e_Collection.Remove(1)
		Loop

		e_Collection = Nothing

	End Sub
	
	Private Sub OnMonthDayCheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OptDay.CheckedChanged
		' Acts only after initialization and only for the button being checked. It switches to
		' day-of-month mode by disabling the weekday and week-ordinal combos and enabling
		' UDMonthDay.
		If _isInitialized AndAlso eventSender.Checked Then

			Me.UpdateScheduleLabel()
			cboday.Enabled = False
			cboday.BackColor = System.Drawing.SystemColors.Control
			WeekOrdinalCombo.Enabled = False
			WeekOrdinalCombo.BackColor = System.Drawing.SystemColors.Control
			UDMonthDay.Enabled = True

		End If

	End Sub
	
	''' <summary>
	''' Tells the two option buttons apart by TabIndex, 82 or 84. optReportType0.Tag remembers the
	''' caption of the last type applied, so choosing the same type again keeps the trees.
	''' </summary>
	Private Sub OnReportTypeChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optReportType1.CheckedChanged, optReportType0.CheckedChanged
		If eventSender.Checked Then
			Dim intPreviousSel As Short
			intPreviousSel = eventSender.TabIndex

			Select Case (intPreviousSel)
				Case 82
					If optReportType0.Tag <> optReportType0.Text Then
						optReportType0.Tag = optReportType0.Text

						' IsDeliveryOnly is True only for the button with TabIndex 82. Clearing
						' both trees and _emailEnabled makes step 1 reload the report lists.
						IsDeliveryOnly = intPreviousSel = 82

						' Clear Treeviews.
						tvwDomainReports.Nodes.Clear()
						tvwServerReports.Nodes.Clear()
						' Treeviews should be reinitalized.
						_emailEnabled = False
					End If
				Case 84
					If optReportType0.Tag <> optReportType1.Text Then

						optReportType0.Tag = optReportType1.Text


						IsDeliveryOnly = intPreviousSel = 82


						' Clear Treeviews.
						tvwDomainReports.Nodes.Clear()
						tvwServerReports.Nodes.Clear()
						' Treeviews should be reinitalized.
						_emailEnabled = False
					End If
			End Select

			cmdNext.Enabled = True

			' A provisional count: 6 for TabIndex 82, otherwise 7. NavigateNext step 2 recomputes
			' it from the modes on the first load.
			_totalSteps = CShort(IIf(intPreviousSel = 82, 6, 7))
		End If

	End Sub

End Class
End Namespace
