' Builds an hourly-averaged performance report for each host or VM in a list, stores it in a
' summary table and returns the collected label/value pairs. For each list entry the code picks
' the backend's table and finds the distinct hard disks recorded in the report period. It then
' walks the period one hour at a time and queries the average of every counter for each disk and
' hour, or for the whole host or VM when no disk was found. Each disk-hour with at least one
' non-null average becomes one row, with one Double column per counter. Members not declared here
' (dtStartDate, dtEndDate, Counters, Valuelist, CounterInstance, CollectDB) supply the inputs and
' gather the results, and the progress dialog is updated along the way.
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob


Partial Public Class PerformanceReport
    Inherits DataCollectionBase

    ''' <summary>
    ''' No return type is declared, so the function returns Object: the Valuelist member. This
    ''' method only appends to Valuelist, so pairs from earlier calls stay in it. On any exception
    ''' the partly filled list is still returned.
    ''' </summary>
    Private Function AggregateVMSummaryByHour(strReport As String, strCounter As String, strInstance As String, IsFromVM As Boolean, MainTableName As String, DHostlst As List(Of PerformanceCollection))
        Dim strTable As String = ""
        Dim objcmd As Object = Nothing
        Dim svalue As Object = Nothing
        Dim blnValueExist As Boolean = False
        Dim blnIstanceExist As Boolean = False
        Dim strInstanceName As String = String.Empty
        Dim iHourCount As Integer = 0
        Dim CounterCollection As New DataTable
        Dim iCounter As Integer = 0
        Dim iTmp As Integer
        Dim dblValuetoAdd As Double
        Dim DCurrentdate As Date
        ' DTstart moves forward one hour at a time and is reset for every host at the start of
        ' that host's pass.
        Dim DTstart As Date = dtStartDate
        Dim strSQL As String = ""
        Dim strDateTime As String = ""
        Dim strtime As String = ""
        ' dtReport collects rows for every entry in DHostlst before the single database write at
        ' the end.
        Dim dtReport As New DataTable
        Dim iRow As Integer = 0
        ' iRow counts disk-hours that produced data and iRowCount counts rows actually added.
        ' Comparing the two decides between adding a new row and filling the last one.
        Dim iRowCount As Integer = 0
        Dim blnDataExist As Boolean = False
        Dim InstanceHostName As String = String.Empty
        Dim strVMName As String = String.Empty
        Dim strHostname As String = String.Empty
        Dim CounterInstancelst As New List(Of String)
        Try
            ' The text columns are created in this order: Host Name, then VM Name only for VMs,
            ' then Hard Disk Name and Summarize. The later Rows.Add calls pass values by position,
            ' so they depend on this order.
            If Not dtReport.Columns.Contains("Host Name") Then
                dtReport.Columns.Add("Host Name", GetType(String))
            End If
            If IsFromVM Then
                If Not dtReport.Columns.Contains("VM Name") Then
                    dtReport.Columns.Add("VM Name", GetType(String))
                End If

            End If
            If Not dtReport.Columns.Contains("Hard Disk Name") Then
                dtReport.Columns.Add("Hard Disk Name", GetType(String))
            End If
            If Not dtReport.Columns.Contains("Summarize(By Hourly)") Then
                dtReport.Columns.Add("Summarize(By Hourly)", GetType(String))
            End If

            'Calculate the Time Differece between start and End date
            iHourCount = DateDiff(DateInterval.Hour, dtStartDate, dtEndDate)
            ' The hour count is taken once for all hosts. For example, 08:00 to 11:00 gives 3, so
            ' the buckets are 08-09, 09-10 and 10-11.
            For Each objHostInfo As PerformanceCollection In DHostlst
                ' iTmp is this host's progress position, measured against the maximum of
                ' iHourCount.
                iTmp = 0
                If IsFromVM Then
                    strVMName = objHostInfo.VMName
                    strHostname = objHostInfo.HostName
                    strInstanceName = objHostInfo.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Hourly Report for Selected VM " & mGlob.Quotes((strVMName)) & Space(1) & "in" & Space(1) & mGlob.Quotes((strHostname)) & "...")
                Else
                    strHostname = objHostInfo.HostName
                    strInstanceName = objHostInfo.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Hourly Report for Selected Host " & mGlob.Quotes(strHostname) & Space(1) & "...")
                End If
                iCounter = iHourCount
                objProcessingDlg.SetMaxProgressBarValue(iCounter)
                DTstart = dtStartDate
                strSQL = ""
                ' Backend 0 resolves a per-instance database into CollectDB and uses #-delimited
                ' date literals. Backend 1 takes a table name that includes the instance. For any
                ' other value, strTable keeps its earlier value and strSQL stays empty.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    strTable = DbTableName(strReport)
                    CollectDB = GetDBName(strInstanceName, "DataCollector", mGlob.CurrentPath("", True))
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    strTable = SQLTableName(strReport, strInstanceName)
                End If
                CounterInstancelst = New List(Of String)
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ' This query covers the whole report period and includes both ends, unlike the
                    ' hourly windows below.
                    strSQL = "Select Distinct [Hard Disk Name]  From " & strTable & " Where [Host Name] =? AND [VM Name]= ? AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    strSQL = "Select Distinct [Hard Disk Name]  From " & strTable & " Where [Host Name] =? AND [VM Name]= ? AND [Time Stamped Recorded] >= " & Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                End If
                ' Fills CounterInstancelst with the disk names. The host and VM names passed here
                ' are the values for the two ? placeholders.
                GetHardDiskNameFromDB(CollectDB, strSQL, CounterInstancelst, strHostname, strVMName)
                For Each ctemp As String In CounterInstancelst
                    ' A disk name is added to CounterInstance only when IsInstanceExist does not
                    ' already find it. Whether it is tagged with the VM or the host follows
                    ' blnFromVM, not the IsFromVM parameter.
                    If Not IsInstanceExist(ctemp, strVMName, strHostname) Then
                        If blnFromVM Then
                            CounterInstance.Add(New CounterInstance() With {.InstanceName = ctemp, .VMName = strVMName})
                        Else
                            CounterInstance.Add(New CounterInstance() With {.InstanceName = ctemp, .HostName = strHostname})
                        End If
                    End If
                Next
                ' Each pass covers the window from DTstart up to, but not including, DCurrentdate.
                For i As Integer = 1 To iHourCount
                    blnIstanceExist = False
                    ' strtime is the bucket's start time and strDateTime its end time. Both go
                    ' into the row label.
                    strtime = DTstart.ToShortTimeString
                    DCurrentdate = DTstart.AddHours(1)
                    objProcessingDlg.SetProgress(iTmp, iCounter)
                    ' When no disks were found, the Else branch queries the host or VM without a
                    ' disk filter and leaves Hard Disk Name empty.
                    If CounterInstancelst.Count > 0 Then
                        For Each ctemp As String In CounterInstancelst
                            blnIstanceExist = False
                            ' Each counter key is used in two ways. Without dots it is the SQL
                            ' column, and with backslash, dot and slash turned into spaces it is
                            ' the report column. For example, "Disk.Reads/sec" queries
                            ' [DiskReads/sec] and fills column "Disk Reads sec".
                            For Each dckey As String In Counters.Keys
                                Dim chartKey As String = dckey
                                If dckey.Contains(".") Then
                                    dckey = dckey.Replace(".", "")
                                End If
                                If chartKey.Contains(".") Or chartKey.Contains("\") Or chartKey.Contains("/") Then
                                    chartKey = chartKey.Replace("\", " ")
                                    chartKey = chartKey.Replace(".", " ")
                                    chartKey = chartKey.Replace("/", " ")
                                End If
                                ' A column is added the first time it is needed. Rows added before
                                ' that hold DBNull in it.
                                If Not dtReport.Columns.Contains(chartKey) Then
                                    dtReport.Columns.Add(chartKey, GetType(Double))
                                End If
                                ' A new table is made for each query, so the previous counter's
                                ' average cannot be read again.
                                CounterCollection = New DataTable
                                If ADConnectionManager.BackEndDatabase = 0 Then

                                    ' The hour window includes its start and excludes its end. A
                                    ' sample stamped exactly on the hour falls into one bucket.
                                    strSQL = "Select AVG([" & dckey & "]) AS TEST From " & strTable & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Hard Disk Name] =@P2 AND [Time Stamped Recorded] >= #" & DTstart.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & DCurrentdate.ToString("yyyy-MM-dd HH:mm:ss") & "#"

                                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                    ' This backend takes quoted date strings instead of #
                                    ' literals, over the same half-open window.
                                    strSQL = "Select AVG([" & dckey & "]) AS TEST From  " & strTable & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Hard Disk Name] =@P2 AND [Time Stamped Recorded] >= " & Quotes(DTstart.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & Quotes(DCurrentdate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                                strDateTime = DCurrentdate.ToShortTimeString
                                ' The host, VM and disk values stand for the @P0, @P1 and @P2
                                ' placeholders in the query.
                                FillChartDataFromDB(CounterCollection, strSQL, HostName, strHostname, strVMName, ctemp)
                                If CounterCollection.Rows.Count > 0 Then
                                    For Each dr As DataRow In CounterCollection.Rows
                                        ' AVG gives a NULL result when the window has no samples.
                                        ' Skipping it means hours with no data create no row.
                                        If Not IsDBNull(dr(0)) Then

                                            ' blnIstanceExist is reset for every disk, so the
                                            ' first non-null counter of a disk-hour raises iRow
                                            ' exactly once.
                                            If Not blnIstanceExist Then
                                                iRow = iRow + 1
                                                blnIstanceExist = True
                                            End If
                                            dblValuetoAdd = dr(0)
                                            Dim strDateTimehr As String = strtime & "-" & strDateTime
                                            ' The label is the short date followed by the start
                                            ' and end times, for example date plus
                                            ' "(08:00-09:00)", formatted in the current culture.
                                            ' It is both the Valuelist key and the Summarize
                                            ' column value.
                                            Dim strDateTimenew As String = DTstart.ToShortDateString & "(" & strDateTimehr & ")"
                                            Valuelist.Add(New KeyValuePair(Of String, Double)(strDateTimenew, dblValuetoAdd))
                                            ' iRow has already been counted for this disk and
                                            ' hour, so this counter's value goes into the row
                                            ' added last. Otherwise a new row is added with its
                                            ' text columns, and the value is set in this
                                            ' counter's own column.
                                            If iRow <= iRowCount Then
                                                dtReport.Rows(iRowCount - 1)(chartKey) = dblValuetoAdd
                                            Else
                                                ' The text values fill the leading columns by
                                                ' position. The counter's own column is set on the
                                                ' next line.
                                                If IsFromVM Then
                                                    dtReport.Rows.Add(strHostname, strVMName, ctemp, strDateTimenew)
                                                Else
                                                    dtReport.Rows.Add(strHostname, ctemp, strDateTimenew)
                                                End If
                                                dtReport.Rows(iRowCount)(chartKey) = dblValuetoAdd

                                                ' After this increment iRow equals iRowCount, so the
                                                ' remaining counters of the same disk-hour write
                                                ' into this row.
                                                iRowCount = iRowCount + 1
                                            End If
                                        End If

                                    Next

                                End If


                            Next
                        Next
                    Else
                        ' blnIstanceExist is reset here only at the start of each hour, so every
                        ' counter of that hour shares one row.
                        For Each dckey As String In Counters.Keys
                            Dim chartKey As String = dckey
                            If dckey.Contains(".") Then
                                dckey = dckey.Replace(".", "")
                            End If
                            If chartKey.Contains(".") Or chartKey.Contains("\") Or chartKey.Contains("/") Then
                                chartKey = chartKey.Replace("\", " ")
                                chartKey = chartKey.Replace(".", " ")
                                chartKey = chartKey.Replace("/", " ")
                            End If
                            If Not dtReport.Columns.Contains(chartKey) Then
                                dtReport.Columns.Add(chartKey, GetType(Double))
                            End If
                            CounterCollection = New DataTable
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                strSQL = "Select AVG([" & dckey & "]) AS TEST From  " & strTable & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Time Stamped Recorded] >= #" & DTstart.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & DCurrentdate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                strSQL = "Select AVG([" & dckey & "]) AS TEST From  " & strTable & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Time Stamped Recorded] >= " & Quotes(DTstart.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & Quotes(DCurrentdate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                            End If
                            strDateTime = DCurrentdate.ToShortTimeString
                            ' No disk argument is passed, matching the query, which filters only
                            ' on host and VM.
                            FillChartDataFromDB(CounterCollection, strSQL, HostName, strHostname, strVMName)

                            If CounterCollection.Rows.Count > 0 Then
                                For Each dr As DataRow In CounterCollection.Rows
                                    If Not IsDBNull(dr(0)) Then
                                        If Not blnIstanceExist Then
                                            iRow = iRow + 1
                                            blnIstanceExist = True
                                        End If
                                        dblValuetoAdd = dr(0)
                                        Dim strDateTimehr As String = strtime & "-" & strDateTime
                                        Dim strDateTimenew As String = DTstart.ToShortDateString & "(" & strDateTimehr & ")"
                                        Valuelist.Add(New KeyValuePair(Of String, Double)(strDateTimenew, dblValuetoAdd))
                                        If iRow <= iRowCount Then
                                            dtReport.Rows(iRowCount - 1)(chartKey) = dblValuetoAdd
                                        Else
                                            If IsFromVM Then
                                                ' An empty Hard Disk Name marks rows that cover the
                                                ' whole host or VM.
                                                dtReport.Rows.Add(strHostname, strVMName, "", strDateTimenew)
                                            Else
                                                dtReport.Rows.Add(strHostname, "", strDateTimenew)
                                            End If
                                            dtReport.Rows(iRowCount)(chartKey) = dblValuetoAdd

                                            iRowCount = iRowCount + 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If

                    ' Moves to the next bucket. DCurrentdate becomes the start of the next hour,
                    ' so the boundary instant belongs to the later window only.
                    DTstart = DCurrentdate
                    ' iTmp moves the progress bar forward on the next SetProgress call.
                    iTmp = iTmp + 1
                Next i


            Next
            ' The report is written only once, after every host is done. This call is skipped if
            ' an exception occurs earlier.
            FillVMSummaryDataTableinDB(dtReport, PerformanceDB, MainTableName)
        Catch ex As Exception
            ' The exception is logged and not rethrown, so the caller still gets Valuelist.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AggregateVMSummaryByHour")
        End Try
        Return Valuelist
    End Function

End Class
