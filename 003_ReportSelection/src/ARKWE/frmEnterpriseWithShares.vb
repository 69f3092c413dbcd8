Imports Microsoft.VisualBasic.Compatibility.VB6
Imports ReportSelection

Namespace ARKWE
Partial Public Class frmEnterpriseWithShares
    Inherits System.Windows.Forms.Form

    'Create a variable to hold information about the report

    ''' <summary>
    ''' For each child report node, sets the host input option and replaces that report's
    ''' tblSchedules row with the source name, level, tab and option.
    ''' </summary>
    Private Sub ApplyScanProfileToSelectedReports(ByRef pobjNode As Object, ByRef pintScanOption As AppConstants.HostInputOption2, ByRef pstrSourceName As String, ByRef pScanProfileDisposition As AppConstants.ScanProfileType2)
        ' Any failure is logged and jumps to the cleanup. Report nodes after the failing one are
        ' not processed.
        On Error GoTo Errhand
        Dim rcnTempScheduleInfo As Object
        Dim rstTempSchedules As Object
        Dim intScheduleNodeCounter As Short
        Dim strScheduleName As String
        Dim strReportLevel As String


        rcnTempScheduleInfo = CreateObject("ADODB.Connection")
        rstTempSchedules = CreateObject("ADODB.Recordset")

        If ARKWECommon.mGlob.OpenConnection(rcnTempScheduleInfo, GObj_DataHandler.DbName("TempScheduleInfo")) = True Then
            ' A Short counter overflows past 32767 nodes, and that error goes to the handler.
            For intScheduleNodeCounter = 0 To pobjNode.Nodes.Count - 1
                strScheduleName = pobjNode.Nodes(intScheduleNodeCounter).Name

                SetReportHostInputOption(strScheduleName, Nothing, True, pintScanOption, pstrSourceName, pScanProfileDisposition)

                'Update the TempScheduleInfo Table for entry of the scan status.
                If ARKWECommon.mGlob.OpenRecordSet(rstTempSchedules, "SELECT * FROM tblSchedules WHERE 1=2", rcnTempScheduleInfo, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockOptimistic, ARKWECommon.mGlob.CursorLocationEnum.adUseClient) = True Then
                    ' Deleting the old row first leaves exactly one tblSchedules row per report tab
                    ' after the insert below; it is deleted only once the recordset is open, so a tab
                    ' whose recordset does not open keeps its row. Option 128 runs the statement
                    ' without returning records.
                    rcnTempScheduleInfo.Execute("Delete from tblSchedules where [STab] = " & Quotes(strScheduleName), , adExecuteNoRecords)
                    'Update the record
                    rstTempSchedules.AddNew()
                    ' The "1=2" query opens an empty recordset used only for AddNew. It is closed
                    ' each pass and reopened for the next tab.
                    rstTempSchedules("Src Name") = pstrSourceName

                    If strScheduleName.Contains("-") Then
                        ' The report level is the text before the first hyphen, so "Domains-Trust"
                        ' gives "Domains". A name without a hyphen is used whole.
                        strReportLevel = Mid(strScheduleName, 1, InStr(strScheduleName, "-") - 1)
                    Else
                        strReportLevel = strScheduleName
                    End If

                    rstTempSchedules("RLevel") = strReportLevel
                    rstTempSchedules("STab") = strScheduleName
                    rstTempSchedules("Host Input Option") = pintScanOption

                    rstTempSchedules.Update()
                    rstTempSchedules.Close()
                End If
            Next
        End If

ErrUpdate0:
        ARKWECommon.mGlob.CloseConnection(rstTempSchedules)
        ARKWECommon.mGlob.CloseConnection(rcnTempScheduleInfo)
        Exit Sub

