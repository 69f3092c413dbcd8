' Copies a task's report settings from one ADO database to another, all inside one transaction on
' the target. Schedule rows are always copied. Domain scan options and host lists are copied when
' a domain scan is included and a task name is given. Host input settings are copied when any of
' the three copy flags is set. Each block deletes the target rows it replaces, then reads the
' source through one shared recordset and inserts rows one by one with built SQL text. Errors jump
' to a handler that logs, rolls back and closes everything.
Imports ARKWECommon

Namespace ReportSelection
    Partial Module DomainTreeBuilder
        ''' <summary>
        ''' A targetType of "Temp" selects whole-table replacement, and any other value replaces
        ''' only the task's rows. copyHostInput and copyProfiles only decide whether host input
        ''' settings are copied; nothing else treats them differently.
        ''' </summary>
        Private Sub SaveTaskSettings(ByRef targetType As String, ByRef sourceConnectionString As String, ByRef targetConnectionString As String, ByRef includeDomainScan As Boolean, Optional ByRef taskName As String = "", Optional ByRef copyHostInput As Boolean = False, Optional ByRef copyProfiles As Boolean = False)

            ' Any failing statement stops the copy. The error is logged and the recordset and
            ' connections are closed.
            On Error GoTo SaveFailed
            Dim targetConnection As Object
            Dim list As Object = Nothing
            ' Tracks whether BeginTrans has run and CommitTrans has not, so the handler rolls back
            ' only a transaction that is still open.
            Dim inTransaction As Boolean = False
            Dim sourceConnection As Object = CreateObject("ADODB.Connection")
            targetConnection = CreateObject("ADODB.Connection")
            ' One recordset object serves all three source reads, and each loop closes it before
            ' the next OpenRecordSet.
            list = CreateObject("ADODB.Recordset")
            ' If either connection fails to open, nothing is copied and no error is raised; when
            ' only the target fails, the source is still closed below.
            If mGlob.OpenConnection(sourceConnection, sourceConnectionString) Then
                If mGlob.OpenConnection(targetConnection, targetConnectionString) Then
                    ' The deletes and the copy run in one transaction, so a failure leaves the
                    ' target as it was.
                    targetConnection.BeginTrans()
                    inTransaction = True
                    Dim selectSql, scheduleTable, scheduleTarget As String
                    ' Example: with task A and source rows for tasks A and B, "Temp" empties the
                    ' target table and copies only the A rows, while other types delete the
                    ' target's A rows and copy both source rows, each stamped with A.
                    If targetType = "Temp" Then
                        scheduleTable = "tblSchedules"
                        scheduleTarget = scheduleTable
                        selectSql = "Select * from " & scheduleTable & " Where [TaskName] = " & Quotes(taskName)
                        targetConnection.Execute("Delete from " & scheduleTarget, , adExecuteNoRecords)
                    Else
                        scheduleTable = "tblSchedules"
                        scheduleTarget = scheduleTable
                        selectSql = "Select * from " & scheduleTable
                        targetConnection.Execute("Delete from " & scheduleTarget & " Where [TaskName] =" & Quotes(taskName), , adExecuteNoRecords)
                    End If
                    ' A false return from OpenRecordSet skips this copy without error, while the
                    ' deletes above still stand and are committed.
                    If mGlob.OpenRecordSet(list, selectSql, sourceConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient) Then
                        Do While Not list.EOF
                            ' Both arms build the same column list; only whether a task name is
                            ' given changes the SQL, by adding the [TaskName] column.
                            If includeDomainScan Then
                                If Not ISEmpty(taskName) Then
                                    ' A null Host Input Option is written as an unquoted 0, while
                                    ' the other values go through Quotes.
                                    targetConnection.Execute("Insert into " & scheduleTarget & "([TaskName],[Src Name],[RLevel],[STab],[Host Input Option]) " & "values(" & Quotes(taskName) & "," & Quotes(list("Src Name").Value) & "," & Quotes(list("RLevel").Value) & "," & Quotes(list("STab").Value) & "," & Nvl(list("Host Input Option").Value, 0) & ")")
                                Else
                                    targetConnection.Execute("Insert into " & scheduleTarget & "([Src Name],[RLevel],[STab],[Host Input Option]) " & "values(" & Quotes(list("Src Name").Value) & "," & Quotes(list("RLevel").Value) & "," & Quotes(list("STab").Value) & "," & Nvl(list("Host Input Option").Value, 0) & ")")
                                End If
                            Else
                                If Not ISEmpty(taskName) Then
                                    targetConnection.Execute("Insert into " & scheduleTarget & "([TaskName],[Src Name],[RLevel],[STab], [Host Input Option]) " & "values(" & Quotes(taskName) & "," & Quotes(list("Src Name").Value) & "," & Quotes(list("RLevel").Value) & "," & Quotes(list("STab").Value) & "," & Nvl(list("Host Input Option").Value, 0) & ")")
                                Else
                                    targetConnection.Execute("Insert into " & scheduleTarget & "([Src Name],[RLevel],[STab], [Host Input Option]) " & "values(" & Quotes(list("Src Name").Value) & "," & Quotes(list("RLevel").Value) & "," & Quotes(list("STab").Value) & "," & Nvl(list("Host Input Option").Value, 0) & ")")
                                End If
                            End If
                            list.MoveNext()
                        Loop
                        list.Close()
                    End If
                    ' Scan options and host lists are keyed by task name, so they are copied only
                    ' with a domain scan and a non-empty task name.
                    If includeDomainScan = True And Not ISEmpty(taskName) Then
                        Dim scanOptionTable As String
                        Dim scanOptionTarget As String
                        Dim hostsListTable As String
                        Dim hostsListTarget As String
                        Dim hostsSelectSql As String
                        If targetType = "Temp" Then
                            scanOptionTable = "tblDomainScanOption"
                            scanOptionTarget = scanOptionTable
                            hostsListTable = "tblDomainSummaryHostsList"
                            hostsListTarget = "tbltmpDomainSummaryHostsList"
                            hostsListTarget = hostsListTable
                            ' selectSql is reused for the scan option query because the schedule
                            ' query it held has already run.
                            selectSql = "Select * from " & scanOptionTable & " Where [TaskName] = " & Quotes(taskName)
                            hostsSelectSql = "Select * from " & hostsListTable & " Where [TaskName] = " & Quotes(taskName)
                            targetConnection.Execute("Delete from " & scanOptionTarget, , adExecuteNoRecords)
                            targetConnection.Execute("Delete from " & hostsListTarget, , adExecuteNoRecords)
                        Else
                            scanOptionTable = "tblDomainScanOption"
                            scanOptionTarget = scanOptionTable
                            hostsListTable = "tblDomainSummaryHostsList"
                            hostsListTarget = hostsListTable
                            selectSql = "Select * from " & scanOptionTable
                            hostsSelectSql = "Select * from " & hostsListTable
                            targetConnection.Execute("Delete from " & scanOptionTarget & " Where [TaskName] =" & Quotes(taskName), , adExecuteNoRecords)
                            targetConnection.Execute("Delete from " & hostsListTarget & " Where [TaskName] =" & Quotes(taskName), , adExecuteNoRecords)
                        End If
                        If mGlob.OpenRecordSet(list, selectSql, sourceConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient) Then
                            Do While Not list.EOF
                                ' Each inserted row takes the given task name rather than the
                                ' TaskName stored in the source row.
                                targetConnection.Execute("Insert into " & scanOptionTarget & "([TaskName],[Report Name],DomainName,[Scan Option]) values(" & Quotes(taskName) & "," & Quotes(list("Report Name").Value) & "," & Quotes(list("DomainName").Value) & "," & Quotes(list("Scan Option").Value) & ")")
                                list.MoveNext()
                            Loop
                            list.Close()
                        End If
                        If mGlob.OpenRecordSet(list, hostsSelectSql, sourceConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient) Then
                            Do While Not list.EOF
                                targetConnection.Execute("Insert into " & hostsListTarget & "([TaskName],DomainName,[Host Name]) values(" & Quotes(taskName) & "," & Quotes(list("DomainName").Value) & "," & Quotes(list("Host Name").Value) & ")")
                                list.MoveNext()
                            Loop
                            list.Close()
                        End If
                    End If
                    ' Unlike the scan tables, this block does not check that the task name is
                    ' non-empty.
                    If includeDomainScan Or copyHostInput Or copyProfiles Then
                        Dim hostInputTable As String
                        Dim hostInputTarget As String
                        Dim hostInputSql As String
                        If targetType = "Temp" Then
                            hostInputTable = "tblReportHostInputSettings"
                            hostInputTarget = "tblReportHostInputSettings"
                            hostInputSql = "SELECT * FROM " & hostInputTable & " WHERE [TaskName] = " & Quotes(taskName)
                            targetConnection.Execute("DELETE FROM " & hostInputTarget, , adExecuteNoRecords)
                        Else
                            hostInputTable = "tblReportHostInputSettings"
                            hostInputTarget = "tblReportHostInputSettings"
                            hostInputSql = "SELECT * FROM " & hostInputTable
                            targetConnection.Execute("DELETE FROM " & hostInputTarget & " WHERE [TaskName] =" & Quotes(taskName), , adExecuteNoRecords)
                        End If
                        If mGlob.OpenRecordSet(list, hostInputSql, sourceConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient) Then
                            Do While Not list.EOF
                                ' Here Host Input Option goes through Quotes with no null default,
                                ' unlike the schedule insert.
                                targetConnection.Execute("INSERT INTO " & hostInputTarget & "([TaskName], [Report Name], [Host Input Option], [Profile Name], [Profile Type]) VALUES(" & Quotes(taskName) & "," & Quotes(list("Report Name").Value) & "," & Quotes(list("Host Input Option").Value) & "," & Quotes(list("Profile Name").Value) & "," & Quotes(list("Profile Type").Value) & ")")
                                list.MoveNext()
                            Loop
                            list.Close()
                        End If
                    End If
                    ' Commit runs only after every delete and insert has succeeded; clearing the
                    ' flag stops a later error from rolling back committed work.
                    targetConnection.CommitTrans()
                    inTransaction = False
                    mGlob.CloseConnection(targetConnection)
                End If
                mGlob.CloseConnection(sourceConnection)
            End If
' Reached on success and after the handler; it only drops the object references, since closing has
' already happened.
CleanUp:
            list = Nothing
            sourceConnection = Nothing
            targetConnection = Nothing
            Exit Sub
SaveFailed:
            ' Logs the error number and description under the names "mGlob" and
            ' "SaveTaskSettings".
            mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "SaveTaskSettings")
            mGlob.CloseRecordset(list, True)
            ' The flag is cleared before the rollback, so rollback runs at most once for the open
            ' transaction.
            If inTransaction Then inTransaction = False : targetConnection.RollbackTrans()
            mGlob.CloseConnection(targetConnection)
            mGlob.CloseConnection(sourceConnection)
            ' Resume CleanUp clears the error and continues at the cleanup label, so the caller
            ' never sees the failure.
            Resume CleanUp
        End Sub
    End Module
End Namespace
