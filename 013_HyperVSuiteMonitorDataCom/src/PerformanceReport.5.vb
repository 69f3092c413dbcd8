' Builds a month-by-month average report for a list of hosts or VMs, working against either an
' Access or a SQL Server back end. It first creates a monthly table with one numeric column per
' counter in Counters plus text key columns. For each entry in the list, it finds the distinct
' instance names recorded in the report range. It then averages every counter per instance over
' each calendar month and writes one value per counter, instance and month to the monthly table.
' Finally it hands the list, the collected CounterInstance entries and the monthly table name to
' AggregateByMonth, and logs any exception instead of rethrowing it.
Imports System
Imports System.Management
Imports System.Management.Automation.Runspaces
Imports System.Management.Automation
Imports System.Math
Imports System.ComponentModel
Imports OleDb
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Security.Cryptography


Imports Pelvera.Win.Utils

Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.Structures
Imports Hyper_V_Suite_Common.PresentationLogic


Partial Public Class PerformanceReport
    Inherits DataCollectionBase

#Region "Private Methods"

#Region " Private Variable Decelarations "

#End Region
    ''' <summary>
    ''' Collecting Month Level Report for Vm and Host
    ''' </summary>
    Private Sub CollectMonthReport(ByVal MainTableName As String, ByVal strReport As String,
                                          ByVal IsFromVM As Boolean, ByVal DHostlst As List(Of PerformanceCollection))
        Dim strDBName As String = ""
        Dim strQuery As String = ""
        Dim objReader As Object = Nothing
        Dim blMustWrite As Boolean = False
        Dim blnSelect As Boolean = False
        Dim strInstanceName As String = String.Empty
        Dim dtData As New DataTable
        Dim intIterator As Integer = 0
        Dim diffMonth As Integer
        Dim intProgress As Integer

        ' dtTime marks the start of the current month window; it begins at dtStartDate and is
        ' reset for every host or VM.
        Dim dtTime As DateTime = dtStartDate
        Dim strInstanceQuery As String = ""
        Dim strValue As String = ""
        Dim strQueryMonth As String = ""
        Dim strGetDate As String = ""
        Dim strDateFrom As String = ""
        Dim strTableColumnMonth As String = ""
        Dim slctInstance As String = String.Empty

        Dim VMNameMontly As String = String.Empty
        Dim HostNameMontly As String = String.Empty
        Dim TaskNameMontly As String = String.Empty

        Dim instancelst As List(Of String) = Nothing
        Try
            ' Builds the counter part of the monthly table's column list, one numeric column per
            ' key in Counters, each definition ending with a comma so the key columns appended
            ' below follow directly.
            For Each strcollection As String In Counters.Keys
                ' Backslash, dot and slash become spaces so each counter key becomes a usable
                ' bracketed column name; the loops below apply the same mapping to get
                ' strColumnwcoperiod, so the written column matches the one created here.
                If strcollection.Contains("\") Or strcollection.Contains(".") Or strcollection.Contains("/") Then
                    strcollection = strcollection.Replace("\", " ")
                    strcollection = strcollection.Replace(".", " ")
                    strcollection = strcollection.Replace("/", " ")
                End If
                ' Access takes Double and SQL Server takes Float for the averaged values; if the
                ' back end is neither, no column text is added.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    strTableColumnMonth &= "[" & strcollection & "] Double,"
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    strTableColumnMonth &= "[" & strcollection & "] Float,"
                End If
            Next
            'Find out Number of Months
            diffMonth = CInt(DateDiff(DateInterval.Month, dtStartDate, dtEndDate))
            ' DateDiff by month counts month boundaries crossed, not full months, so a start on
            ' the 15th of one month and an end on the 10th two months later gives 2, and the month
            ' loop below runs three times; an end before the start gives a negative value and the
            ' month loop does not run.
            intIterator = diffMonth

            ' The monthly table gets VM Name only in the VM case, and Month is stored as text; on
            ' SQL Server the name is prefixed with the value from GetSQLTablesName.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                strQueryMonth = "tblPerformanceMontly"
                If IsFromVM Then
                    strTableColumnMonth &= "[Host Name] Text(255),[VM Name] Text(255),[Instance Name] Text(255),[Month] Text(255)"
                Else
                    strTableColumnMonth &= "[Host Name] Text(255),[Instance Name] Text(255),[Month] Text(255)"
                End If
                ' The table is created once, before any host or VM is processed, and every later
                ' write in this method goes to strQueryMonth in PerformanceDB.
                CreateTableForMDB(PerformanceDB, strQueryMonth, strTableColumnMonth)
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                strQueryMonth = ADConnectionManager.GetSQLTablesName() & "tblPerformanceMontly"
                If IsFromVM Then
                    strTableColumnMonth &= "[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Instance Name] nvarchar(255),[Month] nvarchar(255)"
                Else
                    strTableColumnMonth &= "[Host Name] nvarchar(255),[Instance Name] nvarchar(255),[Month] nvarchar(255)"
                End If
                CreateTableForSQL(PerformanceDB, strQueryMonth, strTableColumnMonth)
            End If

            ' Each list entry runs its own full pass over the months, sharing the monthly table
            ' and the CounterInstance collection.
            For Each item As PerformanceCollection In DHostlst
                ' Cancellation is checked here and in the month loop; breaking out of either still
                ' falls through to AggregateByMonth below.
                If mblnReportCollectionCanceled Then Exit For

                ' Reset vars here
                dtTime = dtStartDate
                ' dtTime and the progress count must be reset here, otherwise the second entry
                ' would start from where the first one's month loop ended.
                intProgress = 0
                ' for pbar
                If IsFromVM Then
                    VMNameMontly = item.VMName
                    HostNameMontly = item.HostName
                    TaskNameMontly = item.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Monthly Report for Selected VM " & Quotes(VMNameMontly) & Space(1) &
                                                            "in" & Space(1) & Quotes(HostNameMontly) & "...")
                Else
                    HostNameMontly = (item.HostName)
                    TaskNameMontly = item.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Monthly Report for Selected Host " & Quotes(HostNameMontly) & Space(1) & "...")
                End If

                strInstanceQuery = ""
                ' Get the right DB table to collect data from
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    ' On Access the source table comes from the report name and the database file
                    ' from the entry's task name; on SQL Server the task name goes into the table
                    ' name and CollectDB is not changed.
                    strDBName = DbTableName(strReport)
                    CollectDB = CStr(GetDBName(TaskNameMontly, "DataCollector", mGlob.CurrentPath("", True)))
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    strDBName = SQLTableName(strReport, TaskNameMontly)
                End If

                ' Get Unique Instance Names
                instancelst = New List(Of String)
                ' This test uses the blnFromVM member rather than the IsFromVM argument, and the
                ' parameter array at the GetCounterInstanceFromDB call uses the same test, so the
                ' number of ? placeholders and values stay matched.
                If blnFromVM Then
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        ' The instance lookup spans the whole report range, not a single month, so
                        ' an instance seen in any month gets a row in every month where it has
                        ' data; Access needs # around date literals, SQL Server quoted strings.
                        strInstanceQuery = "Select Distinct [Instance Name]  From " & strDBName & " Where [Host Name] =?" &
                       " AND [VM Name]= ? AND [Time Stamped Recorded] >= #" & _
                       dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" &
                       dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                        strInstanceQuery = "Select Distinct [Instance Name]  From " & strDBName & " Where [Host Name] =?" &
                       " AND [VM Name]= ? AND [Time Stamped Recorded] >= " &
                       Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" &
                        Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                Else
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        ' For a host the query filters on SelectedCounterCategory, embedded as a
                        ' quoted literal, instead of a VM name, so only one ? value is bound.
                        strInstanceQuery = "Select Distinct [Instance Name]  From " & strDBName & " Where [Host Name] =?" &
                       " AND [Counter Category]= " & Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= #" & _
                       dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" &
                       dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                        strInstanceQuery = "Select Distinct [Instance Name]  From " & strDBName & " Where [Host Name] =?" &
                       " AND [Counter Category]= " & Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= " &
                       Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" &
                        Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                End If
                ' Fills instancelst with the distinct names; if none come back, the month loop
                ' uses the no-instance branch and queries rows whose Instance Name is empty.
                GetCounterInstanceFromDB(CollectDB, strInstanceQuery, instancelst, If(blnFromVM, {HostNameMontly, VMNameMontly}, {HostNameMontly}))
                For Each strinstance As String In instancelst
                    ' IsInstanceExist keeps CounterInstance free of duplicates across entries; VM
                    ' entries store the VM name and host entries store the host name.
                    If IsInstanceExist(strinstance, VMNameMontly, HostNameMontly) = False Then
                        If blnFromVM Then
                            CounterInstance.Add(New CounterInstance With {.InstanceName = strinstance, .VMName = VMNameMontly})
                        Else
                            CounterInstance.Add(New CounterInstance With {.InstanceName = strinstance, .HostName = HostNameMontly})
                        End If
                    End If
                Next

                ' The maximum is diffMonth while the loop runs diffMonth plus one times;
                ' SetProgress is called before the increment, so the last call passes diffMonth
                ' itself.
                objProcessingDlg.SetMaxProgressBarValue(intIterator)
                ' Month windows: the first runs from dtStartDate's day to the end of that month,
                ' and each later one runs from the 1st to the last day of the month, including the
                ' month of dtEndDate in full.
                For monthCounter As Integer = 0 To diffMonth
                    If mblnReportCollectionCanceled Then Exit For
                    objProcessingDlg.SetProgress(intProgress, intIterator)
                    Dim dtFromDate, dtToDate As DateTime
                    'Get start date within the month
                    dtFromDate = New DateTime(dtTime.Year, dtTime.Month, dtTime.Day)
                    'Get Last Date of month
                    dtToDate = New DateTime(dtTime.Year, dtTime.Month, DateTime.DaysInMonth(dtTime.Year, dtTime.Month))
                    ' The window bounds are built as text from the short date plus a fixed time
                    ' and parsed back, which relies on ToShortDateString and Convert.ToDateTime
                    ' using the same current culture.
                    strGetDate = dtFromDate.ToShortDateString & " 00:00:00"
                    strDateFrom = dtToDate.ToShortDateString & " 23:59:59"
                    Dim fromMonth As DateTime = Convert.ToDateTime(strGetDate)
                    Dim dtto As DateTime = Convert.ToDateTime(strDateFrom)

                    ' The day after the month's last day is the 1st of the next month, which
                    ' becomes dtTime at the end of this pass; with a start on the 15th, the first
                    ' window is the 15th to the 31st and the next starts on the 1st.
                    Dim dttoDF As DateTime = dtToDate.AddDays(1)

                    ' looop for all instances of the VM/Host and get the data for each instance
                    If instancelst.Count > 0 Then
                        ' One average query runs per instance per counter per month, so the query
                        ' count is instances times counters times months for each entry.
                        For Each strInst As String In instancelst
                            For Each strcounter As String In Counters.Keys
                                Dim strColumnwcoperiod As String
                                strColumnwcoperiod = strcounter
                                ' Two names per counter: strcounter drops dots only and names the
                                ' column in the source table, while strColumnwcoperiod swaps dots,
                                ' backslashes and slashes for spaces to match the monthly table
                                ' column created above.
                                If strcounter.Contains(".") Then
                                    strcounter = strcounter.Replace(".", "")
                                End If
                                If strColumnwcoperiod.Contains(".") Or strColumnwcoperiod.Contains("\") Or strColumnwcoperiod.Contains("/") Then
                                    strColumnwcoperiod = strColumnwcoperiod.Replace(".", " ")
                                    strColumnwcoperiod = strColumnwcoperiod.Replace("\", " ")
                                    strColumnwcoperiod = strColumnwcoperiod.Replace("/", " ")
                                End If
                                dtData = New DataTable()
                                If IsFromVM Then
                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                        ' Host, VM and instance are bound as @P0 to @P2 in the
                                        ' order of the array passed to FillChartDataFromDB, while
                                        ' the counter column, table name and dates are
                                        ' concatenated into the text.
                                        strQuery = "Select AVG([" & strcounter & "]) AS TEST From  " & strDBName &
                                                                                             " Where [Host Name] =@P0" &
                                                                                             " AND [VM Name]= @P1" &
                                                                                             " AND [Instance Name] =@P2" &
                                                                                             " AND [Time Stamped Recorded] >= #" & fromMonth.ToString("yyyy-MM-dd HH:mm:ss") &
                                          "# AND [Time Stamped Recorded] <= #" & dtto.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                        strQuery = "Select AVG([" & strcounter & "]) AS TEST From  " & strDBName &
                                                                                           " Where [Host Name] =@P0" &
                                                                                           " AND [VM Name]= @P1" &
                                                                                           " AND [Instance Name] =@P2" &
                                                                                           " AND [Time Stamped Recorded] >= " & Quotes(fromMonth.ToString("yyyy-MM-dd HH:mm:ss")) &
                                          " AND [Time Stamped Recorded] <= " & Quotes(dtto.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If

                                Else ' collecting for HOST
                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                        strQuery = "Select AVG([" & strcounter & "]) AS TEST From  " & strDBName &
                                                                                            " Where [Host Name] =@P0" &
                                                                                            " AND [Instance Name] =@P1" &
                                                                                            " AND [Time Stamped Recorded] >= #" & fromMonth.ToString("yyyy-MM-dd HH:mm:ss") &
                                         "# AND [Time Stamped Recorded] <= #" & dtto.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                        strQuery = "Select AVG([" & strcounter & "]) AS TEST From  " & strDBName &
                                                                                            " Where [Host Name] =@P0" &
                                                                                            " AND [Instance Name] =@P1" &
                                                                                            " AND [Time Stamped Recorded] >= " & Quotes(fromMonth.ToString("yyyy-MM-dd HH:mm:ss")) &
                                        " AND [Time Stamped Recorded] <= " & Quotes(dtto.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If

                                End If
                                ' get the month data into DT
                                FillChartDataFromDB(dtData, strQuery, HostName, If(IsFromVM, {HostNameMontly, VMNameMontly, strInst}, {HostNameMontly, strInst}))

                                ' AVG without GROUP BY normally yields a single row, so this inner
                                ' loop writes at most one value per counter.
                                If dtData.Rows.Count > 0 Then
                                    Dim dr As DataRow
                                    For Each dr In dtData.Rows
                                        ' AVG returns NULL when no source rows fall inside the
                                        ' window, and such months are skipped, so no value is
                                        ' written for them.
                                        If Not IsDBNull(dr.Item(0)) Then
                                            Dim dblCounterValue As Double = CDbl(dr.Item(0))
                                            ' write to DB
                                            Dim strDayOfMonth As String = DayofMonth(dtTime.Month)
                                            ' Each call writes one counter value for one host, VM,
                                            ' instance and month into the monthly table; for a
                                            ' host entry VMNameMontly keeps its initial empty
                                            ' value.
                                            StoreMontlyPropertiesIntoDB(HostNameMontly, VMNameMontly, strColumnwcoperiod, dblCounterValue, strInst, strDayOfMonth, PerformanceDB, strQueryMonth, False)
                                        End If
                                    Next
                                End If
                            Next
                        Next
                    Else
                        ' No instance names were found for this entry, so each counter is averaged
                        ' over rows whose Instance Name is an empty string.
                        For Each strcollectioncount As String In Counters.Keys
                            Dim strColumnwcoperiod As String
                            strColumnwcoperiod = strcollectioncount
                            If strcollectioncount.Contains(".") Then
                                strcollectioncount = strcollectioncount.Replace(".", "")
                            End If
                            If strColumnwcoperiod.Contains(".") Or strColumnwcoperiod.Contains("\") Or strColumnwcoperiod.Contains("/") Then
                                strColumnwcoperiod = strColumnwcoperiod.Replace(".", " ")
                                strColumnwcoperiod = strColumnwcoperiod.Replace("\", " ")
                                strColumnwcoperiod = strColumnwcoperiod.Replace("/", " ")
                            End If
                            dtData = New DataTable()
                            If IsFromVM Then
                                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                    ' Same query as the instance branch except the instance test
                                    ' is a literal empty string, so only @P0 and @P1, or @P0 alone
                                    ' for a host, are bound.
                                    strQuery = "Select AVG([" & strcollectioncount & "]) AS TEST From  " & strDBName &
                                                                                     " Where [Host Name] =@P0" &
                                                                                     " AND [VM Name]= @P1" &
                                                                                     " AND [Instance Name] =" & Quotes(String.Empty) &
                                                                                     " AND [Time Stamped Recorded] >= #" & fromMonth.ToString("yyyy-MM-dd HH:mm:ss") &
                                  "# AND [Time Stamped Recorded] <= #" & dtto.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                    strQuery = "Select AVG([" & strcollectioncount & "]) AS TEST From  " & strDBName &
                                                                                   " Where [Host Name] =@P0" &
                                                                                   " AND [VM Name]= @P1" &
                                                                                   " AND [Instance Name] =" & Quotes(String.Empty) &
                                                   " AND [Time Stamped Recorded] >= " & Quotes(fromMonth.ToString("yyyy-MM-dd HH:mm:ss")) &
                                  " AND [Time Stamped Recorded] <= " & Quotes(dtto.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                            Else ' collecting for HOST
                                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                    strQuery = "Select AVG([" & strcollectioncount & "]) AS TEST From  " & strDBName &
                                                                                    " Where [Host Name] =@P0" &
                                                                                    " AND [Instance Name] =" & Quotes(String.Empty) &
                                                                                    " AND [Time Stamped Recorded] >= #" & fromMonth.ToString("yyyy-MM-dd HH:mm:ss") &
                                    "# AND [Time Stamped Recorded] <= #" & dtto.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                    strQuery = "Select AVG([" & strcollectioncount & "]) AS TEST From  " & strDBName &
                                                                                    " Where [Host Name] =@P0" &
                                                                                    " AND [Instance Name] =" & Quotes(String.Empty) &
                                                                                    " AND [Time Stamped Recorded] >= " & Quotes(fromMonth.ToString("yyyy-MM-dd HH:mm:ss")) &
                                  " AND [Time Stamped Recorded] <= " & Quotes(dtto.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If

                            End If
                            ' get the month data into DT
                            FillChartDataFromDB(dtData, strQuery, HostName, If(IsFromVM, {HostNameMontly, VMNameMontly}, {HostNameMontly}))

                            ' A NULL average, meaning no matching rows in the window, is skipped
                            ' here just as in the instance branch.
                            If dtData.Rows.Count > 0 Then
                                Dim dr As DataRow
                                For Each dr In dtData.Rows
                                    If Not IsDBNull(dr.Item(0)) Then
                                        Dim dblCounterValue As Double = CDbl(dr.Item(0))
                                        ' write to DB
                                        Dim strDayOfMonth As String = DayofMonth(dtTime.Month)
                                        ' The empty string is stored as the instance name so these
                                        ' rows can be told apart from named instances.
                                        StoreMontlyPropertiesIntoDB(HostNameMontly, VMNameMontly, strColumnwcoperiod, dblCounterValue, String.Empty, strDayOfMonth, PerformanceDB, strQueryMonth, False)
                                    End If
                                Next
                            End If
                        Next

                    End If
                    ' Moving dtTime to the 1st of the next month is what makes every window after
                    ' the first start on day 1.
                    dtTime = dttoDF
                    ' Counts finished months for the progress bar; it is reset to zero for each
                    ' entry.
                    intProgress += 1
                Next
            Next

            ' Runs once after every entry and month is written, including after a cancel, and
            ' reads the monthly table strQueryMonth together with the CounterInstance entries
            ' collected above.
            AggregateByMonth(DHostlst, CounterInstance, IsFromVM, MainTableName, strQueryMonth)
        Catch ex As Exception
            ' Any failure stops the whole collection, skips AggregateByMonth, and is only logged
            ' under this method's name, so callers get no exception.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CollectMonthReport")
        End Try
    End Sub

#End Region
End Class
