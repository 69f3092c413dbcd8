' Two private DataHandler routines copy domain-scan data from a source table into a new table, and
' every row they insert carries the report name "Domains-Summary". The settings routine reads the
' source in three passes: summary rows with option 0, summary rows with option 1, then rows for
' all other tasks. The hosts-list routine uses two passes: rows without a task, then rows with
' one. A row that names a task is inserted only when HasData finds that TaskName in the tenant's
' tblScheduleMain. Each routine opens its own connection from pConn.
Imports ARKWECommon
Imports Utilities.DatabaseHelpers

Partial Public Class DataHandler
    Private Sub MoveDomainScanSettingsToNewTable(ByRef pConn As String, ByRef pScanTable As String, ByRef pInsertTable As String, pTenantID As String)
        On Error GoTo errHandler
        Dim boolValue As Boolean
        Dim boolGotDefault As Boolean
        Dim ctr As Short
        Dim tmpRs As Object
        Dim tmpConn As Object
        Dim strFields As String
        Dim strSQL As String
        tmpConn = Nothing
        tmpRs = Nothing
        ' The column list is left without its closing parenthesis so later statements can append
        ' ", [TaskName]" before closing it.
        strFields = "Insert into " & pInsertTable & "(" & "DomainName" & ", " & "[Scan Option]" & ", " & "[Report Name]"
        If OpenDBConnectionEx(tmpConn, pConn) = False Then Exit Sub
        ' A zero State means the connection did not open, so the routine jumps to cleanup without
        ' running any query.
        If tmpConn.State Then
        Else
            GoTo endHandler
        End If
        ' Get the last scan settings
        ctr = 0
        ' The first pass uses option 0 and a client-side cursor. The ctr value is both the filter
        ' and the value written to [Scan Option].
        OpenRecordsetExWithLocation(tmpConn, tmpRs,
                        "Select [TaskName]," & " " &
                        "DomainName" & ", " &
                        "[Option Number]" & " from " & pScanTable & " " & "Where" & " " & "[TaskName] = " & Quotes("summary") & " And " & "[Option Number] = " & ctr, CursorLocationEnum.adUseClient)
        Do While tmpRs.EOF() = False
            ' Option-0 summary rows are always inserted without a TaskName.
            strSQL = strFields & _
                ") Values(" & _
                Quotes(tmpRs("DomainName").Value) & ", " & _
                ctr & ", " & _
                Quotes("Domains-Summary") & _
                ")"
            tmpConn.execute(strSQL, , adExecuteNoRecords)
            tmpRs.MoveNext()
        Loop
        tmpRs.Close()
        ' This is computed once before the option-1 pass: whether a Standard "summary" schedule
        ' exists for the tenant.
        boolGotDefault = HasData("Select [TaskName] from [" & ADConnectionManager.GetSQLTablesName() & pTenantID & "tblScheduleMain] where [TaskName] = " & Quotes("summary") & " And [TaskType] = " & Quotes("Standard"), pConn)
        ctr = 1
        OpenRecordsetEx(tmpConn, tmpRs,
                        "Select [TaskName], DomainName, [Option Number] " & _
                        "from " & pScanTable & " " & _
                        "Where" & " " & _
                        "[TaskName] = " & Quotes("summary") & " And " & _
                        "[Option Number] = " & ctr)

        Do While tmpRs.EOF() = False
            boolValue = HasData("Select [TaskName] from [" & ADConnectionManager.GetSQLTablesName() & pTenantID & "tblDomSummaryHostsList] " & _
                    " where [TaskName] = " & Quotes("summary") & " and DomainName = " & Quotes(tmpRs("DomainName").Value), pConn)
            strSQL = Nothing
            ' A domain with an entry in tblDomSummaryHostsList is inserted with its TaskName only
            ' when the default schedule exists; otherwise strSQL stays Nothing and the row is
            ' skipped. For example, if domain A has a hosts-list entry but there is no Standard
            ' summary schedule, no row is inserted for A. A domain without an entry is inserted
            ' without a TaskName.
            If boolValue Then
                If boolGotDefault Then
                    strSQL = strFields & ", " & _
                        "[TaskName]" & ") Values(" & _
                        Quotes(tmpRs("DomainName").Value) & ", " & _
                        ctr & ", " & _
                        Quotes("Domains-Summary") & ", " & _
                        Quotes(tmpRs("TaskName").Value) & _
                        ")"
                End If
            Else
                strSQL = strFields & ") Values(" & _
                    Quotes(tmpRs("DomainName").Value) & ", " & _
                    ctr & ", " & _
                    Quotes("Domains-Summary") & _
                    ")"
            End If
            ' Len(Nothing) is 0, so skipped rows issue no statement.
            If Len(strSQL) > 0 Then
                tmpConn.execute(strSQL, , adExecuteNoRecords)
            End If
            tmpRs.MoveNext()
        Loop
        tmpRs.Close()
        ' Loop through all task
        OpenRecordsetEx(tmpConn, tmpRs, "Select [TaskName], DomainName, [Option Number] from " & pScanTable & " Where" & " [TaskName] <> " & Quotes("summary"))
        Do While tmpRs.EOF() = False
            ' Only looping on those that has summary settings which is equal to the previous task
            If HasData("Select [TaskName] from [" & ADConnectionManager.GetSQLTablesName() & pTenantID & "tblScheduleMain] where [TaskName] = " & Quotes(tmpRs("TaskName").Value), pConn) Then
                ' Unlike ctr in the earlier passes, [Option Number] is passed through Quotes here.
                strSQL = strFields & ", " & _
                    "[TaskName]" & ") Values(" & _
                    Quotes(tmpRs("DomainName").Value) & ", " & _
                    Quotes(tmpRs("Option Number").Value) & ", " & _
                    Quotes("Domains-Summary") & ", " & _
                    Quotes(tmpRs("TaskName").Value) & _
                    ")"
                tmpConn.execute(strSQL, , adExecuteNoRecords)
            End If
            tmpRs.MoveNext()
        Loop
        ' The connection is closed only on this path; endHandler just releases the references.
        tmpConn.Close()
