' Builds an hour-of-day performance summary for each selected host or VM and hands it to a final
' aggregation step. The report window is first widened to whole hours. A result table is then
' created with one numeric column per performance counter. For each host or VM, every hour slice
' in the window is averaged from its collected data table, per hard disk where disk names exist,
' and each non-null average is written to the result table under a clock-time label. The labels
' gathered across all hosts are passed with the result table name to
' AggregateVMSummaryByHourofDay.
Imports Hyper_V_Suite_Common
Partial Public Class PerformanceReport
    Inherits DataCollectionBase
#Region "Variable Declaration"
#End Region
#Region "Collect Report based on Hour of Day "
    ''' <summary>
    ''' IsFromVM selects VM mode, where each list entry supplies a VM name, over host mode, where
    ''' only host and task names are read. In host mode VMName keeps its initial value for every
    ''' query. MainTableName is not used here and is only forwarded to the aggregation step.
    ''' </summary>
    Private Sub CollectVMSummaryHourofDay(MainTableName As String, strReport As String, IsFromVM As Boolean, DHostlst As List(Of Hyper_V_Suite_Common.PerformanceCollection))
        'Variables Local
        Dim dtTmpDate As DateTime
        Dim strQuery As String = ""
        Dim MainTableNameO As String = ""
        Dim rst As Object = Nothing
        Dim rstHours As Object = Nothing
        Dim blnFound As Boolean = False
        Dim strStartDate As String = ""
        Dim blnUtilFound As Boolean = False
        Dim strInstanceName As String = String.Empty
        Dim dtt As System.Data.DataTable = New System.Data.DataTable
        Dim iDim As Integer = 0
        Dim strEndDate As Date
        Dim hoursCollect As New List(Of String)
        Dim iHourCtr As Integer = 0
        Dim bFirstData As Boolean = False
        Dim CSName As String = String.Empty
        Dim TaskName As String = String.Empty
        Dim VMName As String = String.Empty
        Dim strInstance As List(Of String) = Nothing
        Dim iMinutes As Integer
        Dim strDbColumnName As String
        Dim strColumnName As String
        Dim dr As DataRow
        Dim value As Double
        Dim strtime2 As String
        Dim stime As String
        Try
            ' The shared dtStartDate and dtEndDate fields are rewritten in place, so later code
            ' sees the rounded values. For example, 09:20 becomes 09:00, and 11:40 becomes 12:00
            ' because (60 - 40) Mod 60 = 20, which gives iDim = 3. Values already on the hour are
            ' left unchanged, because (60 - 0) Mod 60 = 0.
            iMinutes = dtStartDate.Minute
            dtStartDate = dtStartDate.AddMinutes(-iMinutes)
            iMinutes = dtEndDate.Minute
            iMinutes = (60 - iMinutes) Mod 60
            dtEndDate = dtEndDate.AddMinutes(iMinutes)
            iDim = DateDiff(DateInterval.Hour, dtStartDate, dtEndDate)
            dtTmpDate = dtStartDate
            Dim limit = iDim
            Dim columnquery As String = ""
            ' Builds the column list for the result table. Backslash, dot and slash in a counter
            ' key become spaces, so "Disk.Read/sec" becomes the column [Disk Read sec]. Access
            ' declares the column as Double and SQL Server as Float.
            For Each key As String In Counters.Keys
                If (key.Contains("\") Or key.Contains(".") Or key.Contains("/")) Then
                    key = key.Replace("\", " ")
                    key = key.Replace(".", " ")
                    key = key.Replace("/", " ")
                End If
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    columnquery &= "[" & key & "]" & " Double,"
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    columnquery &= "[" & key & "]" & " Float,"
                End If
            Next
            Dim strDayofFortnight As String = ""
            ' A backend value of 0 takes the Access path, with Text columns and an MDB table. A
            ' value of 1 takes the SQL Server path, with nvarchar columns and a table name
            ' carrying the SQL table prefix. The four text columns come after the counter columns
            ' built above.
            If (ADConnectionManager.BackEndDatabase = 0) Then
                strDayofFortnight = "tblPerformanceDayofHour"
                columnquery = columnquery + "[Host Name] Text(255),[VM Name] Text(255),[Hard Disk Name] Text(255),[HourDay] Text(255)"
                CreateTableForMDB(PerformanceDB, strDayofFortnight, columnquery)
            ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                strDayofFortnight = ADConnectionManager.GetSQLTablesName & "tblPerformanceDayofHour"
                columnquery = columnquery + "[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Hard Disk Name] nvarchar(255),[HourDay] nvarchar(255)"
                CreateTableForSQL(PerformanceDB, strDayofFortnight, columnquery)
            End If
            For Each i In DHostlst
                ' A cancel leaves the host loop, but the aggregation call after the loop still
                ' runs with whatever has been stored so far.
                If mblnReportCollectionCanceled Then Exit For
                dtTmpDate = dtStartDate
                Dim daycounter As Integer = 0
                If IsFromVM Then
                    VMName = i.VMName
                    CSName = i.HostName
                    TaskName = i.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Every Hour of the day summarize report for Selected VM " & Hyper_V_Suite_Common.mGlob.Quotes(VMName) & Space(1) & "in" & Space(1) & Hyper_V_Suite_Common.mGlob.Quotes(CSName) & "...")
                Else
                    CSName = i.HostName
                    TaskName = i.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Every Hour of the day summarize report for Selected Host " & Hyper_V_Suite_Common.mGlob.Quotes(CSName) & Space(1) & "...")
                End If
                objProcessingDlg.SetMaxProgressBarValue(limit)
                Dim quer As String = ""
                ' On Access, the source table comes from DbTableName and the data file from
                ' GetDBName for the task. On SQL Server, the table name is derived from both the
                ' report and the task.
                If (ADConnectionManager.BackEndDatabase = 0) Then
                    MainTableNameO = DbTableName(strReport)
                    CollectDB = GetDBName(TaskName, "DataCollector", Hyper_V_Suite_Common.mGlob.CurrentPath("", True))
                ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                    MainTableNameO = SQLTableName(strReport, TaskName)
                End If
                strInstance = New List(Of String)
                If (ADConnectionManager.BackEndDatabase = 0) Then
                    ' Lists the distinct hard disk names recorded in the whole rounded window,
                    ' with both ends inclusive. Host and VM are passed as the two ? parameters.
                    ' Access needs #...# date literals, while SQL Server receives the same
                    ' timestamp as a quoted string.
                    quer = "Select Distinct [Hard Disk Name]  From " & MainTableNameO & " Where [Host Name] =? AND [VM Name]= ? AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                    quer = "Select Distinct [Hard Disk Name]  From " & MainTableNameO & " Where [Host Name] =? AND [VM Name]= ? AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Hyper_V_Suite_Common.mGlob.Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                End If
                GetHardDiskNameFromDB(CollectDB, quer, strInstance, CSName, VMName)

                For Each instance1 In strInstance
                    ' Each disk name is added to the shared CounterInstance list only once per VM
                    ' and host, so repeated runs do not duplicate it.
                    If Not IsInstanceExist(instance1, VMName, CSName) Then
                        CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = instance1, .VMName = VMName})
                    End If
                Next
                ' Runs one pass per whole hour. dtTmpDate is reset per host at the start of the
                ' host loop and advanced by one hour at the end of each pass.
                For iHourCtr = 1 To iDim
                    If mblnReportCollectionCanceled Then Exit For
                    strStartDate = dtTmpDate.ToShortTimeString
                    ' Each slice is half-open, from dtTmpDate inclusive up to one hour later
                    ' exclusive. A sample stamped exactly on the hour is therefore counted in only
                    ' one slice.
                    strEndDate = dtTmpDate.AddHours(1)
                    ' Progress is reported before the hour is processed, so the bar shows 0 to
                    ' limit-1 for each host.
                    objProcessingDlg.SetProgress(daycounter, limit)
                    If strInstance.Count > 0 Then
                        For Each Instance In strInstance
                            For Each strDbColumnName In Counters.Keys
                                strColumnName = strDbColumnName
                                ' Two spellings of the same key are needed. The query column drops
                                ' dots entirely, so "Disk.Read/sec" becomes "DiskRead/sec". The
                                ' stored column uses spaces, "Disk Read sec", to match the columns
                                ' created above.
                                If strDbColumnName.Contains(".") Then
                                    strDbColumnName = strDbColumnName.Replace(".", "")
                                End If
                                If (strColumnName.Contains(".") Or strColumnName.Contains("\") Or strColumnName.Contains("/")) Then
                                    strColumnName = strColumnName.Replace(".", " ")
                                    strColumnName = strColumnName.Replace("\", " ")
                                    strColumnName = strColumnName.Replace("/", " ")
                                End If
                                dtt = New System.Data.DataTable
                                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                    ' AVG over a slice that has no matching rows yields NULL, and
                                    ' the IsDBNull check below then skips storing anything for
                                    ' that hour.
                                    strQuery = "Select AVG([" & strDbColumnName & "]) AS TEST From  " & MainTableNameO & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Hard Disk Name] =@P2 AND [Time Stamped Recorded] >= #" & dtTmpDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & strEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                    strQuery = "Select AVG([" & strDbColumnName & "]) AS TEST From  " & MainTableNameO & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Hard Disk Name] =@P2 AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(dtTmpDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & Hyper_V_Suite_Common.mGlob.Quotes(strEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                                stime = strEndDate.ToShortTimeString
                                FillChartDataFromDB(dtt, strQuery, HostName, CSName, VMName, Instance)
                                If dtt.Rows.Count > 0 Then
                                    For Each dr In dtt.Rows
                                        If IsDBNull(dr(0)) = False Then
                                            value = dr(0)
                                            ' The label holds clock times only and no date, for
                                            ' example "9:00 AM-10:00 AM" in a US culture. The same
                                            ' hour on different days therefore shares one label,
                                            ' which is what groups the data by hour of day.
                                            ' hoursCollect keeps each label once across all hosts
                                            ' and VMs.
                                            strtime2 = strStartDate & "-" & stime
                                            If hoursCollect.Contains(strtime2) = False Then
                                                hoursCollect.Add(strtime2)
                                            End If
                                            ' Stores one averaged value per host, VM, disk,
                                            ' counter and hour label in the result table. The
                                            ' final True argument is passed on every call in this
                                            ' method.
                                            StoreDayofHourPropertiesIntoDB(CSName, VMName, strColumnName, value, Instance, strtime2, PerformanceDB, strDayofFortnight, True)
                                        End If
                                    Next
                                End If
                            Next
                        Next
                    Else
                        ' With no disk names found, the same per-counter averaging runs without a
                        ' disk filter, and an empty instance name is stored.
                        For Each strDbColumnName In Counters.Keys
                            strColumnName = strDbColumnName
                            If strDbColumnName.Contains(".") Then
                                strDbColumnName = strDbColumnName.Replace(".", "")
                            End If
                            If (strColumnName.Contains(".") Or strColumnName.Contains("\") Or strColumnName.Contains("/")) Then
                                strColumnName = strColumnName.Replace(".", " ")
                                strColumnName = strColumnName.Replace("\", " ")
                                strColumnName = strColumnName.Replace("/", " ")
                            End If
                            dtt = New System.Data.DataTable
                            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                strQuery = "Select AVG([" & strDbColumnName & "]) AS TEST From  " & MainTableNameO & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Time Stamped Recorded] >= #" & dtTmpDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & strEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                strQuery = "Select AVG([" & strDbColumnName & "]) AS TEST From  " & MainTableNameO & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(dtTmpDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & Hyper_V_Suite_Common.mGlob.Quotes(strEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                            End If
                            stime = strEndDate.ToShortTimeString
                            ' Unlike the per-disk branch, no instance argument is passed, matching
                            ' the query that has no @P2 filter.
                            FillChartDataFromDB(dtt, strQuery, HostName, CSName, VMName)
                            If dtt.Rows.Count > 0 Then
                                For Each dr In dtt.Rows
                                    If IsDBNull(dr(0)) = False Then
                                        value = dr(0)
                                        strtime2 = strStartDate & "-" & stime
                                        If hoursCollect.Contains(strtime2) = False Then
                                            hoursCollect.Add(strtime2)
                                        End If
                                        StoreDayofHourPropertiesIntoDB(CSName, VMName, strColumnName, value, "", strtime2, PerformanceDB, strDayofFortnight, True)
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' Advances the slice start to the previous slice end, so consecutive hours
                    ' neither overlap nor leave gaps.
                    dtTmpDate = strEndDate
                    daycounter += 1
                Next
            Next
            ' Runs after all hosts, and also after a cancel. It receives the shared instance list,
            ' the result table name and the collected hour labels.
            AggregateVMSummaryByHourofDay(DHostlst, CounterInstance, IsFromVM, MainTableName, strDayofFortnight, hoursCollect)
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CollectHourofDay")
        End Try
    End Sub
#End Region
End Class
