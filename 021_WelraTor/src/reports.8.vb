' Collects shared-folder or shared-file permissions for one report. It can first clear the
' report's tables and status rows. It then reads each selected object's options and stored
' collection status and builds parallel arrays of objects, trustee flags, options and tab folder
' names. The object type and report ID decide whether those arrays go to the built-in collector or
' to a late-bound permission component. A status row is then written for the collected objects,
' keyed by object, trustee flag, option and scan value. iArchiveSizeFlag separates an interactive
' run, with prompts and dialog controls, from an unattended one.
Option Strict Off
Option Explicit On

Partial Public Class Reports
	
	''' <summary>
	''' strAppName is the report ID that picks both the rows cleared and the collector used.
	''' iArchiveSizeFlag above zero allows the cancel prompt. bIsTrusteeSelected asks for the
	''' report's tables to be emptied first. Blank entries in arrObjects are skipped at every stage.
	''' </summary>
	Private Sub CollectSharedFolderPermissions(ByRef strAppName As String, ByRef iArchiveSizeFlag As Integer, ByRef bIsTrusteeSelected As Boolean, ByRef poeObjectType As ObjectTypeEnum, Optional ByRef arrObjects As Object = Nothing, Optional ByRef strReportStatus As String = Nothing)
		' Any runtime error here, or in CreatePermissionReport, which has no handler of its own,
		' is logged by the handler below, which then resumes at ExitTheProc, so the caller never
		' sees the error.
		On Error GoTo ErrorHandler
		
		Dim bScanValue As Boolean
		Dim bTrusteeFlag As Boolean
		Dim msgResult As System.Windows.Forms.DialogResult
		Dim intFolderOption As Short
		Dim objPermissionReport As Object
		Dim strCollectStatus As String
		Dim colTabName As System.Collections.Generic.List(Of String)
		Dim intLoop As Short
		Dim intIndex As Short
		Dim intOption As Short
		Dim iCount As Short
		Dim intCount As Short
		Dim objBuiltinReport As IxtaVik.BuiltinReports
		Dim objCurrentFolder As Object
		Dim objReportData As Object
		Dim objIniData As Object
		Dim strTabairlFolder As String
		Dim strTempBook As String
		Dim strBook As String
		Dim strStatus As String
		Dim arrTabNames() As String
		Dim arrTempTrustees() As Object
		Dim arrTempObjects() As Object
		Dim arrTempTabName() As Object
		Dim arrTempOptions() As Object
		
		arrTempObjects = Nothing
		arrTempTrustees = Nothing
		arrTempOptions = Nothing
		strCollectStatus = ""
		strTabairlFolder = ""
		arrTempTabName = Nothing
		colTabName = Nothing
		strStatus = Nothing
		objCurrentFolder = Nothing
		objReportData = Nothing
		objIniData = Nothing
		
		With _dataHandler
			strTempBook = .DbName("Enumerator")
			' When trustees are selected, every table in Tables is emptied and the report's
			' tblStatus rows are deleted, repeated once per non-blank object. If every object is
			' blank, nothing is cleared.
			If bIsTrusteeSelected Then
				' BackEndDatabase 0 works on the DbName database. Any other value works on the SQL
				' database, where tblStatus is named with the GetSQLTablesName prefix and the
				' table time stamp.
				If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
					If Not IsNothing(arrObjects) And IsArray(arrObjects) Then
						For intLoop = 0 To UBound(arrObjects)
							If Trim(arrObjects(intLoop)) <> "" Then
								For intCount = 0 To UBound(Tables)
									Call Utilities.DatabaseHelpers.Zap(Tables(intCount), .DbName("."), "")
									Call Utilities.DatabaseHelpers.Zap("tblStatus", .DbName("."), "ReportName = " & Utilities.DatabaseHelpers.Quotes(strAppName))
								Next 
							End If
						Next intLoop
					End If
				Else
					If Not IsNothing(arrObjects) And IsArray(arrObjects) Then
						For intLoop = 0 To UBound(arrObjects)
							If Trim(arrObjects(intLoop)) <> "" Then
								For intCount = 0 To UBound(Tables)
									Call Utilities.DatabaseHelpers.ZapSQLTable(Tables(intCount), SELLETOCommon.ADConnectionManager.GetSQLDBName(), "")
									Call Utilities.DatabaseHelpers.ZapSQLTable("[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblStatus]", SELLETOCommon.ADConnectionManager.GetSQLDBName(), "ReportName = " & Utilities.DatabaseHelpers.Quotes(strAppName))
								Next 
							End If
						Next 
					End If
				End If
			End If
			iCount = 0
			intOption = 0
			
			If Not IsNothing(arrObjects) And IsArray(arrObjects) Then
				' bScanValue gets a value only through this call, if at all, so every object key
				' below shares it. IIf evaluates both DbName and SingleSQLDbName whatever the
				' backend is.
				Call LoadFolderPermissionOptions((IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName("."))), strAppName, bScanValue, False, IncludeMembership, IncludeSID, True)
				For intLoop = 0 To UBound(arrObjects)
					If colTabName Is Nothing Then
						colTabName = New System.Collections.Generic.List(Of String)
					End If
					If Trim(arrObjects(intLoop)) <> "" Then
						Call GetFolderOptionsForSharedFolder(arrObjects(intLoop), (IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName("."))), strAppName, bTrusteeFlag, intFolderOption, strTabairlFolder)
						' The status key joins the object, trustee flag, folder option and scan
						' value with "|", for example "Docs|True|2|False". The status loop at the
						' end rebuilds the same key so the row it writes matches this lookup.
						strBook = arrObjects(intLoop) & "|" & bTrusteeFlag & "|" & intFolderOption & "|" & bScanValue
						Call Utilities.DatabaseHelpers.GetBuiltinReportStatus(strBook, strAppName, (IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName("."))), strCollectStatus, _dataHandler.Gstr_TableTimeStamp)
						' msgResult is only asked in an interactive run when the stored status is "C"
						' (cancelled), and is reset for every other object.
						If strCollectStatus = "C" And iArchiveSizeFlag > 0 Then
							msgResult = System.Windows.Forms.MessageBox.Show("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", "SELLETO", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question)
						Else
							msgResult = System.Windows.Forms.DialogResult.None
						End If
						' In an interactive run, Yes queues the object for a fresh collection and No
						' skips only this object. An object not asked about is queued.
						If msgResult = System.Windows.Forms.DialogResult.Yes And iArchiveSizeFlag > 0 Then
							' ReDim Preserve to iCount gives iCount+1 slots, so each array keeps
							' one empty slot at the end. After two objects, iCount is 2, indices 0
							' and 1 are filled and index 2 is empty.
							iCount = iCount + 1
							ReDim Preserve arrTempObjects(iCount)
							arrTempObjects(iCount - 1) = arrObjects(intLoop)
							ReDim Preserve arrTempTrustees(iCount)
							arrTempTrustees(iCount - 1) = bTrusteeFlag
							ReDim Preserve arrTempOptions(iCount)
							arrTempOptions(iCount - 1) = intFolderOption
							' A tab folder name is added only once, only when it is non-empty and
							' only when GetBindingOptions accepts it.
							If Not String.IsNullOrEmpty(strTabairlFolder) And Not colTabName.Contains(strTabairlFolder) Then
								If SELLETOCommon.ADConnectionManager.GetBindingOptions(strTabairlFolder, False, Nothing) Then
									colTabName.Add(strTabairlFolder)
								End If
							End If
							ReDim Preserve arrTempTabName(iCount)
							arrTempTabName(iCount - 1) = strTabairlFolder
						ElseIf msgResult = System.Windows.Forms.DialogResult.No And iArchiveSizeFlag > 0 Then
							' This object is not collected.
						Else
							' This branch takes unattended runs and every object whose status did
							' not prompt. Tab folder names are gathered here only in an
							' interactive run.
							iCount = iCount + 1
							ReDim Preserve arrTempObjects(iCount)
							arrTempObjects(iCount - 1) = arrObjects(intLoop)
							ReDim Preserve arrTempTrustees(iCount)
							arrTempTrustees(iCount - 1) = bTrusteeFlag
							ReDim Preserve arrTempOptions(iCount)
							arrTempOptions(iCount - 1) = intFolderOption
							ReDim Preserve arrTempTabName(iCount)
							arrTempTabName(iCount - 1) = strTabairlFolder
							If iArchiveSizeFlag > 0 Then
								If Not String.IsNullOrEmpty(strTabairlFolder) And Not colTabName.Contains(strTabairlFolder) Then
									If SELLETOCommon.ADConnectionManager.GetBindingOptions(strTabairlFolder, False, Nothing) Then
										colTabName.Add(strTabairlFolder)
									End If
								End If
							End If
							ReDim Preserve arrTempTabName(iCount)
							arrTempTabName(iCount - 1) = strTabairlFolder
						End If
					End If
				Next intLoop
				colTabName = Nothing
			End If
			' When nothing was queued, including a run where every prompt was answered No, no
			' collection runs and no status is written.
			If iCount > 0 Then
				' The first two table names become the collector's target tables, so Tables needs
				' at least two entries.
				arrTabNames = CType(Tables.Clone(), String())
				' Old security entries for the queued objects are removed before collecting. With
				' backend 0 they come from ARKBR.ark under the current path.
				Call RemoveReportSecurityEntries(strAppName, arrTempObjects, IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = 0, SELLETOCommon.mGlob.CurrentPath("ARKBR.ark", True), .SingleSQLDbName(".")))
				
				If poeObjectType = ObjectTypeEnum.ObjectTypeFolders Then
					' Report214, 224, 211 and 222 go to the built-in collector. Any other folder
					' report goes to the late-bound component.
					If strAppName <> "Report214" And strAppName <> "Report224" And strAppName <> "Report211" And strAppName <> "Report222" Then
						objPermissionReport = CreatePermissionReport(strAppName)
						objPermissionReport.GetFolderPermissions(arrTempObjects, arrTempTrustees, arrTempOptions, arrTabNames(0), arrTabNames(1), bScanValue)
					ElseIf strAppName = "Report214" Or strAppName = "Report224" Or strAppName = "Report211" Or strAppName = "Report222" Then
						objBuiltinReport = New IxtaVik.BuiltinReports
						objBuiltinReport.AppPath = Utilities.DatabaseHelpers.GStr_AppPath
						objBuiltinReport.ReportId = strAppName
						objBuiltinReport.ConnectionMGRObject = _connectionManager
						objBuiltinReport.ErrorLogFileName = _dataHandler.GStr_Path & "SELLETOErrorLog.Log"
						objBuiltinReport.MainWindowHandle = PermissionsReportFolderNameWindowHandle
						objBuiltinReport.TimeStampName = _dataHandler.Gstr_TableTimeStamp
						objBuiltinReport.IncludeMembership = IncludeMembership
						objBuiltinReport.IncludeSID = IncludeSID
						objBuiltinReport.ValidatorInfo = ValidatorInfo
						' A nonzero flag marks the run "Y" and hands over the dialog's text boxes
						' and cancel control. Zero marks it "N" and uses the PowerExport text
						' boxes instead.
						If iArchiveSizeFlag <> 0 Then
							objBuiltinReport.IsInteractive = "Y"
							objBuiltinReport.PermissionReportFolderTexboxORG = PermissionReportFolderTexbox
							objBuiltinReport.PermissionReportFolderProcessingTexboxORG = PermissionReportFolderProcessingTexbox
							objBuiltinReport.PermissionReportCancel = PermissionReportCancel
						Else
							objBuiltinReport.PermissionReportFolderProcessingTexboxORG_PowerExport = PermissionReportFolderProcessingTexbox_PowerExport
							objBuiltinReport.PermissionReportFolderTexboxORG_PowerExport = PermissionReportFolderTexbox_PowerExport
							objBuiltinReport.IsInteractive = "N"
						End If
						If strAppName = "Report214" Or strAppName = "Report224" Then
							objBuiltinReport.GetShareFolderPermissions(arrTempObjects, arrTempTrustees, arrTempOptions, arrTabNames(0), arrTabNames(1), bScanValue, arrTempTabName)
						ElseIf strAppName = "Report211" Or strAppName = "Report222" Then
							' Only the CollectPermissions route sets HideIdenticalPermissions and
							' reads ReportStatus. The other routes leave strStatus as Nothing, so
							' the loop below writes "D".
							HideIdenticalPermissions = bScanValue
							objBuiltinReport.mstrTabName = strAppName
							objBuiltinReport.CollectPermissions(arrTempObjects, arrTempTrustees, arrTempOptions, arrTabNames(0), arrTabNames(1), bScanValue, arrTempTabName)
							strStatus = objBuiltinReport.ReportStatus
						End If
					End If
				ElseIf poeObjectType = ObjectTypeEnum.ObjectTypeFiles Then
					' File reports follow the same split: 215, 225, 212 and 223 use the built-in
					' collector, and the rest use the component.
					If strAppName <> "Report215" And strAppName <> "Report225" And strAppName <> "Report212" And strAppName <> "Report223" Then
						objPermissionReport = CreatePermissionReport(strAppName)
						objPermissionReport.GetFilePermissions(arrTempObjects, arrTempTrustees, arrTempOptions, arrTabNames(0), arrTabNames(1), bScanValue)
					Else
						objBuiltinReport = New IxtaVik.BuiltinReports
						objBuiltinReport.AppPath = Utilities.DatabaseHelpers.GStr_AppPath
						objBuiltinReport.ReportId = strAppName
						objBuiltinReport.ConnectionMGRObject = _connectionManager
						objBuiltinReport.ErrorLogFileName = _dataHandler.GStr_Path & "SELLETOErrorLog.Log"
						objBuiltinReport.MainWindowHandle = PermissionsReportFolderNameWindowHandle
						objBuiltinReport.TimeStampName = _dataHandler.Gstr_TableTimeStamp
						objBuiltinReport.IncludeMembership = IncludeMembership
						objBuiltinReport.IncludeSID = IncludeSID
						objBuiltinReport.ValidatorInfo = ValidatorInfo
						If iArchiveSizeFlag <> 0 Then
							objBuiltinReport.IsInteractive = "Y"
							objBuiltinReport.PermissionReportFolderTexboxORG = PermissionReportFolderTexbox
							objBuiltinReport.PermissionReportFolderProcessingTexboxORG = PermissionReportFolderProcessingTexbox
							objBuiltinReport.PermissionReportCancel = PermissionReportCancel
						Else
							objBuiltinReport.IsInteractive = "N"
							objBuiltinReport.PermissionReportFolderProcessingTexboxORG_PowerExport = PermissionReportFolderProcessingTexbox_PowerExport
							objBuiltinReport.PermissionReportFolderTexboxORG_PowerExport = PermissionReportFolderTexbox_PowerExport
						End If
						If strAppName = "Report215" Or strAppName = "Report225" Then
							objBuiltinReport.GetShareFilePermissions(arrTempObjects, arrTempTrustees, arrTempOptions, arrTabNames(0), arrTabNames(1), bScanValue, arrTempTabName)
						ElseIf strAppName = "Report212" Or strAppName = "Report223" Then
							HideIdenticalPermissions = bScanValue
							objBuiltinReport.mstrTabName = strAppName
							objBuiltinReport.CollectPermissions(arrTempObjects, arrTempTrustees, arrTempOptions, arrTabNames(0), arrTabNames(1), bScanValue, arrTempTabName)
							strStatus = objBuiltinReport.ReportStatus
						End If
					End If
				End If
				If SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
					If Not (strAppName = "Report214" Or strAppName = "Report224" Or strAppName = "Report215" Or strAppName = "Report225") Then
						Call SELLETOCommon.mGlob.CloseRecordsetEx(objReportData)
						Call SELLETOCommon.mGlob.CloseRecordsetEx(objIniData)
						Call SELLETOCommon.mGlob.CloseDBConnectionEx(objCurrentFolder)
					End If
				End If
				' The loop also reaches the empty trailing slot, which the Trim test skips.
				For intIndex = 0 To UBound(arrTempObjects)
					If Trim(arrTempObjects(intIndex)) <> "" Then
						strBook = arrTempObjects(intIndex) & "|" & arrTempTrustees(intIndex) & "|" & arrTempOptions(intIndex) & "|" & bScanValue
						' When the collector reported "C", only the first non-blank object gets a
						' "C" row before the loop exits. The other objects get no new row.
						If strStatus = "C" Then
							Dim dtTimeStamp As DateTime = DateTime.Now()
							' The pattern gives a two-digit day, abbreviated month, four-digit
							' year and 12-hour time with AM/PM.
							Dim strformatForWeb As String = dtTimeStamp.ToString("dd MMM, yyyy hh:mm:ss tt")
							Call SetFolderPermissionReportStatus(strBook, strAppName, (IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName("."))), strStatus, CurrentWindowHandle, strformatForWeb)
							Exit For
						Else
							Dim dtTimeStamp As DateTime = DateTime.Now()
							Dim strformatForWeb As String = dtTimeStamp.ToString("dd MMM, yyyy hh:mm:ss tt")
							' Without a "C" from the collector, every queued object is marked "D".
							Call SetFolderPermissionReportStatus(strBook, strAppName, (IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName("."))), "D", CurrentWindowHandle, strformatForWeb)
						End If
					End If
				Next intIndex
			End If
		End With
ExitTheProc: 
		arrTempObjects = Nothing
		arrTempOptions = Nothing
		arrTempTrustees = Nothing
		arrTabNames = Nothing
		colTabName = Nothing
		strStatus = Nothing
		Exit Sub
ErrorHandler: 
		' The log context names the object type. Report213 folder errors get their own label, and
		' other types are not logged.
		If poeObjectType = ObjectTypeEnum.ObjectTypeFolders Then
			If strAppName = "Report213" Then
				Call SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Reports", "CollectSharedFolderPermissions - Folders-GetFolderPermissions(Builtin Report)")
			Else
				Call SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Reports", "CollectSharedFolderPermissions - Folder")
			End If
		ElseIf poeObjectType = ObjectTypeEnum.ObjectTypeFiles Then 
			Call SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Reports", "CollectSharedFolderPermissions - File")
		End If
		' Resuming at ExitTheProc clears the working arrays on the error path too.
		Resume ExitTheProc
	End Sub

	' The permission component that walks the folders (or files) of a report the built-in
	' collector does not take, into the report database.
	Private Function CreatePermissionReport(ByVal strAppName As String) As Object
		' The component is created late-bound by its ProgID, so a failure to create it raises an
		' error in the calling routine's handler.
		CreatePermissionReport = CreateObject("NTFSSecurityAuditorRPT.Resources")
		CreatePermissionReport.ErrorLogFileName = _dataHandler.GStr_Path & "SELLETOErrorLog.Log"
		' DBFileName is always the DbName database, whatever BackEndDatabase is.
		CreatePermissionReport.DBFileName = _dataHandler.DbName(".")
		CreatePermissionReport.ReportID = strAppName
	End Function
End Class
