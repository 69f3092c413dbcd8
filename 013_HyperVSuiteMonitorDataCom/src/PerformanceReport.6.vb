' Builds the day-of-week section of a performance report for hosts or for VMs. It first creates a
' day-of-week table in the report database whose columns mirror the selected counters, on either
' the Access or the SQL Server back end. Then, for each host or VM entry and each calendar day in
' the report range, it averages every counter per instance from the collected data and writes one
' row per value, tagged with the weekday name. It reads shared state (dtStartDate, dtEndDate, the
' cancel flag, the progress dialog, PerformanceDB, CollectDB) and adds to the shared
' CounterInstance list. AggregateByDayofWeek runs last, over the rows gathered here.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Management
Imports OleDb
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports Pelvera.Win.UI
Imports Hyper_V_Suite_Common
Imports System.Management.Automation

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

#Region "DayOfWeek Chart"
    ''' <summary>
    ''' ObjCounters is iterated late-bound: each entry must expose a Key holding the counter name.
    ''' DHostlst entries supply HostName and TaskName, plus VMName when IsFromVM is True. Any
    ''' exception ends the whole collection and is only logged, so a failure partway leaves the rows
    ''' stored so far in the table.
    ''' </summary>
    Private Sub CollectDayofWeekReport(ByVal MainTableName As String, ByVal strReport As String, ByVal IsFromVM As Boolean, ByVal ObjCounters As Object, ByVal DHostlst As List(Of PerformanceCollection))
        Dim DbTName As String = ""
        Dim ObjCtr As Object = Nothing
        Dim ObjInst As Object = Nothing
        Dim strCreateTableDOW As String
        ' Replaced with a fresh DataTable before each average query, so one counter's result never
        ' mixes with another's.
        Dim dtChartData As New DataTable
        Dim NumDays As Integer = 0
        Try
            ' Each counter becomes one numeric column of the day-of-week table, in the same order
            ' as ObjCounters.
            For Each counterEntry As Object In ObjCounters
                Dim DOWCtrName As String = counterEntry.Key
                ' Backslash, dot and slash become spaces to give a column name. For example
                ' "Memory\Available MBytes" becomes the column "Memory Available MBytes".
                If (DOWCtrName.Contains("\") Or DOWCtrName.Contains(".") Or DOWCtrName.Contains("/")) Then
                    DOWCtrName = DOWCtrName.Replace("\", " ")
                    DOWCtrName = DOWCtrName.Replace(".", " ")
                    DOWCtrName = DOWCtrName.Replace("/", " ")
                End If

                ' The type list ends with a comma on purpose, because the fixed text columns
                ' appended below finish the definition.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    strCreateTableDOW &= "[" & DOWCtrName & "] " & "Double,"
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    strCreateTableDOW &= "[" & DOWCtrName & "] " & "Float,"
                End If
            Next
            Dim TableName As String = ""
            ' The table name and the text column type depend on the back end. SQL Server also puts
            ' the GetSQLTablesName prefix in front of the table name.
            If (ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access) Then
                TableName = "tblPerformanceDayofWeek"
                If (IsFromVM = True) Then
                    ' VM rows carry a VM Name column that host rows lack.
                    ' StoreDayofWeekPropertiesIntoDB and AggregateByDayofWeek receive
                    ' IsFromVM-dependent data to match.
                    strCreateTableDOW &= "[Host Name] Text(255),[VM Name] Text(255),[Instance Name] Text(255),[WeekDay] Text(255)"
                Else
                    strCreateTableDOW &= "[Host Name] Text(255),[Instance Name] Text(255),[WeekDay] Text(255)"
                End If
                ' The table is created once, before any host is processed, so all hosts and VMs
                ' write to the same table.
                CreateTableForMDB(PerformanceDB, TableName, strCreateTableDOW)
            ElseIf (ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer) Then
                TableName = ADConnectionManager.GetSQLTablesName & "tblPerformanceDayofWeek"
                If (IsFromVM = True) Then
                    strCreateTableDOW &= "[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Instance Name] nvarchar(255),[WeekDay] nvarchar(255)"
                Else
                    strCreateTableDOW &= "[Host Name] nvarchar(255),[Instance Name] nvarchar(255),[WeekDay] nvarchar(255)"
                End If
                CreateTableForSQL(PerformanceDB, TableName, strCreateTableDOW)
            End If

            ' Whole days between the report's start and end. The day loop below runs NumDays + 1
            ' times, so both end dates are included.
            NumDays = DateDiff(DateInterval.Day, dtStartDate, dtEndDate)
            Dim TotalDaysOfPeriod As Integer = NumDays

            ' One pass per host or VM entry. Each pass restarts the day walk at dtStartDate and
            ' resets the progress counter.
            For Each objProp In DHostlst
                Dim intIncrement As Integer
                Dim dtDetails As DateTime
                Dim dtCurrentStart As DateTime

                ' A cancel request stops before the next host begins. Rows already stored stay,
                ' and aggregation still runs.
                If mblnReportCollectionCanceled Then Exit For

                dtDetails = dtStartDate
                intIncrement = 0
                Dim strChildHostname As String
                Dim strVMname As String = String.Empty
                Dim strTask As String = String.Empty
                ' VM entries also carry a VM name, which becomes an extra filter in every query
                ' below. The progress dialog text names the VM and its host.
                If IsFromVM = True Then
                    strVMname = objProp.VMName
                    strChildHostname = objProp.HostName
                    strTask = objProp.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Day of Week Report for VM " & mGlob.Quotes(strVMname) & Space(1) & "in" & Space(1) & mGlob.Quotes(strChildHostname) & "...")
                Else
                    strChildHostname = objProp.HostName
                    strTask = objProp.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Day of Week Report for Host " & mGlob.Quotes(strChildHostname) & Space(1) & "...")
                End If
                Dim SelectQueryString As String = ""

                ' The source table for collected samples is resolved per entry from the report
                ' kind and the entry's task. Under Access the task also picks the collector
                ' database file, which is assigned to CollectDB.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    DbTName = DbTableName(strReport)
                    CollectDB = GetDBName(strTask, "DataCollector", mGlob.CurrentPath("", True))
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    DbTName = SQLTableName(strReport, strTask)
                End If
                Dim CounterInstances As New List(Of String)
                ' This first query finds which counter instances have samples for this host or VM
                ' in the whole report range. The ? markers are filled positionally from the array
                ' passed to GetCounterInstanceFromDB.
                If blnFromVM Then
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        ' Access needs date literals wrapped in #. The SQL Server branch passes
                        ' the same yyyy-MM-dd HH:mm:ss text as a quoted string.
                        SelectQueryString = "Select Distinct [Instance Name]  From " & DbTName & " Where [Host Name] =? AND [VM Name]= ? AND [Time Stamped Recorded] >= #" & (dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & "# AND [Time Stamped Recorded] <= #" & (dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                        SelectQueryString = "Select Distinct [Instance Name]  From " & DbTName & " Where [Host Name] =? AND [VM Name]= ? AND [Time Stamped Recorded] >= " & (mGlob.Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss"))) & "AND [Time Stamped Recorded] <= " & mGlob.Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                Else
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        ' For hosts, the instance query is further limited to the currently
                        ' selected counter category, which is inlined as a quoted literal rather
                        ' than passed as a parameter.
                        SelectQueryString = "Select Distinct [Instance Name]  From " & DbTName & " Where [Host Name] =? AND [Counter Category]= " & mGlob.Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= #" & (dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & "# AND [Time Stamped Recorded] <= #" & (dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                        SelectQueryString = "Select Distinct [Instance Name]  From " & DbTName & " Where [Host Name] =? AND [Counter Category]= " & mGlob.Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                End If

                ' The argument array must match the ? markers in count and order: host and VM for
                ' the first form, host alone for the second.
                GetCounterInstanceFromDB(CollectDB, SelectQueryString, CounterInstances, If(blnFromVM, {strChildHostname, strVMname}, {strChildHostname}))
                ' CounterInstance is shared across all entries and later handed to aggregation.
                ' The existence check keeps an instance from being recorded twice for the same VM
                ' or host.
                For Each cntInst In CounterInstances
                    If Not IsInstanceExist(cntInst, strVMname, strChildHostname) Then
                        If blnFromVM = True Then
                            CounterInstance.Add(New CounterInstance With {.InstanceName = cntInst, .VMName = strVMname})
                        Else
                            CounterInstance.Add(New CounterInstance With {.InstanceName = cntInst, .HostName = strChildHostname})
                        End If
                    End If
                Next

                ' The progress maximum equals NumDays. The last day reports NumDays, so progress
                ' reaches exactly the maximum.
                objProcessingDlg.SetMaxProgressBarValue(TotalDaysOfPeriod)

                ' Example: a start at midnight on a Monday and an end at midnight on Wednesday
                ' give NumDays 2. iX then runs 0, 1, 2, covering Monday, Tuesday and Wednesday.
                For iX As Integer = 0 To NumDays
                    If mblnReportCollectionCanceled Then
                        Exit For
                    End If
                    Dim dtStartWithTimeStart As String
                    Dim dtStartWithTimeEnd As String
                    ' The current day is turned into an inclusive window from 00:00:00 to
                    ' 23:59:59. The short date string is parsed back under the same culture, which
                    ' strips any time of day that dtDetails carried.
                    dtStartWithTimeStart = dtDetails.ToShortDateString & " 00:00:00"
                    dtStartWithTimeEnd = dtDetails.ToShortDateString & " 23:59:59"
                    Dim dtStartDateWithTimeStart As DateTime = DateTime.Parse(dtStartWithTimeStart)
                    Dim dtStartDateWithTimeEnd As DateTime = DateTime.Parse(dtStartWithTimeEnd)
                    ' The next day is computed now but applied only at the end of the pass, so
                    ' every query in this pass uses the same day.
                    dtCurrentStart = dtDetails.AddDays(1)
                    objProcessingDlg.SetProgress(intIncrement, TotalDaysOfPeriod)
                    Dim strSQLString As String = ""
                    ' Counters with named instances are averaged per instance. Otherwise the else
                    ' branch averages rows whose Instance Name is empty.
                    If CounterInstances.Count > 0 Then
                        For Each strInst In CounterInstances
                            For Each objCol In ObjCounters
                                ' ObjCtr names the source column and only loses its dots.
                                ' strCounter uses the same space-substituted name as the
                                ' day-of-week table's columns. For example "Disk.Reads/sec" is
                                ' read from "DiskReads/sec" but stored under "Disk Reads sec".
                                ObjCtr = CStr(objCol.Key)
                                Dim strCounter As String = ObjCtr
                                If ObjCtr.Contains(".") Then
                                    ObjCtr = ObjCtr.Replace(".", "")
                                End If
                                If (strCounter.Contains(".") Or strCounter.Contains("\") Or strCounter.Contains("/")) Then
                                    strCounter = strCounter.Replace(".", " ")
                                    strCounter = strCounter.Replace("\", " ")
                                    strCounter = strCounter.Replace("/", " ")
                                End If
                                dtChartData = New DataTable()
                                If IsFromVM = True Then
                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                        ' AVG over one day's samples returns a single row. The
                                        ' result is NULL when the day has no samples, and that
                                        ' case is skipped below.
                                        strSQLString = "Select AVG([" & ObjCtr & "]) AS TEST From  " & DbTName & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Instance Name] =@P2 AND [Time Stamped Recorded] >= #" & (dtStartDateWithTimeStart.ToString("yyyy-MM-dd HH:mm:ss")) & "# AND [Time Stamped Recorded] <= #" & (dtStartDateWithTimeEnd.ToString("yyyy-MM-dd HH:mm:ss")) & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                        strSQLString = "Select AVG([" & ObjCtr & "]) AS TEST From  " & DbTName & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Instance Name] =@P2 AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtStartDateWithTimeStart.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(dtStartDateWithTimeEnd.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If
                                Else
                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                        strSQLString = "Select AVG([" & ObjCtr & "]) AS TEST From  " & DbTName & " Where [Host Name] =@P0 AND [Instance Name] = @P1 AND [Time Stamped Recorded] >= #" & (dtStartDateWithTimeStart.ToString("yyyy-MM-dd HH:mm:ss")) & "# AND [Time Stamped Recorded] <= #" & (dtStartDateWithTimeEnd.ToString("yyyy-MM-dd HH:mm:ss")) & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                        strSQLString = "Select AVG([" & ObjCtr & "]) AS TEST From  " & DbTName & " Where [Host Name] =@P0 AND [Instance Name] = @P1 AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtStartDateWithTimeStart.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(dtStartDateWithTimeEnd.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If
                                End If
                                ' The @P markers are filled from this array in order: host, VM,
                                ' instance for VMs, or host, instance for hosts.
                                FillChartDataFromDB(dtChartData, strSQLString, strChildHostname, If(IsFromVM, {strChildHostname, strVMname, strInst}, {strChildHostname, strInst}))
                                If dtChartData.Rows.Count > 0 Then
                                    For Each dRow As DataRow In dtChartData.Rows
                                        ' A NULL average means no samples for that day and
                                        ' instance, so no row is stored rather than a zero.
                                        If Not IsDBNull(dRow.Item(0)) Then
                                            Dim ChValue As Double = dRow.Item(0)
                                            ' The weekday comes from the day being walked, not
                                            ' from the sample timestamps. All averages for a given
                                            ' date therefore land under one weekday name.
                                            Dim WkDay As String = dayofWeek(dtDetails.DayOfWeek)
                                            ' One row is written per day, instance and counter.
                                            ' strVMname is empty for host reports.
                                            StoreDayofWeekPropertiesIntoDB(strChildHostname, strVMname, strCounter, ChValue, strInst, WkDay, PerformanceDB, TableName, False)
                                        End If
                                    Next
                                End If
                            Next
                        Next
                    Else
                        ' Same per-day averaging as above, but without an instance loop. The
                        ' instance filter is fixed to an empty quoted literal, not a parameter.
                        For Each colinst In ObjCounters
                            ObjInst = CStr(colinst.Key)
                            Dim strCounter As String = ObjInst
                            If ObjInst.Contains(".") Then
                                ObjInst = ObjInst.Replace(".", "")
                            End If
                            If (strCounter.Contains(".") Or strCounter.Contains("\") Or strCounter.Contains("/")) Then
                                strCounter = strCounter.Replace(".", " ")
                                strCounter = strCounter.Replace("\", " ")
                                strCounter = strCounter.Replace("/", " ")
                            End If
                            dtChartData = New DataTable()
                            If (IsFromVM = True) Then
                                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                    ' Only host, and VM if present, are parameters here, which is
                                    ' why the argument array below has one element fewer than in
                                    ' the instance branch.
                                    strSQLString = "Select AVG([" & ObjInst & "]) AS TEST From  " & DbTName & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & (dtStartDateWithTimeStart.ToString("yyyy-MM-dd HH:mm:ss")) & "# AND [Time Stamped Recorded] <= #" & (dtStartDateWithTimeEnd.ToString("yyyy-MM-dd HH:mm:ss")) & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                    strSQLString = "Select AVG([" & ObjInst & "]) AS TEST From  " & DbTName & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtStartDateWithTimeStart.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(dtStartDateWithTimeEnd.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                            Else
                                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                    strSQLString = "Select AVG([" & ObjInst & "]) AS TEST From  " & DbTName & " Where [Host Name] =@P0 AND [Instance Name] = " & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & (dtStartDateWithTimeStart.ToString("yyyy-MM-dd HH:mm:ss")) & "# AND [Time Stamped Recorded] <= #" & (dtStartDateWithTimeEnd.ToString("yyyy-MM-dd HH:mm:ss")) & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                    strSQLString = "Select AVG([" & ObjInst & "]) AS TEST From  " & DbTName & " Where [Host Name] =@P0 AND [Instance Name] = " & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtStartDateWithTimeStart.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(dtStartDateWithTimeEnd.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                            End If
                            ' The parameter array drops the instance because the empty instance
                            ' name is already written into the query text.
                            FillChartDataFromDB(dtChartData, strSQLString, strChildHostname, If(IsFromVM, {strChildHostname, strVMname}, {strChildHostname}))

                            If dtChartData.Rows.Count > 0 Then
                                For Each dRow As DataRow In dtChartData.Rows
                                    If Not IsDBNull(dRow.Item(0)) Then
                                        Dim ChValue As Double = dRow.Item(0)
                                        Dim WkDay As String = dayofWeek(dtDetails.DayOfWeek)
                                        ' Stored with an empty instance name, so these rows group
                                        ' apart from any named instance during aggregation.
                                        StoreDayofWeekPropertiesIntoDB(strChildHostname, strVMname, strCounter, ChValue, "", WkDay, PerformanceDB, TableName, False)
                                    End If
                                Next
                            End If
                        Next
                    End If

                    ' The progress counter and the day advance together, once per day, after every
                    ' counter for that day is done.
                    intIncrement += 1
                    dtDetails = dtCurrentStart

                Next
            Next
            ' Runs once, after all hosts and days, even after a cancel. It combines the per-day
            ' rows in TableName, using the full instance list gathered from every entry.
            AggregateByDayofWeek(DHostlst, CounterInstance, ObjCounters, IsFromVM, MainTableName, TableName)
        Catch ex As Exception
            ' Errors are logged under this method's name and not rethrown, so the caller continues
            ' as if collection finished.
            mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CollectDayofWeekReport")
        End Try
    End Sub
#End Region
End Class