Errhand:
        ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterpriseWithShare", "ApplyScanProfileToSelectedReports")
        Resume ErrUpdate0
    End Sub

    'Function used to check whether a node has "Domains-Trust"
    Private Function ValidateScanProfileTargets(ByRef pobjAvailableNodes As Object, ByRef pbolCheckDomainsTrust As Boolean) As Boolean
        Dim intNodeIndex As Short
        Dim blnResult As Boolean

        blnResult = True
        ValidateScanProfileTargets = blnResult

        'Check if the report to be checked for Domains Trust
        If pbolCheckDomainsTrust = False Then Exit Function

        ' Every node with this text gets its own message, and the result is False if any node
        ' matched. Matching here is by Text, while SetDomainScanOptions skips by Name.
        For intNodeIndex = 0 To pobjAvailableNodes.Nodes.Count - 1
            If pobjAvailableNodes.Nodes(intNodeIndex).text = "Domains-Trust" Then
                MsgBox("A Scan Profile cannot be applied to " & Quotes(pobjAvailableNodes.Nodes(intNodeIndex).Text) & " report.", MsgBoxStyle.Information, "ARKWE")
                blnResult = False
            End If
        Next

        ValidateScanProfileTargets = blnResult
    End Function

    'This function activates and deactivates the OK button depending upon the profile selected
    Private Sub UpdateButtonStates()

        If optScanOption0.Checked = True Then
            cmdOK.Enabled = True
        ElseIf (optScanOption1.Checked = True) Then
            'Check whether the combo has any items
            If cboScanProfiles.Items.Count > 0 Then
                ' An item data of -1 marks an entry that is not a saved profile, so neither OK nor
                ' Edit can act on it. With no items in the combo, both buttons keep their current
                ' state.
                If GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) = -1 Then
                    'Disable the OK button
                    cmdOK.Enabled = False
                    cmdEditProfile.Enabled = False
                Else
                    'Enable the OK Button
                    cmdOK.Enabled = True
                    cmdEditProfile.Enabled = True
                End If
            End If
        End If
    End Sub

    Private Sub EditScanProfile(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdEditProfile.Click
        Dim strSelectedString As String 'Variable used to store the selected string in profile combo
        Dim strScanProfileName As String 'Variable used to store profile name
        strScanProfileName = ""
        strSelectedString = ""

        'Check if items are present in the combo box
        If cboScanProfiles.Items.Count > 0 Then
            'Check if there is any profile selected. If -1, no profile was selected
            If cboScanProfiles.SelectedIndex >= 0 Then
                'Check if the scan option created is from the existing ones
                If GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) <> -1 Then
                    strScanProfileName = GetItemString(cboScanProfiles, cboScanProfiles.SelectedIndex) 'Get the profile name
                    InvokeScanProfileDialog(cboScanProfiles, strScanProfileName, AppConstants.DispositionMode.spDispositionEditExisting, strSelectedString, 1)
                End If
            End If
        End If

        ' After the profile dialog closes, focus returns to Edit only when Edit can take it.
        If (cmdEditProfile.Enabled = True) And (cmdEditProfile.Visible = True) Then
            Call cmdEditProfile.Focus()
        End If
    End Sub

    Private Sub CreateScanProfile(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNewProfile.Click
        Dim strSelectedString As String 'Variable used to store the selected string in profile combo
        Dim strScanProfileName As String 'Variable used to store profile name
        strScanProfileName = ""
        strSelectedString = ""

        If cboScanProfiles.Items.Count > 0 Then
            If cboScanProfiles.SelectedIndex >= 0 Then
                If GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) <> -1 Then
                    ' The name stays empty when nothing is selected or the selected entry has item
                    ' data -1.
                    strScanProfileName = GetItemString(cboScanProfiles, cboScanProfiles.SelectedIndex) 'Get the profile name back
                End If
            End If
        End If

        'Invoke the scan profile dialog
        InvokeScanProfileDialog(cboScanProfiles, strScanProfileName, AppConstants.DispositionMode.spDispositionCreateNew, strSelectedString, 1)
    End Sub

    Private Sub HideScanOptions(ByVal pstrSelectedOption As Boolean, ByVal pbolChangeReportOperationMode As Boolean)
        ' Layout changes only when the operation mode is not being changed.
        If pbolChangeReportOperationMode = False Then

            optScanOption0.Visible = False
            optScanOption1.Visible = False
            cboScanProfiles.Visible = False
            cmdNewProfile.Visible = False
            cmdEditProfile.Visible = False

            tvwEnterprise.Left = 100
            tvwEnterprise.Top = optScanOption0.Top
            ' The tree fills the space of the hidden options down to 100 above the separator. For
            ' example, separator Top 400 and tree Top 40 give Height 260. Width leaves 100 on the
            ' right.
            tvwEnterprise.Height = FraSeparator.Top - (tvwEnterprise.Top + 100)
            tvwEnterprise.Width = Me.ClientRectangle.Width - (tvwEnterprise.Left + 100)
        End If
    End Sub

    Private Sub ConfigureScanOptionsVisibility(ByVal pstrSelectedOpt As Boolean, ByVal pblnChangeReportOperationMode As Boolean, ByVal pblnIsSearchReport As Boolean)
        If pblnIsSearchReport = True Then
            If Not gobjReportInfo.OperationMode Then
                If gobjReportInfo.ReportID = "Report222" Or gobjReportInfo.ReportID = "Report223" Or gobjReportInfo.ReportID = "Report224" Or gobjReportInfo.ReportID = "Report225" Then
                    If gobjReportInfo.Currentstep = 2 Then

                        optScanOption0.Visible = False
                        optScanOption1.Visible = False
                        cboScanProfiles.Visible = False
                        cmdNewProfile.Visible = False
                        cmdEditProfile.Visible = False

                        tvwEnterprise.Left = 100
                        ' For these four reports at step 2, the toolstrip takes the options' place
                        ' and the tree sits directly below it.
                        addstrip.Top = optScanOption0.Top
                        tvwEnterprise.Top = addstrip.Bottom
                        tvwEnterprise.Height = FraSeparator.Top - (tvwEnterprise.Top + 100)
                        tvwEnterprise.Width = Me.ClientRectangle.Width - (tvwEnterprise.Left + 100)
                    End If
                End If
            End If
        End If

        ' Apply To is hidden for every search report, whatever the report ID or step.
        If gobjReportInfo.IsSearchReport Then
            cmdApplyTo.Visible = False
        End If
    End Sub

    Private Sub OnScanProfileSelectionChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboScanProfiles.SelectedIndexChanged
        Call UpdateButtonStates()
    End Sub

    Private Sub ShowApplyToDialog(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdApplyTo.Click
        My.Forms.frmApplyTo.gApplyToReportsTree = tvwApplyToReports
        My.Forms.frmApplyTo.gSourceTree = gobjReportInfo.ReportsTreeview
        My.Forms.frmApplyTo.ShowDialog()
    End Sub

    Private Sub CancelDialog(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Call Close()
    End Sub

    'Get the selected report host/enterprise level.
    Private Sub PopulateSelectedTree(ByRef pobjNewItems As Object, ByRef pbolChangeReportOpertionMode As Boolean)
        Dim objNode As TreeNode

        tvwSelected.Nodes.Clear()
        ' The tree needs at least one top-level node. The rest are reached through NextNode.
        objNode = pobjNewItems.Nodes(0) 'First Node

        If (gobjReportInfo.IsDomainReport = True) Then
            Do Until objNode Is Nothing
                If pbolChangeReportOpertionMode = True Then
                    If objNode.Checked = True Then
                        'After changing report Operation mode, selected items should be appended only.
                        'Check items in the enterprise level
                        _domainTrustAcknowledged = True
                        tvwSelected.Nodes.Add(objNode.Name, objNode.Text)
                        ' Status 0 marks a domain selected as a whole. AddCheckedHostsToSelection
                        ' passes 1 when only some of its hosts are checked.
                        Call SetDomainScanOptions(tvwApplyToReports, (objNode.Text), 0)
                    Else
                        Call AddCheckedHostsToSelection(objNode, pbolChangeReportOpertionMode)
                    End If
                Else
                    If objNode.Checked = True Then
                        tvwSelected.Nodes.Add(objNode.Name, objNode.Text)
                    End If
                End If

                objNode = objNode.NextNode
            Loop

        ElseIf gobjReportInfo.MaximumServerSelection = -1 Then
            Do While Not objNode Is Nothing
                'Checks whether the enterprise node is checked or not
                If objNode.Checked = True Then
                    'Checks whether the enterprise node is expanded or not
                    If objNode.GetNodeCount(False) > 0 Then
                        'Checks whether the enterprise node expanded only once
                        If objNode.FirstNode.ImageKey = "torch" Then
                            'Expand the enterprise node
                            FillTreeWithComputersEX(tvwEnterprise, objNode, False, "unchecked", "", True)
                            ' A first child keyed "torch" means the computers are not loaded yet.
                            ' A checked node is filled and its check is copied to the new
                            ' children, so the host scan below finds them. Unchecked nodes that
                            ' are not loaded are skipped.
                            SetChildNodes(objNode, objNode.Checked)
                        End If
                    End If

                    'Gets the report host
                    Call AddCheckedHostsToSelection(objNode, pbolChangeReportOpertionMode)

                ElseIf objNode.GetNodeCount(False) > 0 Then
                    'Checks whether the enterprise node expanded only once
                    If objNode.FirstNode.ImageKey <> "torch" Then
                        'Gets the report host
                        Call AddCheckedHostsToSelection(objNode, pbolChangeReportOpertionMode)
                    End If
                End If

                objNode = objNode.NextNode
            Loop
        Else
            ' Single-selection reports take only the tree's selected node, which must be set.
            tvwSelected.Nodes.Add(tvwEnterprise.SelectedNode.Name, tvwEnterprise.SelectedNode.Text)
        End If
    End Sub

    Private Sub SetDomainScanOptions(ByRef pobjReports As Object, ByRef pstrSourceName As String, ByRef pintRptHostStatus As Short)
        Dim intLsbIndex As Short 'Node Index variable
        Dim strTIndex As String 'String variable to hold the name of the report node

        For intLsbIndex = 0 To pobjReports.Nodes.Count - 1

            strTIndex = pobjReports.Nodes(intLsbIndex).Name

            If (strTIndex <> "Domains-Trust") Then
                SetDomainScanOption(pstrSourceName, pintRptHostStatus, strTIndex, "", True)
            End If
        Next
    End Sub

    Private Sub AddCheckedHostsToSelection(ByRef pobjSelectedNode As TreeNode, ByRef pbolChangeReportOperationMode As Boolean)
        Dim objHosts As TreeNode 'objHosts variable
        Dim colHostSection As Collection 'collection object to hold computer name
        Dim booFirstDomainItem As Boolean

        colHostSection = New Collection 'Initilizing collection object
        ' Hosts are read from the children of this node's first child, so the node needs at least
        ' one child or this throws.
        objHosts = pobjSelectedNode.Nodes.Item(0).FirstNode  'First Node
        booFirstDomainItem = False
        'Finds checked nodes in the enterprise level
        Do While Not objHosts Is Nothing
            If objHosts.Checked = True Then 'Checked value is true 
                ' Set as soon as any host under the node is checked.
                _domainTrustPending = True
                'If the report is based on domain then 
                If gobjReportInfo.IsDomainReport And pbolChangeReportOperationMode = True Then
                    ' In this mode tvwSelected gets only the first checked host. Every checked
                    ' host still goes into the collection saved for the domain.
                    If booFirstDomainItem = False Then
                        tvwSelected.Nodes.Add(objHosts.Name, objHosts.Text)
                        booFirstDomainItem = True
                    End If
                Else
                    tvwSelected.Nodes.Add(objHosts.Name, objHosts.Text) 'If the report is not based on domain then we just add node name and text in treeview
                End If
                ' Only the text after the first backslash is kept, so "CORP\PC01" gives "PC01". A
                ' name with no backslash makes InStr return 0, so the whole name is kept.
                colHostSection.Add(Mid(objHosts.Name, InStr(objHosts.Name, "\") + 1)) 'Collection object is added with the computer name
            End If
            objHosts = objHosts.NextNode  'Next node
        Loop

        ' Hosts are saved and scan options are set only for domain reports while the operation
        ' mode is changing. They are also set only when at least one host was checked.
        If (pbolChangeReportOperationMode = True And gobjReportInfo.IsDomainReport = True) Then
            If colHostSection.Count > 0 Then
                Call SaveDomainSummaryHosts((pobjSelectedNode.Text), colHostSection)
                Call SetDomainScanOptions(tvwApplyToReports, (pobjSelectedNode.Text), 1)
            End If
        End If
    End Sub

    'This function is used to save the hosts of a domain to tblDomainSummaryHostsList
    Private Sub SaveDomainSummaryHosts(ByRef pstrDomainName As String, ByRef pcolComputerList As Collection)
        Dim rcnReportInfo As Object
        Dim rstReportInfo As Object
        Dim booConnected As Boolean
        Dim rsopen As Boolean
        Dim strTableExtn As String

        rcnReportInfo = Nothing
        rstReportInfo = Nothing
        booConnected = False
        rsopen = False
        strTableExtn = String.Empty

        ' Access and SQL Server open the list differently, and strTableExtn stays empty for
        ' Access. With any other backend nothing is connected and nothing is written.
        If (ARKWECommon.ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB) Then
            rcnReportInfo = CreateObject("ADODB.Connection")
            booConnected = ARKWECommon.mGlob.OpenConnection(rcnReportInfo, GObj_DataHandler.DbName("TempScheduleInfo"))
            If booConnected = True Then
                rstReportInfo = CreateObject("ADODB.Recordset")
                rsopen = ARKWECommon.mGlob.OpenRecordSet(rstReportInfo, "Select * from tblDomainSummaryHostsList where 1=2", rcnReportInfo, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockOptimistic, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
            End If
        ElseIf (ARKWECommon.ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL) Then
            booConnected = OpenDBConnectionEx(rcnReportInfo, GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            strTableExtn = GObj_DataHandler.GetTableResName("TempScheduleInfo")
            If booConnected = True Then
                rsopen = ARKWECommon.mGlob.OpenRecordsetEx(rcnReportInfo, rstReportInfo, "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & strTableExtn & "tblDomainSummaryHostsList] where 1=2")
            End If
        End If

        ' The domain's old host rows are deleted whenever the connection opened, even if the
        ' recordset did not. The saved list is replaced, not merged.
        If (booConnected = True) Then
            'Delete all the rows for the domain
            rcnReportInfo.Execute("Delete from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & strTableExtn & "tblDomainSummaryHostsList] where DomainName = " & Quotes(pstrDomainName), , adExecuteNoRecords)
            If (rsopen = True) Then
                ' Removing item 1 after each insert empties the caller's collection. The
                ' collection is left untouched only when the recordset did not open.
                Do While pcolComputerList.Count <> 0
                    rstReportInfo.AddNew()
                    rstReportInfo("DomainName") = pstrDomainName
                    rstReportInfo("Host Name") = pcolComputerList.Item(1)
                    rstReportInfo.Update()
                    pcolComputerList.Remove(1)
                Loop

                If ARKWECommon.ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB Then
                    ARKWECommon.mGlob.CloseRecordset(rstReportInfo, True)
                Else
                    Call CloseRecordsetEx(rstReportInfo)
                End If
            End If

            If (ARKWECommon.ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB) Then
                ARKWECommon.mGlob.CloseConnection(rcnReportInfo)
            Else
                Call CloseDBConnectionEx(rcnReportInfo)
            End If
        End If
    End Sub

End Class
End Namespace
