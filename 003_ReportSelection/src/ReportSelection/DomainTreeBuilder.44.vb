' Copies a permissions report task's settings from one database to another. Folder-permission
' report options and host enumeration rows are copied every time, account rows only when
' blnAccounts is set, and shared-folder rows only when blnShares is set. Both connections are
' opened first, and every target delete and insert then runs on the target connection in one
' transaction, committed only after the last table is filled. The task mode decides which side is
' filtered by task name, and a non-empty task name is written into every copied row. Any error is
' logged, and control jumps to a cleanup block that closes recordsets and connections and rolls
' back an open transaction.
Imports ARKWECommon

Namespace ReportSelection
Partial Module DomainTreeBuilder
    ''' <summary>
    ''' Work is done only when both databases open; if either OpenDBConnectionEx call fails, nothing
    ''' is deleted or inserted. Failures are reported through the log, not to the caller.
    ''' </summary>
    Private Sub MovePermissionsReportTaskSettings(ByRef strTaskMode As String, ByRef strFromDBName As String, ByRef strToDBName As String, Optional ByVal strTaskName As String = "", Optional ByVal blnAccounts As Boolean = False, Optional ByVal blnShares As Boolean = False)
        ' The target rows are deleted and refilled inside one transaction on the target
        ' connection, so an error partway through rolls the target back to its previous rows.
        On Error GoTo Error_
        ' blnInTrans is True only between BeginTrans and CommitTrans, so the cleanup block can
        ' tell whether an error left the transaction open and must roll it back.
        Dim blnInTrans As Boolean = False
        Dim conn1 As Object, rs1_OnlyForSharedFoldersReport As Object, rs As Object
        ' conn reads from the source database and conn1 writes to the target. rs is reused as the
        ' reader for each table in turn, while rs1_OnlyForSharedFoldersReport is opened on the
        ' target only for the shared-folder copy.
        Dim conn As Object = Nothing
        conn1 = Nothing
        rs = Nothing
        rs1_OnlyForSharedFoldersReport = Nothing
        If OpenDBConnectionEx(conn, strFromDBName) Then
            If OpenDBConnectionEx(conn1, strToDBName) Then
                conn1.BeginTrans()
                blnInTrans = True
                ' Each table name is the configured prefix plus a fixed suffix, wrapped in
                ' brackets so the joined name is used as one identifier.
                Dim strSQLTable As String = "[" & ADConnectionManager.GetSQLTablesName & "InfotblAccountsList]"
                Dim strSQLTableSharedFolders As String = "[" & ADConnectionManager.GetSQLTablesName & "InfotblSharedFoldersList]"
                Dim strSQLTableHostEnumInfo As String = "[" & ADConnectionManager.GetSQLTablesName & "InfotblHostsListForObjectEnum]"
                Dim strSQLTable_OnlyForSharedFoldersReport As String = "[" & ADConnectionManager.GetSQLTablesName & "InfotblFolderPermReportLevelOptions]"
                Dim strSharedFolderSQL As String
                Dim strAccountsSQL As String
                Dim strHostsSQL As String
                Dim strFolderPermSQL As String
                ' In "Temp" mode only the named task's source rows are read, and all target rows
                ' are removed; with strTaskName "T1", only T1 rows land in emptied tables. Any
                ' other mode reads every source row and removes only that task's target rows, so
                ' other tasks' rows in the target remain.
                If strTaskMode = "Temp" Then
                    strAccountsSQL = "Select * from " & strSQLTable & " Where [TaskName] = " & Quotes(strTaskName)
                    strSharedFolderSQL = "Select * from " & strSQLTableSharedFolders & " Where [TaskName] = " & Quotes(strTaskName)
                    strHostsSQL = "Select * from " & strSQLTableHostEnumInfo & " Where [TaskName] = " & Quotes(strTaskName)
                    strFolderPermSQL = "SELECT * FROM " & strSQLTable_OnlyForSharedFoldersReport & " WHERE [TaskName] = " & Quotes(strTaskName)
                    conn1.Execute("Delete from " & strSQLTable, , adExecuteNoRecords)
                    conn1.Execute("Delete from " & strSQLTableSharedFolders, , adExecuteNoRecords)
                    conn1.Execute("Delete from " & strSQLTableHostEnumInfo, , adExecuteNoRecords)
                    conn1.Execute("DELETE FROM " & strSQLTable_OnlyForSharedFoldersReport, , adExecuteNoRecords)
                Else
                    strAccountsSQL = "Select * from " & strSQLTable
                    strSharedFolderSQL = "Select * from " & strSQLTableSharedFolders
                    strHostsSQL = "Select * from " & strSQLTableHostEnumInfo
                    strFolderPermSQL = "SELECT * FROM " & strSQLTable_OnlyForSharedFoldersReport
                    conn1.Execute("Delete from " & strSQLTable & " Where [TaskName] =" & Quotes(strTaskName), , adExecuteNoRecords)
                    conn1.Execute("Delete from " & strSQLTableSharedFolders & " Where [TaskName] =" & Quotes(strTaskName), , adExecuteNoRecords)
                    conn1.Execute("Delete from " & strSQLTableHostEnumInfo & " Where [TaskName] =" & Quotes(strTaskName), , adExecuteNoRecords)
                    conn1.Execute("DELETE FROM " & strSQLTable_OnlyForSharedFoldersReport & " WHERE [TaskName] = " & Quotes(strTaskName), , adExecuteNoRecords)
                End If
                ' Folder-permission report options are copied regardless of blnAccounts and
                ' blnShares.
                If OpenRecordsetEx(conn, rs, strFolderPermSQL) Then
                    Do While Not rs.EOF 'Move the data
                        ' A non-empty task name replaces whatever TaskName the source row had;
                        ' with an empty name the TaskName column is left out of the insert
                        ' entirely.
                        If Not ISEmpty(strTaskName) Then
                            conn1.Execute("Insert into " & strSQLTable_OnlyForSharedFoldersReport & "([TaskName],[ReportID],[Hide Identical Permissions],[Include Membership],[Include SID],[CanValidate],[SkipCollection],[ValdSMTPServer],[ValdMailBody],[ValdMailSubject],[ValdFromAddress],[ValdToAddress]) values(" & Quotes(strTaskName) & "," & Quotes(rs("ReportID").value) & "," & Quotes(rs("Hide Identical Permissions").value) & "," & Quotes(rs("Include Membership").value) & "," & Quotes(rs("Include SID").value) & "," & Quotes(rs("CanValidate").value) & "," & Quotes(rs("SkipCollection").value.ToString) & "," & Quotes(rs("ValdSMTPServer").value.ToString) & "," & Quotes(rs("ValdMailBody").value.ToString) & "," & Quotes(rs("ValdMailSubject").value.ToString) & "," & Quotes(rs("ValdFromAddress").value.ToString) & "," & Quotes(rs("ValdToAddress").value.ToString) & ")")
                        Else
                            conn1.Execute("Insert into " & strSQLTable_OnlyForSharedFoldersReport & "([ReportID],[Hide Identical Permissions],[Include Membership],[Include SID],[CanValidate],[SkipCollection],[ValdSMTPServer],[ValdMailBody],[ValdMailSubject],[ValdFromAddress],[ValdToAddress]) values(" & Quotes(rs("ReportID").value) & "," & Quotes(rs("Hide Identical Permissions").value) & "," & Quotes(rs("Include Membership").value) & "," & Quotes(rs("Include SID").value) & "," & Quotes(rs("CanValidate").value) & "," & Quotes(rs("SkipCollection").value.ToString) & "," & Quotes(rs("ValdSMTPServer").value.ToString) & "," & Quotes(rs("ValdMailBody").value.ToString) & "," & Quotes(rs("ValdMailSubject").value.ToString) & "," & Quotes(rs("ValdFromAddress").value.ToString) & "," & Quotes(rs("ValdToAddress").value.ToString) & ")")
                        End If
                        rs.MoveNext()
                    Loop
                    rs.Close()
                End If
                ' The target account rows were already deleted above, so when blnAccounts is False
                ' the target ends up without account rows for the affected task.
                If blnAccounts Then
                    If OpenRecordsetEx(conn, rs, strAccountsSQL) Then
                        Dim strServerName As String
                        Do While Not rs.EOF
                            strServerName = String.Empty
                            ' Assigning DBNull straight to a String raises a cast error, so a null
                            ' server name is mapped to Nothing before it is quoted.
                            If Not IsDBNull(rs("Server Name").value) Then
                                strServerName = rs("Server Name").value
                            Else
                                strServerName = Nothing
                            End If
                            If Not ISEmpty(strTaskName) Then
                                conn1.Execute("Insert into " & strSQLTable & "([TaskName],[ReportID],[Server Name],[Account Name]) values(" & Quotes(strTaskName) & "," & Quotes(rs("ReportID").value) & "," & Quotes(strServerName) & "," & Quotes(rs("Account Name").value) & ")")
                            Else
                                conn1.Execute("Insert into " & strSQLTable & "([ReportID],[Server Name],[Account Name]) values(" & Quotes(rs("ReportID").value) & "," & Quotes(strServerName) & "," & Quotes(rs("Account Name").value) & ")")
                            End If
                            rs.MoveNext()
                        Loop
                        rs.Close()
                    End If
                End If
                '********** Shares ************'
                If blnShares Then
                    ' As with accounts, the shared-folder target rows were deleted earlier
                    ' whatever the flag, so with blnShares False they are not refilled.
                    If OpenRecordsetEx(conn, rs, strSharedFolderSQL) Then
                        ' The WHERE 1=2 condition matches no row, so this recordset brings back
                        ' the target table's columns with no data and serves only as a shape for
                        ' AddNew and Update; shares are written through it rather than through
                        ' Execute.
                        If OpenRecordsetEx(conn1, rs1_OnlyForSharedFoldersReport, "SELECT * FROM " & strSQLTableSharedFolders & " WHERE 1=2") Then
                            Do While Not rs.EOF
                                rs1_OnlyForSharedFoldersReport.AddNew()
                                If Not ISEmpty(strTaskName) Then
                                    ' Each new row is saved with Update before the source
                                    ' advances; the two branches differ only in whether TaskName
                                    ' is set.
                                    rs1_OnlyForSharedFoldersReport("TaskName").Value = strTaskName
                                    rs1_OnlyForSharedFoldersReport("ReportID").Value = rs("ReportID").Value
                                    rs1_OnlyForSharedFoldersReport("Server Name").Value = rs("Server Name").Value
                                    rs1_OnlyForSharedFoldersReport("Folder Path").Value = rs("Folder Path").Value
                                    rs1_OnlyForSharedFoldersReport("Folder Level").Value = rs("Folder Level").Value
                                    rs1_OnlyForSharedFoldersReport("Include subFolders").Value = rs("Include subFolders").Value
                                    rs1_OnlyForSharedFoldersReport("DomainName").Value = rs("DomainName").Value
                                    rs1_OnlyForSharedFoldersReport.Update()
                                Else
                                    rs1_OnlyForSharedFoldersReport("ReportID").Value = rs("ReportID").Value
                                    rs1_OnlyForSharedFoldersReport("Server Name").Value = rs("Server Name").Value
                                    rs1_OnlyForSharedFoldersReport("Folder Path").Value = rs("Folder Path").Value
                                    rs1_OnlyForSharedFoldersReport("Folder Level").Value = rs("Folder Level").Value
                                    rs1_OnlyForSharedFoldersReport("Include subFolders").Value = rs("Include subFolders").Value
                                    rs1_OnlyForSharedFoldersReport("DomainName").Value = rs("DomainName").Value
                                    rs1_OnlyForSharedFoldersReport.Update()
                                End If
                                rs.MoveNext()
                            Loop
                            ' The target writer is closed before the source reader, and both
                            ' before the hosts step reuses rs.
                            CloseRecordset(rs1_OnlyForSharedFoldersReport, True)
                        End If
                        rs.Close()
                    End If
                End If
                '********** Hosts *********'
                If OpenRecordsetEx(conn, rs, strHostsSQL) Then
                    ' Host enumeration rows, like folder-permission options, are copied whatever
                    ' the flags.
                    Do While Not rs.EOF 'Move the data
                        If Not ISEmpty(strTaskName) Then
                            ' One of three insert forms is chosen per row. With no ProfileName,
                            ' only host, report and object type are written, and HostOption is
                            ' dropped even if present. A ProfileName adds that column, plus
                            ' HostOption when it is not null; a row with ProfileName "P" and a
                            ' null HostOption gets the five-column insert.
                            If IsDBNull(rs("ProfileName").value) Then
                                conn1.Execute("Insert into " & strSQLTableHostEnumInfo & "([TaskName],[Host Name],[Report Name],[Enum Object Type]) values(" & Quotes(strTaskName) & "," & Quotes(rs("Host Name").value) & "," & Quotes(rs("Report Name").value) & "," & Quotes(rs("Enum Object Type").value) & ")")
                            Else
                                If Not IsDBNull(rs("HostOption").value) Then
                                    conn1.Execute("Insert into " & strSQLTableHostEnumInfo & "([TaskName],[Host Name],[Report Name],[Enum Object Type],[HostOption],[ProfileName]) values(" & Quotes(strTaskName) & "," & Quotes(rs("Host Name").value.ToString) & "," & Quotes(rs("Report Name").value.ToString) & "," & Quotes(rs("Enum Object Type").value.ToString) & "," & Quotes(rs("HostOption").value.ToString) & "," & Quotes(rs("ProfileName").value.ToString) & ")")
                                Else
                                    conn1.Execute("Insert into " & strSQLTableHostEnumInfo & "([TaskName],[Host Name],[Report Name],[Enum Object Type],[ProfileName]) values(" & Quotes(strTaskName) & "," & Quotes(rs("Host Name").value.ToString) & "," & Quotes(rs("Report Name").value.ToString) & "," & Quotes(rs("Enum Object Type").value.ToString) & "," & Quotes(rs("ProfileName").value.ToString) & ")")
                                End If
                            End If
                        Else
                            ' Same three-way choice as above, without the TaskName column.
                            If IsDBNull(rs("ProfileName").value) Then
                                conn1.Execute("Insert into " & strSQLTableHostEnumInfo & "([Host Name],[Report Name],[Enum Object Type]) values(" & Quotes(rs("Host Name").value) & "," & Quotes(rs("Report Name").value) & "," & Quotes(rs("Enum Object Type").value) & ")")
                            Else
                                If Not IsDBNull(rs("HostOption").value) Then
                                    conn1.Execute("Insert into " & strSQLTableHostEnumInfo & "([Host Name],[Report Name],[Enum Object Type],[HostOption],[ProfileName]) values(" & Quotes(rs("Host Name").value) & "," & Quotes(rs("Report Name").value) & "," & Quotes(rs("Enum Object Type").value) & "," & Quotes(rs("HostOption").value.ToString) & "," & Quotes(rs("ProfileName").value) & ")")
                                Else
                                    conn1.Execute("Insert into " & strSQLTableHostEnumInfo & "([Host Name],[Report Name],[Enum Object Type],[ProfileName]) values(" & Quotes(rs("Host Name").value) & "," & Quotes(rs("Report Name").value) & "," & Quotes(rs("Enum Object Type").value) & "," & Quotes(rs("ProfileName").value) & ")")
                                End If
                            End If
                        End If
                        rs.MoveNext()
                    Loop
                    CloseRecordsetEx(rs)
                End If
                ' Committing makes the deletes and inserts of all four tables take effect
                ' together. Clearing blnInTrans right after keeps the cleanup block from rolling
                ' back a committed transaction.
                conn1.CommitTrans()
                blnInTrans = False
                CloseDBConnectionEx(conn1)
            End If
            CloseDBConnectionEx(conn)
        End If
' Reached both by falling through after a normal run and by Resume after an error, so each object
' is checked before it is closed, since it may never have been opened.
Finally_:
        If Not rs Is Nothing Then CloseRecordsetEx(rs)
        If Not rs1_OnlyForSharedFoldersReport Is Nothing Then CloseRecordsetEx(rs1_OnlyForSharedFoldersReport)
        If Not conn Is Nothing Then CloseDBConnectionEx(conn)
        ' Rollback comes before the target connection is closed because it needs that connection
        ' open; it undoes any partial deletes and inserts made on the target.
        If blnInTrans Then blnInTrans = False : conn1.RollbackTrans()
        If Not conn1 Is Nothing Then CloseDBConnectionEx(conn1)
        Exit Sub
Error_:
        ' The error number and description are logged, then Resume moves to the cleanup block, so
        ' no error reaches the caller.
        WriteToLog(Err.Number, Err.Description, "mGlob", "MoveSettingsInfoOfPermissionsReportForTaskSQL")
        Resume Finally_
    End Sub

End Module
End Namespace
