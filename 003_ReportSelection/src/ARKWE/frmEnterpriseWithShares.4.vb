' Drives a host-selection dialog where the user picks domains, servers and shares from a tree, or
' a saved scan profile instead, for the report described by the shared gobjReportInfo. The Load
' handler sets the description, button states and the report's host input option. The first
' Activated event then fills the tree and restores earlier selections from that option, so Load
' must run first. Expanding or clicking server nodes enumerates shares through
' ProcessManualUserServerInput. The flags _selectingShares, _applyToMode and _isRightButtonDown,
' set by collapse, expand, key and mouse handlers, decide whether the next node click is acted on,
' while _checkedNodeCount keeps a running tally of checked nodes.
Imports ARKWECommon

Namespace ARKWE
Partial Public Class frmEnterpriseWithShares
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Does its work only on the first activation, guarded by _formActivated, so when the form
    ''' regains focus later the tree is not refilled and the user's checks are not overwritten.
    ''' </summary>
    Private Sub HandleFormActivated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Activated
        Dim sNewReportName As String
        ' Any error jumps to the logging handler, which resumes at the exit label, so the
        ' window-update unlock and cursor reset run on both success and failure.
        On Error GoTo Form_Activate_Error
        If _formActivated = False Then
            _formActivated = True
            Me.Refresh()
            _allowDomainSelection = gobjReportInfo.AllowDomainSelection
            ' _dirty is True only when MaximumServerSelection is -1. When servers are later
            ' expanded, it picks the "unchecked" image set over "greencomputer".
            _dirty = gobjReportInfo.MaximumServerSelection = -1
            If gobjReportInfo.AllowDomainSelection Then
                ' With domain selection, scan-profile computers and then domains are added in the
                ' "unchecked" image state so they can be toggled.
                ReportSelection.DomainTreeBuilder.FillTreeWithScanProfileComputersWithDomains(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "unchecked", False, True)
                ReportSelection.DomainTreeBuilder.FillTreeWithDomainsEXWithSeperator(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "unchecked", False)
                Me.AcceptButton = cmdOK
            Else

                ' Without domain selection, the same two fills use the "computers" image key, and
                ' the third argument to the scan-profile fill is True.
                ReportSelection.DomainTreeBuilder.FillTreeWithScanProfileComputersWithDomains(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, True, "computers", False, True)
                ReportSelection.DomainTreeBuilder.FillTreeWithDomainsEXWithSeperator(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "computers", False)
            End If
            If _dirty Then
                tvwEnterprise.HideSelection = False
            Else
                tvwEnterprise.HideSelection = False
            End If
            If Not gobjReportInfo.IsSearchReport Then
                ' The key is the text after the first "|": "Group|Shares" gives "Shares". With no
                ' "|", InStr returns 0 and Mid$ starts at 1, keeping the whole name.
                sNewReportName = Mid$(gobjReportInfo.ReportName, InStr(gobjReportInfo.ReportName, "|") + 1)
            Else
                sNewReportName = gobjReportInfo.TempReportName
            End If
            ' The combo must be filled here before LoadSelectedScanProfile can pick an entry in
            ' it.
            ReportSelection.DomainTreeBuilder.LoadSavedProfiles(cboScanProfiles)
            ' _hostInputOption was set in Load. Network input restores the checked tree nodes, and
            ' scan-profile input selects the saved profile.
            If _hostInputOption = ReportSelection.AppConstants.HostInputOption2.HostInputOptionFromNetwork Then
                If gobjReportInfo.IsDomainReport Then
                    SyncScheduleNodes(tvwEnterprise, sNewReportName, gobjReportInfo.IsStandardReport)
                Else
                    If gobjReportInfo.IsSearchReport Then
                        CheckTreeNodesFromSearch(tvwEnterprise, gobjReportInfo.TempReportName)
                    Else
                        ' Permissions reports read from the network get no restore of scheduled
                        ' nodes.
                        If Not gobjReportInfo.IsPermissionsReport Then
                            SyncScheduleNodes(tvwEnterprise, sNewReportName, gobjReportInfo.IsStandardReport)
                        End If
                    End If
                End If
            Else
                If _hostInputOption = ReportSelection.AppConstants.HostInputOption2.HostInputOptionFromScanProfile Then
                    ReportSelection.DomainTreeBuilder.LoadSelectedScanProfile(_scanProfileName, cboScanProfiles)
                End If
            End If

            ' Scrolls back to the first root once more than one root exists after the fills.
            If tvwEnterprise.Nodes.Count > 1 Then
                tvwEnterprise.Nodes.Item(0).EnsureVisible()
            End If
        End If
