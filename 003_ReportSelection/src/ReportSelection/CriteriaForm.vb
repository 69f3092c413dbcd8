' Lets the user pick criteria for a report whose name is "Report" followed by a number, and stores
' the choice in the shared gReportSettings. On load, ChangeCriteria1Nodes builds the first
' criteria tree and chooses which second list to show: tvwCriteria2 for numbers below 100, or
' tvwAccounts for 101 to 299, which is also filled with custom rows from tbltCustomList.
' GetCriteriaSettings then ticks the saved choices. OK runs ValidateCriteria and then
' PrepareCriteria, which writes pipe-joined selections back and sets IsDirty. Remove deletes a
' custom account node and its stored rows.
Imports Microsoft.VisualBasic.Compatibility
Imports ARKWECommon

Namespace ReportSelection
Friend Class CriteriaForm
	
	''' <summary>
	''' Must have ReportName set before the form loads, because Load reads it; Cancel and OK set
	''' IsDirty, and PrepareCriteria writes Criteria1, Criteria2 and CustomGroupsList.
	''' </summary>
	Public gReportSettings As ReportExportSettings
	
	''' <summary>
	''' Node keys are the lowercased node text, so GetCriteriaSettings and cmdRemove_Click can find
	''' nodes by LCase of a stored value.
	''' </summary>
	Private Sub ChangeCriteria1Nodes(ByRef ReportName As String)
		Dim DescStr As String
		Dim tvwNodes As TreeView
		Dim criteria() As String
		Dim accObj As Object = Nothing
		Dim accObj2 As Object = Nothing
		Dim expandOK As Boolean
		Dim rsOpened As Boolean
		Dim NodeAdd As TreeNode
		DescStr = ""

		tvwNodes = Nothing
		NodeAdd = Nothing
		expandOK = False
		rsOpened = False
		
		
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
		
		tvwCriteria1.Nodes.Clear()
		
		Dim objReports As Object = New WelraTor.Reports
		
		objReports.GObj_DataHandler = GObj_DataHandler
		GObj_DataHandler.GStr_Tab = "Reports-" & ReportName
		txtReportName.Text = objReports.GetReportName(gReportSettings.ReportName)
		
		criteria = objReports.GetCriteria1.clone()
		
		' Report18 gets no criteria1 nodes; its two option buttons take their place, and
		' ValidateCriteria and PrepareCriteria special-case it to match.
		If ReportName <> "Report18" Then
			AdminGroupsOption.Visible = False
			AllGroupsOption.Visible = False
			Dim i As Short
			For i = 0 To UBound(criteria) Step 1
				tvwCriteria1.Nodes.Add(LCase(criteria(i)), criteria(i))
			Next 
			criteria = Nothing
		Else
			AdminGroupsOption.Visible = True
			AllGroupsOption.Visible = True
			
		End If
		
		lblCriteria1.Text = objReports.GetCriteria1Caption
		
		Dim hasCriteria2 As Boolean = objReports.IsCriteria2Required(ReportName)
		' Takes the number after "Report", e.g. "Report150" gives 150, which falls in 101 to 299,
		' so the account list is shown and tvwCriteria2 is hidden. Both helpers set
		' lblCriteria2.Visible, so the helper called second decides it.
		Dim j As Short = CShort(Replace(ReportName, "Report", ""))
		If j < 100 Then
			EnableGroupList(False)
			ShowCriteria2(hasCriteria2)
		ElseIf j > 100 And j < 300 Then
			ShowCriteria2(False)
			EnableGroupList(True)
		Else
			ShowCriteria2(False)
			EnableGroupList(False)
			
		End If
		
		expandOK = False
		If j < 100 Then
			tvwNodes = tvwCriteria2
		ElseIf j > 100 And j < 300 Then 
			tvwNodes = tvwAccounts
			' Only the account list also loads stored custom rows from the database below.
			expandOK = True
		End If
		
		tvwNodes.Nodes.Clear()
		
		If hasCriteria2 Then
			criteria = objReports.GetCriteria2.clone()
			Dim i As Short
			For i = 0 To UBound(criteria) Step 1
				DescStr = LCase(criteria(i))
				tvwNodes.Nodes.Add(DescStr, criteria(i))
			Next 
			fraCriteria2.Text = objReports.GetCriteria2Caption
			lblCriteria2.Text = objReports.GetCriteria2Caption
		End If
		
		If expandOK Then
			
			' The MDB and SQL back ends use different open and close helpers, and the matching
			' pair must be used again when closing.
			If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
				accObj = CreateObject("ADODB.Connection")
				accObj2 = CreateObject("ADODB.Recordset")
				expandOK = OpenConnection(accObj, GObj_DataHandler.DbName("TempScheduleInfo"))
				If expandOK Then
					rsOpened = OpenRecordSet(accObj2, "Select * from tbltCustomList where ReportID = " & Quotes(ReportName), accObj, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
				End If
			ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then 
				
				expandOK = OpenDBConnectionEx(accObj, GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
				DescStr = GObj_DataHandler.GetTableResName("TempScheduleInfo")
				If expandOK Then
					' The SQL table name is the prefix from GetSQLTablesName, then the resource
					' name, then tbltCustomList, all inside brackets.
					rsOpened = OpenRecordsetEx(accObj, accObj2, "Select * from [" & ADConnectionManager.GetSQLTablesName() & DescStr & "tbltCustomList] where ReportID = " & Quotes(ReportName))
				End If
				
			End If
			
			If expandOK Then
				If rsOpened Then
					Do While Not accObj2.EOF
						DescStr = LCase(accObj2("NodeText").value)
						
						' Rows with empty NodeText are skipped. NodeTag goes into the node's Tag,
						' which marks the node as a custom group for PrepareCriteria and
						' cmdRemove_Click.
						If Not ISEmpty(accObj2("NodeText").value) Then
							NodeAdd = tvwNodes.Nodes.Add(DescStr, accObj2("NodeText").value)
							NodeAdd.Tag = accObj2("NodeTag").value
						End If
						accObj2.MoveNext()
					Loop 
					
					' The recordset is closed only if it opened, but the connection is closed
					' whenever opening it succeeded.
					If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
						CloseRecordset(accObj2, True)
					ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then 
						CloseRecordsetEx(accObj2)
					End If
				End If
				
				If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
					CloseConnection(accObj)
				ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then 
					CloseDBConnectionEx(accObj)
				End If
			End If
		End If
		
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
		
	End Sub
	
	Private Sub EnableGroupList(ByVal showOK As Boolean)
		fraGroupsList.Visible = showOK
		tvwAccounts.Visible = showOK
		lblCriteria2.Visible = showOK
	End Sub
	
	Private Sub ShowCriteria2(ByVal OK As Boolean)
		fraCriteria2.Visible = OK
		tvwCriteria2.Visible = OK
		lblCriteria2.Visible = OK
	End Sub
	
	Private Sub cmdAdd_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmdAdd.Click
        ' The accounts tree is handed to AddGroupForm before it is shown modally.
        AddGroupForm.gAcctNamesTree = tvwAccounts

		AddGroupForm.ShowDialog()
		AddGroupForm = Nothing
		
	End Sub
	
	Private Sub cmdCancel_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmdCancel.Click
        ' Cancel leaves all criteria unchanged and clears IsDirty, while OK sets it.
        gReportSettings.IsDirty = False
		Me.Close()
	End Sub
	
	''' <summary>
	''' Must run after ValidateCriteria has confirmed at least one criteria1 check. Otherwise the
	''' string stays empty, and trimming its last character asks Left for length -1.
	''' </summary>
	Private Sub PrepareCriteria(ByRef ReportName As String)
		Dim criteria1 As String
		Dim tvwChk As Boolean
		Dim j As Short
		Dim tvwNodes As TreeView
		Dim NodeDesc As String
		Dim NodeTag As String
		Dim i As Short
		Dim accCriteria As String
		
		tvwNodes = Nothing
		NodeDesc = ""
		criteria1 = ""
		accCriteria = ""
		
		j = CShort(Replace(ReportName, "Report", ""))
		If j < 100 Then
			tvwNodes = tvwCriteria2
		ElseIf j > 100 And j < 300 Then 
			tvwNodes = tvwAccounts
			tvwChk = True
		End If
		
		For i = 0 To tvwCriteria1.Nodes.Count - 1 Step 1
			
			If tvwCriteria1.Nodes(i).Checked Then
				' Checked "A" and "B" build "A|B|", and the trailing pipe is removed below to give
				' "A|B".
				criteria1 = criteria1 & tvwCriteria1.Nodes(i).Text & "|"
			End If
		Next 
		
		If j = 18 Then
			' For Report18 the checked option's text replaces any tree selection.
			criteria1 = IIf(AdminGroupsOption.Checked, AdminGroupsOption.Text, AllGroupsOption.Text) & "|"
		End If
		
		criteria1 = Microsoft.VisualBasic.Left(criteria1, Len(criteria1) - 1)
		gReportSettings.Criteria1 = criteria1
		For i = 0 To tvwNodes.Nodes.Count - 1 Step 1
			NodeTag = CStr(tvwNodes.Nodes(i).Tag)
			' Every tagged node goes into the list, checked or not, as "text|tag,". For example,
			' text Sales with tag G1 adds "Sales|G1,", and the last comma is trimmed later.
			If tvwChk And NodeTag <> "" Then accCriteria = accCriteria & tvwNodes.Nodes(i).Text & "|" & NodeTag & ","
			
			If tvwNodes.Nodes(i).Checked Then
				If tvwChk Then
					' A checked account is saved as its tag plus its text, or ".." plus its text
					' when untagged. GetCriteriaSettings drops the first two characters when
					' reading back, so this recovers the text only when the prefix is two
					' characters long.
					NodeDesc = NodeDesc & IIf(NodeTag = "", ".." & tvwNodes.Nodes(i).Text, NodeTag & tvwNodes.Nodes(i).Text) & "|"
				Else
					NodeDesc = NodeDesc & tvwNodes.Nodes(i).Text & "|"
				End If
			End If
		Next 
		
		' Each of these two settings is assigned only when something was collected; otherwise its
		' earlier value stays.
		If Not ISEmpty(accCriteria) Then
			accCriteria = Microsoft.VisualBasic.Left(accCriteria, Len(accCriteria) - 1)
			gReportSettings.CustomGroupsList = accCriteria
		End If
		
		If Not ISEmpty(NodeDesc) Then
			NodeDesc = Microsoft.VisualBasic.Left(NodeDesc, Len(NodeDesc) - 1)
			gReportSettings.Criteria2 = NodeDesc
		End If
	End Sub
	
	Private Sub cmdOK_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmdOK.Click
        If ValidateCriteria(gReportSettings.ReportName) Then
            PrepareCriteria(gReportSettings.ReportName)
            gReportSettings.IsDirty = True
            Me.Close()
        End If
	End Sub
	
	''' <summary>
	''' Each counter stops at the first checked node, so it is 0 or 1. The second list counts only
	''' when it is visible, and a failed first check leaves the result at its default False.
	''' </summary>
	Private Function ValidateCriteria(ByRef ReportName As String) As Boolean
		Dim criteriaValid As Boolean
		Dim tvwNodes As TreeView
		Dim i As Short
		Dim chkCtr1 As Short
		Dim chkCtr2 As Short
		Dim length As Short
		
		tvwNodes = Nothing
		chkCtr1 = 0
		For i = 0 To tvwCriteria1.Nodes.Count - 1 Step 1
			If tvwCriteria1.Nodes(i).Checked Then
				chkCtr1 = chkCtr1 + 1
				Exit For
			End If
		Next 
		If ReportName = "Report18" Then
			chkCtr1 = 1
		End If
		length = CShort(Replace(ReportName, "Report", ""))
		If length < 100 Then
			tvwNodes = tvwCriteria2
		ElseIf length > 100 And length < 300 Then 
			tvwNodes = tvwAccounts
		End If
		For i = 0 To tvwNodes.Nodes.Count - 1 Step 1
			If tvwNodes.Nodes(i).Checked Then
				chkCtr2 = chkCtr2 + 1
				Exit For
			End If
		Next 
		
		criteriaValid = chkCtr1 > 0
		If Not criteriaValid Then
			' The message uses the label text without its last character.
			MsgBox("The selected criteria is invalid for " & Microsoft.VisualBasic.Left(lblCriteria1.Text, Len(lblCriteria1.Text) - 1), MsgBoxStyle.Exclamation, "ARKWE")
		Else
			If criteriaValid AndAlso tvwNodes IsNot Nothing AndAlso tvwNodes.Visible Then
				criteriaValid = (chkCtr1 > 0) And (chkCtr2 > 0)
				If Not criteriaValid Then
					MsgBox("The selected criteria is invalid for " & Microsoft.VisualBasic.Left(lblCriteria2.Text, Len(lblCriteria2.Text) - 1), MsgBoxStyle.Exclamation, "ARKWE")
				End If
			End If
			ValidateCriteria = criteriaValid
		End If
	End Function
	
	Private Sub cmdRemove_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmdRemove.Click
		
		' Only nodes with a non-empty Tag, meaning custom rows, can be removed.
		If tvwAccounts.SelectedNode Is Nothing Then Exit Sub
		If tvwAccounts.SelectedNode.Tag = "" Then Exit Sub
		
		Dim sNode As String
		Dim nNode As String
		Dim RptName As String
		
		sNode = tvwAccounts.SelectedNode.Name
		
		' A neighbour is chosen before removal so it can be selected afterwards: the next sibling,
		' or the previous one for the last node.
		If tvwAccounts.Nodes.Item(sNode).NextNode Is Nothing Then
			nNode = tvwAccounts.Nodes.Item(sNode).PrevNode.Name
		Else
			nNode = tvwAccounts.Nodes.Item(sNode).NextNode.Name
		End If
		
		tvwAccounts.Nodes.RemoveByKey(sNode)
		
		RptName = gReportSettings.ReportName
		' The key is the lowercased node text, so both tables are matched on lcase of their text
		' column.
		Zap("tbltCustomList", GObj_DataHandler.DbName("TempScheduleInfo"), "ReportID = " & Quotes(RptName) & " and lcase(NodeText) = " & Quotes(sNode))
		Zap("tblCriteria2", GObj_DataHandler.DbName("TempScheduleInfo"), "ReportID = " & Quotes(RptName) & " and lcase(Criteria2) = " & Quotes(sNode))
		tvwAccounts.SelectedNode = tvwAccounts.Nodes.Item(nNode)
		
	End Sub
	
	''' <summary>
	''' The trees must be built before saved settings are applied, because applying them looks nodes
	''' up by key.
	''' </summary>
	Private Sub frmCriteria_Load(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles MyBase.Load
        ChangeCriteria1Nodes(gReportSettings.ReportName)
		GetCriteriaSettings(gReportSettings.ReportName)
	End Sub
	
	Private Sub GetCriteriaSettings(ByRef ReportName As String)
        ' A saved value with no matching node makes the Item lookup return Nothing. Setting
        ' Checked then fails, and that line is skipped.
        On Error Resume Next
        Dim hasCriteria2 As Boolean
		Dim i As Short
		Dim criteria2 As Object = Nothing
		Dim criteria1 As Object = Nothing
		Dim tvwNodes As TreeView
		Dim objReports As Object
		Dim accounts As Boolean
		Dim length As Short
		Dim descStr As String
		
		tvwNodes = Nothing
		objReports = Nothing
		
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
		
		objReports = New WelraTor.Reports
		objReports.GObj_DataHandler = GObj_DataHandler
		GObj_DataHandler.GStr_Tab = "Reports-" & ReportName
		
		
		hasCriteria2 = objReports.IsCriteria2Required(ReportName)
		If hasCriteria2 Then
			DomainTreeBuilder.GetCriteriaSettings(ReportName, criteria1, criteria2)
		Else
			DomainTreeBuilder.GetCriteriaSettings(ReportName, criteria1, Nothing, "2")
		End If
		
		objReports = Nothing
		
		For i = 0 To UBound(criteria1) Step 1
			tvwCriteria1.Nodes.Item(LCase(Trim(criteria1(i)))).Checked = True
		Next 
		
		If ReportName = "Report18" Then
			' Only a first saved value of exactly "Administrators" selects the admin option;
			' anything else selects all groups.
			If criteria1(0) = "Administrators" Then
				AdminGroupsOption.Checked = True
			Else
				AllGroupsOption.Checked = True
			End If
		End If
		
		If hasCriteria2 Then
			
			accounts = False
			length = CShort(Replace(ReportName, "Report", ""))
			If length < 100 Then
				tvwNodes = tvwCriteria2
			ElseIf length > 100 And length < 300 Then 
				tvwNodes = tvwAccounts
				accounts = True
			End If
			
            For i = 0 To UBound(criteria2) Step 1
                If Not accounts Then
                    descStr = LCase(criteria2(i))
                Else
                    ' Account values carry the two-character prefix written by PrepareCriteria, so
                    ' Mid from position 3 recovers the node key.
                    descStr = LCase(Mid(criteria2(i), 3))
                End If
                tvwNodes.Nodes(descStr).Checked = True
            Next i
		End If
		
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
	End Sub
	
End Class
End Namespace
