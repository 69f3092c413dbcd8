' Builds a fifteen-minute-slot summary of performance counters for a list of hosts or virtual
' machines and hands it to a final aggregation step. The report window in the shared
' dtStartDate/dtEndDate fields is widened to whole hours, and a result table is created whose
' columns are the cleaned counter names plus identity columns. For each collection item, the
' distinct instance names in the window are read and registered in the shared CounterInstance
' list. Then, for every 15-minute slot, one AVG query runs per counter (per instance when
' instances exist), and each non-null average is written through
' StoreFifeteenMinutesofDayPropertiesIntoDB. The slot labels gathered along the way go, with
' CounterInstance, to AggregateByFifteenMinutesofDay, which fills MainTableName from the result
' table.
Imports Microsoft.VisualBasic.FileIO
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

    'Private Members

    Private Sub CollectFifteenMinutesofDay(MainTableName As String, strReport As String, _
                                           IsFromVM As Boolean, DHostlst As List(Of PerformanceCollection))
        Dim Resources As Object = Nothing
        Dim Resources1 As Object = Nothing
        Dim Sucess As Boolean = False
        Dim FromVMDetails As Boolean = False
        Dim strTimeRange As String = String.Empty
        Dim PerformanceDt As New DataTable
        Dim TotalCounter As Integer = 0
        Dim strCounterTmstamp As String = ""
        Dim strCounterValues As String = ""
        Dim TblCols As String = ""
        Dim TableName As String = ""
        Dim TblName As String = ""
        Dim lstFifteenMinutesofDay As New List(Of String)
        Dim CounterCollectionCount As Integer = 0
        Dim IsinstanceTableCreated As Boolean = False
        Dim VMName As String = String.Empty
        Dim HostNameCollection As String = String.Empty
        Dim TaskNameCollection As String = String.Empty
        Dim lstInstances As List(Of String) = Nothing
        ' Holds each distinct slot label of the form "start-end" across all items, counters and
        ' instances; AggregateByFifteenMinutesofDay receives it at the end.
        Dim FifteenMinutesofDayLst As New List(Of String)

        Try

            Dim MinutesRoundOff As Integer = 0

            ' Rounds the start down to the hour by subtracting its minutes, e.g. 10:37 becomes
            ' 10:00; only minutes change, and the field itself is rewritten, so later readers see
            ' the widened value.
            MinutesRoundOff = dtStartDate.Minute
            dtStartDate = dtStartDate.AddMinutes(-MinutesRoundOff)

            ' Rounds the end up to the next hour: 14:20 gives (60 - 20) Mod 60 = 40 and becomes
            ' 15:00, while 14:00 gives (60 - 0) Mod 60 = 0 and stays put; without the Mod a full
            ' extra hour would be added.
            MinutesRoundOff = dtEndDate.Minute
            MinutesRoundOff = (60 - MinutesRoundOff) Mod 60

            dtEndDate = dtEndDate.AddMinutes(MinutesRoundOff)

            ' Whole hours between the rounded bounds, e.g. 10:00 to 15:00 gives 5; four 15-minute
            ' slots per hour make 20 slots per item, which is also the progress bar maximum.
            Dim DateDiff As Integer = DateAndTime.DateDiff(DateInterval.Hour, dtStartDate, dtEndDate)
            Dim tmpStartDate As Date = dtStartDate
            Dim ProgCount As Integer = (DateDiff * 4)
            FifteenMinutesofDayLst.Clear()

            ' Builds the column list for the result table; separators \, . and / become spaces so
            ' "Disk.Read/sec" turns into the column [Disk Read sec], and each entry ends with a
            ' comma so the identity columns can follow.
            For Each varCounter As String In Counters.Keys

                If (varCounter.Contains("\") Or varCounter.Contains(".") Or varCounter.Contains("/")) Then
                    varCounter = varCounter.Replace("\", " ")
                    varCounter = varCounter.Replace(".", " ")
                    varCounter = varCounter.Replace("/", " ")
                End If

                ' Access uses Double and SQL Server uses Float; for any other backend no column is
                ' added and no table is created below.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    TblCols = TblCols & "[" & varCounter & "] Double" & ","
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    TblCols = TblCols & "[" & varCounter & "] Float" & ","
                End If
            Next

            ' The result table is named tblPerformanceFifteenMinutesofDay, prefixed on SQL Server
            ' by GetSQLTablesName; the VM variant adds a [VM Name] column, and the slot label is
            ' stored as text.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                TblName = "tblPerformanceFifteenMinutesofDay"
                If IsFromVM Then
                    TblCols = TblCols & "[Host Name] Text(255),[VM Name] Text(255),[Instance Name] Text(255),[FifteenMinutesofDay] Text(255)"
                Else
                    TblCols = TblCols & "[Host Name] Text(255),[Instance Name] Text(255),[FifteenMinutesofDay] Text(255)"
                End If
                CreateTableForMDB(PerformanceDB, TblName, TblCols)
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                TblName = ADConnectionManager.GetSQLTablesName & "tblPerformanceFifteenMinutesofDay"
                If IsFromVM Then
                    TblCols = TblCols & "[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Instance Name] nvarchar(255),[FifteenMinutesofDay] nvarchar(255)"
                Else
                    TblCols = TblCols & "[Host Name] nvarchar(255),[Instance Name] nvarchar(255),[FifteenMinutesofDay] nvarchar(255)"
                End If
                CreateTableForSQL(PerformanceDB, TblName, TblCols)
            End If

            ' Each collection item is processed in turn, all writing into the same result table
            ' and the same slot label list.
            For Each objCollect As PerformanceCollection In DHostlst

                ' Cancellation is checked here and once per slot; an early exit still lets the
                ' aggregation at the end run over whatever was stored so far.
                If mblnReportCollectionCanceled Then Exit For
                ' The slot cursor restarts at the rounded start for every item.
                tmpStartDate = dtStartDate
                Dim CounterCnt As Integer = 0
                Dim tmpEndDate As Date

                ' VMName is only assigned in VM mode, so in host mode it keeps its empty initial
                ' value when passed to IsInstanceExist and the store call.
                If IsFromVM Then
                    VMName = objCollect.VMName
                    HostNameCollection = objCollect.HostName
                    TaskNameCollection = objCollect.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Every 15 minutes of the day summarize report for Selected VM " & _
                                                          mGlob.Quotes(VMName) & Microsoft.VisualBasic.Space(1) & _
                                                          "in" & Microsoft.VisualBasic.Space(1) & _
                                                          mGlob.Quotes(HostNameCollection) & "...")
                Else
                    HostNameCollection = objCollect.HostName
                    TaskNameCollection = objCollect.TaskName

                    objProcessingDlg.SetReportDescription("Collecting Every 15 minutes of the day summarize report for Selected Host " & _
                                                          mGlob.Quotes(HostNameCollection) & Microsoft.VisualBasic.Space(1) & _
                                                          "...")
                End If

                objProcessingDlg.SetMaxProgressBarValue(ProgCount)

                Dim FilterCondition As String = ""
                ' Access reads from the report's table inside the task's DataCollector database
                ' file, found through GetDBName; SQL Server uses a per-task table name, and
                ' CollectDB is left as it was.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    TableName = DbTableName(strReport)
                    CollectDB = GetDBName(TaskNameCollection, "DataCollector", mGlob.CurrentPath("", True))
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    TableName = SQLTableName(strReport, TaskNameCollection)
                End If

                ' A fresh list per item, so instances found for one host or VM never leak into the
                ' next.
                lstInstances = New List(Of String)

                ' The choice here and the parameter array at the GetCounterInstanceFromDB call
                ' follow the blnFromVM field rather than the IsFromVM parameter, so the number of
                ' "?" placeholders matches only when both agree.
                If blnFromVM Then
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        ' Host and VM go in as "?" placeholders, while the date bounds are
                        ' inlined, as #...# literals for Access and quoted strings for SQL Server;
                        ' both ends of the window are inclusive.
                        FilterCondition = "Select Distinct [Instance Name]  From " & TableName & " Where [Host Name] =" & _
                                      "? AND [VM Name]= " & _
                                      "? AND [Time Stamped Recorded] >= #" & _
                                      dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _
                                      dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                        FilterCondition = "Select Distinct [Instance Name]  From " & TableName & " Where [Host Name] =" & _
                                      "? AND [VM Name]= " & _
                                      "? AND [Time Stamped Recorded] >= " & _
                                      mGlob.Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & _
                                      mGlob.Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                Else
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        ' In host mode the instance search is also limited to
                        ' SelectedCounterCategory, which is quoted inline rather than passed as a
                        ' parameter.
                        FilterCondition = "Select Distinct [Instance Name]  From " & TableName & " Where [Host Name] =" & _
                                      "? AND [Counter Category]= " & _
                                      mGlob.Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= #" & _
                                      dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _
                                      dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                        FilterCondition = "Select Distinct [Instance Name]  From " & TableName & " Where [Host Name] =" & _
                                      "? AND [Counter Category]= " & _
                                      mGlob.Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= " & _
                                      mGlob.Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & _
                                      mGlob.Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                End If

                ' Fills lstInstances with the distinct instance names found in the widened window
                ' for this host or VM.
                GetCounterInstanceFromDB(CollectDB, FilterCondition, lstInstances, If(blnFromVM, {HostNameCollection, VMName}, {HostNameCollection}))

                ' Each instance is added to the shared CounterInstance list only if
                ' IsInstanceExist does not already report it, keyed by VM name in VM mode and by
                ' host name otherwise.
                For Each iInstance As String In lstInstances
                    If Not IsInstanceExist(iInstance, VMName, HostNameCollection) Then
                        If blnFromVM Then
                            CounterInstance.Add(New CounterInstance With {.InstanceName = iInstance, .VMName = VMName})
                        Else
                            CounterInstance.Add(New CounterInstance With {.InstanceName = iInstance, .HostName = HostNameCollection})
                        End If
                    End If
                Next

                ' One pass per 15-minute slot; tmpStartDate moves forward by 15 minutes at the end
                ' of each pass on both branches below.
                For cnt As Integer = 1 To (DateDiff * 4)
                    If mblnReportCollectionCanceled Then Exit For
                    ' The slot label is built from the short time strings of the slot start and
                    ' end, so its text follows the current culture's short time pattern.
                    strCounterTmstamp = tmpStartDate.ToShortTimeString
                    tmpEndDate = tmpStartDate.AddMinutes(15)

                    objProcessingDlg.SetProgress(CounterCnt, ProgCount)

                    ' When instances exist, averages are taken per instance and counter; the slot
                    ' then advances and Continue For skips the no-instance branch below.
                    If lstInstances.Count > 0 Then
                        For Each iInstancekey As String In lstInstances
                            For Each varCounterKey As String In Counters.Keys
                                ' Two forms of each counter key are needed: the query column only
                                ' drops dots, while the stored name swaps \, . and / for spaces to
                                ' match the result table columns. For example, "Disk.Read/sec" is
                                ' queried as [DiskRead/sec] and stored as "Disk Read sec".
                                Dim varCounterKeyActualStr As String = varCounterKey
                                If varCounterKey.Contains(".") Then
                                    varCounterKey = varCounterKey.Replace(".", "")
                                End If

                                If varCounterKeyActualStr.Contains(".") Or varCounterKeyActualStr.Contains("\") Or varCounterKeyActualStr.Contains("/") Then
                                    varCounterKeyActualStr = varCounterKeyActualStr.Replace(".", " ")
                                    varCounterKeyActualStr = varCounterKeyActualStr.Replace("\", " ")
                                    varCounterKeyActualStr = varCounterKeyActualStr.Replace("/", " ")
                                End If

                                ' A new DataTable per query keeps rows from earlier counters out
                                ' of this result.
                                PerformanceDt = New DataTable

                                If IsFromVM Then
                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                        ' The slot is half-open (>= start, < end), so a sample
                                        ' exactly on a boundary counts in one slot only; @P0, @P1
                                        ' and @P2 are filled in order from the array passed to
                                        ' FillChartDataFromDB.
                                        strTimeRange = "Select AVG([" & varCounterKey & "]) AS TEST From " & TableName & _
                                        "  Where [Host Name] =@P0 AND [VM Name]= " & _
                                        "@P1 AND [Instance Name] =" & _
                                        "@P2 AND [Time Stamped Recorded] >= #" & _
                                        tmpStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & _
                                        tmpEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                        strTimeRange = "Select AVG([" & varCounterKey & "]) AS TEST From  " & TableName & _
                                        "  Where [Host Name] =@P0 AND [VM Name]= " & _
                                        "@P1 AND [Instance Name] =" & _
                                        "@P2 AND [Time Stamped Recorded] >= " & _
                                        Quotes(tmpStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & _
                                        Quotes(tmpEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If

                                Else
                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                        strTimeRange = "Select AVG([" & varCounterKey & "]) AS TEST From " & TableName & _
                                    "  Where [Host Name] =@P0 AND [Instance Name] =" & _
                                    "@P1 AND [Time Stamped Recorded] >= #" & _
                                    tmpStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & _
                                    tmpEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                        strTimeRange = "Select AVG([" & varCounterKey & "]) AS TEST From " & TableName & _
                                    "  Where [Host Name] =@P0 AND [Instance Name] =" & _
                                    "@P1 AND [Time Stamped Recorded] >= " & _
                                    Quotes(tmpStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & _
                                    Quotes(tmpEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If
                                End If

                                ' The end time of the slot becomes the second half of the label,
                                ' e.g. start 10:00 and end 10:15 give "10:00 AM-10:15 AM" under a
                                ' US culture.
                                strCounterValues = tmpEndDate.ToShortTimeString

                                ' The value array must follow the @P order of the query: host, VM,
                                ' instance in VM mode, or host, instance otherwise.
                                FillChartDataFromDB(PerformanceDt, strTimeRange, HostName, If(IsFromVM, {HostNameCollection, VMName, iInstancekey}, {HostNameCollection, iInstancekey}))
                                If PerformanceDt.Rows.Count > 0 Then
                                    For Each pDr As DataRow In PerformanceDt.Rows
                                        ' AVG returns NULL when no samples fall in the slot; such
                                        ' slots store nothing and add no label.
                                        If Not IsDBNull(pDr.Item(0)) Then
                                            Dim ProcessTime As Double = pDr.Item(0)
                                            Dim TimeStampInfo As String = strCounterTmstamp & "-" & strCounterValues
                                            ' A label is recorded once even though many counters
                                            ' and instances produce values for the same slot.
                                            If (FifteenMinutesofDayLst.Contains(TimeStampInfo) = False) Then
                                                FifteenMinutesofDayLst.Add(TimeStampInfo)
                                            End If
                                            ' Each average is stored under the cleaned counter
                                            ' name together with its instance name and slot label
                                            ' in the result table.
                                            StoreFifeteenMinutesofDayPropertiesIntoDB(HostNameCollection, VMName, varCounterKeyActualStr, ProcessTime, iInstancekey, TimeStampInfo, PerformanceDB, TblName, False)
                                        End If
                                    Next
                                End If
                            Next
                        Next
                        ' The slot advances only after every instance and counter has been queried
                        ' for it.
                        tmpStartDate = tmpEndDate
                        CounterCnt += 1
                        Continue For
                    End If

                    ' Without instances, the queries instead match rows whose [Instance Name]
                    ' equals an inlined empty string, so only host (and VM) are passed as
                    ' parameters.
                    For Each varCounterKey As String In Counters.Keys

                        Dim varCounterKeyActualStr As String = varCounterKey

                        If varCounterKey.Contains(".") Then
                            varCounterKey = varCounterKey.Replace(".", "")
                        End If

                        If varCounterKeyActualStr.Contains(".") Or varCounterKeyActualStr.Contains("\") Or varCounterKeyActualStr.Contains("/") Then
                            varCounterKeyActualStr = varCounterKeyActualStr.Replace(".", " ")
                            varCounterKeyActualStr = varCounterKeyActualStr.Replace("\", " ")
                            varCounterKeyActualStr = varCounterKeyActualStr.Replace("/", " ")
                        End If

                        ' A fresh table per counter, as in the instance branch.
                        PerformanceDt = New DataTable

                        ' The same half-open slot bounds and date literal styles as the instance
                        ' branch, with @P0 as host and @P1 as VM in VM mode.
                        If IsFromVM Then
                            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                strTimeRange = "Select AVG([" & varCounterKey & "]) AS TEST From " & TableName & _
                               " Where [Host Name] =@P0 AND [VM Name]= " & _
                               "@P1 AND [Instance Name] =" & _
                               Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & _
                               tmpStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & _
                               tmpEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                strTimeRange = "Select AVG([" & varCounterKey & "]) AS TEST From " & TableName & _
                               " Where [Host Name] =@P0 AND [VM Name]= " & _
                               "@P1 AND [Instance Name] =" & _
                               Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & _
                               Quotes(tmpStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & _
                               Quotes(tmpEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                            End If
                        Else
                            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                strTimeRange = "Select AVG([" & varCounterKey & "]) AS TEST From " & TableName & _
                                      " Where [Host Name] =@P0 AND [Instance Name] =" & _
                                      Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & _
                                      tmpStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & _
                                      tmpEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                strTimeRange = "Select AVG([" & varCounterKey & "]) AS TEST From " & TableName & _
                                      " Where [Host Name] =@P0 AND [Instance Name] =" & _
                                      Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & _
                                      Quotes(tmpStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & _
                                      Quotes(tmpEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                            End If
                        End If

                        strCounterValues = tmpEndDate.ToShortTimeString

                        ' The value array carries host, plus VM in VM mode, matching the
                        ' placeholders in the query just built.
                        FillChartDataFromDB(PerformanceDt, strTimeRange, HostName, If(IsFromVM, {HostNameCollection, VMName}, {HostNameCollection}))
                        If PerformanceDt.Rows.Count > 0 Then
                            For Each pDr As DataRow In PerformanceDt.Rows

                                ' NULL averages mean the slot had no samples for this counter and
                                ' are skipped.
                                If Not IsDBNull(pDr.Item(0)) Then
                                    Dim ProcessTime As Double = pDr.Item(0)
                                    Dim TimeStampInfo As String = strCounterTmstamp & "-" & strCounterValues
                                    If (FifteenMinutesofDayLst.Contains(TimeStampInfo) = False) Then
                                        FifteenMinutesofDayLst.Add(TimeStampInfo)
                                    End If
                                    ' Values from this branch are stored with an empty instance
                                    ' name, matching the rows they were averaged from.
                                    StoreFifeteenMinutesofDayPropertiesIntoDB(HostNameCollection, VMName, varCounterKeyActualStr, ProcessTime, "", TimeStampInfo, PerformanceDB, TblName, False)
                                End If
                            Next
                        End If
                    Next

                    ' Advances to the next slot after all counters are done.
                    tmpStartDate = tmpEndDate
                    CounterCnt += 1
                Next
            Next

            ' Runs once, after every item or after cancellation, combining the stored slot
            ' averages into MainTableName using the instances registered in CounterInstance and
            ' the collected slot labels.
            AggregateByFifteenMinutesofDay(DHostlst, CounterInstance, IsFromVM, MainTableName, TblName, FifteenMinutesofDayLst)
        Catch ex As Exception
            ' Any failure is logged with the method name and not rethrown, so the caller is not
            ' told, and an error before the aggregation call leaves MainTableName unfilled.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CollectFifteenMinutesofDay")
        End Try
    End Sub

End Class