Form_Activate_Exit:
        ' Passing 0 releases any window-update lock taken while the tree was being built.
        ReportSelection.DomainTreeBuilder.LockWindowUpdate(0)
        Cursor.Current = Cursors.Default
        Exit Sub
Form_Activate_Error:
        WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterpriseWithShare", "Form_Activate")
        Resume Form_Activate_Exit
    End Sub
    ''' <summary>
    ''' Resets the activation and trust flags, then picks the description by
    ''' HostSelectionDescriptionType. User-and-group selection drops checkboxes and uses the shared
    ''' 16x16 image list.
    ''' </summary>
    Private Sub InitializeReportView(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        _formActivated = False
        _domainTrustAcknowledged = False
        _domainTrustPending = False
        optScanOption0.Checked = True
        If gobjReportInfo.HostSelectionDescriptionType = SearchInfo.PowerExportActionEnum.PowerExportActionDefaultHostSelection Then
            lblDescription.Text = "Select one or more domains. Click on the Apply To button in order to apply the same list of domains for all the selected Reports."
            tvwEnterprise.ImageList = Nothing
        ElseIf gobjReportInfo.HostSelectionDescriptionType = SearchInfo.PowerExportActionEnum.PowerExportActionUserAndGroupSelection Then
            lblDescription.Text = "Select a server to view available users and groups."
            tvwEnterprise.CheckBoxes = False
            tvwEnterprise.ImageList = My.Forms.frmImageList.img16by16
        ElseIf gobjReportInfo.HostSelectionDescriptionType = SearchInfo.PowerExportActionEnum.PowerExoprtActionSharedFolderSelection Then
            lblDescription.Text = SharedFolderDescription
            tvwEnterprise.ImageList = Nothing
        End If
        If gobjReportInfo.IsDomainReport And gobjReportInfo.IsStandardReport Then
            ' Appended to the type-specific text, and only for reports that are both domain and
            ' standard.
            lblDescription.Text = lblDescription.Text & "To generate the report for all servers in a domain, select the domain, or select a set of servers to restrict the domain scan. Or you may select a Scan Profile."
        End If
        If gobjReportInfo.EnableApplyToOption Then
            ' Apply To is enabled only when the reports tree holds more than one node, since a
            ' single report has nothing to apply to.
            cmdApplyTo.Enabled = (gobjReportInfo.ReportsTreeview.Nodes.Count > 1)
        Else
            cmdApplyTo.Enabled = False
        End If
        ConfigureScanOptionsVisibility(gobjReportInfo.IsDomainReport, gobjReportInfo.IsStandardReport, gobjReportInfo.IsPermissionsReport)
        Dim sNewReportName As String
        If Not gobjReportInfo.IsSearchReport Then
            sNewReportName = Mid$(gobjReportInfo.ReportName, InStr(gobjReportInfo.ReportName, "|") + 1)
        Else
            sNewReportName = gobjReportInfo.TempReportName
        End If
        If Not gobjReportInfo.OperationMode Then
            ' Both lookups also receive _scanProfileName and _hostInputSource, which Activated
            ' later uses to select the saved profile.
            _hostInputOption = ReportSelection.DomainTreeBuilder.GetReportHostInputOption(sNewReportName, String.Empty, True, _scanProfileName, _hostInputSource)
        Else
            _hostInputOption = ReportSelection.DomainTreeBuilder.GetPermissionReportHostInputOption(sNewReportName, _scanProfileName, _hostInputSource)
        End If
        ' Network input selects option 0, and every other host input option selects option 1.
        If _hostInputOption = ReportSelection.AppConstants.HostInputOption2.HostInputOptionFromNetwork Then
            optScanOption0.Checked = True
        Else
            optScanOption1.Checked = True
        End If
        ' The add strip shows only when EnumerationMode is 1 and network input is selected.
        ' HandleScanOptionChanged repeats this rule whenever the option changes.
        If ADConnectionManager.EnumerationMode = 1 And optScanOption0.Checked Then
            addstrip.Visible = True
        Else
            addstrip.Visible = False
        End If
    End Sub
    Private Sub HandleFormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        ' Clears the shared reference so gobjReportInfo no longer holds the reports tree after the
        ' dialog closes.
        gobjReportInfo.ReportsTreeview = Nothing

    End Sub
    ''' <summary>
    ''' Both radio buttons raise this handler, one unchecking and one checking. Only the checked
    ''' sender acts, and its TabIndex is the index: 0 means network and 2 means scan profile. Any
    ''' other index is stored directly as _hostInputOption, so TabIndex values must match the option
    ''' enum.
    ''' </summary>
    Private Sub HandleScanOptionChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optScanOption1.CheckedChanged, optScanOption0.CheckedChanged
        Dim Index As Short
        If eventSender.Checked Then
            Index = eventSender.TabIndex

            tvwEnterprise.Enabled = (Index = 0)
            tvwEnterprise.Enabled = True
            cboScanProfiles.Enabled = (Index = 2)
            cmdNewProfile.Enabled = (Index = 2)
            cmdEditProfile.Enabled = (Index = 2)
            If Index = 2 Then
                _hostInputOption = ReportSelection.AppConstants.HostInputOption2.HostInputOptionFromScanProfile
            Else
                _hostInputOption = Index
            End If

            ' Focus is moved only after activation, because during Load the controls are not yet
            ' shown.
            If _formActivated Then
                If Index = 0 Then
                    If tvwEnterprise.Enabled Then tvwEnterprise.Focus()
                ElseIf Index = 2 Then
                    If cboScanProfiles.Enabled Then cboScanProfiles.Focus()
                End If
            End If
            UpdateButtonStates()
        End If
        ' Runs for both the unchecked and the checked sender, so the strip follows the final
        ' state.
        If ADConnectionManager.EnumerationMode = 1 And optScanOption0.Checked Then
            addstrip.Visible = True
        Else
            addstrip.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' After a collapse, sets _applyToMode so the next click on a share-check node ("checked1" or
    ''' "unchecked1") returns early in ProcessNodeClick without toggling.
    ''' </summary>
    Private Sub HandleNodeBeforeCheck(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles tvwEnterprise.AfterCollapse
        _applyToMode = True
        _selectingShares = False
    End Sub
    Private Sub HandleNodeBeforeExpand(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles tvwEnterprise.AfterExpand
        Dim Nod As System.Windows.Forms.TreeNode
        Dim ErrPC As Boolean
        Dim er As String
        Dim msg As Boolean
        Nod = eventArgs.Node
        ErrPC = False
        er = ""
        msg = False
        ' Expanding a share-check node likewise arms _selectingShares to swallow the following
        ' click.
        If Nod.ImageKey = "unchecked1" Or Nod.ImageKey = "checked1" Then
            _selectingShares = True
            _applyToMode = False
        End If
        If Nod.ImageKey = "net" Then Exit Sub
        ' A "torch" first child is the placeholder for unloaded computers, so they are loaded on
        ' the first expansion.
        If Nod.FirstNode.ImageKey = "torch" Then
            If _dirty Then
                ReportSelection.DomainTreeBuilder.FillTreeWithComputersEXForShares(tvwEnterprise, Nod, ErrPC, False, "unchecked", "", True)
            Else
                ReportSelection.DomainTreeBuilder.FillTreeWithComputersEXForShares(tvwEnterprise, Nod, ErrPC, True, "greencomputer", "", True)
            End If
            ' When loading reports an error, binding credentials are fetched for the domain and
            ' the node is enumerated directly with the path "domain\domain".
            If ErrPC = True Then
                Dim astrDomains As String = Nod.Text
                Call ADConnectionManager.GetBindingCredentials(astrDomains, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, msg)
                ProcessManualUserServerInput(Nod.Text & "\" & Nod.Text, True, Nod, False)
            End If
            Application.DoEvents()

            ' If the expanded node is checked, the click logic is replayed with _isRightButtonDown
            ' cleared so it is not skipped and the new children take part in the check state.
            If Nod.Checked = True AndAlso (Nod.Checked = True Or Nod.Checked = False) Then
                _isRightButtonDown = False

                Nod.Checked = True
                ProcessNodeClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(Nod, Windows.Forms.MouseButtons.None, 0, 0, 0))

            End If
        End If
        ' A "#SHARE#" first child marks shares not yet loaded. Both placeholders are removed
        ' before enumeration, and a server's domain is taken from its grandparent node.
        If Nod.Tag = "server" And Nod.FirstNode.Tag = "#SHARE#" Then
            If Nod.Nodes.ContainsKey("#SHARE#") Then Nod.Nodes("#SHARE#").Remove()
            If Nod.Nodes.ContainsKey("#USER_NAME#") Then Nod.Nodes("#USER_NAME#").Remove()
            ProcessManualUserServerInput(Nod.Parent.Parent.Text & "\" & Nod.Text, True, Nod, False)
            Application.DoEvents()
        End If
        If Nod.Tag = "scanserver" Then
            If Nod.Nodes.ContainsKey("#SHARE#") Then Nod.Nodes("#SHARE#").Remove()
            If Nod.Nodes.ContainsKey("#USER_NAME#") Then Nod.Nodes("#USER_NAME#").Remove()
            ' Scan-profile servers sit directly under their domain, so the parent supplies the
            ' domain, and the last argument is True.
            ProcessManualUserServerInput(Nod.Parent.Text & "\" & Nod.Text, True, Nod, True)
            Application.DoEvents()
        End If
        ' Expanding a checked scan root enumerates shares for every server under it.
        If Nod.Tag = "rootscan" And Nod.ImageKey = "checked1" Then
            TraverseEachServerNodeAndEnumerateShares(Nod)
        End If
    End Sub
    Private Sub HandleTreeKeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles tvwEnterprise.KeyDown
        Dim KeyAscii As Short = eventArgs.KeyCode
        Dim Shift As Short = eventArgs.KeyData \ &H10000
        ' Keys the builder does not ignore trigger a toggle, and the returned flag doubles as the
        ' skip flag that ProcessNodeClick reads.
        _isRightButtonDown = ReportSelection.DomainTreeBuilder.IgnoreKeyboardInputForNodeSelection(KeyAscii)
        If _isRightButtonDown = False Then
            KeyAscii = 0
            ' Checked is flipped only for the duration of ProcessNodeClick, so the count logic
            ' sees the new state, then restored. SelectedNode must not be Nothing here.
            tvwEnterprise.SelectedNode.Checked = IIf(tvwEnterprise.SelectedNode.Checked = True, False, True)
            ProcessNodeClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(tvwEnterprise.SelectedNode, Windows.Forms.MouseButtons.None, 0, 0, 0))
            tvwEnterprise.SelectedNode.Checked = IIf(tvwEnterprise.SelectedNode.Checked = True, False, True)
        End If
    End Sub
    Private Sub HandleTreeMouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles tvwEnterprise.MouseDown
        ' MouseButtons.Left is &H100000 and Right is &H200000, so integer division yields 1 or 2,
        ' and a right press gives 2.
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
        Dim X As Single = eventArgs.X
        Dim Y As Single = eventArgs.Y

        _isRightButtonDown = Button = 2

    End Sub

    ''' <summary>
    ''' Handles real clicks and the synthetic ones raised by the expand, key and select helpers. On
    ''' Error Resume Next skips any failing step, for example a node with no grandparent.
    ''' </summary>
    Private Sub ProcessNodeClick(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwEnterprise.NodeMouseClick
        Dim Added As Short
        Dim Nod As System.Windows.Forms.TreeNode
        Nod = eventArgs.Node
        On Error Resume Next
        If _isRightButtonDown Then Exit Sub
        ' Share-check nodes track their state in ImageKey, not Checked. A click right after an
        ' expand or collapse is swallowed once and both flags are cleared.
        If Nod.ImageKey = "unchecked1" Or Nod.ImageKey = "checked1" Then
            If _selectingShares = True Then
                _selectingShares = False
                _applyToMode = False
                Exit Sub
            End If
            If _applyToMode Then
                _applyToMode = False
                _selectingShares = False
                Exit Sub
            End If
        End If
        tvwEnterprise.SelectedNode = Nod

        ' Toggles the share-check image, keeping the selected image key in step so the icon does
        ' not change on selection.
        If Nod.ImageKey = "unchecked1" Then
            tvwEnterprise.SelectedNode.ImageKey = "checked1"
            tvwEnterprise.SelectedNode.SelectedImageKey = "checked1"
        ElseIf Nod.ImageKey = "checked1" Then
            tvwEnterprise.SelectedNode.ImageKey = "unchecked1"
            tvwEnterprise.SelectedNode.SelectedImageKey = "unchecked1"
        End If
        If Nod.Tag = "server" Or (Nod.Tag = "scanserver" And (Nod.ImageKey = "checked1")) Then
            ' Checking a server whose shares are still placeholders loads them, the same way
            ' expansion does.
            If Nod.FirstNode IsNot Nothing AndAlso Nod.Tag = "server" And Nod.FirstNode.Tag = "#SHARE#" Then
                If Nod.Nodes.ContainsKey("#SHARE#") Then Nod.Nodes("#SHARE#").Remove()
                If Nod.Nodes.ContainsKey("#USER_NAME#") Then Nod.Nodes("#USER_NAME#").Remove()
                ProcessManualUserServerInput(Nod.Parent.Parent.Text & "\" & Nod.Text, True, Nod, False)
                Application.DoEvents()
            End If
            ' For scan-profile servers, the "#USER_NAME#" placeholder triggers the same load, but
            ' only once the server is checked.
            If Nod.FirstNode IsNot Nothing AndAlso Nod.Tag = "scanserver" And Nod.FirstNode.Tag = "#USER_NAME#" Then

                If Nod.Nodes.ContainsKey("#SHARE#") Then Nod.Nodes("#SHARE#").Remove()
                If Nod.Nodes.ContainsKey("#USER_NAME#") Then Nod.Nodes("#USER_NAME#").Remove()
                ProcessManualUserServerInput(Nod.Parent.Text & "\" & Nod.Text, True, Nod, True)
                Application.DoEvents()
            End If
        End If
        If Nod.Tag = "rootscan" And Nod.ImageKey = "checked1" Then
            TraverseEachServerNodeAndEnumerateShares(Nod)
        End If
        ' OK follows HasCheckedServerNode after every click, so it is disabled whenever no server
        ' is checked.
        cmdOK.Enabled = HasCheckedServerNode()
        ' For nodes outside the checkbox image sets and the listed tags, a "greencomputer" click
        ' resets the tally to 1 and any other such click lowers it by one.
        If Not Nod.ImageKey = "unchecked" And Not Nod.ImageKey = "checked" And Nod.Tag <> "DC" And Nod.Tag <> "WKC" And Nod.Tag <> "scanserver" And Not Nod.ImageKey = "unchecked1" And Not Nod.ImageKey = "checked1" Then

            If Nod.ImageKey = "greencomputer" Then
                _checkedNodeCount = 1
            Else
                _checkedNodeCount = _checkedNodeCount - 1
            End If
        ElseIf Nod.GetNodeCount(0) = 0 Then
            If gobjReportInfo.AllowDomainSelection Then
                ReportSelection.DomainTreeBuilder.SetParentNodeChkImage(Nod)
            End If

            If Nod.Checked = True Then
                'Selecting an Item add one
                _checkedNodeCount = _checkedNodeCount + 1
            Else
                'Un selecting an Item minus one
                _checkedNodeCount = _checkedNodeCount - 1
            End If
        Else
            ' For server nodes with children, the share-check image is pushed down one level so
            ' each child share matches its server.
            If gobjReportInfo.AllowDomainSelection Then
                If Nod.Tag = "server" Or Nod.Tag = "scanserver" Then
                    If Nod.ImageKey = "checked1" Then
                        If Nod.Nodes.Count > 0 Then
                            For Each child As TreeNode In Nod.Nodes
                                If child.ImageKey = "unchecked1" Then
                                    child.ImageKey = "checked1"
                                End If
                            Next
                        End If
                    ElseIf Nod.ImageKey = "unchecked1" Then
                        If Nod.Nodes.Count > 0 Then
                            For Each child As TreeNode In Nod.Nodes

                                If child.ImageKey = "checked1" Then
                                    child.ImageKey = "unchecked1"
                                End If
                            Next
                        End If
                    End If
                End If
            End If
            If Nod.Checked = True Then
                _checkedNodeCount = _checkedNodeCount + Added
            Else
                _checkedNodeCount = _checkedNodeCount - Added
            End If
        End If

    End Sub
    ''' <summary>
    ''' Searches only the top-level siblings from the first root and stops at the first exact text
    ''' match, so the tree needs at least one root. Without LevelCheck it only expands the match.
    ''' With LevelCheck it forces Checked to True and runs the click logic.
    ''' </summary>
    Private Sub SelectNodeByText(ByRef LoadSPName As String, Optional ByRef LevelCheck As Boolean = False)
        Dim CurrentNode As System.Windows.Forms.TreeNode = tvwEnterprise.Nodes(0)
        Dim Iteration As Boolean = True
        While Iteration And Not CurrentNode Is Nothing
            If CurrentNode.Text = LoadSPName Then
                If Not LevelCheck Then
                    CurrentNode.Expand()
                Else
                    CurrentNode.Checked = False
                    CurrentNode.Checked = True
                    ProcessNodeClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(CurrentNode, Windows.Forms.MouseButtons.None, 0, 0, 0))
                End If
                Iteration = False
            End If
            CurrentNode = CurrentNode.NextNode
        End While
    End Sub
    ''' <summary>
    ''' Same walk as SelectNodeByText, except that without LevelCheck it also checks the node after
    ''' expanding it.
    ''' </summary>
    Private Sub CheckNodeByText(ByRef LoadSPName As String, Optional ByRef LevelCheck As Boolean = False)
        Dim CurrentNode As System.Windows.Forms.TreeNode = tvwEnterprise.Nodes(0)
        Dim Iteration As Boolean = True
        While Iteration And Not CurrentNode Is Nothing
            If CurrentNode.Text = LoadSPName Then
                If Not LevelCheck Then
                    CurrentNode.Expand()
                    CurrentNode.Checked = True
                Else
                    CurrentNode.Checked = False
                    CurrentNode.Checked = True
                    ProcessNodeClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(CurrentNode, Windows.Forms.MouseButtons.None, 0, 0, 0))
                End If
                Iteration = False
            End If
            CurrentNode = CurrentNode.NextNode
        End While
    End Sub
End Class
End Namespace
