' Partial form class for a multi-step report export wizard. Its handlers react to control changes
' by enabling dependent controls, reloading the report tree or account lists, and recomputing the
' schedule summary through UpdateScheduleLabel. Form fields such as _currentStep, _totalSteps,
' _finishPending, _isSummaryShown and _isInitialized carry state between the handlers.
' SaveSettings and LoadSettings move export, print and e-mail options between a
' ReportExportSettings value and the controls, so a change to one usually needs a matching change
' to the other. The properties expose mail validation text and selection maps to callers through
' private backing fields.
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Namespace ReportSelection
Partial Friend Class PowerExportForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shown only when the schedule type combo is at index 6; FrmScheduleInfo2 below is shown only
    ''' at index 2.
    ''' </summary>
    Public WithEvents FrmScheduleInfo4 As System.Windows.Forms.GroupBox
    Public WithEvents FrmScheduleInfo2 As System.Windows.Forms.GroupBox
    Public WithEvents fraScheduleSettings As System.Windows.Forms.Panel
    Public WithEvents cmdImportFolderUNCPathFromFile As System.Windows.Forms.Button
    Public WithEvents fraServerSelForShareList As System.Windows.Forms.Panel
    Public WithEvents chkHideIdenticalPermissions As System.Windows.Forms.CheckBox
    Public WithEvents chkSelectAllFolders As System.Windows.Forms.CheckBox
    Public WithEvents txtPermissionsReportTitle2 As System.Windows.Forms.TextBox
    Public WithEvents cmdAddFolder As System.Windows.Forms.Button
    Public WithEvents txtFolderPath As System.Windows.Forms.TextBox
    Public WithEvents cmdEditFolderSettings As System.Windows.Forms.Button
    Public WithEvents cmdDomainList3 As System.Windows.Forms.Button
    Public WithEvents lvwFolders As System.Windows.Forms.ListView
    Public WithEvents lblHideIdenticalPerm As System.Windows.Forms.Label
    Public WithEvents Label25 As System.Windows.Forms.Label
    Public WithEvents Label21 As System.Windows.Forms.Label
    Public WithEvents Frame12 As System.Windows.Forms.GroupBox
    Public WithEvents chkGlobalGroup As System.Windows.Forms.CheckBox
    Public WithEvents chkLocalGroup As System.Windows.Forms.CheckBox
    Public WithEvents chkUser As System.Windows.Forms.CheckBox
    Public WithEvents cmdShowAccounts As System.Windows.Forms.Button
    Friend WithEvents ChkReportOption As System.Windows.Forms.CheckBox
    Public WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents HelpToolTip2 As System.Windows.Forms.ToolTip
    ''' <summary>
    ''' The Validation* properties pass values straight through to their backing fields with no
    ''' checks, so Nothing or empty strings are stored as given.
    ''' </summary>
    Public Property ValidationMailSubject() As String
        Get
            Return _ValidationMailSubject
        End Get
        Set(ByVal value As String)
            _ValidationMailSubject = value
        End Set
    End Property
    Public Property ValidationFromAddress() As String
        Get
            Return _ValidationFromAddress
        End Get
        Set(ByVal value As String)
            _ValidationFromAddress = value
        End Set
    End Property
    Public Property ValidationToAddress() As String
        Get
            Return _ValidationToAddress
        End Get
        Set(ByVal value As String)
            _ValidationToAddress = value
        End Set
    End Property
    Public Property ValidationMailBody() As String
        Get
            Return _ValidationMailBody
        End Get
        Set(ByVal value As String)
            _ValidationMailBody = value
        End Set
    End Property
    Public Property ValidationMailServer() As String
        Get
            Return _ValidationMailServer
        End Get
        Set(ByVal value As String)
            _ValidationMailServer = value
        End Set
    End Property
    ''' <summary>
    ''' Stores and returns the integer held in _attemptCount unchanged, with no range check.
    ''' </summary>
    Public Property DCOption() As Integer

        Get
            Return _attemptCount
        End Get

        Set(ByVal Value As Integer)
            _attemptCount = Value
        End Set

    End Property
    ''' <summary>
    ''' Returns the same dictionary instance that was assigned, so callers that change its entries
    ''' change what this form sees.
    ''' </summary>
    Public Property SelectedDC() As Dictionary(Of String, String)


        Get
            Return _reportNameMap
        End Get

        Set(ByVal Value As Dictionary(Of String, String))
            _reportNameMap = Value
        End Set

    End Property
    Public Property SelectedWk() As Dictionary(Of String, String)
        Get
            Return _serverNameMap
        End Get

        Set(ByVal Value As Dictionary(Of String, String))
            _serverNameMap = Value
        End Set
    End Property
    ''' <summary>
    ''' Declared WithEvents so that Handles clauses can subscribe to events of the progress dialog
    ''' controller.
    ''' </summary>
    Private WithEvents mobjProcessingDialog As ProgressDialogController
    ''' <summary>
    ''' Read when the built-in category is chosen, to reselect the tree node whose key equals this
    ''' value; the value is kept in _lastErrorMessage.
    ''' </summary>
    Public Property SelectedBuiltinReportName() As String
        Get
            Return _lastErrorMessage
        End Get
        Set(ByVal Value As String)
            _lastErrorMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting ColumnCount to 0 first drops any existing columns, so repeated calls always leave
    ''' exactly six fresh columns; wrapping lets the two-line Export Folder header and long cell
    ''' values show in full.
    ''' </summary>
    Private Sub InitializeReportGrid()


        With grdSummary
            .ColumnCount = 0
            .DefaultCellStyle.WrapMode = DataGridViewTriState.True
            .ColumnCount = 6
            .Columns(0).HeaderText = "Report Name"
            .Columns(1).HeaderText = "Servers/Domains"
            .Columns(2).HeaderText = "Export As"
            .Columns(3).HeaderText = "Export Folder" & vbCrLf & "(Export Path\Task Name)"
            .Columns(4).HeaderText = "Printer"
            .Columns(5).HeaderText = "E-mail"
        End With
    End Sub
    ''' <summary>
    ''' A change of day and a change of week ordinal both only refresh the schedule summary text.
    ''' </summary>
    Private Sub OnSettingsChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboday.SelectedIndexChanged
        UpdateScheduleLabel()
    End Sub
    Private Sub OnRefreshRequested(ByVal sender As Object, ByVal e As System.EventArgs) Handles WeekOrdinalCombo.SelectedIndexChanged
        UpdateScheduleLabel()
    End Sub
    ''' <summary>
    ''' Resets the three info labels, then fills them and the report tree according to the chosen
    ''' category; any code other than 1 or 2 is treated as having no category selected.
    ''' </summary>
    Private Sub OnReportCategoryChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboReportCategory.SelectedIndexChanged
        lblAction.Text = ""
        lblDescription.Text = ""
        lblInfo.Text = ""
        Dim reportCategory As Short
        ' The category code comes from the item data of the selected entry, not from its position
        ' in the list.
        reportCategory = CShort(VB6.GetItemData(cboReportCategory, cboReportCategory.SelectedIndex))
        Const BuiltinReportsCategory As Short = 1
        Const PermissionsReportsCategory As Short = 2
        Select Case reportCategory
            Case BuiltinReportsCategory
                lblInfo.Text = "Step " & _currentStep & " of " & _totalSteps
                UpdateActionLabel()
                UpdateDescription()


                ' Built-in and permissions reports use the same tree loader with different
                ' arguments.
                LoadReportTree(reportCategory, True, "unchecked")
                ' The stored name must match a node key in the freshly loaded tree, because
                ' element 0 of the recursive Find result is taken directly.
                If Not ISEmpty(SelectedBuiltinReportName) Then
                    Dim tempNode As TreeNode
                    tempNode = tvwReports.Nodes.Find(SelectedBuiltinReportName, True)(0)
                    tvwReports.SelectedNode = tempNode
                End If

                ' Built-in reports hide the highlight when the tree loses focus, while permissions
                ' reports keep it visible.
                tvwReports.HideSelection = True
            Case PermissionsReportsCategory
                lblInfo.Text = "Step " & _currentStep & " of " & _totalSteps
                UpdateActionLabel2()
                UpdateDescriptionLabel()
                LoadReportTree(reportCategory, False, "Report")
                tvwReports.HideSelection = False
            Case Else
                lblAction.Text = Nothing
                lblDescription.Text = "Note: The reports have been categorized based on the steps that the wizard follows for certain reports. Reports for which the steps are similar have been grouped together."
                lblInfo.Text = SelectCategoryText
                cmdNext.Enabled = False

                ' The lock on the tree handle and the later call with 0 bracket the clear and
                ' placeholder add, so the tree does not repaint in between.
                DomainTreeBuilder.LockWindowUpdate(tvwReports.Handle.ToInt32())
                tvwReports.Nodes.Clear()
                tvwReports.Nodes.Add("No report category selected")
                DomainTreeBuilder.LockWindowUpdate(0)
        End Select
        ' Back is disabled on every branch, and Next is then recomputed because the no-category
        ' branch may have just disabled it.
        cmdBack.Enabled = False
        UpdateNextButtonState()
    End Sub

    ''' <summary>
    ''' Enables the export path label, browse button and text box only while Export is checked.
    ''' </summary>
    Private Sub OnExportCheckChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ChkExport.CheckStateChanged

        ' Hides any tooltip showing on DescriptionBox, so it does not linger after the option
        ' changes.
        If Me.ToolTip1.Active = True Then
            Me.ToolTip1.Hide(DescriptionBox)
        End If
        Dim blnExportChecked As Boolean
        blnExportChecked = (ChkExport.CheckState = System.Windows.Forms.CheckState.Checked)
        lblExportPath.Enabled = blnExportChecked
        CmdBrowse.Enabled = blnExportChecked
        txtExportPath.Enabled = blnExportChecked
        ' Uses the Window color when enabled and the Control color when disabled. The OLE round
        ' trip and CInt are needed because IIf returns Object.
        txtExportPath.BackColor = System.Drawing.ColorTranslator.FromOle(CInt(IIf(blnExportChecked = True, System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Window), System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Control))))
    End Sub
    ''' <summary>
    ''' When _isSummaryShown is set, the flag swallows exactly one check change and clears itself,
    ''' leaving the printer controls as they are.
    ''' </summary>
    Private Sub OnPrintCheckChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ChkPrint.CheckStateChanged
        If _isSummaryShown Then
            _isSummaryShown = False
            Exit Sub
        End If
        If Me.ToolTip1.Active = True Then
            Me.ToolTip1.Hide(DescriptionBox)
        End If
        Dim blnPrintChecked As Boolean
        blnPrintChecked = (ChkPrint.CheckState = System.Windows.Forms.CheckState.Checked)
        lblPrinter.Enabled = blnPrintChecked
        cboPrinters.Enabled = blnPrintChecked
        cboPrinters.BackColor = System.Drawing.ColorTranslator.FromOle(CInt(IIf(blnPrintChecked = True, System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Window), System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Control))))

    End Sub
    ''' <summary>
    ''' Checks or unchecks every folder item to match the select-all box, then assigns the same
    ''' ListView reference back to the field.
    ''' </summary>
    Private Sub OnSelectAllFoldersChanged(ByVal eventSender As System.Object, ByVal eventArgs As EventArgs) Handles chkSelectAllFolders.CheckStateChanged
        Dim uplist As System.Windows.Forms.ListView
        Dim Listcheck As Boolean
        uplist = lvwFolders
        Listcheck = (chkSelectAllFolders.CheckState = System.Windows.Forms.CheckState.Checked)
        ModifyListItemCheckState(uplist, Listcheck)
        lvwFolders = uplist
    End Sub
    ''' <summary>
    ''' On Error Resume Next keeps any dialog failure from surfacing. An empty result, as on cancel,
    ''' keeps the current export path.
    ''' </summary>
    Private Sub BrowseExportFolder(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdBrowse.Click
        On Error Resume Next
        Dim sFolder As String

        sFolder = ActivateDlg(Me.Handle.ToInt32())
        If sFolder <> "" Then
            txtExportPath.Text = sFolder
        End If
    End Sub
    ''' <summary>
    ''' Checks every folder without changing the select-all checkbox.
    ''' </summary>
    Private Sub CheckAllFolders()
        Dim uplist As System.Windows.Forms.ListView
        uplist = lvwFolders
        ModifyListItemCheckState(uplist, True)
        lvwFolders = uplist
    End Sub

    ''' <summary>
    ''' Fills the account list from stored enumeration data, either for the selected tree node or
    ''' for the computers of the chosen profile.
    ''' </summary>
    Private Sub ShowAccounts(ByVal sender As Object, ByVal e As EventArgs) Handles cmdShowAccounts.Click
        Dim Arrselected As List(Of String) = New List(Of String)()
        Dim ComputerList As List(Of String)

        ' At least one of user, global group or local group must be ticked, or the method warns
        ' and stops.
        If chkUser.CheckState = CheckState.Unchecked And chkGlobalGroup.CheckState = CheckState.Unchecked And chkLocalGroup.CheckState = CheckState.Unchecked Then
            MsgBox("Select an account type", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "ARKWE")
            Exit Sub
        End If
        ' The monthly path needs a selected node in tvwReports, since its Name is read directly.
        If MonthlyOptionRadio.Checked Then
            LoadHostList(tvwReports.SelectedNode.Name, "Reports-Enumeration-UserGroups")
            ' IIf picks the enumerator database name by back end: DbName for MDB, SingleSQLDbName
            ' otherwise. Both calls are evaluated, because IIf is a function.
            PopulateHostListView(lvwAccountsList, tvwReports.SelectedNode.Name, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, GObj_DataHandler.DbName("Enumerator"), GObj_DataHandler.SingleSQLDbName("Enumerator")))
        ElseIf WeeklyOptionRadio.Checked Then
            ' The placeholder entry means no profile is chosen, so nothing is loaded.
            If IntervalComboBox2.SelectedItem.ToString() <> "--Select a Profile--" Then
                DomainTreeBuilder.GetComputerListView(IntervalComboBox2.SelectedItem.ToString(), Arrselected)
                ComputerList = New List(Of String)()
                SelectHostsForProfile(Arrselected, "Reports-Enumeration-UserGroups", IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, GObj_DataHandler.DbName("Enumerator"), GObj_DataHandler.SingleSQLDbName("Enumerator")), ComputerList, GObj_DataHandler.GetTableResName("Enumerator"))
                ' The selected-accounts list is cleared and hosts are prepared only when the
                ' profile yields at least one computer. The filter below is built from the
                ' profile's computers either way.
                If ComputerList.Count > 0 Then
                    lvwSelectedAccounts.Items.Clear()
                    PrepareHostsForEnumeration(ComputerList)
                End If

                Me.BuildAccountTypeFilter(lvwAccountsList, Arrselected, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, GObj_DataHandler.DbName("Enumerator"), GObj_DataHandler.SingleSQLDbName("Enumerator")))


            End If
        End If


        ' Selects the first account so that the list has a current item after loading.
        If lvwAccountsList.Items.Count > 0 Then
            lvwAccountsList.Items(0).Selected = True
        End If
    End Sub

    ''' <summary>
    ''' Asks for confirmation before closing unless a finish is pending. For example, with
    ''' _currentStep 3 and _totalSteps 5 it asks, and with _currentStep 0 it closes silently.
    ''' </summary>
    Private Overloads Sub OnFormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' The cancel flag is copied into a local and written back at the end, so every path leaves
        ' the event's original value unless No is chosen.
        Dim Cancel As Boolean = eventArgs.Cancel
        Dim UnloadMode As CloseReason = eventArgs.CloseReason
        Dim bFlag As Boolean
        Dim bReturn As MsgBoxResult
        Dim sMessage As String

        ' Any runtime error in this handler is skipped, and the form then closes with whatever
        ' cancel value has been reached.
        On Error Resume Next

        bFlag = False
        bReturn = MsgBoxResult.Yes

        If _finishPending = False Then


            sMessage = "Are you sure you want to close the Power Export Wizard?"
            If _currentStep >= 2 And _currentStep <= _totalSteps Then
                bFlag = True
            ElseIf _currentStep = 1 Then
                bFlag = True
                ' At step 1 in Create mode, an empty domain report tree means nothing has been
                ' entered yet, so the form closes without asking.
                If gTaskSettings.Mode = "Create" Then
                    If tvwDomainReports.Nodes.Count = 0 Then
                        bFlag = False
                    End If
                End If
            End If
            If bFlag Then
                ' DefaultButton2 makes No the default answer. Yes clears the task's dirty flag,
                ' and No cancels the close.
                bReturn = MsgBox(sMessage, MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "ARKWE")

                If bReturn = MsgBoxResult.Yes Then ' "YES" Click
                    gTaskSettings.IsDirty = False
                Else
                    Cancel = True
                End If
            End If
        End If
        eventArgs.Cancel = Cancel
    End Sub


    ''' <summary>
    ''' Lets the label act as a clickable caption for the checkbox. A checked box becomes unchecked,
    ''' and any other state, including indeterminate, becomes checked.
    ''' </summary>
    Private Sub ToggleHideIdenticalPermissions(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblHideIdenticalPerm.Click
        If chkHideIdenticalPermissions.CheckState = System.Windows.Forms.CheckState.Checked Then
            chkHideIdenticalPermissions.CheckState = System.Windows.Forms.CheckState.Unchecked
        Else
            chkHideIdenticalPermissions.CheckState = System.Windows.Forms.CheckState.Checked
        End If
    End Sub

    ''' <summary>
    ''' Each click on a column flips the list between descending and ascending order on that column
    ''' by installing a new comparer. When Sorting is None, neither branch runs and the click has no
    ''' effect.
    ''' </summary>
    Private Sub SortAccountsListByColumn(ByVal address As Object, ByVal Cancel As ColumnClickEventArgs) Handles lvwAccountsList.ColumnClick
        Dim clickedCol As ColumnHeader = Me.lvwAccountsList.Columns(Cancel.Column)

        ' Check if the previous sorting is enabled.
        If lvwAccountsList.Sorting = System.Windows.Forms.SortOrder.Ascending Then
            ' Change the sort order to descending.
            lvwAccountsList.Sorting = System.Windows.Forms.SortOrder.Descending

            ' Change the sorter property of the ListViewProperty to ListViewSorter
            ' to handle the sorting of the listview.
            lvwAccountsList.ListViewItemSorter = New ARKWE.ListViewItemComparer(Cancel.Column, System.Windows.Forms.SortOrder.Descending)


            ' Check if the previous sorting is enabled.
        ElseIf lvwAccountsList.Sorting = System.Windows.Forms.SortOrder.Descending Then

            ' Change the sort order to ascending.
            lvwAccountsList.Sorting = System.Windows.Forms.SortOrder.Ascending

            ' Change the sorter property of the ListViewProperty to ListViewSorter
            ' to handle the sorting of the listview.
            lvwAccountsList.ListViewItemSorter = New ARKWE.ListViewItemComparer(Cancel.Column, System.Windows.Forms.SortOrder.Ascending)

        End If

    End Sub

    ''' <summary>
    ''' A double-click on an account reuses the add-account handler, passing the add button as the
    ''' sender.
    ''' </summary>
    Private Sub OnAddAccountClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lvwAccountsList.DoubleClick
        OnSelectedAccountsChanged(cmdAddAccntToList, New System.EventArgs())
    End Sub
    ''' <summary>
    ''' Same ascending/descending toggle as for the accounts list, applied to the folder list.
    ''' </summary>
    Private Sub SortFoldersByColumn(ByVal address As Object, ByVal Cancel As ColumnClickEventArgs) Handles lvwFolders.ColumnClick
        Dim clickedCol As ColumnHeader = Me.lvwFolders.Columns(Cancel.Column)

        ' Check if the previous sorting is enabled.
        If lvwFolders.Sorting = System.Windows.Forms.SortOrder.Ascending Then
            ' Change the sort order to descending.
            lvwFolders.Sorting = System.Windows.Forms.SortOrder.Descending

            ' Change the sorter property of the ListViewProperty to ListViewSorter
            ' to handle the sorting of the listview.
            lvwFolders.ListViewItemSorter = New ARKWE.ListViewItemComparer(Cancel.Column, System.Windows.Forms.SortOrder.Descending)


            ' Check if the previous sorting is enabled.
        ElseIf lvwFolders.Sorting = System.Windows.Forms.SortOrder.Descending Then

            ' Change the sort order to ascending.
            lvwFolders.Sorting = System.Windows.Forms.SortOrder.Ascending

            ' Change the sorter property of the ListViewProperty to ListViewSorter
            ' to handle the sorting of the listview.
            lvwFolders.ListViewItemSorter = New ARKWE.ListViewItemComparer(Cancel.Column, System.Windows.Forms.SortOrder.Ascending)

        End If

    End Sub

    ''' <summary>
    ''' Same toggle again, for the list of accounts already selected.
    ''' </summary>
    Private Sub SortSelectedAccountsByColumn(ByVal sender As Object, ByVal Cancel As ColumnClickEventArgs) Handles lvwSelectedAccounts.ColumnClick
        Dim clickedCol As ColumnHeader = Me.lvwSelectedAccounts.Columns(Cancel.Column)

        ' Check if the previous sorting is enabled.
        If lvwSelectedAccounts.Sorting = System.Windows.Forms.SortOrder.Ascending Then
            ' Change the sort order to descending.
            lvwSelectedAccounts.Sorting = System.Windows.Forms.SortOrder.Descending

            ' Change the sorter property of the ListViewProperty to ListViewSorter
            ' to handle the sorting of the listview.
            lvwSelectedAccounts.ListViewItemSorter = New ARKWE.ListViewItemComparer(Cancel.Column, System.Windows.Forms.SortOrder.Descending)


            ' Check if the previous sorting is enabled.
        ElseIf lvwSelectedAccounts.Sorting = System.Windows.Forms.SortOrder.Descending Then

            ' Change the sort order to ascending.
            lvwSelectedAccounts.Sorting = System.Windows.Forms.SortOrder.Ascending

            ' Change the sorter property of the ListViewProperty to ListViewSorter
            ' to handle the sorting of the listview.
            lvwSelectedAccounts.ListViewItemSorter = New ARKWE.ListViewItemComparer(Cancel.Column, System.Windows.Forms.SortOrder.Ascending)

        End If

    End Sub
    ''' <summary>
    ''' Has no Handles clause and reads Checked and TabIndex late-bound on Object. Tab indexes 20 to
    ''' 25 map to a format name stored in _previousStepName; an unchecked sender or any other index
    ''' leaves it unchanged.
    ''' </summary>
    Private Sub OnExportFormatChecked(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

        If eventSender.Checked Then
            Select Case CShort(eventSender.TabIndex)
                Case 20
                    _previousStepName = "HTML"
                Case 21
                    _previousStepName = "CSV"
                Case 22
                    _previousStepName = "PDF"
                Case 23
                    _previousStepName = "MDB"
                Case 24
                    _previousStepName = "XLSX"
                Case 25
                    _previousStepName = "TIFF"
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Copies the control values into the settings passed by reference, so the caller's copy is
    ''' updated.
    ''' </summary>
    Private Sub SaveSettings(ByRef settings As ReportExportSettings)

        settings.ExportReport = (ChkExport.CheckState = System.Windows.Forms.CheckState.Checked)
        settings.PrintReport = (ChkPrint.CheckState = System.Windows.Forms.CheckState.Checked)

        settings.ExportPath = txtExportPath.Text.Trim()


        settings.ExportFormat = IntervalComboBox.Text.ToString()
        ' Takes the printer name from the list entry at the selected index.
        settings.PrinterName = VB6.GetItemString(cboPrinters, cboPrinters.SelectedIndex)


        settings.EmailReport = (ActiveCheckBox.CheckState = System.Windows.Forms.CheckState.Checked)

        ' The address box supplies both the sent address and the display name, and LoadSettings
        ' restores the box from DisplayName.
        settings.SentAddress = DescriptionBox.Text.Trim()
        settings.DisplayName = DescriptionBox.Text.Trim()

        ' When the Excel version combo is enabled, e-mail format is stored as the code PRE or POS.
        ' Otherwise it repeats the export format text.
        If TaskComboBox.Enabled Then
            If TaskComboBox.Text = "Pre-Excel 2007" Then
                settings.EmailFormat = "PRE"
            Else
                settings.EmailFormat = "POS"
            End If
        Else
            settings.EmailFormat = IntervalComboBox.Text.ToString()
        End If

        ' The SMTP server and From address are passed to GetPreviousSettings, while body and
        ' subject come from the form fields strmailbody and strmailsubject.
        GetPreviousSettings(settings.SMTPServer, settings.FromAddress)
        settings.MailBody = strmailbody
        settings.MailSubject = strmailsubject
        If EnableCheckBox.Checked = True Then
            settings.ISZIP = True
        Else
            settings.ISZIP = False
        End If
    End Sub


    ''' <summary>
    ''' Mirrors SaveSettings in reverse. Assigning these CheckStates raises the CheckStateChanged
    ''' handlers above when the value changes, so the dependent controls follow.
    ''' </summary>
    Private Sub LoadSettings(ByRef settings As ReportExportSettings)

        ChkExport.CheckState = CType(IIf(settings.ExportReport = True, System.Windows.Forms.CheckState.Checked, System.Windows.Forms.CheckState.Unchecked), System.Windows.Forms.CheckState)
        ChkPrint.CheckState = CType(IIf(settings.PrintReport = True, System.Windows.Forms.CheckState.Checked, System.Windows.Forms.CheckState.Unchecked), System.Windows.Forms.CheckState)
        ActiveCheckBox.CheckState = CType(IIf(settings.EmailReport = True, System.Windows.Forms.CheckState.Checked, System.Windows.Forms.CheckState.Unchecked), System.Windows.Forms.CheckState)

        ' E-mail details are restored only when e-mail was enabled, and the mail dialog's To field
        ' is filled from the same address box.
        If ActiveCheckBox.CheckState = System.Windows.Forms.CheckState.Checked Then
            DescriptionBox.Text = settings.DisplayName
            ' The same combo is set again to ExportFormat further down, so that is the value it
            ' ends up showing.
            IntervalComboBox.SelectedItem = settings.EmailFormat
            EnableCheckBox.CheckState = CType(IIf(settings.ISZIP = True, System.Windows.Forms.CheckState.Checked, System.Windows.Forms.CheckState.Unchecked), System.Windows.Forms.CheckState)
            _additionalMailSettings.SmtpServerBox.Text = settings.SMTPServer
            _additionalMailSettings.FromAddressBox.Text = settings.FromAddress
            _additionalMailSettings.MailSubjectBox.Text = settings.MailSubject
            _additionalMailSettings.ToAddressBox.Text = DescriptionBox.Text.Trim()
            _additionalMailSettings.MailBodyBox.Text = settings.MailBody
        End If

        txtExportPath.Text = settings.ExportPath
        ' The Excel version combo and its label are hidden here. Only the XLSX case below sets the
        ' combo's text, and the other formats need no action.
        TaskComboBox.Visible = False
        StatusLabel.Visible = False
        IntervalComboBox.SelectedItem = settings.ExportFormat

        Select Case settings.ExportFormat
            Case "HTML"
            Case "MDB"
            Case "CSV"
            Case "PDF"
            Case "XLSX"
                ' Only for permissions reports: POS gives "Excel 2007 and above", and any other
                ' value, including PRE, gives "Pre-Excel 2007".
                If gTaskSettings.ScheduledReportCategory = ReportCategory.BuiltinReportCategory_PERMISSIONS_REPORTS Then
                    If settings.EmailFormat = "POS" Then
                        TaskComboBox.Text = "Excel 2007 and above"
                    Else
                        TaskComboBox.Text = "Pre-Excel 2007"
                    End If
                End If
            Case "TIFF"
        End Select
    End Sub
    ''' <summary>
    ''' Indexes 0 to 3 show FrmScheduleInfo0 to 3, and index 6 shows FrmScheduleInfo4. Indexes 4 and
    ''' 5 show no frame. Start time and Advanced are enabled only for 0 to 3.
    ''' </summary>
    Private Sub OnScheduleTaskChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboScheduleTask.SelectedIndexChanged

        Me.FrmScheduleInfo0.Visible = cboScheduleTask.SelectedIndex = 0
        Me.FrmScheduleInfo1.Visible = cboScheduleTask.SelectedIndex = 1
        Me.FrmScheduleInfo2.Visible = cboScheduleTask.SelectedIndex = 2
        Me.FrmScheduleInfo3.Visible = cboScheduleTask.SelectedIndex = 3
        Me.FrmScheduleInfo4.Visible = cboScheduleTask.SelectedIndex = 6
        Select Case cboScheduleTask.SelectedIndex
            Case 0, 1, 2, 3
                dtpStartTime.Enabled = True
                cmdAdvanced.Enabled = True
            Case 4, 5, 6
                dtpStartTime.Enabled = False
                cmdAdvanced.Enabled = False
        End Select
        UpdateScheduleLabel()
    End Sub
    ''' <summary>
    ''' Day checkboxes refresh the summary only once _isInitialized is set, so filling them during
    ''' setup does not recompute it for each box.
    ''' </summary>
    Private Sub OnRefreshIfNeeded(ByVal sender As Object, ByVal e As EventArgs) Handles chkday4.CheckStateChanged, chkday5.CheckStateChanged, chkday6.CheckStateChanged, chkday0.CheckStateChanged, chkday1.CheckStateChanged, chkday2.CheckStateChanged, chkday3.CheckStateChanged
        If _isInitialized Then
            UpdateScheduleLabel()
        End If

    End Sub
    ''' <summary>
    ''' Hands the current schedule settings to the modal advanced dialog. It then sets the default
    ''' form instance to Nothing so the next use builds a fresh dialog, and refreshes the summary to
    ''' reflect any edits.
    ''' </summary>
    Private Sub ShowAdvancedOptions(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAdvanced.Click

        AdvancedScheduleForm.m_AdvTaskInfo = _scheduleSettings
        AdvancedScheduleForm.ShowDialog()
        AdvancedScheduleForm = Nothing
        UpdateScheduleLabel()
    End Sub
End Class
End Namespace
