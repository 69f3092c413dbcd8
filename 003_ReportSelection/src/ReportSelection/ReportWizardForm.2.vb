' Runs the report wizard: it fills the report tree for a category, moves between numbered steps,
' and on Finish clears pending report rows and collects the user's selections. HandleNextStep and
' ValidateAndAdvance move _currentStep forward, set the step label and then call ToggleFrames.
' ToggleFrames first calls UpdateStepDescription for the header text, then shows the frame for the
' step and the report number. The report number comes from _selectionInfo.ReportKey, so that key
' must be set before any step after the first. Reports numbered 201 to 299 skip the criteria and
' database work that the other reports get.
Imports ARKWECommon

Namespace ReportSelection
Partial Friend Class ReportWizardForm
    Inherits System.Windows.Forms.Form


#Region "Global Variables"

#End Region

    ''' <summary>
    ''' Adds one parent node named after the category, then one child node for each title string
    ''' that GetReportTitles returns. Each child's Tag holds the report description.
    ''' </summary>
    Private Sub LoadReportsForCategory(ByVal category As String)
        Dim idx As Short
        Dim xReports As New WelraTor.Reports
        xReports.GObj_DataHandler = GObj_DataHandler
        Dim xArray() As String
        Dim xKey, xTitle As String
        Dim xTitles As Object
        Dim xParentNode As TreeNode = tvwBuiltinReports.Nodes.Add("", category, category, category)
        ' GStr_Tab is set before GetReportTitles is called, so that call runs with the category's
        ' "Reports-" tab name.
        GObj_DataHandler.GStr_Tab = "Reports-" & category
        xTitles = xReports.GetReportTitles
        Dim xChildNode As TreeNode
        ' Each entry must contain a ";". Without one, InStr returns 0 and Mid gets a negative
        ' length and throws.
        For idx = 0 To UBound(xTitles, 1)
            ' The text before the first ";" becomes the node text and the rest becomes the key.
            ' For example, "Users;Report5" gives the title "Users" and the key "Report5".
            xTitle = Mid(xTitles(idx), 1, InStr(xTitles(idx), ";") - 1)
            xKey = Mid(xTitles(idx), InStr(xTitles(idx), ";") + 1)
            xChildNode = xParentNode.Nodes.Add(xKey, xTitle, "Report", "Report")
            xChildNode.Tag = xReports.GetReportDescription(xKey)
        Next
        xReports = Nothing
        xTitles = Nothing
        xArray = Nothing
    End Sub

    ''' <summary>
    ''' Shows the frame for _currentStep and updates the buttons. It also handles the Finish click,
    ''' because cmdCancel serves as the Next/Finish button.
    ''' </summary>
    Public Sub ToggleFrames()

        Dim xrptnumber As Short

        UpdateStepDescription()

        ' The number comes from the key with "Report" removed, so "Report18" gives 18. CShort
        ' throws if what is left is not a number.
        xrptnumber = CShort(Replace(_selectionInfo.ReportKey, "Report", ""))
        Dim xFolderpath As String

        ' The Finish branch runs when the button caption is already "&Finish". It returns early
        ' and skips all of the step-specific code below.
        If Me.cmdCancel.Text = "&Finish" Then
            _currentStep = _totalSteps

            ' Replace Report in ReportKey, convert it to short value and store it xrptnumber
            xrptnumber = CShort(Replace(_selectionInfo.ReportKey, "Report", ""))
            ' Redraw is locked while several frames and buttons change at once, then unlocked with
            ' 0. Without the lock the form can flicker through partial states.
            DomainTreeBuilder.LockWindowUpdate(Me.Handle.ToInt32)
            fraGroupsList.Visible = False
            cmdOK.Enabled = False
            cmdClose.Enabled = False
            cmdCancel.Enabled = False
            fraCriteria.Visible = False
            fraServer.Visible = False
            DomainTreeBuilder.LockWindowUpdate(0)
            ' As the page is repainted fine needn't add DoEvents here

            ' Replace Report in ReportKey, convert it to short value and store it xrptnumber
            xrptnumber = CShort(Replace(_selectionInfo.ReportKey, "Report", ""))
            ' Both cancel flags are cleared and the busy flag is set before the selection is read
            ' and the form closed, as Mono raises FormClosed inside Close.
            _isCancelled2 = False
            _isCancelled = False
            _isBusy = True
            ' Reports 201 to 299 skip the table clearing and tree gathering below and only get
            ' their buttons re-enabled.
            If Not (xrptnumber > 200 And xrptnumber < 300) Then
                xFolderpath = GetOption()

                If xFolderpath = "Selected" Or xFolderpath = "All" Or xFolderpath = "Single" Then
                    ' BackEndDatabase 0 clears the rows with a null TaskName from the "Reports"
                    ' database table. Setting 1 clears the same rows in the SQL table, whose name
                    ' gets the configured prefix.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        Call DomainTreeBuilder.Zap("tblReportConfig", GObj_DataHandler.DbName("Reports"), "[TaskName] is null")

                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                        Call DomainTreeBuilder.ZapSQLTable("[" + ADConnectionManager.GetSQLTablesName() + "BRtblReportConfig]", ADConnectionManager.GetSQLDBName(), "[TaskName] is null")
                    End If
                    If ADConnectionManager.EnumerationMode = 0 Then
                        SaveReportSelections(_selectionInfo.ReportKey, xrptnumber < 300, Nothing)
                    End If
                End If
                ' Report 18 gathers its tree through GetTreeElementsEX and also records whether
                ' only admin-group users are exported.
                If xrptnumber = 18 Then
                    GetTreeElementsEX()
                    'if this option is selected, then we export users of admin group only
                    _selectionInfo.IsAdminGroupOnly = CriteriaOption.Checked
                Else
                    GetTreeElements()
                End If

            End If
            ' Only OK and Close come back on. cmdCancel stays disabled after Finish.
            cmdOK.Enabled = True
            cmdClose.Enabled = True
            Return
        End If


        If _selectionInfo.ReportKey <> "" Then
            xrptnumber = CShort(Replace(_selectionInfo.ReportKey, "Report", ""))
        End If
        If _currentStep = 1 Then
            fraServer.Visible = False
            fraGroupsList.Visible = False
            fraCriteria.Visible = False
            fraReportSelection.Visible = True

            cmdOK.Enabled = False

        ElseIf _currentStep = 2 Then
            ' These three text pieces are emptied first, so a report limited to domains leaves
            ' them blank. Only the server-capable case fills them in.
            _domainSuffix = ""
            _selectedDomain = ""
            _selectedProfile = ""

            If xrptnumber > 200 And xrptnumber < 300 Then
            Else
                If Not _selectedHosts Is Nothing Then
                    ClearCollection(_selectedHosts)
                End If

                ' The domain tree is rebuilt when it is empty, or when _isLoaded is still set from
                ' an earlier visit. Otherwise the existing tree and its checks are kept.
                If tvwDomServers.Nodes.Count = 0 Or (tvwDomServers.Nodes.Count <> 0 And _isLoaded = True) Then
                    Dim xObj As Object = New WelraTor.Reports
                    'Assigning IsOnlyDomainReport function to blnLimitedReports 
                    _isOnlyDomainReport = xObj.IsOnlyDomainReport(_selectionInfo.ReportKey)
                    'Select the Domain node only if permission is there in all domains with report selected
                    Call DomainTreeBuilder.FillTreeWithDomainsEX(tvwDomServers, _isOnlyDomainReport, False, "unchecked", True)
                    'Prepare the Text to be Changed according to the Limited permission with report selected

                    'Checking Limited Permission for Domains for the Selected Report
                    If (_isOnlyDomainReport = True) Then
                        ' Change the Text "Select Domain / Server" if the Permission is not there for atlease one domain
                        optDomServers1.Text = "&Select Domain"

                    Else
                        ' Change the Text "Select Domain" to "Select Domain / Server" if the Permission is there for atlease one domain
                        optDomServers1.Text = "&Select Domain/Server"
                        _domainSuffix = "/server"
                        _selectedDomain = "/Server"
                        _selectedProfile = " This report can also be generated specifically for a single server by selecting the Server option."

                    End If

                    ' When the report is not limited to domains, the text reads "...for a specific
                    ' domain/server by selecting the Select Domain/Server option." followed by the
                    ' single-server sentence.
                    lblDescription.Text = "You can either generate the report across domains by selecting All Domains or for a specific domain" & _domainSuffix & " by selecting the Select Domain" & _selectedDomain & " option." & _selectedProfile
                    xObj = Nothing
                    'CheckForLimit on Domain for the selected Report

                    ResetFlag(_isOnlyDomainReport)

                    ' The handler for whichever option is checked is called again so its dependent
                    ' controls match the rebuilt tree. If no option is checked, idxOption stays 0
                    ' and the All option's handler runs.
                    Dim idxOption As Short
                    If optDomServers0.Checked Then
                        idxOption = 0
                    ElseIf optDomServers1.Checked Then
                        idxOption = 1
                    ElseIf optDomServers2.Checked Then
                        idxOption = 2
                    End If


                    If idxOption = 0 Then
                        OnServerOptionCheckedChanged(optDomServers0, New System.EventArgs())
                    ElseIf idxOption = 1 Then
                        OnServerOptionCheckedChanged(optDomServers1, New System.EventArgs())
                    ElseIf idxOption = 2 Then
                        OnServerOptionCheckedChanged(optDomServers2, New System.EventArgs())
                    End If


                    _domainIndex = 0
                End If
            End If

            If xrptnumber > 200 And xrptnumber < 300 Then
            Else

                fraServer.Visible = True
            End If

            fraGroupsList.Visible = False
            fraCriteria.Visible = False
            fraReportSelection.Visible = False
            ' When the wizard opens from the action pane, report selection is skipped, so OK
            ' (back) is disabled on what is its first shown step.
            If IsInputFromActionPane Then
                cmdOK.Enabled = False
            Else
                cmdOK.Enabled = True
            End If
            ' If step 2 is the last step, _isLoaded is cleared so a later visit does not rebuild
            ' the tree, and the button becomes Finish.
            If _currentStep = _totalSteps Then
                _isLoaded = False
                cmdCancel.Text = "&Finish"
            End If
        ElseIf _currentStep = 3 Then
            If _selectionInfo.ReportKey <> "" Then
                xrptnumber = CShort(Replace(_selectionInfo.ReportKey, "Report", ""))
            End If

            ' Criteria and account lists are reloaded only when _isLoaded is set. The flag is
            ' cleared just after, so going back and forth keeps what the user checked.
            If _isLoaded Then
                If xrptnumber < 200 Then LoadCriteria()
                If xrptnumber > 100 And xrptnumber < 200 Then
                    LoadAccountList()
                    cmdRemove.Enabled = False
                End If
            End If

            _isLoaded = False
            fraServer.Visible = False
            ' Numbers below 100 use the criteria frame and 101 to 199 use the group list. A number
            ' of exactly 100 or 200 matches neither branch and only hides the server frame.
            If xrptnumber < 100 Then
                fraCriteria.Visible = True
                If xrptnumber = 1 Or xrptnumber = 2 Or xrptnumber = 8 Or xrptnumber = 9 Or xrptnumber = 10 Or xrptnumber = 11 Or xrptnumber = 12 Or xrptnumber = 13 Or xrptnumber = 15 Or xrptnumber = 18 Then
                    lblDescription.Text = " Select atleast one criteria to generate the report. "
                ElseIf xrptnumber = 16 Or xrptnumber = 17 Then
                    lblDescription.Text = " Select atleast one share type to generate the report. "
                Else
                    lblDescription.Text = " Select atleast one OS type to generate the report. "
                End If
                ' The checked counts are refreshed before UpdateCancelButtonState, which decides
                ' whether Next/Finish can be clicked.
                CountCriteria1Checked()
                CountCheckedNodes(Me.tvwCriteria2)
                UpdateCancelButtonState()

                ' Report 18 keeps Next/Finish enabled whatever criteria counts were found.
                If xrptnumber = 18 Then
                    cmdCancel.Enabled = True
                End If
            ElseIf xrptnumber > 100 And xrptnumber < 200 Then
                fraCriteria.Visible = False
                fraReportSelection.Visible = False
                fraGroupsList.Visible = True
                CountCheckedNodes(Me.tvwAccounts)
                ' Next is allowed only once at least one account is checked.
                cmdCancel.Enabled = _selectedAccountCount > 0
            End If
        ElseIf _currentStep = 4 Then
            fraServer.Visible = False
            fraReportSelection.Visible = False
            fraGroupsList.Visible = False

            ' At step 4 only reports outside 201 to 299 show the criteria frame, with the
            ' filtering text.
            If Not (xrptnumber > 200 And xrptnumber < 300) Then
                fraCriteria.Visible = True
                lblDescription.Text = " To view the part of the report that is of more significance, change the report criteria settings. Only the data that matches the specified criteria will be displayed in the generated report. "
                CountCriteria1Checked()
                UpdateCancelButtonState()
            Else
                If xrptnumber > 220 Then
                End If
            End If

        ElseIf _currentStep = 5 Then
        End If

        ' Whichever step was shown, reaching _totalSteps turns the button into Finish.
        If _currentStep = _totalSteps Then
            cmdCancel.Text = "&Finish"
        End If

    End Sub

    ''' <summary>
    ''' Handles the Next/Finish click. It checks the step-2 input, moves forward one step (never
    ''' past _totalSteps), checks the SQL restriction, updates the step label and redraws through
    ''' ToggleFrames. Any runtime error goes to the log under the name "cmdCancel_Click".
    ''' </summary>
    Private Sub HandleNextStep(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click

        On Error GoTo Err_
        '===========================================
        'Signature: Private Sub HandleNextStep
        '===========================================
        Dim xTemp As String = ""
        Dim xFolderpath As String = ""
        Dim xSplit As Object = Nothing
        If Not mGlob.GB_FullVersion Then
            If fraServer.Visible = True Then
                If _currentStep = 2 And GetOption() = "All" Then
                ElseIf _currentStep = 2 And GetOption() = "Selected" Then
                End If
            End If
            If _currentStep = 2 Then
            End If
        End If

        ' With the Single option, a real scan profile must be chosen before leaving step 2. The
        ' placeholder item stops the move here.
        If _currentStep = 2 And GetOption() = "Single" Then
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            If Me.SavedProfilesComboBox.SelectedItem.ToString() = "--Select a Profile--" Then
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                MsgBox("Please select a scan profile.", MsgBoxStyle.Information, "ARKWE")
                Exit Sub
            End If
            If Not mGlob.GB_FullVersion Then
                If Me.SavedProfilesComboBox.SelectedItem.ToString() <> "--Select a Profile--" And Me.SavedProfilesComboBox.SelectedItem.ToString() <> "" Then
                End If
            End If
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        End If

        If Not ActiveControl Is Nothing Then
            If LCase(ActiveControl.Name) = "txtfolderpath" Then
            End If
        End If

        ' On Finish, _currentStep already equals _totalSteps, so it stays the same and
        ' ToggleFrames takes its Finish branch.
        If _currentStep < _totalSteps Then

            'Page is increased by one since the page has to shift only once
            _currentStep = _currentStep + 1
        End If

        If _currentStep = 2 Then
            ' With the SQL back end, "Users and Groups" reports other than Report18 are refused on
            ' arriving at step 2. From the action pane the form closes. Otherwise the wizard
            ' returns to step 1, and exiting before ToggleFrames leaves the report list visible.
            If ADConnectionManager.BackEndDatabase = 1 Then
                If _selectionInfo.ReportCategory = "Users and Groups" AndAlso _selectionInfo.ReportKey <> "Report18" Then
                    If IsInputFromActionPane Then
                        MessageBox.Show("The SQL database option is not applicable for the Built-in '" & _selectionInfo.ReportName & "' report.", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Me.Close()
                    Else
                        MessageBox.Show("The SQL database option is not applicable for the Built-in '" & tvwBuiltinReports.SelectedNode.Text & "' report.", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        _currentStep = 1
                    End If

                    Exit Sub
                End If

            End If
        End If

        ' From the action pane, report selection does not count as a step. Internal step 3 of 4 is
        ' shown as "Step 2 of 3".
        If IsInputFromActionPane Then
            lblInfo.Text = "Step " & CStr(_currentStep - 1) & " of " & CStr(_totalSteps - 1)
        Else
            lblInfo.Text = "Step " & CStr(_currentStep) & " of " & CStr(_totalSteps)
        End If

        cmdOK.Enabled = True

        ToggleFrames()

        Exit Sub
Err_:
        mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizard", "cmdCancel_Click")
    End Sub

    ''' <summary>
    ''' Moves forward like HandleNextStep but without the SQL check. When GB_FullVersion is off, it
    ''' first blocks the All option and any Selected host set that EnumerateAndValidateHostSelection
    ''' rejects. Errors are logged as "cmdCancel_Click_test".
    ''' </summary>
    Private Sub ValidateAndAdvance(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        On Error GoTo Err_
        '===========================================
        'Signature: Private Sub ValidateAndAdvance
        '===========================================
        Dim strServerName As String
        Dim xTemp As String
        Dim xSplit As Object = Nothing
        strServerName = ""
        xTemp = ""
        If Not mGlob.GB_FullVersion Then
            ' These checks apply only while the server frame is visible, so steps without it pass
            ' straight through.
            If fraServer.Visible = True Then

                If _currentStep = 2 And GetOption() = "All" Then
                    DomainTreeBuilder.ShowAppEvalDomainRestrictionMessage()
                    Exit Sub
                ElseIf _currentStep = 2 And GetOption() = "Selected" Then
                    If EnumerateAndValidateHostSelection(tvwDomServers, False) = False Then
                        DomainTreeBuilder.ShowAppEvalDomainRestrictionMessage()
                        Exit Sub
                    End If
                End If
            End If

            If _currentStep = 2 Then


            End If
        End If

        ' Uses the same placeholder check as HandleNextStep. When GB_FullVersion is off, a server
        ' name is then checked against the evaluation domain list, and an empty name stops the
        ' move with its own message.
        If _currentStep = 2 And GetOption() = "Single" Then
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            If Me.SavedProfilesComboBox.SelectedItem.ToString() = "--Select a Profile--" Then
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                MsgBox("Please select a scan profile.", MsgBoxStyle.Information, "ARKWE")
                Exit Sub
            End If
            If Not mGlob.GB_FullVersion Then
                If Not mGlob.ISEmpty(strServerName) Then
                    If Not DomainTreeBuilder.LookupEvaluationDomainList(strServerName, AppConstants.gvarAppEvaluationDomainList) Then
                        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                        DomainTreeBuilder.ShowAppEvalDomainRestrictionMessage()
                        Exit Sub
                    End If
                Else
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                    MsgBox("Unable to determine the domain to which the computer belongs.", MsgBoxStyle.Exclamation, "ARKWE")
                    Exit Sub
                End If
            Else
                Dim strErrMsg As String = "An unknown error occurred."

                If Not Information.IsNothing(xSplit) Then
                    ''If you get any error message, display it in the message box and exit
                    strErrMsg = xSplit(1)
                    xSplit = Nothing
                End If
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                Exit Sub
            End If
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        End If

        If Not ActiveControl Is Nothing Then
            If LCase(ActiveControl.Name) = "txtfolderpath" Then
            End If
        End If

        ' The step is capped at _totalSteps, so a click on the last step only refreshes the
        ' frames.
        If _currentStep < _totalSteps Then

            'Page is increased by one since the page has to shift only once
            _currentStep = _currentStep + 1
        End If

        ' From the action pane both numbers drop by one because the report selection step is
        ' skipped.
        If IsInputFromActionPane Then
            lblInfo.Text = "Step " & CStr(_currentStep - 1) & " of " & CStr(_totalSteps - 1)
        Else
            lblInfo.Text = "Step " & CStr(_currentStep) & " of " & CStr(_totalSteps)
        End If

        cmdOK.Enabled = True

        ToggleFrames()

        Exit Sub
Err_:
        mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizard", "cmdCancel_Click_test")
    End Sub

    ''' <summary>
    ''' Sets TitleLabel and lblDescription for the current step and report number. ToggleFrames
    ''' calls it before resetting the domain text pieces, so step 2 first shows the pieces from the
    ''' previous visit until ToggleFrames rewrites the text.
    ''' </summary>
    Private Sub UpdateStepDescription()

        Dim xTemp As Short

        ' The report key is read only after step 1, because no report need be chosen yet on step
        ' 1. There xTemp stays 0.
        If _currentStep > 1 Then
            Dim xrptKey As String = _selectionInfo.ReportKey
            xTemp = CShort(Replace(xrptKey, "Report", ""))
        End If

        'set the header text according to the selected report

        If _currentStep = 1 Then
            lblDescription.Text = "This window shows the list of Built-in reports available for the selected Built-in report category. Select any Report to proceed."
            TitleLabel.Text = ": Select Report"

        ElseIf _currentStep = 2 Then
            ' Numbers from 221 to 299 are the users-list flow. Numbers from 201 to 220 are the
            ' shared-folders flow, and everything else gets the domain/server text.
            If xTemp > 200 And xTemp < 300 Then
                If xTemp > 220 Then
                    TitleLabel.Text = ":  Select a server for Users-list"
                    lblDescription.Text = "Select a server, to retrieve available users and groups from."
                Else
                    TitleLabel.Text = ":  Select server(s) for Shared Folders-list"
                    lblDescription.Text = "Select a server, to retrieve available users and groups from."
                End If
            Else
                TitleLabel.Text = ":  Select Domain(s)/Server(s)"
                lblDescription.Text = "You can either generate the report across domains by selecting All Domains or for a specific domain" & _domainSuffix & " by selecting the Select Domain" & _selectedDomain & " option." & _selectedProfile
            End If

        ElseIf _currentStep = 3 Then
            If (xTemp > 200 And xTemp < 300) Then
                If xTemp > 220 Then
                    TitleLabel.Text = ":  Select User/Group Account(s)"
                    lblDescription.Text = "Select the user and/or group accounts for which you would like to view the permissions on files."
                Else
                    TitleLabel.Text = ": Select Shared Folder(s)"
                    lblDescription.Text = "Select one or more servers to retrieve available shares."
                End If
            Else
                TitleLabel.Text = ":  Select Report Criteria"
                lblDescription.Text = " Provide server\domain detail and select atleast one Group to generate the report. "
            End If

        ElseIf _currentStep = 4 Then
            ' Steps 4 and 5 have their own headers only for numbers 221 to 299. Other reports keep
            ' the text from the step before.
            If (xTemp > 200 And xTemp < 300) Then
                If (xTemp > 220) Then
                    TitleLabel.Text = ":  Select server(s) for Shared Folders-list"
                    lblDescription.Text = "Select one or more servers to retrieve available shares."
                End If
            End If

        ElseIf _currentStep = 5 Then
            If (xTemp > 200 And xTemp < 300) Then
                If (xTemp > 220) Then
                    TitleLabel.Text = ":  Select Shared Folder(s)"
                    lblDescription.Text = "Select the list of shared folders, for which you want the report to be generated, from the enumerated list using the checkboxes. You may also type the UNC path of a folder that is not in the list, such as a folder that is not shared, and then click Add."
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Turns the three option buttons into "All", "Selected" or "Single" and sets blnAllDomains to
    ''' match. Any state where neither of the first two is checked, including none checked, gives
    ''' "Single".
    ''' </summary>
    Public Function GetOption() As String
        'GetOption function return the options 
        If optDomServers0.Checked Then
            GetOption = "All"
            blnAllDomains = True
        ElseIf optDomServers1.Checked Then
            GetOption = "Selected"
            blnAllDomains = False
        Else
            GetOption = "Single"
            blnAllDomains = False
        End If
    End Function

End Class
End Namespace
