' Builds a summarized raw-data table for a performance report and stores it in the performance
' database. For each host or VM entry in the given list, it resolves the back-end table (and, for
' Access, the collector database file). It then reads the distinct instance names recorded between
' dtStartDate and dtEndDate and adds any new ones to the shared CounterInstance list. Next it
' reads each counter in Counters for each instance and lays the samples out side by side, with one
' column per counter and one row per sample position. The finished table is written in a single
' call at the end, and any exception is logged and ends the run before that write.
Imports Hyper_V_Suite_Common.ADConnectionManager
Imports Hyper_V_Suite_Common.mGlob
Imports System.Management
Partial Public Class PerformanceReport
    Inherits DataCollectionBase

    ''' <summary>
    ''' strReport picks the source table, and DHostlst supplies the host, VM and task entries to
    ''' summarize. IsFromVM adds the VM Name column and the VM filters on the sample queries, and
    ''' MainTableName names the destination table.
    ''' </summary>
    Private Function SummarizeReport(strReport As String, strCounter As String, strInstance As String, IsFromVM As Boolean, MainTableName As String, DHostlst As List(Of Hyper_V_Suite_Common.PerformanceCollection))
        Dim sKEY As String = ""
        Dim RemoteObject As Object = Nothing
        Dim RemoteObjectA As Object = Nothing
        Dim validAccount As Boolean = False
        Dim isinstancev As Boolean = False
        Dim ps As String = String.Empty

        ' Scratch table, replaced before every counter query so that rows from the previous
        ' counter never leak into the next one.
        Dim datG As New DataTable
        ' Index in datT of the first row belonging to the instance currently being processed;
        ' positional merging is relative to it.
        Dim CurrRow As Integer = 0
        Dim offSet As Integer
        Dim curdate As DateTime = dtStartDate
        Dim enddate As DateTime = dtEndDate

        Dim SUMQRY As String = ""
        Dim MINQRY As String = ""
        Dim sQRY As String = ""
        ' Number of rows created so far for the current instance; a sample at a position at or
        ' below this value updates an existing row instead of adding one.
        Dim Count As Integer = 0
        Dim istableexist As Boolean = False
        ' Output table shared by every entry in DHostlst; each entry's rows are appended after the
        ' earlier ones.
        Dim datT As New DataTable
        Dim HostName As String = String.Empty
        Dim VMName As String = String.Empty
        Dim TaskName As String = String.Empty
        Dim InstanceNameList As New List(Of String)
        Try
            ' Column order matters. Rows.Add below fills by position (host, optional VM, instance,
            ' time stamp), so these columns must be added first and in this order.
            If Not datT.Columns.Contains("Host Name") Then
                datT.Columns.Add("Host Name", GetType(System.String))
            End If
            If IsFromVM = True AndAlso Not datT.Columns.Contains("VM Name") Then
                datT.Columns.Add("VM Name", GetType(System.String))
            End If
            If Not datT.Columns.Contains("Instance Name") Then
                datT.Columns.Add("Instance Name", GetType(System.String))
            End If
            If Not datT.Columns.Contains("Summarize(Raw Data)") Then
                datT.Columns.Add("Summarize(Raw Data)", GetType(System.String))
            End If

            ' Entries are processed one at a time, and each resets curdate, so every query covers
            ' the full dtStartDate to dtEndDate range.
            For Each dc In DHostlst
                Dim sQuery As String = ""
                curdate = dtStartDate
                If IsFromVM = True Then
                    VMName = dc.VMName
                    HostName = dc.HostName
                    TaskName = dc.TaskName
                Else
                    HostName = dc.HostName
                    TaskName = dc.TaskName
                End If
                ' With Access, CollectDB is pointed at the collector file for this task. With SQL
                ' Server, the task name is part of the table key instead.
                If BackEndDatabase = BackEndDatabaseType.Access Then
                    sKEY = DbTableName(strReport)
                    CollectDB = GetDBName(TaskName, "DataCollector", CurrentPath("", True))
                ElseIf BackEndDatabase = BackEndDatabaseType.SQLServer Then
                    sKEY = SQLTableName(strReport, TaskName)
                End If

                InstanceNameList = New List(Of String)
                ' When blnFromVM is set, instances are filtered by host and VM; otherwise they are
                ' filtered by host and the selected counter category.
                If blnFromVM Then
                    If BackEndDatabase = BackEndDatabaseType.Access Then
                        ' Access needs #...# date literals while SQL Server takes quoted strings;
                        ' both use the yyyy-MM-dd HH:mm:ss format, and both bounds are inclusive.
                        sQuery = "Select Distinct [Instance Name]  From " & sKEY & " Where [Host Name] =? AND [VM Name]= ? AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf BackEndDatabase = BackEndDatabaseType.SQLServer Then
                        sQuery = "Select Distinct [Instance Name]  From " & sKEY & " Where [Host Name] =? AND [VM Name]= ? AND [Time Stamped Recorded] >= " & Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                Else
                    If BackEndDatabase = BackEndDatabaseType.Access Then
                        sQuery = "Select Distinct [Instance Name]  From " & sKEY & " Where [Host Name] =? AND [Counter Category]= " & Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf BackEndDatabase = BackEndDatabaseType.SQLServer Then
                        sQuery = "Select Distinct [Instance Name]  From " & sKEY & " Where [Host Name] =? AND [Counter Category]= " & Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= " & Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                End If

                ' The array values bind to the ? placeholders in order, so the VM name is passed
                ' only when the query has a second placeholder.
                GetCounterInstanceFromDB(CollectDB, sQuery, InstanceNameList, If(blnFromVM, {HostName, VMName}, {HostName}))
                For Each dr In InstanceNameList
                    ' Only instances not yet known for this VM or host are registered, so repeated
                    ' entries do not add duplicates to CounterInstance.
                    If IsInstanceExist(dr, VMName, HostName) = False Then
                        If blnFromVM Then
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance() With {.InstanceName = dr, .VMName = VMName})
                        Else
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance() With {.InstanceName = dr, .HostName = HostName})
                        End If
                    End If
                Next
                If InstanceNameList.Count > 0 Then
                    For Each sIntance In InstanceNameList
                        Count = 0
                        ' Captured before any counter adds rows, so every counter of this instance
                        ' addresses the same block of rows.
                        CurrRow = datT.Rows.Count
                        istableexist = False

                        ' Counters are read in key order; the first counter that returns samples
                        ' creates the rows, and later counters fill their columns into those rows.
                        For Each vObject As String In Counters.Keys
                            Dim sCounter As String = vObject
                            Dim sNewCounter As String = sCounter
                            ' The query uses the counter name with dots turned into spaces. For
                            ' example, "Processor.Time" becomes [Processor Time].
                            If vObject.Contains(".") Then vObject = vObject.Replace(".", " ")
                            ' The table column additionally replaces backslashes and slashes. For
                            ' example, "Disk\Reads/sec" is queried as is but stored in column
                            ' "Disk Reads sec".
                            If sNewCounter.Contains(".") Or sNewCounter.Contains("\") Or sNewCounter.Contains("/") Then
                                sNewCounter = sNewCounter.Replace("\", " ")
                                sNewCounter = sNewCounter.Replace(".", " ")
                                sNewCounter = sNewCounter.Replace("/", " ")
                            End If
                            ' The existence check lets the same counter reuse one column across
                            ' instances and entries. Cells that a counter never fills stay DBNull.
                            If Not datT.Columns.Contains(sNewCounter) Then
                                datT.Columns.Add(sNewCounter, GetType(System.Double))
                            End If

                            datG = New DataTable
                            If IsFromVM Then
                                If BackEndDatabase = BackEndDatabaseType.Access Then
                                    ' Distinct collapses samples that share both value and time
                                    ' stamp, so each such pair takes only one row position.
                                    sQRY = "Select Distinct [" & vObject & "],[Time Stamped Recorded]  From  " & sKEY & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Instance Name] =@P2 AND [Time Stamped Recorded] >= #" & curdate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & enddate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf BackEndDatabase = BackEndDatabaseType.SQLServer Then
                                    sQRY = "Select Distinct [" & vObject & "],[Time Stamped Recorded]  From  " & sKEY & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Instance Name] =@P2 AND [Time Stamped Recorded] >= " & Quotes(curdate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(enddate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                            Else
                                If BackEndDatabase = BackEndDatabaseType.Access Then
                                    sQRY = "Select Distinct [" & vObject & "],[Time Stamped Recorded]  From  " & sKEY & " Where [Host Name] =@P0 AND [Instance Name] =@P1 AND [Time Stamped Recorded] >= #" & curdate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & enddate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf BackEndDatabase = BackEndDatabaseType.SQLServer Then
                                    sQRY = "Select Distinct [" & vObject & "],[Time Stamped Recorded] From  " & sKEY & " Where [Host Name] =@P0 AND [Instance Name] =@P1 AND [Time Stamped Recorded] >=" & Quotes(curdate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(enddate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                            End If
                            ' The values bind to @P0, @P1 and @P2 in array order: host, then VM
                            ' when reading from a VM, then instance.
                            FillChartDataFromDB(datG, sQRY, HostName, If(IsFromVM, {HostName, VMName, sIntance}, {HostName, sIntance}))

                            If datG.Rows.Count > 0 Then
                                Dim intSampleOffset As Integer = 0
                                For Each rRow As DataRow In datG.Rows

                                    ' Null samples are skipped and do not move intSampleOffset, so the
                                    ' next non-null sample takes their row position.
                                    If IsDBNull(rRow.Item(0)) = False Then

                                        intSampleOffset = intSampleOffset + 1
                                        offSet = offSet + 1

                                        If istableexist = False Then
                                            istableexist = True
                                        End If

                                        ' A value that cannot convert to Double throws, which
                                        ' jumps to the Catch block, so no part of the table is
                                        ' written.
                                        Dim dblValue As Double = CType(rRow.Item(0), Double)
                                        ' The time stamp is converted to text and becomes the
                                        ' row's Summarize(Raw Data) value when this sample creates
                                        ' the row.
                                        Dim sTimeStrip As String = CType(rRow.Item(1), String)
                                        Dim datestring As String = curdate.ToShortDateString & "(" & sTimeStrip & ")"
                                        ' If an earlier counter already created a row at this
                                        ' position, only this counter's column is set there.
                                        ' Otherwise a new row is added carrying the time stamp,
                                        ' with this value in this counter's column.
                                        If intSampleOffset <= Count Then
                                            ' Samples are matched by position, not by time. If the
                                            ' first counter yields 3 samples, Count becomes 3 and
                                            ' rows CurrRow to CurrRow+2 exist. If a second counter
                                            ' then yields 4 samples, its first 3 go into those
                                            ' rows, and the 4th adds a row, making Count 4.
                                            datT.Rows(CurrRow + intSampleOffset - 1).Item(sNewCounter) = dblValue
                                        Else
                                            If IsFromVM Then
                                                ' Rows.Add fills the leading columns by position, so
                                                ' the value list must match the host, VM, instance
                                                ' and time stamp column order set up above.
                                                datT.Rows.Add(HostName, VMName, sIntance, sTimeStrip).Item(sNewCounter) = dblValue
                                            Else
                                                datT.Rows.Add(HostName, sIntance, sTimeStrip).Item(sNewCounter) = dblValue
                                            End If
                                            ' Counts only rows created here, keeping the next
                                            ' counter's positional merge within this instance's
                                            ' block.
                                            Count = Count + 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    Next
                Else
                    ' With no instance names found, the counters are read once for rows whose
                    ' Instance Name is empty, and those rows get an empty instance cell.
                    Count = 0
                    CurrRow = datT.Rows.Count
                    For Each vObject As String In Counters.Keys
                        Dim sCounter As String = vObject
                        Dim sNewCounter As String = sCounter
                        If vObject.Contains(".") Then vObject = vObject.Replace(".", " ")
                        If sNewCounter.Contains(".") Or sNewCounter.Contains("\") Or sNewCounter.Contains("/") Then
                            sNewCounter = sNewCounter.Replace("\", " ")
                            sNewCounter = sNewCounter.Replace(".", " ")
                            sNewCounter = sNewCounter.Replace("/", " ")
                        End If
                        If Not datT.Columns.Contains(sNewCounter) Then
                            datT.Columns.Add(sNewCounter, GetType(System.Double))
                        End If

                        datG = New DataTable
                        If IsFromVM Then
                            If BackEndDatabase = BackEndDatabaseType.Access Then
                                ' Unlike the per-instance queries, these queries have no Distinct,
                                ' so duplicate value and time pairs each take their own row
                                ' position.
                                sQRY = "Select [" & vObject & "],[Time Stamped Recorded]  From  " & sKEY & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Instance Name] =" & Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & curdate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & enddate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            ElseIf BackEndDatabase = BackEndDatabaseType.SQLServer Then
                                sQRY = "Select [" & vObject & "],[Time Stamped Recorded]  From  " & sKEY & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Instance Name] =" & Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & Quotes(curdate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(enddate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                            End If
                        Else
                            If BackEndDatabase = BackEndDatabaseType.Access Then
                                sQRY = "Select [" & vObject & "],[Time Stamped Recorded]  From  " & sKEY & " Where [Host Name] =@P0 AND [Instance Name] =" & Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & curdate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & enddate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            ElseIf BackEndDatabase = BackEndDatabaseType.SQLServer Then
                                sQRY = "Select [" & vObject & "],[Time Stamped Recorded]  From  " & sKEY & " Where [Host Name] =@P0 AND [Instance Name] =" & Quotes(String.Empty) & " AND [Time Stamped Recorded] >=" & Quotes(curdate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(enddate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                            End If
                        End If
                        ' Only host and VM are bound here because the empty instance name is
                        ' written into the query as a literal.
                        FillChartDataFromDB(datG, sQRY, HostName, If(IsFromVM, {HostName, VMName}, {HostName}))

                        If datG.Rows.Count > 0 Then
                            Dim intSampleOffset As Integer = 0
                            For Each rRow As DataRow In datG.Rows

                                If IsDBNull(rRow.Item(0)) = False Then

                                    intSampleOffset = intSampleOffset + 1
                                    offSet = offSet + 1

                                    If istableexist = False Then
                                        istableexist = True
                                    End If

                                    Dim dblValue As Double = CType(rRow.Item(0), Double)
                                    Dim sTimeStrip As String = CType(rRow.Item(1), String)
                                    Dim datestring As String = curdate.ToShortDateString & "(" & sTimeStrip & ")"
                                    If intSampleOffset <= Count Then
                                        ' Same positional merge as the per-instance block: CurrRow
                                        ' plus the sample position minus one locates the existing
                                        ' row.
                                        datT.Rows(CurrRow + intSampleOffset - 1).Item(sNewCounter) = dblValue
                                    Else
                                        If IsFromVM Then
                                            datT.Rows.Add(HostName, VMName, "", sTimeStrip).Item(sNewCounter) = dblValue
                                        Else
                                            datT.Rows.Add(HostName, "", sTimeStrip).Item(sNewCounter) = dblValue
                                        End If
                                        Count = Count + 1
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            Next

            ' The table, holding the rows of all entries, is written once under MainTableName, so
            ' a failure anywhere above leaves nothing stored for this run.
            FillDataTableinDB(datT, PerformanceDB, MainTableName)
        Catch ex As Exception
            ' The exception is logged with the module and method name and not rethrown, so the
            ' caller continues and receives the return value as normal.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "SummarizeReport")
        End Try
        ' Returns the class member Valuelist, not the table built here; this method does not
        ' change Valuelist.
        Return Valuelist
    End Function

End Class
