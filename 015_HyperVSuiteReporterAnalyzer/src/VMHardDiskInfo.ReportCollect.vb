' Builds the SQL text for the virtual hard disk report and runs its data collection. The handler
' set through GObj_DataHandler drives everything: its tab name picks the Summary or Permissions
' table and column list, its domain, host or VM name scopes queries and deletions, and its
' timestamp picks the SQL table prefix. It must therefore be set before any query, table or
' Collect call. Query and QueryWithoutFilter join a column list with the From/Where text from
' GStr_Tables. Collect checks the stored status, may delete old rows, then hands credentials, the
' connection manager and settings to a separate collector object.
Imports System.Runtime.InteropServices
Imports Hyper_V_Suite_Common


''' <summary>
''' Registers the class for COM callers under this ProgId, which is what the InteropServices import
''' is for.
''' </summary>
<ProgId("VMHardDiskInfo_NET.VMHardDiskInfo")>
Public Class VMHardDiskInfo
	''' <summary>
	''' Used only when Collect logs an error; the properties pass their own literal class name to
	''' the log.
	''' </summary>
	Const CstrClassName As String = "VMHardDiskInfo"
	Dim GObj_Handler As DataHandler
	Dim GVar_ConnMGRObject As Object
	Dim GStr_UserName As String
	Dim GStr_Password As String
	''' <summary>
	''' Handed unchanged to the collector in Collect; stays Nothing if the setter is never called.
	''' </summary>
	Private mscheduleVMCollection As List(Of String)
	Private mEnumMode As Integer
	Public WriteOnly Property ScheduleVMCollection() As List(Of String)
		Set(ByVal value As List(Of String))
			mscheduleVMCollection = value
		End Set
	End Property
	Public Property EnumMode() As Integer
		Get
			Return mEnumMode
		End Get
		Set(ByVal value As Integer)
			mEnumMode = value
		End Set
	End Property
	Public Property ConnectAsUserName() As String
		Get
			ConnectAsUserName = GStr_UserName
		End Get
		Set(ByVal Value As String)
			GStr_UserName = Value
		End Set
	End Property
	Public Property ConnectAsUserPassword() As String
		Get
			ConnectAsUserPassword = GStr_Password
		End Get
		Set(ByVal Value As String)
			GStr_Password = Value
		End Set
	End Property
	Public WriteOnly Property ConnectionMGRObject() As Object
		Set(ByVal Value As Object)
			GVar_ConnMGRObject = Value
		End Set
	End Property
	''' <summary>
	''' The cast happens here, so a value that is not a DataHandler raises its error at assignment
	''' time.
	''' </summary>
	Public WriteOnly Property GObj_DataHandler() As Object
		Set(ByVal Value As Object)
			GObj_Handler = CType(Value, DataHandler)
		End Set
	End Property

	Private ReadOnly Property GStr_Tables() As String
		Get
			On Error GoTo Err_Tables
			Dim strTab As String
			' Keeps the text after the first hyphen, e.g. "Disk-Summary" gives InStr 5 and Mid
			' from 6, i.e. "Summary"; with no hyphen InStr is 0 and Mid from 1 keeps the whole tab
			' name.
			strTab = Mid(GObj_Handler.GStr_Tab, InStr(GObj_Handler.GStr_Tab, "-") + 1)
			Select Case strTab.Trim
				Case "Summary"
					If ADConnectionManager.BackEndDatabase = 0 Then
						' The Where clause is always present, which lets Query append filter and
						' scope conditions with And.
						Return " From tblHardDiskInfo Where DomainName=" & Quotes(GObj_Handler.GStr_Domain)
					Else
						' The SQL back end needs the database name, the dbo schema and the
						' timestamp-based table prefix.
						Return " From [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & mGlob.GetSQLTablesPrefixName("HardDisk", GObj_Handler.Gstr_TableTimeStamp) & "tblHardDiskInfo] Where DomainName=" & Quotes(GObj_Handler.GStr_Domain)
					End If
				Case "Permissions"
					If ADConnectionManager.BackEndDatabase = 0 Then
						Return " From tblHardDiskACL Where DomainName=" & Quotes(GObj_Handler.GStr_Domain)
					Else
						Return " From [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & mGlob.GetSQLTablesPrefixName("HardDisk", GObj_Handler.Gstr_TableTimeStamp) & "tblHardDiskACL] Where DomainName =" & Quotes(GObj_Handler.GStr_Domain)
					End If
				' For an unknown tab, Query then produces only "Select" plus the columns, with no
				' From clause.
				Case Else
					Return ""
			End Select
Exit_Tables:
			Exit Property
Err_Tables:
			' After logging, the property ends without a Return and gives Nothing.
			mGlob.WriteToLog(Err.Number, Err.Description, "VMHardDiskInfo", "From")
			Resume Exit_Tables
		End Get
	End Property
	''' <summary>
	''' Column list matching the table chosen by GStr_Tables: 11 columns for Summary, 10 for
	''' Permissions.
	''' </summary>
	Public ReadOnly Property Fields() As String

		Get
			On Error GoTo Err_Fields
			Dim strTab As String
			strTab = Mid(GObj_Handler.GStr_Tab, InStr(GObj_Handler.GStr_Tab, "-") + 1)
			Select Case strTab.Trim
				Case "Summary"
					Return "[Host Name], [VM Name], [State], [Hard Disk Name], [Format], [Type],  [Location], [Maximum Disk Size (GB)], [Current File Size (GB)], [Parent Path], [Status Recorded as on]"
				Case "Permissions"
					Return "[Host Name], [VM Name], [State], [Hard Disk Name], [Location], [User Name], [Access Type], [Permission], [Is Inherited], [Status Recorded as on]"
				Case Else
					Return ""
			End Select
Exit_Fields:
			Exit Property
Err_Fields:
			mGlob.WriteToLog(Err.Number, Err.Description, "VMHardDiskInfo", "Fields")
			Resume Exit_Fields
		End Get
	End Property

	ReadOnly Property Categories() As String()
		Get
			Dim miscategories(0) As String
			miscategories(0) = "Summary"
			' A copy is returned, so callers cannot change the stored array.
			Return miscategories.Clone
		End Get
	End Property
	''' <summary>
	''' Bare table names, prefixed in both back ends, used by Collect to delete old rows; the
	''' database is supplied separately there.
	''' </summary>
	ReadOnly Property Tables() As String()
		Get
			On Error GoTo Err_Tables
			' For a tab other than Summary or Permissions this stays Nothing, so the Clone call
			' below goes to the error handler, which logs and returns Nothing.
			Tables = Nothing
			Dim strTab As String
			strTab = Mid(GObj_Handler.GStr_Tab, InStr(GObj_Handler.GStr_Tab, "-") + 1)
			Select Case strTab.Trim
				Case "Summary"
					ReDim Preserve Tables(0)
					Tables = New String() {"[" & mGlob.GetSQLTablesPrefixName("HardDisk", GObj_Handler.Gstr_TableTimeStamp) & "tblHardDiskInfo]"}
				Case "Permissions"
					ReDim Preserve Tables(0)
					Tables = New String() {"[" & mGlob.GetSQLTablesPrefixName("HardDisk", GObj_Handler.Gstr_TableTimeStamp) & "tblHardDiskACL]"}
			End Select
			Return Tables.Clone
Exit_Tables:
			Exit Property
Err_Tables:
			mGlob.WriteToLog(Err.Number, Err.Description, "VMHardDiskInfo", "Tables")
			Resume Exit_Tables
		End Get
	End Property
	Private ReadOnly Property GStr_CustomizeFields() As String
		Get
			GStr_CustomizeFields = GetCustom(GObj_Handler)
		End Get
	End Property
	Private ReadOnly Property GStr_FilterQuery() As String
		Get
			GStr_FilterQuery = GetFilter(GObj_Handler)
		End Get
	End Property
	Public ReadOnly Property DefaultQuery() As String
		Get
			' Ignores custom columns, the filter and the host or VM scope.
			DefaultQuery = "Select  " & Me.Fields & Me.GStr_Tables
		End Get
	End Property
	Public ReadOnly Property Query() As String

		Get
			Dim objFields As String
			Dim objCust As String = Me.GStr_CustomizeFields
			' Reading Query also stores the custom column list in CustomizeFields as a side
			' effect.
			Me.CustomizeFields = objCust
			Dim objFilter As String
			If Len(objCust) = 0 Then
				objFields = Me.Fields()
			Else
				objFields = objCust
			End If
			objFilter = Me.GStr_FilterQuery
			' Len is non-zero for any filter text, which counts as True.
			If Len(objFilter) Then
				objFilter = " And " & objFilter
			End If
			' Scope flags are tested in this order, so the domain flag wins if several are set;
			' domain scope relies only on the DomainName condition in GStr_Tables.
			If mVariables.IS_RESOURCE_DOMAIN Then
				Return "Select  " & objFields & Me.GStr_Tables & objFilter
			ElseIf mVariables.IS_RESOURCE_HOST Then
				Return "Select  " & objFields & Me.GStr_Tables & objFilter & "And [Host Name]=" & Quotes(GObj_Handler.GStrHost)
			ElseIf mVariables.IS_RESOURCE_VM Then
				Return "Select  " & objFields & Me.GStr_Tables & objFilter & "And [VM Name]=" & Quotes(GObj_Handler.GstrVM)
			Else
				Return "Select  " & objFields & Me.GStr_Tables & objFilter
			End If
		End Get
	End Property

	''' <summary>
	''' Always uses the default columns; objFilter is empty, so the If below never adds an And.
	''' </summary>
	Public ReadOnly Property QueryWithoutFilter() As String

		Get
			Dim objFields As String
			objFields = Me.Fields()

			Dim objFilter As String
			objFilter = ""
			If Len(objFilter) Then
				objFilter = " And " & objFilter
			End If
			If mVariables.IS_RESOURCE_DOMAIN Then
				Return "Select  " & objFields & Me.GStr_Tables & objFilter
			ElseIf mVariables.IS_RESOURCE_HOST Then
				Return "Select  " & objFields & Me.GStr_Tables & objFilter & "And [Host Name]=" & Quotes(GObj_Handler.GStrHost)
			ElseIf mVariables.IS_RESOURCE_VM Then
				Return "Select  " & objFields & Me.GStr_Tables & objFilter & "And [VM Name]=" & Quotes(GObj_Handler.GstrVM)
			Else
				Return "Select  " & objFields & Me.GStr_Tables & objFilter
			End If
		End Get
	End Property

	Public ReadOnly Property IsFiltered() As Boolean
		Get
			' Calls GetFilter afresh, so the answer follows the handler's current state and
			' ignores whitespace-only filters.
			Dim strFilter As String = GetFilter(GObj_Handler)
			If Len(Trim(strFilter)) Then
				Return True
			Else
				Return False
			End If
		End Get
	End Property
	Public ReadOnly Property IsCustomized() As Boolean
		Get
			Dim strCustom As String = GetCustom(GObj_Handler)
			If Len(Trim(strCustom)) Then
				Return True
			Else
				Return False
			End If
		End Get
	End Property
	''' <summary>
	''' Filled each time Query is read.
	''' </summary>
	Public Property CustomizeFields() As String
	''' <summary>
	''' Returns False only when the user picks Cancel in the prompt; strStatus and GeneratedDate are
	''' passed back through ByRef.
	''' </summary>
	Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer, Optional iScanOption As Int16 = 0, Optional strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean
		On Error GoTo Err_Handler
		Dim ObjHardDiskInfo As Hyper_V_Suite_Reporter_DataCom.VMHardDiskInfo
		Dim strDbName As String
		Dim strTimestamp As String
		Dim objReportName As String = "VMHardDiskInfo"
		Dim strResource As String
		Dim blnInteractive As Boolean
		' A positive window handle marks an interactive run, which allows the message box below.
		If lngWndHandle > 0 Then
			blnInteractive = True
		Else
			blnInteractive = False
		End If
		Dim objDataHandler As DataHandler = GObj_Handler
		With GObj_Handler
			strResource = .GStr_Resource
			strTimestamp = .CollectionKey()
			' IIf evaluates both arguments, so DbName and SingleSQLDbName are both called
			' whichever back end is in use.
			strDbName = IIf(ADConnectionManager.BackEndDatabase = 0, .DbName(strResource), .SingleSQLDbName(strResource))
		End With
		Dim intCnt As Short
		Collect = True
		If blnRefreshData Then GoTo CONT_EXEC
		' Under domain scope no pre-check is made, so strStatus keeps the caller's value when
		' tested below.
		If mVariables.IS_RESOURCE_HOST Then
			strStatus = GetReportStatus(GObj_Handler.GStr_Host, strTimestamp, strDbName, blnInteractive, GObj_Handler.GetTableResName(strResource), GeneratedDate, GObj_Handler.Gstr_TableTimeStamp)
		ElseIf mVariables.IS_RESOURCE_VM Then
			strStatus = GetReportStatus(GObj_Handler.Gstr_VM, strTimestamp, strDbName, blnInteractive, GObj_Handler.GetTableResName(strResource), GeneratedDate, GObj_Handler.Gstr_TableTimeStamp)
		End If

		' Data already collected for this key is kept, and the function returns True.
		If strStatus = "Done" Then
			Exit Function
		End If

		If strStatus = "Canceled" Then
			If Not blnInteractive Then
				Exit Function
			End If
			Dim Msgresult As MsgBoxResult
			' AbortRetryIgnore (2) Or OkCancel (1) gives 3, the YesNoCancel style, so the buttons
			' are Yes, No and Cancel.
			Msgresult = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, mVariables.GStr_MsgCap)
			' Cancel returns False, No keeps old data and returns True, Yes falls through to
			' delete old rows first, and any other result collects without deleting.
			If Msgresult = MsgBoxResult.Cancel Then
				Collect = False
				Exit Function
			ElseIf Msgresult = MsgBoxResult.No Then
				Exit Function
			ElseIf Msgresult = MsgBoxResult.Yes Then

			Else
				GoTo Cont_Collect
			End If
		Else
			' Any status other than Done or Canceled collects straight away, without deleting
			' existing rows.
			GoTo Cont_Collect
		End If
CONT_EXEC:
		' Deletes only rows of the current scope from each report table, so data for other
		' domains, hosts or VMs survives.
		For intCnt = 0 To UBound(Tables)
			If ADConnectionManager.BackEndDatabase = 0 Then
				If mVariables.IS_RESOURCE_DOMAIN Then
					' The database is looked up with "." rather than the resource name used for
					' the status checks.
					Zap(Tables(intCnt), objDataHandler.DbName("."), "DomainName=" & Quotes(objDataHandler.GStr_Domain))
				ElseIf mVariables.IS_RESOURCE_HOST Then
					Zap(Tables(intCnt), objDataHandler.DbName("."), "[Host Name]=" & Quotes(objDataHandler.GStr_Host))
				ElseIf mVariables.IS_RESOURCE_VM Then
					Zap(Tables(intCnt), objDataHandler.DbName("."), "[VM Name]=" & Quotes(objDataHandler.Gstr_VM))
				End If
			Else
				If mVariables.IS_RESOURCE_DOMAIN Then
					ZapSQLTable(Tables(intCnt), objDataHandler.SingleSQLDbName("."), "DomainName=" & Quotes(objDataHandler.GStr_Domain))
				ElseIf mVariables.IS_RESOURCE_HOST Then
					ZapSQLTable(Tables(intCnt), objDataHandler.SingleSQLDbName("."), "[Host Name]=" & Quotes(objDataHandler.GStr_Host))
				ElseIf mVariables.IS_RESOURCE_VM Then
					ZapSQLTable(Tables(intCnt), objDataHandler.SingleSQLDbName("."), "[VM Name]=" & Quotes(objDataHandler.Gstr_VM))
				End If
			End If
		Next
		' Removes the status row for this scope and collection key so the status read at the end
		' reflects the new run.
		If ADConnectionManager.BackEndDatabase = 0 Then
			If mVariables.IS_RESOURCE_DOMAIN Then
				Zap("tblStatus", objDataHandler.DbName("."), "Src=" & Quotes(objDataHandler.GStr_Domain) & " And ReportName=" & Quotes(objDataHandler.CollectionKey()))
			ElseIf mVariables.IS_RESOURCE_HOST Then
				Zap("tblStatus", objDataHandler.DbName("."), "Src=" & Quotes(objDataHandler.GStr_Host) & " And ReportName=" & Quotes(objDataHandler.CollectionKey()))
			ElseIf mVariables.IS_RESOURCE_VM Then
				Zap("tblStatus", objDataHandler.DbName("."), "Src=" & Quotes(objDataHandler.Gstr_VM) & " And ReportName=" & Quotes(objDataHandler.CollectionKey()))
			End If
		Else
			If mVariables.IS_RESOURCE_DOMAIN Then
				' On the SQL back end the status table carries the same timestamp prefix as the
				' report tables.
				ZapSQLTable(mGlob.GetSQLTablesPrefixName("HardDisk", GObj_Handler.Gstr_TableTimeStamp) & "tblStatus", objDataHandler.SingleSQLDbName("."), "Src=" & Quotes(objDataHandler.GStr_Domain) & " And ReportName=" & Quotes(objDataHandler.CollectionKey()))
			ElseIf mVariables.IS_RESOURCE_HOST Then
				ZapSQLTable(mGlob.GetSQLTablesPrefixName("HardDisk", GObj_Handler.Gstr_TableTimeStamp) & "tblStatus", objDataHandler.SingleSQLDbName("."), "Src=" & Quotes(objDataHandler.GStr_Host) & " And ReportName=" & Quotes(objDataHandler.CollectionKey()))
			ElseIf mVariables.IS_RESOURCE_VM Then
				ZapSQLTable(mGlob.GetSQLTablesPrefixName("HardDisk", GObj_Handler.Gstr_TableTimeStamp) & "tblStatus", objDataHandler.SingleSQLDbName("."), "Src=" & Quotes(objDataHandler.Gstr_VM) & " And ReportName=" & Quotes(objDataHandler.CollectionKey()))
			End If

		End If

Cont_Collect:
		' A new collector is created on every call and receives all settings before CollectData
		' runs.
		ObjHardDiskInfo = New Hyper_V_Suite_Reporter_DataCom.VMHardDiskInfo
		ObjHardDiskInfo.AppPath = GObj_Handler.GStr_Path
		ObjHardDiskInfo.DomainName = GObj_Handler.GStr_Domain
		ObjHardDiskInfo.HostName = GObj_Handler.GStr_Host
		ObjHardDiskInfo.VMName = GObj_Handler.Gstr_VM
		ObjHardDiskInfo.ConnectAsUser = Me.ConnectAsUserName
		ObjHardDiskInfo.ConnectAsPassword = Me.ConnectAsUserPassword
		ObjHardDiskInfo.ConnectionMGRObject = GVar_ConnMGRObject
		' No separator is inserted, so GStr_Path needs its own trailing one for the log to land
		' inside that folder.
		ObjHardDiskInfo.ErrorLogFileName = GObj_Handler.GStr_Path & "SELLETOHyperVErrorLog.Log"
		ObjHardDiskInfo.EnumMode = mEnumMode
		ObjHardDiskInfo.TimeStamp = GObj_Handler.Gstr_TableTimeStamp
		ObjHardDiskInfo.ScheduleVMCollection = Me.mscheduleVMCollection
		' The collection key is passed in two argument positions.
		ObjHardDiskInfo.CollectData(strTimestamp, strResource, strTimestamp, strDbName, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)

		' Clears only the local reference; GObj_Handler remains set for the status read below.
		objDataHandler = Nothing
Out_Collect:
		' Errors from here on are ignored so the status is still read after a failed collection.
		On Error Resume Next
		ObjHardDiskInfo = Nothing

		' Fills strStatus and GeneratedDate for the caller after collection, for all three scopes.
		If mVariables.IS_RESOURCE_DOMAIN Then
			strStatus = GetReportStatus(GObj_Handler.GStr_Domain, strTimestamp, strDbName, blnInteractive, GObj_Handler.GetTableResName(strResource), GeneratedDate, GObj_Handler.Gstr_TableTimeStamp)
		ElseIf mVariables.IS_RESOURCE_HOST Then
			strStatus = GetReportStatus(GObj_Handler.GStr_Host, strTimestamp, strDbName, blnInteractive, GObj_Handler.GetTableResName(strResource), GeneratedDate, GObj_Handler.Gstr_TableTimeStamp)
		ElseIf mVariables.IS_RESOURCE_VM Then
			strStatus = GetReportStatus(GObj_Handler.Gstr_VM, strTimestamp, strDbName, blnInteractive, GObj_Handler.GetTableResName(strResource), GeneratedDate, GObj_Handler.Gstr_TableTimeStamp)
		End If
		Exit Function
Err_Handler:
		mGlob.WriteToLog(Err.Number, Err.Description, CstrClassName, "Collect")
		' Errors skip the rest of the collection but still reach the status read, and Collect
		' stays True.
		Resume Out_Collect
	End Function

End Class
