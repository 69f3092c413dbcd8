' Handles the scan-profile and report-selection part of the enterprise selection form. It enables
' buttons from the radio options and combo item data, and hides or rearranges controls by
' operation mode and report type. PopulateSelectedTree copies checked tree nodes into tvwSelected
' and hands child nodes to AddChildNodesToSelection, which records hosts through
' SaveDomainSummaryHosts and scan options through AddDomainScanOptions; along the way it sets the
' form fields _applyToAll and _childNodeSelected. The database writers all follow one order: open
' a connection, open an empty recordset with a "1=2" query, delete the old rows for the key, add
' new rows, then close.
Option Strict Off
Option Explicit On

Imports ARKWE
Imports ARKWECommon
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Namespace ReportSelection
Partial Friend Class EnterpriseForm
	Inherits System.Windows.Forms.Form
	
	'This function updates the ScanProfile applied to the selected reports
	Private Sub ApplyScanProfileToSelectedReports(ByRef pCurrentNode As System.Object, ByRef pCheckedOption As AppConstants.HostInputOption2, ByRef pScanProfileName As String, ByRef pScanProfileUpdation As AppConstants.ScanProfileType2)
        '******************************************************************************
        '* Procedure: ApplyScanProfileToSelectedReports
        '* Description: update the selected reports tv in temp database along with its scanprofile
        '******************************************************************************
        On Error GoTo ApplyScanProfileToSelectedReports_Err
        ' Short counter over the children of pCurrentNode; with Option Strict Off, pCurrentNode is
        ' late-bound and only needs a Nodes collection with Count and an indexer.
        Dim lngLoopCounter As Short
        Dim strSelectedReportTabName As String
        Dim strReportCategory As String
        Dim obj_com As Object = Nothing
        Dim obj_rs As Object = Nothing

        ' Both ADO objects are created before the connection is tried, so the cleanup label closes
        ' them even when the open fails.
        obj_com = CreateObject("ADODB.Connection")

        obj_rs = CreateObject("ADODB.Recordset")

        ' If the TempScheduleInfo connection cannot open, the loop is skipped entirely and control
        ' falls through to the cleanup label.
        If mGlob.OpenConnection(obj_com, MainModule.GObj_DataHandler.DbName("TempScheduleInfo")) Then
            For lngLoopCounter = 0 To pCurrentNode.Nodes.Count - 1
                strSelectedReportTabName = pCurrentNode.Nodes(lngLoopCounter).Name 'gets the ReportTabName
                ' The per-report host input option and scan profile are set for every child tab,
                ' before and regardless of whether its database row can be written.
                DomainTreeBuilder.SetReportHostInputOption(strSelectedReportTabName, Nothing, True, pCheckedOption, pScanProfileName, pScanProfileUpdation)

                ' The "WHERE 1=2" query matches no rows, so the recordset carries only the table's
                ' columns for AddNew; it is reopened on each pass because it is closed at the end
                ' of the pass.
                If mGlob.OpenRecordSet(obj_rs, "SELECT * FROM tblSchedules WHERE 1=2", obj_com, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                    ' Deleting first replaces any earlier schedule row for this report tab, so
                    ' applying a profile again leaves one row per tab; it runs only once the
                    ' recordset is open, so a tab whose recordset does not open keeps its row. 128
                    ' is ADO's adExecuteNoRecords, since the delete returns no rows.
                    obj_com.Execute("Delete from tblSchedules where [STab] = " & mGlob.Quotes(strSelectedReportTabName), , adExecuteNoRecords)
                    obj_rs.AddNew()

                    obj_rs("Src Name") = pScanProfileName
                    If strSelectedReportTabName.Contains("-") Then
                        ' RLevel is the tab name up to its first hyphen: "Domains-Trust" gives
                        ' "Domains", and "Users-Locked-Out" gives "Users"; a name without a hyphen
                        ' is stored whole.
                        strReportCategory = Mid(strSelectedReportTabName, 1, (InStr(strSelectedReportTabName, "-") - 1))
                    Else
                        strReportCategory = strSelectedReportTabName
                    End If
                    obj_rs("RLevel") = strReportCategory 'set default value Report entry
                    obj_rs("STab") = strSelectedReportTabName 'gets the ReportTabName
                    obj_rs("Host Input Option") = pCheckedOption
                    obj_rs.Update()

                    obj_rs.Close()
                End If
            Next
        End If
' Reached both by normal flow and by Resume after an error, so both ADO objects are closed on
' either path.
EndApplyScanProfileToSelectedReports:
        mGlob.CloseConnection(obj_rs)
        mGlob.CloseConnection(obj_com)
        Exit Sub
ApplyScanProfileToSelectedReports_Err:
        ' The error is logged and then swallowed; the caller gets no sign that some tabs may have
        ' been left unwritten.
        mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterprise", "ApplyScanProfileToSelectedReports")
        Resume EndApplyScanProfileToSelectedReports
        '********end ApplyScanProfileToSelectedReports********
    End Sub
	
	''' <summary>
	''' Returns True unless the scan-profile option is checked and some child node's Text is exactly
	''' "Domains-Trust".
	''' </summary>
	Private Function ValidateScanProfileTargets(ByRef pCurrentNode As System.Object, ByRef pOptOptionIsChecked As Boolean) As Boolean
		'******************************************************************************
		'* Procedure: ValidateScanProfileTargets
		'******************************************************************************
		
		Dim bolAllowed As Boolean
		Dim lngLoopCounter As Short
		
		bolAllowed = True 'assumed that user is allowed to apply scan profile
		
		' When the option is unchecked, no validation is needed and the child nodes are not
		' examined.
		If pOptOptionIsChecked = False Then Return bolAllowed
		
		' The loop keeps going after a match, so one message is shown for each matching node
		' before False is returned.
		For lngLoopCounter = 0 To (pCurrentNode.Nodes.Count - 1)
			
			If pCurrentNode.Nodes(lngLoopCounter).text = "Domains-Trust" Then
				
				MsgBox("A Scan Profile cannot be applied to " & mGlob.Quotes(pCurrentNode.Nodes(lngLoopCounter).Text) & " report.", MsgBoxStyle.Information, "ARKWE")
				bolAllowed = False
			End If
		Next 
		
		ValidateScanProfileTargets = bolAllowed
	End Function
	
	'Changed for Scan profile
	Private Sub UpdateScanButtonStates()
        '******************************************************************************
        '* Procedure: UpdateScanButtonStates
        '* Description: Sets Scan profile frame controls enablibility
        '******************************************************************************
        If optScanOption0.Checked = True Then
            ' The first option needs no profile, so OK is always allowed; the Edit button is left
            ' as it was.
            cmdOK.Enabled = True
        ElseIf optScanOption1.Checked = True Then
            ' With an empty combo, neither button is changed; otherwise an item whose ItemData is
            ' -1 disables OK and Edit, and any other value enables both.
            If cboScanProfiles.Items.Count > 0 Then
                If VB6.GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) = -1 Then
                    cmdOK.Enabled = False
                    cmdEditProfile.Enabled = False
                Else
                    cmdOK.Enabled = True
                    cmdEditProfile.Enabled = True
                End If
            End If
        End If
    End Sub
	
	
	Private Sub EditScanProfile(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdEditProfile.Click
		Dim strScanProfileName As String
		Dim strScanlevel As String
		
		strScanProfileName = ""
		strScanlevel = ""
		' Edit runs only for a real selection: a non-empty combo, a selected index, and ItemData
		' other than -1.
		If (cboScanProfiles.Items.Count > 0) AndAlso (cboScanProfiles.SelectedIndex >= 0) AndAlso (VB6.GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) <> -1) Then
			
			strScanProfileName = VB6.GetItemString(cboScanProfiles, cboScanProfiles.SelectedIndex)
			
			' The combo is passed so the dialog can work on the profile list directly, opened in
			' edit-existing mode for the selected name.
			DomainTreeBuilder.InvokeScanProfileDialog(cboScanProfiles, strScanProfileName, AppConstants.DispositionMode.spDispositionEditExisting, strScanlevel, 1)
		End If
		
		' Focus is moved back only when the button is still enabled and visible, since the dialog
		' may have changed the combo state.
		If cmdEditProfile.Enabled And cmdEditProfile.Visible Then
			cmdEditProfile.Focus()
		End If
	End Sub
	
	Private Sub NewScanProfile(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNewProfile.Click
		Dim strScanProfileName As String
		Dim strScanlevel As String
		
		strScanProfileName = ""
		strScanlevel = ""
		' The current valid selection only pre-fills the name; with no valid selection an empty
		' name goes to the create dialog.
		If (cboScanProfiles.Items.Count > 0) AndAlso (cboScanProfiles.SelectedIndex >= 0) AndAlso (VB6.GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) <> -1) Then
			
			strScanProfileName = VB6.GetItemString(cboScanProfiles, cboScanProfiles.SelectedIndex)
		End If
		DomainTreeBuilder.InvokeScanProfileDialog(cboScanProfiles, strScanProfileName, AppConstants.DispositionMode.spDispositionCreateNew, strScanlevel, 1)
	End Sub
	
	
	'For return report - not display "Enterprise" and "Applied To"
	Private Sub HideScanControls(ByVal boolIsDomainReport As Boolean, ByVal boolOperationMode As Boolean)
		'******************************************************************************
		'* Procedure: HideScanControls
		'* Description: Hides the scan profile controls when the report is not in operation mode
		'******************************************************************************
		
		If boolOperationMode = False Then
			optScanOption0.Visible = False
			optScanOption1.Visible = False
			cboScanProfiles.Visible = False
            cmdNewProfile.Visible = False
			cmdEditProfile.Visible = False
			' The tree is pinned at the hidden option's Top and stretched to 100 units above
			' FraSeparator and 100 from the right edge; for example, a FraSeparator.Top of 400 and
			' an option Top of 20 give a Height of 400 - (20 + 100) = 280.
			tvwEnterprise.Left = 100
			tvwEnterprise.Top = optScanOption0.Top
			tvwEnterprise.Height = FraSeparator.Top - (tvwEnterprise.Top + 100)
            tvwEnterprise.Width = ClientRectangle.Width - (tvwEnterprise.Left + 100)
        End If
    End Sub
	
	'This routine makes the Enterprise tab view look good when the reports are search reports
	Private Sub ConfigureLayoutForReport(ByVal boolIsDomainReport As Boolean, ByVal boolOperationMode As Boolean, ByVal boolIsSearchReport As Boolean)
		'******************************************************************************
		'* Procedure: ConfigureLayoutForReport
		'* Description: Enterprise tab view looks better when reports are search reports
		'******************************************************************************
		
		If boolIsSearchReport = True AndAlso gobjReportInfo.OperationMode = False AndAlso (gobjReportInfo.ReportID = "Report222" Or gobjReportInfo.ReportID = "Report223" Or gobjReportInfo.ReportID = "Report224" Or gobjReportInfo.ReportID = "Report225") AndAlso gobjReportInfo.Currentstep = 2 Then
			optScanOption0.Visible = False
			optScanOption1.Visible = False
			cboScanProfiles.Visible = False
            cmdNewProfile.Visible = False
			cmdEditProfile.Visible = False
			tvwEnterprise.Left = 100
			' Unlike HideScanControls, the strip is placed where the options were and the tree
			' starts at its bottom, so the tree sits below the strip rather than over it.
			addstrip.Top = optScanOption0.Top
			tvwEnterprise.Top = addstrip.Bottom
			tvwEnterprise.Height = FraSeparator.Top - (tvwEnterprise.Top + 100)
            tvwEnterprise.Width = ClientRectangle.Width - (tvwEnterprise.Left + 100)
        End If

        ' Independent of the layout block above: any search report hides Apply To, whatever its
        ' mode or step.
        If gobjReportInfo.IsSearchReport = True Then
            cmdApplyTo.Visible = False 'Dont show Apply To command button for -trust and new search
        End If
    End Sub
	
	Private Sub OnScanOptionChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboScanProfiles.SelectedIndexChanged
        '******************************************************************************
        '* Procedure: OnScanOptionChanged
        '* Description: Selects the scan profile from the combobox and enables it
        '******************************************************************************
        UpdateScanButtonStates()
	End Sub
	
	Private Sub ShowApplyToDialog(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdApplyTo.Click
        ' The two trees are handed to the dialog before ShowDialog, so it can read them while it
        ' is modal.
        frmApplyTo.gApplyToReportsTree = tvwApplyToReports
        frmApplyTo.gSourceTree = gobjReportInfo.ReportsTreeview
        frmApplyTo.ShowDialog()
    End Sub
	
	Private Sub CloseForm(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		Close()
	End Sub
	
	Private Sub PopulateSelectedTree(ByRef pTempCurrentNode As System.Object, ByRef pCheckNodeOption As Boolean)
		'******************************************************************************
		'* Procedure: PopulateSelectedTree
		'* Description:  Fill Selected, Apply_to Tree with the selected reports.
		'******************************************************************************
        tvwSelected.Nodes.Clear()

        Dim pCurrentNode As TreeNode

        ' Walking starts at the first child of the passed node and moves along siblings with
        ' NextNode, so pTempCurrentNode must have at least one child.
        pCurrentNode = pTempCurrentNode.Nodes(0)

        ' There are three modes: domain reports, unlimited server selection
        ' (MaximumServerSelection of -1), and otherwise just the node selected in tvwEnterprise.
        If gobjReportInfo.IsDomainReport = True Then

            Do While (Not pCurrentNode Is Nothing)

                ' With pCheckNodeOption, a checked domain adds itself, marks _applyToAll and sets
                ' scan option 0 on every apply-to report; an unchecked domain falls back to its
                ' checked children, which are saved with option 1.
                If pCheckNodeOption = True Then
                    If pCurrentNode.Checked = True Then
                        _applyToAll = True
                        tvwSelected.Nodes.Add(pCurrentNode.Name, pCurrentNode.Text)
                        AddDomainScanOptions(tvwApplyToReports, (pCurrentNode.Text), 0)
                    Else
                        AddChildNodesToSelection(pCurrentNode, pCheckNodeOption)
                    End If
                Else
                    ' Without pCheckNodeOption, only checked top-level nodes are listed and their
                    ' children are ignored.
                    If pCurrentNode.Checked = True Then
                        tvwSelected.Nodes.Add(pCurrentNode.Name, pCurrentNode.Text)
                    End If
                End If
                pCurrentNode = pCurrentNode.NextNode
            Loop
        ElseIf gobjReportInfo.MaximumServerSelection = -1 Then
            Do While (Not pCurrentNode Is Nothing)
                If pCurrentNode.Checked = True Then
                    If pCurrentNode.GetNodeCount(False) > 0 Then
                        ' When the first child has ImageKey "torch", computers are loaded under
                        ' the node and the node's check state is pushed to the new children; the
                        ' node itself is listed only if it still has no children afterwards.
                        If pCurrentNode.FirstNode.ImageKey = "torch" Then
                            DomainTreeBuilder.FillTreeWithComputersForEnterPrise(tvwEnterprise, pCurrentNode, False, "unchecked", "", True)
                            DomainTreeBuilder.SetChildNodes(pCurrentNode, pCurrentNode.Checked)
                            If IsNothing(pCurrentNode.FirstNode) = True Then
                                ' The key is "D", then the Tag, a backslash and the Text; for
                                ' example, Tag "5" and Text "HR" give "D5\HR".
                                tvwSelected.Nodes.Add("D" & pCurrentNode.Tag & "\" & pCurrentNode.Text, pCurrentNode.Text)
                            End If
                        End If
                    Else
                        If IsNothing(pCurrentNode.FirstNode) = True Then
                            tvwSelected.Nodes.Add("D" & pCurrentNode.Tag & "\" & pCurrentNode.Text, pCurrentNode.Text)
                        End If
                    End If

                    ' Checked children are listed too, after the node itself has been handled.
                    AddChildNodesToSelection(pCurrentNode, pCheckNodeOption)

                ElseIf pCurrentNode.GetNodeCount(False) > 0 Then
                    If Not pCurrentNode.FirstNode.ImageKey = "torch" Then
                        AddChildNodesToSelection(pCurrentNode, pCheckNodeOption)
                    End If
                End If
                pCurrentNode = pCurrentNode.NextNode
            Loop
        Else
            ' Needs a selected node in tvwEnterprise; with no selection, SelectedNode is Nothing.
            tvwSelected.Nodes.Add(tvwEnterprise.SelectedNode.Name, tvwEnterprise.SelectedNode.Text)
        End If

    End Sub
	
	Private Sub AddDomainScanOptions(ByRef pCurrentNode As System.Object, ByRef pText As String, ByRef pScanOption As Short)
		'******************************************************************************
		'* Procedure: AddDomainScanOptions
		'* Description:  sets the domain scan option for each report in the tree
		'******************************************************************************
		
		Dim intSearchLoop As Short
		Dim strDomainName As String

        ' Late-bound tree: only its top-level nodes are visited, and each node's Name is used as
        ' the report tab; "Domains-Trust" is skipped, matching ValidateScanProfileTargets.
        For intSearchLoop = 0 To (pCurrentNode.Nodes.Count - 1)
            strDomainName = pCurrentNode.Nodes(intSearchLoop).Name
            If strDomainName <> "Domains-Trust" Then
                DomainTreeBuilder.SetDomainScanOption(pText, pScanOption, strDomainName, "", True)
            End If
        Next

    End Sub
	
	'Populate Child Nodes
	Private Sub AddChildNodesToSelection(ByRef pTempCurrentNode As System.Windows.Forms.TreeNode, ByRef pCheckNodeOption As Boolean)
		'******************************************************************************
		'* Procedure: AddChildNodesToSelection
		'* Description: Adds the checked child nodes of the parent node to the selected tree.
		'******************************************************************************
		Dim boolAlreadyAdded As Boolean
		Dim pCurrentNode As System.Windows.Forms.TreeNode
		Dim SelectedDomainHostsCollection As New Collection
		
		' Only the direct children of the node are visited, not deeper levels.
		pCurrentNode = pTempCurrentNode.FirstNode
		boolAlreadyAdded = False
        Do While (Not pCurrentNode Is Nothing)

            If pCurrentNode.Checked = True Then
                _childNodeSelected = True
                ' For a domain report with pCheckNodeOption, only the first checked child enters
                ' tvwSelected, yet every checked child still goes into the host collection below.
                If gobjReportInfo.IsDomainReport And pCheckNodeOption = True Then
                    If boolAlreadyAdded = False Then
                        tvwSelected.Nodes.Add(pCurrentNode.Name, pCurrentNode.Text)
                        boolAlreadyAdded = True
                    End If
                Else
                    tvwSelected.Nodes.Add(pCurrentNode.Name, pCurrentNode.Text)
                End If
                ' The host is the part of the Name after the first backslash: "D5\PC01" gives
                ' "PC01"; with no backslash, InStr returns 0 and the whole name is kept.
                SelectedDomainHostsCollection.Add(Mid(pCurrentNode.Name, InStr(pCurrentNode.Name, "\") + 1))
            End If
            pCurrentNode = pCurrentNode.NextNode
        Loop
        ' Hosts are saved and option 1 is applied only when at least one child was checked, so an
        ' unchecked domain with no checked children leaves its stored rows alone.
        If pCheckNodeOption And gobjReportInfo.IsDomainReport Then
			If SelectedDomainHostsCollection.Count > 0 Then
				SaveDomainSummaryHosts((pTempCurrentNode.Text), SelectedDomainHostsCollection)
				AddDomainScanOptions(tvwApplyToReports, (pTempCurrentNode.Text), 1)
			End If
		End If
	End Sub
	
	Private Sub SaveDomainSummaryHosts(ByRef pDomainName As String, ByRef pHostsCollection As Collection)
		'******************************************************************************
		'* Procedure: SaveDomainSummaryHosts
		'* Description: Replaces the stored hosts of the domain with the selected hosts
		'******************************************************************************
		Dim bolConnected As Boolean
		Dim obj_com As Object = Nothing
		Dim obj_rs As Object = Nothing
		
		bolConnected = False
		Dim bolRecordsetOpened As Boolean = False
		Dim strTableResName As String = String.Empty
		
		' Backend 0 uses an ADO connection on the named database, and backend 1 uses the extended
		' helpers with a resource-qualified table name; any other value leaves bolConnected False
		' and the method does nothing.
		If ADConnectionManager.BackEndDatabase = 0 Then
			obj_com = CreateObject("ADODB.Connection")
			bolConnected = mGlob.OpenConnection(obj_com, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"))
			If bolConnected Then
				obj_rs = CreateObject("ADODB.Recordset")
				bolRecordsetOpened = mGlob.OpenRecordSet(obj_rs, "Select * from tblDomainSummaryHostsList where 1=2", obj_com, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
			End If
		ElseIf ADConnectionManager.BackEndDatabase = 1 Then
			bolConnected = mGlob.OpenDBConnectionEx(obj_com, MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
			strTableResName = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")
			If bolConnected Then
				bolRecordsetOpened = mGlob.OpenRecordsetEx(obj_com, obj_rs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & strTableResName & "tblDomainSummaryHostsList] where 1=2")
			End If
		End If
		
		If bolConnected Then
			' With backend 0, strTableResName stays empty, so only the GetSQLTablesName prefix
			' qualifies the table; the delete runs even when the recordset failed, which leaves
			' the domain with no host rows.
			obj_com.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strTableResName & "tblDomainSummaryHostsList] where DomainName = " & mGlob.Quotes(pDomainName), , adExecuteNoRecords)
			If bolRecordsetOpened Then
				' The collection is consumed: item 1 (Collection is 1-based) is written and
				' removed until it is empty, so the caller's collection is empty afterwards.
				Do While pHostsCollection.Count <> 0
					obj_rs.AddNew()
					obj_rs("DomainName") = pDomainName
					obj_rs("Host Name") = pHostsCollection(1)
					obj_rs.Update()
					pHostsCollection.Remove(1)
				Loop
				' Each close helper matches the helper used to open the object, chosen by the same
				' backend value.
				If ADConnectionManager.BackEndDatabase = 0 Then
					mGlob.CloseRecordset(obj_rs, True)
				Else
					mGlob.CloseRecordsetEx(obj_rs)
				End If
			End If
			If ADConnectionManager.BackEndDatabase = 0 Then
				mGlob.CloseConnection(obj_com)
			Else
				mGlob.CloseDBConnectionEx(obj_com)
			End If
		End If
	End Sub
	
	''' <summary>
	''' Follows the same connection, delete and close sequence as SaveDomainSummaryHosts.
	''' </summary>
	Private Sub SaveDomainWithoutHosts(ByRef pDomainName As String, ByRef pHostsList As List(Of String))
		'******************************************************************************
		'* Procedure: SaveDomainWithoutHosts
		'* Description: Replaces the stored hosts of the domain with entries without a host name
		'******************************************************************************
		Dim bolConnected As Boolean
		Dim obj_com As Object = Nothing
		Dim obj_rs As Object = Nothing
		
		bolConnected = False
		Dim bolRecordsetOpened As Boolean = False
		Dim strTableResName As String = String.Empty
		
		If ADConnectionManager.BackEndDatabase = 0 Then
			obj_com = CreateObject("ADODB.Connection")
			bolConnected = mGlob.OpenConnection(obj_com, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"))
			If bolConnected Then
				obj_rs = CreateObject("ADODB.Recordset")
				bolRecordsetOpened = mGlob.OpenRecordSet(obj_rs, "Select * from tblDomainSummaryHostsList where 1=2", obj_com, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
			End If
		ElseIf ADConnectionManager.BackEndDatabase = 1 Then
			bolConnected = mGlob.OpenDBConnectionEx(obj_com, MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
			strTableResName = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")
			If bolConnected Then
				bolRecordsetOpened = mGlob.OpenRecordsetEx(obj_com, obj_rs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & strTableResName & "tblDomainSummaryHostsList] where 1=2")
			End If
		End If
		
		If bolConnected Then
			obj_com.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strTableResName & "tblDomainSummaryHostsList] where DomainName = " & mGlob.Quotes(pDomainName), , adExecuteNoRecords)
			If bolRecordsetOpened Then
				' Only the number of list entries matters: each one yields a row with an empty
				' host name, and RemoveAt(0) empties the caller's list.
				Do While pHostsList.Count <> 0
					obj_rs.AddNew()
					obj_rs("DomainName") = pDomainName
					obj_rs("Host Name") = ""
					obj_rs.Update()
					pHostsList.RemoveAt(0)
				Loop
				If ADConnectionManager.BackEndDatabase = 0 Then
					mGlob.CloseRecordset(obj_rs, True)
				Else
					mGlob.CloseRecordsetEx(obj_rs)
				End If
			End If
			If ADConnectionManager.BackEndDatabase = 0 Then
				mGlob.CloseConnection(obj_com)
			Else
				mGlob.CloseDBConnectionEx(obj_com)
			End If
		End If
	End Sub
	
End Class
End Namespace
