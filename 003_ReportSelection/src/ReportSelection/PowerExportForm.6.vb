' Runs a step-based wizard for scheduling report exports. Next and Back move a shared step
' counter, and two label helpers pick captions from that counter together with the domain, server
' and delivery-only flags. Before advancing, Next validates the current step: every report in a
' tree must have rows in the temporary schedule table, and accounts, shared folders, mail
' settings, task name and run-as credentials must be valid. It then hands rendering to routines
' chosen by delivery-only mode or by the selected report category.
#Region "Imports"

Imports ARKWECommon

#End Region

Namespace ReportSelection
Partial Friend Class PowerExportForm
    Inherits Form

#Region "Vars"

    ''' <summary>
    ''' Nothing in this file assigns this flag. When it is set together with IsDomainMode, an extra
    ''' server-selection step appears at step 3 and every later step shifts by one, both in the
    ''' label helpers and in the validation inside OnNextClicked.
    ''' </summary>
    Private IsServerMode As Boolean

#End Region

#Region "Constants"

    ''' <summary>
    ''' Caption texts for the wizard labels; the suffix constants go in lblAction, which sits to the
    ''' right of the "Step n of m" text in lblInfo.
    ''' </summary>
    Private Const ReportTypeHint As String = "Select the type of report you want to schedule."
    Private Const ReportSelectionSuffix As String = ": Report Selection"
    Private Const DomainSelectionSuffix As String = ": Domain Selection"
    Private Const SelectCategoryText As String = "Select report category"
    Private Const DomainInstructionText As String = "For each of the following reports, select the list of domains for which you would like to generate the report. Double-click on a report or click Add Domains. The report for each of the selected domains will be exported as a separate file."
    Private Const ServerInstructionText As String = "For each of the following reports, select the list of servers for which you would like to generate the report. Double-click on a report or click Add Servers. The report for each of the selected servers will be exported as a separate file."
    Private Const FinishHint As String = "Click Finish to save the task details."
    Private Const MultiSelectHint As String = "More than one report may be selected in this category."

#End Region

#Region "Functions"

    ''' <summary>
    ''' For each top-level node of the tree, counts rows in the temporary tblSchedules table whose
    ''' [STab] column equals the node's Name. It returns False at the first node with no rows and
    ''' selects that node, so the caller can read SelectedNode.Name to load that report's rows. If
    ''' no connection opens, for example when the back end is neither MDB nor SQL, the loop is
    ''' skipped and the result is True.
    ''' </summary>
    Private Function ValidateTreeSelection(ByRef reportTree As Object, ByRef isDelivery As Boolean) As Boolean

        Dim allSelected As Boolean
        Dim index As Short
        Dim result As Boolean
        Dim connection As Object = Nothing
        Dim recordset As Object = Nothing
        Dim connected As Boolean = False
        Dim columnName As String
        Dim tablePrefix As String = String.Empty

        ' The wait cursor is restored just before the return, after the connection has been
        ' closed.
        Cursor.Current = Cursors.WaitCursor
        allSelected = True

        columnName = "[STab]"
        ' For MDB, the database opens by name and no table prefix is used. For SQL, a per-table
        ' resource prefix from GetTableResName is inserted between the shared table-name prefix
        ' and tblSchedules.
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            connection = CreateObject("ADODB.Connection")
            connected = OpenConnection(connection, GObj_DataHandler.DbName("TempScheduleInfo"))

            recordset = CreateObject("ADODB.Recordset")
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            connected = mGlob.OpenDBConnectionEx(connection, GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            tablePrefix = GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If

        If connected Then
            For index = 0 To reportTree.Nodes.Count - 1
                ' Builds the table name as GetSQLTablesName plus the prefix plus "tblSchedules"
                ' and passes the node Name through mGlob.Quotes. For a node named RPT1, this
                ' counts rows where [STab] equals the quoted RPT1. The Execute result replaces any
                ' recordset created above.
                recordset = connection.Execute("Select count(*) as FldCount from [" & ADConnectionManager.GetSQLTablesName() & tablePrefix & "tblSchedules] where " & columnName & " = " & mGlob.Quotes(reportTree.Nodes(index).Name))
                ' A state of zero means the recordset did not open, and that node is then treated
                ' as already having rows.
                If recordset.state Then
                    If recordset("FldCount").Value = 0 Then
                        allSelected = False
                        ' Leaves the failing report selected so the caller knows which grid rows
                        ' to load.
                        reportTree.SelectedNode = reportTree.nodes(index)
                        Exit For
                    End If
                End If
            Next

            ' Closes through the helper that matches the helper used to open, because the MDB and
            ' SQL paths use different open routines.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                CloseConnection(connection)
            Else
                mGlob.CloseDBConnectionEx(connection)
            End If
        End If

        result = allSelected
        Cursor.Current = Cursors.Default

        Return result

    End Function

    ''' <summary>
    ''' Maps the step counter to the caption in lblAction. Without the domain-plus-server
    ''' combination, steps 3 to 6 are Criteria, Delivery, Schedule and Summary, or Delivery,
    ''' Schedule and Summary when delivery-only. With the combination, step 3 is Server Selection
    ''' and the rest shift one step later, so Summary lands on 7, or on 6 when delivery-only.
    ''' </summary>
    Private Sub UpdateActionLabel()

        ' Step 0 is the report-type choice: both labels are cleared and lblInfo shows the hint
        ' instead of a step count.
        If _currentStep = 0 Then
            lblAction.Text = vbNullString
            lblDescription.Text = vbNullString

            lblInfo.Text = ReportTypeHint
        ElseIf _currentStep = 1 Then
            lblAction.Text = ReportSelectionSuffix
        ElseIf _currentStep = 2 Then
            If IsDomainMode Then
                lblAction.Text = DomainSelectionSuffix
            Else
                lblAction.Text = ": Server Selection"
            End If
        ElseIf _currentStep = 3 Then
            If IsDomainMode And IsServerMode Then
                lblAction.Text = ": Server Selection"
            ElseIf IsDeliveryOnly Then
                lblAction.Text = ": Delivery Options"
            Else
                lblAction.Text = ": Report Criteria (Optional)"
            End If
        ElseIf _currentStep = 4 Then
            If IsDomainMode And IsServerMode Then
                If IsDeliveryOnly Then
                    lblAction.Text = ": Delivery Options"
                Else
                    lblAction.Text = ": Report Criteria (Optional)"
                End If
            ElseIf IsDeliveryOnly Then
                lblAction.Text = ": Schedule Settings"
            Else
                lblAction.Text = ": Delivery Options"
            End If
        ElseIf _currentStep = 5 Then
            If IsDomainMode And IsServerMode Then
                If IsDeliveryOnly Then
                    lblAction.Text = ": Schedule Settings"
                Else
                    lblAction.Text = ": Delivery Options"
                End If
            Else
                If IsDeliveryOnly Then
                    lblAction.Text = ": Summary"
                Else
                    lblAction.Text = ": Schedule Settings"
                End If
            End If
        ElseIf _currentStep = 6 Then
            If IsDomainMode And IsServerMode Then
                If IsDeliveryOnly Then
                    lblAction.Text = ": Summary"
                Else
                    lblAction.Text = ": Schedule Settings"
                End If
            Else
                ' For the plain delivery-only sequence, Summary was already reached at step 5, so
                ' step 6 leaves the caption unchanged.
                If IsDeliveryOnly = False Then lblAction.Text = ": Summary"
            End If
        ElseIf _currentStep = 7 Then
            If IsDeliveryOnly = False Then lblAction.Text = ": Summary"
        End If

        ' Repositions the caption 10 pixels past lblInfo's current width so it follows the
        ' changing "Step n of m" text.
        lblAction.Left = lblInfo.Left + lblInfo.Width + 10
    End Sub

#End Region

#Region "Events"

    Private Sub OnCancelClicked(ByVal sender As Object, ByVal e As EventArgs) Handles cmdClose.Click

        Me.Close()

    End Sub

    ''' <summary>
    ''' Fills lblDescription using the same step sequences as UpdateActionLabel, so the two methods
    ''' must be changed together when a step is added or moved. At step 1, only the user-resource
    ''' category and the unknown category set text; any other category keeps the previous
    ''' description.
    ''' </summary>
    Private Sub UpdateDescription()

        Dim category As ReportCategory

        If _currentStep = 1 Then
            category = GetSelectedCategory()
            ' The user-resource category also gets the note that several reports may be ticked.
            If category = ReportCategory.BuiltinReportCategory_DOMAIN_USER_RESOURCE_REPORTS Then
                lblDescription.Text = "Select the desired report(s) using the checkboxes given below." + Space(1) + MultiSelectHint
            ElseIf category = ReportCategory.BuiltinReportCategory_Unknown Then
                lblDescription.Text = "Select the desired report(s) using the checkboxes given below."
            End If
        ElseIf _currentStep = 2 Then
            If IsDomainMode Then

                lblDescription.Text = DomainInstructionText
            Else

                lblDescription.Text = ServerInstructionText
            End If
        ElseIf _currentStep = 3 Then

            ' The combined mode reuses the server instructions at step 3, the extra
            ' server-selection step.
            If IsDomainMode And IsServerMode Then
                lblDescription.Text = ServerInstructionText
            ElseIf IsDeliveryOnly Then

                lblDescription.Text = " Select the report delivery options. You can Export and E-mail the reports using the options below. " & _
                   "In case of export option, for each task, a sub-folder " & _
                   "with the task name will be created under the specified export path. All selected reports will be exported to a time-stamped folder in the format ""yyyy-mm-dd hh.mm.ss"" under the task name folder."
            Else

                lblDescription.Text = "You may specify a criteria for each of the following reports to filter data. " & _
                    "Click Next to keep the current criteria as described under Criteria Description or click Edit Criteria to modify it."
            End If
        ElseIf _currentStep = 4 Then
            If IsDomainMode And IsServerMode Then
                If IsDeliveryOnly Then
                    lblDescription.Text = " Select the report delivery options. You can Export and E-mail the reports using the options below. " & _
                         "In case of export option, for each task, a sub-folder " & _
                         "with the task name will be created under the specified export path. All selected reports will be exported to a time-stamped folder in the format ""yyyy-mm-dd hh.mm.ss"" under the task name folder."
                Else
                    lblDescription.Text = "You may specify a criteria for each of the following reports to filter data. " & _
                         "Click Next to keep the current criteria as described under Criteria Description or click Edit Criteria to modify it."
                End If
            ElseIf IsDeliveryOnly Then
                lblDescription.Text = "Enter a unique task name and specify its schedule settings. "
            Else
                lblDescription.Text = "Specify export and/or print settings for the following reports (Optional). " & vbNewLine & "Double click on a report or click Edit."

                lblDescription.Text = " Select the report delivery options. You can Export and E-mail the reports using the options below. " & _
           "In case of export option, for each task, a sub-folder " & _
           "with the task name will be created under the specified export path. All selected reports will be exported to a time-stamped folder in the format ""yyyy-mm-dd hh.mm.ss"" under the task name folder."
            End If
        ElseIf _currentStep = 5 Then
            If IsDomainMode And IsServerMode Then
                If IsDeliveryOnly Then
                    lblDescription.Text = "Enter a unique task name and specify its schedule settings. "
                Else
                    lblDescription.Text = " Select the report delivery options. You can Export and E-mail the reports using the options below. " & _
                       "In case of export option, for each task, a sub-folder " & _
                       "with the task name will be created under the specified export path. All selected reports will be exported to a time-stamped folder in the format ""yyyy-mm-dd hh.mm.ss"" under the task name folder."
                End If
            ElseIf IsDeliveryOnly Then
                lblDescription.Text = FinishHint
            Else
                lblDescription.Text = "Enter a unique task name and specify its schedule settings. "
            End If
        ElseIf _currentStep = 6 Then
            If IsDomainMode And IsServerMode Then
                If IsDeliveryOnly Then
                    lblDescription.Text = FinishHint
                Else
                    lblDescription.Text = "Enter a unique task name and specify its schedule settings. "
                End If
            Else
                ' The plain delivery-only sequence ends at step 5, so step 6 sets no text here.
                If IsDeliveryOnly = False Then lblDescription.Text = FinishHint
            End If
        ElseIf _currentStep = 7 Then
            If IsDeliveryOnly = False Then lblDescription.Text = FinishHint
        End If

    End Sub

    ''' <summary>
    ''' Hides any e-mail tooltip left on DescriptionBox, then steps back without going below 1. For
    ''' example, pressing Back at step 1 leaves the counter at 1. The current step is then
    ''' re-rendered by the same routines Next uses. When the category is neither of the two handled
    ''' below, nothing is redrawn.
    ''' </summary>
    Private Sub OnBackClicked(ByVal sender As Object, ByVal e As EventArgs) Handles cmdBack.Click

        If ToolTip1.Active Then ToolTip1.Hide(DescriptionBox)

        If _currentStep > 1 Then _currentStep -= 1

        lblInfo.Text = "Step " & _currentStep & " of " & _totalSteps
        ' Restores the Next caption in case it had been changed for the last step or for the OK
        ' state.
        cmdNext.Text = "&Next>"

        UpdateNextButtonState()
        If IsDeliveryOnly Then
            NavigateNext()
        Else

            Select Case GetSelectedCategory()

                Case ReportCategory.BuiltinReportCategory_DOMAIN_USER_RESOURCE_REPORTS
                    ShowCurrentStep()
                Case ReportCategory.BuiltinReportCategory_PERMISSIONS_REPORTS
                    ShowStep()
            End Select

        End If

    End Sub

    ''' <summary>
    ''' Validates the step being left, then advances the counter and renders the new step. Any
    ''' failed check exits early, so the counter only moves once every check for that step has
    ''' passed.
    ''' </summary>
    Private Sub OnNextClicked(ByVal sender As Object, ByVal e As EventArgs) Handles cmdNext.Click

        Dim proceed As Boolean
        Dim reportTree As TreeView = Nothing
        Dim category As ReportCategory
        Dim entityName As String = ""
        Dim emailAddresses As String
        Dim mailDialogResult As DialogResult

        ' The OK state hides Back and renames Close; the first Next click restores the normal
        ' wizard buttons before the checks run.
        If cmdNext.Text = "OK" Then
            cmdNext.Text = "&Next>"
            cmdBack.Visible = True
            cmdClose.Text = "C&lose"
        End If

        ' At step 2, the domain tree takes priority when both flags are set; the server tree is
        ' then checked at step 3 below.
        If _currentStep = 2 Then
            If IsDomainMode Then
                reportTree = tvwDomainReports
                entityName = "Domain"
            ElseIf IsServerMode Then
                reportTree = tvwServerReports
                entityName = "Server"
            End If

            If IsDomainMode Or IsServerMode Then
                ' On failure, loads the grid for the first report with no schedule rows, so the
                ' user lands on the report that still needs entries.
                If ValidateTreeSelection(reportTree, IsDeliveryOnly) = False Then
                    If IsDomainMode Then
                        LoadDomainScheduleRows(grdDomains, reportTree.SelectedNode.Name, IsDeliveryOnly)
                    ElseIf IsServerMode Then
                        LoadComputerScheduleRows(grdServers, reportTree.SelectedNode.Name, IsDeliveryOnly)
                    End If
                    MsgBox("Select " & entityName & "s for each report.", MsgBoxStyle.Exclamation, "ARKWE")

                    Exit Sub
                End If
            End If

            If RequiresAccounts Then
                ' Account selection is enforced only when both RequiresAccounts and
                ' AccountSelectionRequired are true.
                If AccountSelectionRequired AndAlso lvwSelectedAccounts.Items.Count = 0 Then
                    MsgBox("Select at least one user/group account.", MsgBoxStyle.Exclamation, "ARKWE")
                    Exit Sub
                End If
            End If
        End If

        If _currentStep = 3 Then
            ' Only the combined domain-and-server mode has a server-selection step at 3.
            If IsDomainMode And IsServerMode Then
                If ValidateTreeSelection(tvwServerReports, IsDeliveryOnly) = False Then
                    LoadComputerScheduleRows(grdServers, tvwServerReports.SelectedNode.Name, IsDeliveryOnly)
                    MsgBox("Select Servers for each report", MsgBoxStyle.Exclamation, "ARKWE")
                    Exit Sub
                End If
            End If

        End If

        If RequiresSharedFolders Then
            proceed = True
            If Me.ActiveControl IsNot Nothing Then
                ' When the folder path box has focus and contains non-blank text, pressing Next
                ' adds that folder instead of advancing. The non-zero Len result converts to True.
                If LCase(Me.ActiveControl.Name) = "txtfolderpath" Then
                    If Len(Trim(txtFolderPath.Text)) Then

                        OnAddFolderClick(cmdAddFolder, New System.EventArgs)
                        proceed = False
                        Exit Sub
                    End If
                End If
            End If
            If proceed Then
                If DomainTreeBuilder.IsAnySharedFolderSelectedInListview(lvwFolders) = False Then
                    MsgBox("Select at least one shared folder.", MsgBoxStyle.Exclamation, "ARKWE")
                    Exit Sub
                End If
            End If
            If Not SetVisbiltyForValidationEmailOption() Then
                Exit Sub
            End If
        End If

        If RequiresDeliveryValidation Then
            If Not ValidateDeliveryOptions(RequiresAccounts, AccountSelectionRequired, IsDomainMode, IsServerMode, IsDeliveryOnly) Then Exit Sub

            ' Only steps 3 to 6 can hold delivery options. When the e-mail check box is ticked,
            ' the To address in DescriptionBox must be non-empty and must pass
            ' GetAndValidateEmailAddress.
            If (_currentStep >= 3 And _currentStep <= 6) AndAlso (ActiveCheckBox.CheckState = CheckState.Checked) Then
                If DescriptionBox.Text = "" Then
                    DomainTreeBuilder.ShowTip(ToolTip1, "Enter a value for To address.", DescriptionBox, "E-mail Feature", ToolTipIcon.Info)
                    DomainTreeBuilder.ShowTip(ToolTip1, "Enter a value for To address.", DescriptionBox, "E-mail Feature", ToolTipIcon.Info)
                    Exit Sub
                End If

                emailAddresses = String.Empty

                If False = GetAndValidateEmailAddress(DescriptionBox, emailAddresses) Then Exit Sub

                ' In Create mode, if both form boxes and the cached shared values are all empty,
                ' previous settings are loaded into the boxes. If only one box is empty, both
                ' boxes are overwritten from the cached values.
                If gTaskSettings.Mode = "Create" Then
                    If _additionalMailSettings.SmtpServerBox.Text = String.Empty AndAlso _additionalMailSettings.FromAddressBox.Text = String.Empty AndAlso DomainTreeBuilder.strmailserver = String.Empty AndAlso DomainTreeBuilder.strfromaddress = String.Empty Then
                        DomainTreeBuilder.GetPreviousSettings(_additionalMailSettings.SmtpServerBox.Text, _additionalMailSettings.FromAddressBox.Text)
                    ElseIf _additionalMailSettings.SmtpServerBox.Text = "" OrElse _additionalMailSettings.FromAddressBox.Text = "" Then
                        _additionalMailSettings.SmtpServerBox.Text = DomainTreeBuilder.strmailserver
                        _additionalMailSettings.FromAddressBox.Text = DomainTreeBuilder.strfromaddress
                    End If
                End If

                ' If the server or From address is still missing, the mail settings dialog opens
                ' with the To address prefilled. OK copies its values into the shared
                ' DomainTreeBuilder fields for later tasks.
                If _additionalMailSettings.SmtpServerBox.Text = "" Or _additionalMailSettings.FromAddressBox.Text = "" Then

                    _additionalMailSettings.ToAddressBox.Text = DescriptionBox.Text.Trim

                    mailDialogResult = Nothing
                    mailDialogResult = _additionalMailSettings.ShowDialog()

                    If mailDialogResult = DialogResult.OK Then
                        DomainTreeBuilder.strmailbody = _additionalMailSettings.MailBodyBox.Text
                        DomainTreeBuilder.strmailsubject = _additionalMailSettings.MailSubjectBox.Text
                        DomainTreeBuilder.strfromaddress = _additionalMailSettings.FromAddressBox.Text
                        DomainTreeBuilder.strmailserver = _additionalMailSettings.SmtpServerBox.Text
                    ElseIf mailDialogResult = DialogResult.Cancel Then

                        ' Cancel lowers the counter so the increment further down leaves the step
                        ' unchanged: step 4 becomes 3, then 4 again.
                        _currentStep = _currentStep - 1
                    End If

                End If
            End If

            ' Settings are saved whenever delivery validation passes, even if the user then
            ' declines printing below.
            Call SaveSettings(_exportOptions)
            ' _isClosing is set before the print prompt, so the confirmation appears at most once.
            ' Answering No stops this click, but the next click proceeds without asking again.
            If (_currentStep >= 3 And _currentStep <= 6) AndAlso _isClosing = False Then
                _isClosing = True

                If ChkPrint.CheckState = CheckState.Checked Then
                    If MsgBox("Selecting the Print option will send all pages of the reports directly to the printer using default print settings." _
                           & vbNewLine & vbNewLine & "Continue?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "ARKWE") = MsgBoxResult.No Then
                        Exit Sub
                    End If
                End If

            End If
        End If

        ' When _isInitializing is set, the task name, run-as name and password are checked before
        ' leaving the step.
        If _isInitializing Then
            If ValidateInput(Trim(TxtTaskName.Text), gTaskSettings.Mode) = False Then Exit Sub

            If Not IsValidRunAsName(txtRunas.Text) Then
                Exit Sub
            End If

            ' A password of "." or empty counts as not set. With a run-as name, the password
            ' dialog opens, and a password still equal to "." blocks the step. Without a run-as
            ' name, the password is stored as empty.
            If _scheduleSettings.m_strPassword = "." Or _scheduleSettings.m_strPassword = "" Then

                If Not txtRunas.Text = "" Then

                    OnPasswordClick(cmdSetpassword, New EventArgs)

                    If _scheduleSettings.m_strPassword = "." Then Exit Sub

                Else
                    _scheduleSettings.m_strPassword = ""
                End If
            End If
        End If

        ' The counter never exceeds _totalSteps, so clicking Next on the last step re-renders that
        ' step.
        If _currentStep < _totalSteps Then _currentStep += 1

        lblInfo.Text = "Step " & _currentStep & " of " & _totalSteps

        If _currentStep > 1 Then
            cmdBack.Enabled = True
        End If

        ' Delivery-only tasks use a check-box tree without images and render through NavigateNext.
        If IsDeliveryOnly Then
            tvwReports.ImageList = Nothing
            tvwReports.CheckBoxes = True
            NavigateNext()
        Else

            category = GetSelectedCategory()
            Select Case category

                ' User-resource reports are ticked with check boxes, while permissions reports use
                ' the image list without check boxes.
                Case ReportCategory.BuiltinReportCategory_DOMAIN_USER_RESOURCE_REPORTS
                    tvwReports.ImageList = Nothing
                    tvwReports.CheckBoxes = True
                    ShowCurrentStep()
                Case ReportCategory.BuiltinReportCategory_PERMISSIONS_REPORTS
                    tvwReports.ImageList = ImgListTvw
                    tvwReports.CheckBoxes = False
                    ShowStep()
                Case Else

                    ' When no category is selected, the combo box is set from the task's saved
                    ' category: item 1 for user-resource reports and item 2 for any other
                    ' category.
                    lblInfo.Text = SelectCategoryText

                    If gTaskSettings.ScheduledReportCategory = ReportCategory.BuiltinReportCategory_DOMAIN_USER_RESOURCE_REPORTS Then
                        cboReportCategory.SelectedItem = cboReportCategory.Items(1)
                    Else
                        cboReportCategory.SelectedItem = cboReportCategory.Items(2)
                    End If
            End Select
        End If

    End Sub

#End Region

End Class
End Namespace
