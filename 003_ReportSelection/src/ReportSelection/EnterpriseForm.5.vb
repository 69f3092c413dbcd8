' Drives a host-selection dialog for reports. On load it reads the shared settings in
' gobjReportInfo to set the prompt, the checkbox mode, the Apply To button and the initial scan
' option, and on close it clears the shared reports tree. The scan option buttons switch between
' picking hosts in the tree and picking a scan profile. Tree events go through
' OnEnterpriseNodeClick, which cascades check state and keeps the running count in _profileMode.
' The expand handler, the keyboard handler, the search-by-text helpers and the schedule loader all
' build a click event to reuse it, and _ignoreNodeSelection tells it to do nothing.
Option Strict Off
Option Explicit On

Imports Microsoft.Win32
Imports VB = Microsoft.VisualBasic
Imports System.Globalization.CultureInfo
Imports System.Windows.Forms
Namespace ReportSelection
Partial Friend Class EnterpriseForm
    Inherits System.Windows.Forms.Form

    Private Const SelectServersPrompt As String = "Select one or more servers to view available shared folders."

    ''' <summary>
    ''' Runs when the form loads. Setting a scan option's Checked below changes its state, which
    ''' runs ScanOptionChanged before this method returns.
    ''' </summary>
    Private Sub InitializeHostSelection(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        _focusOnTabChange = False
        _applyToAll = False
        _childNodeSelected = False

        ' Only these three description types change the prompt and checkbox mode; any other value
        ' keeps the designer settings. The domain and shared-folder modes also drop the tree's
        ' image list.
        If gobjReportInfo.HostSelectionDescriptionType = ARKWECommon.SearchInfo.PowerExportActionEnum.PowerExportActionDefaultHostSelection Then
            lblDescription.Text = "Select one or more domains. Click on the Apply To button in order to apply the same list of domains for all the selected Reports."
            tvwEnterprise.CheckBoxes = True
            tvwEnterprise.ImageList = Nothing
        ElseIf gobjReportInfo.HostSelectionDescriptionType = ARKWECommon.SearchInfo.PowerExportActionEnum.PowerExportActionUserAndGroupSelection Then
            lblDescription.Text = "Select a server to view available users and groups."
            tvwEnterprise.CheckBoxes = False
        ElseIf gobjReportInfo.HostSelectionDescriptionType = ARKWECommon.SearchInfo.PowerExportActionEnum.PowerExoprtActionSharedFolderSelection Then
            lblDescription.Text = SelectServersPrompt
            tvwEnterprise.CheckBoxes = True
            tvwEnterprise.ImageList = Nothing
        End If

        ' Domain standard reports get extra guidance appended to whichever prompt was set above.
        If gobjReportInfo.IsDomainReport And gobjReportInfo.IsStandardReport Then
            lblDescription.Text = lblDescription.Text & "To generate the report for all servers in a domain, select the domain, or select a set of servers to restrict the domain scan. Or you may select a Scan Profile."
        End If

        ' With the option on, Apply To is enabled only when the shared reports tree holds more
        ' than one top-level node.
        If gobjReportInfo.EnableApplyToOption Then
            cmdApplyTo.Enabled = (gobjReportInfo.ReportsTreeview.Nodes.Count > 1)
        Else
            cmdApplyTo.Enabled = False
        End If
        ConfigureLayoutForReport(gobjReportInfo.IsDomainReport, gobjReportInfo.IsStandardReport, gobjReportInfo.IsPermissionsReport)
        Dim strToken As String

        If Not gobjReportInfo.IsSearchReport Then
            ' The token is the part of ReportName after the first "|", so "Group|Users" gives
            ' "Users". With no "|", InStr returns 0 and Mid starts at 1, so the whole name is
            ' used.
            strToken = Mid(gobjReportInfo.ReportName, InStr(gobjReportInfo.ReportName, "|") + 1)
        Else
            strToken = gobjReportInfo.TempReportName
        End If

        ' OperationMode decides which builder lookup supplies the host input option for the token.
        If Not gobjReportInfo.OperationMode Then
            _hostInputOption = DomainTreeBuilder.GetReportHostInputOption(strToken, String.Empty, True, _hostInputName, _hostInputDetail)
        Else
            _hostInputOption = DomainTreeBuilder.GetPermissionReportHostInputOption(strToken, _hostInputName, _hostInputDetail)
        End If

        ' Only the from-network option starts with the first scan button checked; every other
        ' option checks the second button.
        If _hostInputOption = AppConstants.HostInputOption2.HostInputOptionFromNetwork Then
            optScanOption0.Checked = True
        Else
            optScanOption1.Checked = True
        End If
        ' The add strip is shown only in enumeration mode 1 while the first scan option is
        ' checked.
        If (SELLETOCommon.ADConnectionManager.EnumerationMode = 1) And optScanOption0.Checked Then
            addstrip.Visible = True
        Else
            addstrip.Visible = False
        End If
    End Sub


    ''' <summary>
    ''' Releases the shared reports tree held in gobjReportInfo, which the load handler reads to
    ''' enable Apply To.
    ''' </summary>
    Private Sub ClearReportTreeOnClose(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        gobjReportInfo.ReportsTreeview = Nothing
    End Sub

    ''' <summary>
    ''' Handles both scan buttons, but only the one becoming checked changes modes. Its TabIndex
    ''' selects the mode: 0 enables the tree, 2 enables the profile combo and buttons and maps to
    ''' the scan-profile option, and any other index is cast straight to HostInputOption2.
    ''' </summary>
    Private Sub ScanOptionChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optScanOption1.CheckedChanged, optScanOption0.CheckedChanged

        If eventSender.Checked Then
            Dim intIndex As Short = eventSender.TabIndex
            tvwEnterprise.Enabled = (intIndex = 0)
            cboScanProfiles.Enabled = (intIndex = 2)
            cmdNewProfile.Enabled = (intIndex = 2)
            cmdEditProfile.Enabled = (intIndex = 2)
            If intIndex = 2 Then
                _hostInputOption = AppConstants.HostInputOption2.HostInputOptionFromScanProfile
            Else
                ' For example, a TabIndex of 1 becomes the enum member whose value is 1.
                _hostInputOption = CType(intIndex, AppConstants.HostInputOption2)
            End If

            ' Focus moves only when _focusOnTabChange is set; load clears it, so the button
            ' checked during load moves no focus.
            If _focusOnTabChange Then
                If intIndex = 0 Then
                    If tvwEnterprise.Enabled Then
                        tvwEnterprise.Focus()
                    End If

                ElseIf intIndex = 2 Then
                    If cboScanProfiles.Enabled Then
                        cboScanProfiles.Focus()
                    End If
                End If
            End If
            UpdateScanButtonStates()
        End If
        ' Runs for the button being unchecked as well as the one being checked. Leaving the first
        ' option disables the strip but leaves it visible.
        If (SELLETOCommon.ADConnectionManager.EnumerationMode = 1) And optScanOption0.Checked Then
            addstrip.Enabled = True
            addstrip.Visible = True
        Else
            addstrip.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Runs after a node expands. Nodes keyed "net" are skipped. A first child with the "torch"
    ''' image marks a node whose computers are not loaded yet, so the builder fills them, with
    ''' unchecked images when _isSaved is set and green computer images otherwise.
    ''' </summary>
    Private Sub OnEnterpriseBeforeExpand(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles tvwEnterprise.AfterExpand

        Dim NodX As System.Windows.Forms.TreeNode

        NodX = eventArgs.Node

        If NodX.ImageKey = "net" Then Exit Sub

        'If the node doesnt contain child nodes
        If NodX.FirstNode.ImageKey = "torch" Then 'Analyse if Host have servers here
            If _isSaved Then
                Call DomainTreeBuilder.FillTreeWithComputersForEnterPrise(tvwEnterprise, NodX, False, "unchecked", "", True)
            Else
                Call DomainTreeBuilder.FillTreeWithComputersForEnterPrise(tvwEnterprise, NodX, True, "greencomputer", "", True)
            End If

            ' Processes pending window messages before the check state is cascaded to the newly
            ' added children.
            Application.DoEvents()

            ' The cascade runs only when the expanded node is itself checked.
            If NodX.Checked AndAlso (NodX.Checked Or Not NodX.Checked) Then
                ' The flag is cleared first, or the click handler would exit straight away; the
                ' checked state is then cascaded to the children just added.
                _ignoreNodeSelection = False
                NodX.Checked = True
                OnEnterpriseNodeClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(NodX, _
                    System.Windows.Forms.MouseButtons.None, 0, 0, 0))
            End If
        End If

    End Sub

    Private Sub OnEnterpriseKeyDown(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles tvwEnterprise.KeyDown

        Dim Button As Short = eventArgs.KeyCode
        Dim Shift As Short = eventArgs.KeyData \ &H10000

        ' The builder decides from the key code whether the key is ignored. The result stays in
        ' _ignoreNodeSelection, so later click handler calls exit until something clears the flag.
        _ignoreNodeSelection = DomainTreeBuilder.IgnoreKeyboardInputForNodeSelection(Button)
        If _ignoreNodeSelection Then Exit Sub

        Button = 0
        ' Toggles the selected node and runs the click handler so it cascades and counts using the
        ' toggled state. It then toggles back, so this method leaves the node's own check state as
        ' it found it.
        tvwEnterprise.SelectedNode.Checked = IIf(tvwEnterprise.SelectedNode.Checked, False, True)
        OnEnterpriseNodeClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(tvwEnterprise.SelectedNode, System.Windows.Forms.MouseButtons.None, 0, 0, 0))
        tvwEnterprise.SelectedNode.Checked = IIf(tvwEnterprise.SelectedNode.Checked, False, True)

    End Sub

    Private Sub OnEnterpriseMouseDown(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles tvwEnterprise.MouseDown

        ' MouseButtons values divided by &H100000 give 1 for Left and 2 for Right (&H200000). The
        ' flag is therefore set only for a right-button press and cleared for any other, and the
        ' node click that follows skips right clicks.
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
        Dim X As Single = eventArgs.X
        Dim Y As Single = eventArgs.Y

        _ignoreNodeSelection = (Button = 2)

    End Sub
    ''' <summary>
    ''' Applies a check change on a node and adjusts _profileMode by one for a leaf or by the
    ''' returned child count for a branch. Under On Error Resume Next, a failing builder call is
    ''' skipped and the next statement runs.
    ''' </summary>
    Private Sub OnEnterpriseNodeClick(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwEnterprise.NodeMouseClick
        Dim intLastChildCount As Short
        Dim NodX As System.Windows.Forms.TreeNode = eventArgs.Node
        On Error Resume Next

        If _ignoreNodeSelection Then Exit Sub

        tvwEnterprise.SelectedNode = NodX

        ' Nodes whose image is neither "unchecked" nor "checked" do not cascade. A "greencomputer"
        ' node resets _profileMode to 1, and any other node decrements it.
        If NodX.ImageKey <> "unchecked" And NodX.ImageKey <> "checked" Then
            If NodX.ImageKey = "greencomputer" Then
                _profileMode = 1
            Else
                _profileMode = _profileMode - 1
            End If
            Exit Sub
        End If

        ' Leaf node: when domain selection is allowed, SetParentNode updates the parent side, and
        ' the count moves by one.
        If NodX.GetNodeCount(False) = 0 Then
            If gobjReportInfo.AllowDomainSelection Then
                DomainTreeBuilder.SetParentNode(NodX)
            End If

            If NodX.Checked Then
                _profileMode = _profileMode + 1
            Else
                _profileMode = _profileMode - 1
            End If
        Else
            ' Branch node: SetChildNodes is given the node's check state and returns a count that
            ' moves _profileMode, so checking a domain for which it returns 3 adds 3. Without
            ' AllowDomainSelection the count stays 0 and _profileMode is unchanged.
            If gobjReportInfo.AllowDomainSelection Then
                intLastChildCount = DomainTreeBuilder.SetChildNodes(NodX, NodX.Checked)
                If NodX.Parent IsNot Nothing Then
                    DomainTreeBuilder.SetParentNode(NodX)
                End If
            End If

            If NodX.Checked Then
                _profileMode = _profileMode + intLastChildCount
            Else
                _profileMode = _profileMode - intLastChildCount
            End If
        End If

    End Sub

    'Finds the corresponding node and expands it
    Private Sub SelectNodeByText(ByRef strNodeName As String, Optional ByRef blnIsDoubleClick As Boolean = False)
        Dim blnLoop As Boolean
        Dim tvwnod As System.Windows.Forms.TreeNode
        ' Only top-level nodes are searched, walking NextNode from the first node, and the first
        ' match ends the loop. Nodes(0) requires the tree to hold at least one node.
        tvwnod = tvwEnterprise.Nodes(0)
        blnLoop = True

        While blnLoop And Not tvwnod Is Nothing
            If tvwnod.Text = strNodeName Then
                ' Without the double-click flag, the match is only expanded, which runs the
                ' after-expand handler that loads its computers. With the flag, the node is
                ' unchecked and then checked so it always ends checked, and the click handler
                ' cascades that state.
                If Not blnIsDoubleClick Then
                    tvwnod.Expand()
                Else
                    tvwnod.Checked = False
                    tvwnod.Checked = True
                    OnEnterpriseNodeClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(tvwnod, _
                    System.Windows.Forms.MouseButtons.None, 0, 0, 0))
                End If
                blnLoop = False
            End If
            tvwnod = tvwnod.NextNode
        End While

    End Sub


    'Purpose   : Finds the corresponding node, expands it and checks it
    Private Sub CheckNodeByText(ByRef NodeName As String, Optional ByRef DoubleClick As Boolean = False)
        Dim Looped As Boolean
        Dim Nod As System.Windows.Forms.TreeNode

        ' This uses the same top-level search as SelectNodeByText. Here the single-click path also
        ' checks the node after expanding it, but it does not call the click handler, so no
        ' cascade or count change happens.
        Nod = tvwEnterprise.Nodes(0)
        Looped = True

        While Looped And Not Nod Is Nothing
            If Nod.Text = NodeName Then
                If Not DoubleClick Then
                    Nod.Expand()

                    ' Always select the domain when a host name on a child report is checked.
                    Nod.Checked = True
                Else
                    Nod.Checked = False
                    Nod.Checked = True

                    OnEnterpriseNodeClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(Nod, _
                    System.Windows.Forms.MouseButtons.None, 0, 0, 0))
                End If
                Looped = False
            End If
            Nod = Nod.NextNode
        End While
    End Sub

    'Purpose     :   This is used to select all the Hosts present in the Report
    Private Sub LoadTempScheduleHosts(ByRef eventSender As Object, ByVal computerName As String, ByVal populateAll As Boolean)
        ' Reads the schedule rows for computerName from tblSchedules in the TempScheduleInfo
        ' database and checks the matching domains or servers through the click handler. Under On
        ' Error Resume Next, any failing statement is skipped and the next one runs.
        On Error Resume Next

        Dim DoSelect As Boolean
        Dim ComputerSelectOption As Short
        Dim objReportRS As Object = Nothing
        Dim objDomainSelectOption As Object = Nothing
        Dim objDomainRS As Object = Nothing
        Dim blnIsOpen As Boolean
        Dim blnIsDomainOpen As Boolean
        Dim Nod As System.Windows.Forms.TreeNode = Nothing

        DoSelect = False
        blnIsOpen = False
        blnIsDomainOpen = False

        Dim serverName As String
        Dim SqlQuery As String
        Dim sqlQueryResName As String = String.Empty

        ' The wait cursor and the window update lock cover the whole population and are released
        ' at the end.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        DomainTreeBuilder.LockWindowUpdate(Me.Handle.ToInt32)

        ' BackEndDatabase 0 uses an ADODB connection created here. Any other value opens through
        ' OpenDBConnectionEx and adds a table resource name prefix to every table in the queries
        ' below.
        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
            objReportRS = CreateObject("ADODB.Connection")
            DoSelect = SELLETOCommon.mGlob.OpenConnection(objReportRS, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"))
        Else
            DoSelect = mGlob.OpenDBConnectionEx(objReportRS, MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            sqlQueryResName = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If

        If DoSelect Then

            ' The table name is the SQL tables prefix, then the resource name, then tblSchedules,
            ' filtered on STab equal to the quoted computer name.
            SqlQuery = "Select * from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & sqlQueryResName & "tblSchedules] where [STab] = " & _
                       mGlob.Quotes(computerName)

            If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
                objDomainSelectOption = CreateObject("ADODB.Recordset")
                blnIsOpen = SELLETOCommon.mGlob.OpenRecordSet(objDomainSelectOption, SqlQuery, objReportRS, SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic, SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
            Else
                blnIsOpen = SELLETOCommon.mGlob.OpenRecordsetEx(objReportRS, objDomainSelectOption, SqlQuery)
            End If

            If blnIsOpen Then
                ' Cleared so a leftover right click or ignored key does not make the click handler
                ' calls below exit early.
                _ignoreNodeSelection = False
                If Not objDomainSelectOption.EOF Then
                    ' With populateAll, a row's Src Name domain is checked as a whole when its
                    ' scan option is 0. Otherwise its hosts are read from
                    ' tblDomainSummaryHostsList and each server node is checked on its own.
                    ' Without populateAll, every named domain is checked as a whole.
                    If populateAll Then
                        While Not objDomainSelectOption.EOF
                            'The ScanOption setting has to be determined only if the object does exists.
                            ComputerSelectOption = DomainTreeBuilder.GetDomainScanOption(objDomainSelectOption("Src Name").value, computerName, "", True)
                            'The domain has to be highlighted if at all it contains greencomputer objects tht are to be populated.
                            If ComputerSelectOption = 0 Then
                                SelectNodeByText(objDomainSelectOption("Src Name").value, True)
                            Else
                                If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
                                    objDomainRS = CreateObject("ADODB.Recordset")
                                    blnIsDomainOpen = SELLETOCommon.mGlob.OpenRecordSet(objDomainRS, "Select DomainName, [Host Name] from tblDomainSummaryHostsList where DomainName = " & mGlob.Quotes(objDomainSelectOption("Src Name").value), objReportRS, SELLETOCommon.mGlob.CursorTypeEnum.adOpenForwardOnly, SELLETOCommon.mGlob.LockTypeEnum.adLockReadOnly, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                                Else
                                    blnIsDomainOpen = SELLETOCommon.mGlob.OpenRecordsetEx(objReportRS, objDomainRS, "Select DomainName, [Host Name] from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & sqlQueryResName & "tblDomainSummaryHostsList] where DomainName = " & mGlob.Quotes(objDomainSelectOption("Src Name").value))
                                End If

                                If blnIsDomainOpen Then
                                    While Not objDomainRS.EOF
                                        ' Server node keys are "D", then the domain, then a
                                        ' backslash and the host, so domain CORP and host SRV1
                                        ' give "DCORP\SRV1".
                                        serverName = "D" & objDomainRS("DomainName").value & "\" & objDomainRS("Host Name").value
                                        Nod = Nothing
                                        ' When no node matches, indexing the empty Find result
                                        ' raises an error that is skipped, which leaves Nod as
                                        ' Nothing. The domain is then expanded so its computers
                                        ' load before the lookup below repeats.
                                        Nod = eventSender.Nodes.Find(serverName, True)(0)
                                        If Not Nod Is Nothing Then
                                            ' A node found here is unchecked first, so the toggle
                                            ' below leaves it checked.
                                            Nod.Checked = False
                                        Else
                                            SelectNodeByText(objDomainRS("DomainName").value, False)
                                        End If
                                        tvwEnterprise.Nodes.Find(serverName, True)(0).Checked = IIf(Not tvwEnterprise.Nodes.Find(serverName, True)(0).Checked, True, False)
                                        ' The click handler then cascades the new state and
                                        ' updates the count.
                                        OnEnterpriseNodeClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(tvwEnterprise.Nodes.Find(serverName, True)(0), _
                                         System.Windows.Forms.MouseButtons.None, 0, 0, 0))
                                        objDomainRS.MoveNext()
                                    End While

                                    ' Inner recordsets are closed with the call that matches the
                                    ' back end, but the schedule recordset below is always closed
                                    ' with CloseRecordset.
                                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
                                        SELLETOCommon.mGlob.CloseRecordset(objDomainRS, True)
                                    Else
                                        mGlob.CloseRecordsetEx(objDomainRS)
                                    End If

                                End If

                            End If
                            objDomainSelectOption.MoveNext()
                        End While
                    Else
                        While Not objDomainSelectOption.EOF
                            SelectNodeByText(objDomainSelectOption("Src Name").value, True)
                            objDomainSelectOption.MoveNext()
                        End While
                    End If
                End If
                SELLETOCommon.mGlob.CloseRecordset(objDomainSelectOption, True)
            End If
            SELLETOCommon.mGlob.CloseConnection(objReportRS)
        End If

        ' Passing 0 releases the window update lock taken at the start.
        DomainTreeBuilder.LockWindowUpdate(0)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

    End Sub

End Class
End Namespace
