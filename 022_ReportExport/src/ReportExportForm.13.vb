' Reads per-task settings from a settings store and acts on them. When BackEndDatabase is 0 the
' store is the Jet file found through CurrentPath("ARKInfo.src"); otherwise it is a SQL database
' opened with OpenDBConnectionEx. One method copies a domain's host rows, matched by task and
' domain, into a hosts-list table in the data-source database. Another reads the stored scan
' option for a domain and report. The third reads a task's first scheduled report and fills
' optional ByRef outputs with its category and list-selection needs.
Partial Class ReportExportForm
	Inherits System.Windows.Forms.Form

#Region "Declarations"

#End Region


#Region "Private Methods"

	''' <summary>
	''' Errors jump to ErrorHandler, which resumes at CleanUp, so a failure stops the remaining
	''' inserts but still closes every object; rows already inserted stay in the target table.
	''' </summary>
	Private Sub SaveDomainSummaryHosts(ByVal DomainName As String, ByVal DataSource As String)
		On Error GoTo ErrorHandler
		Dim adoDomainScanOptionDB As Object = Nothing
		Dim adoTempDB As Object = Nothing
		Dim adoDomainListRecordset As Object = Nothing
		Dim strHostsListTableName As String = String.Empty
		' Both names must be non-empty by ISEmpty, otherwise nothing is opened and control falls
		' through to CleanUp.
		If Not ISEmpty(DomainName) And Not ISEmpty(DataSource) Then
			If (BackEndDatabase = 0) Then
				adoDomainScanOptionDB = CreateObject("ADODB.Connection")
				adoTempDB = CreateObject("ADODB.Connection")
				adoDomainListRecordset = CreateObject("ADODB.Recordset")
				adoDomainScanOptionDB.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & ARKWECommon.mGlob.CurrentPath("ARKInfo.src", True))
				adoTempDB.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _dataHandler.DbName(DataSource))
				strHostsListTableName = "tblDomainSummaryHostsList"
			Else
				If OpenDBConnectionEx(adoDomainScanOptionDB, ARKWECommon.ADConnectionManager.GetSQLDBName()) Then
					OpenDBConnectionEx(adoTempDB, _dataHandler.SingleSQLDbName(DataSource))
					' On the SQL path the target table name gets a prefix built from the data
					' source and the table time stamp, and is bracketed; on the Jet path it is the
					' bare table name.
					strHostsListTableName = "[" & ARKWECommon.mGlob.GetSQLTablesPrefixName(DataSource, _dataHandler.Gstr_TableTimeStamp) & "tblDomainSummaryHostsList]"
				End If
			End If
			If (adoDomainScanOptionDB.State) Then
				If (BackEndDatabase = 0) Then
					' Matching is case-insensitive because both the column and the value are
					' lowered, so task "Weekly" and domain "CORP" match stored "weekly" and
					' "corp"; the 0 and 1 arguments are ADO's forward-only cursor and read-only
					' lock.
					adoDomainListRecordset.Open("Select * from tblDomainSummaryHostsList where lcase(TaskName) = " & LCase(Quotes(_taskName)) & " and lcase(DomainName) = " & Quotes(LCase(DomainName)), adoDomainScanOptionDB, 0, 1)
				Else
					OpenRecordsetEx(adoDomainScanOptionDB, adoDomainListRecordset, "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & "InfotblDomainSummaryHostsList] where LOWER(TaskName) = " & LCase(Quotes(_taskName)) & " and LOWER(DomainName) = " & Quotes(LCase(DomainName)))
				End If
				If (adoDomainListRecordset.State) Then
					If (adoTempDB.State) Then
						' Each source row becomes one insert of its DomainName and Host Name, with
						' no check for existing rows, so running this twice for the same domain
						' inserts the hosts twice.
						While Not adoDomainListRecordset.EOF
							adoTempDB.Execute("Insert into " & strHostsListTableName & "(DomainName,[Host Name]) values (" & Quotes(adoDomainListRecordset("DomainName").Value) & "," & Quotes(adoDomainListRecordset("Host Name").Value) & ")")
							adoDomainListRecordset.MoveNext()
						End While
					End If
					adoDomainListRecordset.Close()
				End If
				adoDomainScanOptionDB.Close()
			End If
		End If
