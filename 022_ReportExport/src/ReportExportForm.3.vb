' Runs one scheduled report from start to finish and sends its output to a file, a printer and
' email as the report's settings ask. GenerateReport first checks the chosen printer and rebuilds
' the task's tblReportConfig rows. It then gathers target hosts or domains from the scan profile's
' computer list and from any saved Criteria2 rows, and collects the data through a
' WelraTor.Reports object. Next it loads the result into the data handler's grid and exports,
' prints or emails it. Throughout, BackEndDatabase 0 selects the Jet database file and any other
' value selects SQL Server. The form fields _recordset (the current report row), _taskName,
' _dataHandler and the _hasDetailedOption/_hasSummaryOption counters are shared with the helper
' methods it calls.
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Printing
Imports Pelvera.ReportServices
Imports Pelvera.DirectoryServices
Imports WelraTor.DataHandler
Imports ARKWECommon.ADSearchGrid
Imports NorbeVo.ADCollector
Imports ARKWECommon.ADConnectionManager


Partial Friend Class ReportExportForm
    Inherits System.Windows.Forms.Form

    Private Sub GenerateReport(ByVal mailRequired As String, ByVal mailOption As String, ByVal mailFrom As String, ByVal mailTo As String, ByVal mailCc As String, ByVal mailBcc As String, ByVal mailSubject As String, ByVal sendAsPdf As String, ByVal profileName As String, ByVal profileType As ScheduleModule.ScanProfileType, ByVal inputOption As ScheduleModule.HostInputOption)
        ' As in RunReport, a failing statement ends the report before the export and the email, and
        ' the error goes to ExportReports.
        On Error GoTo 0
        Dim criteriaRequired As Boolean
        Dim recordIndex As Short
        Dim printerFound As Boolean
        Dim criteriaRecordset, reportConnection, reportsObject, scheduleRecordset, printer
        Dim computerName, domainHostName As String
        Dim profileRecordset, profileConnection
        Dim preferredDomainList, hostEntryList As List(Of Object)
        Dim criteriaValue, criteria1Config, printerName, exportHostName, reportName, reportQuery, criteriaPrefix As String
        Dim domainList(-1) As Object
        Dim criteriaList() As Object
        Dim hostList(-1) As Object

        domainHostName = ""
        scheduleRecordset = Nothing
        reportConnection = Nothing
        criteriaRecordset = Nothing
        printerName = ""
        reportQuery = ""
        profileConnection = Nothing
        profileRecordset = Nothing
        preferredDomainList = Nothing
        hostEntryList = Nothing
        reportName = Nothing
        criteria1Config = Nothing
        preferredDomainList = New List(Of Object)
        hostEntryList = New List(Of Object)
        ' A printer name is only used if it matches an installed printer exactly. If it is set but
        ' not found, the sub returns before any database work, so nothing is collected, exported,
        ' printed or emailed.
        If _printerName <> "" Then
            printerFound = False
            For Each printer In PrinterSettings.InstalledPrinters
                If printer = _printerName Then
                    printerName = CStr(printer)
                    printerFound = True
                    Exit For
                End If
            Next
            If printerFound = False Then
                Exit Sub
            End If
        End If
        With _dataHandler
            ' Clears the result grid's columns so the headers of the last report run do not carry
            ' over into this one.
            .ParentForm.ResultGrid.ColumnCount = 0
            .GStr_Resource = "Reports"
            Select Case BackEndDatabase
                Case 0
                    .CheckDb(".")

                    reportConnection = CreateObject("ADODB.Connection")
                    reportConnection.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _dataHandler.DbName("Reports"))
                Case Else
                    .CheckScheduleSQLDB(".", _dataHandler.Gstr_TableTimeStamp)
                    OpenDBConnectionEx(reportConnection, _dataHandler.SingleSQLDbName("Reports"))
            End Select

            ' Removes this task's old config rows first, so that the Insert statements below
            ' rebuild the target list from scratch and do not add to a stale one.
            reportConnection.Execute("Delete from [" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblReportConfig] where TaskName = " & Quotes(_taskName))

            ' criteria1Config is passed in here and handed on to PrepareGroupReports further down,
            ' which uses it only for Report18.
            SaveCriteria1Config(criteria1Config)

            SaveCriteria2Config()

            Select Case BackEndDatabase
                Case 0
                    scheduleRecordset = CreateObject("ADODB.RecordSet")
                    scheduleRecordset.CursorLocation = 3 ' adUseClient
                    ' With the Jet back end, 2 and 3 are the ADO adOpenDynamic cursor and
                    ' adLockOptimistic lock. The task name is compared in lower case on both
                    ' sides, so a match does not depend on case.
                    scheduleRecordset.Open("Select * from tblSchedules Where lcase(TaskName)=" & Quotes(LCase(_taskName)) & " And  [STab]=" & Quotes(_recordset("Report Name").value), _connection, 2, 3)
                Case Else
                    OpenRecordsetEx_WithLocation(_connection, scheduleRecordset, "Select * from [" & GetSQLTablesName() & "InfotblSchedules] Where LOWER(TaskName)=" & Quotes(LCase(_taskName)) & " And  [STab]=" & Quotes(_recordset("Report Name").value), ScheduleModule.CursorLocation.adUseClient)
            End Select

            ' The same data handler is given to the report engine so that it reads and writes the
            ' same databases and tab as this form.
            reportsObject = New WelraTor.Reports()
            reportsObject.gobj_DataHandler = _dataHandler


            ' Copies the form's back end and SQL login settings into the shared
            ' ADConnectionManager statics before any collection, so directory lookups use the same
            ' server and authentication mode.
            ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDatabase
            ARKWECommon.ADConnectionManager.SQLServerName = SQLServerName
            ARKWECommon.ADConnectionManager.SQLServerUserName = SQLServerUserName
            ARKWECommon.ADConnectionManager.SQLServerUserPassword = SQLServerUserPassword
            ARKWECommon.ADConnectionManager.CurrentAuthMode = CurrentAuthMode

            ' Profile targets are gathered only when a matching schedule row exists. If none
            ' exists, hostList and domainList stay empty unless the criteria loop below fills
            ' them.
            If Not scheduleRecordset.EOF Then
                LblStatus.Text = "Collecting report settings..."
                Refresh()

                .GStr_Tab = "Reports-" & _recordset("Report Name").value
                reportName = _recordset("Report Name").value
                ' The two counters are reset here and then act as element counts: each new host or
                ' domain grows its array to counter - 1 as the upper bound.
                _hasDetailedOption = 0
                _hasSummaryOption = 0
                Dim profileDbPath As String = IIf(BackEndDatabase = 0, _dataHandler.DbName("Reports"), _dataHandler.SingleSQLDbName("Reports"))
                ' The profile's computers are saved before tblProfileComputerList is queried
                ' below. The path passed is the Jet file or the SQL database name, depending on
                ' the back end.
                Call SaveScanProfileComputers(profileDbPath, _recordset("Report Name").value, inputOption, profileName, profileType)

                Dim connectionOpened As Boolean = False
                Dim recordsetOpened As Boolean = False

                Select Case BackEndDatabase
                    Case 0
                        profileConnection = CreateObject("ADODB.Connection")
                        profileRecordset = CreateObject("ADODB.Recordset")
                        ' profileConnection is created only in the Jet branch. In the SQL branch
                        ' OpenDBConnectionEx is given the empty variable and must open the
                        ' connection itself.
                        connectionOpened = OpenConnection(profileConnection, _dataHandler.DbName("Reports"))
                    Case Else
                        connectionOpened = OpenDBConnectionEx(profileConnection, _dataHandler.SingleSQLDbName("Reports"))
                End Select

                If connectionOpened Then
                    Select Case BackEndDatabase
                        Case 0

                            recordsetOpened = OpenRecordSet(profileRecordset, "SELECT * FROM [tblProfileComputerList] WHERE [Profile Name] = " & Quotes(profileName), profileConnection, ScheduleModule.CursorType.adOpenForwardOnly, ScheduleModule.LockType.adLockReadOnly, ScheduleModule.CursorLocation.adUseServer)
                        Case Else
                            recordsetOpened = OpenRecordsetEx(profileConnection, profileRecordset, "SELECT * FROM [" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblProfileComputerList] WHERE [Profile Name] = " & Quotes(profileName))
                    End Select
                    If recordsetOpened Then

                        Dim isSingleDomainLimit As Boolean
                        Dim StrDomain As String = String.Empty

                        Dim collectedDomains As New List(Of String)

                        ' Host-based reports keep one entry for every profile row, duplicates
                        ' included. Domain-only reports keep each domain once, using
                        ' collectedDomains to skip repeats. Example: rows for A/h1, A/h2 and B/h3
                        ' give three hosts, or the two domains A and B.
                        While Not profileRecordset.EOF
                            If Not isSingleDomainLimit Then
                                If Not IsOnlyDomainReport(_recordset("Report Name").value) Then
                                    If reportName = "Report18" Then
                                        Dim entryDomainName As String
                                        Dim entryServerName As String
                                        entryDomainName = Nothing
                                        entryServerName = Nothing
                                        entryDomainName = profileRecordset("Domain Name").Value
                                        entryServerName = profileRecordset("Host Name").Value
                                        ' For Report18 each host is also stored with its domain
                                        ' and blank credentials. This list is what
                                        ' PrepareGroupReports receives when no criteria are
                                        ' required.
                                        hostEntryList.Add(New With {.DomainName = entryDomainName, .ServerName = entryServerName, .UserName = "", .Password = ""})
                                    End If
                                    _hasDetailedOption = _hasDetailedOption + 1
                                    ReDim Preserve hostList(_hasDetailedOption - 1)
                                    ' Host names get a leading "\\" in hostList. The config row
                                    ' below stores the bare name.
                                    hostList(_hasDetailedOption - 1) = "\\" & profileRecordset("Host Name").Value
                                    reportConnection.Execute("Insert into [" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblReportConfig] (TaskName,ReportID,Detail1) values(" & Quotes(_taskName) & "," & Quotes(_recordset("Report Name").value) & "," & Quotes(profileRecordset("Host Name").Value) & ")")
                                Else
                                    If Not collectedDomains.Contains(profileRecordset("Domain Name").Value) Then
                                        collectedDomains.Add(profileRecordset("Domain Name").Value)
                                        _hasSummaryOption = _hasSummaryOption + 1
                                        ReDim Preserve domainList(_hasSummaryOption - 1)
                                        domainList(_hasSummaryOption - 1) = profileRecordset("Domain Name").Value
                                        reportConnection.Execute("Insert into [" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblReportConfig] (TaskName,ReportID,Detail1) values(" & Quotes(_taskName) & "," & Quotes(_recordset("Report Name").value) & "," & Quotes(profileRecordset("Domain Name").Value) & ")")
                                    End If
                                End If
                            Else
                                Call WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), 0, "This evaluation version of Admin Report Kit for Windows Enterprise generates reports for a single domain only. This version generates reports only for the " & Quotes(StrDomain) & " domain (based on the domain you had selected during the first run of the application", "Schedule", "CollectBuiltinReportDataForScanProfile", profileRecordset("Domain Name").Value)
                            End If
                            ' The profile recordset and connection are closed only when they
                            ' opened. A failed open just leaves the profile lists empty.
                            profileRecordset.MoveNext()
                        End While
                        profileRecordset.Close()
                        profileRecordset = Nothing
                    End If
                    profileConnection.Close()
                    profileConnection = Nothing
                End If
            End If

            .GStr_Tab = "Reports-" & _recordset("Report Name").value
            LblStatus.Text = "Collecting report..."
            Refresh()
            ' When criteria are required, each Criteria2 row produces its own CollectReports call.
            ' Otherwise a single call uses the lists built from the profile.
            criteriaRequired = reportsObject.IsCriteriaRequiredToCollect(_recordset("Report Name").value)
            If criteriaRequired Then
                recordIndex = 0
                Select Case BackEndDatabase
                    Case 0
                        criteriaRecordset = CreateObject("ADODB.Recordset")
                        criteriaRecordset.Open("Select Criteria2 from tblCriteria2 where TaskName =" & Quotes(_taskName) & " and ReportID = " & Quotes(_recordset("Report Name").value), _connection, 2, 3)
                    Case Else
                        OpenRecordsetEx_WithLocation(_connection, criteriaRecordset, "Select Criteria2 from [" & GetSQLTablesName() & "InfotblCriteria2] where TaskName =" & Quotes(_taskName) & " and ReportID = " & Quotes(_recordset("Report Name").value), ScheduleModule.CursorLocation.adUseClient)
                End Select
                While Not criteriaRecordset.EOF
                    ' Each Criteria2 value is a two-character type prefix, a name, a backslash and
                    ' a remainder. Example: "S:HOST1\item" has the backslash at position 8, so the
                    ' name is Mid(v, 3, 5) = "HOST1" and the criteria value is "S:" & "item" =
                    ' "S:item". A value starting with ".." is passed through unchanged.
                    ReDim criteriaList(0)
                    criteriaPrefix = VB.Left(criteriaRecordset("Criteria2").value, 2)
                    If criteriaPrefix = ".." Then
                        criteriaValue = criteriaRecordset("Criteria2").value
                    Else
                        criteriaValue = criteriaPrefix & Mid(criteriaRecordset("Criteria2").value, InStr(criteriaRecordset("Criteria2").value, "\") + 1)
                    End If
                    criteriaList(0) = criteriaValue
                    ' The "1" is converted to a length of 1, so only the first character of the
                    ' prefix picks the branch. Any prefix other than D or S leaves hostList and
                    ' domainList as the previous row or the profile left them.
                    If VB.Left(criteriaPrefix, "1") = "D" Then
                        _hasSummaryOption = 0
                        _hasDetailedOption = 0
                        ' A value without a backslash would make this length negative, and Mid
                        ' raises an error for that, which ends the report. GetDomainHostName then
                        ' turns the domain name into a host name.
                        domainHostName = Mid(criteriaRecordset("Criteria2").value, 3, InStr(criteriaRecordset("Criteria2").value, "\") - 3)
                        domainHostName = GetDomainHostName(domainHostName)
                        ' A non-blank host name makes this a single-host run against that host. A
                        ' blank one makes it a single-domain run against the raw domain name taken
                        ' from the criteria.
                        If Len(Trim(domainHostName)) Then
                            _hasDetailedOption = 1
                            _hasSummaryOption = 0
                            ReDim hostList(0)
                            hostList(0) = "\\" & domainHostName
                            reportConnection.Execute("Insert into[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblReportConfig] (TaskName,ReportID,Detail1) values(" & Quotes(_taskName) & "," & Quotes(_recordset("Report Name").value) & "," & Quotes(domainHostName) & ")")
                        Else
                            _hasSummaryOption = 1
                            _hasDetailedOption = 0
                            ReDim domainList(_hasSummaryOption - 1)
                            domainList(0) = Mid(criteriaRecordset("Criteria2").value, 3, InStr(criteriaRecordset("Criteria2").value, "\") - 3)
                            reportConnection.Execute("Insert into[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblReportConfig] (TaskName,ReportID,Detail1) values(" & Quotes(_taskName) & "," & Quotes(_recordset("Report Name").value) & "," & Quotes(domainList(0)) & ")")
                        End If
                    ElseIf VB.Left(criteriaPrefix, "1") = "S" Then
                        _hasSummaryOption = 0
                        _hasDetailedOption = 1
                        ReDim hostList(0)
                        hostList(0) = "\\" & Mid(criteriaRecordset("Criteria2").value, 3, InStr(criteriaRecordset("Criteria2").value, "\") - 3)
                        ' Strips the "\\" just added, so domainHostName holds the bare server name
                        ' used for the config row and later for export and email.
                        domainHostName = Mid(hostList(0), 3)
                        reportConnection.Execute("Insert into[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblReportConfig] (TaskName,ReportID,Detail1) values(" & Quotes(_taskName) & "," & Quotes(_recordset("Report Name").value) & "," & Quotes(domainHostName) & ")")
                    End If

                    ' criteriaList always holds one element here, the criteria value worked out
                    ' for this row.
                    CollectReports(reportsObject, True, domainList, hostList, criteriaList)
                    criteriaRecordset.MoveNext()
                End While
                criteriaRecordset.Close()
                criteriaRecordset = Nothing
            Else
                ' Report18 without criteria goes through group preparation using the collected
                ' host entries. preferredDomainList is still the empty list created at the top.
                If reportName = "Report18" Then
                    PrepareGroupReports(reportsObject, criteria1Config, preferredDomainList, hostEntryList)

                Else
                    CollectReports(reportsObject, False, domainList, hostList, Nothing)
                End If
            End If
            ' The config connection is closed only after all Insert statements and collection are
            ' done, because the loops above write through it.
            reportConnection.Close()
            reportConnection = Nothing
            ' The progress control moves once after collection and once more after output, so each
            ' report advances it twice.
            _progressControl.Increment()

            LblStatus.Text = "Exporting report..."
            Refresh()

            ' The engine's query and grid header drive both the grid fill and the later export and
            ' email. The header text is also kept in _exportFolder, which is passed to
            ' SendPowerMail.
            reportQuery = reportsObject.Query
            _exportFolder = reportsObject.GetGridHeader
            FillDGrid(.GGrid, reportQuery, IIf(BackEndDatabase = 0, .DbName("."), .SingleSQLDbName(".")), reportsObject.GetGridHeader, False, True)
            ' From here GStr_Tab holds the engine's display name for the report, and the export,
            ' print and mail calls all use it as the title.
            .GStr_Tab = reportsObject.GetReportName(_recordset("Report Name").value)

            If _recordset("Export").value = "Y" Then
                ' Only the text after the first backslash is kept. Example: "CORP\HOST1" gives
                ' "HOST1". When no criteria set domainHostName it stays "", so the export gets an
                ' empty host name.
                If InStr(domainHostName, "\") = 0 Then
                    exportHostName = domainHostName
                Else
                    exportHostName = Mid(domainHostName, InStr(domainHostName, "\") + 1)
                End If
                Dim exportDbPath As String = String.Empty
                If BackEndDatabase = 0 Then
                    exportDbPath = .DbName(".")
                Else
                    exportDbPath = .SingleSQLDbName(".")
                End If
                ExportReportInSchedule(.GStr_Tab, reportQuery, exportDbPath, .Gstr_ExportPath, .Gstr_ExportFormat, exportHostName, "")
            End If
            ' printerName is non-empty only if the installed-printer check above found a match.
            If printerName <> "" Then PrintReport(.GStr_Tab, .GGrid)

            ' The status shows "Emailing report..." even when mailRequired is not "Y" and no email
            ' is sent.
            LblStatus.Text = "Emailing report..."
            If mailRequired = "Y" Then
                If InStr(domainHostName, "\") = 0 Then
                    exportHostName = domainHostName
                Else
                    exportHostName = Mid(domainHostName, InStr(domainHostName, "\") + 1)
                End If
                Dim blnSendAsPDFAttachTemp As Boolean
                ' Only the exact string "Y" turns on the PDF attachment. Any other value,
                ' including lower case "y", sends the export format.
                If sendAsPdf = "Y" Then
                    blnSendAsPDFAttachTemp = True
                Else
                    blnSendAsPDFAttachTemp = False
                End If
                Dim m_strDBFilePath As String = String.Empty
                If BackEndDatabase = 0 Then
                    m_strDBFilePath = .DbName(".")
                Else
                    m_strDBFilePath = .SingleSQLDbName(".")
                End If
                Call SendPowerMail(.Gstr_ExportPath, mailFrom, mailTo, mailSubject, mailCc, mailBcc, .Gstr_ExportFormat, blnSendAsPDFAttachTemp, exportHostName, .GStr_Tab, reportQuery, m_strDBFilePath, True, _exportFolder, False, Nothing)
            End If
            _progressControl.Increment()
            Refresh()

            computerName = ""
            reportsObject = Nothing
            ' The schedule recordset is opened on every path that gets past the printer check, so
            ' closing it here at the end is always reached.
            scheduleRecordset.Close()
            scheduleRecordset = Nothing
        End With
    End Sub
End Class
