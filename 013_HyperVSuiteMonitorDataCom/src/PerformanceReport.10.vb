' Averages stored performance-counter samples into one row per host (or VM), counter instance and
' calendar day, and writes those rows to a summary table. AggregateByDaily walks each entry of the
' host list. For each entry it picks the task's data table (and, for Access, the task's database),
' then reads the distinct instance names in the date range. For every day it runs one AVG query
' per counter key. The dtTable, DBTopRows and ProcessCount locals decide whether an average starts
' a new row or fills a column of the row just added. Every non-null daily average also goes into
' the shared Valuelist, which is returned, and dtTable is saved through FillDataTableinDB once all
' hosts are done.
Imports Hyper_V_Suite_Common

Partial Public Class PerformanceReport
    Inherits DataCollectionBase
#Region "Variables, constants and Properties"

#End Region


#Region "Aggregate Report By Daily"
    ''' <summary>
    ''' strReport selects the source table and MainTableName the destination table; strCounter and
    ''' strInstance are not read here. The period comes from the class-level dtStartDate and
    ''' dtEndDate, and the columns averaged are the keys of Counters. Averages are added to
    ''' Me.Valuelist, which is never cleared here, so the returned list keeps whatever it already
    ''' held.
    ''' </summary>
    Private Function AggregateByDaily(ByVal strReport As String, ByVal strCounter As String, ByVal strInstance As String, ByVal IsFromVM As Boolean, _
                                      ByVal MainTableName As String, ByVal DHostlst As List(Of PerformanceCollection))
        Dim strTableName As String = ""
        Dim TotalRows As Integer
        Dim RowNumer As Integer
        Dim DBTopRows = 0
        Dim dttStartDate As DateTime
        Dim dttStartEndDate As DateTime
        Dim CollectValue As Object = Nothing
        Dim InstanceExists As Object = Nothing
        Dim IsValueExists As Boolean = False
        Dim IsLastData As Boolean = False
        Dim strcounterName As String = String.Empty
        Dim dtRes As New DataTable
        Dim RowIndex As Integer = 0
        Dim dtTable As New DataTable
        Dim ProcessCount As Integer = 0
        Dim ProcessCounter As Integer = 0
        Dim ValueExists As Boolean = False
        Dim strQuery As String
        Dim strStartDate As String
        Dim strEndDate As String
        Dim strHostName As String = String.Empty
        Dim strVmname As String = String.Empty
        Dim IsSummarized As Boolean
        Dim strTaskName As String = String.Empty
        Dim lstInstance As New List(Of String)()
        Dim strHostNameListedHostwise As String = String.Empty
        Dim strHostNameListedVMwise As String = String.Empty
        Try
            ' The identity columns are added first and in this order, because the positional
            ' Rows.Add calls below fill Host Name, optional VM Name, Instance Name and the day
            ' text in exactly this sequence.
            If Not dtTable.Columns.Contains("Host Name") Then
                dtTable.Columns.Add("Host Name", GetType(String))
            End If
            If IsFromVM Then
                If Not dtTable.Columns.Contains("VM Name") Then
                    dtTable.Columns.Add("VM Name", GetType(String))
                End If
            End If
            If Not dtTable.Columns.Contains("Instance Name") Then
                dtTable.Columns.Add("Instance Name", GetType(String))
            End If
            If Not dtTable.Columns.Contains("Summarize(By Day)") Then
                dtTable.Columns.Add("Summarize(By Day)", GetType(String))
            End If
            ' DateDiff counts day boundaries crossed, and the loop below runs 0 To TotalRows
            ' inclusive. A start and end two days apart gives TotalRows = 2 and three daily
            ' passes.
            TotalRows = CInt(DateDiff(DateInterval.Day, dtStartDate, dtEndDate))   ' count the rows
            dttStartDate = dtStartDate
            Dim TotalRowsCount As Integer = TotalRows
            ' Each list entry is processed on its own, so the day cursor and progress counter are
            ' reset here. DBTopRows and ProcessCount are not reset and keep counting across all
            ' hosts.
            For Each HostLst In DHostlst
                dttStartDate = dtStartDate
                RowNumer = 0
                If IsFromVM Then
                    strVmname = HostLst.VMName
                    strHostName = HostLst.HostName
                    strTaskName = HostLst.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Daily summarize report for Selected VM " & Hyper_V_Suite_Common.mGlob.Quotes(strVmname) & Space(1) & "in" & Space(1) & Hyper_V_Suite_Common.mGlob.Quotes(strHostName) & "...")
                Else
                    strHostName = HostLst.HostName
                    strTaskName = HostLst.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Daily summarize report for Host " & Hyper_V_Suite_Common.mGlob.Quotes(strHostName) & Space(1) & "...")
                End If


                strQuery = ""
                ' With Access, each task has its own database file, so CollectDB is repointed per
                ' entry. With SQL Server, only the table name changes per task.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    strTableName = Me.DbTableName(strReport)
                    Me.CollectDB = Me.GetDBName(strTaskName, "DataCollector", Hyper_V_Suite_Common.mGlob.CurrentPath("", True))
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    strTableName = Me.SQLTableName(strReport, strTaskName)    ' Attach proper table name to collect data from database

                End If

                lstInstance = New List(Of String)()
                ' The distinct-instance query is chosen by blnFromVM, while the per-day queries
                ' below are chosen by IsFromVM.
                If blnFromVM Then
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        ' The ? placeholders are filled from the value array passed to
                        ' GetCounterInstanceFromDB, host first and then VM name. Access needs #…#
                        ' date literals, while SQL Server gets the same timestamps as quoted
                        ' strings.
                        strQuery = "Select Distinct [Instance Name] " & " From " & strTableName & " Where [Host Name] =? AND [VM Name]= " &
                                "?" &
                                " AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                        strQuery = "Select Distinct [Instance Name] " & " From " & strTableName & " Where [Host Name] =? AND [VM Name]= " &
                                   "?" &
                                   " AND [Time Stamped Recorded] >=" & Hyper_V_Suite_Common.mGlob.Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & Hyper_V_Suite_Common.mGlob.Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If

                Else
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        ' For hosts, the instance list is narrowed to SelectedCounterCategory,
                        ' which is put into the query as a quoted literal rather than as a
                        ' parameter.
                        strQuery = "Select Distinct [Instance Name] " & " From " & strTableName & " Where [Host Name] =? AND [Counter Category]= " &
                                Hyper_V_Suite_Common.mGlob.Quotes(SelectedCounterCategory) &
                                " AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                        strQuery = "Select Distinct [Instance Name] " & " From " & strTableName & " Where [Host Name] =? AND [Counter Category]= " &
                                   Hyper_V_Suite_Common.mGlob.Quotes(SelectedCounterCategory) &
                                   " AND [Time Stamped Recorded] >=" & Hyper_V_Suite_Common.mGlob.Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & Hyper_V_Suite_Common.mGlob.Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""

                    End If
                End If

                ' lstInstance is refilled for this entry only. If it comes back empty, the day
                ' loop uses the branch that averages rows with an empty instance name.
                GetCounterInstanceFromDB(Me.CollectDB, strQuery, lstInstance, If(blnFromVM, {strHostName, strVmname}, {strHostName}))
                For Each strInstanceName In lstInstance
                    ' Instances are recorded once in Me.CounterInstance, tagged with the VM name
                    ' for VMs and the host name for hosts, so the same instance seen on a later
                    ' entry is not added again.
                    If Not IsInstanceExist(strInstanceName, strVmname, strHostName) Then
                        If blnFromVM Then
                            Me.CounterInstance.Add(New CounterInstance With {.InstanceName = strInstanceName, .VMName = strVmname})
                        Else
                            Me.CounterInstance.Add(New CounterInstance With {.InstanceName = strInstanceName, .HostName = strHostName})
                        End If
                    End If
                Next
                ' Progress is measured in days for the current entry, so the bar restarts from
                ' zero for each host or VM.
                objProcessingDlg.SetMaxProgressBarValue(CInt(TotalRowsCount))

                For rowCount = 0 To TotalRows
                    ' Going through the short date string sets the bounds to midnight and 23:59:59
                    ' of the current day, whatever time of day dtStartDate carried.
                    strStartDate = dttStartDate.ToShortDateString & " 00:00:00"
                    strEndDate = dttStartDate.ToShortDateString & " 23:59:59"
                    Dim dttStartdate1 = DateTime.Parse(strStartDate)
                    Dim dttEndDate1 = DateTime.Parse(strEndDate)
                    ' The next day is computed here but only applied at the end of the pass, so
                    ' every query in this pass uses the same day window.
                    dttStartEndDate = dttStartDate.AddDays(1)   '     adding day by day as rowcount
                    ValueExists = False
                    objProcessingDlg.SetProgress(CInt(RowNumer), CInt(TotalRowsCount))

                    ' This is the instance-aware path: one row per instance per day. The else path
                    ' handles tables whose samples have no instance name.
                    If lstInstance.Count > 0 Then
                        For Each strInstanceName In lstInstance
                            ' ValueExists is reset per instance, so ProcessCount grows by at most
                            ' one for each instance-day that has any non-null average.
                            ValueExists = False
                            For Each strDbColumnName In Counters.Keys
                                Dim strColumnName As String = strDbColumnName
                                ' Dots are removed only from the name used inside the SQL
                                ' brackets, for example a key "a.b/c" queries column "ab/c".
                                If strDbColumnName.Contains(".") Then
                                    strDbColumnName = strDbColumnName.Replace(".", "")
                                End If
                                ' The DataTable column name is built from the original key, with
                                ' backslash, dot and slash turned into spaces, so "a.b/c" becomes
                                ' "a b c". This matches the column that FillDataTableinDB
                                ' receives.
                                If strColumnName.Contains(".") Or strColumnName.Contains("\") Or strColumnName.Contains("/") Then
                                    strColumnName = strColumnName.Replace("\", " ")
                                    strColumnName = strColumnName.Replace(".", " ")
                                    strColumnName = strColumnName.Replace("/", " ")
                                End If
                                ' Counter columns are created lazily as Double on first use. A
                                ' counter that never yields a value for a row leaves that cell as
                                ' DBNull.
                                If Not dtTable.Columns.Contains(strColumnName) Then
                                    dtTable.Columns.Add(strColumnName, GetType(Double))
                                End If
                                ' A fresh result table per query keeps one counter's average from
                                ' being read as another's.
                                dtRes = New DataTable

                                If IsFromVM Then

                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then

                                        ' AVG is aliased as TEST and read back by position. The @P
                                        ' placeholders take host, VM and instance in the order of
                                        ' the array built in the FillChartDataFromDB call.
                                        strQuery = "Select AVG([" & strDbColumnName & "]) AS TEST From  " & strTableName & "  Where [Host Name] =@P0 AND [VM Name]= @P1" &
                                                       " AND [Instance Name] =@P2 AND [Time Stamped Recorded] >= #" &
                                                        dttStartdate1.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dttEndDate1.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then

                                        strQuery = "Select AVG([" & strDbColumnName & "]) AS TEST From  " & strTableName & "  Where [Host Name] =@P0 AND [VM Name]= @P1" &
                                                        " AND [Instance Name] =@P2 AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(dttStartdate1.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Hyper_V_Suite_Common.mGlob.Quotes(dttEndDate1.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If
                                Else
                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then

                                        strQuery = "Select AVG([" & strDbColumnName & "]) AS TEST From  " & strTableName & "  Where [Host Name] =@P0 AND [Instance Name] =@P1 AND [Time Stamped Recorded] >= #" &
                                                        dttStartdate1.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dttEndDate1.ToString("yyyy-MM-dd HH:mm:ss") & "#"

                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then

                                        strQuery = "Select AVG([" & strDbColumnName & "]) AS TEST From " & strTableName & " Where [Host Name] =@P0" &
                                                   " AND [Instance Name] =@P1 AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(dttStartdate1.ToString("yyyy-MM-dd HH:mm:ss")) &
                                                   " AND [Time Stamped Recorded] <= " & Hyper_V_Suite_Common.mGlob.Quotes(dttEndDate1.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If
                                End If

                                ' The value array must match the placeholder count of the query
                                ' just built: three values for VMs and two for hosts.
                                FillChartDataFromDB(dtRes, strQuery, strHostName, If(IsFromVM, {strHostName, strVmname, strInstanceName}, {strHostName, strInstanceName}))
                                If dtRes.Rows.Count > 0 Then
                                    For Each dr As DataRow In dtRes.Rows
                                        If Not IsDBNull(dr.Item(0)) Then
                                            ' Only the first non-null counter of an instance-day
                                            ' counts toward ProcessCount, which marks that a row
                                            ' is needed for it.
                                            If Not (ValueExists) Then
                                                ProcessCount += 1
                                                ValueExists = True
                                            End If

                                            ' The day's average is recorded in Valuelist under the
                                            ' short date text, so several counters or instances on
                                            ' the same day give several entries with the same key.
                                            Dim avgVal As Double = CDbl(dr.Item(0))
                                            Dim strKey As String = String.Concat(String.Concat(strStartDate, "-"), strEndDate)
                                            Dim strdate = dttStartDate.ToShortDateString
                                            Me.Valuelist.Add(New KeyValuePair(Of String, Double)(strdate, avgVal))
                                            ' DBTopRows equals the number of rows added so far.
                                            ' Trace: the first counter for an instance-day raises
                                            ' ProcessCount to 1 while DBTopRows is 0, so a row is
                                            ' added and DBTopRows becomes 1. The next counter sees
                                            ' 1 <= 1 and writes into row 0. The next instance
                                            ' raises ProcessCount to 2, which starts row 1.
                                            If ProcessCount <= DBTopRows Then
                                                dtTable.Rows(CInt(DBTopRows) - 1)(strColumnName) = avgVal     ' assigning the average value
                                            Else
                                                ' Rows.Add fills the leading identity columns by
                                                ' position, so the VM form passes one more value
                                                ' than the host form. The counter cell is set right
                                                ' after.
                                                If IsFromVM Then
                                                    dtTable.Rows.Add(strHostName, strVmname, strInstanceName, strdate)
                                                Else
                                                    dtTable.Rows.Add(strHostName, strInstanceName, strdate)
                                                End If
                                                dtTable.Rows(dtTable.Rows.Count - 1)(strColumnName) = avgVal     ' assigning the average value
                                                DBTopRows += 1
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        Next
                    Else

                        ' Without instance names, each counter is averaged over rows whose
                        ' Instance Name is empty, and the table row stores an empty instance name.
                        For Each strDbColumnName In Counters.Keys
                            Dim strColumnName As String = strDbColumnName
                            If strDbColumnName.Contains(".") Then
                                strDbColumnName = strDbColumnName.Replace(".", "")
                            End If
                            If strColumnName.Contains(".") Or strColumnName.Contains("\") Or strColumnName.Contains("/") Then
                                strColumnName = strColumnName.Replace("\", " ")
                                strColumnName = strColumnName.Replace(".", " ")
                                strColumnName = strColumnName.Replace("/", " ")
                            End If
                            If Not dtTable.Columns.Contains(strColumnName) Then
                                dtTable.Columns.Add(strColumnName, GetType(Double))
                            End If
                            dtRes = New DataTable
                            If IsFromVM Then
                                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then

                                    ' Only host and VM are parameters here. The instance filter is
                                    ' an inline quoted empty string, so the value array has one
                                    ' entry fewer than in the instance path.
                                    strQuery = "Select AVG([" & strDbColumnName & "]) AS TEST From  " & strTableName & " Where [Host Name] =@P0 AND [VM Name]= @P1" &
                                                   " AND [Instance Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" &
                                                    dttStartdate1.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dttEndDate1.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                    strQuery = "Select AVG([" & strDbColumnName & "]) AS TEST From  " & strTableName & " Where [Host Name] =@P0 AND [VM Name]= @P1" &
                                                   " AND [Instance Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(dttStartdate1.ToString("yyyy-MM-dd HH:mm:ss")) &
                                                     " AND [Time Stamped Recorded] <= " & Hyper_V_Suite_Common.mGlob.Quotes(dttEndDate1.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                            Else
                                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                    strQuery = "Select AVG([" & strDbColumnName & "]) AS TEST From  " & strTableName & " Where [Host Name] =@P0" &
                                               " AND [Instance Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & dttStartdate1.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dttEndDate1.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                    strQuery = "Select AVG([" & strDbColumnName & "]) AS TEST From  " & strTableName & " Where [Host Name] =@P0" &
                                               " AND [Instance Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(dttStartdate1.ToString("yyyy-MM-dd HH:mm:ss")) &
                                               " AND [Time Stamped Recorded] <= " & Hyper_V_Suite_Common.mGlob.Quotes(dttEndDate1.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If

                            End If
                            ' The array holds two values for VMs and one for hosts, matching the
                            ' @P placeholders of the queries above.
                            FillChartDataFromDB(dtRes, strQuery, strHostName, If(IsFromVM, {strHostName, strVmname}, {strHostName}))
                            If dtRes.Rows.Count > 0 Then
                                For Each dr As DataRow In dtRes.Rows
                                    If Not IsDBNull(dr.Item(0)) Then
                                        ' ValueExists was reset only at the start of this day's
                                        ' pass, so all counters of the day share one row once any
                                        ' of them returns a value.
                                        If Not (ValueExists) Then
                                            ProcessCount += 1
                                            ValueExists = True
                                        End If
                                        Dim avgVaL As Double = CDbl(dr.Item(0))
                                        Dim strKey As String = String.Concat(String.Concat(strStartDate, "-"), strEndDate)
                                        Dim strStartDt = dttStartDate.ToShortDateString()
                                        Me.Valuelist.Add(New KeyValuePair(Of String, Double)(strStartDt, avgVaL))
                                        ' This uses the same row-reuse rule as the instance path:
                                        ' when ProcessCount has not passed DBTopRows, the value
                                        ' goes into the last row added.
                                        If ProcessCount <= DBTopRows Then
                                            dtTable.Rows(CInt(DBTopRows) - 1)(strColumnName) = avgVaL     ' assigning the average value
                                        Else
                                            If IsFromVM Then
                                                dtTable.Rows.Add(strHostName, strVmname, String.Empty, strStartDt)
                                            Else
                                                dtTable.Rows.Add(strHostName, String.Empty, strStartDt)
                                            End If
                                            dtTable.Rows(dtTable.Rows.Count - 1)(strColumnName) = avgVaL     ' assigning the average value

                                            DBTopRows += 1
                                        End If
                                    End If
                                Next
                            End If
                        Next

                    End If

                    ' The cursor moves to the next day only after all instances and counters for
                    ' the current day are done.
                    dttStartDate = dttStartEndDate
                    RowNumer += 1

                Next
            Next
            ' The summary table is written only after all hosts finish without error. An exception
            ' on any host skips this save for every host.
            FillDataTableinDB(dtTable, Me.PerformanceDB, MainTableName)
        Catch ex As Exception
            ' Errors are logged rather than rethrown, and control falls through to return the
            ' averages gathered up to the failure.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AggregateByDaily")
        End Try
        ' The return value is the shared Valuelist, which includes entries added by earlier calls
        ' as well as this one.
        AggregateByDaily = Valuelist
    End Function

#End Region

End Class
