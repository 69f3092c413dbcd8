' Copies the permissions-report settings of a task from a source database to a target database
' over late-bound ADO connections. Both connections are opened first. Then, inside one target
' transaction, old target rows are deleted and rows are read from the source and inserted into the
' target, table by table: report options, accounts, shared folders, then hosts. When strTarget is
' "Temp", the target tables are emptied and the source is filtered by task name; otherwise the
' whole source tables are read and only the task's target rows are replaced. One recordset object
' is reused for every source read, and any error rolls back the transaction and falls through to
' the shared cleanup.
#Region "Imports"
Imports System.Windows
Imports ARKWECommon

#End Region

Namespace ReportSelection

Partial Module DomainTreeBuilder

#Region "MoveSettingsInfoOfPermissionsReportForTask"
    ''' <summary>
    ''' Only the exact value "Temp" in strTarget selects the temp mode; any other value takes the
    ''' replace-by-task path. With the defaults, the accounts and folders tables are not copied, so
    ''' only report options and hosts move.
    ''' </summary>
    Private Sub CopyPermissionsReportForTask(ByRef strTarget As String, ByRef strSourceDb As String, ByRef strTargetDb As String, Optional ByVal strTaskName As String = "", Optional ByVal blnCopyAccounts As Boolean = False, Optional ByVal blnCopyFolders As Boolean = False)
        ' Any runtime error jumps to ProcError, which logs it, rolls back an open transaction and
        ' resumes at EndPart.
        On Error GoTo ProcError
        Dim cnSource As Object, cnTarget As Object, rsSource As Object, rsTarget As Object
        ' This is True only between BeginTrans and CommitTrans. An error raised while the
        ' connections are being opened therefore skips RollbackTrans.
        Dim blnInTrans As Boolean = False
        ' These start as Nothing so the checks at EndPart can tell which objects were created.
        ' rsTarget stays Nothing unless folders are copied.
        cnSource = Nothing
        cnTarget = Nothing
        rsSource = Nothing
        rsTarget = Nothing
        Dim starSearchTable1, starSearchTable, starGroupMembersTable, starReportTable As String
        Dim strAccountsSql, strFoldersSql, strHostsSql, strOptionsSql As String
        cnSource = CreateObject("ADODB.Connection")
        cnTarget = CreateObject("ADODB.Connection")
        rsSource = CreateObject("ADODB.Recordset")

        ' The opens are nested, so if either connection fails to open, nothing is deleted or
        ' copied and control moves on to cleanup.
        If OpenConnection(cnSource, strSourceDb) Then

            If OpenConnection(cnTarget, strTargetDb) Then
                ' The deletes and the copy run in one transaction, so a failure leaves the target
                ' as it was.
                cnTarget.BeginTrans()
                blnInTrans = True
                starSearchTable1 = "tblAccountsList"
                starSearchTable = "tblSharedFoldersList"
                starGroupMembersTable = "tblHostsListForObjectEnum"
                starReportTable = "tblFolderPermReportLevelOptions"

                ' For example, with strTarget "Temp" and task "T1", the source reads only T1's
                ' rows, while the target loses every row of all four tables. That includes
                ' accounts and folders even when their flags are False.
                If strTarget = "Temp" Then
                    strAccountsSql = "Select * from " & starSearchTable1 & " Where [TaskName] = " & Quotes(strTaskName)
                    strFoldersSql = "Select * from " & starSearchTable & " Where [TaskName] = " & Quotes(strTaskName)
                    strHostsSql = "Select * from " & starGroupMembersTable & " Where [TaskName] = " & Quotes(strTaskName)
                    strOptionsSql = "SELECT * FROM " & starReportTable & " WHERE [TaskName] = " & Quotes(strTaskName)
                    cnTarget.Execute("Delete from " & starSearchTable1, , adExecuteNoRecords)
                    cnTarget.Execute("Delete from " & starSearchTable, , adExecuteNoRecords)
                    cnTarget.Execute("Delete from " & starGroupMembersTable, , adExecuteNoRecords)
                    cnTarget.Execute("DELETE FROM " & starReportTable & "", , adExecuteNoRecords)
                Else
                    strAccountsSql = "Select * from " & starSearchTable1
                    strFoldersSql = "Select * from " & starSearchTable
                    strHostsSql = "Select * from " & starGroupMembersTable
                    strOptionsSql = "SELECT * FROM " & starReportTable & ""
                    ' On this path, a task's accounts or folders rows are deleted only when they
                    ' are about to be recopied, so they survive when their flag is False. Host and
                    ' option rows for the task are always replaced.
                    If blnCopyAccounts Then cnTarget.Execute("Delete from " & starSearchTable1 & " Where [TaskName] =" & Quotes(strTaskName), , adExecuteNoRecords)
                    If blnCopyFolders Then cnTarget.Execute("Delete from " & starSearchTable & " Where [TaskName] =" & Quotes(strTaskName), , adExecuteNoRecords)
                    cnTarget.Execute("Delete from " & starGroupMembersTable & " Where [TaskName] =" & Quotes(strTaskName), , adExecuteNoRecords)
                    cnTarget.Execute("DELETE FROM " & starReportTable & " WHERE [TaskName] = " & Quotes(strTaskName) & "", , adExecuteNoRecords)
                End If

                ' Options are copied first, one INSERT per source row with each value passed
                ' through Quotes. With a task name, TaskName is set to strTaskName rather than to
                ' the source row's own value. With an empty name, TaskName is left out of the
                ' column list, so the target's schema decides what it holds.
                If OpenRecordSet(rsSource, strOptionsSql, cnSource, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient) Then
                    Do While Not rsSource.EOF
                        If Not ISEmpty(strTaskName) Then
                            cnTarget.Execute("Insert into " & starReportTable & "([TaskName],[ReportID],[Hide Identical Permissions],[Include Membership],[Include SID],[CanValidate],[SkipCollection],[ValdSMTPServer],[ValdMailBody],[ValdMailSubject],[ValdFromAddress],[ValdToAddress]) values(" & Quotes(strTaskName) & "," & Quotes(rsSource("ReportID").value) & "," & Quotes(rsSource("Hide Identical Permissions").value) & "," & Quotes(rsSource("Include Membership").value) & "," & Quotes(rsSource("Include SID").value) & "," & Quotes(rsSource("CanValidate").value) & "," & Quotes(rsSource("SkipCollection").value) & "," & Quotes(rsSource("ValdSMTPServer").value) & "," & Quotes(rsSource("ValdMailBody").value) & "," & Quotes(rsSource("ValdMailSubject").value) & "," & Quotes(rsSource("ValdFromAddress").value) & "," & Quotes(rsSource("ValdToAddress").value) & ")")
                        Else
                            cnTarget.Execute("Insert into " & starReportTable & "([ReportID],[Hide Identical Permissions],[Include Membership],[Include SID],[CanValidate],[SkipCollection],[ValdSMTPServer],[ValdMailBody],[ValdMailSubject],[ValdFromAddress],[ValdToAddress]) values(" & Quotes(rsSource("ReportID").value) & "," & Quotes(rsSource("Hide Identical Permissions").value) & "," & Quotes(rsSource("Include Membership").value) & "," & Quotes(rsSource("Include SID").value) & "," & Quotes(rsSource("CanValidate").value) & "," & Quotes(rsSource("SkipCollection").value) & "," & Quotes(rsSource("ValdSMTPServer").value) & "," & Quotes(rsSource("ValdMailBody").value) & "," & Quotes(rsSource("ValdMailSubject").value) & "," & Quotes(rsSource("ValdFromAddress").value) & "," & Quotes(rsSource("ValdToAddress").value) & ")")
                        End If
                        rsSource.MoveNext()
                    Loop
                    ' The recordset is closed because rsSource is reopened for the next table, and
                    ' ADO raises an error when Open is called on a recordset that is already open.
                    rsSource.Close()
                End If

                If blnCopyAccounts Then
                    If OpenRecordSet(rsSource, strAccountsSql, cnSource, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient) Then
                        Dim strServerName As String
                        Do While Not rsSource.EOF
                            strServerName = ""
                            ' A null Server Name becomes Nothing before it reaches Quotes. Both
                            ' branches overwrite the empty string set just above.
                            If Not IsDBNull(rsSource("Server Name").value) Then
                                strServerName = rsSource("Server Name").value
                            Else
                                strServerName = Nothing
                            End If
                            If Not ISEmpty(strTaskName) Then
                                cnTarget.Execute("Insert into " & starSearchTable1 & "([TaskName],[ReportID],[Server Name],[Account Name]) values(" & Quotes(strTaskName) & "," & Quotes(rsSource("ReportID").value) & "," & Quotes(strServerName) & "," & Quotes(rsSource("Account Name").value) & ")")
                            Else
                                cnTarget.Execute("Insert into " & starSearchTable1 & "([ReportID],[Server Name],[Account Name]) values(" & Quotes(rsSource("ReportID").value) & "," & Quotes(strServerName) & "," & Quotes(rsSource("Account Name").value) & ")")
                            End If
                            rsSource.MoveNext()
                        Loop
                        rsSource.Close()
                    End If
                End If

                If blnCopyFolders Then
                    ' rsTarget is created only here, so the Nothing check at EndPart skips it when
                    ' folders are not copied.
                    rsTarget = CreateObject("ADODB.Recordset")
                    If OpenRecordSet(rsSource, strFoldersSql, cnSource, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient) Then
                        ' WHERE 1=2 matches no rows, so the recordset opens empty but carries the
                        ' table's fields. It gives an optimistically locked cursor to which AddNew
                        ' and Update append rows, instead of building INSERT text.
                        If OpenRecordSet(rsTarget, "SELECT * FROM " & starSearchTable & " WHERE 1=2", cnTarget, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                            Do While Not rsSource.EOF
                                rsTarget.AddNew()
                                ' The two branches differ only in setting TaskName. Values are
                                ' assigned straight from the source fields, so nulls carry over as
                                ' nulls and nothing goes through Quotes.
                                If Not ISEmpty(strTaskName) Then
                                    rsTarget("TaskName").Value = strTaskName
                                    rsTarget("ReportID").Value = rsSource("ReportID").Value
                                    rsTarget("Server Name").Value = rsSource("Server Name").Value
                                    rsTarget("Folder Path").Value = rsSource("Folder Path").Value
                                    rsTarget("Folder Level").Value = rsSource("Folder Level").Value
                                    rsTarget("Include subFolders").Value = rsSource("Include subFolders").Value
                                    rsTarget("DomainName").Value = rsSource("DomainName").Value
                                    rsTarget.Update()
                                Else
                                    rsTarget("ReportID").Value = rsSource("ReportID").Value
                                    rsTarget("Server Name").Value = rsSource("Server Name").Value
                                    rsTarget("Folder Path").Value = rsSource("Folder Path").Value
                                    rsTarget("Folder Level").Value = rsSource("Folder Level").Value
                                    rsTarget("Include subFolders").Value = rsSource("Include subFolders").Value
                                    rsTarget("DomainName").Value = rsSource("DomainName").Value
                                    rsTarget.Update()
                                End If
                                rsSource.MoveNext()
                            Loop
                            ' The target recordset is closed inside this block. rsSource is closed
                            ' below whether or not the target recordset opened.
                            CloseRecordset(rsTarget, True)
                        End If
                        rsSource.Close()
                    End If
                End If


                ' Hosts are copied whatever the flags say, in one of three shapes per row. With
                ' ProfileName null, only host, report and object type are written. With
                ' ProfileName set and HostOption null, ProfileName is added. With both set,
                ' HostOption and ProfileName are added. For example, a row with ProfileName "P"
                ' and a null HostOption takes the second shape. HostOption is never written when
                ' ProfileName is null.
                If OpenRecordSet(rsSource, strHostsSql, cnSource, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient) Then
                    Do While Not rsSource.EOF
                        If Not ISEmpty(strTaskName) Then
                            If IsDBNull(rsSource("ProfileName").value) Then
                                cnTarget.Execute("Insert into " & starGroupMembersTable & "([TaskName],[Host Name],[Report Name],[Enum Object Type]) values(" & Quotes(strTaskName) & "," & Quotes(rsSource("Host Name").value) & "," & Quotes(rsSource("Report Name").value) & "," & Quotes(rsSource("Enum Object Type").value) & ")")
                            Else
                                If Not IsDBNull(rsSource("HostOption").value) Then
                                    cnTarget.Execute("Insert into " & starGroupMembersTable & "([TaskName],[Host Name],[Report Name],[Enum Object Type],[HostOption],[ProfileName]) values(" & Quotes(strTaskName) & "," & Quotes(rsSource("Host Name").Value.ToString) & "," & Quotes(rsSource("Report Name").Value.ToString) & "," & Quotes(rsSource("Enum Object Type").Value.ToString) & "," & Quotes(rsSource("HostOption").Value.ToString) & "," & Quotes(rsSource("ProfileName").Value.ToString) & ")")
                                Else
                                    cnTarget.Execute("Insert into " & starGroupMembersTable & "([TaskName],[Host Name],[Report Name],[Enum Object Type],[ProfileName]) values(" & Quotes(strTaskName) & "," & Quotes(rsSource("Host Name").Value.ToString) & "," & Quotes(rsSource("Report Name").Value.ToString) & "," & Quotes(rsSource("Enum Object Type").Value.ToString) & "," & Quotes(rsSource("ProfileName").value.ToString) & ")")
                                End If
                            End If
                        Else
                            If IsDBNull(rsSource("ProfileName").value) Then
                                cnTarget.Execute("Insert into " & starGroupMembersTable & "([Host Name],[Report Name],[Enum Object Type]) values(" & Quotes(rsSource("Host Name").value) & "," & Quotes(rsSource("Report Name").value) & "," & Quotes(rsSource("Enum Object Type").value) & ")")
                            Else
                                If Not IsDBNull(rsSource("HostOption").value) Then
                                    cnTarget.Execute("Insert into " & starGroupMembersTable & "([Host Name],[Report Name],[Enum Object Type],[HostOption],[ProfileName]) values(" & Quotes(rsSource("Host Name").value) & "," & Quotes(rsSource("Report Name").value) & "," & Quotes(rsSource("Enum Object Type").value) & "," & Quotes(rsSource("HostOption").value.ToString) & "," & Quotes(rsSource("ProfileName").value) & ")")
                                Else
                                    cnTarget.Execute("Insert into " & starGroupMembersTable & "([Host Name],[Report Name],[Enum Object Type],[ProfileName]) values(" & Quotes(rsSource("Host Name").value) & "," & Quotes(rsSource("Report Name").value) & "," & Quotes(rsSource("Enum Object Type").value) & "," & Quotes(rsSource("ProfileName").value) & ")")
                                End If
                            End If
                        End If
                        rsSource.MoveNext()
                    Loop
                    CloseRecordset(rsSource, True)

                End If

                ' Commit runs only after all the copies finish, so the deletes and inserts become
                ' visible together. The flag is cleared at once so that an error during
                ' CloseConnection cannot try to roll back a committed transaction.
                cnTarget.CommitTrans()
                blnInTrans = False
                CloseConnection(cnTarget)
            End If
            CloseConnection(cnSource)
        End If
' EndPart is reached both after success and, through Resume, after an error. It passes every
' object that is not Nothing to the close helpers, including objects the main path has already
' closed.
EndPart:
        If Not rsSource Is Nothing Then CloseRecordset(rsSource, True)
        If Not rsTarget Is Nothing Then CloseRecordset(rsTarget, True)
        If Not cnSource Is Nothing Then CloseConnection(cnSource)
        If Not cnTarget Is Nothing Then CloseConnection(cnTarget)
        Exit Sub
ProcError:
        ' The error number and description are logged before the rollback. The rollback then
        ' undoes every delete and insert made in the target so far.
        WriteToLog(Err.Number, Err.Description, "mGlob", "MoveSettingsInfoOfPermissionsReportForTask")
        ' Both statements after Then belong to the single-line If, so RollbackTrans runs only
        ' while a transaction is open.
        If blnInTrans Then blnInTrans = False : cnTarget.RollbackTrans()
        Resume EndPart
    End Sub
#End Region


End Module


End Namespace
