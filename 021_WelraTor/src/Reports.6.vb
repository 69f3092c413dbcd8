' Collects report data for selected servers and domains and records which sources are finished, so
' later calls skip them. Shared-folder, file, power-search, group and shared-folder-collection
' reports are handed to their own routines, and the call returns there. For every other report, a
' forced call first deletes earlier data and status rows. Each server or domain that has no status
' row for the report is then queued. A late-bound COM component chosen by the report ID receives
' the queues, and afterwards a status row is written for each queued source. The status database
' and table chosen at the top are used both for the lookups and for the status deletes, and
' WriteReportStatus is given the matching database, so each run sees the rows the previous run
' wrote.
Imports ARKWECommon
Imports Utilities

Partial Public Class Reports

    ''' <summary>
    ''' varServers and varDomains are arrays of names, and any entry that trims to blank is skipped
    ''' everywhere. WndHandle is passed to every collector, and collectionstatus goes only to the
    ''' folder and power-search collectors. IsPowerSearch matters only for Report255 and Report256.
    ''' </summary>
    Public Sub CollectEX(ByVal strReportID As String, ByRef WndHandle As Integer, ByVal ABForced As Boolean, Optional ByRef varDomains As Object = Nothing, Optional ByRef varServers As Object = Nothing, Optional ByRef varGroups As Object = Nothing, Optional ByRef varSharedFolders As Object = Nothing, Optional ByRef collectionstatus As String = Nothing, Optional ByVal TaskName As String = Nothing, Optional ByVal IsPowerSearch As Boolean = False)
        ' Any failing statement is skipped and execution goes on with the next one, so a failed
        ' step reports no error to the caller. A failed collection step leaves status unwritten.
        On Error Resume Next
        Dim objDataHandler As DataHandler
        Dim j, i As Short
        Dim Servers, Domains As Short
        ' Server and Domain hold the queued sources for this call, filled only with entries that
        ' have no status row yet.
        Dim Server() As Object
        Dim Domain() As Object
        ' These two arrays are filled in step, so the same index holds the "\\"-prefixed host part
        ' and the text before the backslash of one varServers entry.
        Dim ADServerGroupPhDominCollection() As Object
        Dim ADGroupPhDominCollection() As Object
        Dim ADServerGroupPhDominCollectionCount As Long
        Dim ZapString As String
        Dim ServerName, strCollectionDate As String
        Dim oSegObj As Object
        Dim strTaskName, strServerName, strDomainName As String
        ' Status rows are looked up and cleared where WriteReportStatus puts them: tblStatus in
        ' DbName for Access, the prefixed status table in SingleSQLDbName otherwise.
        Dim StatusDb, StatusTable As String
        ' A local reference to the shared data handler, used for database names and released at
        ' the end.
        objDataHandler = _dataHandler
        If ADConnectionManager.BackEndDatabase = ADBackendDBEnumEX.ADDBAccessKit Then
            StatusDb = objDataHandler.DbName(".") : StatusTable = "tblStatus"
        Else
            StatusDb = objDataHandler.SingleSQLDbName(".") : StatusTable = "[" & ADConnectionManager.GetSQLTablesName() & objDataHandler.Gstr_TableTimeStamp & "tblstatus]"
        End If
        ' The grid's columns are reset before any collection starts.
        objDataHandler.GGrid.ColumnCount = 0
        Servers = 0
        Domains = 0

        ' These report IDs go to the shared-folder collector with the folder object type, and the
        ' IDs at the next branch use the file type. Each branch returns at once, so the forced
        ' deletes, status lookups and status writes below never run for them.
        If strReportID = "Report222" Or strReportID = "Report211" Or strReportID = "Report213" Or strReportID = "Report214" Or strReportID = "Report224" Then
            CollectSharedFolderPermissions(strReportID, WndHandle, ABForced, ObjectTypeEnum.ObjectTypeFolders, varSharedFolders, collectionstatus)
            Exit Sub
        ElseIf IsPowerSearch And strReportID = "Report255" Then
            CollectPermissions(ReportName, WndHandle, ABForced, ObjectTypeEnum.ObjectTypeFolders, varSharedFolders, collectionstatus)
            Exit Sub
        ElseIf IsPowerSearch And strReportID = "Report256" Then
            SearchSharedFolderPermissions(ReportName, WndHandle, ABForced, collectionstatus)
            Exit Sub
        ElseIf strReportID = "Report223" Or strReportID = "Report212" Or strReportID = "Report215" Or strReportID = "Report225" Then
            CollectSharedFolderPermissions(strReportID, WndHandle, ABForced, ObjectTypeEnum.ObjectTypeFiles, varSharedFolders, collectionstatus)
            Exit Sub
        End If

        ' Report114 is excluded because it goes to ProcessReportGroups further down, which
        ' receives ABForced itself.
        If Not strReportID = "Report114" Then
            If (ABForced) Then
                ' Forced refresh deletes earlier rows so the status checks below find nothing and
                ' every source is collected again.
                If ADConnectionManager.BackEndDatabase = ADBackendDBEnumEX.ADDBAccessKit Then
                    ' And evaluates both sides. IsArray returns False for Nothing, so an omitted
                    ' argument skips the block.
                    If Not IsNothing(varServers) And IsArray(varServers) Then
                        For j = 0 To UBound(varServers)
                            If Trim(varServers(j)) <> "" Then
                                ' Every table in Tables has this server's rows deleted. The status
                                ' delete sits inside the same loop, so it repeats once per table
                                ' with the same filter.
                                For i = 0 To UBound(Tables)
                                    ServerName = String.Empty
                                    ServerName = varServers(j)
                                    ' Every "\\" pair is removed, and the filter below also strips
                                    ' single backslashes. For example, "\\A\B" becomes "A\B" here
                                    ' and "AB" in the filter.
                                    If ServerName.StartsWith("\\") Then
                                        ServerName = ServerName.Replace("\\", "").Trim()
                                    End If
                                    ' Server-scoped data rows are matched by a DomainName of a
                                    ' single space plus the bare server name, followed by whatever
                                    ' BuildReportIdFilter returns for this report.
                                    ZapString = "[DomainName] = ' ' And [Server Name] = " & DatabaseHelpers.Quotes(Replace(ServerName, "\", "")) & BuildReportIdFilter(strReportID)
                                    DatabaseHelpers.Zap(Tables(i), objDataHandler.DbName("."), ZapString)
                                    ' Status rows are matched by the server value as given, with
                                    ' any "\\" prefix, and by this exact report name.
                                    DatabaseHelpers.Zap("tblStatus", objDataHandler.DbName("."), "Src=" & DatabaseHelpers.Quotes(varServers(j)) & " And ReportName=" & DatabaseHelpers.Quotes(strReportID))
                                Next
                            End If
                        Next
                    End If
                    ' Domain-scoped rows are matched on DomainName alone, with the report filter
                    ' appended, and the status row on the domain string as given.
                    If Not IsNothing(varDomains) And IsArray(varDomains) Then
                        For j = 0 To UBound(varDomains)
                            If Trim(varDomains(j)) <> "" Then
                                For i = 0 To UBound(Tables)
                                    DatabaseHelpers.Zap(Tables(i), objDataHandler.DbName("."), "[DomainName] = " & DatabaseHelpers.Quotes(varDomains(j)) & BuildReportIdFilter(strReportID))
                                    DatabaseHelpers.Zap("tblStatus", objDataHandler.DbName("."), "Src=" & DatabaseHelpers.Quotes(varDomains(j)) & " And ReportName=" & DatabaseHelpers.Quotes(strReportID))
                                Next
                            End If
                        Next
                    End If
                ElseIf ADConnectionManager.BackEndDatabase = ADBackendDBEnumEX.ADSQLDatabase Then
                    ' The SQL back end follows the same steps as the Access branch above.
                    If (Not IsNothing(varServers) And IsArray(varServers)) Then
                        For j = 0 To UBound(varServers)
                            If Trim(varServers(j)) <> "" Then
                                For i = 0 To UBound(Tables)
                                    strServerName = String.Empty
                                    strServerName = varServers(j)
                                    If strServerName.StartsWith("\\") Then
                                        strServerName = strServerName.Replace("\\", "").Trim()
                                    End If
                                    ZapString = "[DomainName] = ' ' And [Server Name] = " & DatabaseHelpers.Quotes(Replace(strServerName, "\", "")) & BuildReportIdFilter(strReportID)
                                    ' Data rows are deleted in the database GetSQLDBName returns,
                                    ' while status rows go to StatusDb.
                                    DatabaseHelpers.ZapSQLTable(Tables(i), ADConnectionManager.GetSQLDBName(), ZapString)
                                    ' The SQL status table name is the configured table prefix
                                    ' followed by the table timestamp (BR) and tblstatus.
                                    DatabaseHelpers.ZapSQLTable(StatusTable, StatusDb, "Src=" & DatabaseHelpers.Quotes(varServers(j)) & " And ReportName=" & DatabaseHelpers.Quotes(strReportID))
                                Next
                            End If
                        Next
                    End If
                    ' On SQL, the whole domain array is handed to DeleteDomainShareCollection
                    ' instead of being deleted per table.
                    If Not IsNothing(varDomains) And IsArray(varDomains) Then
                        DeleteDomainShareCollection(varDomains, strReportID)
                    End If
                End If
            End If
        End If
        ' Report114 gets the raw arrays and returns before any queuing or status handling.
        If strReportID = "Report114" Then
            ProcessReportGroups(strReportID, WndHandle, ABForced, varDomains, varServers, varGroups)
            Exit Sub
        ElseIf strReportID = "Report16" Or strReportID = "Report17" Then
            strCollectionDate = String.Empty
            strCollectionDate = Format(Today, " dd MMM yyyy") & " " & TimeOfDay
            StartSharedFolderCollection(strReportID, WndHandle, strCollectionDate, varDomains, varServers, Nothing, Nothing, Nothing, Nothing)
            Exit Sub
        ElseIf (Not IsNothing(varServers) And IsArray(varServers)) Then
            For j = 0 To UBound(varServers)
                If Trim(varServers(j)) <> "" Then
                    If DatabaseHelpers.HasData("Select ReportStatus from " & StatusTable & _
                        " Where Src=" & DatabaseHelpers.Quotes(varServers(j)) & _
                        "And ReportName=" & DatabaseHelpers.Quotes(strReportID), StatusDb) = False Then
                        Servers = Servers + 1
                        ' The array is sized to Servers, not Servers - 1, so it always keeps one
                        ' unset slot after the last queued name. With two servers queued, Server
                        ' spans 0 to 2 and Server(2) stays empty.
                        ReDim Preserve Server(Servers)
                        Server(Servers - 1) = varServers(j)
                    End If
                End If
            Next
        End If
        ' When EnumMode is 1, these five reports also build the paired AD queues from varServers.
        If (EnumMode = 1) Then
            If strReportID = "Report2" Or strReportID = "Report3" Or _
               strReportID = "Report5" Or strReportID = "Report6" Or _
                strReportID = "Report7" Then
                ADServerGroupPhDominCollectionCount = 0
                For j = 0 To UBound(varServers)
                    strTaskName = String.Empty
                    strServerName = String.Empty
                    strDomainName = String.Empty
                    If Trim(varServers(j)) <> "" Then
                        strDomainName = varServers(j)
                        ' An entry is split at its first backslash. For "X\Y", strTaskName becomes
                        ' "\\Y" and strServerName becomes "X". An entry without a backslash leaves
                        ' both empty.
                        If InStr(strDomainName, "\", CompareMethod.Binary) <> 0 Then
                            strTaskName = Mid(strDomainName, InStr(strDomainName, "\", CompareMethod.Binary) + 1)
                            strTaskName = "\\" & strTaskName
                            strServerName = Mid(strDomainName, 1, InStr(strDomainName, "\", CompareMethod.Binary) - 1)
                        End If
                        ' The lookup uses the "\\"-prefixed task name, which is the same value the
                        ' status write in the EnumMode 1 branch stores, so a collected host is not
                        ' queued twice.
                        If Not DatabaseHelpers.HasData("Select ReportStatus from " & StatusTable & _
                            " Where Src=" & DatabaseHelpers.Quotes(strTaskName) & _
                            "And ReportName=" & DatabaseHelpers.Quotes(strReportID), StatusDb) Then
                            ADServerGroupPhDominCollectionCount = ADServerGroupPhDominCollectionCount + 1
                            ' Both arrays are resized together to keep their indexes aligned, and
                            ' each keeps one spare empty slot at the end.
                            ReDim Preserve ADServerGroupPhDominCollection(ADServerGroupPhDominCollectionCount)
                            ReDim Preserve ADGroupPhDominCollection(ADServerGroupPhDominCollectionCount)
                            ADServerGroupPhDominCollection(ADServerGroupPhDominCollectionCount - 1) = strTaskName
                            ADGroupPhDominCollection(ADServerGroupPhDominCollectionCount - 1) = strServerName
                        End If
                    End If
                Next
            End If
        End If
        ' Domains are queued the same way, keyed on the domain string exactly as given.
        If Not IsNothing(varDomains) And IsArray(varDomains) Then
            For j = 0 To UBound(varDomains)
                If Trim(varDomains(j)) <> "" Then
                    If DatabaseHelpers.HasData("Select ReportStatus from " & StatusTable & _
                        " Where Src=" & DatabaseHelpers.Quotes(varDomains(j)) & _
                        "And ReportName=" & DatabaseHelpers.Quotes(strReportID), StatusDb) = False Then
                        Domains = Domains + 1
                        ReDim Preserve Domain(Domains)
                        Domain(Domains - 1) = varDomains(j)
                    End If
                End If
            Next
        End If
        ' If nothing is queued, the call returns without creating any component and without
        ' writing status.
        If Servers = 0 And Domains = 0 Then Exit Sub
        ' Errors left by the deletes and lookups above are cleared, so only an error raised during
        ' collection blocks the status writes.
        Err.Clear()
        Select Case strReportID
            Case "Report1"
                ' Each case creates a late-bound COM object by its ProgID and sets the window
                ' handle, the error log path under GStr_Path and the database file. It then passes
                ' the queues, and the reference is dropped at the end of the case. If CreateObject
                ' fails, the member calls fail as well, Err stays set and no status is written.
                oSegObj = CreateObject("NTFSSecurityAuditorRPT.ARKStandardReports")
                oSegObj.WndHandle = WndHandle
                oSegObj.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                oSegObj.DBFileName = objDataHandler.DbName(".")
                If Not IsNothing(varDomains) And IsArray(varDomains) Then
                    ' Report1 and Report4 use only the domain queue.
                    oSegObj.GetTrustDetails(Domain)
                End If
                oSegObj = Nothing
            Case "Report2"
                oSegObj = CreateObject("NTFSSecurityAuditorRPT.ARKStandardReports")
                oSegObj.WndHandle = WndHandle
                oSegObj.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                oSegObj.DBFileName = objDataHandler.DbName(".")
                If EnumMode = 1 Then
                    If (Not IsNothing(varServers) And IsArray(varServers)) Then
                        ' The AD method gets the paired arrays and False. In other modes, only the
                        ' domain queue reaches this component.
                        oSegObj.GetADHostInfo(ADServerGroupPhDominCollection, ADGroupPhDominCollection, False)
                    End If
                End If
                If Not IsNothing(varDomains) And IsArray(varDomains) Then
                    oSegObj.GetHostsInfo(Domain)
                End If
                oSegObj = Nothing
            Case "Report3"
                oSegObj = CreateObject("NTFSSecurityAuditorRPT.ARKStandardReports")
                oSegObj.WndHandle = WndHandle
                oSegObj.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                oSegObj.DBFileName = objDataHandler.DbName(".")
                If EnumMode = 1 Then
                    If (Not IsNothing(varServers) And IsArray(varServers)) Then
                        oSegObj.GetADOSType(ADServerGroupPhDominCollection, ADGroupPhDominCollection, False)
                    End If
                End If
                If Not IsNothing(varDomains) And IsArray(varDomains) Then
                    oSegObj.GetOSType(Domain)
                End If
                oSegObj = Nothing
            Case "Report4"
                oSegObj = CreateObject("NTFSSecurityAuditorRPT.ARKStandardReports")
                oSegObj.WndHandle = WndHandle
                oSegObj.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                oSegObj.DBFileName = objDataHandler.DbName(".")
                If Not IsNothing(varDomains) And IsArray(varDomains) Then
                    oSegObj.GetDomainInfo(Domain)
                End If
                oSegObj = Nothing
            Case "Report5"
                oSegObj = CreateObject("NTFSSecurityAuditorRPT.ARKStandardReports")
                oSegObj.WndHandle = WndHandle
                oSegObj.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                oSegObj.DBFileName = objDataHandler.DbName(".")
                If (EnumMode = 1) Then
                    If (Not IsNothing(varServers) And IsArray(varServers)) Then
                        oSegObj.GetADApplicationServers(ADServerGroupPhDominCollection, ADGroupPhDominCollection, False)
                    End If
                End If
                If Not IsNothing(varDomains) And IsArray(varDomains) Then
                    oSegObj.GetApplicationServers(Domain)
                End If
                oSegObj = Nothing
            Case "Report6"
                oSegObj = CreateObject("NTFSSecurityAuditorRPT.ARKStandardReports")
                oSegObj.WndHandle = WndHandle
                oSegObj.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                oSegObj.DBFileName = objDataHandler.DbName(".")
                If (EnumMode = 1) Then
                    If (Not IsNothing(varServers) And IsArray(varServers)) Then
                        oSegObj.GetADServiceInfo(ADServerGroupPhDominCollection, ADGroupPhDominCollection, False)
                    End If
                End If
                If Not IsNothing(varDomains) And IsArray(varDomains) Then
                    oSegObj.GetServiceInfo(Domain)
                End If
                oSegObj = Nothing
            Case "Report7"
                oSegObj = CreateObject("NTFSSecurityAuditorRPT.ARKStandardReports")
                oSegObj.WndHandle = WndHandle
                oSegObj.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                oSegObj.DBFileName = objDataHandler.DbName(".")
                If EnumMode = 1 Then
                    If (Not IsNothing(varServers) And IsArray(varServers)) Then
                        oSegObj.GetADAuditStatus(ADServerGroupPhDominCollection, ADGroupPhDominCollection, False)
                    End If
                End If
                If Not IsNothing(varDomains) And IsArray(varDomains) Then
                    oSegObj.GetAuditStatus(Domain)
                End If
                oSegObj = Nothing
            Case "Report8"
                ' This component also takes product text and the report ID. In its calls, False
                ' marks the server queue and True marks the domain queue.
                oSegObj = CreateObject("ARKRpt70.UsersGroups")
                oSegObj.WndHandle = WndHandle
                oSegObj.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                oSegObj.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                oSegObj.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                oSegObj.DBFileName = objDataHandler.DbName(".")
                oSegObj.ReportID = strReportID
                If (Not IsNothing(varServers) And IsArray(varServers)) Then
                    ' Report8 collects both users and groups from each queue.
                    oSegObj.GetServerUsers(Server, False)
                    oSegObj.GetServerGroups(Server, False)
                End If
                If Not IsNothing(varDomains) And IsArray(varDomains) Then
                    oSegObj.GetServerUsers(Domain, True)
                    oSegObj.GetServerGroups(Domain, True)
                End If
                oSegObj = Nothing
            ' Three reports share one branch, and the ReportID set below is the only value that
            ' tells them apart.
            Case "Report9", "Report11", "Report12"
                oSegObj = CreateObject("ARKRpt70.UsersGroups")
                oSegObj.WndHandle = WndHandle
                oSegObj.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                oSegObj.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                oSegObj.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                oSegObj.DBFileName = objDataHandler.DbName(".")
                oSegObj.ReportID = strReportID
                If (Not IsNothing(varServers) And IsArray(varServers)) Then
                    oSegObj.GetServerUsers(Server, False)
                End If
                If Not IsNothing(varDomains) And IsArray(varDomains) Then
                    oSegObj.GetServerUsers(Domain, True)
                End If
                oSegObj = Nothing
            Case "Report13"
                oSegObj = CreateObject("ARKRpt70.UsersGroups")
                oSegObj.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                oSegObj.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                oSegObj.WndHandle = WndHandle
                oSegObj.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                oSegObj.DBFileName = objDataHandler.DbName(".")
                oSegObj.ReportID = strReportID
                If (Not IsNothing(varServers) And IsArray(varServers)) Then
                    oSegObj.GetPasswordSettings(Server, False)
                End If
                If Not IsNothing(varDomains) And IsArray(varDomains) Then
                    oSegObj.GetPasswordSettings(Domain, True)
                End If
                oSegObj = Nothing
            Case "Report10"
                oSegObj = CreateObject("ARKRpt70.UsersGroups")
                oSegObj.WndHandle = WndHandle
                oSegObj.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                oSegObj.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                oSegObj.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                oSegObj.DBFileName = objDataHandler.DbName(".")
                oSegObj.ReportID = strReportID
                If (Not IsNothing(varServers) And IsArray(varServers)) Then
                    oSegObj.GetServerGroups(Server, False)
                End If
                If Not IsNothing(varDomains) And IsArray(varDomains) Then
                    oSegObj.GetServerGroups(Domain, True)
                End If
                oSegObj = Nothing
            Case "Report15"
                oSegObj = CreateObject("ARKRpt70.UsersGroups")
                oSegObj.WndHandle = WndHandle
                oSegObj.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                oSegObj.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                oSegObj.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                oSegObj.DBFileName = objDataHandler.DbName(".")
                oSegObj.ReportID = strReportID
                If (Not IsNothing(varServers) And IsArray(varServers)) Then
                    oSegObj.GetSplLogonUsers(Server, False)
                End If
                If Not IsNothing(varDomains) And IsArray(varDomains) Then
                    oSegObj.GetSplLogonUsers(Domain, True)
                End If
                oSegObj = Nothing
            Case "Report301"
                oSegObj = CreateObject("ARKRpt70.UsersGroups")
                oSegObj.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                oSegObj.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                oSegObj.WndHandle = WndHandle
                oSegObj.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                oSegObj.DBFileName = objDataHandler.DbName(".")
                oSegObj.ReportID = strReportID
                If (Not IsNothing(varServers) And IsArray(varServers)) Then
                    oSegObj.GetLoggedOnUsers(Server, False)
                End If
                If Not IsNothing(varDomains) And IsArray(varDomains) Then
                    oSegObj.GetLoggedOnUsers(Domain, True)
                End If
                oSegObj = Nothing
            Case "Report302"
                ' The resources component gets no product text or report ID, only the handle, log
                ' path and database.
                oSegObj = CreateObject("NTFSSecurityAuditorRPT.Resources")
                oSegObj.WndHandle = WndHandle
                oSegObj.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                oSegObj.DBFileName = objDataHandler.DbName(".")
                If (Not IsNothing(varServers) And IsArray(varServers)) Then
                    oSegObj.GetPrinters(Server, False)
                End If
                If Not IsNothing(varDomains) And IsArray(varDomains) Then
                    oSegObj.GetPrinters(Domain, True)
                End If
                oSegObj = Nothing
            Case "Report303"
                oSegObj = CreateObject("NTFSSecurityAuditorRPT.Resources")
                oSegObj.WndHandle = WndHandle
                oSegObj.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                oSegObj.DBFileName = objDataHandler.DbName(".")
                If (Not IsNothing(varServers) And IsArray(varServers)) Then
                    oSegObj.GetDrives(Server, False)
                End If
                If Not IsNothing(varDomains) And IsArray(varDomains) Then
                    oSegObj.GetDrives(Domain, True)
                End If
                oSegObj = Nothing
            Case "Report304"
                oSegObj = CreateObject("NTFSSecurityAuditorRPT.Resources")
                oSegObj.WndHandle = WndHandle
                oSegObj.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                oSegObj.DBFileName = objDataHandler.DbName(".")
                If (Not IsNothing(varServers) And IsArray(varServers)) Then
                    oSegObj.GetScheduledTasks(Server, False)
                End If
                If Not IsNothing(varDomains) And IsArray(varDomains) Then
                    oSegObj.GetScheduledTasks(Domain, True)
                End If
                oSegObj = Nothing
            Case "Report305"
                ' The system-info component collects installed applications, with the same
                ' server/False and domain/True convention.
                oSegObj = CreateObject("ARKRpt70.SystemInfo")
                oSegObj.WndHandle = WndHandle
                oSegObj.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                oSegObj.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                oSegObj.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                oSegObj.DBFileName = objDataHandler.DbName(".")
                If (Not IsNothing(varServers) And IsArray(varServers)) Then
                    oSegObj.GetApplications(Server, False)
                End If
                If Not IsNothing(varDomains) And IsArray(varDomains) Then
                    oSegObj.GetApplications(Domain, True)
                End If
                oSegObj = Nothing
            Case "Report318"
                oSegObj = CreateObject("ARKRpt70.UsersGroups")
                oSegObj.WndHandle = WndHandle
                oSegObj.ProductName = "Admin Report Kit for Windows Enterprise v9.0"
                oSegObj.ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
                oSegObj.ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
                oSegObj.DBFileName = objDataHandler.DbName(".")
                If (Not IsNothing(varServers) And IsArray(varServers)) Then
                    ' Report318 calls GetPrivileges without setting ReportID.
                    oSegObj.GetPrivileges(Server, False)
                End If
                If Not IsNothing(varDomains) And IsArray(varDomains) Then
                    oSegObj.GetPrivileges(Domain, True)
                End If
                oSegObj = Nothing
        End Select
        ' Status is written only for sources queued above, and only when collection raised no
        ' error. If that write fails, the next call collects the source again.
        If Err.Number <> 0 Then Exit Sub
        ' Outside EnumMode 1, one status row is written per queued server and domain, using the
        ' name as given with any "\\" prefix. This matches how the lookups above find it.
        If EnumMode <> 1 Then
            If Servers > 0 Then
                If Not strReportID = "Report114" Then
                    For j = 0 To Servers - 1
                        If Trim(Server(j)) <> "" Then
                            ' IIf evaluates both DbName and SingleSQLDbName before choosing one.
                            ' The choice follows the same back-end test as StatusDb, so the next
                            ' lookup reads these rows.
                            WriteReportStatus(Server(j), strReportID, IIf(ADConnectionManager.BackEndDatabase = ADBackendDBEnumEX.ADDBAccessKit, objDataHandler.DbName("."), objDataHandler.SingleSQLDbName(".")), Nothing, Nothing)
                        End If
                    Next
                End If
            End If
            If Domains > 0 Then
                If Not strReportID = "Report114" Then
                    For j = 0 To Domains - 1
                        If Trim(Domain(j)) <> "" Then
                            WriteReportStatus(Domain(j), strReportID, IIf(ADConnectionManager.BackEndDatabase = ADBackendDBEnumEX.ADDBAccessKit, objDataHandler.DbName("."), objDataHandler.SingleSQLDbName(".")), Nothing, Nothing)
                        End If
                    Next
                End If
            End If
        Else
            ' For these AD reports in EnumMode 1, server status is written for the "\\"-prefixed
            ' task names, and domains get a status row by name.
            If strReportID = "Report2" Or strReportID = "Report3" Or strReportID = "Report5" Or _
                strReportID = "Report6" Or strReportID = "Report7" Then
                ' In EnumMode 1, these reports record the "\\"-prefixed task names rather than the
                ' varServers entries.
                If ADServerGroupPhDominCollectionCount > 0 Then
                    If Not strReportID = "Report114" Then
                        For j = 0 To ADServerGroupPhDominCollectionCount - 1
                            If Trim(ADServerGroupPhDominCollection(j)) <> "" Then
                                WriteReportStatus(ADServerGroupPhDominCollection(j), strReportID, IIf(ADConnectionManager.BackEndDatabase = ADBackendDBEnumEX.ADDBAccessKit, objDataHandler.DbName("."), objDataHandler.SingleSQLDbName(".")), Nothing, Nothing)
                            End If
                        Next
                    End If
                End If
                ' With no queued domains, the loop runs from 0 to -1 and does nothing, so no count
                ' guard is needed here.
                For j = 0 To Domains - 1
                    If Trim(Domain(j)) <> "" Then
                        WriteReportStatus(Domain(j), strReportID, IIf(ADConnectionManager.BackEndDatabase = ADBackendDBEnumEX.ADDBAccessKit, objDataHandler.DbName("."), objDataHandler.SingleSQLDbName(".")), Nothing, Nothing)
                    End If
                Next
            Else
                ' Other reports in EnumMode 1 record status from the plain server and domain
                ' queues.
                If Servers > 0 Then
                    If Not strReportID = "Report114" Then
                        For j = 0 To Servers - 1
                            If Trim(Server(j)) <> "" Then
                                WriteReportStatus(Server(j), strReportID, IIf(ADConnectionManager.BackEndDatabase = ADBackendDBEnumEX.ADDBAccessKit, objDataHandler.DbName("."), objDataHandler.SingleSQLDbName(".")), Nothing, Nothing)
                            End If
                        Next
                    End If
                End If
                If Domains > 0 Then
                    If Not strReportID = "Report114" Then
                        For j = 0 To Domains - 1
                            If Trim(Domain(j)) <> "" Then
                                WriteReportStatus(Domain(j), strReportID, IIf(ADConnectionManager.BackEndDatabase = ADBackendDBEnumEX.ADDBAccessKit, objDataHandler.DbName("."), objDataHandler.SingleSQLDbName(".")), Nothing, Nothing)
                            End If
                        Next
                    End If
                End If
            End If
        End If
        ' References and queue arrays are released before returning.
        objDataHandler = Nothing
        Server = Nothing
        Domain = Nothing
        ADServerGroupPhDominCollection = Nothing
    End Sub

End Class
