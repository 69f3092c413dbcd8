' Copies report criteria rows and custom list rows from a source database into a target database,
' with each copy running as one transaction on the target. Each routine opens both connections,
' deletes the target rows it will replace, walks a source recordset and turns each row into an
' INSERT, then commits. A mode of "Temp" filters the source by task and clears the whole target
' table. Any other mode reads the whole source and deletes only that task's target rows.
Imports OleDb
Imports System.Data.SqlClient
Imports System.Reflection
Imports ARKWECommon
Imports Microsoft.Win32
Imports System.Threading.Thread


Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' Copies Criteria1 rows, then Criteria2 rows. The same bracketed table names, built from
    ''' GetSQLTablesName, are used on both connections, so both databases must hold tables with
    ''' those names.
    ''' </summary>
    Private Sub MoveCriteriaInfoOfReportsForTaskSQL(ByRef mode As String, ByRef sourceDatabase As String, ByRef targetDatabase As String, Optional ByRef taskName As String = "")
        On Error GoTo Error_Handler
        Dim sourceConnection As Object = Nothing
        Dim recordset As Object = Nothing
        Dim targetConnection As Object = Nothing
        ' This flag is true only between BeginTrans and CommitTrans, which lets the cleanup block
        ' tell whether a rollback is still owed.
        Dim inTransaction As Boolean = False

        targetConnection = Nothing
        recordset = Nothing

        If OpenDBConnectionEx(sourceConnection, sourceDatabase) Then
            If OpenDBConnectionEx(targetConnection, targetDatabase) Then
                targetConnection.BeginTrans()
                inTransaction = True
                Dim criteria1Query, criteria2Query, criteria1Table, tableName, criteria2Table As String
                ' Only the exact string "Temp" takes this branch. Every other value, including an
                ' empty one, takes the Else branch.
                If mode = "Temp" Then
                    tableName = "[" & ADConnectionManager.GetSQLTablesName() & "InfotblCriteria1]"
                    criteria1Table = tableName
                    criteria2Table = "[" & ADConnectionManager.GetSQLTablesName() & "InfotblCriteria2]"
                    tableName = criteria2Table
                    criteria1Query = ("Select * from " & criteria1Table & " Where [TaskName] = " & Quotes(taskName))
                    criteria2Query = ("Select * from " & criteria2Table & " Where [TaskName] = " & Quotes(taskName))
                    ' Option 128 is ADO's adExecuteNoRecords. The target is cleared before any
                    ' source row is read, inside a transaction that a later failure rolls back.
                    targetConnection.Execute("Delete from " & criteria1Table, , adExecuteNoRecords)
                    targetConnection.Execute("Delete from " & tableName, , adExecuteNoRecords)
                Else
                    tableName = "[" & ADConnectionManager.GetSQLTablesName() & "InfotblCriteria1]"
                    criteria1Table = tableName
                    criteria2Table = "[" & ADConnectionManager.GetSQLTablesName() & "InfotblCriteria2]"
                    tableName = criteria2Table
                    criteria1Query = ("Select * from " & criteria1Table)
                    criteria2Query = ("Select * from " & criteria2Table)
                    ' Here the source is read unfiltered and only the target rows for this task
                    ' are deleted, so rows of other tasks in the target survive.
                    targetConnection.Execute("Delete from " & criteria1Table & " Where [TaskName] =" & Quotes(taskName), , adExecuteNoRecords)
                    targetConnection.Execute("Delete from " & tableName & " Where [TaskName] =" & Quotes(taskName), , adExecuteNoRecords)
                End If
                If OpenRecordsetEx(sourceConnection, recordset, criteria1Query) Then
                    While (Not recordset.EOF)
                        ' With taskName T1, a source row with ReportID R5 and Criteria1 X becomes
                        ' an insert of T1, R5, X. With an empty task name, the TaskName column is
                        ' left out of the insert.
                        If Not ISEmpty(taskName) Then
                            targetConnection.Execute("Insert into " & criteria1Table & "([TaskName],[ReportID],[Criteria1]) values(" & Quotes(taskName) & "," & Quotes(recordset("ReportID").value) & "," & Quotes(recordset("Criteria1").value) & ")")
                        Else
                            targetConnection.Execute("Insert into " & criteria1Table & "([ReportID],[Criteria1]) values(" & Quotes(recordset("ReportID").value) & "," & Quotes(recordset("Criteria1").value) & ")")
                        End If
                        recordset.MoveNext()
                    End While
                    recordset.Close()
                End If
                ' The recordset variable is reused for the second query. Both tables are copied in
                ' one transaction, so a failure here also undoes the Criteria1 inserts.
                If OpenRecordsetEx(sourceConnection, recordset, criteria2Query) Then
                    While (Not recordset.EOF)
                        If Not ISEmpty(taskName) Then
                            targetConnection.Execute("Insert into " & criteria2Table & "([TaskName],[ReportID],[Criteria2]) values(" & Quotes(taskName) & "," & Quotes(recordset("ReportID").value) & "," & Quotes(recordset("Criteria2").value) & ")")
                        Else
                            targetConnection.Execute("Insert into " & criteria2Table & "([ReportID],[Criteria2]) values(" & Quotes(recordset("ReportID").value) & "," & Quotes(recordset("Criteria2").value) & ")")
                        End If
                        recordset.MoveNext()
                    End While
                    CloseRecordsetEx(recordset)
                End If
                ' Reached only if no statement raised an error, because On Error sends any failure
                ' to Error_Handler first.
                targetConnection.CommitTrans()
                inTransaction = False
                CloseDBConnectionEx(targetConnection)
            End If
            CloseDBConnectionEx(sourceConnection)
        End If
' Runs on the normal path and also after Error_Handler resumes here, so it must cope with objects
' that were never opened.
Exit_Handler:
        If inTransaction Then
            inTransaction = False
            ' An error after BeginTrans leaves inTransaction true, so the deletes and inserts
            ' already sent to the target are undone.
            targetConnection.RollbackTrans()
        End If
        If (Not recordset Is Nothing) Then
            CloseRecordsetEx(recordset)
        End If
        If (Not sourceConnection Is Nothing) Then
            CloseDBConnectionEx(sourceConnection)
        End If
        If (Not targetConnection Is Nothing) Then
            CloseDBConnectionEx(targetConnection)
        End If
        Exit Sub
Error_Handler:
        ' The failure is logged and control resumes at the cleanup block. No error is raised to
        ' the caller.
        WriteToLog(Err.Number, Err.Description, "mGlob", "MoveCriteriaInfoOfReportsForTaskSQL")
        Resume Exit_Handler
    End Sub

    ''' <summary>
    ''' Only NodeText and NodeTag come from the source. TaskName and ReportID are written as the
    ''' fixed values "Task" and "Report114" on every row.
    ''' </summary>
    Private Sub MoveCustomDataForTaskSQL(ByRef mode As String, ByRef sourceDatabase As String, ByRef targetDatabase As String)
        On Error GoTo Error_Handler
        Dim targetConnection As Object, recordset As Object
        Dim inTransaction As Boolean = False
        Dim sourceConnection As Object = Nothing
        targetConnection = Nothing
        recordset = Nothing

        If OpenDBConnectionEx(sourceConnection, sourceDatabase) Then
            If OpenDBConnectionEx(targetConnection, targetDatabase) Then
                targetConnection.BeginTrans()
                inTransaction = True
                Dim targetTable, selectQuery, tableName As String
                If mode = "Temp" Then
                    tableName = "[" & ADConnectionManager.GetSQLTablesName() & "InfotbltCustomList]"
                    targetTable = tableName
                    ' In Temp mode the source is filtered on the same fixed task name that is
                    ' written back, and the whole target table is cleared first.
                    selectQuery = ("Select * from " & tableName & " Where [TaskName] = " & Quotes("Task"))
                    targetConnection.Execute("Delete from " & targetTable, , adExecuteNoRecords)
                Else
                    tableName = "[" & ADConnectionManager.GetSQLTablesName() & "InfotbltCustomList]"
                    targetTable = tableName
                    selectQuery = ("Select * from " & tableName)
                    ' Otherwise every source row is copied, and only target rows carrying the
                    ' fixed task name are deleted beforehand.
                    targetConnection.Execute("Delete from " & targetTable & " Where [TaskName] =" & Quotes("Task"), , adExecuteNoRecords)
                End If
                If OpenRecordsetEx(sourceConnection, recordset, selectQuery) Then
                    While (Not recordset.EOF)
                        targetConnection.Execute("Insert into " & targetTable & "([TaskName],[ReportID],[NodeText],[NodeTag]) values(" & Quotes("Task") & "," & Quotes("Report114") & "," & Quotes(recordset("NodeText").value) & "," & Quotes(recordset("NodeTag").value) & ")")
                        recordset.MoveNext()
                    End While
                    CloseRecordsetEx(recordset)
                End If
                ' The commit covers the delete and all inserts together. An error before this
                ' point leaves inTransaction set for the rollback below.
                targetConnection.CommitTrans()
                inTransaction = False
                CloseDBConnectionEx(targetConnection)
            End If
            CloseDBConnectionEx(sourceConnection)
        End If
Exit_Handler:
        If inTransaction Then
            inTransaction = False
            targetConnection.RollbackTrans()
        End If
        If (Not recordset Is Nothing) Then
            CloseRecordsetEx(recordset)
        End If
        If (Not sourceConnection Is Nothing) Then
            CloseDBConnectionEx(sourceConnection)
        End If
        If (Not targetConnection Is Nothing) Then
            CloseDBConnectionEx(targetConnection)
        End If
        Exit Sub
Error_Handler:
        ' The failure is logged under this routine's name and cleanup follows. The caller gets no
        ' error back.
        WriteToLog(Err.Number, Err.Description, "mGlob", "MoveCustomDataForTaskSQL")
        Resume Exit_Handler
    End Sub

End Module
End Namespace
