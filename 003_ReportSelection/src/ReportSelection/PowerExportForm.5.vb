' Prepares the Power Export wizard when the form loads and fills it with a saved task's delivery
' settings. The Load handler resets the wizard flags and makes sure the schedule tables exist for
' the active back end. It then fills the format, printer and profile lists and sets up the
' controls according to the task mode and task type. For a built-in permissions task being edited,
' it also reads the stored report options into the form. Next it calls LoadScheduledTask, which
' copies the task's row from tblscheduledreports into _exportOptions and into the shared
' DomainTreeBuilder mail fields. Finally it calls OnNextClicked to move the wizard off step 0.
Imports Microsoft.VisualBasic.Compatibility

Namespace ReportSelection
    Partial Friend Class PowerExportForm
        Inherits System.Windows.Forms.Form

        Private _isInitializing As Boolean
        Private RequiresDeliveryValidation As Boolean
        ''' <summary>
        ''' Set to a new empty Collection on every load, so no report data carries over from an
        ''' earlier opening of the form.
        ''' </summary>
        Private _reportCache As Collection
        Private _isEditing As Boolean
        ''' <summary>
        ''' Shown as the step count in lblInfo; it is not assigned in this handler.
        ''' </summary>
        Private _totalSteps As Short
        Private _foldersLoaded As Boolean
        Private _isSummaryShown As Boolean
        Private AccountSelectionRequired As Boolean
        Private _foldersMode As Boolean
        Private RequiresAccounts As Boolean
        Private RequiresSharedFolders As Boolean
        Private _isInitialized As Boolean
        ''' <summary>
        ''' Cleared only after LoadScheduledTask has run, at the end of the load sequence.
        ''' </summary>
        Private _finishPending As Boolean
        Private _isClosing As Boolean

        ''' <summary>
        ''' The order of steps matters: controls and defaults are set first, LoadScheduledTask then
        ''' fills the saved delivery options, and OnNextClicked runs last so the first step sees
        ''' fully configured controls.
        ''' </summary>
        Private Sub InitializeForm(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
            ' These flags start False, which a Boolean defaults to. They only take stored values
            ' when an existing built-in permissions task is edited.
            Dim blnHideIdentical, blnIncludeMembership, blnIncludeSid As Boolean
            Dim strMessage As String = String.Empty
            blnIncludeMembership = False
            blnIncludeSid = False
            Dim strDefaultOpt, RegFromAdd, RegMailbody, RegMailSubject, RegMailServer, RegToAdd As String
            Dim strMailAutoStatus As String = String.Empty
            strDefaultOpt = String.Empty
            RegMailServer = String.Empty
            RegMailbody = String.Empty
            RegMailSubject = String.Empty
            RegFromAdd = String.Empty
            RegToAdd = String.Empty

            _isInitialized = True
            _reportCache = New Collection
            cmdAddFolder.Enabled = False

            ' A BackEndDatabase of 0 checks tables through CheckDb and 1 through CheckSQLDBTables.
            ' Any other value skips both checks.
            If (ARKWECommon.ADConnectionManager.BackEndDatabase = 0) Then
                MainModule.GObj_DataHandler.CheckDb("TempScheduleInfo")
                MainModule.GObj_DataHandler.CheckDb("Enumerator")
            ElseIf (ARKWECommon.ADConnectionManager.BackEndDatabase = 1) Then
                MainModule.GObj_DataHandler.CheckSQLDBTables("TempScheduleInfo")
                MainModule.GObj_DataHandler.CheckSQLDBTables("Enumerator")
            End If

            ' Only the report list frame starts visible; each other step frame stays hidden until
            ' the wizard reaches it.
            Me.fraReports.Visible = True
            Me.fraDomainReport.Visible = False
            Me.fraServerReport.Visible = False
            Me.fraCriteria.Visible = False
            Me.fraExportSettings.Visible = False
            Me.fraScheduleSettings.Visible = False
            Me.fraSummary.Visible = False
            Me.fraServerSelForUserList.Visible = False
            Me.fraUserListSelection.Visible = False
            Me.fraServerSelForShareList.Visible = False
            Me._isSummaryShown = False
            Me._isEditing = False
            Me._isClosing = False
            _currentTaskName = ""

            ' The SQL output choice is offered only when BackEndDatabase is 1. Otherwise the list
            ' holds HTML, CSV and XLSX.
            If (ARKWECommon.ADConnectionManager.BackEndDatabase = 1) Then
                Me.IntervalComboBox.Items.Clear()
                Me.IntervalComboBox.Items.Add("HTML")
                Me.IntervalComboBox.Items.Add("CSV")
                Me.IntervalComboBox.Items.Add("XLSX")
                Me.IntervalComboBox.Items.Add("SQL")
            Else
                Me.IntervalComboBox.Items.Clear()
                Me.IntervalComboBox.Items.Add("HTML")
                Me.IntervalComboBox.Items.Add("CSV")
                Me.IntervalComboBox.Items.Add("XLSX")
            End If

            LoadInstalledPrinters()

            'Enable the printer options only when printing is chosen
            Me.lblPrinter.Enabled = Me.ChkPrint.CheckState = System.Windows.Forms.CheckState.Checked
            ' At load the printer label and combo are enabled only if ChkPrint is already checked.
            ' The back colour below matches that state.
            Me.cboPrinters.Enabled = Me.ChkPrint.CheckState = System.Windows.Forms.CheckState.Checked

            'Change background color based on Enabled or Disabled.
            Me.cboPrinters.BackColor = System.Drawing.ColorTranslator.FromOle(CInt(IIf(Me.cboPrinters.Enabled, System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Window), System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Control))))

            ' The e-mail controls follow ActiveCheckBox before SetInitialEmailSettings fills in
            ' the defaults.
            EmailControls(Me.ActiveCheckBox.CheckState = System.Windows.Forms.CheckState.Checked)
            SetInitialEmailSettings()

            ' IntervalComboBox2 receives saved profiles, FrequencyComboBox and ReportTypeComboBox
            ' receive account profiles, and ReportFormatComboBox receives share profiles.
            DomainTreeBuilder.LoadSavedProfiles(Me.IntervalComboBox2)
            DomainTreeBuilder.LoadSavedAccountProfiles(Me.FrequencyComboBox)
            DomainTreeBuilder.LoadSavedAccountProfiles(Me.ReportTypeComboBox)
            DomainTreeBuilder.LoadSavedShareProfiles(Me.ReportFormatComboBox)

            _customDataIndex = -1
            Me.Text = "Power Export"
            ' In the evaluation build the label shows the 10-record export limit; in the full
            ' version it is hidden.
            If Not ARKWECommon.mGlob.GB_FullVersion Then
                strMessage = "Note: This evaluation version exports / e-mails only the first 10 records."
                Me.ScheduleLabel.Visible = True
                Me.ScheduleLabel.Text = strMessage
            Else
                Me.ScheduleLabel.Visible = False
            End If

            ConfigureGridColumns(grdDomains, True, "")
            ConfigureGridColumns(grdServers, False, "")

            _isValidated = False
            _isInitializing = False
            RequiresDeliveryValidation = False
            _foldersLoaded = False
            ' Until the first Next, the label reads "Step 0 of" followed by _totalSteps; for
            ' example, with 5 steps it reads "Step 0 of 5".
            _currentStep = 0
            lblInfo.Text = "Step " & _currentStep & " of " & _totalSteps
            ' Places lblAction 10 twips to the right of lblInfo's right edge, working in twips and
            ' then converting back to pixels.
            lblAction.Left = CInt(VB6.TwipsToPixelsX(VB6.PixelsToTwipsX(lblInfo.Left) + VB6.PixelsToTwipsX(lblInfo.Width) + 10))
            UpdateActionLabel()
            UpdateDescription()

            cmdBack.Text = "<&Back"
            cmdClose.Text = "Cancel"
            ' Next starts as a disabled OK button and Back starts hidden, so the first call to
            ' OnNextClicked decides how both appear.
            cmdNext.Text = "OK"
            cmdNext.Enabled = False
            cmdBack.Visible = False
            cmdBack.Enabled = False

            ' Outside Create mode, the task name is fixed to the saved name and the category
            ' cannot be changed.
            If gTaskSettings.Mode <> "Create" Then
                Me.TxtTaskName.ReadOnly = True
                Me.TxtTaskName.Text = gTaskSettings.TaskName
                Me.cboReportCategory.Enabled = False
                Me.cboReportCategory.BackColor = System.Drawing.SystemColors.Control
            End If

            ' TaskTypeStandard selects optReportType0; every other task type selects
            ' optReportType1.
            If gTaskSettings.TaskType = DomainTreeBuilder.TaskType.TaskTypeStandard Then
                optReportType0.Checked = True
            Else
                optReportType1.Checked = True
            End If

            RequiresSharedFolders = False

            If gTaskSettings.TaskType = DomainTreeBuilder.TaskType.TaskTypeBuiltin Then
                tvwReports.HideSelection = True
                cboReportCategory.Visible = False
                tvwReports.Top = cboReportCategory.Top
                ' With the category combo hidden, the tree moves up to the combo's top and
                ' stretches down to FraBottomsep, less 1350 twips.
                tvwReports.Height = CInt(VB6.TwipsToPixelsY(VB6.PixelsToTwipsY(FraBottomsep.Top) - VB6.PixelsToTwipsY(tvwReports.Top) - 1350))

                LoadReportCategories(CShort(gTaskSettings.ScheduledReportCategory))

                ' This default stays in place for new tasks and is overwritten when an existing
                ' permissions task is edited.
                Me.chkHideIdenticalPermissions.CheckState = System.Windows.Forms.CheckState.Checked

                If gTaskSettings.Mode <> "Create" Then
                    If gTaskSettings.ScheduledReportCategory = ReportCategory.BuiltinReportCategory_PERMISSIONS_REPORTS Then
                        Me.cboReportCategory.Enabled = False
                        Me.cboReportCategory.BackColor = System.Drawing.SystemColors.Control
                        Me.tvwReports.Enabled = True

                        ' IIf evaluates both of its branches, so DbName and SingleSQLDbName are
                        ' both called here; the back end only decides which result is passed on.
                        DomainTreeBuilder.GetFolderPermBuiltinReportLevelOptions(CStr(IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"), MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))), Nothing, blnHideIdentical, MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo"), blnIncludeMembership, blnIncludeSid, strMailAutoStatus, strDefaultOpt, RegMailServer, RegMailbody, RegMailSubject, RegFromAdd, RegToAdd, gTaskSettings.TaskName)

                        'Hide identical permissions
                        Me.chkHideIdenticalPermissions.CheckState = CInt(IIf(blnHideIdentical, System.Windows.Forms.CheckState.Checked, System.Windows.Forms.CheckState.Unchecked))

                        'Include membership information for all group based reports
                        Me.chkIncludeMembership.CheckState = CInt(IIf(blnIncludeMembership, System.Windows.Forms.CheckState.Checked, System.Windows.Forms.CheckState.Unchecked))

                        'Include SID in folder and file reports
                        Me.chkIncludeSid.CheckState = CInt(IIf(blnIncludeSid, System.Windows.Forms.CheckState.Checked, System.Windows.Forms.CheckState.Unchecked))

                        Me.chkValidateError.Checked = False
                        ' Only the stored value "Y" checks the box; an empty string or any other
                        ' value leaves it unchecked.
                        Me.chkValidateError.CheckState = CInt(IIf(strMailAutoStatus = "Y", System.Windows.Forms.CheckState.Checked, System.Windows.Forms.CheckState.Unchecked))

                        ' A stored "Y" selects the default option; any other value, including
                        ' empty, selects the custom option.
                        If strDefaultOpt = "Y" Then
                            Me.CustomOptionRadio.Checked = False
                            Me.DefaultOptionRadio.Checked = True
                        Else
                            Me.CustomOptionRadio.Checked = True
                            Me.DefaultOptionRadio.Checked = False
                        End If

                        Me.ErrorDetailsButton.Enabled = Me.DefaultOptionRadio.Checked

                        ' The stored validation mail settings are kept in the form's fields so
                        ' later steps can reuse them.
                        ValidationMailServer = RegMailServer
                        ValidationMailBody = RegMailbody
                        ValidationMailSubject = RegMailSubject
                        ValidationFromAddress = RegFromAdd
                        ValidationToAddress = RegToAdd

                        ' The two option radios can be used only while error validation mail is
                        ' checked.
                        Me.CustomOptionRadio.Enabled = CBool(IIf(Me.chkValidateError.Checked, True, False))
                        Me.DefaultOptionRadio.Enabled = CBool(IIf(Me.chkValidateError.Checked, True, False))
                    End If
                Else
                    ' For a new task, the radios follow whatever chkValidateError holds at design
                    ' time, because this handler does not set that box.
                    Me.CustomOptionRadio.Enabled = CBool(IIf(Me.chkValidateError.Checked, True, False))
                    Me.DefaultOptionRadio.Enabled = CBool(IIf(Me.chkValidateError.Checked, True, False))
                End If
                ' This replaces the earlier Checked-based value, so the button follows whether the
                ' radios are enabled.
                Me.ErrorDetailsButton.Enabled = Me.DefaultOptionRadio.Enabled

                'Reset all the Built-In Reports settings
                AccountSelectionRequired = False
                _foldersMode = False
                RequiresAccounts = False

                ' All three account kinds start selected for built-in reports.
                Me.chkGlobalGroup.CheckState = System.Windows.Forms.CheckState.Checked
                Me.chkLocalGroup.CheckState = System.Windows.Forms.CheckState.Checked
                Me.chkUser.CheckState = System.Windows.Forms.CheckState.Checked

                ' Whether to reuse a previous enumeration comes from the user setting
                ' ReuseEnumeration.
                ChkReportOption.Checked = My.Settings.ReuseEnumeration

                ConfigureAccountListColumns()
                ConfigureFolderListColumns(lvwFolders)
                ' Fills ReportTreeView with domains, using the "computers" argument.
                Call DomainTreeBuilder.FillTreeWithDomains(ReportTreeView, False, False, "computers", False)
            Else
                ' Standard tasks get the same tree layout but none of the built-in option setup.
                tvwReports.HideSelection = True
                cboReportCategory.Visible = False
                tvwReports.Top = cboReportCategory.Top
                tvwReports.Height = CInt(VB6.TwipsToPixelsY(VB6.PixelsToTwipsY(FraBottomsep.Top) - VB6.PixelsToTwipsY(tvwReports.Top) - 1350))
            End If

            ' The title names the report family, and outside Create mode the task name is
            ' appended.
            Me.Text = "Power Export - " & IIf(gTaskSettings.TaskType = DomainTreeBuilder.TaskType.TaskTypeStandard, "Inventory Reports", "Built-in Reports")

            If gTaskSettings.Mode <> "Create" Then
                Me.Text = Me.Text & " (" & gTaskSettings.TaskName & ")"
            End If
            ' For a new task the name box is usually empty, so LoadScheduledTask only resets
            ' _exportOptions.
            LoadScheduledTask(Trim(Me.TxtTaskName.Text))
            _finishPending = False
            ' Selects the first output format, HTML.
            Me.IntervalComboBox.SelectedIndex = 0

            ' Calls the Next handler directly to advance the wizard from step 0.
            OnNextClicked(cmdNext, New EventArgs())
        End Sub

        ''' <summary>
        ''' TskName is passed ByRef but is only read here.
        ''' </summary>
        Private Sub LoadScheduledTask(ByRef TskName As String)
            Dim blnOpenStatus As Boolean
            Dim AdConn As Object = Nothing
            Dim RsTasks As Object = Nothing
            blnOpenStatus = False
            Dim blnRecStatus As Boolean = False
            Dim SchedTableName As String = String.Empty
            ' The options are reset before any check, so an empty name, a failed connection or a
            ' missing row all leave the defaults in place.
            Me._exportOptions.Initialize()
            If (Len(Trim(TskName)) = 0) Then
                Exit Sub
            End If

            ' The connection helper depends on the back end: 0 uses an ADODB connection to the
            ' TempScheduleInfo database and 1 uses OpenDBConnectionEx. Only 1 also needs the table
            ' prefix from GetTableResName.
            If (ARKWECommon.ADConnectionManager.BackEndDatabase = 0) Then
                AdConn = CreateObject("ADODB.Connection")
                blnOpenStatus = ARKWECommon.mGlob.OpenConnection(AdConn, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"))
            ElseIf (ARKWECommon.ADConnectionManager.BackEndDatabase = 1) Then
                blnOpenStatus = mGlob.OpenDBConnectionEx(AdConn, MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
                SchedTableName = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")
            End If

            If blnOpenStatus Then
                If (ARKWECommon.ADConnectionManager.BackEndDatabase = 0) Then
                    RsTasks = CreateObject("ADODB.Recordset")
                    ' The task name is wrapped by mGlob.Quotes before it is put into the WHERE
                    ' clause. Only the first row returned is read.
                    blnRecStatus = ARKWECommon.mGlob.OpenRecordSet(RsTasks, "select Distinct [Export], [Export Path], [Export Format], [Print], [Printer], [Email], [Email Format], [To Address], [From Address],[Mail Subject], [Mail Body], [SMTP Server], [Is Zip], [Display Name] from tblscheduledreports Where [TaskName] =  " & mGlob.Quotes(TskName), AdConn, ARKWECommon.mGlob.CursorTypeEnum.adOpenDynamic, ARKWECommon.mGlob.LockTypeEnum.adLockPessimistic, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
                ElseIf (ARKWECommon.ADConnectionManager.BackEndDatabase = 1) Then
                    ' The SQL table name is built as the GetSQLTablesName prefix, then
                    ' SchedTableName, then tblscheduledreports, all inside one bracket pair.
                    blnRecStatus = ARKWECommon.mGlob.OpenRecordsetEx(AdConn, RsTasks, "select Distinct [Export], [Export Path], [Export Format], [Print], [Printer], [Email], [Email Format], [To Address], [From Address],[Mail Subject], [Mail Body], [SMTP Server], [Is Zip], [Display Name] from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & SchedTableName & "tblscheduledreports] Where [TaskName] =  " & mGlob.Quotes(TskName))
                End If
                If blnRecStatus Then
                    ' At EOF no task matched the name, and _exportOptions keeps its initialized
                    ' values.
                    If Not RsTasks.EOF Then
                        With Me._exportOptions
                            ' The Y/N columns become Booleans: only "Y" gives True, and any other
                            ' value gives False.
                            .ExportReport = (RsTasks!Export.Value = "Y")
                            .PrintReport = (RsTasks!Print.Value = "Y")
                            .ExportPath = RsTasks.Fields("Export Path").Value
                            .ExportFormat = RsTasks.Fields("Export Format").Value
                            ' Only Printer goes through Nvl, so a null printer becomes an empty
                            ' string. The other columns are assigned as read.
                            .PrinterName = DomainTreeBuilder.Nvl(RsTasks!Printer.Value, "")
                            .EmailReport = (RsTasks!Email.Value = "Y")
                            .EmailFormat = RsTasks.Fields("Email Format").value
                            .SentAddress = RsTasks.Fields("To Address").value
                            .FromAddress = RsTasks.Fields("From Address").value
                            .MailSubject = RsTasks.Fields("Mail Subject").value
                            .MailBody = RsTasks.Fields("Mail Body").value
                            .SMTPServer = RsTasks.Fields("SMTP Server").value
                            .ISZIP = (RsTasks.Fields("Is Zip").Value = "Y")
                            .DisplayName = RsTasks.Fields("Display Name").value
                            ' The same mail values are also written to DomainTreeBuilder's shared
                            ' fields, so code outside this form sees the loaded task's settings.
                            DomainTreeBuilder.strfromaddress = RsTasks.Fields("From Address").value
                            DomainTreeBuilder.strmailsubject = RsTasks.Fields("Mail Subject").value
                            DomainTreeBuilder.strmailbody = RsTasks.Fields("Mail Body").value
                            DomainTreeBuilder.strmailserver = RsTasks.Fields("SMTP Server").value
                        End With
                    End If
                    ' The recordset is closed only when opening it succeeded, using the helper
                    ' that matches the back end.
                    If (ARKWECommon.ADConnectionManager.BackEndDatabase = 0) Then
                        ARKWECommon.mGlob.CloseRecordset(RsTasks, True)
                    Else
                        mGlob.CloseRecordsetEx(RsTasks)
                    End If
                End If
            End If
            ' The connection close runs whether or not the open succeeded. Any value other than 0
            ' goes through CloseDBConnectionEx.
            If (ARKWECommon.ADConnectionManager.BackEndDatabase = 0) Then
                ARKWECommon.mGlob.CloseConnection(AdConn)
            Else
                mGlob.CloseDBConnectionEx(AdConn)
            End If
        End Sub
    End Class
End Namespace
