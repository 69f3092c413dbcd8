' Builds a per-quarter-hour summary of performance counters for each host/VM entry and stores it
' in a working table before handing it to an aggregation step. The shared report range
' (dtStartDate/dtEndDate) is first widened to whole hours and then cut into 15-minute slots. For
' each entry, the distinct hard disk names recorded in that range are read and registered in
' CounterInstance. Each counter is then averaged per slot, per disk (or for the whole VM when no
' disks are found). The non-null averages go into the working table, and the slot labels seen are
' collected. AggregateVMSummaryByFifteenMinutesofDay runs last, even after a cancel.
Imports Hyper_V_Suite_Common
Partial Public Class PerformanceReport
    Inherits DataCollectionBase

    ''' <summary>
    ''' Counters.Keys supplies both the source column names in the instance table and the column
    ''' names in the working table. BackEndDatabase selects MDB syntax (0) or SQL syntax (1)
    ''' throughout.
    ''' </summary>
    Private Sub CollectVMSummaryFifteenMinutesofDay(ByVal MainTableName As String, ByVal strReport As String, ByVal IsFromVM As Boolean, ByVal DHostlst As List(Of PerformanceCollection))
        Dim strTableName As String = ""
        Dim strInstanceTableName As String = ""
        Dim chartData As Object = Nothing
        Dim selectCommand As String = ""
        Dim dtReport As DataTable = New DataTable
        Dim HDCount As Int32 = Nothing
        Dim strColumns As String = ""
        Dim TimeHeader As String = ""
        Dim ColumnName As String = ""
        Dim Total As Boolean = False
        Dim Param As Int32 = Nothing
        Dim NICount As Int32 = 0
        Dim IsSelected As Boolean = False
        Dim strTaskName As String = String.Empty
        Dim VMHDName As String = String.Empty
        Dim NicName As String = String.Empty
        Dim FifteenMinutesofDay As String = String.Empty
        Dim HDList As List(Of String) = Nothing
        Dim FifteenMinutesofDayList As New List(Of String)
        Dim startDate As Date
        Dim endDate As Date
        Dim MeasurmentColumn As String
        Dim PerformanceCollect As PerformanceCollection
        Dim InstanceSelect As String
        Dim MeasurementValue As Double
        Dim MeasurmentTextColumn As String
        Dim ValueText As String
        Dim PrevMinutes As Integer
        Dim counter As Integer
        Try
            ' Rounds the start down to the hour by removing its minutes; seconds are not touched.
            ' Because dtStartDate is a class field, later code in the class sees the rounded
            ' value.
            PrevMinutes = dtStartDate.Minute
            dtStartDate = dtStartDate.AddMinutes(-(PrevMinutes))
            PrevMinutes = dtEndDate.Minute
            ' Rounds the end up to the next hour. For 11:40, (60 - 40) Mod 60 = 20 gives 12:00.
            ' For 11:00, (60 - 0) Mod 60 = 0 leaves it unchanged instead of adding an hour.
            PrevMinutes = (60 - PrevMinutes) Mod 60
            dtEndDate = dtEndDate.AddMinutes(PrevMinutes)
            ' Whole hours in the widened range. For example, 09:20 to 11:40 becomes 09:00 to
            ' 12:00, so Param = 3 and there are 12 quarter-hour slots.
            Param = DateDiff(DateInterval.Hour, dtStartDate, dtEndDate)
            startDate = dtStartDate
            Dim MaxProgress As Integer = Param * 4
            ' Column names in the working table replace "\", "." and "/" with spaces, so a counter
            ' name with those characters still forms a valid bracketed identifier.
            For Each MeasurementColumn In Counters.Keys
                If MeasurementColumn.Contains("\") Or MeasurementColumn.Contains(".") Or MeasurementColumn.Contains("/") Then
                    MeasurementColumn = MeasurementColumn.Replace("\", " ")
                    MeasurementColumn = MeasurementColumn.Replace(".", " ")
                    MeasurementColumn = MeasurementColumn.Replace("/", " ")
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    strColumns &= "[" & MeasurementColumn & "] Double,"
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    strColumns &= "[" & MeasurementColumn & "] Float,"
                End If
            Next
            ' The four text columns identify a row by host, VM, disk and slot label. The
            ' measurement columns declared above hold the averages.
            If (ADConnectionManager.BackEndDatabase = 0) Then
                strTableName = "tblPerformanceFifteenMinutesofDay"
                strColumns &= "[Host Name] Text(255),[VM Name] Text(255),[Hard Disk Name] Text(255),[FifteenMinutesofDay] Text(255)"
                CreateTableForMDB(PerformanceDB, strTableName, strColumns)
            ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                strTableName = ADConnectionManager.GetSQLTablesName & "tblPerformanceFifteenMinutesofDay"
                strColumns &= "[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Hard Disk Name] nvarchar(255),[FifteenMinutesofDay] nvarchar(255)"
                CreateTableForSQL(PerformanceDB, strTableName, strColumns)
            End If
            ' startDate and counter are reset for each entry so that every host/VM is walked over
            ' the same slots from the rounded start.
            For Each PerformanceCollect In DHostlst
                ' A cancel jumps past the remaining entries but still reaches the aggregation at
                ' Exitt, using whatever was stored so far.
                If mblnReportCollectionCanceled Then GoTo Exitt
                startDate = dtStartDate
                counter = 0
                ' Host, VM and task names are only refreshed from the entry when IsFromVM is set.
                ' Otherwise the earlier values of these locals are used.
                If IsFromVM Then
                    VMHDName = PerformanceCollect.VMName
                    NicName = PerformanceCollect.HostName
                    strTaskName = PerformanceCollect.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Every 15 minutes of the day summarize report for Selected VM " & Quotes(VMHDName) & Space(1) & "in" & Space(1) & Quotes(NicName) & "...")
                End If
                objProcessingDlg.SetMaxProgressBarValue(MaxProgress)
                InstanceSelect = ""
                ' The MDB branch also resolves CollectDB from the task name. The SQL branch
                ' derives a per-task table name instead.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    strInstanceTableName = DbTableName(strReport)
                    CollectDB = GetDBName(strTaskName, "DataCollector", mGlob.CurrentPath("", True))
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    strInstanceTableName = SQLTableName(strReport, strTaskName)
                End If
                HDList = New List(Of String)
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ' The MDB branch wraps date literals in #...#, while the SQL branch passes
                    ' them as quoted strings. Both cover the inclusive range from the rounded
                    ' start to the rounded end.
                    InstanceSelect = "Select Distinct [Hard Disk Name]  From " & strInstanceTableName & " " & "Where [Host Name] =? AND [VM Name]= ? AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    InstanceSelect = "Select Distinct [Hard Disk Name]  From " & strInstanceTableName & " " & "Where [Host Name] =? AND [VM Name]= ? AND [Time Stamped Recorded] >= " & Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                End If
                ' Fills HDList with the disks seen for this host and VM. An empty list sends the
                ' loop below to the whole-VM queries without a disk filter.
                GetHardDiskNameFromDB(CollectDB, InstanceSelect, HDList, NicName, VMHDName)
                ' Each disk is registered only once. The VM name or host name is attached
                ' depending on blnFromVM.
                For Each HD In HDList
                    If IsInstanceExist(HD, VMHDName, NicName) = False Then
                        If blnFromVM = True Then
                            Me.CounterInstance.Add(New CounterInstance With {.InstanceName = HD, .VMName = VMHDName})
                        Else
                            Me.CounterInstance.Add(New CounterInstance With {.InstanceName = HD, .HostName = NicName})
                        End If
                    End If
                Next
                ' One pass per 15-minute slot. counter is the zero-based slot index and is passed
                ' to the progress bar before it is incremented.
                For i = 1 To Param * 4
                    If mblnReportCollectionCanceled Then Exit For
                    ' TimeHeader and endDate bound the slot. Its label has the form "start-end",
                    ' both parts formatted as short times in the current culture.
                    TimeHeader = startDate.ToShortTimeString
                    endDate = startDate.AddMinutes(15)
                    objProcessingDlg.SetProgress(counter, MaxProgress)
                    If HDList.Count > 0 Then
                        For Each counterHD As String In HDList
                            For Each VMHD In Counters.Keys
                                ' VMHD drops dots so it matches the source column. ColumnName
                                ' turns dots, backslashes and slashes into spaces so it matches
                                ' the working-table column created earlier.
                                ColumnName = VMHD
                                If VMHD.Contains(".") Then
                                    VMHD = VMHD.Replace(".", "")
                                End If
                                If ColumnName.Contains(".") Or ColumnName.Contains("\") Or ColumnName.Contains("/") Then
                                    ColumnName = ColumnName.Replace(".", " ")
                                    ColumnName = ColumnName.Replace("\", " ")
                                    ColumnName = ColumnName.Replace("/", " ")
                                End If
                                dtReport = New DataTable
                                If ADConnectionManager.BackEndDatabase = 0 Then
                                    ' The slot interval is half-open (>= start, < end), so a
                                    ' sample exactly on a boundary is counted only in the later
                                    ' slot.
                                    selectCommand = "Select AVG([" & VMHD & "]) AS TEST From  " & strInstanceTableName & " " & "Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Hard Disk Name] =@P2 AND [Time Stamped Recorded] >= #" & startDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & endDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                    selectCommand = "Select AVG([" & VMHD & "]) AS TEST From  " & strInstanceTableName & " " & "Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Hard Disk Name] =@P2 AND [Time Stamped Recorded] >= " & Quotes(startDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & Quotes(endDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                                ValueText = endDate.ToShortTimeString()
                                ' The host, VM and disk values are passed to the helper separately
                                ' rather than concatenated into the SQL text.
                                FillChartDataFromDB(dtReport, selectCommand, HostName, NicName, VMHDName, counterHD)
                                If dtReport.Rows.Count > 0 Then
                                    For Each row As DataRow In dtReport.Rows
                                        ' A slot with no samples returns a NULL average. It is
                                        ' skipped, so no row and no label are recorded for it.
                                        If IsDBNull(row(0)) = False Then
                                            MeasurementValue = row(0)
                                            MeasurmentColumn = TimeHeader & "-" & ValueText
                                            ' The label list keeps each slot label once, however
                                            ' many disks, counters or entries produce a value for
                                            ' it.
                                            If FifteenMinutesofDayList.Contains(MeasurmentColumn) = False Then
                                                FifteenMinutesofDayList.Add(MeasurmentColumn)
                                            End If
                                            StoreFifeteenMinutesofDayPropertiesIntoDB(NicName, VMHDName, ColumnName, MeasurementValue, counterHD, MeasurmentColumn, PerformanceDB, strTableName, True)
                                        End If
                                    Next
                                End If
                            Next
                        Next
                    Else
                        ' Fallback when no disk names were found: the same per-counter averaging,
                        ' filtered only by host and VM.
                        For Each VMHD In Counters.Keys
                            MeasurmentColumn = VMHD
                            If VMHD.Contains(".") Then
                                VMHD = VMHD.Replace(".", "")
                            End If
                            If MeasurmentColumn.Contains(".") Or MeasurmentColumn.Contains("\") Or MeasurmentColumn.Contains("/") Then
                                MeasurmentColumn = MeasurmentColumn.Replace(".", " ")
                                MeasurmentColumn = MeasurmentColumn.Replace("\", " ")
                                MeasurmentColumn = MeasurmentColumn.Replace("/", " ")
                            End If

                            dtReport = New DataTable
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                selectCommand = "Select AVG([" & VMHD & "]) AS TEST From  " & strInstanceTableName & " " & "Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Time Stamped Recorded] >= #" & startDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & endDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                selectCommand = "Select AVG([" & VMHD & "]) AS TEST From  " & strInstanceTableName & " " & "Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Time Stamped Recorded] >= " & Quotes(startDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & Quotes(endDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                            End If
                            ValueText = endDate.ToShortTimeString()
                            ' This call omits the disk argument, matching the query above, which
                            ' has only two name placeholders.
                            FillChartDataFromDB(dtReport, selectCommand, HostName, NicName, VMHDName)
                            If dtReport.Rows.Count > 0 Then
                                For Each row As DataRow In dtReport.Rows

                                    If IsDBNull(row(0)) = False Then
                                        MeasurementValue = row(0)
                                        MeasurmentTextColumn = TimeHeader & "-" & ValueText
                                        If FifteenMinutesofDayList.Contains(MeasurmentTextColumn) = False Then
                                            FifteenMinutesofDayList.Add(MeasurmentTextColumn)
                                        End If
                                        ' An empty string is stored as the disk name so that these
                                        ' rows are still keyed by host, VM and slot.
                                        StoreFifeteenMinutesofDayPropertiesIntoDB(NicName, VMHDName, MeasurmentColumn, MeasurementValue, "", MeasurmentTextColumn, PerformanceDB, strTableName, True)
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' The next slot starts where this one ended, so slots are contiguous and do
                    ' not overlap.
                    startDate = endDate
                    counter = counter + 1
                Next
            Next
Exitt:
            ' Combines the per-slot rows from strTableName into MainTableName. It uses the
            ' registered disk instances and the ordered list of slot labels, which follows the
            ' order in which slots first produced a value.
            AggregateVMSummaryByFifteenMinutesofDay(DHostlst, Me.CounterInstance, IsFromVM, MainTableName, strTableName, FifteenMinutesofDayList)
        Catch ex As Exception
            ' Errors are written to the log under the name "CollectFifteenMinutesofDay", and the
            ' aggregation step is skipped because it sits inside the Try.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CollectFifteenMinutesofDay")
        End Try
    End Sub

End Class
