' Collects one built-in report for the chosen servers and domains, and keeps a status row per
' source so that sources already recorded for that report are skipped on later runs.
' CollectBuiltinReports can first clear stored rows and status rows for each named source. It then
' hands Report114 and Report16/Report17 to their own routines. For the other reports it keeps only
' the sources that have no status row, creates a report object chosen by report ID, and passes it
' the pending lists. Afterwards it writes a status row for each source through WriteReportStatus.
' Where status lives depends on the back end: the Access database, or the single SQL database
' under a prefixed table name.
Option Strict Off
Option Explicit On

Imports ARKWECommon
Imports Utilities


Partial Public Class Reports
    ''' <summary>
    ''' Server entries may be plain names, \\host names or prefix\host pairs, and domain entries are
    ''' plain names. Each Object argument is used only when it is an array. WndHandle is passed
    ''' unchanged to every report object. ABForced decides whether earlier results for these sources
    ''' are cleared before the pending check. Every exception that is not caught by an inner handler
    ''' is logged once by the outer Catch, and the run ends there.
    ''' </summary>
    Public Sub CollectBuiltinReports(ByVal strReportID As String, ByRef WndHandle As Integer, ByVal ABForced As Boolean, Optional ByRef varDomains As Object = Nothing, Optional ByRef varDomainsUserName As Object = Nothing, Optional ByRef VarDomainPassword As Object = Nothing, Optional ByRef varServers As Object = Nothing, Optional ByRef varServerUserName As Object = Nothing, Optional ByRef VarServerPassword As Object = Nothing, Optional ByRef varGroups As Object = Nothing)
        ''Option detailed Reports on built-in tables''
        Dim g_UserList() As Object = Nothing
        ' Like g_UserList above, these arrays start as Nothing and grow with ReDim Preserve to one
        ' slot more than their count. After two additions an array has indexes 0 to 2, and index 2
        ' stays empty. DomainName holds pending domains. lupline and rupline hold display names
        ' and prefixes for browser-service enumeration.
        Dim DomainName() As Object = Nothing
        Dim lupline() As Object = Nothing
        Dim rupline() As Object = Nothing
        Try



            ' Progress reporting and cancellation are switched on for Worker before any source is
            ' touched; the shown steps of this method never report progress or check for
            ' cancellation themselves.
            Worker.WorkerReportsProgress = True
            Worker.WorkerSupportsCancellation = True


            Dim objHandler As DataHandler
            objHandler = _dataHandler
            ' Resetting the grid's columns is best effort. Any exception is swallowed, so a grid
            ' that is missing or not ready never stops the collection.
            Try
                objHandler.GGrid.ColumnCount = 0
            Catch ex As Exception
            End Try
            ' Pending server and domain counts. As Short, anything past 32767 pending entries
            ' would overflow, and the outer Catch would log it and end the run.
            Dim serverCount, domainCount As Short
            Dim i As Short
            Dim tableIdx As Short
            serverCount = 0
            domainCount = 0


            ' Declared As Object so that the report members used below are resolved at run time.
            ' This late binding depends on Option Strict Off at the top of the file.
            Dim objReport As Object

            Dim SqlStr As String

            ' Holds the data-row filter for one source, rebuilt for every table pass.
            Dim strFilter As String

            ' Status rows are looked up and cleared where WriteReportStatus puts them: tblStatus in
            ' DbName for Access, the prefixed status table in SingleSQLDbName otherwise.
            Dim StatusDb As String, StatusTable As String
            If ADConnectionManager.BackEndDatabase = EnumDBType.AccessDB Then
                StatusDb = objHandler.DbName(".") : StatusTable = "tblStatus"
            Else
                ' The SQL status table name is one bracketed identifier: the prefix from
                ' GetSQLTablesName, then Gstr_TableTimeStamp, then tblstatus.
                StatusDb = objHandler.SingleSQLDbName(".") : StatusTable = "[" & ADConnectionManager.GetSQLTablesName & objHandler.Gstr_TableTimeStamp & "tblstatus]"
            End If

            ' Forced re-collection applies to every report except Report114. When ABForced is
            ' True, stored rows and status rows for the chosen sources are handed to Zap or
            ' ZapSQLTable first, so the pending check further down treats those sources as not yet
            ' done. With ABForced False nothing is cleared, and sources that were already recorded
            ' are skipped.
            If strReportID <> "Report114" Then
                If ABForced = True Then
                    '' if Back End Database Selected is SQL Database The Destination Database will become Sql And the Table is also changed as Single Table''
                    If ADConnectionManager.BackEndDatabase = EnumDBType.AccessDB Then
                        ' And evaluates both sides here, which does no harm because IsArray of
                        ' Nothing is False. Each non-blank server entry is then handled once for
                        ' every entry of Tables.
                        If Not IsNothing(varServers) And IsArray(varServers) Then
                            For i = 0 To UBound(varServers)
                                If Trim(varServers(i)) <> "" Then
                                    ' The doubled parentheses around Tables only group the
                                    ' expression. Every table receives the same filter for the
                                    ' current source.
                                    For tableIdx = 0 To UBound((Tables))
                                        Dim serverName As String
                                        serverName = String.Empty
                                        serverName = varServers(i)
                                        ' Worked example: \\HOST1 becomes HOST1. The Replace in
                                        ' the filter then drops any backslash that is left, so an
                                        ' entry such as CORP\HOST1 is matched as CORPHOST1. Server
                                        ' rows are told apart from domain rows by a DomainName
                                        ' holding a single space.
                                        If serverName.StartsWith("\\") Then
                                            serverName = serverName.Replace("\\", "").Trim()
                                        End If
                                        ' The filter ends with the condition BuildReportIdFilter
                                        ' builds for this report ID, so only this report's rows in
                                        ' the current table are targeted.
                                        strFilter = "DomainName = ' ' And [Server Name] = " & DatabaseHelpers.Quotes(Replace((serverName), "\", "")) & BuildReportIdFilter(strReportID)
                                        DatabaseHelpers.Zap(Tables(tableIdx), objHandler.DbName("."), strFilter)
                                        ' The status row is matched on the exact report name, so
                                        ' clearing Report1 leaves the status rows of Report10 or
                                        ' Report13. Src is compared with the entry
                                        ' exactly as given, backslashes included, while the data
                                        ' filter above uses the stripped name.
                                        DatabaseHelpers.Zap("tblStatus", objHandler.DbName("."), "Src=" & DatabaseHelpers.Quotes(varServers(i)) & " And ReportName=" & DatabaseHelpers.Quotes(strReportID))
                                    Next tableIdx
                                End If
                            Next i
                        End If
                        ' Domain rows are matched on the domain name exactly as given, with no
                        ' stripping, and the status filter uses that same name.
                        If Not IsNothing(varDomains) And IsArray(varDomains) Then
                            For i = 0 To UBound(varDomains)
                                If Trim(varDomains(i)) <> "" Then
                                    For tableIdx = 0 To UBound((Tables))
                                        strFilter = "DomainName = " & DatabaseHelpers.Quotes(varDomains(i)) & BuildReportIdFilter(strReportID)
                                        DatabaseHelpers.Zap(Tables(tableIdx), objHandler.DbName("."), strFilter)
                                        ' This status call sits inside the table loop, so it is
                                        ' issued once per entry of Tables with the same filter
                                        ' each time.
                                        DatabaseHelpers.Zap("tblStatus", objHandler.DbName("."), "Src=" & DatabaseHelpers.Quotes(varDomains(i)) & " And ReportName=" & DatabaseHelpers.Quotes(strReportID))
                                    Next tableIdx
                                End If
                            Next i
                        End If
                    ElseIf ADConnectionManager.BackEndDatabase = EnumDBType.SqlDB Then

                        ' This branch mirrors the Access one. Data rows are targeted in the
                        ' database named by GetSQLDBName, while status rows are targeted in
                        ' StatusTable inside StatusDb, which is SingleSQLDbName.
                        If Not IsNothing(varServers) And IsArray(varServers) Then
                            For i = 0 To UBound(varServers)
                                If Trim(varServers(i)) <> "" Then
                                    For tableIdx = 0 To UBound((Tables))
                                        Dim serverName As String
                                        serverName = String.Empty
                                        serverName = varServers(i)
                                        If serverName.StartsWith("\\") Then
                                            serverName = serverName.Replace("\\", "").Trim()
                                        End If
                                        ' Same name handling as the Access branch: \\HOST1 becomes
                                        ' HOST1, and remaining backslashes are removed, so
                                        ' CORP\HOST1 becomes CORPHOST1.
                                        strFilter = "DomainName = ' ' And [Server Name] = " & DatabaseHelpers.Quotes(Replace(serverName, "\", "")) & BuildReportIdFilter(strReportID)

                                        ' Each table in Tables is filtered the same way in the SQL
                                        ' database before the status call for this source.
                                        DatabaseHelpers.ZapSQLTable(Tables(tableIdx), ADConnectionManager.GetSQLDBName, strFilter)

                                        ' The SQL back end keeps status in one table whose name is
                                        ' the configured prefix followed by the table timestamp
                                        ' (BR) and tblstatus, in SingleSQLDbName.
                                        DatabaseHelpers.ZapSQLTable(StatusTable, StatusDb, "Src=" & DatabaseHelpers.Quotes(varServers(i)) & " And ReportName=" & DatabaseHelpers.Quotes(strReportID))
                                    Next tableIdx
                                End If
                            Next i
                        End If
                        If Not IsNothing(varDomains) And IsArray(varDomains) Then
                            For i = 0 To UBound(varDomains)
                                If Trim(varDomains(i)) <> "" Then
                                    For tableIdx = 0 To UBound((Tables))
                                        ' Domain filtering on the SQL side matches the Access
                                        ' side. The domain name is used as passed, and the report
                                        ' ID condition is appended.
                                        strFilter = "DomainName = " & DatabaseHelpers.Quotes(varDomains(i)) & BuildReportIdFilter(strReportID)
                                        DatabaseHelpers.ZapSQLTable(Tables(tableIdx), ADConnectionManager.GetSQLDBName, strFilter)
                                        ' As in the Access branch, the status source is the domain
                                        ' name as passed in, and the status call repeats for each
                                        ' entry of Tables.
                                        DatabaseHelpers.ZapSQLTable(StatusTable, StatusDb, "Src=" & DatabaseHelpers.Quotes(varDomains(i)) & " And ReportName=" & DatabaseHelpers.Quotes(strReportID))
                                    Next tableIdx
                                End If
                            Next i
                        End If
                    End If
                End If
            End If
            ' Report114 skips both the forced clearing above and everything below.
            ' ProcessReportGroups receives the raw argument arrays, including varGroups, and this
            ' method writes no status row for it.
            If strReportID = "Report114" Then
                ProcessReportGroups(strReportID, WndHandle, ABForced, varDomains, varServers, varGroups)
                Exit Sub
            End If
            ' Report16 and Report17 also leave here, after any forced clearing has already run. No
            ' pending check or status write happens in this method for these two reports.
            If strReportID = "Report16" Or strReportID = "Report17" Then
                Dim dateT As String
                dateT = String.Empty
                ' dateT is a leading space, the day, abbreviated month and year, then a space and
                ' the current time of day. It is passed with the user name and password arguments
                ' to StartSharedFolderCollection.
                dateT = Format(Today, " dd MMM yyyy") & " " & TimeOfDay
                StartSharedFolderCollection(strReportID, WndHandle, dateT, varDomains, varServers, varDomainsUserName, VarDomainPassword, varServerUserName, VarServerPassword)
                Exit Sub
            End If
            ' A server is pending when the status table has no row for it under this exact report name.
            If Not IsNothing(varServers) And IsArray(varServers) Then
                ' Example: varServers holds HOST1, a blank and HOST2, and only HOST2 has a status
                ' row. The blank entry is skipped, and g_UserList ends as HOST1 plus one empty
                ' slot, with serverCount 1. The lookup uses the raw entry, not the stripped name
                ' the data filter used.
                For i = 0 To UBound(varServers)
                    If Trim(varServers(i)) <> "" Then
                        ' Here the report name must match exactly, as it does when clearing. A
                        ' source with any status row for this report is treated
                        ' as done and left out.
                        SqlStr = "Select ReportStatus from " & StatusTable & " Where Src=" & DatabaseHelpers.Quotes(varServers(i)) & "And ReportName=" & DatabaseHelpers.Quotes(strReportID)
                        ' HasData queries StatusDb, the same database that WriteReportStatus
                        ' targets at the end. Sources recorded by an earlier run for this report
                        ' drop out here.
                        If DatabaseHelpers.HasData(SqlStr, StatusDb) = False Then
                            serverCount = serverCount + 1
                            ReDim Preserve g_UserList(serverCount)
                            g_UserList(serverCount - 1) = varServers(i)
                        End If
                    End If
                Next i
            End If
            ' In browser-service mode, reports 2, 3, 5, 6 and 7 also build a second server list of
            ' prefix and host pairs. Each non-blank entry is split at its first backslash. Pending
            ' is judged on the \\host display name, which is also the name these reports later
            ' write their status rows under.
            If EnumMode = ServerEnumeration.BrowserService Then
                If (strReportID = "Report2" Or strReportID = "Report3" Or strReportID = "Report5" Or strReportID = "Report6" Or strReportID = "Report7") And IsArray(varServers) Then
                    Dim DispName As String, Prefixstr As String, HstName As String, Snptstr As String
                    Dim k As Long
                    k = 0

                    ' This block runs only when varServers is an array, so UBound is safe here.
                    ' Otherwise no display names are listed.
                    For i = 0 To UBound(varServers)
                        DispName = String.Empty
                        Prefixstr = String.Empty
                        HstName = String.Empty
                        If Trim(varServers(i)) <> "" Then
                            HstName = varServers(i)
                            ' Worked example: in CORP\HOST1 the first backslash is at position 5,
                            ' so DispName becomes \\HOST1 and Prefixstr becomes CORP. An entry
                            ' with no backslash leaves both empty, and its status lookup runs with
                            ' an empty Src.
                            If InStr(HstName, "\") Then
                                DispName = Mid(HstName, (InStr(HstName, "\") + 1))
                                DispName = "\\" & DispName
                                Prefixstr = Mid(HstName, 1, (InStr(HstName, "\") - 1))
                            End If
                            Snptstr = "Select ReportStatus from " & StatusTable & " Where Src=" & DatabaseHelpers.Quotes(DispName) & "And ReportName=" & DatabaseHelpers.Quotes(strReportID)
                            If DatabaseHelpers.HasData(Snptstr, StatusDb) = False Then
                                ' lupline and rupline grow together, so the display name and
                                ' prefix at each index come from the same entry. Like the other
                                ' lists, they keep one empty slot at the end.
                                k = k + 1
                                ReDim Preserve lupline(k)
                                ReDim Preserve rupline(k)
                                lupline(k - 1) = DispName
                                rupline(k - 1) = Prefixstr
                            End If
                        End If
                    Next
                End If
            End If
            ' Pending domains are gathered the same way as servers. Each is keyed on the domain
            ' name as given and checked against this exact report name.
            If Not IsNothing(varDomains) And IsArray(varDomains) Then
                For i = 0 To UBound(varDomains)
                    If Trim(varDomains(i)) <> "" Then
                        SqlStr = "Select ReportStatus from " & StatusTable & " Where Src=" & DatabaseHelpers.Quotes(varDomains(i)) & "And ReportName=" & DatabaseHelpers.Quotes(strReportID)
                        If DatabaseHelpers.HasData(SqlStr, StatusDb) = False Then
                            domainCount = domainCount + 1
                            ReDim Preserve DomainName(domainCount)
                            DomainName(domainCount - 1) = varDomains(i)
                        End If
                    End If
                Next i
            End If

            ' When no server and no domain is pending, nothing is created or recorded. lupline
            ' plays no part in this test, so in browser-service mode the raw-name check above
            ' still decides whether the run continues.
            If serverCount = 0 And domainCount = 0 Then Exit Sub

            ' Each case creates a late-bound report object with CreateObject and sets the window
            ' handle, product texts, the error log path under GStr_Path and DBFileName. DBFileName
            ' is DbName(".") in every case, whatever the back end. False goes with the server list
            ' and True with the domain list throughout. A failure inside a case is logged with a
            ' tag naming the call and does not stop the status writing below.
            Select Case strReportID
                Case "Report1"
                    Try
                        objReport = CreateObject("ARKRpt70.ARKStandardReports")
                        objReport.WndHandle = WndHandle
                        objReport.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                        objReport.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                        objReport.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                        objReport.DBFileName = objHandler.DbName(".")
                        ' Report1 makes no server call and passes only the domain list. When every
                        ' domain is already recorded, DomainName is still Nothing and is passed as
                        ' such.
                        If Not IsNothing(varDomains) And IsArray(varDomains) Then
                            objReport.GetTrustDetails(DomainName)
                        End If
                    Catch ex As Exception
                        ' The log tag names the collector that was running, so failures from
                        ' different cases can be told apart in the log.
                        WriteToLog(Err.Number, ex.Message, "ARKWE-Manager-modglob", "CollectBuiltinReports-GetTrustDetails")
                    End Try
                    ' The object reference is dropped whether or not the collector threw.
                    objReport = Nothing
                Case "Report2"
                    Try
                        objReport = CreateObject("ARKRpt70.ARKStandardReports")
                        objReport.WndHandle = WndHandle
                        objReport.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                        objReport.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                        objReport.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                        objReport.DBFileName = objHandler.DbName(".")
                        ' For Report2, servers are passed only in browser-service mode, as the
                        ' parallel lupline and rupline arrays. In any other mode this report makes
                        ' no server call.
                        If EnumMode = ServerEnumeration.BrowserService Then
                            If Not IsNothing(varServers) And IsArray(varServers) Then
                                objReport.GetADHostInfo(lupline, rupline, False)
                            End If
                        End If
                        If Not IsNothing(varDomains) And IsArray(varDomains) Then
                            ' Domains are passed as the pending DomainName list, independent of
                            ' the enumeration mode.
                            objReport.GetHostsInfo(DomainName)
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "ARKWE-Manager-modglob", "CollectBuiltinReports-GetHostsInfo")
                    End Try
                    objReport = Nothing
                Case "Report3"
                    Try
                        objReport = CreateObject("ARKRpt70.ARKStandardReports")
                        objReport.WndHandle = WndHandle
                        objReport.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                        objReport.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                        objReport.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                        objReport.DBFileName = objHandler.DbName(".")
                        ' Report3 follows the Report2 pattern. Browser-service servers go in as
                        ' display-name and prefix pairs, and domains go in as names.
                        If EnumMode = ServerEnumeration.BrowserService Then
                            If Not IsNothing(varServers) And IsArray(varServers) Then
                                objReport.GetADOSType(lupline, rupline, False)
                            End If
                        End If
                        If Not IsNothing(varDomains) And IsArray(varDomains) Then
                            objReport.GetOSType(DomainName)
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "ARKWE-Manager-modglob", "CollectBuiltinReports-GetOSType")
                    End Try
                    objReport = Nothing
                Case "Report4"
                    Try
                        objReport = CreateObject("ARKRpt70.ARKStandardReports")
                        objReport.WndHandle = WndHandle
                        objReport.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                        objReport.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                        objReport.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                        objReport.DBFileName = objHandler.DbName(".")
                        ' Report4 is domain-only, like Report1.
                        If Not IsNothing(varDomains) And IsArray(varDomains) Then
                            objReport.GetDomainInfo(DomainName)
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "ARKWE-Manager-modglob", "CollectBuiltinReports-GetDomainInfo")
                    End Try
                    objReport = Nothing
                Case "Report5"
                    Try
                        objReport = CreateObject("ARKRpt70.ARKStandardReports")
                        objReport.WndHandle = WndHandle
                        objReport.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                        objReport.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                        objReport.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                        objReport.DBFileName = objHandler.DbName(".")
                        ' Report5 follows the Report2 pattern, with the server call made only in
                        ' browser-service mode.
                        If EnumMode = ServerEnumeration.BrowserService Then
                            If Not IsNothing(varServers) And IsArray(varServers) Then
                                objReport.GetADApplicationServers(lupline, rupline, False)
                            End If
                        End If
                        If Not IsNothing(varDomains) And IsArray(varDomains) Then
                            objReport.GetApplicationServers(DomainName)
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "ARKWE-Manager-modglob", "CollectBuiltinReports-GetApplicationServers")
                    End Try
                    objReport = Nothing
                Case "Report6"
                    Try
                        objReport = CreateObject("ARKRpt70.ARKStandardReports")
                        objReport.WndHandle = WndHandle
                        objReport.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                        objReport.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                        objReport.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                        objReport.DBFileName = objHandler.DbName(".")
                        ' Report6 follows the same pattern as Report2.
                        If EnumMode = ServerEnumeration.BrowserService Then
                            If Not IsNothing(varServers) And IsArray(varServers) Then
                                objReport.GetADServiceInfo(lupline, rupline, False)
                            End If
                        End If
                        If Not IsNothing(varDomains) And IsArray(varDomains) Then
                            objReport.GetServiceInfo(DomainName)
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "ARKWE-Manager-modglob", "CollectBuiltinReports-GetServiceInfo")
                    End Try
                    objReport = Nothing
                Case "Report7"
                    Try
                        objReport = CreateObject("ARKRpt70.ARKStandardReports")
                        objReport.WndHandle = WndHandle
                        objReport.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                        objReport.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                        objReport.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                        objReport.DBFileName = objHandler.DbName(".")
                        ' Report7 follows the same pattern as Report2, and it is the last of the
                        ' five reports that use lupline and rupline.
                        If EnumMode = ServerEnumeration.BrowserService Then
                            If Not IsNothing(varServers) And IsArray(varServers) Then
                                objReport.GetADAuditStatus(lupline, rupline, False)
                            End If
                        End If
                        If Not IsNothing(varDomains) And IsArray(varDomains) Then
                            objReport.GetAuditStatus(DomainName)
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "ARKWE-Manager-modglob", "CollectBuiltinReports-GetAuditStatus")
                    End Try
                    objReport = Nothing

                Case "Report8"
                    Try
                        ' Report8 uses the users-and-groups object and sets ReportID on it. Both
                        ' the user and the group collector are called for each list, users before
                        ' groups.
                        objReport = CreateObject("ARKRpt70.UsersGroups")
                        objReport.WndHandle = WndHandle
                        objReport.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                        objReport.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                        objReport.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                        objReport.DBFileName = objHandler.DbName(".")
                        objReport.ReportID = strReportID
                        If Not IsNothing(varServers) And IsArray(varServers) Then

                            ' g_UserList is passed with its trailing empty slot. When every server
                            ' is already recorded it is still Nothing at this point.
                            objReport.GetServerUsers(g_UserList, False)
                            objReport.GetServerGroups(g_UserList, False)
                        End If
                        If Not IsNothing(varDomains) And IsArray(varDomains) Then
                            objReport.GetServerUsers(DomainName, True)
                            objReport.GetServerGroups(DomainName, True)
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "ARKWE-Manager-modglob", "CollectBuiltinReports-GetServerGroups_Report8")
                    End Try

                    objReport = Nothing

                ' Report9, Report11 and Report12 share one branch. They differ only in the
                ' ReportID handed to the object, and each calls the user collector alone.
                Case "Report9", "Report11", "Report12"
                    Try
                        objReport = CreateObject("ARKRpt70.UsersGroups")
                        objReport.WndHandle = WndHandle
                        objReport.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                        objReport.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                        objReport.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                        objReport.DBFileName = objHandler.DbName(".")
                        objReport.ReportID = strReportID
                        If Not IsNothing(varServers) And IsArray(varServers) Then
                            objReport.GetServerUsers(g_UserList, False)
                        End If
                        If Not IsNothing(varDomains) And IsArray(varDomains) Then
                            objReport.GetServerUsers(DomainName, True)
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "ARKWE-Manager-modglob", "CollectBuiltinReports-GetServerUsers_Report9")
                    End Try
                    objReport = Nothing
                ' Report13 calls the password-settings collector for the pending servers and then
                ' for the pending domains.
                Case "Report13"
                    Try
                        objReport = CreateObject("ARKRpt70.UsersGroups")
                        objReport.WndHandle = WndHandle
                        objReport.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                        objReport.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                        objReport.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                        objReport.DBFileName = objHandler.DbName(".")
                        objReport.ReportID = strReportID
                        If Not IsNothing(varServers) And IsArray(varServers) Then
                            objReport.GetPasswordSettings(g_UserList, False)
                        End If
                        If Not IsNothing(varDomains) And IsArray(varDomains) Then
                            objReport.GetPasswordSettings(DomainName, True)
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "ARKWE-Manager-modglob", "CollectBuiltinReports-GetPasswordSettings")
                    End Try
                    objReport = Nothing
                ' Report10 calls only the group collector, with the same server and domain lists
                ' as the other user reports.
                Case "Report10"
                    Try
                        objReport = CreateObject("ARKRpt70.UsersGroups")
                        objReport.WndHandle = WndHandle
                        objReport.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                        objReport.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                        objReport.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                        objReport.DBFileName = objHandler.DbName(".")
                        objReport.ReportID = strReportID
                        If Not IsNothing(varServers) And IsArray(varServers) Then
                            objReport.GetServerGroups(g_UserList, False)
                        End If
                        If Not IsNothing(varDomains) And IsArray(varDomains) Then
                            objReport.GetServerGroups(DomainName, True)
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "ARKWE-Manager-modglob", "CollectBuiltinReports-GetServerGroups_Report10")

                    End Try
                    objReport = Nothing
                ' Report15 passes the same two lists to the special-logon collector.
                Case "Report15"
                    Try
                        objReport = CreateObject("ARKRpt70.UsersGroups")
                        objReport.WndHandle = WndHandle
                        objReport.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                        objReport.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                        objReport.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                        objReport.DBFileName = objHandler.DbName(".")
                        objReport.ReportID = strReportID
                        If Not IsNothing(varServers) And IsArray(varServers) Then
                            objReport.GetSplLogonUsers(g_UserList, False)

                        End If
                        If Not IsNothing(varDomains) And IsArray(varDomains) Then
                            objReport.GetSplLogonUsers(DomainName, True)
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "ARKWE-Manager-modglob", "CollectBuiltinReports-GetSplLogonUsers")
                    End Try
                    objReport = Nothing
                ' Report301 passes the same two lists to the logged-on-users collector, again with
                ' ReportID set.
                Case "Report301"
                    Try
                        objReport = CreateObject("ARKRpt70.UsersGroups")
                        objReport.WndHandle = WndHandle
                        objReport.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                        objReport.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                        objReport.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                        objReport.DBFileName = objHandler.DbName(".")
                        objReport.ReportID = strReportID
                        If Not IsNothing(varServers) And IsArray(varServers) Then
                            objReport.GetLoggedOnUsers(g_UserList, False)
                        End If
                        If Not IsNothing(varDomains) And IsArray(varDomains) Then
                            objReport.GetLoggedOnUsers(DomainName, True)
                        End If

                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "ARKWE-Manager-modglob", "CollectBuiltinReports-GetLoggedOnUsers")
                    End Try
                    objReport = Nothing
                ' Reports 302 to 304 use a separate resources object and do not set ReportID.
                ' Report302 collects printers.
                Case "Report302"
                    Try
                        objReport = CreateObject("ARKRpt70.Resources")
                        objReport.WndHandle = WndHandle
                        objReport.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                        objReport.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                        objReport.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                        objReport.DBFileName = objHandler.DbName(".")
                        If Not IsNothing(varServers) And IsArray(varServers) Then
                            objReport.GetPrinters(g_UserList, False)
                        End If
                        If Not IsNothing(varDomains) And IsArray(varDomains) Then
                            objReport.GetPrinters(DomainName, True)
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "ARKWE-Manager-modglob", "CollectBuiltinReports-GetPrinters")
                    End Try
                    objReport = Nothing
                ' Report303 collects drives through the resources object, servers first and then
                ' domains.
                Case "Report303"
                    Try
                        objReport = CreateObject("ARKRpt70.Resources")
                        objReport.WndHandle = WndHandle
                        objReport.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                        objReport.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                        objReport.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                        objReport.DBFileName = objHandler.DbName(".")
                        If Not IsNothing(varServers) And IsArray(varServers) Then
                            objReport.GetDrives(g_UserList, False)
                        End If
                        If Not IsNothing(varDomains) And IsArray(varDomains) Then
                            objReport.GetDrives(DomainName, True)
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "ARKWE-Manager-modglob", "CollectBuiltinReports-GetDrives")
                    End Try
                    objReport = Nothing
                ' Report304 collects scheduled tasks through the resources object.
                Case "Report304"
                    Try
                        objReport = CreateObject("ARKRpt70.Resources")
                        objReport.WndHandle = WndHandle
                        objReport.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                        objReport.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                        objReport.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                        objReport.DBFileName = objHandler.DbName(".")
                        If Not IsNothing(varServers) And IsArray(varServers) Then
                            objReport.GetScheduledTasks(g_UserList, False)
                        End If
                        If Not IsNothing(varDomains) And IsArray(varDomains) Then
                            objReport.GetScheduledTasks(DomainName, True)
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "ARKWE-Manager-modglob", "CollectBuiltinReports-GetScheduledTasks")
                    End Try
                    objReport = Nothing
                ' Report305 uses a system-information object for applications and, like the
                ' resources cases, sets no ReportID.
                Case "Report305"
                    Try
                        objReport = CreateObject("ARKRpt70.SystemInfo")
                        objReport.WndHandle = WndHandle
                        objReport.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                        objReport.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                        objReport.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                        objReport.DBFileName = objHandler.DbName(".")
                        If Not IsNothing(varServers) And IsArray(varServers) Then
                            objReport.GetApplications(g_UserList, False)
                        End If
                        If Not IsNothing(varDomains) And IsArray(varDomains) Then
                            objReport.GetApplications(DomainName, True)
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "ARKWE-Manager-modglob", "CollectBuiltinReports-GetApplications")
                    End Try
                    objReport = Nothing
                ' Report318 uses the users-and-groups object but, unlike the earlier cases of that
                ' object, sets no ReportID before collecting privileges.
                Case "Report318"
                    Try
                        objReport = CreateObject("ARKRpt70.UsersGroups")
                        objReport.WndHandle = WndHandle
                        objReport.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                        objReport.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                        objReport.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                        objReport.DBFileName = objHandler.DbName(".")
                        If Not IsNothing(varServers) And IsArray(varServers) Then
                            objReport.GetPrivileges(g_UserList, False)
                        End If
                        If Not IsNothing(varDomains) And IsArray(varDomains) Then
                            objReport.GetPrivileges(DomainName, True)
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "ARKWE-Manager-modglob", "CollectBuiltinReports-GetPrivileges")
                    End Try
                    objReport = Nothing
            End Select
            ' Status is written however the Select ended. An ID with no matching Case, or a case
            ' whose collector threw, still gets its pending sources recorded, and those sources
            ' count as done on the next run unless ABForced is set. Outside browser-service mode,
            ' every pending server and domain is recorded.
            If EnumMode <> ServerEnumeration.BrowserService Then
                If serverCount > 0 And strReportID <> "Report114" Then
                    For i = 0 To (serverCount - 1)
                        If Trim(g_UserList(i)) <> "" Then

                            ' IIf evaluates both DbName and SingleSQLDbName before choosing one.
                            ' The chosen target equals StatusDb, where the pending check looked.
                            Call WriteReportStatus(g_UserList(i), strReportID, IIf(ADConnectionManager.BackEndDatabase = EnumDBType.AccessDB, objHandler.DbName("."), objHandler.SingleSQLDbName(".")), Nothing, Nothing)
                        End If
                    Next i
                End If
                ' Domains are recorded under the same names that were checked against the status
                ' table, in list order.
                If domainCount > 0 Then
                    If strReportID <> "Report114" Then
                        For i = 0 To (domainCount - 1)
                            If Trim(DomainName(i)) <> "" Then

                                Call WriteReportStatus(DomainName(i), strReportID, IIf(ADConnectionManager.BackEndDatabase = EnumDBType.AccessDB, objHandler.DbName("."), objHandler.SingleSQLDbName(".")), Nothing, Nothing)
                            End If
                        Next i
                    End If
                End If
            Else
                ' In browser-service mode, reports 2, 3, 5, 6 and 7 record servers under their
                ' \\host display names, the same key used when lupline was built.
                If strReportID = "Report2" Or strReportID = "Report3" Or strReportID = "Report5" Or strReportID = "Report6" Or strReportID = "Report7" Then
                    If Not IsNothing(lupline) Then
                        If strReportID <> "Report114" Then
                            ' The loop stops one short of UBound to skip the trailing empty slot.
                            ' With two pending entries, UBound is 2 and indexes 0 and 1 are
                            ' written.
                            For i = 0 To (UBound(lupline) - 1)
                                If Trim(lupline(i)) <> "" Then

                                    Call WriteReportStatus(lupline(i), strReportID, IIf(ADConnectionManager.BackEndDatabase = EnumDBType.AccessDB, objHandler.DbName("."), objHandler.SingleSQLDbName(".")), Nothing, Nothing)
                                End If
                            Next i
                        End If
                    End If
                    ' Domains are recorded by name, as in the other branches.
                    For i = 0 To (domainCount - 1)
                        ' When domainCount is 0 the enclosing loop makes no pass, so DomainName,
                        ' still Nothing, is never indexed.
                        If Trim(DomainName(i)) <> "" Then
                            Call WriteReportStatus(DomainName(i), strReportID, IIf(ADConnectionManager.BackEndDatabase = EnumDBType.AccessDB, objHandler.DbName("."), objHandler.SingleSQLDbName(".")), Nothing, Nothing)
                        End If
                    Next i
                Else
                    ' Other reports in browser-service mode record raw server names and domain
                    ' names, as they would outside that mode.
                    If serverCount > 0 Then
                        If strReportID <> "Report114" Then
                            For i = 0 To (serverCount - 1)
                                If Trim(g_UserList(i)) <> "" Then

                                    Call WriteReportStatus(g_UserList(i), strReportID, IIf(ADConnectionManager.BackEndDatabase = EnumDBType.AccessDB, objHandler.DbName("."), objHandler.SingleSQLDbName(".")), Nothing, Nothing)
                                End If
                            Next i
                        End If
                    End If
                    If domainCount > 0 Then
                        If strReportID <> "Report114" Then
                            For i = 0 To (domainCount - 1)
                                If Trim(DomainName(i)) <> "" Then

                                    Call WriteReportStatus(DomainName(i), strReportID, IIf(ADConnectionManager.BackEndDatabase = EnumDBType.AccessDB, objHandler.DbName("."), objHandler.SingleSQLDbName(".")), Nothing, Nothing)
                                End If
                            Next i
                        End If
                    End If
                End If
            End If
            ' Reached only when no exception escaped the outer Try.
            objHandler = Nothing
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "ARKWE-Manager-modglob", "CollectBuiltinReports")
        End Try

        ' These lists are released after the outer Try ends, on both the normal and the exception
        ' path.
        g_UserList = Nothing
        DomainName = Nothing
        lupline = Nothing


    End Sub

End Class