' Reached on both the normal and error paths; a closed ADO object reports State 0, so each object
' is closed only if still open.
CleanUp:
		If Not adoDomainListRecordset Is Nothing Then
			If (adoDomainListRecordset.State) Then
				adoDomainListRecordset.Close()
			End If
		End If
		If Not adoDomainScanOptionDB Is Nothing Then
			If (adoDomainScanOptionDB.State) Then
				adoDomainScanOptionDB.Close()
			End If
		End If
		If Not adoTempDB Is Nothing Then
			If (adoTempDB.State) Then
				adoTempDB.Close()
			End If
		End If
		adoDomainScanOptionDB = Nothing
		adoDomainListRecordset = Nothing
		adoTempDB = Nothing
		Exit Sub
ErrorHandler:
		Resume CleanUp
	End Sub

	''' <summary>
	''' Returns the Scan Option of the first row matching task, domain and report name
	''' case-insensitively, or 0 when no row matches or the connection does not open; the ByRef
	''' arguments are only read, and with no Catch an exception propagates after Finally runs.
	''' </summary>
	Private Function GetScanOption(ByRef DomainName As String, ByRef ReportName As String, ByVal DataSource As String) As Short
		Dim adoDomainScanOptionDB As Object = Nothing
		Dim adoScanOptionRecordset As Object = Nothing
		Dim sReportName As Short
		Try
		If (BackEndDatabase = 0) Then
			adoDomainScanOptionDB = CreateObject("ADODB.Connection")
			adoDomainScanOptionDB.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & ARKWECommon.mGlob.CurrentPath("ARKInfo.src", True))
		Else
			OpenDBConnectionEx(adoDomainScanOptionDB, ARKWECommon.ADConnectionManager.GetSQLDBName())
		End If
		If (adoDomainScanOptionDB.State) Then
			If (BackEndDatabase = 0) Then
				adoScanOptionRecordset = CreateObject("ADODB.Recordset")
				adoScanOptionRecordset.Open("Select * from tblDomainScanOption Where lcase(TaskName) = " & LCase(Quotes(_taskName)) & " and lcase(DomainName) = " & Quotes(LCase(DomainName)) & " and lcase([Report Name]) = " & Quotes(LCase(ReportName)), adoDomainScanOptionDB, 0, 1)
			Else
				OpenRecordsetEx(adoDomainScanOptionDB, adoScanOptionRecordset, "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & "InfotblDomainScanOption] Where LOWER(TaskName) = " & LCase(Quotes(_taskName)) & " and LOWER(DomainName) = " & Quotes(LCase(DomainName)) & " and LOWER([Report Name]) = " & Quotes(LCase(ReportName)))
			End If
			If (adoScanOptionRecordset.State) Then
				If Not adoScanOptionRecordset.EOF Then
					' Only the first matching row is read, and its value is stored as a Short.
					sReportName = adoScanOptionRecordset("Scan Option").Value
				End If
				adoScanOptionRecordset.Close()
			End If
			adoDomainScanOptionDB.Close()
		End If
		Finally
			' Runs after both success and failure, even when the recordset and connection were
			' already closed above.
			CloseRecordset(adoScanOptionRecordset, True)
			CloseConnection(adoDomainScanOptionDB)
		End Try
		' Assigned after the Try block, so this line is skipped when an exception escapes.
		GetScanOption = sReportName
		adoScanOptionRecordset = Nothing
		adoDomainScanOptionDB = Nothing
	End Function

	''' <summary>
	''' Reads the task's scheduled reports ordered by report name and uses only the first one, so
	''' with reports "Audit" and "Shares" only "Audit" decides the outputs. Each optional output is
	''' written only when the caller passed a non-Nothing value.
	''' </summary>
	Private Sub LoadScheduledReportSelections(ByRef TaskName As String, ByRef ReportName As String, Optional ByRef Category As Object = Nothing, Optional ByRef UserListSelectionRequired As Object = Nothing, Optional ByRef ShareListSelectionRequired As Object = Nothing)
		Dim aStr_UserSelect As Boolean
		Dim adoSettingsConnection As Object = Nothing
		Dim objReports As WelraTor.Reports
		Dim adoScheduledReportRecordset As Object = Nothing
		aStr_UserSelect = False
		Dim bln_Result As Boolean = False
		Try
			Dim knReportCatagory As ReportCategory
			If (BackEndDatabase = 0) Then
				adoSettingsConnection = CreateObject("ADODB.Connection")
				adoSettingsConnection.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & ARKWECommon.mGlob.CurrentPath("ARKInfo.src", True))
			Else
				OpenDBConnectionEx(adoSettingsConnection, ARKWECommon.ADConnectionManager.GetSQLDBName())
			End If
			If (adoSettingsConnection.State) Then
				If (BackEndDatabase = 0) Then
					adoScheduledReportRecordset = CreateObject("ADODB.Recordset")
					adoScheduledReportRecordset.Open("Select [TaskName], [Report Name], [Export], [Export Path], [Export Format], [Print], [Printer] from [tblScheduledReports] where taskname=" & Quotes(TaskName) & " order by [Report Name]", adoSettingsConnection, 0, 1)
				Else
					OpenRecordsetEx(adoSettingsConnection, adoScheduledReportRecordset, "Select [TaskName], [Report Name], [Export], [Export Path], [Export Format], [Print], [Printer] from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & "InfotblScheduledReports] where taskname=" & Quotes(TaskName) & " order by [Report Name]")
				End If
				If (adoScheduledReportRecordset.State) Then
					If Not adoScheduledReportRecordset.EOF Then
						' Copies this form's back-end and SQL login settings into the shared
						' ADConnectionManager before any Reports call, so those calls see the same
						' back end as this form.
						objReports = New WelraTor.Reports
						ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDatabase
						ARKWECommon.ADConnectionManager.SQLServerName = SQLServerName
						ARKWECommon.ADConnectionManager.SQLServerUserName = SQLServerUserName
						ARKWECommon.ADConnectionManager.SQLServerUserPassword = SQLServerUserPassword
						ARKWECommon.ADConnectionManager.CurrentAuthMode = CurrentAuthMode
						knReportCatagory = ReportCategory.BuiltinReportCategory_Unknown
						knReportCatagory = objReports.GetReportCategoryIDForReport(adoScheduledReportRecordset("Report Name").Value)
						If Not IsNothing(Category) Then
							Category = knReportCatagory
						End If
						' For an unknown or domain-user-resource category both flags are set to
						' False without asking Reports; every other category asks Reports for each
						' flag.
						If knReportCatagory = ReportCategory.BuiltinReportCategory_Unknown Or knReportCatagory = ReportCategory.BuiltinReportCategory_DOMAIN_USER_RESOURCE_REPORTS Then
							If Not IsNothing(UserListSelectionRequired) Then
								UserListSelectionRequired = False
							End If
							If Not IsNothing(ShareListSelectionRequired) Then
								ShareListSelectionRequired = False
							End If
						Else
							If Not IsNothing(UserListSelectionRequired) Then
								' Set to False first, then replaced by the Reports answer for the
								' first report's name.
								UserListSelectionRequired = False
								UserListSelectionRequired = objReports.IsUsersListSelectionRequired(adoScheduledReportRecordset("Report Name").Value)
							End If
							If Not IsNothing(ShareListSelectionRequired) Then
								ShareListSelectionRequired = False
								ShareListSelectionRequired = objReports.IsSharesListSelectionRequired(adoScheduledReportRecordset("Report Name").Value)
							End If
						End If
						objReports = Nothing
					End If
					adoScheduledReportRecordset.Close()
				End If
				adoSettingsConnection.Close()
			End If
		Catch ex As Exception
			' Failures are only logged, with Err's number and description and fixed module and
			' routine names, and the outputs keep whatever values were set before the error.
			WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, Err.Description, "Mglob", "GetScheduledReportUserAndShareListSelectionProperties", "")
		Finally
			' Closes whatever is still open and releases the references on both the normal and
			' error paths.
			If Not adoScheduledReportRecordset Is Nothing Then
				If (adoScheduledReportRecordset.State) Then
					adoScheduledReportRecordset.Close()
				End If
				adoScheduledReportRecordset = Nothing
			End If
			If (adoSettingsConnection.State) Then
				adoSettingsConnection.Close()
			End If
			adoSettingsConnection = Nothing
			objReports = Nothing
		End Try
	End Sub

#End Region

End Class
