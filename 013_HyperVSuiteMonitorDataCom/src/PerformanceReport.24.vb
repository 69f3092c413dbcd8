' Builds a per-day summary of averaged performance counters for each host or VM in the given list,
' and returns the date/value pairs it collected. For each host it picks the table for the backend
' (Access or SQL Server) and lists the distinct hard disks recorded in the date range. It
' registers any disks it has not seen before, then runs one AVG query per disk, counter and day.
' Results go into one DataTable that grows a row per disk-day (or per day when no disks exist) and
' a Double column per counter. The table is written to MainTableName only after every host has
' been processed, so a failure partway through saves nothing.
Imports System.Data.Common

Imports Hyper_V_Suite_Common
Imports CommonUtilities
Partial Public Class PerformanceReport
    Inherits DataCollectionBase
    ' =============================================================================================
    ' Class Declarations
    ' =============================================================================================

    ' ---Build table by instance---Build by Day summary -Completed ------

    Private Function AggregateVMSummaryByDaily(ByVal strReport As String, ByVal strCounter As String, ByVal strInstance As String, ByVal IsFromVM As Boolean, ByVal MainTableName As String, ByVal DHostlst As List(Of PerformanceCollection))
        ' ---------------------------------------------------------------------------------------------
        ' Procedure   :  AggregateVMSummaryByDaily(ByVal strReport As String, ByVal strCounter As String, ByVal strInstance As String, ByVal IsFromVM As Boolean, ByVal MainTableName As String, ByVal DHostlst As List(Of PerformanceCollection))
        ' Description : This function is used to get Summary report by day
        '               
        ' ---------------------------------------------------------------------------------------------
        Dim strNewTableName As String = ""
        Dim cmdVMSum As Object = Nothing


        Dim dr11 As Object = Nothing
        ' Counts rows added to dtDailySummary; later lines spell it RowCount, which in Visual
        ' Basic is this same variable, starting at 0.
        Dim Rowcount As Integer
        Dim HasValue As Boolean = False

        Dim strHDName As String = String.Empty
        Dim DtHDName As New DataTable
        Dim strSQL As String = ""
        Dim strEndDate As String = ""
        Dim strStartDate As Date = dtStartDate
        Dim strReportDate As String = ""
        Dim strText As String
        Dim dtDailySummary As New DataTable
        ' Counts disk-day (or day) groups that produced at least one non-null average; compared
        ' with RowCount to decide whether a value opens a new row or fills the last one.
        Dim intRowsWithValue As Integer = 0
        Dim hasRecords As Boolean = False
        Dim HostName As String = String.Empty
        Dim GuestName As String = String.Empty
        Dim TaskFromstring As String = String.Empty


        Dim arrHDName As New List(Of String)

        Try
            ' The fixed text columns are added first and in this order because the positional
            ' Rows.Add calls below rely on it; counter columns are appended after them.
            If Not dtDailySummary.Columns.Contains("Host Name") Then dtDailySummary.Columns.Add("Host Name", GetType(String))
            If IsFromVM Then If Not dtDailySummary.Columns.Contains("VM Name") Then dtDailySummary.Columns.Add("VM Name", GetType(String))
            If Not dtDailySummary.Columns.Contains("Hard Disk Name") Then dtDailySummary.Columns.Add("Hard Disk Name", GetType(String))
            If Not dtDailySummary.Columns.Contains("Summarize(By Day)") Then dtDailySummary.Columns.Add("Summarize(By Day)", GetType(String))
            Dim nDays As Integer

            ' The day loop below runs from 0 to nDays inclusive, so a range from the 1st to the
            ' 3rd gives nDays = 2 and three daily passes.
            nDays = DateDiff(DateInterval.Day, dtStartDate, dtEndDate) 'To get No of days between dtStartdate & dtEndDate 

            Dim intMaxProgress As Integer = nDays

            For Each IndividualHost In DHostlst

                ' Each host starts again from the first day of the range, and its progress count
                ' starts again at zero.
                strStartDate = dtStartDate

                Dim intProgress As Integer = 0

                If (IsFromVM = True) Then
                    GuestName = IndividualHost.VMName
                    HostName = IndividualHost.HostName
                    TaskFromstring = IndividualHost.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Daily summarize report for Selected VM " & Quotes(GuestName) & Space(1) & "in" & Space(1) & Quotes(HostName) & "...")
                Else
                    HostName = IndividualHost.HostName
                    TaskFromstring = IndividualHost.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Daily summarize report for Host " & Quotes(HostName) & Space(1) & "...") 'Collecting Summary -Host

                End If


                strText = ""
                ' Access uses a per-task database found through GetDBName and stored in CollectDB,
                ' while SQL Server derives the table name from the report and task names.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    strNewTableName = DbTableName(strReport)
                    CollectDB = GetDBName(TaskFromstring, "DataCollector", CurrentPath("", True))

                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    strNewTableName = SQLTableName(strReport, TaskFromstring)
                End If

                arrHDName = New List(Of String)
                ' This disk lookup branches on blnFromVM, not on the IsFromVM parameter. The '?'
                ' placeholders are filled in order with host then VM, and the date bounds cover
                ' the whole report range, not one day.
                If blnFromVM = True Then
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        strText = "Select Distinct [Hard Disk Name]  From " & strNewTableName & " Where [Host Name] =? AND [VM Name]= ? AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                        strText = "Select Distinct [Hard Disk Name]  From " & strNewTableName & " Where [Host Name] =? AND [VM Name]= ? AND [Time Stamped Recorded] >=" & Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                Else
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        strText = "Select Distinct [Hard Disk Name]  From " & strNewTableName & " Where [Host Name] =? AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                        strText = "Select Distinct [Hard Disk Name]  From " & strNewTableName & " Where [Host Name] =? AND [Time Stamped Recorded] >=" & Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                End If

                ' Fills arrHDName with the distinct disk names; the parameter array must match the
                ' placeholder count chosen above.
                GetHardDiskNameFromDB(CollectDB, strText, arrHDName, If(blnFromVM = True, {HostName, GuestName}, {HostName}))

                ' Adds each disk to CounterInstance once, keyed by VM for guests and by host
                ' otherwise, so repeated hosts or runs don't duplicate instances.
                For Each HardDiskname As String In arrHDName
                    If Not (IsInstanceExist(HardDiskname, GuestName, HostName)) Then
                        If blnFromVM = True Then
                            CounterInstance.Add(New CounterInstance With {.InstanceName = HardDiskname, .VMName = GuestName})
                        Else
                            CounterInstance.Add(New CounterInstance With {.InstanceName = HardDiskname, .HostName = HostName})
                        End If
                    End If
                Next

                objProcessingDlg.SetMaxProgressBarValue(intMaxProgress)
                For p = 0 To nDays
                    ' strEndDate holds the day's start (00:00:00) and strReportDate holds its end
                    ' (23:59:59), despite their names; together they bound one calendar day.
                    strEndDate = strStartDate.ToShortDateString & " 00:00:00"
                    strReportDate = strStartDate.ToShortDateString & " 23:59:59"

                    ' ToShortDateString and DateTime.Parse both use the current culture, so the
                    ' date text parses back to the same day.
                    Dim strStarttime As Date = DateTime.Parse(strEndDate)
                    Dim strEndtime As Date = DateTime.Parse(strReportDate)
                    Dim strStartDate1 = strStartDate.AddDays(1)

                    ' Resetting here means the host-level branch puts all counters for one day
                    ' into a single row.
                    HasValue = False
                    objProcessingDlg.SetProgress(intProgress, intMaxProgress)

                    ' With disks, rows are per disk per day; without them, one row per day is
                    ' built with a blank disk name.
                    If arrHDName.Count > 0 Then

                        For Each HardDiskname As String In arrHDName


                            ' Reset per disk, so each disk gets its own row for the day even when
                            ' the same counters are queried.
                            HasValue = False

                            For Each key As String In Counters.Keys

                                Dim strColumnName As String = key

                                ' The dotless key becomes the SQL column name, while strColumnName
                                ' becomes the table column; for example "Disk.Reads/sec" queries
                                ' [DiskReads/sec] and fills column "Disk Reads sec".
                                If key.Contains(".") Then key = key.Replace(".", "")
                                If strColumnName.Contains(".") Or strColumnName.Contains("\") Or strColumnName.Contains("/") Then
                                    strColumnName = strColumnName.Replace("\", " ")
                                    strColumnName = strColumnName.Replace(".", " ")
                                    strColumnName = strColumnName.Replace("/", " ")
                                End If

                                ' Each counter column is created only the first time it is seen
                                ' and is shared by all hosts, disks and days.
                                If Not dtDailySummary.Columns.Contains(strColumnName) Then
                                    dtDailySummary.Columns.Add(strColumnName, GetType(Double))


                                End If
                                DtHDName = New DataTable
                                If IsFromVM Then

                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                        ' The named placeholders are bound by position with host,
                                        ' VM and disk; the day bounds go into the text as Access
                                        ' #...# date literals.
                                        strSQL = "Select AVG([" & key & "]) AS TEST From  " & strNewTableName & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Hard Disk Name] =@P2 AND [Time Stamped Recorded] >= #" & strStarttime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & strEndtime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                        strSQL = "Select AVG([" & key & "]) AS TEST From  " & strNewTableName & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Hard Disk Name] =@P2 AND [Time Stamped Recorded] >= " & Quotes(strStarttime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(strEndtime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If
                                Else
                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then

                                        ' On the host path only host and disk are bound, so the
                                        ' placeholder count drops to two.
                                        strSQL = "Select AVG([" & key & "]) AS TEST From  " & strNewTableName & " Where [Host Name] =@P0 AND [Hard Disk Name] =@P1 AND [Time Stamped Recorded] >= #" & strStarttime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & strEndtime.ToString("yyyy-MM-dd HH:mm:ss") & "#"

                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then

                                        strSQL = "Select AVG([" & key & "]) AS TEST From  " & strNewTableName & " Where [Host Name] =@P0 AND [Hard Disk Name] =@P1 AND [Time Stamped Recorded] >= " & Quotes(strStarttime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(strEndtime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If
                                End If

                                ' The parameter array must line up with @P0, @P1 and @P2 in the
                                ' query just built; an AVG over matching rows normally comes back
                                ' as one row.
                                FillChartDataFromDB(DtHDName, strSQL, HostName, If(IsFromVM, {HostName, GuestName, HardDiskname}, {HostName, HardDiskname}))
                                If DtHDName.Rows.Count > 0 Then
                                    For Each drRow As DataRow In DtHDName.Rows
                                        ' AVG gives NULL when no samples match, and such a result
                                        ' adds no row and no list entry.
                                        If Not IsDBNull(drRow(0)) Then

                                            ' The first non-null counter in this disk-day group
                                            ' marks the group as needing a row.
                                            If Not HasValue Then
                                                intRowsWithValue += 1
                                                HasValue = True

                                            End If
                                            Dim PerformanceValue As Double
                                            PerformanceValue = drRow(0)
                                            Dim XValue As String
                                            Dim Recorddate As String
                                            XValue = (strEndDate & "-" & strReportDate)

                                            Recorddate = strStartDate.ToShortDateString()


                                            ' Every non-null average is also collected for the
                                            ' return value, keyed by its short date text, so one
                                            ' date can appear many times.
                                            Valuelist.Add(New KeyValuePair(Of String, Double)(Recorddate, PerformanceValue))


                                            ' Example: disk C on day 1 with counter A gives
                                            ' intRowsWithValue 1 > RowCount 0, so row 0 is added
                                            ' and RowCount becomes 1. Counter B then has 1 <= 1
                                            ' and fills row 0. Disk D's first value makes
                                            ' intRowsWithValue 2 > 1 and adds row 1.
                                            If intRowsWithValue <= RowCount Then
                                                dtDailySummary.Rows(RowCount - 1)(strColumnName) = PerformanceValue
                                            Else
                                                If IsFromVM Then
                                                    ' Positional values fill Host, VM, Disk and
                                                    ' Summarize in the column order set at the top; the
                                                    ' counter column is set separately just after.
                                                    dtDailySummary.Rows.Add(HostName, GuestName, HardDiskname, Recorddate)
                                                Else
                                                    ' Without the VM column, three values map to Host,
                                                    ' Disk and Summarize.
                                                    dtDailySummary.Rows.Add(HostName, HardDiskname, Recorddate)
                                                End If
                                                dtDailySummary.Rows(RowCount)(strColumnName) = PerformanceValue

                                                RowCount = RowCount + 1
                                            End If
                                        End If

                                    Next
                                End If

                            Next
                        Next

                    Else
                        ' Host-level pass: the same column naming, with the VM filter appended
                        ' only for VMs and no disk filter.
                        For Each key As String In Counters.Keys
                            Dim strColumnName As String = key

                            If key.Contains(".") Then key = key.Replace(".", "")
                            If strColumnName.Contains(".") Or strColumnName.Contains("\") Or strColumnName.Contains("/") Then
                                strColumnName = strColumnName.Replace("\", " ")
                                strColumnName = strColumnName.Replace(".", " ")
                                strColumnName = strColumnName.Replace("/", " ")
                            End If

                            If Not dtDailySummary.Columns.Contains(strColumnName) Then
                                dtDailySummary.Columns.Add(strColumnName, GetType(Double))
                            End If
                            DtHDName = New DataTable
                            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                strSQL = "Select AVG([" & key & "]) AS TEST From  " & strNewTableName & " Where [Host Name] =@P0" & If(IsFromVM, " AND [VM Name]= @P1", "") & " AND [Time Stamped Recorded] >= #" & strStarttime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & strEndtime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                strSQL = "Select AVG([" & key & "]) AS TEST From  " & strNewTableName & " Where [Host Name] =@P0" & If(IsFromVM, " AND [VM Name]= @P1", "") & " AND [Time Stamped Recorded] >= " & Quotes(strStarttime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(strEndtime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                            End If

                            ' Binds host, and VM when present, to @P0 and @P1 to match the
                            ' optional VM clause.
                            FillChartDataFromDB(DtHDName, strSQL, HostName, If(IsFromVM, {HostName, GuestName}, {HostName}))
                            If DtHDName.Rows.Count > 0 Then
                                For Each drRow As DataRow In DtHDName.Rows
                                    If Not IsDBNull(drRow(0)) Then
                                        If Not HasValue Then
                                            intRowsWithValue += 1
                                            HasValue = True

                                        End If
                                        Dim PerformanceValue As Double
                                        PerformanceValue = drRow(0)

                                        Dim XValue As String
                                        Dim Recorddate As String
                                        XValue = (strEndDate & "-" & strReportDate)

                                        Recorddate = strStartDate.ToShortDateString()


                                        Valuelist.Add(New KeyValuePair(Of String, Double)(Recorddate, PerformanceValue))

                                        ' Same row-merging rule as the disk path, but HasValue
                                        ' resets only per day, so every counter for that day
                                        ' shares one row.
                                        If intRowsWithValue <= RowCount Then
                                            dtDailySummary.Rows(RowCount - 1)(strColumnName) = PerformanceValue
                                        Else
                                            If IsFromVM Then
                                                ' A blank string stands in the Hard Disk Name column
                                                ' because no disk breakdown exists here.
                                                dtDailySummary.Rows.Add(HostName, GuestName, "", Recorddate)
                                            Else
                                                dtDailySummary.Rows.Add(HostName, "", Recorddate)
                                            End If
                                            dtDailySummary.Rows(RowCount)(strColumnName) = PerformanceValue
                                            RowCount = RowCount + 1

                                        End If
                                    End If

                                Next
                            End If
                        Next
                    End If
                    ' Moves to the next calendar day; the Date was computed before the queries so
                    ' the string forms above are not reused.
                    strStartDate = strStartDate1
                    ' Progress advances once per day for the current host, against the nDays
                    ' maximum set for that host.
                    intProgress += 1
                Next
            Next

            ' Writes the combined table for all hosts in one call, after every loop has finished.
            FillVMSummaryDataTableinDB(dtDailySummary, PerformanceDB, MainTableName)

        Catch ex As Exception
            ' Any exception skips the save above, is logged under this procedure's name, and the
            ' function still returns whatever Valuelist holds.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AggregateVMSummaryByDaily")
        End Try

        ' Valuelist gathers date/average pairs across every host, disk, counter and day processed
        ' in this call.
        Return Valuelist
    End Function

End Class
