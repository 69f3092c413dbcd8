' Copies scheduled-report rows from one MDB database into another over ADO, inside a single
' transaction on the destination. MoveExportInfo opens both connections, clears the destination
' rows that will be replaced, and reads the source rows forward-only. It inserts each row with a
' column list chosen by bolMoveWholeInfo and by whether a task name was given. The copy runs only
' when the back end is MDB and both connections open. Errors go to one handler that logs them,
' rolls back an open transaction and closes every object through a shared cleanup block.
Imports System.IO
Imports System.Net.Mail
Imports ARKWECommon

Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' strExecutionType decides which side is filtered by task name. "Temp" empties the whole
    ''' destination table and reads only the source rows for strTaskName. Any other value deletes
    ''' only that task's destination rows and reads every source row. Example: with type "Temp" and
    ''' task "Nightly", the destination table is emptied and only the source's "Nightly" rows are
    ''' copied back into it.
    ''' </summary>
    Private Sub MoveExportInfo(ByRef strExecutionType As String, ByRef strSourceDbPath As String, ByRef strDestinationDbPath As String, ByRef bolMoveWholeInfo As Boolean, Optional ByRef strTaskName As String = "")
        ' Any runtime error from here on jumps to ErrH, which resumes at CleanUp, so objects
        ' created below are still closed.
        On Error GoTo ErrH

        Dim rsData As Object = Nothing
        Dim ConnSource As Object = Nothing
        Dim ConnDestination As Object = Nothing
        Dim strTempTable As String = ""
        Dim strReportTable As String = ""
        Dim strSQL As String = ""
        Dim bolIsConnSourceOpened As Boolean = False
        Dim bolIsConnDestinationOpened As Boolean = False
        Dim bolIsOpened As Boolean = False
        ' blnInTrans is True only between BeginTrans and CommitTrans, so ErrH calls RollbackTrans
        ' only while a transaction is actually open.
        Dim blnInTrans As Boolean = False

        ' ADO objects are created only for the MDB back end. For any other back end both open
        ' flags stay False, nothing below runs, and CleanUp finds every object Nothing.
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            ConnSource = CreateObject("ADODB.Connection")
            ConnDestination = CreateObject("ADODB.Connection")
            rsData = CreateObject("ADODB.Recordset")
            ' Each OpenConnection result is kept so that the copy proceeds only when both
            ' databases opened.
            bolIsConnSourceOpened = OpenConnection(ConnSource, strSourceDbPath)
            bolIsConnDestinationOpened = OpenConnection(ConnDestination, strDestinationDbPath)
        End If

        If bolIsConnSourceOpened = True Then
            If bolIsConnDestinationOpened = True Then
                ' The delete and the copy run in one transaction, so a failure leaves the
                ' destination as it was.
                ConnDestination.BeginTrans()
                blnInTrans = True

                If strExecutionType = "Temp" Then
                    ' Source and destination use the same table name; only the database behind
                    ' each connection differs.
                    strTempTable = "tblScheduledReports"
                    strReportTable = strTempTable
                    strSQL = "Select * from " & strTempTable & " Where [TaskName] = " & Quotes(strTaskName)
                    ' 128 is ADO's adExecuteNoRecords, so no recordset is built for the delete.
                    ' A failed read rolls the delete back.
                    ConnDestination.Execute("Delete from " & strReportTable, , adExecuteNoRecords)
                Else
                    strTempTable = "tblScheduledReports"
                    strReportTable = strTempTable
                    strSQL = "Select * from " & strTempTable
                    ConnDestination.Execute("Delete from " & strReportTable & " Where [TaskName] =" & Quotes(strTaskName), , adExecuteNoRecords)
                End If

                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    ' A forward-only, read-only, client-side cursor suffices because each source
                    ' row is read once, in order, and written through the other connection.
                    bolIsOpened = OpenRecordSet(rsData, strSQL, ConnSource, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                End If

                ' If the recordset did not open, no rows are inserted, but the delete above is
                ' still committed below.
                If bolIsOpened = True Then
                    Do While Not rsData.EOF
                        ' With bolMoveWholeInfo True, fifteen columns are copied, leaving out File
                        ' Name and Report Title. With False, those two are copied as well, for
                        ' seventeen columns in all.
                        If bolMoveWholeInfo = True Then
                            ' When ISEmpty reports a task name, every copied row gets strTaskName
                            ' in TaskName rather than the source row's own value. Otherwise
                            ' TaskName is left out of the insert list.
                            If Not ISEmpty(strTaskName) Then
                                ' Each value goes through Quotes and is concatenated into the SQL
                                ' text. The order of values must therefore match the bracketed
                                ' column list one to one; adding a column means editing both lists
                                ' at the same position.
                                ConnDestination.Execute("Insert into " & strReportTable & "([TaskName],[Report Name],[Export],[Export Path],[Export Format],[Print],[Printer],[Email],[Email Format],[To Address],[From Address],[Mail Subject],[Mail Body],[SMTP Server],[Is Zip],[Display Name] ) " & _
                                                  "values(" & Quotes(strTaskName) & "," _
                                                          & Quotes(rsData("Report Name").value) & "," _
                                                          & Quotes(rsData("Export").value) & "," _
                                                          & Quotes(rsData("Export Path").value) & "," _
                                                          & Quotes(rsData("Export Format").value) & "," _
                                                          & Quotes(rsData("Print").value) & "," _
                                                          & Quotes(rsData("Printer").value) & "," _
                                                          & Quotes(rsData("Email").value) & "," _
                                                          & Quotes(rsData("Email Format").value) & "," _
                                                          & Quotes(rsData("To Address").value) & "," _
                                                          & Quotes(rsData("From Address").value) & "," _
                                                          & Quotes(rsData("Mail Subject").value) & "," _
                                                          & Quotes(rsData("Mail Body").value) & "," _
                                                          & Quotes(rsData("SMTP Server").value) & "," _
                                                          & Quotes(rsData("Is Zip").value) & "," _
                                                          & Quotes(rsData("Display Name").value) & ")")
                            Else
                                ConnDestination.Execute("Insert into " & strReportTable & "([Report Name],[Export],[Export Path],[Export Format],[Print],[Printer],[Email],[Email Format],[To Address],[From Address],[Mail Subject],[Mail Body],[SMTP Server],[Is Zip],[Display Name] ) " & _
                                              "values(" & Quotes(rsData("Report Name").value) & "," _
                                                      & Quotes(rsData("Export").value) & "," _
                                                      & Quotes(rsData("Export Path").value) & "," _
                                                      & Quotes(rsData("Export Format").value) & "," _
                                                      & Quotes(rsData("Print").value) & "," _
                                                      & Quotes(rsData("Printer").value) & "," _
                                                      & Quotes(rsData("Email").value) & "," _
                                                      & Quotes(rsData("Email Format").value) & "," _
                                                      & Quotes(rsData("To Address").value) & "," _
                                                      & Quotes(rsData("From Address").value) & "," _
                                                      & Quotes(rsData("Mail Subject").value) & "," _
                                                      & Quotes(rsData("Mail Body").value) & "," _
                                                      & Quotes(rsData("SMTP Server").value) & "," _
                                                      & Quotes(rsData("Is Zip").value) & "," _
                                                      & Quotes(rsData("Display Name").value) & ")")
                            End If
                        Else
                            If Not ISEmpty(strTaskName) Then
                                ' This insert matches the one above, with File Name and Report
                                ' Title added after Printer in both the column list and the
                                ' values.
                                ConnDestination.Execute("Insert into " & strReportTable & "([TaskName],[Report Name],[Export],[Export Path],[Export Format],[Print],[Printer],[File Name],[Report Title],[Email],[Email Format],[To Address],[From Address],[Mail Subject],[Mail Body],[SMTP Server],[Is Zip],[Display Name]) " & _
                                "values(" & Quotes(strTaskName) & "," _
                                        & Quotes(rsData("Report Name").value) & "," _
                                        & Quotes(rsData("Export").value) & "," _
                                        & Quotes(rsData("Export Path").value) & "," _
                                        & Quotes(rsData("Export Format").value) & "," _
                                        & Quotes(rsData("Print").value) & "," _
                                        & Quotes(rsData("Printer").value) & "," _
                                        & Quotes(rsData("File Name").value) & "," _
                                        & Quotes(rsData("Report Title").value) & "," _
                                        & Quotes(rsData("Email").value) & "," _
                                        & Quotes(rsData("Email Format").value) & "," _
                                        & Quotes(rsData("To Address").value) & "," _
                                        & Quotes(rsData("From Address").value) & "," _
                                        & Quotes(rsData("Mail Subject").value) & "," _
                                        & Quotes(rsData("Mail Body").value) & "," _
                                        & Quotes(rsData("SMTP Server").value) & "," _
                                        & Quotes(rsData("Is Zip").value) & "," _
                                        & Quotes(rsData("Display Name").value) & ")")
                            Else
                                ConnDestination.Execute("Insert into " & strReportTable & "([Report Name],[Export],[Export Path],[Export Format],[Print],[Printer],[File Name],[Report Title],[Email],[Email Format],[To Address],[From Address],[Mail Subject],[Mail Body],[SMTP Server],[Is Zip],[Display Name]) " & _
                                "values(" & Quotes(rsData("Report Name").value) & "," _
                                        & Quotes(rsData("Export").value) & "," _
                                        & Quotes(rsData("Export Path").value) & "," _
                                        & Quotes(rsData("Export Format").value) & "," _
                                        & Quotes(rsData("Print").value) & "," _
                                        & Quotes(rsData("Printer").value) & "," _
                                        & Quotes(rsData("File Name").value) & "," _
                                        & Quotes(rsData("Report Title").value) & "," _
                                        & Quotes(rsData("Email").value) & "," _
                                        & Quotes(rsData("Email Format").value) & "," _
                                        & Quotes(rsData("To Address").value) & "," _
                                        & Quotes(rsData("From Address").value) & "," _
                                        & Quotes(rsData("Mail Subject").value) & "," _
                                        & Quotes(rsData("Mail Body").value) & "," _
                                        & Quotes(rsData("SMTP Server").value) & "," _
                                        & Quotes(rsData("Is Zip").value) & "," _
                                        & Quotes(rsData("Display Name").value) & ")")
                            End If
                        End If


                        ' Without MoveNext the forward-only cursor would stay on one row and the
                        ' loop would never reach EOF.
                        rsData.MoveNext()
                    Loop
                    ' The recordset is closed before the commit. CleanUp also calls CloseRecordset
                    ' whenever rsData is not Nothing.
                    CloseRecordset(rsData, True)
                End If

                ' The commit comes after the loop, so the delete and every insert become visible
                ' together. Clearing blnInTrans right after stops ErrH from rolling back a
                ' transaction that is already committed.
                ConnDestination.CommitTrans()
                blnInTrans = False
                CloseConnection(ConnSource)
            End If
            CloseConnection(ConnDestination)
        End If

' CleanUp is reached both on normal completion and through Resume from ErrH. Each object is closed
' only if it was created, so the path taken before arriving here does not matter.
CleanUp:
        If rsData IsNot Nothing Then
            CloseRecordset(rsData, True)
        End If
        If ConnSource IsNot Nothing Then
            CloseConnection(ConnSource)
        End If
        If ConnDestination IsNot Nothing Then
            CloseConnection(ConnDestination)
        End If
        Exit Sub

' The log entry carries the labels "mGlob" and "MoveExportInfoOfReportsForTask", not this
' routine's own name. Search for those labels when tracing failures from here.
ErrH:
        WriteToLog(Err.Number, Err.Description, "mGlob", "MoveExportInfoOfReportsForTask")
        ' The flag is cleared before RollbackTrans is called. Errors raised before BeginTrans skip
        ' the rollback entirely.
        If blnInTrans Then blnInTrans = False : ConnDestination.RollbackTrans()
        ' Resume clears the error state, so the routine returns normally to its caller instead of
        ' raising. A failed copy is visible only in the log.
        Resume CleanUp
    End Sub


End Module
End Namespace
