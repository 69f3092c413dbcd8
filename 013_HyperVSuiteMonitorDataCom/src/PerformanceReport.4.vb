' Builds an hour-of-day performance table. The report window is first widened to whole hours. A
' tblPerformanceDayofHour table is then created with one numeric column per counter. Each selected
' host or VM is queried hour by hour for the average of every counter. For each host, the distinct
' instance names in the window are read first and registered in the shared CounterInstance list;
' each hour then yields one averaged value per instance and counter, stored under a label made of
' the hour's start and end times. The collected labels, the host list and CounterInstance go to
' AggregateByHourofDay at the end, and the mblnReportCollectionCanceled flag is checked before
' each host and each hour, so a cancel stops further queries while the aggregation call still
' runs.
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common
Imports OleDb
Imports System.Data.SqlClient
Imports System.Management
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces

Partial Public Class PerformanceReport
    Inherits DataCollectionBase


#Region "Declarations"

    'Fromvm O/p variable.

    'Start Date & End Date.

    'Store the Performance Properties into this DB.

    'Collect the Performance Properties From this DB.

#End Region

#Region "Functions Round Off Time to Next Hour Interval."

    ''' <summary>
    ''' MainTableName is only forwarded to AggregateByHourofDay. strReport picks the source table
    ''' through DbTableName or SQLTableName. Each entry of DHostlst supplies the host (and VM) name
    ''' and the task name whose collected data is read.
    ''' </summary>
    Private Sub CollectHourofDay(ByVal MainTableName As String, ByVal strReport As String, ByVal IsFromVM As Boolean, ByVal DHostlst As List(Of PerformanceCollection))

        Dim strCommand As String = ""
        Dim reportTable As String = ""
        Dim datTable As DataTable = New DataTable
        Dim countValue As Integer = 0
        Dim currentHour As String = ""
        Dim currentDay As String = ""
        Dim DayHourTableName As String = ""
        Dim lstTime As New List(Of String)
        Dim fileCollectionName As String = String.Empty
        Dim strVMName As String = String.Empty
        Dim strHostName As String = String.Empty

        Try
            ' Rounds the start down by subtracting its minutes (seconds are kept), e.g. 09:25
            ' becomes 09:00; the shared dtStartDate field itself is overwritten, so later code in
            ' the class sees the rounded value.
            Dim Minuteint = dtStartDate.Minute
            dtStartDate = dtStartDate.AddMinutes(-Minuteint)
            Minuteint = dtEndDate.Minute
            ' (60 - minute) Mod 60 pushes the end up to the next hour, e.g. 14:10 adds 50 minutes
            ' to reach 15:00, while an end already at :00 gives (60 - 0) Mod 60 = 0 and is left
            ' unchanged.
            Minuteint = (60 - Minuteint) Mod 60
            dtEndDate = dtEndDate.AddMinutes(Minuteint)
            ' Number of hourly slots queried per host: 09:00 to 15:00 gives 6. When the rounded
            ' start and end are equal the count is 0 and the hour loop below does not run.
            countValue = DateDiff(DateInterval.Hour, dtStartDate, dtEndDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)

            'Add the Actual Starttime
            Dim BeginTime As DateTime = dtStartDate
            Dim reportCount As Integer = countValue

            'Create the New Table Depends on Database Type.
            Dim cntDayHour As String = ""


            'Perfomance counter-Hour of Day is not displayed for counters with backslash
            For Each counterName As String In Counters.Keys
                ' Backslash, dot and slash are replaced by spaces so the counter name can serve as
                ' a bracketed column name in the new table, e.g. "A/B" becomes [A B]. The hour
                ' loop applies the same mapping to originalCounter so stored values land in this
                ' column.
                If counterName.Contains("\") Or counterName.Contains(".") Or counterName.Contains("/") Then
                    counterName = counterName.Replace("\", " ")
                    counterName = counterName.Replace(".", " ")
                    counterName = counterName.Replace("/", " ")

                End If

                ' The numeric type depends on the backend: Double for Access, Float for SQL
                ' Server. Each definition ends with a comma because the fixed text columns are
                ' appended after the loop.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    cntDayHour = cntDayHour + "[" + counterName + "] Double,"
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    cntDayHour = cntDayHour + "[" + counterName + "] Float,"
                End If
            Next
            ' The key columns follow the counter columns. VM Name is present only for VM reports,
            ' and HourDay receives the slot label built later. With any other backend no table is
            ' created and DayHourTableName stays empty.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                DayHourTableName = "tblPerformanceDayofHour"
                If IsFromVM Then
                    cntDayHour = cntDayHour + "[Host Name] Text(255),[VM Name] Text(255),[Instance Name] Text(255),[HourDay] Text(255)"
                Else
                    cntDayHour = cntDayHour + "[Host Name] Text(255),[Instance Name] Text(255),[HourDay] Text(255)"
                End If

                CreateTableForMDB(PerformanceDB, DayHourTableName, cntDayHour)

            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                ' The SQL Server table name carries the prefix from GetSQLTablesName, and this
                ' prefixed name is what storing and aggregation receive.
                DayHourTableName = ADConnectionManager.GetSQLTablesName() + "tblPerformanceDayofHour"
                If IsFromVM Then
                    cntDayHour = cntDayHour + "[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Instance Name] nvarchar(255),[HourDay] nvarchar(255)"
                Else
                    cntDayHour = cntDayHour + "[Host Name] nvarchar(255),[Instance Name] nvarchar(255),[HourDay] nvarchar(255)"
                End If

                CreateTableForSQL(PerformanceDB, DayHourTableName, cntDayHour)

            End If


            For Each objHost As PerformanceCollection In DHostlst

                ' Checked before each host; a cancel skips the remaining hosts but control still
                ' reaches AggregateByHourofDay.
                If mblnReportCollectionCanceled Then Exit For


                ' BeginTime and Count restart for every host, so each host walks the same hourly
                ' slots from the rounded start.
                BeginTime = dtStartDate
                Dim Count As Integer = 0

                ' For host reports strVMName is never assigned in this loop, so it keeps its
                ' initial empty value for every host.
                If IsFromVM Then
                    strVMName = objHost.VMName
                    strHostName = objHost.HostName
                    fileCollectionName = objHost.TaskName

                    objProcessingDlg.SetReportDescription("Collecting Hour of Day Report for Selected VM " & Quotes(strVMName) & Space(1) & "in" & Space(1) & Quotes(strHostName) & "...")

                Else
                    strHostName = objHost.HostName
                    fileCollectionName = objHost.TaskName

                    objProcessingDlg.SetReportDescription("Collecting Hour of Day Report for Selected Host " & Quotes(strHostName) & Space(1) & "...")
                End If

                ' The progress range is the number of hourly slots and is set again for each host.
                objProcessingDlg.SetMaxProgressBarValue(reportCount)

                Dim collectstrDefault As String = ""

                ' Access reads samples from the collection database file that GetDBName locates
                ' for the task. SQL Server only needs the task-specific table name and leaves
                ' CollectDB as it was.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    reportTable = DbTableName(strReport)

                    CollectDB = CStr(GetDBName(fileCollectionName, "DataCollector", CurrentPath("", True)))

                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    reportTable = SQLTableName(strReport, fileCollectionName)
                End If

                Dim lstInstancelists As New List(Of String)


                ' The instance lookup branches on the blnFromVM field, while the hourly queries
                ' use the IsFromVM parameter. Host and VM names go through ? placeholders. On the
                ' host path SelectedCounterCategory is inlined with Quotes. Unlike the hourly
                ' queries, the end bound here is inclusive.
                If blnFromVM Then
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then

                        ' Access needs #...# date literals; the SQL Server branch quotes the same
                        ' yyyy-MM-dd HH:mm:ss text instead.
                        collectstrDefault = "Select Distinct [Instance Name]  From " + reportTable + " Where [Host Name] =" + "?" + " AND [VM Name]= " + "?" + " AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                        collectstrDefault = "Select Distinct [Instance Name]  From " + reportTable + " Where [Host Name] =" + "?" + " AND [VM Name]= " + "?" + " AND [Time Stamped Recorded] >= " & Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                Else
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        collectstrDefault = "Select Distinct [Instance Name]  From " + reportTable + " Where [Host Name] =" + "?" + " AND [Counter Category]= " + Quotes(SelectedCounterCategory) + " AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                        collectstrDefault = "Select Distinct [Instance Name]  From " + reportTable + " Where [Host Name] =" + "?" + " AND [Counter Category]= " + Quotes(SelectedCounterCategory) + " AND [Time Stamped Recorded] >= " & Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                End If

                ' The value array must match the placeholders in order: host and VM for VM
                ' reports, host alone otherwise.
                Call GetCounterInstanceFromDB(CollectDB, collectstrDefault, lstInstancelists, If(blnFromVM, {strHostName, strVMName}, {strHostName}))

                ' Each instance found is added to CounterInstance only if IsInstanceExist does not
                ' already report it. The entry is tagged with the VM name for VM reports or the
                ' host name otherwise, which keeps duplicates out when the same instance shows up
                ' again.
                For Each objInstance As String In lstInstancelists
                    If Not IsInstanceExist(objInstance, strVMName, strHostName) Then
                        If blnFromVM Then
                            CounterInstance.Add(New CounterInstance With {.InstanceName = objInstance, .VMName = strVMName})
                        Else
                            CounterInstance.Add(New CounterInstance With {.InstanceName = objInstance, .HostName = strHostName})
                        End If

                    End If
                Next

                ' One pass per hourly slot; each pass covers every instance and counter for the
                ' current host.
                For inte As Integer = 1 To countValue

                    If mblnReportCollectionCanceled Then Exit For

                    ' The short time string follows the current culture and becomes the first half
                    ' of the slot label.
                    currentHour = BeginTime.ToShortTimeString()

                    'CutOffTime = Add the OnehourTime to BeginTime, that is Now, BeginTime = 6:00, CutOff = BeginTime+1hour
                    Dim CutOffTime As DateTime = BeginTime.AddHours(1)

                    ' Count is reported before it is incremented, so the first slot shows 0 of
                    ' reportCount.
                    objProcessingDlg.SetProgress(Count, reportCount)

                    ' When no instances were found, the else branch still queries every counter,
                    ' filtering Instance Name against a quoted empty string.
                    If lstInstancelists.Count > 0 Then



                        For Each instance As String In lstInstancelists
                            For Each item As String In Counters.Keys
                                ' Each counter gets two names. item has dots removed and is the
                                ' column read from the source table. originalCounter has dots,
                                ' backslashes and slashes turned into spaces to match the day-hour
                                ' column. For example, "A.B" is read from [AB] and stored into [A
                                ' B].
                                Dim originalCounter As String = item
                                If item.Contains(".") Then
                                    item = item.Replace(".", "")
                                End If

                                'Perfomance counter-Hour of Day is not displayed for counters with backslash
                                If originalCounter.Contains(".") Or originalCounter.Contains("\") Or originalCounter.Contains("/") Then
                                    ' Same replacement as used when the day-hour table columns
                                    ' were defined; the two must stay in step or the store targets
                                    ' a column that does not exist.
                                    originalCounter = originalCounter.Replace(".", " ")
                                    originalCounter = originalCounter.Replace("\", " ")
                                    originalCounter = originalCounter.Replace("/", " ")

                                End If

                                ' A fresh DataTable for every query keeps rows from the previous
                                ' counter from being read again.
                                datTable = New DataTable

                                If IsFromVM Then
                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                        ' AVG over the half-open range from BeginTime up to but
                                        ' excluding CutOffTime, so a sample stamped exactly on the
                                        ' hour counts in only one slot. @P0, @P1 and @P2 carry
                                        ' host, VM and instance in that order.
                                        strCommand = "Select AVG([" + item + "]) AS TEST From  " + reportTable + "  Where [Host Name] =" + "@P0" + " AND [VM Name]= " + "@P1" + " AND [Instance Name] =" + "@P2" + " AND [Time Stamped Recorded] >= #" & BeginTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & CutOffTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                        strCommand = "Select AVG([" + item + "]) AS TEST From  " + reportTable + "  Where [Host Name] =" + "@P0" + " AND [VM Name]= " + "@P1" + " AND [Instance Name] =" + "@P2" + " AND [Time Stamped Recorded] >= " & Quotes(BeginTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & Quotes(CutOffTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If
                                Else
                                    ' Host reports bind the host as @P0 and the instance as @P1.
                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                        strCommand = "Select AVG([" + item + "]) AS TEST From  " + reportTable + "  Where [Host Name] =" + "@P0" + " AND [Instance Name] =" + "@P1" + " AND [Time Stamped Recorded] >= #" & BeginTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & CutOffTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                        strCommand = "Select AVG([" + item + "]) AS TEST From  " + reportTable + " Where [Host Name] =" + "@P0" + " AND [Instance Name] =" + "@P1" + " AND [Time Stamped Recorded] >= " & Quotes(BeginTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & Quotes(CutOffTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If
                                End If

                                ' currentDay is the slot end. A slot starting 09:00 gets the label
                                ' "9:00 AM-10:00 AM" under an en-US culture.
                                currentDay = CutOffTime.ToShortTimeString()

                                ' The value array is built in the same order as the @P
                                ' placeholders in strCommand.
                                FillChartDataFromDB(datTable, strCommand, HostName, If(IsFromVM, {strHostName, strVMName, instance}, {strHostName, instance}))


                                If datTable.Rows.Count > 0 Then
                                    For Each dataRecord As DataRow In datTable.Rows

                                        ' AVG returns one row whose value is NULL when the slot
                                        ' has no samples for that column. Such rows are skipped,
                                        ' so nothing is stored for that counter in that slot.
                                        If Not IsDBNull(dataRecord(0)) Then

                                            Dim CounterValue As Double = CDbl(dataRecord(0))
                                            ' The label combines the slot's start and end times
                                            ' and is the HourDay key used to group values later.
                                            Dim ColmnNames As String = currentHour + "-" + currentDay

                                            ' lstTime keeps each label once, in first-seen order,
                                            ' and is handed to the aggregation step.
                                            If Not lstTime.Contains(ColmnNames) Then
                                                lstTime.Add(ColmnNames)
                                            End If

                                            ' Writes one averaged value for this host/VM, instance
                                            ' and slot label into the originalCounter column of
                                            ' the day-hour table.
                                            Call StoreDayofHourPropertiesIntoDB(strHostName, strVMName, originalCounter, CounterValue, instance, ColmnNames, PerformanceDB, DayHourTableName, False)

                                        End If

                                    Next
                                End If

                            Next

                        Next

                    Else

                        ' Same per-counter work as the instance branch, without an instance
                        ' placeholder.
                        For Each item As String In Counters.Keys
                            Dim originalCounter As String = item
                            If item.Contains(".") Then
                                item = item.Replace(".", "")
                            End If
                            'Perfomance counter-Hour of Day is not displayed for counters with backslash
                            If originalCounter.Contains(".") Or originalCounter.Contains("\") Or originalCounter.Contains("/") Then
                                originalCounter = originalCounter.Replace(".", " ")
                                originalCounter = originalCounter.Replace("\", " ")
                                originalCounter = originalCounter.Replace("/", " ")

                            End If

                            datTable = New DataTable

                            If IsFromVM Then
                                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                    ' Instance Name is compared with a quoted empty string instead
                                    ' of a placeholder, so only the host (and VM) are bound as
                                    ' parameters.
                                    strCommand = "Select AVG([" + item + "]) AS TEST From " + reportTable + " Where [Host Name] =" + "@P0" + " AND [VM Name]= " + "@P1" + " AND [Instance Name] =" + Quotes(String.Empty) + " AND [Time Stamped Recorded] >= #" & BeginTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & CutOffTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                    strCommand = "Select AVG([" + item + "]) AS TEST From  " + reportTable + " Where [Host Name] =" + "@P0" + " AND [VM Name]= " + "@P1" + " AND [Instance Name] =" + Quotes(String.Empty) + " AND [Time Stamped Recorded] >= " & Quotes(BeginTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & Quotes(CutOffTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                            Else
                                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                    strCommand = "Select AVG([" + item + "]) AS TEST From  " + reportTable + "  Where [Host Name] =" + "@P0" + " AND [Instance Name] =" + Quotes(String.Empty) + " AND [Time Stamped Recorded] >= #" & BeginTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & CutOffTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                    strCommand = "Select AVG([" + item + "]) AS TEST From  " + reportTable + "  Where [Host Name] =" + "@P0" + " AND [Instance Name] =" + Quotes(String.Empty) + " AND [Time Stamped Recorded] >= " & Quotes(BeginTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & Quotes(CutOffTime.ToString("yyyy-MM-dd HH:mm:ss"))
                                End If
                            End If

                            currentDay = CutOffTime.ToShortTimeString()

                            ' Binds the host, plus the VM for VM reports, matching @P0 and @P1.
                            FillChartDataFromDB(datTable, strCommand, HostName, If(IsFromVM, {strHostName, strVMName}, {strHostName}))

                            If datTable.Rows.Count > 0 Then
                                For Each dataRecord As DataRow In datTable.Rows

                                    If Not IsDBNull(dataRecord(0)) Then

                                        Dim CounterValue As Double = CDbl(dataRecord(0))
                                        Dim ColmnNames As String = currentHour + "-" + currentDay

                                        If Not lstTime.Contains(ColmnNames) Then
                                            lstTime.Add(ColmnNames)
                                        End If

                                        ' Stored with an empty instance name, matching the filter
                                        ' used in the query.
                                        Call StoreDayofHourPropertiesIntoDB(strHostName, strVMName, originalCounter, CounterValue, String.Empty, ColmnNames, PerformanceDB, DayHourTableName, False)

                                    End If

                                Next
                            End If

                        Next


                    End If


                    'Exchange the Number of Hours
                    BeginTime = CutOffTime
                    ' The next slot starts where this one ended, and Count advances the progress
                    ' bar.
                    Count += 1
                Next
            Next

            ' Runs once after all hosts, including after a cancel, using the labels and instances
            ' gathered above.
            Call AggregateByHourofDay(DHostlst, CounterInstance, IsFromVM, MainTableName, DayHourTableName, lstTime)

        Catch ex As Exception
            ' Any exception is logged with Err.Number and its message. The remaining hosts and
            ' slots are skipped, and so is the aggregation.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CollectHourofDay")
        End Try
    End Sub

#End Region

End Class
