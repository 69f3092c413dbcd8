' Turns collected performance samples for a date range into per-week rows for hosts or virtual
' machines. CollectWeeklyReport first creates the weekly table in the Access or SQL Server back
' end, with one numeric column per counter plus text columns for identity and week. For each host
' or VM entry it then walks the range day by day, averages each counter per counter instance from
' the collection table, and stores that average tagged with the day's week-of-year number. It
' relies on class state set before the call, such as dtStartDate, dtEndDate, Counters, the
' cancellation flag and the progress dialog, and it ends by handing everything to AggregateByWeek.
Imports System.Security.AccessControl
Imports System.Data.SqlClient
Imports OleDb
Imports System.Math
Imports Hyper_V_Suite_Common
Partial Public Class PerformanceReport
    Inherits DataCollectionBase
    ''' <summary>
    ''' strReport selects the source collection table, and DHostlst supplies one host or VM per
    ''' entry. IsFromVM decides whether the weekly table has a VM Name column and which averaging
    ''' queries and parameters are used. MainTableName and the created weekly table name are passed
    ''' on only to AggregateByWeek at the end.
    ''' </summary>
    Private Sub CollectWeeklyReport(MainTableName As String, strReport As String, IsFromVM As Boolean, DHostlst As List(Of PerformanceCollection))
        Dim strTable As String = ""
        Dim query = TryCast(Nothing, Object)
        Dim objhost = TryCast(Nothing, Object)
        Dim strweeklycount As Boolean = False
        Dim i As Integer
        Dim blnIsCounterInstanceExist As Boolean = False
        Dim strCounterPara As String = String.Empty
        Dim dttableTemp = New DataTable()
        Dim intWeek As Integer = 0
        Dim intWeekCount As Integer

        Dim StartDate As Date = dtStartDate
        Dim strSql As String = ""
        Dim strStartDate As String = ""
        Dim strEndDate As String = ""
        Dim strTableName As String = ""
        Dim strColumns As String = ""

        Dim strHostName As String = String.Empty
        Dim strReportName As String = String.Empty
        Dim strVMName As String = String.Empty

        Dim strInstanceList As List(Of String) = Nothing
        Try
            ' Each counter name has backslashes, dots and slashes turned into spaces so it can
            ' serve as a bracketed column name. Every entry ends with a comma, so the fixed
            ' columns appended next need no leading separator. For example, "Disk.Reads/sec"
            ' yields "[Disk Reads sec] Double," on Access.
            For Each strCounterKey In Counters.Keys
                If strCounterKey.Contains("\"c) Or strCounterKey.Contains("."c) Or strCounterKey.Contains("/"c) Then
                    strCounterKey = strCounterKey.Replace("\"c, " "c)
                    strCounterKey = strCounterKey.Replace("."c, " "c)
                    strCounterKey = strCounterKey.Replace("/"c, " "c)
                End If
                ' Access Double and SQL Server Float both hold double-precision values, which
                ' matches the Double read back from the averages below.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    strColumns = strColumns & "[" & strCounterKey & "] Double,"
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    strColumns = strColumns & "[" & strCounterKey & "] Float,"
                End If
            Next
            ' Only the Access and SQL Server back ends are handled. With any other setting,
            ' strTableName stays empty and no table is created.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                strTableName = "tblPerformanceWeekly"
                If IsFromVM = True Then
                    strColumns += "[Host Name] Text(255),[VM Name] Text(255),[Instance Name] Text(255),[Week] Text(255)"
                Else
                    strColumns += "[Host Name] Text(255),[Instance Name] Text(255),[Week] Text(255)"
                End If

                CreateTableForMDB(PerformanceDB, strTableName, strColumns)
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                ' On SQL Server the table name gets the prefix from GetSQLTablesName, while Access
                ' uses the bare name inside the PerformanceDB file.
                strTableName = ADConnectionManager.GetSQLTablesName() & "tblPerformanceWeekly"
                If IsFromVM = True Then
                    strColumns += "[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Instance Name] nvarchar(255),[Week] nvarchar(255)"
                Else
                    strColumns += "[Host Name] nvarchar(255),[Instance Name] nvarchar(255),[Week] nvarchar(255)"
                End If

                CreateTableForSQL(PerformanceDB, strTableName, strColumns)
            End If

            ' Week numbers use the current culture's calendar and week rule, but Sunday is always
            ' passed as the first day of the week, so a date can land in a different week than the
            ' culture's own first day would give.
            Dim objDTFI As System.Globalization.DateTimeFormatInfo = Globalization.DateTimeFormatInfo.CurrentInfo
            Dim defaultCal As System.Globalization.Calendar
            defaultCal = objDTFI.Calendar

            Dim iCounter As Integer
            Dim WeekCounters As Integer
            ' Despite its name, intWeek counts whole days. The loop below runs from 0 to intWeek
            ' inclusive, so a start on the 1st and an end on the 7th gives 6 and seven daily
            ' passes, and a same-day range gives one pass. The same value is the progress bar
            ' maximum.
            intWeek = DateDiff(DateInterval.Day, dtStartDate, dtEndDate)
            WeekCounters = intWeek
            For Each pair As PerformanceCollection In DHostlst
                ' Cancellation stops further hosts, but AggregateByWeek is still called afterwards
                ' with whatever rows were stored.
                If mblnReportCollectionCanceled Then
                    Exit For
                End If
                ' StartDate is reset for every entry, so each host or VM walks the full range from
                ' the first day.
                StartDate = dtStartDate

                objProcessingDlg.SetMaxProgressBarValue(WeekCounters)

                If IsFromVM = True Then
                    strVMName = pair.VMName

                    strHostName = pair.HostName
                    strReportName = pair.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Weekly Report for VM " + mGlob.Quotes(strVMName) + Space(1) + "in" + Space(1) + mGlob.Quotes(strHostName) + "...")
                Else

                    strHostName = pair.HostName
                    strReportName = pair.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Weekly Report for Host " + mGlob.Quotes(strHostName) + Space(1) + "...")
                End If

                Dim strInstanceQuery As String = ""
                ' Access reads from a per-task database file located by GetDBName under the
                ' current path. On SQL Server, CollectDB is not reassigned here, and the table
                ' name is derived from both the report and the task name.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    strTable = DbTableName(strReport)
                    CollectDB = GetDBName(strReportName, "DataCollector", mGlob.CurrentPath("", True))
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    strTable = SQLTableName(strReport, strReportName)
                End If
                strInstanceList = New List(Of String)
                ' The class field blnFromVM, not the IsFromVM parameter, picks the shape of the
                ' instance query and the parameter array passed with it. The VM form filters by
                ' host and VM through two ? placeholders. The host form instead adds a counter
                ' category filter quoted inline. Dates are written as #...# literals for Access
                ' and as quoted strings for SQL Server.
                If blnFromVM = True Then
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        strInstanceQuery = "Select Distinct [Instance Name]  From " & strTable & " Where [Host Name] =? AND [VM Name]= ? AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                        strInstanceQuery = "Select Distinct [Instance Name]  From " & strTable & " Where [Host Name] =? AND [VM Name]= ? AND [Time Stamped Recorded] >=" & mGlob.Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & mGlob.Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                Else
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        strInstanceQuery = "Select Distinct [Instance Name]  From " & strTable & " Where [Host Name] =? AND [Counter Category]= " & mGlob.Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                        strInstanceQuery = "Select Distinct [Instance Name]  From " & strTable & " Where [Host Name] =? AND [Counter Category]= " & mGlob.Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                End If
                ' Fills strInstanceList with the distinct instance names recorded within the whole
                ' range for this entry.
                GetCounterInstanceFromDB(CollectDB, strInstanceQuery, strInstanceList, If(blnFromVM, {strHostName, strVMName}, {strHostName}))
                ' Adds each instance to the shared CounterInstance list unless IsInstanceExist
                ' returns True for it. Each entry carries only VMName or only HostName, depending
                ' on blnFromVM, and AggregateByWeek later receives the whole list.
                For Each strInstance In strInstanceList
                    blnIsCounterInstanceExist = IsInstanceExist(strInstance, strVMName, strHostName)
                    If Not blnIsCounterInstanceExist Then
                        If blnFromVM = True Then
                            CounterInstance.Add(New CounterInstance With {.InstanceName = strInstance, .VMName = strVMName})
                        Else
                            CounterInstance.Add(New CounterInstance With {.InstanceName = strInstance, .HostName = strHostName})
                        End If
                    End If
                Next
                For iCounter = 0 To intWeek Step 1
                    If mblnReportCollectionCanceled Then
                        Exit For
                    End If
                    ' Each day is labelled with its week-of-year number, stored as text in the
                    ' Week column, so days of the same week share a label. The number restarts
                    ' every year, so a range crossing New Year goes from 52 or 53 back to 1.
                    intWeekCount = defaultCal.GetWeekOfYear(StartDate, objDTFI.CalendarWeekRule, System.DayOfWeek.Sunday)
                    objProcessingDlg.SetProgress(iCounter, WeekCounters)
                    ' The day's bounds are built as text from the culture's short date and parsed
                    ' back, which drops the time of day from StartDate. They are then reformatted
                    ' as yyyy-MM-dd HH:mm:ss for the query text.
                    strStartDate = StartDate.ToShortDateString & " " & "00:00:00"
                    strEndDate = StartDate.ToShortDateString & " " & "23:59:59"
                    Dim withoutconvertStDate As Date = Convert.ToDateTime(strStartDate)
                    Dim withoutconvertEDate As Date = Convert.ToDateTime(strEndDate)
                    ' The next day is computed from StartDate itself, so any time of day in
                    ' dtStartDate is carried through every step, while the bounds above always
                    ' cover whole days.
                    Dim nextStDate As Date = StartDate.AddDays(1)
                    If strInstanceList.Count > 0 Then
                        For Each strInstance In strInstanceList
                            For Each strCounterKey In Counters.Keys
                                ' Two forms of the counter name are needed. strCounterKey, with
                                ' dots removed, names the column averaged in the collection table.
                                ' counterValue, with dots, backslashes and slashes turned into
                                ' spaces, matches the weekly column created above. For
                                ' "Disk.Reads/sec", the query reads [DiskReads/sec] and the
                                ' average is stored under "Disk Reads sec".
                                Dim counterValue As String = strCounterKey
                                If strCounterKey.Contains("."c) Then
                                    strCounterKey = strCounterKey.Replace(".", "")
                                End If
                                If counterValue.Contains("."c) Or counterValue.Contains("\"c) Or counterValue.Contains("/"c) Then
                                    counterValue = counterValue.Replace("."c, " "c)
                                    counterValue = counterValue.Replace("\"c, " "c)
                                    counterValue = counterValue.Replace("/"c, " "c)
                                End If
                                ' A fresh table for each query keeps rows from the previous
                                ' counter from being stored a second time.
                                dttableTemp = New DataTable()
                                If IsFromVM Then
                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                        ' Host, VM and instance bind to @P0, @P1 and @P2 in the
                                        ' order of the array given to FillChartDataFromDB. The
                                        ' counter column and the date bounds are concatenated into
                                        ' the text.
                                        strSql = "Select AVG([" & strCounterKey & "]) AS TEST From  " & strTable & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Instance Name] =@P2 AND [Time Stamped Recorded] >= #" & withoutconvertStDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & withoutconvertEDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                        strSql = "Select AVG([" & strCounterKey & "]) AS TEST From  " & strTable & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Instance Name] =@P2 AND [Time Stamped Recorded] >= " & mGlob.Quotes(withoutconvertStDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(withoutconvertEDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If
                                Else
                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                        strSql = "Select AVG([" & strCounterKey & "]) AS TEST From  " & strTable & " Where [Host Name] =@P0 AND [Instance Name] =@P1 AND [Time Stamped Recorded] >= #" & withoutconvertStDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & withoutconvertEDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                        strSql = "Select AVG([" & strCounterKey & "]) AS TEST From  " & strTable & " Where [Host Name] =@P0 AND [Instance Name] =@P1 AND [Time Stamped Recorded] >= " & mGlob.Quotes(withoutconvertStDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(withoutconvertEDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If
                                End If
                                FillChartDataFromDB(dttableTemp, strSql, HostName, If(IsFromVM, {strHostName, strVMName, strInstance}, {strHostName, strInstance}))

                                If dttableTemp.Rows.Count > 0 Then
                                    For Each ROW As DataRow In dttableTemp.Rows
                                        ' AVG over no matching rows returns NULL, which is skipped
                                        ' here, so a day without samples stores nothing for that
                                        ' counter and instance.
                                        If Not IsDBNull(ROW(0)) Then
                                            Dim cpuPercent As Double = CType(ROW(0), Double)
                                            Dim strWeek As String = intWeekCount.ToString()
                                            ' Each non-null daily average becomes one stored row
                                            ' carrying its week label, with False as the final
                                            ' argument in every call in this method.
                                            StoreWeeklyPropertiesIntoDB(strHostName, strVMName, counterValue, cpuPercent, strInstance, strWeek, PerformanceDB, strTableName, False)
                                        End If
                                    Next
                                End If
                            Next
                        Next
                    Else
                        ' When no instances were found, the same daily averages are taken over
                        ' rows whose Instance Name equals the quoted empty string, and they are
                        ' stored with an empty instance name.
                        For Each strCounterKey In Counters.Keys
                            Dim counterValue As String = strCounterKey
                            If strCounterKey.Contains("."c) Then
                                strCounterKey = strCounterKey.Replace(".", "")
                            End If
                            If counterValue.Contains("."c) Or counterValue.Contains("\"c) Or counterValue.Contains("/"c) Then
                                counterValue = counterValue.Replace("."c, " "c)
                                counterValue = counterValue.Replace("\"c, " "c)
                                counterValue = counterValue.Replace("/"c, " "c)
                            End If
                            dttableTemp = New DataTable()
                            If IsFromVM Then
                                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                    strSql = "Select AVG([" & strCounterKey & "]) AS TEST From  " & strTable & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & withoutconvertStDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & withoutconvertEDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                    strSql = "Select AVG([" & strCounterKey & "]) AS TEST From  " & strTable & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(withoutconvertStDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(withoutconvertEDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                            Else
                                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                    strSql = "Select AVG([" & strCounterKey & "]) AS TEST From  " & strTable & " Where [Host Name] =@P0 AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & withoutconvertStDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & withoutconvertEDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                    strSql = "Select AVG([" & strCounterKey & "]) AS TEST From  " & strTable & " Where [Host Name] =@P0 AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(withoutconvertStDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(withoutconvertEDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                            End If
                            ' Only the host, or the host and the VM, go as parameters here,
                            ' because the instance filter is written inline.
                            FillChartDataFromDB(dttableTemp, strSql, HostName, If(IsFromVM, {strHostName, strVMName}, {strHostName}))

                            If dttableTemp.Rows.Count > 0 Then
                                For Each ROW As DataRow In dttableTemp.Rows
                                    If Not IsDBNull(ROW(0)) Then
                                        Dim cpuPercent As Double = CType(ROW(0), Double)
                                        Dim strWeek As String = intWeekCount.ToString
                                        StoreWeeklyPropertiesIntoDB(strHostName, strVMName, counterValue, cpuPercent, "", strWeek, PerformanceDB, strTableName, False)
                                    End If
                                Next
                            End If
                        Next
                    End If

                    i = i + 1
                    StartDate = nextStDate
                Next


            Next
            ' Runs once after every host or VM has been walked, and also after a cancellation. It
            ' receives the accumulated instance list and both table names.
            AggregateByWeek(DHostlst, CounterInstance, IsFromVM, MainTableName, strTableName)
        Catch ex As Exception
            ' Any exception abandons the remaining hosts and days and skips AggregateByWeek. It is
            ' only logged, so the caller sees no error.
            mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CollectWeeklyReport")
        End Try
    End Sub

End Class
