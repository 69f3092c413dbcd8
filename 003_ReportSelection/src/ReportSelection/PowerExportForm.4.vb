' Part of an export task form that edits the selected report's criteria, opens host, user/group
' and share pickers, rebuilds the report combo from the checked report tree, and runs schedule,
' password and printer setup. Report numbers come from stripping "Report" from a report or node
' name, and they pick the branch: above 200 disables criteria, below 100 saves groups only, and
' 101–299 also saves custom groups or marks the custom-data combo entry. The dialogs share state
' through the form's fields. _reportSettings goes to the criteria dialog and _scheduleSettings to
' the month and password dialogs. _currentStep, IsDeliveryOnly and IsDomainMode shape the picker's
' SearchInfo.
Namespace ReportSelection
Partial Friend Class PowerExportForm
    Inherits System.Windows.Forms.Form

    Private _collectedFolders As Collection

    Private _scheduleSettings As ScheduleSettings
    Public gTaskSettings As ExportTaskSettings
    Private _currentTaskName As String

    ''' <summary>
    ''' Opens the criteria dialog for the current report and, if the dialog marked the settings
    ''' dirty, writes the new criteria and description to the back end. It then re-fires the
    ''' criteria tree's node-click handler to refresh the view.
    ''' </summary>
    Private Sub OnCriteriaSettingsClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCriteriaSettings.Click
        Dim cn As Object
        Dim reportName As String
        Dim criteriaDescription As String
        Dim tableName As String = String.Empty
        Dim isConnected As Boolean = False
        Dim isCriteria2Required As Boolean
        Dim ListObjects As String()
        Dim ExistingObjects As String()
        Dim MaxValidReport As Short
        Dim Groups As String()
        ' Only leaf criteria nodes (or no selection) proceed; a selected node with children exits
        ' silently.
        If Me.tvwCriteriaSettings.SelectedNode IsNot Nothing AndAlso Me.tvwCriteriaSettings.SelectedNode.GetNodeCount(False) > 0 Then Return
        ' For example, "Report150" becomes 150; a name whose remainder is not numeric makes CShort
        ' throw.
        MaxValidReport = CShort(Replace(_reportSettings.ReportName, "Report", ""))
        If MaxValidReport > 200 Then
            MsgBox("Criteria settings do not apply to this report", MsgBoxStyle.Exclamation, "ARKWE")
            Return
        End If
        My.Forms.CriteriaForm.gReportSettings = _reportSettings
        My.Forms.CriteriaForm.ShowDialog()
        ' Setting the My.Forms default instance to Nothing disposes it, so the next access builds
        ' a fresh dialog.
        My.Forms.CriteriaForm = Nothing
        ' Nothing is written unless the dialog set IsDirty.
        If _reportSettings.IsDirty = True Then
            ' Back end 0 opens an ADODB connection to the DbName database; back end 1 uses the
            ' single-SQL database name and also resolves the table name. Otherwise tableName stays
            ' empty.
            If (ARKWECommon.ADConnectionManager.BackEndDatabase = 0) Then
                cn = CreateObject("ADODB.Connection")
                isConnected = ARKWECommon.mGlob.OpenConnection(cn, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"))
            ElseIf (ARKWECommon.ADConnectionManager.BackEndDatabase = 1) Then
                isConnected = mGlob.OpenDBConnectionEx(cn, MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
                tableName = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")
            End If
            If isConnected = True Then
                reportName = _reportSettings.ReportName
                Dim reports As Object
                reports = New WelraTor.Reports
                reports.GObj_DataHandler = MainModule.GObj_DataHandler
                ' GStr_Tab is set to "Reports-" plus the report name before the reports object is
                ' queried.
                MainModule.GObj_DataHandler.GStr_Tab = "Reports-" & reportName
                isCriteria2Required = reports.IsCriteria2Required(reportName)
                ' Criteria1 holds the primary criteria as a pipe-delimited list.
                ListObjects = Split(_reportSettings.Criteria1, "|")
                If Not isCriteria2Required Then
                    criteriaDescription = reports.GetCriteriaDescription(reportName, ListObjects, , False)
                    Call SaveReportCriteria(cn, reportName, ListObjects, False, criteriaDescription, tableName, Nothing, Nothing)
                Else
                    ' Reports that need a second criteria set read it from Criteria2, also
                    ' pipe-delimited.
                    Groups = Split(_reportSettings.Criteria2, "|")
                    criteriaDescription = reports.GetCriteriaDescription(reportName, ListObjects, Groups, False)
                    MaxValidReport = CShort(Replace(reportName, "Report", ""))
                    ' For example, report 50 saves the groups only, while report 150 also passes
                    ' CustomGroupsList split on commas. A report numbered exactly 100 matches
                    ' neither branch and saves nothing.
                    If MaxValidReport < 100 Then
                        Call SaveReportCriteria(cn, reportName, ListObjects, False, criteriaDescription, tableName, Groups, Nothing)
                    ElseIf (MaxValidReport > 100 And MaxValidReport < 300) Then
                        ExistingObjects = Split(_reportSettings.CustomGroupsList, ",")
                        Call SaveReportCriteria(cn, reportName, ListObjects, False, criteriaDescription, tableName, Groups, ExistingObjects)
                    End If
                End If
                ListObjects = Nothing
                Groups = Nothing
                ExistingObjects = Nothing
                ' The connection is closed with the call matching how it was opened.
                If (ARKWECommon.ADConnectionManager.BackEndDatabase = 0) Then
                    ARKWECommon.mGlob.CloseConnection(cn)
                Else
                    mGlob.CloseDBConnectionEx(cn)
                End If
                reports = Nothing
                ' A synthetic click with no mouse button replays the node selection so the display
                ' reflects the saved criteria.
                OnCriteriaNodeClicked(tvwCriteriaSettings, New TreeNodeMouseClickEventArgs(tvwCriteriaSettings.SelectedNode, MouseButtons.None, 0, 0, 0))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Index in cboReports of the custom-data report (numbered 101–299), or -1 when there is none.
    ''' </summary>
    Private _customDataIndex As Short

    ''' <summary>
    ''' Clears the combo and _customDataIndex, then walks every root of tvwReports so the combo
    ''' lists checked leaves in tree order.
    ''' </summary>
    Private Sub PopulateReportList()
        Dim node As System.Windows.Forms.TreeNode
        Dim nodes As System.Windows.Forms.TreeNodeCollection
        _customDataIndex = -1
        cboReports.Items.Clear()
        nodes = Me.tvwReports.Nodes
        For Each node In nodes
            Call AddReportNodes(node)
        Next node
    End Sub

    Private _currentStep As Short

    ''' <summary>
    ''' Depth-first visit that resets each node's colours and adds checked leaf nodes to cboReports
    ''' by name. If several leaves fall in 101–299, the last one added sets _customDataIndex.
    ''' </summary>
    Private Sub AddReportNodes(ByRef node As System.Windows.Forms.TreeNode)
        Dim childNode As System.Windows.Forms.TreeNode
        Dim reportNumber As Short
        Dim itemIndex As Integer
        node.BackColor = System.Drawing.SystemColors.Window
        node.ForeColor = System.Drawing.SystemColors.WindowText
        If node.GetNodeCount(False) = 0 And node.Checked = True Then
            itemIndex = cboReports.Items.Add(node.Name)
            ' In delivery-only mode, report numbers are not parsed, so _customDataIndex stays -1.
            If Not IsDeliveryOnly Then
                reportNumber = CShort(Replace(node.Name, "Report", ""))
                If reportNumber > 100 And reportNumber < 300 Then _customDataIndex = CShort(itemIndex)
            End If
        End If
        For Each childNode In node.Nodes '  child nodes
            Call AddReportNodes(childNode)
        Next childNode
    End Sub

    Private IsDeliveryOnly As Boolean

    Private IsDomainMode As Boolean

    Private _isValidated As Boolean
    Private _isDomainReport As Boolean

    ''' <summary>
    ''' Shared handler for three picker buttons, told apart by the sender's TabIndex: 7 is the
    ''' domain picker, 53 user/group, 65 shares, and any other value the server picker.
    ''' </summary>
    Private Sub OnReportSelectionClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDomainList0.Click, cmdDomainList1.Click, cmdDomainList3.Click
        Dim reportTree As Object
        Dim isShareSelection As Boolean
        Dim isUserGroupSelection As Boolean
        Dim searchInfo As ARKWECommon.SearchInfo
        ' TabIndex is read late-bound from the Object sender.
        Dim buttonIndex As Short = CShort(sender.TabIndex)
        Dim selectedReport As String = ""
        Dim selectedReportId As String = ""

        searchInfo = New ARKWECommon.SearchInfo
        _isDomainReport = (buttonIndex = 7)
        isUserGroupSelection = (buttonIndex = 53)
        isShareSelection = (buttonIndex = 65)
        If _isDomainReport Then
            reportTree = tvwDomainReports
        ElseIf isUserGroupSelection Then
            reportTree = tvwReports
        ElseIf isShareSelection Then
            reportTree = tvwReports
        Else
            reportTree = tvwServerReports
        End If
        If reportTree.SelectedNode IsNot Nothing Then
            ' The report is passed as "Text|Name", and both strings stay empty when the chosen
            ' tree has no selection.
            selectedReport = reportTree.SelectedNode.Text & "|" & reportTree.SelectedNode.Name
            selectedReportId = reportTree.SelectedNode.Name
        End If

        searchInfo.IsStandardReport = IsDeliveryOnly
        If _isDomainReport Then
            searchInfo.ReportsTreeview = tvwDomainReports
            searchInfo.IsDomainReport = _isDomainReport
            searchInfo.ReportName = selectedReport
            searchInfo.ReportID = selectedReportId
            ' When neither delivery-only nor step 2 in domain mode applies, LoadOnlyDomain keeps
            ' the SearchInfo default.
            If IsDeliveryOnly Then
                searchInfo.LoadOnlyDomain = False
            ElseIf (_currentStep = 2 And IsDomainMode) Then
                searchInfo.LoadOnlyDomain = True
            End If
        Else
            searchInfo.IsDomainReport = _isDomainReport
            searchInfo.ReportName = selectedReport
            searchInfo.ReportID = selectedReportId
            searchInfo.LoadOnlyDomain = False
            ' User/group selection is limited to one server, with domain selection and the
            ' apply-to option turned off.
            If isUserGroupSelection Then
                searchInfo.AllowDomainSelection = False
                searchInfo.MaximumServerSelection = 1
                searchInfo.EnableApplyToOption = False
                searchInfo.EnumObjectType = "Reports-Enumeration-UserGroups"
                searchInfo.IsPermissionsReport = True
                searchInfo.Currentstep = _currentStep
                searchInfo.HostSelectionDescriptionType = ARKWECommon.SearchInfo.PowerExportActionEnum.PowerExportActionUserAndGroupSelection
                searchInfo.ReportsTreeview = CType(reportTree, System.Windows.Forms.TreeView)
            ElseIf isShareSelection Then
                searchInfo.EnumObjectType = "Reports-Enumeration-Shares"
                searchInfo.EnableApplyToOption = False
                searchInfo.IsPermissionsReport = True
                searchInfo.HostSelectionDescriptionType = ARKWECommon.SearchInfo.PowerExportActionEnum.PowerExoprtActionSharedFolderSelection
                searchInfo.ReportsTreeview = CType(reportTree, System.Windows.Forms.TreeView)
            Else
                searchInfo.ReportsTreeview = tvwServerReports
                searchInfo.AllowDomainSelection = True
                searchInfo.MaximumServerSelection = -1
            End If
        End If
        ' Builtin tasks in the permissions category use the share-aware enterprise dialog, and its
        ' selected shares are collected only when it returns OK. All other tasks use the plain
        ' enterprise dialog.
        If gTaskSettings.TaskType = DomainTreeBuilder.TaskType.TaskTypeBuiltin And gTaskSettings.ScheduledReportCategory = PowerExportForm.ReportCategory.BuiltinReportCategory_PERMISSIONS_REPORTS Then

            My.Forms.frmEnterpriseWithShares.gobjReportInfo = searchInfo
            Dim MyFrmWithShares As System.Windows.Forms.DialogResult = Nothing
            MyFrmWithShares = My.Forms.frmEnterpriseWithShares.ShowDialog
            If MyFrmWithShares = System.Windows.Forms.DialogResult.OK Then
                CollectSelectedShares(My.Forms.frmEnterpriseWithShares.tvwEnterprise, False, True)
            End If
            My.Forms.frmEnterpriseWithShares = Nothing
        Else
            My.Forms.EnterpriseForm.gobjReportInfo = searchInfo
            My.Forms.EnterpriseForm.SelectedBuiltinReportName = SelectedBuiltinReportName
            My.Forms.EnterpriseForm.ShowDialog()
            My.Forms.EnterpriseForm = Nothing
        End If
        searchInfo = Nothing
        ' After the dialog, the tree that was used is refreshed by replaying its node click. The
        ' user/group branch deliberately does nothing.
        If _isDomainReport Then
            If tvwDomainReports.SelectedNode IsNot Nothing Then OnDomainNodeMouseClick(tvwDomainReports, New TreeNodeMouseClickEventArgs(tvwDomainReports.SelectedNode, MouseButtons.None, 0, 0, 0))
        ElseIf isUserGroupSelection Then
        ElseIf isShareSelection Then

            Me.Refresh()
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            ' Domains are reloaded only when the selected host still has unreported shares. The
            ' enumerator database name follows the same back-end choice as the criteria save.
            If tvwReports.SelectedNode IsNot Nothing AndAlso HasUnreportedHosts(tvwReports.SelectedNode.Name, "Reports-Enumeration-Shares", IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Enumerator"), GObj_DataHandler.SingleSQLDbName("Enumerator")), GObj_DataHandler.GetTableResName("Enumerator")) Then
                Call LoadComputerDomains(tvwReports.SelectedNode.Name)
            End If
            If tvwReports.SelectedNode IsNot Nothing Then Call PopulateSharedFolders(lvwFolders, tvwReports.SelectedNode.Name, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Enumerator"), GObj_DataHandler.SingleSQLDbName("Enumerator")), _collectedFolders, GObj_DataHandler.GetTableResName("Enumerator"))
            Call UpdateFolderControlsState()
            ' Reset and Next are enabled only when at least one shared folder was listed.
            ResetButton.Enabled = (lvwFolders.Items.Count > 0)
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            cmdNext.Enabled = (lvwFolders.Items.Count > 0)
        Else
            If tvwServerReports.SelectedNode IsNot Nothing Then OnServerNodeMouseClick(tvwServerReports, New TreeNodeMouseClickEventArgs(tvwServerReports.SelectedNode, MouseButtons.None, 0, 0, 0))
        End If
    End Sub

    ''' <summary>
    ''' The month dialog edits _scheduleSettings, so the schedule label is rebuilt after it closes.
    ''' </summary>
    Private Sub OnMonthsClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdMonths.Click
        My.Forms.MonthSelectionForm.m_TaskMonthsSel = _scheduleSettings
        My.Forms.MonthSelectionForm.ShowDialog()
        UpdateScheduleLabel()
    End Sub

    Private Sub OnPasswordClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSetpassword.Click
        My.Forms.PasswordForm.m_TaskPWD = _scheduleSettings
        With My.Forms.PasswordForm
            ' Places the password dialog near the scheduled-task label, using fixed offsets of 15
            ' and 30 from the frame and label positions.
            .Top = Me.Top + (Me.ClientRectangle.Height - fraScheduleSettings.Height) + (lblScheduledTask.Top - lblScheduledTask.Height) + 15
            .Left = Me.Left + fraScheduleSettings.Left + lblScheduledTask.Left + 30
            .ShowDialog()
        End With
        My.Forms.PasswordForm = Nothing
        Me.Refresh()
    End Sub

    Private Sub OnRefreshClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles DtpOnce.ValueChanged
        UpdateScheduleLabel()
    End Sub

    ''' <summary>
    ''' Has no Handles clause, so it runs only for events attached to it with AddHandler.
    ''' </summary>
    Private Sub OnSettingChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        UpdateScheduleLabel()
    End Sub

    Private Sub LoadInstalledPrinters()

        Dim printerName As Object
        ' Any error while enumerating printers skips to the next statement, so the list may end up
        ' partial or empty without an error being raised.
        On Error Resume Next
        cboPrinters.Items.Clear()
        For Each printerName In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            cboPrinters.Items.Add(printerName)
        Next
        ' The first printer is preselected. With no printers, the print check box, the printer
        ' combo and its label are disabled.
        If (cboPrinters.Items.Count <> 0) Then
            cboPrinters.SelectedIndex = 0
        Else
            ChkPrint.Enabled = False
            ChkPrint.BackColor = SystemColors.Control
            cboPrinters.Enabled = False
            cboPrinters.BackColor = SystemColors.Control
            lblPrinter.Enabled = False
        End If
        If (System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count >= 1) Then
            ' Stores the first installed printer's name in _currentTaskName.
            _currentTaskName = System.Drawing.Printing.PrinterSettings.InstalledPrinters(0)
        End If
    End Sub

    ''' <summary>
    ''' Handles Activated rather than Paint, and the _isValidated flag limits it to a single repaint
    ''' on the first activation.
    ''' </summary>
    Private Sub OnFormPaint(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If _isValidated Then Return
        _isValidated = True
        Refresh()
    End Sub

End Class
End Namespace
