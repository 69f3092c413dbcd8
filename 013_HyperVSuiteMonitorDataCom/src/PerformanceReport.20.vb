' Builds a day-of-week performance summary for a list of VMs and stores it in a per-backend table
' named tblPerformanceDayofWeek. The single method first creates that table from the counter keys.
' Then, for each host/VM collection, it finds the hard disk names recorded in the date range and
' registers them as counter instances. It walks the range one calendar day at a time, averages
' each counter per disk (or per VM when no disks exist) and stores each average under the day's
' name. Finally it hands the whole list to AggregateVMSummaryByDayofWeek.
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.ADConnectionManager
Imports Hyper_V_Suite_Common.GenerateXML
Imports System.Windows.Forms


Partial Public Class PerformanceReport
    Inherits DataCollectionBase

    ''' <summary>
    ''' ObjCounters is enumerated for items with a Key, whose text names both the source column and
    ''' the destination column. The shared fields dtStartDate, dtEndDate, PerformanceDB, CollectDB
    ''' and objProcessingDlg must already be set. Any exception is logged at the end and ends all
    ''' remaining work, including the final aggregation.
    ''' </summary>
    Private Sub CollectVMSummaryDayofWeekReport(ByVal MainTableName As String, ByVal strReport As String, ByVal IsFromVM As Boolean, ByVal ObjCounters As Object, ByVal DHostlst As List(Of PerformanceCollection))

        Dim TableName As String = ""
        Dim objCounter As Object = Nothing
        Dim objValue As Object = Nothing
        Dim blnCreateTable As Boolean = False
        Dim blnCollect As Boolean = False
        Dim strTimeStr As String = String.Empty

        ' IntervalDate is reset to dtStartDate for every collection at the top of the host loop,
        ' so each VM walks the same days.
        Dim IntervalDate As Date = dtStartDate
        Dim strStartDate As String = ""
        Dim strEndDate As String = ""
        Dim strWhereClause As String = ""
        Dim strInsertCreate As String = ""
        Dim strCountername As String
        Dim strTable As String = ""
        Dim dtTable As New DataTable
        Dim DayCount As Integer = 0
        Dim DayOfWeekList As New List(Of String)
        Dim basedt As New DataTable
        Dim Hostcount As Integer = 0
        Dim blnHostExist As Boolean = False
        Dim strVMName As String = String.Empty
        Dim strHostName As String = String.Empty
        Dim TaskName As String = String.Empty
        Dim InstanceList As New List(Of String)
        Dim intcount As Integer
        Dim strHardDiskName As String
        Dim objDiskCounter As Object
        Dim Counter As String = ""
        Dim basecounter As String
        Dim strCounter As String
        Dim objRow As DataRow
        Dim dblvalue As Double
        Dim Dayname As String
        Dim objName As Object
        Dim objInstanceCounter As Object
        Dim strInstanceName As String
        Dim ObjDatarow As DataRow
        Dim dblinstancevalue As Double
        Dim DOW As String
        Try
            ' Builds the variable part of the CREATE column list, one numeric column per counter
            ' key, each followed by a comma so the fixed text columns can be appended.
            For Each objName In ObjCounters
                strCountername = objName.Key
                ' Backslash, dot and slash become spaces, so a key such as "Disk.Read/Bytes"
                ' becomes the column "Disk Read Bytes". The per-day loops apply the same mapping
                ' so stored values land in these columns.
                If strCountername.Contains("\") Or strCountername.Contains(".") Or strCountername.Contains("/") Then
                    strCountername = strCountername.Replace("\", " ")
                    strCountername = strCountername.Replace(".", " ")
                    strCountername = strCountername.Replace("/", " ")
                End If
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    strInsertCreate = strInsertCreate + "[" + strCountername + "] Double,"
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    strInsertCreate = strInsertCreate + "[" + strCountername + "] Float,"
                End If
            Next

            ' Appends the four text columns that identify each stored average. For SQL Server the
            ' table name carries the prefix returned by GetSQLTablesName.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                strTable = "tblPerformanceDayofWeek"
                strInsertCreate = strInsertCreate + "[Host Name] Text(255),[VM Name] Text(255),[Hard Disk Name] Text(255),[WeekDay] Text(255)"
                CreateTableForMDB(PerformanceDB, strTable, strInsertCreate)
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                strTable = (ADConnectionManager.GetSQLTablesName() & "tblPerformanceDayofWeek")
                strInsertCreate = strInsertCreate + "[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Hard Disk Name] nvarchar(255),[WeekDay] nvarchar(255)"
                CreateTableForSQL(PerformanceDB, strTable, strInsertCreate)
            End If
            ' DateDiff counts day boundaries, and the loop below runs from 0 to DayCount
            ' inclusive. A range from the 1st to the 3rd gives DayCount 2 and three processed
            ' days.
            DayCount = DateDiff(DateInterval.Day, dtStartDate, dtEndDate)

            Dim MaxCount As Integer = DayCount
            ' Cancellation is checked here and again per day. Either exit skips to the aggregation
            ' call, which then runs on whatever was stored.
            For Each DPerformanceCollection As PerformanceCollection In DHostlst
                If mblnReportCollectionCanceled Then
                    Exit For
                End If
                IntervalDate = dtStartDate
                Dim ProgressCount As Integer = 0
                strVMName = DPerformanceCollection.VMName
                strHostName = DPerformanceCollection.HostName
                TaskName = DPerformanceCollection.TaskName
                objProcessingDlg.SetReportDescription("Collecting Day of week summarize report for VM " + Quotes(strVMName) + Space(1) + _
                                                      "in" + Space(1) + Quotes(strHostName) + "...")
                Dim strExistCheckCommand As String = ""
                If (ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access) Then
                    TableName = DbTableName(strReport)
                    ' Only the Access path selects the collector database file for this task. The
                    ' SQL Server path keeps the current CollectDB value.
                    CollectDB = GetDBName(TaskName, "DataCollector", CurrentPath("", True))
                ElseIf (ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer) Then
                    TableName = SQLTableName(strReport, TaskName)
                End If
                ' A new list is created per collection so disk names from one VM do not carry over
                ' to the next.
                DayOfWeekList = New List(Of String)

                ' Host and VM are bound through "?" placeholders, while the range bounds are
                ' inlined as literals. Access uses #...# date delimiters and SQL Server uses
                ' quoted strings.
                If (ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access) Then
                    strExistCheckCommand = "Select Distinct [Hard Disk Name]  From " + TableName + " Where [Host Name] =" + "?" + _
                                " AND [VM Name]= " + "?" + " AND [Time Stamped Recorded] >= #" + dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] <= #" + dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") + "#"
                ElseIf (ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer) Then
                    strExistCheckCommand = "Select Distinct [Hard Disk Name]  From " + TableName + " Where [Host Name] =" + "?" + _
                                " AND [VM Name]= " + "?" + " AND [Time Stamped Recorded] >= " + Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) + "AND [Time Stamped Recorded] <= " + Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) + ""
                End If
                ' Despite its name, DayOfWeekList is filled here with the distinct hard disk names
                ' for this host and VM.
                GetHardDiskNameFromDB(CollectDB, strExistCheckCommand, DayOfWeekList, strHostName, strVMName)

                ' Each disk name is registered in CounterInstance once per VM/host, as judged by
                ' IsInstanceExist. The list is later passed to the aggregation step.
                For Each InstanceName As String In DayOfWeekList
                    If Not IsInstanceExist(InstanceName, strVMName, strHostName) = True Then
                        ' The field blnFromVM chooses whether the instance is tagged with the VM
                        ' name or the host name.
                        If blnFromVM Then
                            CounterInstance.Add(New CounterInstance With {
                                                                          .InstanceName = InstanceName,
                                                                          .VMName = strVMName
                                                                          })
                        Else
                            CounterInstance.Add(New CounterInstance With {
                                                                          .InstanceName = InstanceName,
                                                                          .HostName = strHostName
                                                                          })
                        End If
                    End If
                Next

                objProcessingDlg.SetMaxProgressBarValue(MaxCount)
                For intcount = 0 To DayCount
                    If mblnReportCollectionCanceled Then
                        Exit For
                    End If
                    ' The day bounds come from the short date text plus fixed times, parsed back
                    ' to dates. A day of the 5th therefore covers 00:00:00 through 23:59:59 of the
                    ' 5th.
                    strStartDate = IntervalDate.ToShortDateString() + " 00:00:00"
                    strEndDate = IntervalDate.ToShortDateString() + " 23:59:59"
                    Dim dtStartTime As Date = Date.Parse(strStartDate)
                    Dim dtEndTime As Date = Date.Parse(strEndDate)
                    ' The next day is computed now and assigned only after this day's work, at the
                    ' end of the loop body.
                    Dim tempIntervalDate As Date = IntervalDate.AddDays(1)
                    objProcessingDlg.SetProgress(ProgressCount, MaxCount)

                    ' With disks, averages are taken per disk and counter. Without any, one
                    ' average per counter is taken for the whole VM.
                    If DayOfWeekList.Count > 0 Then
                        For Each strHardDiskName In DayOfWeekList
                            For Each objDiskCounter In ObjCounters
                                ' Two names come from one key. basecounter only drops dots and
                                ' names the source column, so "Disk.Read/Bytes" gives
                                ' "DiskRead/Bytes". Counter turns every separator into a space and
                                ' matches the created column, giving "Disk Read Bytes".
                                basecounter = objDiskCounter.Key
                                Counter = basecounter
                                If basecounter.Contains(".") Then
                                    basecounter = basecounter.Replace(".", "")
                                End If
                                If Counter.Contains(".") Or Counter.Contains("\") Or Counter.Contains("/") Then
                                    Counter = Counter.Replace(".", " ")
                                    Counter = Counter.Replace("\", " ")
                                    Counter = Counter.Replace("/", " ")
                                End If
                                dtTable = New DataTable

                                If (ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access) Then
                                    ' Averages one counter for one disk over one day. The @P0, @P1
                                    ' and @P2 placeholders are filled by FillChartDataFromDB from
                                    ' the values passed after the query.
                                    strWhereClause = "Select AVG([" + basecounter + "]) AS TEST From  " + TableName + " Where [Host Name] =" + "@P0" + " AND [VM Name]= " + "@P1" + " AND [Hard Disk Name] =" + "@P2" + " AND [Time Stamped Recorded] >= #" + dtStartTime.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] <= #" + dtEndTime.ToString("yyyy-MM-dd HH:mm:ss") + "#"
                                ElseIf (ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer) Then
                                    strWhereClause = "Select AVG([" + basecounter + "]) AS TEST From  " + TableName + " Where [Host Name] =" + "@P0" + " AND [VM Name]= " + "@P1" + " AND [Hard Disk Name] =" + "@P2" + " AND [Time Stamped Recorded] >= " + Quotes(dtStartTime.ToString("yyyy-MM-dd HH:mm:ss")) + " AND [Time Stamped Recorded] <= " + Quotes(dtEndTime.ToString("yyyy-MM-dd HH:mm:ss")) + ""
                                End If
                                FillChartDataFromDB(dtTable, strWhereClause, strHostName, strHostName, strVMName, strHardDiskName)

                                ' AVG over no matching rows gives NULL. Such days are skipped, so
                                ' no row is stored for that disk, counter and day.
                                If dtTable.Rows.Count > 0 Then
                                    For Each objRow In dtTable.Rows
                                        If Not (IsDBNull(objRow(0))) Then
                                            dblvalue = objRow(0)
                                            ' The day name comes from IntervalDate, which still
                                            ' holds the day being processed.
                                            Dayname = DayOfWeek(IntervalDate.DayOfWeek)
                                            StoreDayofWeekPropertiesIntoDB(strHostName, strVMName, Counter, dblvalue, strHardDiskName, Dayname, PerformanceDB, strTable, True)
                                        End If
                                    Next
                                End If
                            Next
                        Next ' DayOfWeek List count
                    Else
                        ' Same per-day averaging without a disk filter; the query takes only the
                        ' host and VM placeholders.
                        For Each objInstanceCounter In ObjCounters
                            strCounter = objInstanceCounter.Key
                            strInstanceName = strCounter
                            If strCounter.Contains(".") Then
                                strCounter = strCounter.Replace(".", "")
                            End If
                            If strInstanceName.Contains(".") Or strInstanceName.Contains("\") Or strInstanceName.Contains("/") Then
                                strInstanceName = strInstanceName.Replace(".", " ")
                                strInstanceName = strInstanceName.Replace("\", " ")
                                strInstanceName = strInstanceName.Replace("/", " ")
                            End If

                            dtTable = New DataTable
                            If (ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access) Then
                                strWhereClause = "Select AVG([" + strCounter + "]) AS TEST From  " + TableName + " Where [Host Name] =" + "@P0" + " AND [VM Name]= " + "@P1" + " AND [Time Stamped Recorded] >= #" + dtStartTime.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] <= #" + dtEndTime.ToString("yyyy-MM-dd HH:mm:ss") + "#"
                            ElseIf (ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer) Then
                                strWhereClause = "Select AVG([" + strCounter + "]) AS TEST From  " + TableName + " Where [Host Name] =" + "@P0" + " AND [VM Name]= " + "@P1" + " AND [Time Stamped Recorded] >= " + Quotes(dtStartTime.ToString("yyyy-MM-dd HH:mm:ss")) + " AND [Time Stamped Recorded] <= " + Quotes(dtEndTime.ToString("yyyy-MM-dd HH:mm:ss")) + ""
                            End If
                            FillChartDataFromDB(dtTable, strWhereClause, strHostName, strHostName, strVMName)

                            If dtTable.Rows.Count > 0 Then
                                For Each ObjDatarow In dtTable.Rows
                                    If Not (IsDBNull(ObjDatarow(0))) Then
                                        dblinstancevalue = ObjDatarow(0)
                                        DOW = DayOfWeek(IntervalDate.DayOfWeek)
                                        ' Whole-VM averages are stored with an empty hard disk
                                        ' name.
                                        StoreDayofWeekPropertiesIntoDB(strHostName, strVMName, strInstanceName, dblinstancevalue, "", DOW, PerformanceDB, strTable, True)
                                    End If
                                Next
                            End If
                        Next ' objCounters
                    End If
                    ' ProgressCount is reset per collection, so the bar restarts for each VM
                    ' against the same MaxCount.
                    ProgressCount = ProgressCount + 1
                    IntervalDate = tempIntervalDate
                Next
            Next
            ' Runs once after all collections, combining the stored daily rows into the main
            ' report table named by MainTableName.
            AggregateVMSummaryByDayofWeek(DHostlst, CounterInstance, ObjCounters, IsFromVM, MainTableName, strTable)

        Catch ex As Exception
            ' Errors are only logged. The caller gets no signal, and a partly filled table may
            ' remain.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CollectVMSummaryDayofWeekReport")
        End Try

    End Sub

End Class
