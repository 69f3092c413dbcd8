' Shared helpers for the management UI: fill a WPF ListView grid from a SQL query, build the
' current tab key, save per-domain scan options and per-report host input settings, load saved
' profiles into a combo box, and fill a domain tree with computers. The save helpers pick their
' table name and connection from ADConnectionManager.BackEndDatabase: 0 uses ADODB COM objects and
' the DbName paths, other values use the Ex helpers and SQL table names. Each save deletes the
' matching rows and then adds one row through an empty recordset. SaveReportHostInputOption clears
' old settings and then calls SetReportHostInputOption only when the option is 1. Errors go to
' WriteToLog and execution resumes rather than rethrowing.
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.Compatibility
Imports Hyper_V_Suite_Common

Partial Public Module mGlob

	''' <summary>
	''' Runs AStr_Query on the database named by ADConnectionManager.GetSQLDBName() and builds one
	''' GridViewColumn per result column, bound to the rows of a DataView. If blnClearGrid is False,
	''' the new columns are appended after any columns already in objGrd.
	''' </summary>
	Public Sub FillDGridSQLEX(ByRef objListView As System.Windows.Controls.ListView, ByRef objGrd As System.Windows.Controls.GridView, ByRef AStr_Query As String, ByRef AStr_DbFullPath As String, Optional ByRef AStr_GrdHeader As String = "", Optional ByRef blnMergeCol2 As Boolean = False, Optional ByRef blnClearGrid As Boolean = True, Optional ByVal FrmVmSetting As Boolean = False)
		' For any error, the handler logs it and resumes at the statement after the one that
		' failed, so a failed Fill still continues into the column building and cleanup.
		On Error GoTo PROC_ERR
		Dim objcn As SqlConnection
		Dim adp As SqlDataAdapter
		Dim strGrdCaption As String
		Dim objDs As DataSet
		objcn = Nothing
		objDs = Nothing
		adp = Nothing
		strGrdCaption = String.Empty
		Dim objRec As Object
		objRec = Nothing
		Dim objCompArr As New Object
		Dim strParam() As String = Nothing
		' If the connection does not open, the grid is left untouched, but the close and dispose
		' steps below still run.
		If OpenSQLConnection(objcn, ADConnectionManager.GetSQLDBName()) Then

			adp = New SqlDataAdapter(AStr_Query, objcn)
			objDs = New DataSet()
			' The table is named "ResultTable", and the row count, column loop and ItemsSource
			' below all look it up by that name.
			adp.Fill(objDs, "ResultTable")
			'create column header
			If blnClearGrid Then
				objGrd.Columns.Clear()
				objListView.ItemsSource = Nothing
			End If

			' An empty result builds no columns. If blnClearGrid was True, the grid is left blank
			' with ItemsSource set to Nothing.
			If objDs.Tables("ResultTable").Rows.Count > 0 Then
				Dim objDataGridTextBoxColumn As System.Windows.Controls.GridViewColumn
				Dim objdataColumn As DataColumn
				For Each objdataColumn In objDs.Tables("ResultTable").Columns
					objDataGridTextBoxColumn = New System.Windows.Controls.GridViewColumn()
					objDataGridTextBoxColumn.Header = objdataColumn.Caption
					' Only the VM settings form gets a fixed width of 100; other grids keep the
					' default column width.
					If FrmVmSetting Then
						objDataGridTextBoxColumn.Width = 100
					End If
					' The binding path indexes the row by the column caption. DataColumn.Caption
					' defaults to the column name, which the DataRowView indexer takes.
					objDataGridTextBoxColumn.DisplayMemberBinding = New System.Windows.Data.Binding("[" & objdataColumn.Caption & "]")
					objGrd.Columns.Add(objDataGridTextBoxColumn)

				Next

				' DefaultView yields DataRowView items, and the "[caption]" bindings above index
				' into them.
				objListView.ItemsSource = objDs.Tables("ResultTable").DefaultView


			End If
			adp = Nothing
			CloseSQLConnection(objcn, True)
			LockWindowUpdate(False)
		End If
		' This is reached on both branches, so the cleanup also runs when OpenSQLConnection
		' returns False.
		CloseSQLConnection(objcn, True)
		If Not adp Is Nothing Then
			adp.Dispose()
			adp = Nothing
		End If
		If Not objDs Is Nothing Then
			objDs.Dispose()
			objDs = Nothing
		End If
		If Not strParam Is Nothing Then
			strParam = Nothing
		End If
		Exit Sub
' The handler logs under the name "FillDGridSQL". Error 3265 then resumes at once; any other error
' is logged a second time before resuming.
PROC_ERR:
		WriteToLog(Err.Number, Err.Description, "mGlob", "FillDGridSQL")
		LockWindowUpdate(IntPtr.Zero)
		If Err.Number <> 0 Then
			If Err.Number = 3265 Then
				Resume Next
			End If
			WriteToLog(Err.Number, Err.Description, "SELLETOHyperV-mMain", "FillGridSQL")
			Resume Next
		End If
		LockWindowUpdate(False)
		If Not adp Is Nothing Then
			adp.Dispose()
			adp = Nothing
		End If
		If Not objDs Is Nothing Then
			objDs.Dispose()
			objDs = Nothing
		End If
		CloseSQLConnection(objcn, True)
	End Sub
	''' <summary>
	''' Builds GObj_DataHandler.GStr_Tab from the resource and the form's trimmed
	''' ResourceCategoryName. For example, "Disk" and " Volumes " give "Disk-Volumes", while
	''' "Memory" with category "Memory" gives "Summary". AFrm is late-bound, so a form without
	''' ResourceCategoryName fails at run time.
	''' </summary>
	Public Sub SetTabSel(ByRef AFrm As Object, ByVal AStr_Resource As String, Optional ByRef ABForced As Boolean = False)
		Dim objfrm As Object
		objfrm = AFrm
		' A Nothing category leaves GStr_Tab unchanged and skips SetCaption.
		If objfrm.ResourceCategoryName Is Nothing Then
			Exit Sub
		End If
		GObj_DataHandler.GStr_Tab = AStr_Resource & "-" & Trim(objfrm.ResourceCategoryName)
		If AStr_Resource = "Memory" Then
			If Trim(objfrm.ResourceCategoryName) = "Memory" Then
				GObj_DataHandler.GStr_Tab = "Summary"
			End If
		End If
		SetCaption(AFrm, ABForced)

		objfrm = Nothing
	End Sub
	Public Sub SetCaption(ByRef AFrm As Object, Optional ByRef ABForced As Boolean = False)
	End Sub

	''' <summary>
	''' Replaces the scan option row for strDomainName. The optional report and task names narrow
	''' the delete and are also written to the new row.
	''' </summary>
	Public Sub SetDomainScanOption(ByRef strDomainName As String, ByRef iScanOption As Int16, Optional ByVal strReport As String = "", Optional ByVal strTaskName As String = "", Optional ByVal blnFromSchedule As Boolean = False)
		On Error GoTo ProcERR
		Dim blnConn As Boolean
		Dim objConn As Object
		Dim objRec As Object
		objConn = Nothing
		objRec = Nothing
		blnConn = False
		Dim blnIn As Boolean
		Dim blnOpen As Boolean
		blnOpen = False
		Dim strSql As String
		Dim strCon As String
		Dim strValue As String = String.Empty
		Dim strDbName As String
		' Both blnFromSchedule branches assign the same values, so only BackEndDatabase affects
		' the table name and connection.
		If ADConnectionManager.BackEndDatabase = 0 Then
			If blnFromSchedule Then
				strDbName = "tblDomainScanOption"
				strCon = GObj_DataHandler.DbName("Schedule")
			Else
				strDbName = "tblDomainScanOption"
				strCon = GObj_DataHandler.DbName("Schedule")
			End If
		Else
			If blnFromSchedule Then
				strValue = GObj_DataHandler.GetTableResName("Schedule")
				strDbName = "[" & ADConnectionManager.GetSQLTablesName() & strValue & "tblDomainScanOption]"
				strCon = GObj_DataHandler.SingleSQLDbName("Schedule")
			Else
				strValue = GObj_DataHandler.GetTableResName("Schedule")
				strDbName = "[" & ADConnectionManager.GetSQLTablesName() & strValue & "tblDomainScanOption]"
				strCon = GObj_DataHandler.SingleSQLDbName("Schedule")
			End If
		End If
		' With empty strReport and strTaskName, the delete matches every row for the domain.
		strSql = "Delete from " & strDbName & " where DomainName = " & Quotes(strDomainName)

		If Not ISEmpty(strReport) Then
			strSql = strSql & " And [Report Name] = " & Quotes(strReport)
		End If
		If Not ISEmpty(strTaskName) Then
			strSql = strSql & " And [TaskName] = " & Quotes(strTaskName)
		End If
		If ADConnectionManager.BackEndDatabase = 0 Then
			objConn = CreateObject("ADODB.Connection")
			blnConn = OpenConnection(objConn, strCon)
			If blnConn Then
				objRec = CreateObject("ADODB.Recordset")
				' "where 1=2" returns no rows, only the table's columns, so the recordset serves
				' purely as a target for AddNew.
				blnOpen = OpenRecordSet(objRec, "Select * from " & strDbName & " where 1=2", objConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
			End If
		Else
			blnConn = OpenDBConnectionEx(objConn, strCon)
			If blnConn Then
				blnOpen = OpenRecordsetEx(objConn, objRec, "Select * from " & strDbName & " where 1=2")
			End If
		End If
		If blnConn Then
			' The delete runs only when the recordset opened, so the old row is kept otherwise.
			If blnOpen Then
				' Deleting before AddNew keeps a single row per domain/report/task combination
				' after each call.
				objConn.Execute(strSql, , adExecuteNoRecords)
				objRec.AddNew()
				objRec("DomainName") = strDomainName
				objRec("Scan Option") = iScanOption
				If Not ISEmpty(strReport) Then
					objRec("Report Name") = strReport
				End If
				If Not ISEmpty(strTaskName) Then
					objRec("TaskName") = strTaskName
				End If
				objRec.Update()
				If ADConnectionManager.BackEndDatabase = 0 Then
					CloseRecordset(objRec, True)
				Else
					CloseRecordsetEx(objRec)
				End If
			End If
			If ADConnectionManager.BackEndDatabase = 0 Then
				CloseConnection(objConn)
			Else
				CloseDBConnectionEx(objConn)
			End If
		End If
' This is reached after normal completion and, through Resume ProcEnd, after an error, so objects
' left open by a failure get closed here.
ProcEnd:
		CloseRecordset(objRec, True)
		CloseConnection(objConn)
		Exit Sub
ProcERR:
		WriteToLog(Err.Number, Err.Description, "mGlob", "SetDomainScanOption")
		Resume ProcEnd
	End Sub
	''' <summary>
	''' Shows a fixed informational tip on Control telling the user where Scan Profiles are managed.
	''' </summary>
	Public Sub ShowTipForComputerProfile(ByVal infotip As ToolTip, ByRef Control As IWin32Window, ByRef cbo As ComboBox)
		ShowTip(infotip, "To create/edit/delete a Scan Profile, click Scan Profiles Manager in the Configuration tab.", Control, "Pelvera HyperV Management Suite", ToolTipIcon.Info)
	End Sub

	''' <summary>
	''' Clears the saved host input settings for a report. A new row is written only when
	''' ReportHostInputOption is 1; any other option leaves the report with no saved row.
	''' </summary>
	Public Sub SaveReportHostInputOption(ByRef strReportName As String, ByRef strTaskName As String, ByRef blnFromSchedule As Boolean, ByRef ReportHostInputOption As ReportHostInputOptionEnum, ByRef strProfileName As String, ByRef ScanProfileType As ScanProfileTypeEnum)
		Dim strSql As String
		Dim strDbName As String

		Dim strTable As String = String.Empty
		If ADConnectionManager.BackEndDatabase = 0 Then
			If blnFromSchedule Then
				strDbName = GObj_DataHandler.DbName("Schedule")
			Else
				strDbName = GObj_DataHandler.DbName("Schedule")
			End If
		Else
			If blnFromSchedule Then
				strTable = GObj_DataHandler.GetTableResName("Schedule")
				strDbName = GObj_DataHandler.SingleSQLDbName("Schedule")
			Else
				strTable = GObj_DataHandler.GetTableResName("Schedule")
				strDbName = GObj_DataHandler.SingleSQLDbName("Schedule")
			End If
		End If
		' For BackEndDatabase 0, strTable stays empty, so the name is just the SQL tables prefix
		' plus "tblReportHostInputSettings" in brackets.
		Dim strTableName As String = "[" & ADConnectionManager.GetSQLTablesName() & strTable & "tblReportHostInputSettings]"

		'Delete Old one as we Don't need to have all the option details present in DB
		strSql = "[Report Name] = " & Quotes(strReportName)

		If blnFromSchedule Then
			If Not ISEmpty(strTaskName) Then
				strSql = strSql & " And [TaskName] = " & Quotes(strTaskName)
			End If
		Else
			strSql = strSql & " AND [TaskName] IS NULL"
		End If

		If ADConnectionManager.BackEndDatabase = 0 Then
			' Zap and ZapSQLTable take only the condition, not a full DELETE statement. With
			' blnFromSchedule set and an empty task, the condition matches every row for the
			' report.
			Zap(strTableName, strDbName, strSql)
		Else
			ZapSQLTable(strTableName, strDbName, strSql)
		End If

		'Save user current option
		If ReportHostInputOption = 1 Then
			' SetReportHostInputOption repeats an equivalent delete before inserting, so calling
			' it directly also replaces rows.
			SetReportHostInputOption(strReportName, strTaskName, blnFromSchedule, ReportHostInputOption, strProfileName, ScanProfileType)
		End If

	End Sub

	''' <summary>
	''' Deletes and re-adds the host input row for a report and task, storing the option, the
	''' profile name and the profile type.
	''' </summary>
	Public Sub SetReportHostInputOption(ByVal strReportName As String, ByVal strTaskName As String, ByVal blnFromSchedule As Boolean, ByVal HostInputOption As ReportHostInputOptionEnum, ByVal strProfileName As String, ByVal ProfileType As ScanProfileTypeEnum)
		On Error GoTo ProcERR
		Dim blnConn As Boolean
		Dim objConn As Object
		Dim objRec As Object
		objConn = Nothing
		objRec = Nothing
		blnConn = False
		Dim blnIn As Boolean
		Dim blnOpen As Boolean
		blnOpen = False
		Dim strSql As String
		Dim strCon As String
		Dim strDbName As String
		Dim strTable As String = String.Empty
		If ADConnectionManager.BackEndDatabase = 0 Then
			If blnFromSchedule Then
				strCon = GObj_DataHandler.DbName("Schedule")
			Else
				strCon = GObj_DataHandler.DbName("Schedule")
			End If
		Else
			If blnFromSchedule Then
				strCon = GObj_DataHandler.SingleSQLDbName("Schedule")
				strTable = GObj_DataHandler.GetTableResName("Schedule")
			Else
				strCon = GObj_DataHandler.SingleSQLDbName("Schedule")
				strTable = GObj_DataHandler.GetTableResName("Schedule")
			End If
		End If
		strDbName = "[" & ADConnectionManager.GetSQLTablesName() & strTable & "tblReportHostInputSettings]"
		' From a schedule with an empty strTaskName this removes every row for the report. Outside
		' a schedule it removes only rows whose TaskName is NULL.
		strSql = "Delete from " & strDbName & " WHERE [Report Name] = " & Quotes(strReportName)

		If Not ISEmpty(strTaskName) Then
			strSql = strSql & " And [TaskName] = " & Quotes(strTaskName)
		ElseIf Not blnFromSchedule Then
			strSql = strSql & " AND [TaskName] IS NULL"
		End If
		If ADConnectionManager.BackEndDatabase = 0 Then
			objConn = CreateObject("ADODB.Connection")
			blnConn = OpenConnection(objConn, strCon)
			If blnConn Then
				objRec = CreateObject("ADODB.Recordset")
				blnOpen = OpenRecordSet(objRec, "SELECT * FROM " & strDbName & " WHERE 1=2", objConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
			End If
		Else
			blnConn = OpenDBConnectionEx(objConn, strCon)
			If blnConn Then
				blnOpen = OpenRecordsetEx(objConn, objRec, "SELECT * FROM " & strDbName & " WHERE 1=2")
			End If
		End If
		If blnConn Then
			' Unlike SetDomainScanOption, the delete runs as soon as the connection opens. If the
			' recordset failed to open, the old row is removed and no new one is added.
			objConn.Execute(strSql, , adExecuteNoRecords)
			If blnOpen Then
				objRec.AddNew()
				objRec("Report Name") = strReportName
				objRec("Host Input Option") = HostInputOption
				' With an empty task name, TaskName is left unassigned on the new row.
				If Not ISEmpty(strTaskName) Then
					objRec("TaskName") = strTaskName
				End If
				objRec("Profile Name") = strProfileName
				objRec("Profile Type") = ProfileType
				objRec.Update()

				If ADConnectionManager.BackEndDatabase = 0 Then
					CloseRecordset(objRec, True)
				Else
					CloseRecordsetEx(objRec)
				End If
			End If
			If ADConnectionManager.BackEndDatabase = 0 Then
				CloseConnection(objConn)
			Else
				CloseDBConnectionEx(objConn)
			End If
		End If
' Cleanup here uses the close helpers that match the backend that opened the objects.
ProcEnd:
		If ADConnectionManager.BackEndDatabase = 0 Then
			CloseRecordset(objRec, True)
		Else
			CloseRecordsetEx(objRec)
		End If
		If ADConnectionManager.BackEndDatabase = 0 Then
			CloseConnection(objConn)
		Else
			CloseDBConnectionEx(objConn)
		End If
		Exit Sub
ProcERR:
		WriteToLog(Err.Number, Err.Description, "mGlob", "SetReportHostInputOption")
		Resume ProcEnd
	End Sub
	''' <summary>
	''' Fills objComboBox with a placeholder followed by the names returned by GetSavedProfiles, and
	''' selects the placeholder.
	''' </summary>
	Public Sub LoadSavedProfiles(ByRef objComboBox As ComboBox)
		On Error GoTo ProcERR

		Dim intInsRow As Integer
		Dim sProfiles As Object
		Dim intProfileCount As Int16

		System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

		objComboBox.Items.Clear()

		' The placeholder stands first, so index 0 marks "no profile chosen".
		objComboBox.Items.Add("--Select a Profile--")

		sProfiles = Nothing

		If GetSavedProfiles(sProfiles) Then
			' sProfiles is indexed from 0 to UBound, so three profiles land at combo indices 1 to
			' 3, after the placeholder.
			For intProfileCount = 0 To UBound(sProfiles)
				intInsRow = objComboBox.Items.Add(sProfiles(intProfileCount))
			Next intProfileCount
		End If
' This is also reached after an error, so the selection reset and the cursor restore always run.
ProcEnd:
		If objComboBox.Items.Count > 0 Then
			objComboBox.SelectedIndex = 0
		End If
		If Not IsNothing(sProfiles) Then
			sProfiles = Nothing
		End If
		System.Windows.Forms.Cursor.Current = Cursors.Default
		Exit Sub
ProcERR:
		WriteToLog(Err.Number, Err.Description, "SELLETOHyperV-mMain", "LoadSavedProfiles")
		Resume ProcEnd
	End Sub
	''' <summary>
	''' Fills the tree under ANodeDomain according to ADConnectionManager.EnumerationMode. Mode 0
	''' enumerates directly; mode 1 loads binding credentials, enumerates and adds nodes; any other
	''' mode only adds nodes. Drawing is suspended and Processing is True for the duration.
	''' </summary>
	Public Sub FillTreeWithComputers(ByRef ATTreeView As TreeView, ByRef ANodeDomain As TreeNode, ByRef imgList As ImageList, Optional ByRef ABWithSelectedPicture As Boolean = True, Optional ByRef AStr_SelPict As String = "greencomputer", Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True)
		' ATTreeView     : treeview where node to be added
		' ANodeDomain: originating domain node
		System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
		ATTreeView.ImageList = imgList
		ATTreeView.Refresh()
		' LockWindowUpdate with the form handle stops repainting while nodes are added;
		' LockWindowUpdate(False) at the end releases it.
		LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)
		Processing = True
		If ADConnectionManager.EnumerationMode = 0 Then
			GetComputersInDomain(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
        ElseIf ADConnectionManager.EnumerationMode = 1 Then 'This is called when the treeview is getting expanded so need to find filter enumne criteria
            Dim strDomainName As String
            strDomainName = String.Empty
            ' The domain node's text is used only when the tree has a root node. Otherwise the
            ' caller's AStr_DomainName is used.
            If ABWithRoot And Not ANodeDomain Is Nothing Then
                strDomainName = ANodeDomain.Text
            Else
                strDomainName = AStr_DomainName
            End If

			Dim strDbName As String = String.Empty
			If ADConnectionManager.BackEndDatabase = 1 Then
				' For the SQL backend, "MainDB" becomes part of the tblADServers table name below;
				' for backend 0 it stays empty.
				strDbName = "MainDB"
			End If

			Dim blnLocal As Boolean
			blnLocal = False

			If ADConnectionManager.GetBindingOptions(strDomainName, blnLocal, Nothing) Then
				' The credentials are cleared first and then passed ByRef. VB copies property
				' arguments back after the call, so whatever GetBindingCredentials sets ends up on
				' ADConnectionManager.
				ADConnectionManager.ServerEnumUserName = String.Empty
				ADConnectionManager.ServerEnumPassword = String.Empty

				Dim blnIsLocalBinding As Boolean = False

				blnIsLocalBinding = False
				ADConnectionManager.GetBindingCredentials(strDomainName, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, blnIsLocalBinding)

				ADConnectionManager.IsLocalBinding = blnIsLocalBinding

				ADConnectionManager.ShowStatusEnumeration1("enumerate", ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, ADConnectionManager.IsLocalBinding, ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
				AddNodes(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)

			Else

				If ADConnectionManager.BackEndDatabase = 0 Then
					' Without binding options, cached servers for the domain are deleted before
					' AddNodes. The tree then shows what remains for that domain, or the error
					' node.
					Zap("tblADServers", CurrentPath("HyperVMain.lst", True), "DomainName=" & Quotes(strDomainName))
				Else
					ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & strDbName & "tblADServers]", ADConnectionManager.GetSQLDBName(), "DomainName=" & Quotes(strDomainName))
				End If

				AddNodes(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
				' When AddNodes marks the domain as "domainerror", its first child is relabelled
				' as the placeholder "No Servers/Workstations found" with the error icon.
				If Not ANodeDomain Is Nothing AndAlso ANodeDomain.ImageKey = "domainerror" Then
					ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
					ANodeDomain.ImageKey = "domainerror"
					ANodeDomain.FirstNode.ImageKey = "computererror"
					ANodeDomain.FirstNode.SelectedImageKey = "computererror"
				End If

			End If
		Else
			AddNodes(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
			If ANodeDomain.ImageKey = "domainerror" Then
				ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
				ANodeDomain.ImageKey = "domainerror"
				ANodeDomain.FirstNode.ImageKey = "computererror"
				ANodeDomain.FirstNode.SelectedImageKey = "computererror"
			End If
		End If
		' The form is re-enabled here, and Processing and the window lock are released only on
		' this normal path.
		ATTreeView.FindForm.Enabled = True
		Processing = False
		LockWindowUpdate(False)
		System.Windows.Forms.Cursor.Current = Cursors.Default
	End Sub

End Module
