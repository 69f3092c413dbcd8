' Holds two private helpers of the Reports class that work against report databases through
' late-bound ADO objects. LookupDomainHost reads the server list opened from "ARKMain.lst" and
' hands back the host name of a domain's DC row through its ByRef argument.
' RemoveReportSecurityEntries deletes stored rows for a list of folders from the output database
' named by p_OutputFile. BackEndDatabase picks the backend: Access uses a Jet connection plus Zap
' calls, and SQL uses one shared connection from OpenDBConnectionEx plus
' ZapSQLTableWithConnection. The first helper logs errors, while the second only closes its
' connection and returns.
Option Strict Off
Option Explicit On

Imports ARKWECommon.ADConnectionManager
Imports ARKWECommon
Imports IxtaVik.DBCommon
Imports Utilities.DatabaseHelpers

Partial Public Class Reports

    ''' <summary>
    ''' Returns its result only through StrDC, so the caller's value stays unchanged when the list
    ''' cannot be opened, the query fails or an error is caught.
    ''' </summary>
    Private Sub LookupDomainHost(ByVal p_Domain As String, ByRef StrDC As String)
        ' Both are declared Object and start as Nothing, so the Finally block can hand them to the
        ' close helpers even when an earlier step fails.
        Dim l_ADOCn As Object = Nothing
        Dim l_ADORs As Object = Nothing
        Try
            Dim l_FileName As String
            l_FileName = "ARKMain.lst"
            ' The list file name is resolved by CurrentPath before the connection opens; if
            ' OpenConnection returns False, nothing is queried and StrDC is left as it was.
            If OpenConnection(l_ADOCn, CurrentPath(l_FileName, True)) Then
                ' Doubles each single quote and wraps the whole value in quotes for the SQL
                ' literal, so O'Hare becomes 'O''Hare'; the parameter is ByVal, so the caller's
                ' string is untouched.
                p_Domain = "'" & Replace(p_Domain, "'", "''") & "'"
                ' Uses a forward-only, read-only server-side cursor, and only the current row is
                ' read below, so if several DC rows match one domain, the first row returned wins.
                If OpenRecordSet(l_ADORs, "Select * from tblservers where [DomainName]=" & p_Domain & "and [Server Type]='DC'", l_ADOCn, RecordsetCursorType.adOpenForwardOnly,
                RecordsetLockType.adLockReadOnly, RecordsetCursorLocation.adUseServer) Then
                    ' Reads the "Host Name" field of the current row; if the recordset has no
                    ' current row, ADO raises an error here, which lands in the Catch and leaves
                    ' StrDC unchanged.
                    StrDC = l_ADORs("Host Name").value
                End If
            End If
        Catch ex As Exception
            ' Inside a VB Catch the Err object reflects the caught exception, so its number and
            ' description are what gets logged, under the labels written here.
            WriteToLog(Err.Number, Err.Description, "reports", "CollectDomainList")
        Finally
            ' Runs on every path, closing the recordset before the connection that owns it.
            Utilities.DatabaseHelpers.CloseRecordset(l_ADORs)
            Utilities.DatabaseHelpers.CloseConnection(l_ADOCn)
        End Try
    End Sub

    ''' <summary>
    ''' FolderNames is late-bound and is indexed as a zero-based array of path strings; p_ReportID
    ''' picks which tables are cleared, and p_OutputFile names the target database for either
    ''' backend.
    ''' </summary>
    Private Sub RemoveReportSecurityEntries(ByRef p_ReportID As String, ByRef FolderNames As Object, ByRef p_OutputFile As String)
        Dim l_ADOCn As Object = Nothing
        Dim l_ADORs As Object
        ' The index is a Short, so an array whose upper bound is above 32767 overflows the loop
        ' counter and ends in the Catch.
        Dim lint_FIRow As Short
        Dim strFolderPath As String
        Dim lint_CountNewFolders As Short
        Dim l_Stemp As String

        l_Stemp = String.Empty
        lint_CountNewFolders = 0
        l_ADORs = Nothing
        Try
            ' A backend value other than Access or SQL matches neither branch, so the method
            ' returns without touching anything.
            If BackEndDatabase = BackEnd.Access Then
                ' Opens p_OutputFile directly as a Jet database; the Zap calls below receive the
                ' same file path rather than this connection object.
                l_ADOCn = CreateObject("ADODB.Connection")
                l_ADOCn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & p_OutputFile)
                ' A non-zero ADO State counts as open; if the open did not take, the loop is
                ' skipped and the method falls through to the end of the Try.
                If l_ADOCn.State Then
                    For lint_FIRow = 0 To UBound(FolderNames)
                        ' Blank or whitespace-only entries are skipped, so gaps in the array
                        ' delete nothing.
                        If Trim(FolderNames(lint_FIRow)) <> "" Then
                            ' The trailing % makes every filter below a prefix match, so C:\Data
                            ' matches C:\Data\Sub and also C:\DataOld.
                            strFolderPath = FolderNames(lint_FIRow) & "%"
                            'delete audit files first
                            If p_ReportID = "Report222" Then
                                ' Each report ID clears its own pair of tables, a main table and a
                                ' security table keyed by a separate path column, and then clears
                                ' tblStatus.
                                Zap("[tblUserGroups-Folders]", p_OutputFile, "[Folder Path] like " & Quotes(strFolderPath))
                                Zap("[tblUserGroups-FolderSecurity]", p_OutputFile, "[SecFolderPath] like " & Quotes(strFolderPath))
                                ' The status delete is narrowed by ReportName as well, so status
                                ' rows that other reports hold for the same folder survive.
                                Zap("tblStatus", p_OutputFile, "[Folder Path] like " & Quotes(strFolderPath) & " And ReportName = " & Quotes(p_ReportID))
                            ElseIf p_ReportID = "Report211" Then
                                Zap("[tblFolders-UserGroups]", p_OutputFile, "[Folder Path] like " & Quotes(strFolderPath))
                                Zap("[tblFolders-UserGroups-FolderSecurity]", p_OutputFile, "[SecFolderPath] like " & Quotes(strFolderPath))
                                Zap("tblStatus", p_OutputFile, "[Folder Path] like " & Quotes(strFolderPath) & " And ReportName = " & Quotes(p_ReportID))
                            ElseIf p_ReportID = "Report223" Then
                                ' File-level reports filter their own tables on the [Folder or
                                ' File Path] and [SecFolder/FilePath] columns, but the tblStatus
                                ' delete still filters on [Folder Path].
                                Zap("[tblUserGroups-Files]", p_OutputFile, "[Folder or File Path] like " & Quotes(strFolderPath))
                                Zap("[tblUserGroups-FileSecurity]", p_OutputFile, "[SecFolder/FilePath] like " & Quotes(strFolderPath))
                                Zap("tblStatus", p_OutputFile, "[Folder Path] like " & Quotes(strFolderPath) & " And ReportName = " & Quotes(p_ReportID))
                            ElseIf p_ReportID = "Report212" Then
                                Zap("[tblFiles-UserGroups]", p_OutputFile, "[Folder or File Path] like " & Quotes(strFolderPath))
                                Zap("[tblFiles-UserGroups-FileSecurity]", p_OutputFile, "[SecFolder/FilePath] like " & Quotes(strFolderPath))
                                Zap("tblStatus", p_OutputFile, "[Folder Path] like " & Quotes(strFolderPath) & " And ReportName = " & Quotes(p_ReportID))
                            ElseIf p_ReportID = "Report213" Then
                                ' Report213 and Report214 use the Users-FolderPermissions and
                                ' Users-EffectivePermissions tables, whose security tables are
                                ' spelled with the singular "User".
                                Zap("[tblFolders-Users-FolderPermissions]", p_OutputFile, "[Folder Path] like " & Quotes(strFolderPath))
                                Zap("[tblFolders-User-FolderPermissionsSecurity]", p_OutputFile, "[SecFolderPath] like " & Quotes(strFolderPath))
                                Zap("tblStatus", p_OutputFile, "[Folder Path] like " & Quotes(strFolderPath) & " And ReportName = " & Quotes(p_ReportID))
                            ElseIf p_ReportID = "Report214" Then
                                Zap("[tblFolders-Users-EffectivePermissions]", p_OutputFile, "[Folder Path] like " & Quotes(strFolderPath))
                                Zap("[tblFolders-User-EffectivePermissionsSecurity]", p_OutputFile, "[SecFolderPath] like " & Quotes(strFolderPath))
                                Zap("tblStatus", p_OutputFile, "[Folder Path] like " & Quotes(strFolderPath) & " And ReportName = " & Quotes(p_ReportID))
                            ElseIf p_ReportID = "Report224" Then
                                ' Report224 and Report225 clear the "Specific"
                                ' effective-permission tables, the folder set and the file set
                                ' respectively.
                                Zap("[tblFolders-Specific-EffectivePermissions]", p_OutputFile, "[Folder Path] like " & Quotes(strFolderPath))
                                Zap("[tblFolders-Specific-EffectivePermissionsSecurity]", p_OutputFile, "[SecFolderPath] like " & Quotes(strFolderPath))
                                Zap("tblStatus", p_OutputFile, "[Folder Path] like " & Quotes(strFolderPath) & " And ReportName = " & Quotes(p_ReportID))
                            ElseIf p_ReportID = "Report215" Then
                                Zap("[tblFiles-Users-EffectivePermissions]", p_OutputFile, "[Folder or File Path] like " & Quotes(strFolderPath))
                                Zap("[tblFiles-User-EffectivePermissionsSecurity]", p_OutputFile, "[SecFolder/FilePath] like " & Quotes(strFolderPath))
                                Zap("tblStatus", p_OutputFile, "[Folder Path] like " & Quotes(strFolderPath) & " And ReportName = " & Quotes(p_ReportID))
                            ElseIf p_ReportID = "Report225" Then
                                Zap("[tblFiles-Specific-EffectivePermissions]", p_OutputFile, "[Folder or File Path] like " & Quotes(strFolderPath))
                                Zap("[tblFiles-Specific-EffectivePermissionsSecurity]", p_OutputFile, "[SecFolder/FilePath] like " & Quotes(strFolderPath))
                                Zap("tblStatus", p_OutputFile, "[Folder Path] like " & Quotes(strFolderPath) & " And ReportName = " & Quotes(p_ReportID))
                            ElseIf IsSearchReport Then
                                If IsAuditReport = False Then
                                    ' These deletes are keyed by the task name in ReportName
                                    ' rather than by folder, so they repeat unchanged on each
                                    ' folder iteration; after the first pass they match nothing
                                    ' new.
                                    Zap("[tblFolders-PowerSearch-Property]", p_OutputFile, "[TaskName]=" & Quotes(ReportName))
                                    Zap("[tblFolders-PowerSearch-Security]", p_OutputFile, "[TaskName]=" & Quotes(ReportName))
                                    Zap("tblStatus", p_OutputFile, "[Folder Path] like " & Quotes(strFolderPath) & " And ReportName = " & Quotes(p_ReportID))
                                Else
                                    ' Audit search reports clear the AuditPowerSearch tables
                                    ' instead, still keyed by ReportName, and their status rows
                                    ' are still removed per folder.
                                    Zap("[tblFolders-AuditPowerSearch-Property]", p_OutputFile, "[TaskName]=" & Quotes(ReportName))
                                    Zap("[tblFolders-AuditPowerSearch-Security]", p_OutputFile, "[TaskName]=" & Quotes(ReportName))
                                    Zap("tblStatus", p_OutputFile, "[Folder Path] like " & Quotes(strFolderPath) & " And ReportName = " & Quotes(p_ReportID))
                                End If
                            End If
                        End If
                    Next lint_FIRow
                    ' After every folder is processed, the connection is closed and the method
                    ' returns at once, skipping the SQL branch.
                    l_ADOCn.Close()
                    Exit Sub
                End If
            ElseIf BackEndDatabase = BackEnd.SQL Then
                ' In this branch l_ADORs holds the connection returned by OpenDBConnectionEx, and
                ' every delete below reuses it; if the open fails, the loop is skipped.
                If OpenDBConnectionEx(l_ADORs, p_OutputFile) Then
                    For lint_FIRow = 0 To UBound(FolderNames)
                        If Trim(FolderNames(lint_FIRow)) <> "" Then
                            ' Same prefix pattern as the Access branch, so one folder entry
                            ' removes its whole subtree and any sibling that shares the prefix.
                            strFolderPath = FolderNames(lint_FIRow) & "%"
                            'delete audit files first
                            If p_ReportID = "Report222" Then
                                ' Each SQL table name is built from GetSQLTablesName, then the
                                ' timestamp from _dataHandler, then the base name, all in one pair
                                ' of brackets, e.g. prefix P_ and stamp 07 give
                                ' [P_07tblUserGroups-Folders] in the database from GetSQLDBName.
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblUserGroups-Folders]", GetSQLDBName() _
                                                          , "[Folder Path] like " & Quotes(strFolderPath))
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblUserGroups-FolderSecurity]", GetSQLDBName() _
                                                          , "[SecFolderPath] like " & Quotes(strFolderPath))
                                ' tblStatus gets the same prefix and timestamp, so each
                                ' timestamped set of tables has its own status table, filtered by
                                ' folder and report ID as in the Access branch.
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblStatus]", GetSQLDBName() _
                                                          , "[Folder Path] like " & Quotes(strFolderPath) & " And ReportName = " & Quotes(p_ReportID))
                            ElseIf p_ReportID = "Report211" Then
                                ' The per-report table pairs and filter columns match the Access
                                ' branch one for one; only the naming and the shared connection
                                ' differ.
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                      "tblFolders-UserGroups]", GetSQLDBName() _
                                                      , "[Folder Path] like " & Quotes(strFolderPath))
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblFolders-UserGroups-FolderSecurity]", GetSQLDBName() _
                                                          , "[SecFolderPath] like " & Quotes(strFolderPath))
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblStatus]", GetSQLDBName() _
                                                          , "[Folder Path] like " & Quotes(strFolderPath) & " And ReportName = " & Quotes(p_ReportID))
                            ElseIf p_ReportID = "Report223" Then
                                ' Report223 is file-level, so the two data tables filter on the
                                ' file-path columns while tblStatus keeps [Folder Path].
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblUserGroups-Files]", GetSQLDBName() _
                                                          , "[Folder or File Path] like " & Quotes(strFolderPath))
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblUserGroups-FileSecurity]", GetSQLDBName() _
                                                          , "[SecFolder/FilePath] like " & Quotes(strFolderPath))
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblStatus]", GetSQLDBName() _
                                                          , "[Folder Path] like " & Quotes(strFolderPath) & " And ReportName = " & Quotes(p_ReportID))
                            ElseIf p_ReportID = "Report212" Then
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblFiles-UserGroups]", GetSQLDBName() _
                                                          , "[Folder or File Path] like " & Quotes(strFolderPath))
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblFiles-UserGroups-FileSecurity]", GetSQLDBName() _
                                                          , "[SecFolder/FilePath] like " & Quotes(strFolderPath))
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblStatus]", GetSQLDBName() _
                                                          , "[Folder Path] like " & Quotes(strFolderPath) & " And ReportName = " & Quotes(p_ReportID))
                            ElseIf p_ReportID = "Report213" Then
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblFolders-Users-FolderPermissions]", GetSQLDBName() _
                                                          , "[Folder Path] like " & Quotes(strFolderPath))
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblFolders-User-FolderPermissionsSecurity]", GetSQLDBName() _
                                                          , "[SecFolderPath] like " & Quotes(strFolderPath))
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblStatus]", GetSQLDBName() _
                                                          , "[Folder Path] like " & Quotes(strFolderPath) & " And ReportName = " & Quotes(p_ReportID))
                            ElseIf p_ReportID = "Report214" Then
                                ' Report214 follows the same three-step order as the other IDs:
                                ' main table, then security table, then its status rows.
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblFolders-Users-EffectivePermissions]", GetSQLDBName() _
                                                          , "[Folder Path] like " & Quotes(strFolderPath))
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblFolders-User-EffectivePermissionsSecurity]", GetSQLDBName() _
                                                          , "[SecFolderPath] like " & Quotes(strFolderPath))
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                      "tblStatus]", GetSQLDBName() _
                                                      , "[Folder Path] like " & Quotes(strFolderPath) & " And ReportName = " & Quotes(p_ReportID))
                            ElseIf p_ReportID = "Report224" Then
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblFolders-Specific-EffectivePermissions]", GetSQLDBName() _
                                                          , "[Folder Path] like " & Quotes(strFolderPath))
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblFolders-Specific-EffectivePermissionsSecurity]", GetSQLDBName() _
                                                          , "[SecFolderPath] like " & Quotes(strFolderPath))
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblStatus]", GetSQLDBName() _
                                                          , "[Folder Path] like " & Quotes(strFolderPath) & " And ReportName = " & Quotes(p_ReportID))
                            ElseIf p_ReportID = "Report215" Then
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblFiles-Users-EffectivePermissions]", GetSQLDBName() _
                                                          , "[Folder or File Path] like " & Quotes(strFolderPath))
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblFiles-User-EffectivePermissionsSecurity]", GetSQLDBName() _
                                                          , "[SecFolder/FilePath] like " & Quotes(strFolderPath))
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblStatus]", GetSQLDBName() _
                                                          , "[Folder Path] like " & Quotes(strFolderPath) & " And ReportName = " & Quotes(p_ReportID))
                            ElseIf p_ReportID = "Report225" Then
                                ' Report225 is the last explicit ID; any other ID reaches the
                                ' search-report check below.
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblFiles-Specific-EffectivePermissions]", GetSQLDBName() _
                                                          , "[Folder or File Path] like " & Quotes(strFolderPath))
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblFiles-Specific-EffectivePermissionsSecurity]", GetSQLDBName() _
                                                          , "[SecFolder/FilePath] like " & Quotes(strFolderPath))
                                ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblStatus]", GetSQLDBName() _
                                                          , "[Folder Path] like " & Quotes(strFolderPath) & " And ReportName = " & Quotes(p_ReportID))
                                'end of auditfiles
                                ' files deleting for search reports
                            ElseIf IsSearchReport Then
                                If IsAuditReport = False Then
                                    ' Non-audit search results are removed by task name from the
                                    ' prefixed PowerSearch tables, with the same repetition across
                                    ' folders as in the Access branch.
                                    ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblFolders-PowerSearch-Property]", GetSQLDBName() _
                                                          , "[TaskName]=" & Quotes(ReportName))
                                    ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblFolders-PowerSearch-Security]", GetSQLDBName() _
                                                          , "[TaskName]=" & Quotes(ReportName))
                                    ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblStatus]", GetSQLDBName() _
                                                          , "[Folder Path] like " & Quotes(strFolderPath) & " And ReportName = " & Quotes(p_ReportID))
                                Else
                                    ' The audit variant targets the prefixed AuditPowerSearch
                                    ' tables, and its status delete is again scoped by folder and
                                    ' report ID.
                                    ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblFolders-AuditPowerSearch-Property]", GetSQLDBName() _
                                                          , "[TaskName]=" & Quotes(ReportName))
                                    ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblFolders-AuditPowerSearch-Security]", GetSQLDBName() _
                                                          , "[TaskName]=" & Quotes(ReportName))
                                    ZapSQLTableWithConnection(l_ADORs, "[" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp &
                                                          "tblStatus]", GetSQLDBName() _
                                                          , "[Folder Path] like " & Quotes(strFolderPath) & " And ReportName = " & Quotes(p_ReportID))
                                End If
                            End If 'report type check
                        End If '<>""
                    Next lint_FIRow
                End If
                ' Called whether or not OpenDBConnectionEx succeeded, so the close helper can also
                ' receive a connection that never opened.
                CloseDBConnectionEx(l_ADORs)
            End If
        Catch ex As Exception
            ' The exception is neither logged nor rethrown; cleanup depends on the backend, and
            ' the caller sees a normal return.
            If BackEndDatabase = BackEnd.Access Then
                ' The Access connection may still be Nothing if CreateObject failed, and may be
                ' closed if Open failed, so both are checked before Close.
                If Not (l_ADOCn Is Nothing) Then
                    If l_ADOCn.State Then
                        l_ADOCn.Close()
                    End If
                End If
                ' Drops the reference on every Access error path, whether or not the connection
                ' was open.
                l_ADOCn = Nothing
            ElseIf BackEndDatabase = BackEnd.SQL Then
                ' On SQL errors the shared connection is closed the same way as on the normal
                ' path.
                CloseDBConnectionEx(l_ADORs)
            End If
        End Try
    End Sub
End Class
