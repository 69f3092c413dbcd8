' Copies a report task's saved settings, table by table, from the database behind one connection
' string to the database behind another. Each table follows the same order: clear rows in the
' target, read rows from the source through one shared recordset, then insert them one statement
' at a time with the task name written in. The scheduleMode value chooses between two ways of
' doing this. In one, the whole target table is wiped and only the task's source rows are read; in
' the other, only the task's target rows are removed and every source row is read. Both
' connections must open before anything is deleted or copied.
Imports ARKWECommon
Imports ARKWECommon.ADConnectionManager
Imports ARKWECommon.mGlob

Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' Each table has the same name on both sides, built from the prefix GetSQLTablesName returns,
    ''' so source and target differ only by connection. Schedules are always copied. Scan options
    ''' and host lists are copied only when copyTaskOptions is set and taskName is not empty. Host
    ''' input settings are copied when any of the three flags is set.
    ''' </summary>
    Private Sub SaveTaskSchedule(ByRef scheduleMode As String, ByRef sourceConnectionString As String, ByRef targetConnectionString As String, ByRef copyTaskOptions As Boolean, ByVal optionName As String, ByVal optionValue As String, Optional ByRef taskName As String = "", Optional ByRef includeHostInput As Boolean = False, Optional ByRef includeProfiles As Boolean = False)
        ' Any failing statement stops the copy. The error is logged and the recordset and
        ' connections are closed.
        On Error GoTo SaveFailed
        Dim scheduleTable As String = ""
        Dim scheduleTargetTable As String = ""
        Dim selectQuery As String = ""
        Dim hostsListQuery As String = ""
        Dim scanOptionTable As String = ""
        Dim scanOptionTargetTable As String = ""
        Dim hostsListTable As String = ""
        Dim hostsListTargetTable As String = ""
        Dim hostInputTable As String = ""
        Dim hostInputTargetTable As String = ""
        Dim hostInputQuery As String = ""
        Dim sourceConnection As Object = Nothing
        Dim targetConnection As Object = Nothing
        Dim recordset As Object = Nothing

        targetConnection = Nothing
        recordset = Nothing
        ' If the source connection fails, nothing is touched. If only the target fails, the source
        ' is closed and the target is left as it was.
        If OpenDBConnectionEx(sourceConnection, sourceConnectionString) Then
            If OpenDBConnectionEx(targetConnection, targetConnectionString) Then
                ' The comparison is case sensitive, so any other value, including "temp", takes
                ' the second branch. Example: with mode "Temp" and task "A", the target schedule
                ' table is emptied and only source rows whose TaskName is "A" come across. In
                ' another mode, only target rows for "A" are removed, and all source rows are
                ' copied in under "A".
                If scheduleMode = "Temp" Then
                    scheduleTable = "[" & ADConnectionManager.GetSQLTablesName() & "InfotblSchedules]"
                    scheduleTargetTable = scheduleTable

                    selectQuery = "Select * from " & scheduleTable & " Where [TaskName] = " & Quotes(taskName)
                    ' The delete runs before the source read, so if OpenRecordsetEx then fails,
                    ' the target table stays empty.
                    targetConnection.Execute("Delete from " & scheduleTargetTable, , adExecuteNoRecords)
                Else
                    scheduleTable = "[" & ADConnectionManager.GetSQLTablesName() & "InfotblSchedules]"
                    scheduleTargetTable = scheduleTable

                    selectQuery = "Select * from " & scheduleTable
                    targetConnection.Execute("Delete from " & scheduleTargetTable & " Where [TaskName] =" & Quotes(taskName), , adExecuteNoRecords)
                End If

                If OpenRecordsetEx(sourceConnection, recordset, selectQuery) Then
                    While Not recordset.EOF
                        ' Both arms of copyTaskOptions insert the same columns; what changes the
                        ' column list is whether taskName is empty.
                        If copyTaskOptions Then
                            ' With a task name, every copied row is stamped with it, whatever
                            ' TaskName it had in the source. Without one, the TaskName column is
                            ' left out of the insert.
                            If (Not ISEmpty(taskName)) Then
                                ' Text fields go through Quotes, while a null Host Input Option
                                ' becomes 0 through Nvl and is written unquoted as a number.
                                targetConnection.Execute("Insert into " & scheduleTargetTable & "([TaskName],[Src Name],[RLevel],[STab],[Host Input Option]) values(" & Quotes(taskName) & "," & Quotes(recordset("Src Name").Value) & "," & Quotes(recordset("RLevel").Value) & "," & Quotes(recordset("STab").Value) & "," & Nvl(recordset("Host Input Option").Value, 0) & ")")
                            Else
                                targetConnection.Execute("Insert into " & scheduleTargetTable & "([Src Name],[RLevel],[STab],[Host Input Option]) values(" & Quotes(recordset("Src Name").Value) & "," & Quotes(recordset("RLevel").Value) & "," & Quotes(recordset("STab").Value) & "," & Nvl(recordset("Host Input Option").Value, 0) & ")")
                            End If
                        Else
                            If (Not ISEmpty(taskName)) Then
                                targetConnection.Execute("Insert into " & scheduleTargetTable & "([TaskName],[Src Name],[RLevel],[STab], [Host Input Option]) values(" & Quotes(taskName) & "," & Quotes(recordset("Src Name").Value) & "," & Quotes(recordset("RLevel").Value) & "," & Quotes(recordset("STab").Value) & "," & Nvl(recordset("Host Input Option").Value, 0) & ")")
                            Else
                                targetConnection.Execute("Insert into " & scheduleTargetTable & "([Src Name],[RLevel],[STab], [Host Input Option]) values(" & Quotes(recordset("Src Name").Value) & "," & Quotes(recordset("RLevel").Value) & "," & Quotes(recordset("STab").Value) & "," & Nvl(recordset("Host Input Option").Value, 0) & ")")
                            End If
                        End If
                        recordset.MoveNext()
                    End While
                    recordset.Close()
                End If

                ' Scan options and host lists are copied under the task name, so this block needs
                ' both the flag and a non-empty name.
                If copyTaskOptions = True And ISEmpty(taskName) = False Then
                    If scheduleMode = "Temp" Then
                        scanOptionTable = "[" & ADConnectionManager.GetSQLTablesName() & "InfotblDomainScanOption]"
                        scanOptionTargetTable = scanOptionTable
                        hostsListTable = "[" & ADConnectionManager.GetSQLTablesName() & "InfotblDomainSummaryHostsList]"
                        hostsListTargetTable = "[" & ADConnectionManager.GetSQLTablesName() & "InfotbltmpDomainSummaryHostsList]"
                        hostsListTargetTable = hostsListTable
                        selectQuery = "Select * from " & scanOptionTable & " Where [TaskName] = " & Quotes(taskName)
                        hostsListQuery = "Select * from " & hostsListTable & " Where [TaskName] = " & Quotes(taskName)
                        ' Both target tables are cleared before either copy starts.
                        targetConnection.Execute("Delete from " & scanOptionTargetTable, , adExecuteNoRecords)
                        targetConnection.Execute("Delete from " & hostsListTargetTable, , adExecuteNoRecords)
                    Else
                        scanOptionTable = "[" & ADConnectionManager.GetSQLTablesName() & "InfotblDomainScanOption]"
                        scanOptionTargetTable = scanOptionTable
                        hostsListTable = "[" & ADConnectionManager.GetSQLTablesName() & "InfotblDomainSummaryHostsList]"
                        hostsListTargetTable = hostsListTable

                        selectQuery = "Select * from " & scanOptionTable
                        hostsListQuery = "Select * from " & hostsListTable

                        targetConnection.Execute("Delete from " & scanOptionTargetTable & " Where [TaskName] =" & Quotes(taskName), , adExecuteNoRecords)
                        targetConnection.Execute("Delete from " & hostsListTargetTable & " Where [TaskName] =" & Quotes(taskName), , adExecuteNoRecords)
                    End If
                    ' The recordset variable is reused for each query, so each loop closes it
                    ' before the next OpenRecordsetEx call.
                    If OpenRecordsetEx(sourceConnection, recordset, selectQuery) Then
                        While Not recordset.EOF
                            ' The source TaskName is not read; taskName is written in its place.
                            targetConnection.Execute("Insert into " & scanOptionTargetTable & "([TaskName],[Report Name],DomainName,[Scan Option]) values(" & Quotes(taskName) & "," & Quotes(recordset("Report Name").Value) & "," & Quotes(recordset("DomainName").Value) & "," & Quotes(recordset("Scan Option").Value) & ")")
                            recordset.MoveNext()
                        End While
                        recordset.Close()
                    End If
                    ' Copy the target host list
                    If OpenRecordsetEx(sourceConnection, recordset, hostsListQuery) Then
                        While Not recordset.EOF
                            ' Only the domain and host name are taken from the source row.
                            targetConnection.Execute("Insert into " & hostsListTargetTable & "([TaskName],DomainName,[Host Name]) values(" & Quotes(taskName) & "," & Quotes(recordset("DomainName").Value) & "," & Quotes(recordset("Host Name").Value) & ")")
                            recordset.MoveNext()
                        End While
                        recordset.Close()
                    End If
                End If
                ' Unlike the block above, this one does not check taskName, so it also runs when
                ' the name is empty.
                If copyTaskOptions Or includeHostInput Or includeProfiles Then
                    If scheduleMode = "Temp" Then
                        hostInputTable = "[" & ADConnectionManager.GetSQLTablesName() & "InfotblReportHostInputSettings]"
                        hostInputTargetTable = "[" & ADConnectionManager.GetSQLTablesName() & "InfotblReportHostInputSettings]"
                        hostInputQuery = "SELECT * FROM " & hostInputTable & " WHERE [TaskName] = " & Quotes(taskName)
                        targetConnection.Execute("DELETE FROM " & hostInputTargetTable, , adExecuteNoRecords)
                    Else
                        hostInputTable = "[" & ADConnectionManager.GetSQLTablesName() & "InfotblReportHostInputSettings]"
                        hostInputTargetTable = "[" & ADConnectionManager.GetSQLTablesName() & "InfotblReportHostInputSettings]"
                        hostInputQuery = "SELECT * FROM " & hostInputTable
                        targetConnection.Execute("DELETE FROM " & hostInputTargetTable & " WHERE [TaskName] =" & Quotes(taskName), , adExecuteNoRecords)
                    End If

                    If OpenRecordsetEx(sourceConnection, recordset, hostInputQuery) Then
                        While Not recordset.EOF
                            ' Here Host Input Option goes through Quotes with no Nvl, unlike the
                            ' schedule copy, where a null is turned into 0.
                            targetConnection.Execute("INSERT INTO " & hostInputTargetTable & "([TaskName], [Report Name], [Host Input Option], [Profile Name], [Profile Type]) VALUES(" & Quotes(taskName) & "," &
                                          Quotes(recordset("Report Name").Value) & "," & Quotes(recordset("Host Input Option").Value) & "," & Quotes(recordset("Profile Name").Value) & "," & Quotes(recordset("Profile Type").Value) & ")")
                            recordset.MoveNext()
                        End While
                        recordset.Close()
                    End If
                End If


                ' The target is closed before the source, and only when it was opened. The source
                ' close runs whether or not the target opened.
                CloseDBConnectionEx(targetConnection)
            End If
            CloseDBConnectionEx(sourceConnection)
        End If

' Both the normal path and the error handler end here, dropping the object references.
CleanUp:
        recordset = Nothing
        sourceConnection = Nothing
        targetConnection = Nothing
        Exit Sub
SaveFailed:
        ' A failure can come while the recordset and both connections are still open, so all three
        ' are closed here. Resume CleanUp then clears the handled error and leaves the sub without
        ' raising it to the caller.
        mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "SaveTaskSchedule")
        CloseRecordsetEx(recordset)
        CloseDBConnectionEx(targetConnection)
        CloseDBConnectionEx(sourceConnection)
        Resume CleanUp
    End Sub
End Module
End Namespace