endHandler:
        tmpRs = Nothing
        tmpConn = Nothing
        Exit Sub
errHandler:
        WriteToLog(Err.Number, Err.Description, "Datahandler", "MoveDomainScanSettingsToNewTable")
        ' Resume Next continues at the statement after the one that failed. So, for example, a
        ' failed insert is logged and the loop still reaches MoveNext.
        Resume Next
    End Sub
    Private Sub MoveDomainScanHostsListToNewTableSQL(ByRef pConn As String, ByRef pScanTable As String, ByRef pInsertTable As String, pTenantID As String)
        Dim tmpConn As Object = Nothing
        Dim tmpRs As Object = Nothing
        Try
            Dim strFields As String
            Dim strSQL As String
            If OpenDBConnectionEx(tmpConn, pConn) = False Then Exit Sub
            If tmpConn.State Then
            Else
                Exit Sub
            End If
            strFields = "Insert into " & pInsertTable & "(" & "DomainName" & ", " & "[Host Name]" & ", " & "[Report Name]"
            ' The first pass takes rows with a null TaskName and inserts them without the task
            ' column.
            OpenRecordsetEx(tmpConn, tmpRs, "Select [TaskName], DomainName, [Host Name] from " & pScanTable & " where [TaskName] is null")
            ' If the recordset did not open, its pass is skipped and the next pass still runs.
            If tmpRs.State Then
                Do While tmpRs.EOF() = False
                    strSQL = strFields & _
                        ") Values(" & _
                        Quotes(tmpRs("DomainName").Value) & ", " & _
                        Quotes(tmpRs("Host Name").Value) & ", " & _
                        Quotes("Domains-Summary") & _
                        ")"
                    tmpConn.execute(strSQL, , adExecuteNoRecords)
                    tmpRs.MoveNext()
                Loop
                tmpRs.Close()
            End If

            OpenRecordsetEx(tmpConn, tmpRs, "Select [TaskName], DomainName, [Host Name] from " & pScanTable & " where [TaskName] is not null order by [TaskName]")
            If tmpRs.State Then
                ' The column list is extended once, before the loop, so every insert in the second
                ' pass includes TaskName.
                strFields = strFields & ", " & _
                    "[TaskName]"
                Do While tmpRs.EOF() = False
                    ' strSQL is first used for the schedule lookup and is then overwritten with
                    ' the insert statement.
                    strSQL = "Select [TaskName] from [" & ADConnectionManager.GetSQLTablesName() & pTenantID & "tblScheduleMain] where [TaskName] = " & Quotes(tmpRs("TaskName").Value)
                    If HasData(strSQL, pConn) Then
                        strSQL = strFields & _
                            ") Values(" & _
                            Quotes(tmpRs("DomainName").Value) & ", " & _
                            Quotes(tmpRs("Host Name").Value) & ", " & _
                            Quotes("Domains-Summary") & ", " & _
                            Quotes(tmpRs("TaskName").Value) & _
                            ")"
                        tmpConn.execute(strSQL, , adExecuteNoRecords)
                    End If
                    tmpRs.MoveNext()
                Loop
                tmpRs.Close()
            End If
            tmpConn.Close()
            Exit Sub
        Catch ex As Exception
            ' The routine logs and stops at the first exception; inserts already executed remain
            ' in place.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MoveDomainScanHostsListToNewTableSQL")
            Exit Sub
        Finally
            ' Runs on both the normal exit and the error exit; both helpers accept closed objects.
            CloseRecordsetEx(tmpRs)
            CloseDBConnectionEx(tmpConn)
        End Try
    End Sub

End Class
