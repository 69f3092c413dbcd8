' Builds a half-hour-by-half-hour performance summary for each host and VM entry over the report
' window. The method rounds the shared start and end dates outward, then creates a results table
' with one floating-point column per counter plus host, VM, disk and slot-label columns. For every
' entry it finds the hard disks recorded in the window and walks the window in 30-minute slots. In
' each slot it averages every counter, per disk when disks exist and per VM otherwise, and stores
' each non-null average. The disk instances and slot labels gathered along the way are then handed
' to the aggregation step.
Imports Hyper_V_Suite_Common


Partial Public Class PerformanceReport

    Inherits DataCollectionBase

#Region "Member Declarations"


#End Region

#Region "Private Functions"


    ''' <summary>
    ''' Rewrites the shared dtStartDate and dtEndDate in place, so later code that reads them sees
    ''' the widened window. It also reads the shared Counters, CounterInstance and cancellation
    ''' flag.
    ''' </summary>
    Private Sub CollectVMSummaryHalfanHourofDay(ByVal MainTableName As String, ByVal strReport As String, ByVal IsFromVM As Boolean, ByVal DHostlst As List(Of PerformanceCollection))

        Dim strPerfTable As String = ""
        Dim dbconn = Nothing
        Dim CollectDBConn = Nothing
        Dim blnHostBased = False
        Dim blnTableExists As Boolean = False
        Dim strsql As String = String.Empty
        Dim DataTempcol As New DataTable()
        Dim icntHours As Integer = 0

        Dim strCounterQuery As String = ""
        Dim strQuery As String = ""

        Dim strResourceName As String = ""
        Dim strTimeStampped As String = ""
        Dim strEndTimeStampped As String = ""
        Dim strQueryCounter As String = ""
        Dim sPerfTable As String = ""

        Dim colHardDisk As New List(Of String)()
        Dim icntr As Integer = 0
        Dim blnCheck As Boolean = False
        Dim strTaskName As String = String.Empty
        Dim strHostName As String = String.Empty
        Dim strHardDisks As List(Of String) = Nothing
        Dim colHalfHour As New List(Of String)()

        Try


            ' Drops the minutes of the start, so 10:47 becomes 10:00. Seconds and smaller units
            ' are left as they were, and the first slot always begins on the hour.
            Dim icntMins As Integer = dtStartDate.Minute
            dtStartDate = dtStartDate.AddMinutes(-icntMins)

            ' Moves the end up to the next half-hour mark: 14:10 becomes 14:30, 14:45 becomes
            ' 15:00, and 14:30 or 14:00 stays unchanged.
            icntMins = dtEndDate.Minute
            If icntMins > 30 Then
                icntMins = 60 - icntMins
            ElseIf icntMins > 0 Then
                icntMins = 30 - icntMins
            End If
            dtEndDate = dtEndDate.AddMinutes(icntMins)

            icntHours = DateDiff(DateInterval.Hour, dtStartDate, dtEndDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)


            Dim tmpStartDate As DateTime = dtStartDate
            ' Counts the 30-minute slots, rounding up. For 10:00 to 14:30 that is 270 minutes / 30
            ' = 9 slots. The same value sets the progress bar maximum for each entry.
            Dim icntValue As Integer = CInt(Math.Ceiling(DateDiff(DateInterval.Minute, dtStartDate, dtEndDate) / 30))

            ' Builds the column list from the counter names, turning backslash, dot and slash into
            ' spaces so "Disk.Reads/sec" becomes the column "Disk Reads sec". Each entry ends with
            ' a comma, which the fixed columns appended below complete.
            For Each key As String In Counters.Keys
                If key.Contains("\") = True Or key.Contains(".") = True Or key.Contains("/") = True Then
                    key = key.Replace("\", " ")
                    key = key.Replace(".", " ")
                    key = key.Replace("/", " ")
                End If

                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    strQueryCounter += "[" & key & "] Double,"
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    strQueryCounter += "[" & key & "] Float,"
                End If

            Next

            ' The SQL Server name takes the prefix from GetSQLTablesName, while Access uses the
            ' bare name. The same strPerfTable is reused for every store and for the aggregation
            ' call.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                strPerfTable = "tblPerformanceHalfanHour"
                strQueryCounter += "[Host Name] Text(255),[VM Name] Text(255),[Hard Disk Name] Text(255),[HalfanHour] Text(255)"
                CreateTableForMDB(PerformanceDB, strPerfTable, strQueryCounter)
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                strPerfTable = ADConnectionManager.GetSQLTablesName() & "tblPerformanceHalfanHour"
                strQueryCounter += "[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Hard Disk Name] nvarchar(255),[HalfanHour] nvarchar(255)"
                CreateTableForSQL(PerformanceDB, strPerfTable, strQueryCounter)
            End If

            For Each Dhost In DHostlst

                ' Cancellation is checked before each entry and before each slot. Exiting either
                ' loop still falls through to the aggregation call, so partial results are
                ' aggregated.
                If mblnReportCollectionCanceled = True Then
                    Exit For
                End If

                ' Resets the slot cursor so each entry walks the same slots from the rounded
                ' start.
                tmpStartDate = dtStartDate
                Dim ictr As Integer = 0
                strResourceName = Dhost.VMName
                strHostName = Dhost.HostName
                strTaskName = Dhost.TaskName

                objProcessingDlg.SetReportDescription("Collecting Every Half hour of the day summarize report for Selected VM " & mGlob.Quotes(strResourceName) & Space(1) & "in" & Space(1) & mGlob.Quotes(strHostName) & "...")
                objProcessingDlg.SetMaxProgressBarValue(icntValue)

                strCounterQuery = ""
                ' Access reads samples from a per-task database file located by task name, while
                ' SQL Server reads from a table named for the report and task.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    sPerfTable = DbTableName(strReport)
                    CollectDB = GetDBName(strTaskName, "DataCollector", mGlob.CurrentPath("", True))
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    sPerfTable = SQLTableName(strReport, strTaskName)
                End If

                strHardDisks = New List(Of String)

                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    ' Both date bounds are inclusive here over the whole window, unlike the
                    ' half-open slot queries below. The host and VM names are passed with the
                    ' query alongside the two placeholders.
                    strCounterQuery = "Select Distinct [Hard Disk Name]  From " & sPerfTable & " Where [Host Name] =" + "? AND [VM Name]= " + "?" + " AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    strCounterQuery = "Select Distinct [Hard Disk Name]  From " & sPerfTable & " Where [Host Name] =" + "? AND [VM Name]= " + "?" + " AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                End If

                GetHardDiskNameFromDB(CollectDB, strCounterQuery, strHardDisks, strHostName, strResourceName)

                ' Registers each disk once per VM and host in CounterInstance, which the
                ' aggregation step receives.
                For Each strHDName In strHardDisks
                    If Not IsInstanceExist(strHDName, strResourceName, strHostName) Then
                        CounterInstance.Add(New CounterInstance With {.InstanceName = strHDName, .VMName = strResourceName})
                    End If
                Next

                For icntr = 1 To icntValue

                    If mblnReportCollectionCanceled Then
                        Exit For
                    End If
                    ' The slot label is built from short time strings, so its exact text, for
                    ' example "10:00 AM-10:30 AM", follows the current culture.
                    strTimeStampped = tmpStartDate.ToShortTimeString()
                    Dim tmpEndDate As DateTime = tmpStartDate.AddMinutes(30)

                    ' ictr counts the slots already finished, starting at 0, so progress shows
                    ' completed work.
                    objProcessingDlg.SetProgress(ictr, icntValue)

                    If strHardDisks.Count > 0 Then

                        For Each strHardDiskNames As String In strHardDisks

                            For Each key As String In Counters.Keys

                                ' Two forms of the counter name are used. key, with only its dots
                                ' removed, names the source column in the query. strCounter, with
                                ' separators turned to spaces, matches the column created above.
                                ' For example "Disk.Reads/sec" gives key "DiskReads/sec" and
                                ' strCounter "Disk Reads sec".
                                Dim strCounter As String = key
                                If key.Contains(".") = True Then
                                    key = key.Replace(".", "")
                                End If

                                If strCounter.Contains(".") = True Or strCounter.Contains("\") = True Or strCounter.Contains("/") = True Then
                                    strCounter = strCounter.Replace(".", " ")
                                    strCounter = strCounter.Replace("\", " ")
                                    strCounter = strCounter.Replace("/", " ")
                                End If

                                DataTempcol = New DataTable()

                                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                    ' The slot is half-open, start inclusive and end exclusive, so
                                    ' a sample taken exactly on a boundary counts in only one
                                    ' slot. @P0, @P1 and @P2 take the host, VM and disk names
                                    ' passed to FillChartDataFromDB.
                                    strQuery = "Select AVG([" & key + "]) AS TEST From  " & sPerfTable & " Where [Host Name] =" + "@P0 AND [VM Name]= " + "@P1 AND [Hard Disk Name] =@P2 AND [Time Stamped Recorded] >= #" & tmpStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & tmpEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                    strQuery = "Select AVG([" & key + "]) AS TEST From  " & sPerfTable & " Where [Host Name] =" + "@P0 AND [VM Name]= " + "@P1 AND [Hard Disk Name] =@P2 AND [Time Stamped Recorded] >= " & mGlob.Quotes(tmpStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & mGlob.Quotes(tmpEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If

                                strEndTimeStampped = tmpEndDate.ToShortTimeString()
                                FillChartDataFromDB(DataTempcol, strQuery, HostName, strHostName, strResourceName, strHardDiskNames)

                                If DataTempcol.Rows.Count > 0 Then
                                    For Each Drow As DataRow In DataTempcol.Rows
                                        ' AVG over a slot with no samples returns NULL. Such slots
                                        ' are skipped, so they neither get a label nor a stored
                                        ' row.
                                        If Not IsDBNull(Drow(0)) Then
                                            Dim objValue As Double = Drow(0)
                                            Dim tmpString As String = strTimeStampped + "-" + strEndTimeStampped
                                            ' colHalfHour keeps each distinct label once, in
                                            ' first-seen order across all entries, and later
                                            ' passes the labels to aggregation.
                                            If colHalfHour.Contains(tmpString) = False Then
                                                colHalfHour.Add(tmpString)
                                            End If
                                            ' Each stored row carries the disk name. The no-disk
                                            ' branch below stores an empty disk name instead.
                                            StoreHalfanHourPropertiesIntoDB(strHostName, strResourceName, strCounter, objValue, strHardDiskNames, tmpString, PerformanceDB, strPerfTable, True)
                                        End If
                                    Next
                                End If

                            Next
                        Next
                    Else

                        ' When no disks were found in the window, the same averaging runs across
                        ' the whole VM without a disk filter.
                        For Each key As String In Counters.Keys
                            Dim strCounter As String = key
                            If key.Contains(".") = True Then
                                key = key.Replace(".", "")
                            End If
                            If strCounter.Contains(".") = True Or strCounter.Contains("\") = True Or strCounter.Contains("/") = True Then
                                strCounter = strCounter.Replace(".", " ")
                                strCounter = strCounter.Replace("\", " ")
                                strCounter = strCounter.Replace("/", " ")
                            End If

                            DataTempcol = New DataTable()

                            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                strQuery = "Select AVG([" & key + "]) AS TEST From  " & sPerfTable & " Where [Host Name] =" + "@P0 AND [VM Name]= " + "@P1 AND [Time Stamped Recorded] >= #" & tmpStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & tmpEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                strQuery = "Select AVG([" & key + "]) AS TEST From  " & sPerfTable & " Where [Host Name] =" + "@P0 AND [VM Name]= " + "@P1 AND [Time Stamped Recorded] >= " & mGlob.Quotes(tmpStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & mGlob.Quotes(tmpEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                            End If

                            strEndTimeStampped = tmpEndDate.ToShortTimeString()
                            FillChartDataFromDB(DataTempcol, strQuery, HostName, strHostName, strResourceName)
                            If DataTempcol.Rows.Count > 0 Then
                                For Each Drow As DataRow In DataTempcol.Rows
                                    If Not IsDBNull(Drow(0)) Then
                                        Dim objValue As Double = Drow(0)
                                        Dim tmpString As String = strTimeStampped + "-" + strEndTimeStampped
                                        If colHalfHour.Contains(tmpString) = False Then
                                            colHalfHour.Add(tmpString)
                                        End If
                                        StoreHalfanHourPropertiesIntoDB(strHostName, strResourceName, strCounter, objValue, "", tmpString, PerformanceDB, strPerfTable, True)
                                    End If
                                Next
                            End If

                        Next

                    End If

                    ' Moves to the next slot. The end of one slot is the start of the next, so
                    ' slots neither overlap nor leave gaps.
                    tmpStartDate = tmpEndDate
                    ictr += 1

                Next

            Next
            ' Receives every entry, the disk instances, the cancel-independent IsFromVM flag, the
            ' target table and the collected slot labels. It runs only if nothing above threw.
            AggregateVMSummaryByHalfanHourofDay(DHostlst, CounterInstance, IsFromVM, MainTableName, strPerfTable, colHalfHour)


        Catch ex As Exception
            ' Any exception ends the whole collection for all remaining entries and skips
            ' aggregation. The log records the routine name literally as given.
            mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CollectVMSummaryHourofDay")
        End Try


    End Sub

#End Region

End Class
