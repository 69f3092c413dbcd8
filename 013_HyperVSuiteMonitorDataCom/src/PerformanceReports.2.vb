' Builds a daily and weekly summary of performance counters for each host or VM in a list, then
' passes the stored rows to a weekly aggregation step. It first creates the weekly results table,
' with one numeric column per counter plus text columns for host, VM, hard disk and week. For each
' list entry it picks the source table for the active back-end database, finds the distinct hard
' disk names recorded in the report window and registers any new disk instances. It then walks
' each day from dtStartDate to dtEndDate, averages every counter over that day and writes each
' non-null average, tagged with its week-of-year number, into that table. The processing dialog
' and the mblnReportCollectionCanceled flag are shared with the rest of the class for progress and
' cancellation.
Imports OleDb
Imports System.Globalization
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.ADConnectionManager
Partial Public Class PerformanceReport
    Inherits DataCollectionBase

#Region " Private Method "
    ''' <summary>
    ''' Reads Counters, dtStartDate, dtEndDate, PerformanceDB, CollectDB and CounterInstance from
    ''' the class instead of taking them as arguments. Any exception ends the whole run and is only
    ''' logged, so AggregateVMSummaryByWeek does not run after a failure.
    ''' </summary>
    Private Sub CollectVMSummaryWeeklyReport(ByVal MainTableName As String, ByVal strReport As String, ByVal IsFromVM As Boolean, ByVal DHostlst As List(Of PerformanceCollection))
        Dim idxProgressBar As Integer
        Dim objWeekProperties As Object = Nothing
        Dim objHardDiskName As Object = Nothing
        Dim blnInstanceOfVMExists As Boolean = False
        Dim IsHostPresent As Boolean = False
        Dim strInstanceName As String = String.Empty
        Dim dtblWeekData As New DataTable
        Dim intDaysCnt As Integer = 0
        Try
            Dim tblPerformance As String = ""
            Dim intDaysCntPB As Integer
            Dim EndDate As String = ""
            Dim TableFields As String = ""
            Dim HostName As String = String.Empty
            Dim TaskName As String = String.Empty
            Dim VMName As String = String.Empty
            Dim CurrentCalendar As Globalization.Calendar
            Dim DateFormatInfo As System.Globalization.DateTimeFormatInfo
            ' Each counter becomes a bracketed column name, with backslash, dot and slash replaced
            ' by spaces. For example, "Memory\Available MBytes" becomes "[Memory Available
            ' MBytes]". Every counter column ends with a comma, so the fixed text columns appended
            ' below complete the list.
            For Each CounterName As String In Counters.Keys
                If CounterName.Contains("\") Or CounterName.Contains(".") Or CounterName.Contains("/") Then
                    CounterName = CounterName.Replace("\", " ")
                    CounterName = CounterName.Replace(".", " ")
                    CounterName = CounterName.Replace("/", " ")
                End If
                ' Access stores the averages as Double and SQL Server as Float. If neither back
                ' end matches, no counter columns are added.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    TableFields = TableFields & ("[" & CounterName & "] Double,")
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    TableFields = TableFields & ("[" & CounterName & "] Float,")
                End If
            Next
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                tblPerformance = "tblPerformanceWeekly"
                TableFields &= "[Host Name] Text(255),[VM Name] Text(255),[Hard Disk Name] Text(255),[Week] Text(255)"
                CreateTableForMDB(PerformanceDB, tblPerformance, TableFields)
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                ' On SQL Server the weekly table name carries the prefix returned by
                ' GetSQLTablesName, so it matches whatever naming the rest of the SQL code uses.
                tblPerformance = ADConnectionManager.GetSQLTablesName() & "tblPerformanceWeekly"
                TableFields &= "[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Hard Disk Name] nvarchar(255),[Week] nvarchar(255)"
                CreateTableForSQL(PerformanceDB, tblPerformance, TableFields)
            End If
            DateFormatInfo = DateTimeFormatInfo.CurrentInfo
            CurrentCalendar = DateFormatInfo.Calendar()

            ' DateDiff counts day boundaries crossed, and the day loop runs 0 To intDaysCnt, so it
            ' includes both ends. A window from Monday to Wednesday gives 2, and three days are
            ' visited.
            intDaysCnt = DateDiff(DateInterval.Day, dtStartDate, dtEndDate)
            intDaysCntPB = intDaysCnt


            Dim strDBTableName As String = ""
            Dim Itemlst As List(Of String) = Nothing
            Dim CurrentDate As Date = dtStartDate

            Dim strQueryChk As String

            Dim prevQuery As String = ""
            Dim EndDatePrev As String = ""
            Dim PrevStartDate As Date
            Dim PrevEndDate As Date

            Dim nextDate As Date

            Dim WeekNumber As Integer

            Dim PerformanceColl As PerformanceCollection
            ' Every entry restarts at dtStartDate and resets the progress bar maximum, so each
            ' host or VM is summarized over the same days.
            For Each PerformanceColl In DHostlst
                If mblnReportCollectionCanceled Then Exit For
                CurrentDate = dtStartDate
                objProcessingDlg.SetMaxProgressBarValue(intDaysCntPB)
                If IsFromVM Then
                    VMName = PerformanceColl.VMName
                    HostName = PerformanceColl.HostName
                    TaskName = PerformanceColl.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Weekly summarize report for VM " & Quotes(VMName) & Space(1) & "in" & Space(1) & Quotes(HostName) & "...")
                Else
                    HostName = PerformanceColl.HostName
                    TaskName = PerformanceColl.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Weekly summarize report for Host " & Quotes(HostName) & Space(1) & "...")
                End If

                strQueryChk = ""

                ' Access reads from a per-task collector database file located through GetDBName.
                ' SQL Server uses a per-task table name and leaves CollectDB as it was.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    strDBTableName = DbTableName(strReport)
                    CollectDB = CStr(GetDBName(TaskName, "DataCollector", CurrentPath("", True)))
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    strDBTableName = SQLTableName(strReport, TaskName)
                End If

                Itemlst = New List(Of String)

                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    ' Host and VM are bound as parameters, while the window bounds are embedded as
                    ' literals. Access needs # delimiters for dates, and SQL Server needs quoted
                    ' strings.
                    strQueryChk = "Select Distinct [Hard Disk Name]  From " & strDBTableName & " Where [Host Name] =? AND [VM Name]= " & _
                                    "? AND [Time Stamped Recorded] >= #" & _
                            dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & _
                                    dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    strQueryChk = "Select Distinct [Hard Disk Name]  From " & strDBTableName & " Where [Host Name] =? AND [VM Name]= " & _
                                    "? AND [Time Stamped Recorded] >=" & _
                           Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & _
                                   Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                End If

                ' Fills Itemlst with the disk names seen for this host and VM across the whole
                ' report window. An empty list sends every day down the branch that averages
                ' without a disk filter.
                GetHardDiskNameFromDB(CollectDB, strQueryChk, Itemlst, HostName, VMName)


                Dim col As Integer


                ' A disk name is added to CounterInstance only if it is not already registered for
                ' this VM or host. This keeps instances seen in several entries from being
                ' duplicated when the aggregation step reads them.
                For Each Item As String In Itemlst

                    If Not IsInstanceExist(Item, VMName, HostName) Then
                        If blnFromVM Then
                            CounterInstance.Add(New CounterInstance() With {.InstanceName = Item, .VMName = VMName})
                        Else
                            CounterInstance.Add(New CounterInstance() With {.InstanceName = Item, .HostName = HostName})
                        End If

                    End If

                Next


                For col = 0 To intDaysCnt
                    If mblnReportCollectionCanceled Then Exit For
                    'for cal weekname
                    WeekNumber = CurrentCalendar.GetWeekOfYear(CurrentDate, DateFormatInfo.CalendarWeekRule, System.DayOfWeek.Sunday)
                    objProcessingDlg.SetProgress(idxProgressBar, intDaysCntPB)
                    ' Day bounds come from the culture's short date string plus fixed times, then
                    ' are parsed back with the same culture. For example, a day of 3 March gives
                    ' 00:00:00 to 23:59:59 of that day.
                    EndDate = CurrentDate.ToShortDateString() & " 00:00:00"
                    EndDatePrev = CurrentDate.ToShortDateString() & " 23:59:59"
                    PrevStartDate = Date.Parse(EndDate)
                    PrevEndDate = Date.Parse(EndDatePrev)
                    nextDate = CurrentDate.AddDays(1)

                    ' With disks present, every day gets one query per disk per counter. For
                    ' example, 2 disks and 5 counters make 10 queries for each day.
                    If Itemlst.Count > 0 Then

                        For Each itm As String In Itemlst

                            For Each CounterName As String In Counters.Keys
                                Dim strFieldName As String
                                strFieldName = CounterName
                                ' The query column keeps backslashes and slashes and only drops
                                ' dots, while strFieldName uses spaces for all three to match the
                                ' columns created at the top. For example, "Disk\Read.Bytes" is
                                ' queried as [Disk\ReadBytes] and stored as "Disk Read Bytes".
                                If CounterName.Contains(".") Then
                                    CounterName = CounterName.Replace(".", "")
                                End If
                                If strFieldName.Contains(".") Or strFieldName.Contains("\") Or strFieldName.Contains("/") Then
                                    strFieldName = strFieldName.Replace(".", " ")
                                    strFieldName = strFieldName.Replace("\", " ")
                                    strFieldName = strFieldName.Replace("/", " ")
                                End If
                                ' A fresh table for each counter keeps rows from the previous
                                ' counter's query out of this result.
                                dtblWeekData = New DataTable

                                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                    prevQuery = "Select AVG([" & CounterName & "]) AS TEST From  " & strDBTableName & " Where [Host Name] =@P0 AND [VM Name]= " & _
                                  "@P1 AND [Hard Disk Name] =@P2 AND [Time Stamped Recorded] >= #" & _
                                PrevStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & PrevEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                    prevQuery = "Select AVG([" & CounterName & "]) AS TEST From  " & strDBTableName & " Where [Host Name] =@P0 AND [VM Name]= " & _
                                 "@P1 AND [Hard Disk Name] =@P2 AND [Time Stamped Recorded] >= " & _
                                Quotes(PrevStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(PrevEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                                ' Host, VM and disk name go to @P0, @P1 and @P2.
                                FillChartDataFromDB(dtblWeekData, prevQuery, Me.HostName, HostName, VMName, itm)


                                ' AVG over no matching rows still returns one row holding null.
                                ' The IsDBNull check therefore skips days without samples rather
                                ' than storing a zero.
                                If dtblWeekData.Rows.Count > 0 Then
                                    For Each objDSCollectedDataRow As DataRow In dtblWeekData.Rows
                                        If Not IsDBNull(objDSCollectedDataRow(0)) Then
                                            Dim dblAverage As Double = CDbl(objDSCollectedDataRow(0))
                                            Dim strWeekNo As String = WeekNumber.ToString

                                            ' Each average is stored with the week number as text,
                                            ' so all days of one week can later be grouped by the
                                            ' Week column.
                                            StoreWeeklyPropertiesIntoDB(HostName, VMName, strFieldName, dblAverage, itm, strWeekNo, PerformanceDB, tblPerformance, True)

                                        End If
                                    Next
                                End If
                            Next

                        Next

                    Else


                        ' Without disk names, the same per-counter daily average is taken over all
                        ' rows for the host and VM, and an empty disk name is stored.
                        For Each CounterName As String In Counters.Keys
                            Dim strFieldName As String
                            strFieldName = CounterName
                            If CounterName.Contains(".") Then
                                CounterName = CounterName.Replace(".", "")
                            End If
                            If strFieldName.Contains(".") Or strFieldName.Contains("\") Or strFieldName.Contains("/") Then
                                strFieldName = strFieldName.Replace(".", " ")
                                strFieldName = strFieldName.Replace("\", " ")
                                strFieldName = strFieldName.Replace("/", " ")
                            End If
                            dtblWeekData = New DataTable
                            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                prevQuery = "Select AVG([" & CounterName & "]) AS TEST From  " & strDBTableName & " Where [Host Name] =@P0 AND [VM Name]= " & _
                                        "@P1 AND [Time Stamped Recorded] >= #" & _
                                        PrevStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & PrevEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                prevQuery = "Select AVG([" & CounterName & "]) AS TEST From  " & strDBTableName & " Where [Host Name] =@P0 AND [VM Name]= " & _
                                        "@P1 AND [Time Stamped Recorded] >= " & _
                                        Quotes(PrevStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(PrevEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                            End If
                            ' Only host and VM are bound here, since this query has no disk
                            ' filter.
                            FillChartDataFromDB(dtblWeekData, prevQuery, Me.HostName, HostName, VMName)

                            If dtblWeekData.Rows.Count > 0 Then

                                For Each objDSCollectedDataRow As DataRow In dtblWeekData.Rows

                                    If Not IsDBNull(objDSCollectedDataRow(0)) Then
                                        Dim dblAverage As Double = CDbl(objDSCollectedDataRow(0))
                                        Dim strWeekNo As String = WeekNumber.ToString

                                        StoreWeeklyPropertiesIntoDB(HostName, VMName, strFieldName, dblAverage, "", strWeekNo, PerformanceDB, tblPerformance, True)

                                    End If
                                Next
                            End If
                        Next
                    End If

                    ' idxProgressBar is not reset per entry, so it keeps counting days across all
                    ' entries.
                    idxProgressBar += 1
                    CurrentDate = nextDate
                Next
            Next

            ' Also runs when cancellation ended the loops early, so aggregation works on whatever
            ' daily rows were stored up to that point.
            AggregateVMSummaryByWeek(DHostlst, CounterInstance, IsFromVM, MainTableName, tblPerformance)
        Catch ex As Exception
            ' The error is logged with the method name, and the method returns without rethrowing.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CollectVMSummaryWeeklyReport")
        End Try

    End Sub
#End Region

End Class
