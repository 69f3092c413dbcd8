' Ties scheduled reports to their hosts and shared folders, on either an Access (MDB) or a SQL
' Server back end chosen by ADConnectionManager.BackEndDatabase. Host names for a report are read
' from tblHostsListForObjectEnum. LoadComputerDomains turns those names into credential entries
' and passes them to the WelraTor enumerator. BuildHostList turns the same names into an SQL IN
' list, which PopulateSharedFolders uses to load matching tblShares rows into lvwFolders.
' SaveSharedFolders writes the chosen folders back to tblSharedFoldersList, and
' ConfigureSummaryColumns with AddSummaryRow lay out the summary grid. Each database routine opens
' a connection, opens a recordset, and closes the recordset (when it opened) before the
' connection, using the close call that matches the back end.
Option Strict Off
Option Explicit On

Imports ARKWECommon
Imports WelraTor
Namespace ReportSelection
Partial Friend Class PowerExportForm
	Inherits System.Windows.Forms.Form
	
	''' <summary>
	''' Collects credentials for each host listed for report p_Action under the
	''' "Reports-Enumeration-Shares" type, then runs the enumerator's folder collection over them.
	''' Any exception is caught and dropped; only HostArr is cleared.
	''' </summary>
	Private Sub LoadComputerDomains(ByRef p_Action As String)
		Dim HostArr() As String = Nothing
		Dim m_rs As Object = Nothing
		Dim m_cn As Object = Nothing
		'Database objects that created
		Dim m_DomainNameUserName As List(Of ARKWECommon.DomainUserNameandPasswordInfo)
		Dim CnStatus As Boolean = False
		Dim rsStatus As Boolean = False
		Dim TempScheduleInfo As String = String.Empty
		' Test holds the recordset's EOF state. It keeps its default False when no recordset is
		' read, so the collection call at the end also runs in that case, with an empty list.
		Dim Test As Boolean
		Try
			m_DomainNameUserName = New List(Of ARKWECommon.DomainUserNameandPasswordInfo)
			' MDB opens an ADO connection by database file name; SQL resolves the database name
			' and a table prefix for TempScheduleInfo.
			If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
				m_cn = CreateObject("ADODB.Connection")
				CnStatus = mGlob.OpenConnection(m_cn, GObj_DataHandler.DbName("TempScheduleInfo"))
			ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
				CnStatus = mGlob.OpenDBConnectionEx(m_cn, GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
				' This prefix goes into the SQL table name below, between the GetSQLTablesName
				' prefix and tblHostsListForObjectEnum; it stays empty for MDB.
				TempScheduleInfo = GObj_DataHandler.GetTableResName("TempScheduleInfo")
			End If
			' Created before the connection check so the final collection call can use it even
			' when no connection opened.
			Dim Obj_Enumerator As New WelraTor.Enumerator
			If CnStatus Then
				'Open Cn Started
				If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
					m_rs = CreateObject("ADODB.Recordset")
					' 3 is ADO's adUseClient. A client-side cursor makes recordcount accurate, and
					' the ReDim of HostArr below depends on that; the SQL branch requests the same
					' location explicitly.
					m_rs.CursorLocation = 3
					rsStatus = mGlob.OpenRecordSet(m_rs, "Select * from [tblHostsListForObjectEnum] where [Report Name] = " & mGlob.Quotes(p_Action) & " And [Enum Object Type] = " & mGlob.Quotes("Reports-Enumeration-Shares"), m_cn)
				ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
					rsStatus = DomainTreeBuilder.OpenRecordsetEx_WithLocation(m_cn, m_rs, "Select * from [" & ADConnectionManager.GetSQLTablesName & TempScheduleInfo & "tblHostsListForObjectEnum] where [Report Name] = " & mGlob.Quotes(p_Action) & " And [Enum Object Type] = " & mGlob.Quotes("Reports-Enumeration-Shares"), DomainTreeBuilder.CursorLocation.adUseClient)
				End If
				If rsStatus Then
					Test = m_rs.EOF
					If Test = False Then
						' Set only when at least one host row exists, so the data handler's
						' resource and tab and the Enumerator tables are prepared just before a
						' real enumeration.
						GObj_DataHandler.GStr_Resource = "Reports"
						GObj_DataHandler.GStr_Tab = "Reports-Enumeration-Shares"
						Obj_Enumerator.GObj_DataHandler = GObj_DataHandler
						If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
							GObj_DataHandler.CheckDb("Enumerator")
						ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
							GObj_DataHandler.CheckSQLDBTables("Enumerator")
						End If
						' Sized to the row count so indices 0 to count-1 match the loop; z starts
						' at -1 and is incremented before each store.
						ReDim HostArr(m_rs.recordcount - 1)
					End If
					Dim z As Short = -1
					Do While Not m_rs.EOF
						Dim temp As String = String.Empty
						' Host names may be "DOMAIN\host". For "CORP\srv01", val becomes "srv01"
						' and strDomainName "CORP"; for "srv01", val stays "srv01" and the domain
						' is empty.
						Dim val As String = m_rs.Fields("Host Name").Value
						temp = val
						If InStr(val, "\") <> 0 Then val = Mid(val, InStr(val, "\") + 1)
						z += 1
						HostArr(z) = val
						Dim strDomainName As String = String.Empty
						If InStr(temp, "\") <> 0 Then
							strDomainName = Mid(temp, 1, InStr(temp, "\") - 1)
						End If
						Dim tempDomainNameUserName As DomainUserNameandPasswordInfo = New DomainUserNameandPasswordInfo
						' Passes the form's window handle with the short host name and domain; the
						' returned entry is appended whatever it contains.
						tempDomainNameUserName = DomainTreeBuilder.GetComputerDomainNameUserNamePasswordList(val, Me.Handle.ToInt32(), strDomainName)
						m_DomainNameUserName.Add(tempDomainNameUserName)
						m_rs.MoveNext()
					Loop
					If ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
						ARKWECommon.mGlob.CloseRecordset(m_rs)
					Else
						mGlob.CloseRecordsetEx(m_rs)
					End If
				End If
				'Open Cn End
				If ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
					ARKWECommon.mGlob.CloseConnection(m_cn)
				Else
					mGlob.CloseDBConnectionEx(m_cn)
				End If
			End If
			' Runs only after the recordset and connection are closed.
			If Test = False Then Obj_Enumerator.CollectFolderWithDictionary(m_DomainNameUserName, False)
			Obj_Enumerator = Nothing
			HostArr = Nothing
		Catch
			HostArr = Nothing
		End Try
	End Sub
	
	''' <summary>
	''' Fills the form's lvwFolders with the shares recorded in tblShares for the hosts of report
	''' p_strActName. DBfilename is the MDB file or SQL database, and tblResName is the table prefix
	''' used only for SQL. Under On Error Resume Next, a failing call is skipped and execution
	''' continues.
	''' </summary>
	Private Sub PopulateSharedFolders(ByRef lvwFolderList As ListView, ByRef p_strActName As String, ByRef DBfilename As String, ByRef DicFolderList As Collection, ByVal tblResName As String)
		On Error Resume Next
		Dim CnStatus As Boolean
		Dim rs As Object = Nothing
		Dim strHostList As String
		Dim cn As Object = Nothing
		Dim status As Boolean = False
		
		CnStatus = False
		
		strHostList = BuildHostList(p_strActName)
		' An empty host list means the report has no hosts, so the query is skipped; an IN with
		' nothing after it would not be valid SQL.
		If mGlob.ISEmpty(strHostList) = False Then
			'Open Cn Started
			If ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
				cn = CreateObject("ADODB.Connection")
				CnStatus = mGlob.OpenConnection(cn, DBfilename)
			ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
				CnStatus = mGlob.OpenDBConnectionEx(cn, DBfilename)
			End If
			If CnStatus Then
				If ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
					rs = CreateObject("ADODB.Recordset")
					' The IN list is appended directly after "in", so [Server Name] must hold the
					' "\\host" form BuildHostList produces for rows to match.
					status = mGlob.OpenRecordSet(rs, "Select * from [tblShares] where [Server Name] in " & strHostList, cn)
				ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
					status = mGlob.OpenRecordsetEx(cn, rs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & tblResName & "tblShares] where [Server Name] in " & strHostList)
				End If
				If status = True Then
					' Share paths are lowercased before being added, matching the lowercased keys
					' SaveSharedFolders uses to look up DicFolderList.
					Do While rs.EOF = False
						'UPGRADE_WARNING: Impossible de résoudre la propriété par défaut des objets rs.Fields(). Cliquez ici pour en savoir plus : 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						AddSharedFolderItem(lvwFolders, LCase(rs.Fields("Share Path").Value), DicFolderList, rs.Fields("DomainName").value)
						rs.MoveNext()
					Loop
					If ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
						ARKWECommon.mGlob.CloseRecordset(rs)
					Else
						mGlob.CloseRecordsetEx(rs)
					End If
				End If
				If ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
					ARKWECommon.mGlob.CloseConnection(cn)
				Else
					mGlob.CloseDBConnectionEx(cn)
				End If
			End If
		End If
		' Runs even when no hosts were found, so any items already in the list still get the first
		' one selected.
		If lvwFolders.Items.Count > 0 Then lvwFolders.Items.Item(0).Selected = True
	End Sub
	
	''' <summary>
	''' Builds the parenthesised IN list of UNC host names for ReportName. Unlike
	''' LoadComputerDomains, it does not filter on [Enum Object Type]. It returns an empty string
	''' when the connection or query fails or the table has no rows for the report.
	''' </summary>
	Private Function BuildHostList(ByRef ReportName As String) As String
		Dim FinalValue As String = String.Empty
		Dim cnConnection As Object = Nothing
		Dim rsObjects As Object = Nothing
		Dim tempName As String
		Dim cnStatus As Boolean = False
		Dim rsStatus As Boolean = False
		Dim tblResName As String = String.Empty
		
		If ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
			cnConnection = CreateObject("ADODB.Connection")
			cnStatus = mGlob.OpenConnection(cnConnection, GObj_DataHandler.DbName("TempScheduleInfo"))
		ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
			cnStatus = mGlob.OpenDBConnectionEx(cnConnection, GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
			tblResName = GObj_DataHandler.GetTableResName("TempScheduleInfo")
		End If
		
		If cnStatus = True Then
			If ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
				rsObjects = CreateObject("ADODB.Recordset")
				rsStatus = mGlob.OpenRecordSet(rsObjects, "Select * from [tblHostsListForObjectEnum] where [Report Name] = " & mGlob.Quotes(ReportName), cnConnection)
			ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
				rsStatus = mGlob.OpenRecordsetEx(cnConnection, rsObjects, "Select * from [" & ADConnectionManager.GetSQLTablesName & tblResName & "tblHostsListForObjectEnum] where [Report Name] = " & mGlob.Quotes(ReportName))
			End If
			If rsStatus = True Then
				Do While rsObjects.EOF = False
					'UPGRADE_WARNING: Impossible de résoudre la propriété par défaut des objets rsObjects.Fields(). Cliquez ici pour en savoir plus : 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					tempName = rsObjects.Fields("Host Name").Value
					' Drops the domain prefix: "CORP\srv01" becomes "\\srv01", which is quoted by
					' mGlob.Quotes and followed by a comma.
					If InStr(tempName, "\") <> 0 Then
						tempName = Mid(tempName, InStr(tempName, "\") + 1)
					End If
					FinalValue = FinalValue & mGlob.Quotes("\\" & tempName) & ","
					rsObjects.MoveNext()
				Loop
				If ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
					ARKWECommon.mGlob.CloseRecordset(rsObjects)
				Else
					mGlob.CloseRecordsetEx(rsObjects)
				End If
			End If
			If ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
				ARKWECommon.mGlob.CloseConnection(cnConnection)
			Else
				mGlob.CloseDBConnectionEx(cnConnection)
			End If
		End If
		' A non-zero length counts as True. The trailing comma is removed and the list wrapped, so
		' hosts srv01 and srv02 give "(" & Quotes("\\srv01") & "," & Quotes("\\srv02") & ")".
		If Len(FinalValue) Then
			FinalValue = "(" & Microsoft.VisualBasic.Left(FinalValue, Len(FinalValue) - 1) & ")"
		End If
		BuildHostList = FinalValue
	End Function
	
	''' <summary>
	''' Rebuilds the summary grid columns: seven when accounts must be selected, six in folders
	''' mode, and none if neither flag is set. Setting ColumnCount to 0 first removes the old
	''' columns so the headers are rebuilt from scratch.
	''' </summary>
	Private Sub ConfigureSummaryColumns()
		With grdSummary
			.ColumnCount = 0
			.DefaultCellStyle.WrapMode = DataGridViewTriState.True
			If (AccountSelectionRequired = True) Then
				.ColumnCount = 7
				.Columns(0).HeaderText = "Report Name"
				.Columns(1).HeaderText = "User/Group" & vbCrLf & "Accounts"
				.Columns(2).HeaderText = "Shared Folders"
				.Columns(3).HeaderText = "Export As"
				.Columns(4).HeaderText = "Export Folder" & vbCrLf & "(Export Path\Task Name)"
				.Columns(5).HeaderText = "Printer"
				.Columns(6).HeaderText = "E-mail"
			ElseIf (_foldersMode = True) Then 
				.ColumnCount = 6
				.Columns(0).HeaderText = "Report Name"
				.Columns(1).HeaderText = "Shared Folders"
				.Columns(2).HeaderText = "Export As"
				.Columns(3).HeaderText = "Export Folder" & vbCrLf & "(Export Path\Task Name)"
				.Columns(4).HeaderText = "Printer"
				.Columns(5).HeaderText = "E-mail"
			End If
		End With
	End Sub
	
	''' <summary>
	''' Appends one summary row for report node TVNode, filling the export, printer and e-mail cells
	''' from _exportOptions only when each option is switched on.
	''' </summary>
	Private Sub AddSummaryRow(ByRef grdSummary As DataGridView, ByRef TVNode As TreeNode)
		Dim x As Short
		Dim strFilePath As String
		Dim fileColor As Single
		
		ConfigureSummaryColumns()
		x = 0
		' Joins export path and trimmed task name with exactly one backslash: "C:\Out" or
		' "C:\Out\" with "Weekly" both give "C:\Out\Weekly".
		If Microsoft.VisualBasic.Right(_exportOptions.ExportPath, 1) <> "\" Then
			strFilePath = _exportOptions.ExportPath & "\" & Trim(TxtTaskName.Text)
		Else
			strFilePath = _exportOptions.ExportPath & Trim(TxtTaskName.Text)
		End If
		fileColor = 0
		grdSummary.RowCount = grdSummary.RowCount + 1
		lblCaption.Height = 15
		lblCaption.Width = grdSummary.Columns(0).Width
		lblCaption.Text = TVNode.Text
		grdSummary.Rows(grdSummary.RowCount - 1).Cells(0).Value = TVNode.Text
		' Column 1 is the accounts column in account mode and the shared folders column in folders
		' mode; either way it shows blue underlined link text.
		grdSummary.Rows(grdSummary.RowCount - 1).Cells(1).Value = "Click here to view"
		grdSummary.Rows(grdSummary.RowCount - 1).Cells(1).Style.ForeColor = System.Drawing.Color.Blue
		grdSummary.Rows(grdSummary.RowCount - 1).Cells(1).Style.Font = New System.Drawing.Font(System.Windows.Forms.Control.DefaultFont, System.Drawing.FontStyle.Underline)
		If (AccountSelectionRequired = True) Then
			grdSummary.Rows(grdSummary.RowCount - 1).Cells(2).Value = "Click here to view"
			grdSummary.Rows(grdSummary.RowCount - 1).Cells(2).Style.ForeColor = System.Drawing.Color.Blue
			grdSummary.Rows(grdSummary.RowCount - 1).Cells(2).Style.Font = New System.Drawing.Font(System.Windows.Forms.Control.DefaultFont, System.Drawing.FontStyle.Underline)
			' x shifts later columns past the extra accounts column. With x=1, Export As, Export
			' Folder and Printer land in cells 3, 4 and 5; with x=0, in 2, 3 and 4.
			x = 1
		ElseIf (_foldersMode = True) Then 
			x = 0
		End If
		If _exportOptions.ExportReport = True Then
			lblCaption.Height = 15
			lblCaption.Width = grdSummary.Columns(3 + x).Width
			lblCaption.Text = strFilePath
			grdSummary.Rows(grdSummary.RowCount - 1).Cells(2 + x).Value = _exportOptions.ExportFormat
			grdSummary.Rows(grdSummary.RowCount - 1).Cells(3 + x).Value = strFilePath
		End If
		If _exportOptions.PrintReport = True Then
			lblCaption.Height = 15
			lblCaption.Width = grdSummary.Columns(4 + x).Width
			lblCaption.Text = _exportOptions.PrinterName
			grdSummary.Rows(grdSummary.RowCount - 1).Cells(4 + x).Value = _exportOptions.PrinterName
		End If
		' E-mail is always the last column, so its index is chosen directly: 6 with accounts, 5
		' otherwise.
		If _exportOptions.EmailReport = True Then
			lblCaption.Height = 15
			lblCaption.Width = grdSummary.Columns(4).Width
			If (AccountSelectionRequired = True) Then
				grdSummary.Rows(grdSummary.RowCount - 1).Cells(6).Value = _exportOptions.SentAddress
			Else
				grdSummary.Rows(grdSummary.RowCount - 1).Cells(5).Value = _exportOptions.SentAddress
			End If
		End If
		' The Tag holds the node name with "Report" removed, so a node named "Report12" gets Tag
		' "12".
		grdSummary.Rows(grdSummary.RowCount - 1).Tag = Replace(TVNode.Name, "Report", "")
	End Sub
	
	''' <summary>
	''' Replaces the saved shared folders of schedule p_SchedName in tblSharedFoldersList with the
	''' items of TempListView, tagging each row with task name p_uniqueName. On Error Resume Next
	''' lets a failing statement be skipped rather than stop the loop.
	''' </summary>
	Private Sub SaveSharedFolders(ByRef TempListView As ListView, ByRef p_SchedName As String, ByRef p_uniqueName As String, ByRef p_DicList As Collection, ByRef Dbname As String, ByVal tblResName As String)
		On Error Resume Next
		Dim CnStatus As Boolean
		Dim i As Short
		Dim rsTopItem As SharedFolderInfo
		Dim cn As Object = Nothing
		Dim status As Boolean = False
		Dim rs As Object = Nothing
		Dim ServerNameDetails As String = String.Empty
		Dim DomainFolderDetails As String = String.Empty
		Dim IncludeSubFolders As Boolean
		Dim FolderLevel As Short
		Dim strDomainName As String = String.Empty
		
		CnStatus = False
		'UPGRADE_WARNING: Impossible de résoudre la propriété par défaut des objets TempListView.ListItem.Count. Cliquez ici pour en savoir plus : 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		If TempListView Is Nothing Then Exit Sub
		
		' Exits before the delete, so a missing or empty list leaves previously saved rows
		' untouched.
		If TempListView.Items.Count = 0 Then Exit Sub
		If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
			cn = CreateObject("ADODB.Connection")
			' Old rows for this ReportID are deleted before the connection used for inserting is
			' opened.
			DomainTreeBuilder.Zap("tblSharedFoldersList", Dbname, "[ReportID] = " & mGlob.Quotes(p_SchedName))
			CnStatus = mGlob.OpenConnection(cn, Dbname)
		ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
			DomainTreeBuilder.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & tblResName & "tblSharedFoldersList]", Dbname, "[ReportID] = " & mGlob.Quotes(p_SchedName))
			CnStatus = mGlob.OpenDBConnectionEx(cn, Dbname)
		End If
		If CnStatus Then
			If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
				rs = CreateObject("ADODB.Recordset")
				' The condition 1=2 returns no rows; it only opens the table's structure so AddNew
				' can append to it.
				status = mGlob.OpenRecordSet(rs, "Select * from [tblSharedFoldersList] where 1=2", cn, 0, 3)
			ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
				status = mGlob.OpenRecordsetEx(cn, rs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & tblResName & "tblSharedFoldersList] where 1=2")
			End If
			If status = True Then
				For i = 0 To TempListView.Items.Count - 1
					ServerNameDetails = TempListView.Items.Item(i).Text
					' Item text is a UNC folder path, and the server name sits between the leading
					' "\\" and the next backslash. For "\\srv01\docs", InStr from 3 finds 8, so
					' Mid takes 5 characters from position 3: "srv01".
					DomainFolderDetails = Mid(ServerNameDetails, 3, InStr(3, ServerNameDetails, "\") - 3)
					' The item's Tag is stored as the domain name. DicFolderList is keyed by the
					' lowercased path and supplies the subfolder flag and level.
					strDomainName = CType(TempListView.Items.Item(i).Tag, String)
					rsTopItem = CType(p_DicList.Item(LCase(ServerNameDetails)), SharedFolderInfo)
					IncludeSubFolders = rsTopItem.IncludeSubFolders
					FolderLevel = rsTopItem.SubFolderLevel
					'UPGRADE_WARNING: Impossible de résoudre la propriété par défaut des objets rs.Fields(). Cliquez ici pour en savoir plus : 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					rs.AddNew()
					rs.Fields("TaskName").Value = p_uniqueName
					rs.Fields("ReportID").Value = p_SchedName
					rs.Fields("ServerName").Value = DomainFolderDetails
					rs.Fields("Folder Path").Value = ServerNameDetails
					rs.Fields("Folder Level").Value = FolderLevel
					rs.Fields("Include subFolders").Value = IncludeSubFolders
					rs.Fields("DomainName").Value = strDomainName
					rs.Update()
				Next 
				If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
					ARKWECommon.mGlob.CloseRecordset(rs)
				Else
					mGlob.CloseRecordsetEx(rs)
				End If
			End If
			If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
				ARKWECommon.mGlob.CloseConnection(cn)
			Else
				mGlob.CloseDBConnectionEx(cn)
			End If
		End If
	End Sub
	
	''' <summary>
	''' Double-clicking the folder list reuses the Edit Folder Settings button handler, but only
	''' when the list has items.
	''' </summary>
	Private Sub HandleEditFolderSettingsClick(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles lvwFolders.DoubleClick
		'UPGRADE_WARNING: Impossible de résoudre la propriété par défaut des objets lvwFolders.ListItems.Count. Cliquez ici pour en savoir plus : 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		If lvwFolders.Items.Count > 0 Then
			Call OnEditFolderSettingsClick(cmdEditFolderSettings, New System.EventArgs())
		End If
	End Sub
	
End Class
End Namespace
