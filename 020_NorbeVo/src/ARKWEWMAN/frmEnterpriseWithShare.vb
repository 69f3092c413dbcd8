' Drives a host-selection dialog where the user picks domains, servers, shares and folders from a
' tree, or a saved scan profile, for the report described by the shared gobjReportInfo. Load sets
' labels and tree options and works out which input option applies. The first Activated fills the
' tree and preselects the report's domain, server or saved hosts. The tree event handlers then
' load shares and folders on demand and keep a custom checked state in each node's image key
' ("checked1"/"unchecked1"), apart from TreeNode.Checked. A family of form-level flags links the
' expand, collapse, key and mouse handlers so that one user gesture toggles a node only once.
Imports System.Windows.Forms.Application
Imports System.ComponentModel

Imports System.DirectoryServices
Imports SELLETOCommon.mVariables
Imports SELLETOCommon.mGlob
Imports SELLETOCommon.mUserGroup
Imports SELLETOCommon.mComputer
Imports SELLETOCommon.clsListOfPrincipals
Imports SELLETOCommon
Imports ARKWEWMAN.mAccount
Imports ARKWEWMAN.mDomains
Imports ARKWEWMAN.mGroupPermission
Imports System.Security.Principal
Namespace NorbeVo
Partial Friend Class frmEnterpriseWithShare
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Default description, shown when the host selection type is WithShare.
    ''' </summary>
    Private Const msDefaultMsg = "View and select Shares and Folders available from computers displayed below."
    ''' <summary>
    ''' Guards Activated so the tree is filled only once per form instance; Load resets it to False.
    ''' </summary>
    Private mbFormLoaded As Boolean
    ''' <summary>
    ''' Set by AfterCollapse; the next click on a "checked1"/"unchecked1" node is then swallowed
    ''' instead of toggling it.
    ''' </summary>
    Private mbNodeAlreadyChecked As Boolean
    ''' <summary>
    ''' Set by AfterExpand on a "checked1"/"unchecked1" node so the click that came with the expand
    ''' does not toggle it again.
    ''' </summary>
    Private mbIsexpanded As Boolean

    Private mbIsOnlyDomain As Boolean
    ''' <summary>
    ''' Running count of checked nodes, kept by NodeMouseClick; a "greencomputer" click resets it to
    ''' 1.
    ''' </summary>
    Private miCheckedDomain As Short
    Private mbCheckBoxClicked As Boolean

    ''' <summary>
    ''' When True, NodeMouseClick returns at once; set by right mouse presses and by keys that
    ''' IgnoreKeyboardInputForNodeSelection rejects.
    ''' </summary>
    Private mbDoNotExpandOnEnter As Boolean


    Private mbAllowDomainSelection As Boolean
    ''' <summary>
    ''' True when MaximumServerSelection is -1, i.e. no upper limit on servers.
    ''' </summary>
    Private mbIsUnlimitedServerSelectionAllowed As Boolean
    ''' <summary>
    ''' Worked out in Load and read in Activated, so Load must run first; SingleOption means tree
    ''' selection, 1 means a scan profile.
    ''' </summary>
    Private mOptionSelected As ReportHostInputOptionEnum

    ''' <summary>
    ''' Name of the saved scan profile, passed to the host-input lookup in Load and handed to
    ''' LoadSelectedScanProfile in Activated.
    ''' </summary>
    Private mstrScanProfile As String
    Private mScanProfileType As ScanProfileTypeEnum


    Private Sub frmDomainForUsersAndGroups_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Any error jumps to ErrHnd, which logs it and resumes at ExitHnd.
        On Error GoTo ErrHnd
        ' Activated fires each time the form gains focus, so this flag limits the tree fill and
        ' preselection to the first time.
        If mbFormLoaded = False Then
            mbFormLoaded = True

            Me.Refresh()
            mbAllowDomainSelection = gobjReportInfo.AllowDomainSelection
            ' -1 stands for "no limit"; any other value, including 0, counts as limited.
            mbIsUnlimitedServerSelectionAllowed = (gobjReportInfo.MaximumServerSelection = -1)

            If gobjReportInfo.AllowDomainSelection = True Then
                ''If the report template allows domains to be listed then load the domains and servers.
                FillTreeWithScanProfileComputersWithDomains(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "unchecked", False, True)
                ' With domain selection allowed, the scan-profile computers and the domains both
                ' start with the "unchecked" image; otherwise the next branch loads the computers
                ' without the domain wrapper node.
                FillTreeWithDomainsEXWithSeperator(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "unchecked", False)
                AcceptButton = cmdOK
            Else
                ''If the report template does not allow the domains to be displayed then don't show the parent wrapper node (the one with the domain) just go ahead and show the servers or computers.
                FillTreeWithScanProfileComputersWithDomains(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, True, "computers", False, True)
                FillTreeWithDomainsEXWithSeperator(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "computers", False)
            End If

            ' Both branches set the same value.
            If mbIsUnlimitedServerSelectionAllowed Then
                tvwEnterprise.HideSelection = False ''(There is no upper limit for servers):          
            Else
                tvwEnterprise.HideSelection = False '' (There is a limit to how many can be selected.)
            End If
            Dim lstrTemp As String
            If gobjReportInfo.IsSearchReport = False Then
                ' Keeps the text after the first "|": "Group|Shares" gives "Shares"; with no "|",
                ' InStr returns 0, Mid starts at 1 and the whole name is kept.
                lstrTemp = Mid(gobjReportInfo.ReportName, InStr(gobjReportInfo.ReportName, "|") + 1)
            Else
                lstrTemp = gobjReportInfo.TempReportName
            End If
            ' The saved profiles are loaded into the combo before any preselection, so
            ' LoadSelectedScanProfile below can find mstrScanProfile in it.
            LoadSavedProfiles(cboScanProfiles, CurrentPath("SELLETOErrorLog.Log", True), CurrentPathNew("", True))

            ' Domain reports preselect a domain, search reports rebuild their saved hosts, and the
            ' remaining reports other than permission reports preselect a server by name.
            If mOptionSelected = ReportHostInputOptionEnum.SingleOption Then

                If gobjReportInfo.IsDomainReport Then '' For domain report getting the domain list and preselection of existing domain of the report/searchinfo.
                    PreselectDomainForDomainReport(lstrTemp, gobjReportInfo.IsStandardReport)
                ElseIf gobjReportInfo.IsSearchReport Then
                    FillTreeWithSelectedHosts(tvwEnterprise, gobjReportInfo.TempReportName)
                ElseIf gobjReportInfo.IsPermissionsReport = False Then '' For the rest is server list.
                    Me.PreselectServerNode(lstrTemp, gobjReportInfo.IsStandardReport)
                End If


            ElseIf mOptionSelected = 1 Then ''USE SCAN PROFILE
                LoadSelectedScanProfile(mstrScanProfile, cboScanProfiles)
            End If

            ''Make sure the first node is visible.
            If tvwEnterprise.Nodes.Count > 0 Then tvwEnterprise.Nodes(0).EnsureVisible()
        End If
ExitHnd:
        ' Reached on success and after an error, so window updates are unlocked and the cursor is
        ' restored either way. A failing unlock is skipped: going back to ErrHnd from here would
        ' loop for ever.
        On Error Resume Next
        LockWindowUpdate(0&)
        Cursor.Current = Cursors.Default
        Exit Sub

ErrHnd:
        ' Logs under this module and routine name; Resume ExitHnd clears the error and runs the
        ' cleanup.
        WriteToLog(Err.Number, Err.Description, "NTFSSecurityAuditor-DomainScanner-frmEnterpriseWithShare", "Form_Activate")
        Resume ExitHnd
    End Sub

    ''' <summary>
    ''' Runs before the first Activated and sets up labels, tree options and mOptionSelected, which
    ''' Activated relies on.
    ''' </summary>
    Private Sub frmDomainForUsersAndGroups_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        mbFormLoaded = False
        mbCheckBoxClicked = False
        mbIsOnlyDomain = False

        optScanOption0.Checked = True

        ' The selection type picks the description and image list; PowerExport also hides the
        ' tree's checkboxes, so there is a single server pick without check marks.
        If gobjReportInfo.HostSelectionDescriptionType = SearchInfo.PowerExportActionEnum.CrossDomain Then
            lblDescription.Text = "Select one or more domains. Click on the Apply To button in order to apply the same list of domains for all the selected Reports."
            tvwEnterprise.ImageList = Nothing
        ElseIf gobjReportInfo.HostSelectionDescriptionType = SearchInfo.PowerExportActionEnum.PowerExport Then
            lblDescription.Text = "Select a server to view available users and groups."
            tvwEnterprise.CheckBoxes = False
            tvwEnterprise.ImageList = img16by16
        ElseIf gobjReportInfo.HostSelectionDescriptionType = SearchInfo.PowerExportActionEnum.WithShare Then
            lblDescription.Text = msDefaultMsg
            tvwEnterprise.ImageList = Nothing
        End If

        ' Appended after the type-specific text, so standard domain reports get both texts.
        If gobjReportInfo.IsDomainReport And gobjReportInfo.IsStandardReport Then lblDescription.Text = lblDescription.Text & "To generate the report for all servers in a domain, select the domain, or select a set of servers to restrict the domain scan. Or you may select a Scan Profile."

        If gobjReportInfo.EnableApplyToOption Then
            ' Apply To only makes sense with more than one report in the reports tree, e.g. 1 node
            ' gives False and 2 give True.
            cmdApplyTo.Enabled = (gobjReportInfo.ReportsTreeview.Nodes.Count > 1)
        Else
            cmdApplyTo.Enabled = False
        End If

        SetReportOptions(gobjReportInfo.IsDomainReport, gobjReportInfo.IsStandardReport, gobjReportInfo.IsPermissionsReport)

        Dim lstrTemp As String
        If gobjReportInfo.IsSearchReport = False Then
            lstrTemp = Mid(gobjReportInfo.ReportName, InStr(gobjReportInfo.ReportName, "|") + 1)
        Else
            lstrTemp = gobjReportInfo.TempReportName
        End If
        ' OperationMode False uses the general report lookup; True uses the permission-report
        ' lookup. Each returns the option and is passed the profile name and type fields.
        If gobjReportInfo.OperationMode = False Then
            mOptionSelected = GetReportHostInputOption(lstrTemp, String.Empty, True, mstrScanProfile, mScanProfileType)
        Else
            mOptionSelected = GetPermissionReportHostInputOption(lstrTemp, mstrScanProfile, mScanProfileType)
        End If

        ' Mirrors the option in the radio buttons; checking one raises CheckedChanged, which
        ' writes mOptionSelected back from the button's TabIndex.
        If mOptionSelected = ReportHostInputOptionEnum.SingleOption Then
            optScanOption0.Checked = True
        Else
            optScanOption1.Checked = True
        End If

        ' The add strip is visible only for all-domain AD enumeration with tree selection; the
        ' same test runs in CheckedChanged so both stay in step.
        If ADConnectionManager.EnumerationMode = ADEnumerationMode.AllDomains And optScanOption0.Checked Then
            addstrip.Visible = True
        Else
            addstrip.Visible = False
        End If

    End Sub

    Private Sub frmDomainForUsersAndGroups_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Clears the shared report info's reference to the reports tree when this form closes.
        gobjReportInfo.ReportsTreeview = Nothing
    End Sub

    ''' <summary>
    ''' Shared by both option buttons; late-bound sender.Checked and sender.TabIndex tell which one
    ''' fired.
    ''' </summary>
    Private Sub optScanOption01_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optScanOption1.CheckedChanged, optScanOption0.CheckedChanged
        If sender.Checked Then
            Dim lintSelectedIndex As Short
            ' TabIndex is the option key: 0 is tree selection and 2 is the scan profile.
            lintSelectedIndex = sender.TabIndex

            tvwEnterprise.Enabled = (lintSelectedIndex = 0)
            tvwEnterprise.Enabled = True

            ' The profile combo and its New and Edit buttons are enabled only for TabIndex 2.
            cboScanProfiles.Enabled = ((lintSelectedIndex = 2))
            cmdNewProfile.Enabled = ((lintSelectedIndex = 2))
            cmdEditProfile.Enabled = ((lintSelectedIndex = 2))
            ' TabIndex 2 maps to option 1 (scan profile); other indexes are stored as they are,
            ' e.g. 0 stays 0.
            If lintSelectedIndex = 2 Then
                mOptionSelected = 1
            Else
                mOptionSelected = lintSelectedIndex
            End If

            ' Focus moves only after the first Activated, so setting the option during Load does
            ' not take focus.
            If mbFormLoaded = True Then
                If lintSelectedIndex = 0 Then
                    If tvwEnterprise.Enabled = True Then
                        tvwEnterprise.Focus()
                    End If
                ElseIf lintSelectedIndex = 2 Then
                    If cboScanProfiles.Enabled = True Then
                        cboScanProfiles.Focus()
                    End If
                End If
            End If

            SetScheduleOption()
        End If

        ' Runs whether or not sender is checked, since both buttons raise the event when the
        ' choice changes.
        If ADConnectionManager.EnumerationMode = ADEnumerationMode.AllDomains And optScanOption0.Checked Then
            addstrip.Visible = True
        Else
            addstrip.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' After a collapse the next click on a checkbox-image node is ignored, so the click that
    ''' collapsed the node does not also toggle it.
    ''' </summary>
    Private Sub tvwEnterprise_AfterCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwEnterprise.AfterCollapse
        mbNodeAlreadyChecked = True
        mbIsexpanded = False
    End Sub

    Private Sub tvwEnterprise_AfterExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwEnterprise.AfterExpand
        Dim lobjCurrentNode As TreeNode
        lobjCurrentNode = e.Node

        Dim lbooIsEmpty As Boolean = False
        Dim lbooIsAuthenticationRequired As Boolean = False

        ''Update the flags for preventing flickering. So that the check and uncheck of node on and after double-click of mouse is prevented.
        If (lobjCurrentNode.ImageKey = "unchecked1" Or lobjCurrentNode.ImageKey = "checked1") Then
            ' An expand on a custom checkbox node marks the following click to be swallowed and
            ' clears the collapse flag.
            mbIsexpanded = True
            mbNodeAlreadyChecked = False
        End If

        ''Do not expand the node if it is Net node
        If lobjCurrentNode.ImageKey = "net" Then Exit Sub

        ''Expand the node only when it Is forest node.
        ''as well as if the child node is dummy then clear the child nodes and load the data.
        If lobjCurrentNode.FirstNode.ImageKey = "torch" Then
            ''If in simple treeview then enumerate only server share at just one level of node expand.
            If mbIsUnlimitedServerSelectionAllowed Then
                ' A "torch" first child marks a node whose children are not loaded yet. Unlimited
                ' selection loads shares with "unchecked" images; limited selection uses
                ' "greencomputer".
                FillTreeWithComputersEXForShares(tvwEnterprise, lobjCurrentNode, lbooIsAuthenticationRequired, False, "unchecked", String.Empty, True)
            Else
                FillTreeWithComputersEXForShares(tvwEnterprise, lobjCurrentNode, lbooIsAuthenticationRequired, True, "greencomputer", String.Empty, True)
            End If

            ' If the flag is True after the fill, binding credentials are fetched for the node's
            ' text and the node is processed as "name\name".
            If lbooIsAuthenticationRequired Then
                ADConnectionManager.GetBindingCredentials(lobjCurrentNode.Text, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, lbooIsEmpty)
                ProcessManualUserServerInput(lobjCurrentNode.Text & "\" & lobjCurrentNode.Text, True, lobjCurrentNode, False)
            End If
            ' Lets the tree repaint after a possibly slow enumeration; other queued events may
            ' also run here.
            System.Windows.Forms.Application.DoEvents()

            ' Flips Checked and then replays a click, so NodeMouseClick flips the image key and
            ' selects the loaded children with the parent.
            If (lobjCurrentNode.Checked And lobjCurrentNode.Checked = True) Or lobjCurrentNode.Checked = False Then
                mbDoNotExpandOnEnter = False
                ''Logic for selecting / de-selecting the server share node so as to
                ''automatically select and highlight the child nodes while expanding the node.
                lobjCurrentNode.Checked = IIf(lobjCurrentNode.Checked = True, False, True)
                tvwEnterprise_NodeMouseClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(lobjCurrentNode, MouseButtons.None, 0, 0, 0))
            End If
        End If

        ''And also to disable the server selection
        If lobjCurrentNode.Tag = "server" And lobjCurrentNode.FirstNode.Tag = "#SHARE#" Then
            ' Placeholder "#SHARE#"/"#USER_NAME#" children are removed before the real shares are
            ' loaded, so they never show next to real entries.
            If lobjCurrentNode.Nodes.ContainsKey("#SHARE#") Then lobjCurrentNode.Nodes("#SHARE#").Remove()
            If lobjCurrentNode.Nodes.ContainsKey("#USER_NAME#") Then lobjCurrentNode.Nodes("#USER_NAME#").Remove()

            ' A "server" node sits two levels below its domain, so the key is grandparent text
            ' plus server, e.g. "DOMAIN\SERVER".
            ProcessManualUserServerInput(lobjCurrentNode.Parent.Parent.Text & "\" & lobjCurrentNode.Text, True, lobjCurrentNode, False) ''Raised during server expand
            System.Windows.Forms.Application.DoEvents()
        End If
        ''expanded for server for scanning compluting share.
        If lobjCurrentNode.Tag = "scanserver" Then
            If lobjCurrentNode.Nodes.ContainsKey("#SHARE#") Then lobjCurrentNode.Nodes("#SHARE#").Remove()
            If lobjCurrentNode.Nodes.ContainsKey("#USER_NAME#") Then lobjCurrentNode.Nodes("#USER_NAME#").Remove()

            ' A "scanserver" node sits straight under its parent, so one Parent level builds the
            ' key; the last argument is True for the scan-share tree.
            ProcessManualUserServerInput(lobjCurrentNode.Parent.Text & "\" & lobjCurrentNode.Text, False, lobjCurrentNode, True) ''Raised on server expand in scaniing share.
            System.Windows.Forms.Application.DoEvents()
        End If

        ''Function for checking the root node and subnodes accordingly.
        If lobjCurrentNode.Tag = "rootscan" And lobjCurrentNode.ImageKey = "checked1" Then
            ' Expanding a checked scan root enumerates shares for each server under it.
            TraverseEachServerNodeAndEnumerateShares(lobjCurrentNode)
        End If
    End Sub

    Private Sub tvwEnterprise_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tvwEnterprise.KeyDown
        Dim lintKeyCode As Short
        Dim lintShift As Short
        lintKeyCode = e.KeyCode
        ' Integer division by &H10000 moves the modifier bits down: Shift gives 1, Ctrl 2,
        ' Shift+Ctrl 3.
        lintShift = e.KeyData \ &H10000

        ' The same flag also makes NodeMouseClick return at once for keys that are ignored.
        mbDoNotExpandOnEnter = IgnoreKeyboardInputForNodeSelection(lintKeyCode)


        If mbDoNotExpandOnEnter = False Then
            lintKeyCode = 0 ''** marks the KeyCode as processed
            ' Checked is flipped, the click handler runs on the selected node, and then Checked is
            ' flipped back. Net effect: Checked ends as it began (False→True→False) while the
            ' image-key toggle done by the handler stays.
            tvwEnterprise.SelectedNode.Checked = IIf(tvwEnterprise.SelectedNode.Checked = True, False, True)
            tvwEnterprise_NodeMouseClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(tvwEnterprise.SelectedNode, MouseButtons.None, 0, 0, 0))
            tvwEnterprise.SelectedNode.Checked = IIf(tvwEnterprise.SelectedNode.Checked = True, False, True)
        End If
    End Sub

    Private Sub tvwEnterprise_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvwEnterprise.MouseDown
        Dim lintButton As Short
        Dim lintShift As Short
        Dim lsngX As Single
        Dim lsngY As Single

        ' Integer division of the MouseButtons value: Left (&H100000) gives 1 and Right (&H200000)
        ' gives 2.
        lintButton = e.Button \ &H100000
        lintShift = Control.ModifierKeys \ &H10000
        lsngX = e.X
        lsngY = e.Y
        ' A right press sets the flag, so the NodeMouseClick that follows does not toggle the
        ' node.
        mbDoNotExpandOnEnter = (lintButton = 2) ''vbRightButton
    End Sub

    ''' <summary>
    ''' Toggles the custom checked image of the clicked node, loads shares on demand, passes the
    ''' state down to direct children and keeps miCheckedDomain and the OK button up to date.
    ''' Expand, KeyDown and the preselect routines also call it directly with MouseButtons.None.
    ''' </summary>
    Private Sub tvwEnterprise_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwEnterprise.NodeMouseClick
        Dim lobjCurrentNode As TreeNode
        Dim lintTemp As Short

        lobjCurrentNode = e.Node
        ' From here on a failing statement is skipped and the next one runs, so the OK button and
        ' counter updates are still reached.
        On Error Resume Next

        If mbDoNotExpandOnEnter = True Then Exit Sub
        '' Check whether the node is already checked or not.
        '' If already checked theN do the click operation as usual
        '' otherwise selection without Click

        If (lobjCurrentNode.ImageKey = "unchecked1" Or lobjCurrentNode.ImageKey = "checked1") Then
            ''Checking flicker
            ''Flag the control to detect the check and uncheck of node if it is already
            ''   flagged on Node Double-Click
            If mbIsexpanded Then
                ' First click after an expand: both flags are reset and the toggle is skipped
                ' once.
                mbIsexpanded = False
                mbNodeAlreadyChecked = False
                Exit Sub
            End If

            ''Checking flicker
            ''Flag the control to detect the check and uncheck of node if it is already
            ''   flagged on Node Click
            If mbNodeAlreadyChecked = True Then
                ' First click after a collapse: both flags are reset and the toggle is skipped
                ' once.
                mbNodeAlreadyChecked = False
                mbIsexpanded = False
                Exit Sub
            End If
        End If

        ' Selecting the node first makes the SelectedNode lines below act on the clicked node.
        tvwEnterprise.SelectedNode = lobjCurrentNode

        ' The custom check state lives in the image key: "unchecked1" becomes "checked1" and back,
        ' for both the normal and the selected image.
        If lobjCurrentNode.ImageKey = "unchecked1" Then
            tvwEnterprise.SelectedNode.ImageKey = "checked1"
            tvwEnterprise.SelectedNode.SelectedImageKey = "checked1"
        ElseIf lobjCurrentNode.ImageKey = "checked1" Then
            tvwEnterprise.SelectedNode.ImageKey = "unchecked1"
            tvwEnterprise.SelectedNode.SelectedImageKey = "unchecked1"
        End If

        ''And also the selection of the server
        If lobjCurrentNode.Tag = "server" Or _
        (lobjCurrentNode.Tag = "scanserver" And lobjCurrentNode.ImageKey = "checked1") Then
            ' A "server" node still holding the "#SHARE#" placeholder gets its shares loaded on
            ' its first click, just as on expand.
            If lobjCurrentNode.Tag = "server" And lobjCurrentNode.FirstNode.Tag = "#SHARE#" Then
                If lobjCurrentNode.Nodes.ContainsKey("#SHARE#") Then lobjCurrentNode.Nodes("#SHARE#").Remove()
                If lobjCurrentNode.Nodes.ContainsKey("#USER_NAME#") Then lobjCurrentNode.Nodes("#USER_NAME#").Remove()

                ProcessManualUserServerInput(lobjCurrentNode.Parent.Parent.Text & "\" & lobjCurrentNode.Text, False, lobjCurrentNode, False)
                System.Windows.Forms.Application.DoEvents()
            End If

            ' A "scanserver" node gets its shares loaded only when its first child is the
            ' "#USER_NAME#" placeholder and the node was just checked.
            If lobjCurrentNode.Tag = "scanserver" And lobjCurrentNode.FirstNode.Tag = "#USER_NAME#" Then
                If lobjCurrentNode.Nodes.ContainsKey("#SHARE#") Then lobjCurrentNode.Nodes("#SHARE#").Remove()
                If lobjCurrentNode.Nodes.ContainsKey("#USER_NAME#") Then lobjCurrentNode.Nodes("#USER_NAME#").Remove()

                ProcessManualUserServerInput(lobjCurrentNode.Parent.Text & "\" & lobjCurrentNode.Text, False, lobjCurrentNode, True)
                System.Windows.Forms.Application.DoEvents()
            End If
        End If

        ''Function for checking the root node and sub nodes accordingly.
        If lobjCurrentNode.Tag = "rootscan" And lobjCurrentNode.ImageKey = "checked1" Then
            TraverseEachServerNodeAndEnumerateShares(lobjCurrentNode)
        End If

        ' OK stays disabled until IsEnterpriseNodeSelected reports a selection.
        cmdOK.Enabled = IsEnterpriseNodeSelected()

        ' Nodes that use none of the four checkbox images and are not tagged DC, WKC or scanserver
        ' only adjust the counter here and stop.
        If Not (lobjCurrentNode.ImageKey = "unchecked") And Not (lobjCurrentNode.ImageKey = "checked") And lobjCurrentNode.Tag <> "DC" And lobjCurrentNode.Tag <> "WKC" And lobjCurrentNode.Tag <> "scanserver" And Not (lobjCurrentNode.ImageKey = "unchecked1") And Not (lobjCurrentNode.ImageKey = "checked1") Then
            If lobjCurrentNode.ImageKey = "greencomputer" Then
                miCheckedDomain = 1
                Exit Sub
            Else
                miCheckedDomain = miCheckedDomain - 1
                Exit Sub
            End If
        End If

        ' Leaf nodes stop here: with domain selection allowed the parent image is updated, and the
        ' counter moves by one according to Checked.
        If lobjCurrentNode.GetNodeCount(False) = 0 Then
            If gobjReportInfo.AllowDomainSelection = True Then
                SetParentNodeChkImage(lobjCurrentNode)
            End If

            If lobjCurrentNode.Checked Then
                miCheckedDomain = miCheckedDomain + 1
                Exit Sub
            Else
                miCheckedDomain = miCheckedDomain - 1
                Exit Sub
            End If
        End If

        If gobjReportInfo.AllowDomainSelection = True Then

            ' Only "server" and "scanserver" nodes pass their image state down, and only to direct
            ' children; grandchildren keep their own images.
            If (lobjCurrentNode.Tag = "server" Or lobjCurrentNode.Tag = "scanserver") Then

                ''Check all child nodes when the parent node is checked and vice versa.
                If lobjCurrentNode.ImageKey = "checked1" Then
                    Dim loNode As TreeNode
                    If lobjCurrentNode.Nodes.Count > 0 Then
                        For Each loNode In lobjCurrentNode.Nodes
                            If loNode.ImageKey = "unchecked1" Then
                                loNode.ImageKey = "checked1"
                            End If
                        Next
                    End If
                ElseIf lobjCurrentNode.ImageKey = "unchecked1" Then
                    Dim loNode As TreeNode
                    If lobjCurrentNode.Nodes.Count > 0 Then
                        For Each loNode In lobjCurrentNode.Nodes
                            If loNode.ImageKey = "checked1" Then
                                loNode.ImageKey = "unchecked1"
                            End If
                        Next
                    End If
                End If
            End If

        End If

        ' lintTemp is never assigned in this method, so it adds or subtracts its default of 0.
        If lobjCurrentNode.Checked Then
            miCheckedDomain = miCheckedDomain + lintTemp
        Else
            miCheckedDomain = miCheckedDomain - lintTemp
        End If
    End Sub

    ''' <summary>
    ''' Finds the first top-level node whose text equals lstrTemp. A custom report just expands it;
    ''' a standard report checks it and replays a click to apply the selection.
    ''' </summary>
    Private Sub PreselectServerNode(ByRef lstrTemp As String, Optional ByRef ablnIsStandardReport As Boolean = False)

        Dim i As Boolean = True
        Dim ldomain As TreeNode
        ' Starts at the first root node and walks siblings with NextNode, so only top-level nodes
        ' are compared.
        ldomain = tvwEnterprise.Nodes(0)
        ' Ends after the first match (i becomes False) or when the siblings run out; with no match
        ' nothing is changed.
        Do While i = True And Not ldomain Is Nothing
            If ldomain.Text = lstrTemp Then
                If ablnIsStandardReport = False Then
                    ldomain.Expand()
                Else
                    ''Made changes for checking domain at OPEN AS report
                    ldomain.Checked = False
                    ' Unchecking first makes the assignment of True a real change from False, even
                    ' if the node was already checked.
                    ldomain.Checked = True
                    ' The replayed click toggles the custom image key and updates the counter and
                    ' the OK button.
                    tvwEnterprise_NodeMouseClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(ldomain, MouseButtons.None, 0, 0, 0))
                End If
                i = False
            End If
            ldomain = ldomain.NextNode
        Loop

    End Sub

    ''' <summary>
    ''' Same search as PreselectServerNode, for domain reports; the custom-report branch also sets
    ''' Checked after expanding.
    ''' </summary>
    Private Sub PreselectDomainForDomainReport(ByRef lstrTemp As String, Optional ByRef ablnIsStandardReport As Boolean = False)

        Dim i As Boolean = True
        Dim ldomain As TreeNode
        ldomain = tvwEnterprise.Nodes(0)
        Do While i = True And Not ldomain Is Nothing
            If ldomain.Text = lstrTemp Then
                If ablnIsStandardReport = False Then
                    ldomain.Expand()
                    ' Checked is set after Expand, so the expand handler runs before the node is
                    ' marked.
                    ldomain.Checked = True
                Else
                    ''Made changes for checking domain at OPEN AS report
                    ldomain.Checked = False
                    ' The same uncheck-then-check order as in PreselectServerNode, followed by a
                    ' replayed click on the domain node.
                    ldomain.Checked = True
                    tvwEnterprise_NodeMouseClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(ldomain, MouseButtons.None, 0, 0, 0))
                End If
                i = False
            End If
            ldomain = ldomain.NextNode
        Loop

    End Sub

End Class
End Namespace
