' Collects data for one report ID across a set of servers and domains, then writes a status row
' for each source it collected so that later runs skip it. Shared-folder permission reports,
' report 114 and reports 16 and 17 are handed to other methods and return early. For all other
' reports, a forced run first deletes the stored rows and status rows for the given sources.
' Sources that still have no status row are gathered into lists and passed to a late-bound COM
' collector chosen by report ID. WriteReportStatus then marks each source. BackEndDatabase chooses
' between the DbName and SingleSQLDbName databases and between the Zap and ZapSQLTable deletes.
Imports Utilities

Partial Public Class Reports

    ''' <summary>
    ''' varServers and varDomains are arrays of source names. Entries that are blank after trimming
    ''' are skipped everywhere. ABForced only controls the delete step, and is also forwarded to the
    ''' shared-folder and group handlers. varGroups goes only to ProcessReportGroups.
    ''' varSharedFolders and collectionstatus go only to CollectSharedFolderPermissions.
    ''' </summary>
    Public Sub Collect(ByVal strReportID As String, ByRef WndHandle As Integer, ByVal ABForced As Boolean, Optional ByRef varDomains As Object = Nothing, Optional ByRef varServers As Object = Nothing, Optional ByRef varGroups As Object = Nothing, Optional ByRef varSharedFolders As Object = Nothing, Optional ByRef collectionstatus As String = Nothing, Optional ByVal TaskName As String = Nothing, Optional ByVal IsPowerSearch As Boolean = False)

        ' Under On Error Resume Next a failing statement is skipped and the next one runs, and no
        ' error reaches the caller. If a CreateObject or collector call fails, the status-writing
        ' loops below still run and mark those sources as collected.
        On Error Resume Next
        Dim I As Short
        Dim Y As Short
        ' These count the sources that have no status row yet. They are also the number of filled
        ' slots in varServerNames and varDomainNames, and they bound the status-writing loops.
        Dim ServerCount As Short
        Dim DomainCount As Short
        ' These stay Nothing until the first source without a status row is found, and are then
        ' grown one slot at a time by ReDim Preserve.
        Dim varServerNames() As Object = Nothing
        Dim varDomainNames() As Object = Nothing
        Dim rpt As Object
        Dim ServerName As String
        Dim strCriteria As String
        Dim strServer As String
        Dim strSQLServer As String
        ' This counts the EnumMode 1 host list, kept apart from ServerCount because its entries
        ' are the rewritten "\\HOST" names rather than the names as passed.
        Dim RegisteredUserCount As Long
        Dim varRegisteredUsersName() As Object = Nothing
        Dim varRegisteredUsersDomain() As Object = Nothing
        Dim RegisteredUserName As String
        Dim RegisteredUserDomain As String

        Dim ReportDate As String
        ' Status rows are looked up and cleared where WriteReportStatus puts them: tblStatus in
        ' DbName for back end 0, the prefixed status table in SingleSQLDbName otherwise.
        Dim StatusDb As String
        Dim StatusTable As String

        With _dataHandler
            ' The grid column count is reset before any branch, so every early-return path below
            ' also leaves it at zero.
            .GGrid.ColumnCount = 0

            ServerCount = 0
            DomainCount = 0
            ' StatusDb and StatusTable are set before any lookup or delete, because the filter
            ' loops, the back end 1 status deletes and the status checks all rely on them.
            If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
                StatusDb = .DbName(".") : StatusTable = "tblStatus"
            Else
                ' The SQL status table name is the GetSQLTablesName prefix, then
                ' Gstr_TableTimeStamp, then "tblstatus", in brackets. With a prefix "P_" and a
                ' stamp "T1" it becomes [P_T1tblstatus].
                StatusDb = .SingleSQLDbName(".") : StatusTable = "[" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & .Gstr_TableTimeStamp & "tblstatus]"
            End If

            ' These report IDs and the ones below return before the delete, filter and status
            ' steps in this method. Forced deletion and status are left to
            ' CollectSharedFolderPermissions, which receives ABForced. Folders are the object type
            ' here and files in the next group.
            If strReportID = "Report222" Or strReportID = "Report211" Or strReportID = "Report213" Or strReportID = "Report214" Or strReportID = "Report224" Then
                CollectSharedFolderPermissions(strReportID, WndHandle, ABForced, ObjectTypeEnum.ObjectTypeFolders, varSharedFolders, collectionstatus)
                Exit Sub
            End If
            If strReportID = "Report223" Or strReportID = "Report212" Or strReportID = "Report215" Or strReportID = "Report225" Then
                CollectSharedFolderPermissions(strReportID, WndHandle, ABForced, ObjectTypeEnum.ObjectTypeFiles, varSharedFolders, collectionstatus)
                Exit Sub
            End If

            ' Report 114 skips this delete block. Its forced handling happens inside
            ' ProcessReportGroups, which gets ABForced.
            If strReportID <> "Report114" Then
                If ABForced Then
                    If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
                        ' The test uses And rather than AndAlso, so IsArray is evaluated even when
                        ' the argument is Nothing. It returns False in that case, so the loop is
                        ' still skipped.
                        If Not (IsNothing(varServers)) And (IsArray(varServers)) Then
                            For I = 0 To UBound(varServers)
                                If Not (Trim(varServers(I)) = "") Then
                                    ' Tables is a member array of table names. The same server
                                    ' criteria are applied to each table in turn.
                                    For Y = 0 To UBound(Tables)
                                        strServer = String.Empty
                                        strServer = varServers(I)
                                        If strServer.StartsWith("\\") Then
                                            strServer = strServer.Replace("\\", "").Trim()
                                        End If
                                        ' Server-level rows are told apart from domain rows by a
                                        ' DomainName of a single space. The clause returned by
                                        ' BuildReportIdFilter is appended with no separator, so it
                                        ' carries its own connector.
                                        strCriteria = "[DomainName] = ' ' And [Server Name] = " & DatabaseHelpers.Quotes(Replace(strServer, "\", "")) & BuildReportIdFilter(strReportID)
                                        ' Data rows are matched on the stripped server name. The
                                        ' status delete that follows matches the name exactly as
                                        ' passed, because the status rows are written later from
                                        ' that unmodified name.
                                        DatabaseHelpers.Zap(Tables(Y), .DbName("."), strCriteria)
                                        ' Only status rows for this exact report ID are removed.
                                        ' The status table is cleared once for each entry in
                                        ' Tables, with the same criteria each time.
                                        DatabaseHelpers.Zap("tblStatus", .DbName("."), "Src=" & DatabaseHelpers.Quotes(varServers(I)) & " And ReportName=" & DatabaseHelpers.Quotes(strReportID))
                                    Next
                                End If
                            Next
                        End If
                        ' Domain rows are removed by DomainName alone. There is no server-name
                        ' condition, so every server row stored under that domain for this report
                        ' filter goes too.
                        If Not (IsNothing(varDomains)) And (IsArray(varDomains)) Then
                            For I = 0 To UBound(varDomains)
                                If Not (Trim(varDomains(I)) = "") Then
                                    For Y = 0 To UBound(Tables)
                                        ' Here the domain name is quoted as given, with no
                                        ' backslash stripping, unlike the server case above.
                                        DatabaseHelpers.Zap(Tables(Y), .DbName("."), "[DomainName] = " & DatabaseHelpers.Quotes(varDomains(I)) & BuildReportIdFilter(strReportID))
                                        DatabaseHelpers.Zap("tblStatus", .DbName("."), "Src=" & DatabaseHelpers.Quotes(varDomains(I)) & " And ReportName=" & DatabaseHelpers.Quotes(strReportID))
                                    Next
                                End If
                            Next
                        End If
                    ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = 1 Then
                        ' Back end 1 repeats the server delete against SQL. Data rows go to the
                        ' GetSQLDBName database, while status rows go to StatusTable in StatusDb,
                        ' which is the single SQL database.
                        If Not (IsNothing(varServers)) And (IsArray(varServers)) Then
                            For I = 0 To UBound(varServers)
                                If Not (Trim(varServers(I)) = "") Then
                                    For Y = 0 To UBound(Tables)
                                        strSQLServer = String.Empty
                                        strSQLServer = varServers(I)
                                        If strSQLServer.StartsWith("\\") Then
                                            strSQLServer = strSQLServer.Replace("\\", "").Trim()
                                        End If
                                        strCriteria = "[DomainName] = ' ' And [Server Name] = " & DatabaseHelpers.Quotes(Replace(strSQLServer, "\", "")) & BuildReportIdFilter(strReportID)
                                        ' The criteria are built the same way as on the Access
                                        ' path, so the server-name normalisation is identical for
                                        ' both back ends.
                                        DatabaseHelpers.ZapSQLTable(Tables(Y), ARKWECommon.ADConnectionManager.GetSQLDBName(), strCriteria)
                                        ' As on the Access path, this status delete repeats once
                                        ' per entry in Tables with identical criteria.
                                        DatabaseHelpers.ZapSQLTable(StatusTable, StatusDb, "Src=" & DatabaseHelpers.Quotes(varServers(I)) & " And ReportName=" & DatabaseHelpers.Quotes(strReportID))
                                    Next
                                End If
                            Next
                        End If
                        ' For SQL, domain data and status removal are delegated as one call with
                        ' the whole domain array, instead of the per-table loop used for back end
                        ' 0.
                        If Not (IsNothing(varDomains)) And (IsArray(varDomains)) Then
                            DeleteDomainShareCollection(varDomains, strReportID)
                        End If
                    End If
                End If
            End If

            ' Report 114 was excluded from the delete block above and returns here. Status rows
            ' for its sources are not written by this method.
            If strReportID = "Report114" Then
                ProcessReportGroups(strReportID, WndHandle, ABForced, varDomains, varServers, varGroups)
                Exit Sub
            End If

            ' Reports 16 and 17 went through the forced delete above, but their status filtering
            ' and writing are left to StartSharedFolderCollection.
            If strReportID = "Report16" Or strReportID = "Report17" Then
                ReportDate = String.Empty
                ' The timestamp text begins with a space from the format string, followed by day,
                ' abbreviated month, year, a space and the time of day.
                ReportDate = Format(Today(), " dd MMM yyyy") & " " & TimeOfDay
                StartSharedFolderCollection(strReportID, WndHandle, ReportDate, varDomains, varServers, Nothing, Nothing, Nothing, Nothing)
                Exit Sub
            End If

            ' The filtered list keeps each server name exactly as passed, including any leading
            ' "\\". The status lookup here and WriteReportStatus below both use that same form.
            If Not (IsNothing(varServers)) And (IsArray(varServers)) Then
                For I = 0 To UBound(varServers)
                    If Not (Trim(varServers(I)) = "") Then
                        ' A server is collected only if the status table has no row for it under
                        ' this exact report ID. Sources that were already collected are skipped
                        ' unless a forced run removed their status rows first.
                        If DatabaseHelpers.HasData("Select ReportStatus from " & StatusTable & " Where Src=" & DatabaseHelpers.Quotes(varServers(I)) & "And ReportName=" & DatabaseHelpers.Quotes(strReportID), StatusDb) = False Then
                            ' ReDim Preserve to ServerCount gives ServerCount + 1 slots, so the
                            ' last slot is always empty. After two servers are found, the array
                            ' has indices 0 to 2, with 0 and 1 filled. Collectors receive the
                            ' array with that trailing empty slot.
                            ServerCount = ServerCount + 1
                            ReDim Preserve varServerNames(ServerCount)
                            varServerNames(ServerCount - 1) = varServers(I)
                        End If
                    End If
                Next
            End If

            ' EnumMode is a member flag. In mode 1, reports 2, 3, 5, 6 and 7 collect hosts from a
            ' name and domain pair list instead of the plain server list.
            If EnumMode = 1 Then
                If strReportID = "Report2" Or strReportID = "Report3" Or strReportID = "Report5" Or strReportID = "Report6" Or strReportID = "Report7" Then
                    RegisteredUserCount = 0
                    For I = 0 To UBound(varServers)
                        RegisteredUserName = String.Empty
                        RegisteredUserDomain = String.Empty
                        ServerName = String.Empty
                        If Not (Trim(varServers(I)) = "") Then
                            ServerName = varServers(I)
                            ' A "DOMAIN\HOST" entry is split at its first backslash. For example,
                            ' "CORP\PC01" yields the name "\\PC01" and the domain "CORP". An entry
                            ' without a backslash leaves both as String.Empty.
                            If InStr(ServerName, "\") <> 0 Then
                                RegisteredUserName = Mid(ServerName, InStr(ServerName, "\") + 1)
                                RegisteredUserName = "\\" & RegisteredUserName
                                RegisteredUserDomain = Mid(ServerName, 1, InStr(ServerName, "\") - 1)
                            End If
                            ' The status lookup uses the rewritten "\\HOST" name rather than the
                            ' entry as passed. Status for this list is therefore tracked apart
                            ' from the plain server list built above.
                            If DatabaseHelpers.HasData("Select ReportStatus from " & StatusTable & " Where Src=" & DatabaseHelpers.Quotes(RegisteredUserName) & "And ReportName=" & DatabaseHelpers.Quotes(strReportID), StatusDb) = False Then
                                RegisteredUserCount = RegisteredUserCount + 1
                                ' RegisteredUserCount counts its own list, separate from ServerCount. Both arrays
                                ' are resized together, so each name index lines up with the
                                ' domain at the same index, and one empty slot trails each.
                                ReDim Preserve varRegisteredUsersName(RegisteredUserCount)
                                ReDim Preserve varRegisteredUsersDomain(RegisteredUserCount)
                                varRegisteredUsersName(RegisteredUserCount - 1) = RegisteredUserName
                                varRegisteredUsersDomain(RegisteredUserCount - 1) = RegisteredUserDomain
                            End If
                        End If
                    Next
                End If
            End If

            ' Domains are filtered like servers. Each kept name is stored as passed, in a list
            ' that also carries one empty trailing slot.
            If Not (IsNothing(varDomains)) And (IsArray(varDomains)) Then
                For I = 0 To UBound(varDomains)
                    If Not (Trim(varDomains(I)) = "") Then
                        If DatabaseHelpers.HasData("Select ReportStatus from " & StatusTable & " Where Src=" & DatabaseHelpers.Quotes(varDomains(I)) & "And ReportName=" & DatabaseHelpers.Quotes(strReportID), StatusDb) = False Then
                            DomainCount = DomainCount + 1
                            ReDim Preserve varDomainNames(DomainCount)
                            varDomainNames(DomainCount - 1) = varDomains(I)
                        End If
                    End If
                Next
            End If

            ' The method ends here when every server and domain already has a status row. The
            ' EnumMode 1 list built above (count RegisteredUserCount) is not checked here.
            If ServerCount = 0 And DomainCount = 0 Then
                Exit Sub
            End If
            ' Each branch creates a late-bound COM object with CreateObject, gives it the window
            ' handle, an error log file under GStr_Path and the database file from DbName, calls
            ' the collector methods, then releases it. A report ID not listed here runs no
            ' collector, but its sources still get status rows below.
            Select Case strReportID
                Case "Report1"
                    ' rpt is declared As Object, so its properties and methods are resolved at run
                    ' time. A member the object lacks raises an error that On Error Resume Next
                    ' skips.
                    rpt = CreateObject("NTFSSecurityAuditorRPT.ARKStandardReports")
                    rpt.WndHandle = WndHandle
                    rpt.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                    ' DBFileName is always DbName("."), whichever back end is in use. Only the
                    ' status rows follow BackEndDatabase.
                    rpt.DBFileName = .DbName(".")
                    ' The guard tests the input varDomains, not DomainCount. If every domain
                    ' already has a status row, the filtered varDomainNames is still Nothing and
                    ' is passed as it is.
                    If Not (IsNothing(varDomains)) And (IsArray(varDomains)) Then
                        rpt.GetTrustDetails(varDomainNames)
                    End If
                    rpt = Nothing
                Case "Report2"
                    rpt = CreateObject("NTFSSecurityAuditorRPT.ARKStandardReports")
                    rpt.WndHandle = WndHandle
                    rpt.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                    rpt.DBFileName = .DbName(".")
                    ' For report 2, servers are collected only in EnumMode 1, through the host and
                    ' domain pair arrays. The plain filtered server list is not passed to any
                    ' collector in this branch.
                    If EnumMode = 1 Then
                        If Not (IsNothing(varServers)) And (IsArray(varServers)) Then
                            ' The paired arrays line up by index, so entry i of the names belongs
                            ' to entry i of the domains. The False argument is passed as it is on
                            ' every EnumMode 1 call.
                            rpt.GetADHostInfo(varRegisteredUsersName, varRegisteredUsersDomain, False)
                        End If
                    End If
                    If Not (IsNothing(varDomains)) And (IsArray(varDomains)) Then
                        ' Domains are always collected from the filtered domain list, whatever
                        ' EnumMode is.
                        rpt.GetHostsInfo(varDomainNames)
                    End If
                    rpt = Nothing
                Case "Report3"
                    rpt = CreateObject("NTFSSecurityAuditorRPT.ARKStandardReports")
                    rpt.WndHandle = WndHandle
                    rpt.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                    rpt.DBFileName = .DbName(".")
                    If EnumMode = 1 Then
                        If Not (IsNothing(varServers)) And (IsArray(varServers)) Then
                            ' This follows the same pattern as report 2. The host pair list is
                            ' used only in EnumMode 1, and domains always use the filtered list.
                            rpt.GetADOSType(varRegisteredUsersName, varRegisteredUsersDomain, False)
                        End If
                    End If
                    If Not (IsNothing(varDomains)) And (IsArray(varDomains)) Then
                        rpt.GetOSType(varDomainNames)
                    End If
                    rpt = Nothing
                Case "Report4"
                    rpt = CreateObject("NTFSSecurityAuditorRPT.ARKStandardReports")
                    rpt.WndHandle = WndHandle
                    rpt.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                    rpt.DBFileName = .DbName(".")
                    If Not (IsNothing(varDomains)) And (IsArray(varDomains)) Then
                        ' Report 4 collects only domains, so any servers passed in are filtered
                        ' but only receive status rows afterward.
                        rpt.GetDomainInfo(varDomainNames)
                    End If
                    rpt = Nothing
                Case "Report5"
                    rpt = CreateObject("NTFSSecurityAuditorRPT.ARKStandardReports")
                    rpt.WndHandle = WndHandle
                    rpt.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                    rpt.DBFileName = .DbName(".")
                    If EnumMode = 1 Then
                        If Not (IsNothing(varServers)) And (IsArray(varServers)) Then
                            rpt.GetADApplicationServers(varRegisteredUsersName, varRegisteredUsersDomain, False)
                        End If
                    End If
                    If Not (IsNothing(varDomains)) And (IsArray(varDomains)) Then
                        rpt.GetApplicationServers(varDomainNames)
                    End If
                    rpt = Nothing
                Case "Report6"
                    rpt = CreateObject("NTFSSecurityAuditorRPT.ARKStandardReports")
                    rpt.WndHandle = WndHandle
                    rpt.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                    rpt.DBFileName = .DbName(".")
                    If EnumMode = 1 Then
                        If Not (IsNothing(varServers)) And (IsArray(varServers)) Then
                            rpt.GetADServiceInfo(varRegisteredUsersName, varRegisteredUsersDomain, False)
                        End If
                    End If
                    If Not (IsNothing(varDomains)) And (IsArray(varDomains)) Then
                        rpt.GetServiceInfo(varDomainNames)
                    End If
                    rpt = Nothing
                Case "Report7"
                    rpt = CreateObject("NTFSSecurityAuditorRPT.ARKStandardReports")
                    rpt.WndHandle = WndHandle
                    rpt.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                    rpt.DBFileName = .DbName(".")
                    If EnumMode = 1 Then
                        If Not (IsNothing(varServers)) And (IsArray(varServers)) Then
                            rpt.GetADAuditStatus(varRegisteredUsersName, varRegisteredUsersDomain, False)
                        End If
                    End If
                    If Not (IsNothing(varDomains)) And (IsArray(varDomains)) Then
                        rpt.GetAuditStatus(varDomainNames)
                    End If
                    rpt = Nothing

                Case "Report8"
                    rpt = CreateObject("ARKRpt70.UsersGroups")
                    rpt.WndHandle = WndHandle
                    rpt.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                    rpt.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                    rpt.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                    rpt.DBFileName = .DbName(".")
                    rpt.ReportID = strReportID

                    If Not (IsNothing(varServers)) And (IsArray(varServers)) Then
                        ' Users are collected before groups for the same list, and the same order
                        ' is used for domains.
                        rpt.GetServerUsers(varServerNames, False)
                        rpt.GetServerGroups(varServerNames, False)
                    End If
                    If Not (IsNothing(varDomains)) And (IsArray(varDomains)) Then
                        rpt.GetServerUsers(varDomainNames, True)
                        rpt.GetServerGroups(varDomainNames, True)
                    End If
                    rpt = Nothing

                ' Three report IDs share one collector call. The ReportID property is the only
                ' thing that tells them apart inside the collector.
                Case "Report9", "Report11", "Report12"
                    rpt = CreateObject("ARKRpt70.UsersGroups")
                    rpt.WndHandle = WndHandle
                    rpt.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                    rpt.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                    rpt.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                    rpt.DBFileName = .DbName(".")
                    rpt.ReportID = strReportID

                    If Not (IsNothing(varServers)) And (IsArray(varServers)) Then
                        rpt.GetServerUsers(varServerNames, False)
                    End If

                    If Not (IsNothing(varDomains)) And (IsArray(varDomains)) Then
                        rpt.GetServerUsers(varDomainNames, True)
                    End If
                    rpt = Nothing

                ' Report 13 follows the same server-then-domain pattern, calling the
                ' password-settings collector with False and then True.
                Case "Report13"
                    rpt = CreateObject("ARKRpt70.UsersGroups")
                    rpt.WndHandle = WndHandle
                    rpt.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                    rpt.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                    rpt.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                    rpt.DBFileName = .DbName(".")
                    rpt.ReportID = strReportID

                    If Not (IsNothing(varServers)) And (IsArray(varServers)) Then
                        rpt.GetPasswordSettings(varServerNames, False)
                    End If
                    If Not (IsNothing(varDomains)) And (IsArray(varDomains)) Then
                        rpt.GetPasswordSettings(varDomainNames, True)
                    End If
                    rpt = Nothing

                ' Report 10 collects only groups, while report 8 above collects both users and
                ' groups.
                Case "Report10"
                    rpt = CreateObject("ARKRpt70.UsersGroups")
                    rpt.WndHandle = WndHandle
                    rpt.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                    rpt.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                    rpt.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                    rpt.DBFileName = .DbName(".")
                    rpt.ReportID = strReportID

                    If Not (IsNothing(varServers)) And (IsArray(varServers)) Then
                        rpt.GetServerGroups(varServerNames, False)
                    End If
                    If Not (IsNothing(varDomains)) And (IsArray(varDomains)) Then
                        rpt.GetServerGroups(varDomainNames, True)
                    End If

                    rpt = Nothing

                Case "Report15"
                    rpt = CreateObject("ARKRpt70.UsersGroups")
                    rpt.WndHandle = WndHandle
                    rpt.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                    rpt.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                    rpt.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                    rpt.DBFileName = .DbName(".")
                    rpt.ReportID = strReportID

                    If Not (IsNothing(varServers)) And (IsArray(varServers)) Then
                        rpt.GetSplLogonUsers(varServerNames, False)
                    End If
                    If Not (IsNothing(varDomains)) And (IsArray(varDomains)) Then
                        rpt.GetSplLogonUsers(varDomainNames, True)
                    End If

                    rpt = Nothing

                ' Logged-on users are collected with the same server-False, domain-True
                ' convention.
                Case "Report301"
                    rpt = CreateObject("ARKRpt70.UsersGroups")
                    rpt.WndHandle = WndHandle
                    rpt.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                    rpt.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                    rpt.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                    rpt.DBFileName = .DbName(".")
                    rpt.ReportID = strReportID

                    If Not (IsNothing(varServers)) And (IsArray(varServers)) Then
                        rpt.GetLoggedOnUsers(varServerNames, False)
                    End If
                    If Not (IsNothing(varDomains)) And (IsArray(varDomains)) Then
                        rpt.GetLoggedOnUsers(varDomainNames, True)
                    End If
                    rpt = Nothing
                ' The resources collector is given no product text and no report ID. The called
                ' method alone chooses what is gathered.
                Case "Report302"
                    rpt = CreateObject("NTFSSecurityAuditorRPT.Resources")
                    rpt.WndHandle = WndHandle
                    rpt.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                    rpt.DBFileName = .DbName(".")
                    If Not (IsNothing(varServers)) And (IsArray(varServers)) Then
                        rpt.GetPrinters(varServerNames, False)
                    End If
                    If Not (IsNothing(varDomains)) And (IsArray(varDomains)) Then
                        rpt.GetPrinters(varDomainNames, True)
                    End If
                    rpt = Nothing
                Case "Report303"
                    rpt = CreateObject("NTFSSecurityAuditorRPT.Resources")
                    rpt.WndHandle = WndHandle
                    rpt.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                    rpt.DBFileName = .DbName(".")
                    If Not (IsNothing(varServers)) And (IsArray(varServers)) Then
                        rpt.GetDrives(varServerNames, False)
                    End If
                    If Not (IsNothing(varDomains)) And (IsArray(varDomains)) Then
                        rpt.GetDrives(varDomainNames, True)
                    End If
                    rpt = Nothing
                Case "Report304"
                    rpt = CreateObject("NTFSSecurityAuditorRPT.Resources")
                    rpt.WndHandle = WndHandle
                    rpt.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                    rpt.DBFileName = .DbName(".")
                    If Not (IsNothing(varServers)) And (IsArray(varServers)) Then
                        rpt.GetScheduledTasks(varServerNames, False)
                    End If
                    If Not (IsNothing(varDomains)) And (IsArray(varDomains)) Then
                        rpt.GetScheduledTasks(varDomainNames, True)
                    End If
                    rpt = Nothing

                Case "Report305"
                    ' The system-information collector sets product text, but it is given no
                    ' ReportID.
                    rpt = CreateObject("ARKRpt70.SystemInfo")
                    rpt.WndHandle = WndHandle
                    rpt.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                    rpt.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                    rpt.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                    rpt.DBFileName = .DbName(".")

                    If Not (IsNothing(varServers)) And (IsArray(varServers)) Then
                        rpt.GetApplications(varServerNames, False)
                    End If
                    If Not (IsNothing(varDomains)) And (IsArray(varDomains)) Then
                        rpt.GetApplications(varDomainNames, True)
                    End If

                    rpt = Nothing

                ' This branch uses the users-and-groups class but sets no ReportID, unlike the
                ' other branches that use the same class.
                Case "Report318"
                    rpt = CreateObject("ARKRpt70.UsersGroups")
                    rpt.WndHandle = WndHandle
                    rpt.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                    rpt.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                    rpt.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                    rpt.DBFileName = .DbName(".")

                    If Not (IsNothing(varServers)) And (IsArray(varServers)) Then
                        rpt.GetPrivileges(varServerNames, False)
                    End If

                    If Not (IsNothing(varDomains)) And (IsArray(varDomains)) Then
                        rpt.GetPrivileges(varDomainNames, True)
                    End If
                    rpt = Nothing

            End Select

            ' Outside EnumMode 1, every filtered server and domain gets a status row. IIf
            ' evaluates both of its arguments, so DbName and SingleSQLDbName are both called each
            ' time before one is chosen.
            If EnumMode <> 1 Then
                If ServerCount > 0 Then
                    ' Report 114 has already returned at its own branch, so this check always
                    ' passes here.
                    If strReportID <> "Report114" Then
                        ' The loop stops at ServerCount - 1, so the trailing empty slot from ReDim
                        ' Preserve is never written.
                        For I = 0 To ServerCount - 1
                            If Not (Trim(varServerNames(I)) = "") Then
                                WriteReportStatus(varServerNames(I), strReportID, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName(".")), Nothing, Nothing)
                            End If
                        Next
                    End If
                End If

                ' Domains are marked under the same name that was used in the status lookup while
                ' the filtered list was built.
                If DomainCount > 0 Then
                    If strReportID <> "Report114" Then
                        For I = 0 To DomainCount - 1
                            If Not (Trim(varDomainNames(I)) = "") Then
                                WriteReportStatus(varDomainNames(I), strReportID, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName(".")), Nothing, Nothing)
                            End If
                        Next
                    End If
                End If

            Else
                ' For these reports in EnumMode 1, status is keyed by the "\\HOST" form, which
                ' matches the lookup made while building the list. Domains get a status row by
                ' name, as elsewhere. The loop bound is RegisteredUserCount, the size of the host list.
                If strReportID = "Report2" Or strReportID = "Report3" Or strReportID = "Report5" Or strReportID = "Report6" Or strReportID = "Report7" Then
                    If RegisteredUserCount > 0 Then
                        If strReportID <> "Report114" Then
                            For I = 0 To RegisteredUserCount - 1
                                If Not (Trim(varRegisteredUsersName(I)) = "") Then
                                    WriteReportStatus(varRegisteredUsersName(I), strReportID, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName(".")), Nothing, Nothing)
                                End If
                            Next
                        End If
                    End If
                    ' Unlike the other domain loops, this one has no Report114 check, because only
                    ' the five listed report IDs reach it.
                    If DomainCount > 0 Then
                        For I = 0 To DomainCount - 1
                            If Not (Trim(varDomainNames(I)) = "") Then
                                WriteReportStatus(varDomainNames(I), strReportID, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName(".")), Nothing, Nothing)
                            End If
                        Next
                    End If
                Else
                    ' Other reports in EnumMode 1 mark servers and domains the same way as the
                    ' non-EnumMode-1 path above.
                    If ServerCount > 0 Then
                        If strReportID <> "Report114" Then
                            For I = 0 To ServerCount - 1
                                If Not (Trim(varServerNames(I)) = "") Then
                                    WriteReportStatus(varServerNames(I), strReportID, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName(".")), Nothing, Nothing)
                                End If
                            Next
                        End If
                    End If
                    If DomainCount > 0 Then
                        If strReportID <> "Report114" Then
                            For I = 0 To DomainCount - 1
                                If Not (Trim(varDomainNames(I)) = "") Then
                                    WriteReportStatus(varDomainNames(I), strReportID, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName(".")), Nothing, Nothing)
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        End With

        ' Only paths that run through to the status step reach these resets. Every Exit Sub above
        ' leaves the locals to go out of scope instead.
        varServerNames = Nothing
        varDomainNames = Nothing
        varRegisteredUsersName = Nothing
    End Sub


End Class
