' Builds a monthly summary of performance counters for a list of hosts or VMs over the dtStartDate
' to dtEndDate range. CollectVMSummaryMonthReport first creates a tblPerformanceMontly table with
' one numeric column per counter plus host, VM, disk and month columns. For each list entry it
' then averages every counter per calendar month from that entry's collected data table and stores
' each non-null average through StoreMontlyPropertiesIntoDB. Disk names found in the source data
' are recorded in CounterInstance, and after the last entry the monthly rows and instances go to
' AggregateVMSummaryByMonth. Every query branches on whether the back end is Access or SQL Server.
Imports System.Management.Automation
Imports Hyper_V_Suite_Common
Imports Pelvera.Windows.Application
Imports OleDb
Imports System.Deployment.Application
Imports Microsoft.Win32

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

#Region "Variable"

#End Region

#Region "Function"

    ''' <summary>
    ''' MainTableName is only passed on to AggregateVMSummaryByMonth, strReport selects the source
    ''' table, and IsFromVM decides whether each entry's VM name is used as a filter. Any exception
    ''' ends the whole collection and is only logged.
    ''' </summary>
    Private Sub CollectVMSummaryMonthReport(MainTableName As String, strReport As String, IsFromVM As Boolean, DHostlst As List(Of PerformanceCollection))

        Dim SelectTablename As String = ""
        Dim SelectBackendTablename As String = ""

        Dim TopCommand As PowerShell = Nothing
        Dim WBodyCommand As PowerShell = Nothing
        Dim outputCollection As PSObject = Nothing
        Dim strCounterPath As String = Nothing
        Dim StripCounterPath As String = Nothing
        Dim Housecounter As String = Nothing
        Dim strColumnDefs As String = Nothing

        Dim Strlogcounter As String = Nothing
        Dim DtCheck As Boolean = False
        Dim blnHouse As Boolean = False

        Dim CTime As String = String.Empty

        Dim dtTable As New DataTable 'Get table to fill chart series
        Dim INtDate As Integer = 0

        Dim FromYYYY As String

        Dim dtStartPopulate As DateTime = dtStartDate
        Dim strSql As String = ""
        Dim StartDate As String = ""
        Dim EndDate As String = ""

        Dim tempSDate As String = ""
        Dim tempEDate As String = ""
        Dim realDateVal As String = String.Empty
        Dim realTempDateVal As String = String.Empty
        Dim realMonVal As String = String.Empty

        Dim tempHardDiskName As List(Of String) = Nothing
        Try
            ' Column names come from counter keys with backslash, dot and slash turned into
            ' spaces, so "Disk\Read.Bytes" becomes the column "Disk Read Bytes". The same mapping
            ' is repeated later in tempHn so that stored values land in these columns. Each
            ' definition ends in a comma because the fixed columns are appended after the loop.
            For Each hName As String In Counters.Keys
                If hName.Contains("\") Or hName.Contains(".") Or hName.Contains("/") Then
                    hName = hName.Replace("\", " ")
                    hName = hName.Replace(".", " ")
                    hName = hName.Replace("/", " ")
                End If
                ' Counter columns are Double on Access and Float on SQL Server.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    strColumnDefs = strColumnDefs & "[" & hName & "] Double,"
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    strColumnDefs = strColumnDefs & "[" & hName & "] Float,"
                End If
            Next

            'Calculate noof months
            INtDate = DateDiff(DateInterval.Month, dtStartDate, dtEndDate)

            ' DateDiff counts month boundaries crossed, not whole months. From 15 Mar to 10 May it
            ' gives 2, and the month loop below runs from 0 to 2, covering March, April and May.
            ' The same count is used as the progress bar maximum.
            Dim ProcessValue As Integer = INtDate

            ' On SQL Server the target name is prefixed with the configured table-name prefix,
            ' while on Access the bare name is used.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                StripCounterPath = "tblPerformanceMontly"

                strColumnDefs = strColumnDefs & "[Host Name] Text(255),[VM Name] Text(255),[Hard Disk Name] Text(255),[Month] Text(255)"
                CreateTableForMDB(PerformanceDB, StripCounterPath, strColumnDefs)
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                StripCounterPath = ADConnectionManager.GetSQLTablesName & "tblPerformanceMontly"

                strColumnDefs = strColumnDefs & "[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Hard Disk Name] nvarchar(255),[Month] nvarchar(255)"
                CreateTableForSQL(PerformanceDB, StripCounterPath, strColumnDefs)
            End If
            'Populate data from each host
            For Each o As PerformanceCollection In DHostlst
                ' Cancellation is checked only here and at the start of each month, so a month
                ' already in progress finishes its queries first.
                If mblnReportCollectionCanceled Then Exit For
                ' Each entry restarts at the report start date because the month loop advances
                ' dtStartPopulate.
                dtStartPopulate = dtStartDate
                Dim CProgress As Integer = 0
                Dim tmpVMName As String = String.Empty
                Dim tmpHostname As String = String.Empty
                Dim tmpTaskname As String = String.Empty
                ' For a host entry tmpVMName stays empty, so the later queries filter on an empty
                ' VM Name.
                If IsFromVM Then
                    tmpVMName = o.VMName
                    tmpHostname = o.HostName
                    tmpTaskname = o.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Monthly summarize report for Selected VM " & mGlob.Quotes(tmpVMName) & Space(1) & "in" & Space(1) & mGlob.Quotes(tmpHostname) & "...")
                Else
                    tmpHostname = o.HostName
                    tmpTaskname = o.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Monthly summarize report for Selected Host " & mGlob.Quotes(tmpHostname) & Space(1) & "...")

                End If
                Dim ConStr As String = ""
                ' Only the Access branch resolves CollectDB from the task name. On SQL Server the
                ' source table name is built from the report and task name, and CollectDB keeps
                ' its current value.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    SelectTablename = DbTableName(strReport)
                    CollectDB = GetDBName(tmpTaskname, "DataCollector", mGlob.CurrentPath("", True))
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    SelectTablename = SQLTableName(strReport, tmpTaskname)
                End If
                tempHardDiskName = New List(Of String)
                '-----------------Get Hard Disk Name---------------------
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    ' Access needs # around date literals while SQL Server takes quoted strings;
                    ' both use the yyyy-MM-dd HH:mm:ss pattern. The host and VM names fill the ?
                    ' placeholders through GetHardDiskNameFromDB.
                    ConStr = "Select Distinct [Hard Disk Name]  From " & SelectTablename & " Where [Host Name] =? AND [VM Name]= ? AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    ConStr = "Select Distinct [Hard Disk Name]  From " & SelectTablename & " Where [Host Name] =? AND [VM Name]= ? AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & mGlob.Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                End If
                ' Fills tempHardDiskName with the distinct disk names recorded for this host and
                ' VM within the full report range.
                GetHardDiskNameFromDB(CollectDB, ConStr, tempHardDiskName, tmpHostname, tmpVMName)
                For Each hdname As String In tempHardDiskName
                    ' A disk is added only when IsInstanceExist finds no match for the disk, VM
                    ' and host. The new instance carries either the VM name or the host name,
                    ' depending on blnFromVM.
                    If Not IsInstanceExist(hdname, tmpVMName, tmpHostname) Then
                        If blnFromVM Then
                            CounterInstance.Add(New CounterInstance With {.InstanceName = hdname, .VMName = tmpVMName})
                        Else
                            CounterInstance.Add(New CounterInstance With {.InstanceName = hdname, .HostName = tmpHostname})
                        End If
                    End If
                Next hdname

                ' This is set again for each entry, and CProgress restarts at 0, so the bar
                ' restarts for every host or VM.
                objProcessingDlg.SetMaxProgressBarValue(ProcessValue)
                'Populates values
                For i As Integer = 0 To INtDate
                    If mblnReportCollectionCanceled Then Exit For
                    objProcessingDlg.SetProgress(CProgress, ProcessValue)

                    ' The first month starts on the day of dtStartDate, and later months start on
                    ' day 1 because dtStartlog moves to the day after the month end. With a start
                    ' of 15 Mar the windows are 15–31 Mar, then 1–30 Apr, and so on; each window
                    ' ends on the last day of its month.
                    Dim tempStartDate As Date = New Date(dtStartPopulate.Year, dtStartPopulate.Month, dtStartPopulate.Day)
                    Dim tempEndDate As Date = New Date(dtStartPopulate.Year, dtStartPopulate.Month, Date.DaysInMonth(dtStartPopulate.Year, dtStartPopulate.Month))
                    ' Round-tripping through the short date text and Date.Parse yields the
                    ' midnight and 23:59:59 bounds used in the queries. This relies on the current
                    ' culture parsing its own short date format.
                    realDateVal = tempStartDate.ToShortDateString & " 00:00:00"
                    realMonVal = tempEndDate.ToShortDateString & " 23:59:59"
                    Dim sDate As Date = Date.Parse(realDateVal)
                    Dim eDate As Date = Date.Parse(realMonVal)
                    Dim dtStartlog As DateTime = tempEndDate.AddDays(1)

                    ' When disks exist, averages are taken per disk and Continue For skips the
                    ' host-level query below. For that reason the month advance and the progress
                    ' increment are repeated inside this branch.
                    If tempHardDiskName.Count > 0 Then
                        For Each strHardDisk As String In tempHardDiskName
                            For Each hName As String In Counters.Keys
                                Dim tempHn As String = hName
                                ' Two forms of the counter name are kept. hName, with dots
                                ' removed, is the source column in the AVG query, while tempHn,
                                ' with dots, backslashes and slashes turned into spaces, matches
                                ' the target column created above.
                                If hName.Contains(".") Then
                                    hName = hName.Replace(".", "")
                                End If
                                If tempHn.Contains(".") Or tempHn.Contains("\") Or tempHn.Contains("/") Then
                                    tempHn = tempHn.Replace(".", " ")
                                    tempHn = tempHn.Replace("\", " ")
                                    tempHn = tempHn.Replace("/", " ")
                                End If
                                dtTable = New DataTable
                                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                    strSql = "Select AVG([" & hName & "]) AS TEST From  " & SelectTablename & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Hard Disk Name] =@P2 AND [Time Stamped Recorded] >= #" & sDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & eDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                    strSql = "Select AVG([" & hName & "]) AS TEST From  " & SelectTablename & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Hard Disk Name] =@P2 AND [Time Stamped Recorded] >= " & mGlob.Quotes(sDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(eDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                                ' HostName and the host, VM and disk values are handed to
                                ' FillChartDataFromDB along with the @P0–@P2 placeholders. The AVG
                                ' query yields a single row.
                                FillChartDataFromDB(dtTable, strSql, HostName, tmpHostname, tmpVMName, strHardDisk)
                                If dtTable.Rows.Count > 0 Then
                                    For Each row As DataRow In dtTable.Rows
                                        ' AVG returns NULL when no rows fall within the month, so
                                        ' nothing is stored for that counter and month.
                                        If Not IsDBNull((row(0))) Then
                                            Dim dbVal As Double = CDbl(row(0))
                                            ' The month label comes from DayofMonth given only the
                                            ' month number, not the year.
                                            Dim ProdDate As String = DayofMonth(dtStartPopulate.Month)
                                            StoreMontlyPropertiesIntoDB(tmpHostname, tmpVMName, tempHn, dbVal, strHardDisk, ProdDate, PerformanceDB, StripCounterPath, True)
                                        End If
                                    Next
                                End If
                            Next
                        Next
                        ' Moves to the first day of the next month; without this the same month
                        ' would be queried again.
                        dtStartPopulate = dtStartlog
                        CProgress = CProgress + 1
                        Continue For
                    End If

                    For Each hName As String In Counters.Keys
                        Dim tempHn As String = hName
                        If hName.Contains(".") Then
                            hName = hName.Replace(".", "")
                        End If
                        If tempHn.Contains(".") Or tempHn.Contains("\") Or tempHn.Contains("/") Then
                            tempHn = tempHn.Replace(".", " ")
                            tempHn = tempHn.Replace("\", " ")
                            tempHn = tempHn.Replace("/", " ")
                        End If
                        dtTable = New DataTable
                        If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                            strSql = "Select AVG([" & hName & "]) AS TEST From  " & SelectTablename & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Time Stamped Recorded] >= #" & sDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & eDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                        ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                            strSql = "Select AVG([" & hName & "]) AS TEST From  " & SelectTablename & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Time Stamped Recorded] >= " & mGlob.Quotes(sDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(eDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                        End If
                        ' Without disk names the average covers all rows for the host and VM, and
                        ' it is stored with an empty disk name.
                        FillChartDataFromDB(dtTable, strSql, HostName, tmpHostname, tmpVMName)
                        If dtTable.Rows.Count > 0 Then
                            For Each row As DataRow In dtTable.Rows
                                If Not IsDBNull((row(0))) Then
                                    Dim dbVal As Double = CDbl(row(0))
                                    Dim ProdDate As String = DayofMonth(dtStartPopulate.Month)
                                    StoreMontlyPropertiesIntoDB(tmpHostname, tmpVMName, tempHn, dbVal, "", ProdDate, PerformanceDB, StripCounterPath, True)
                                End If
                            Next
                        End If
                    Next
                    ' Same advance as in the disk branch: the next month's first day and one
                    ' progress step.
                    dtStartPopulate = dtStartlog
                    CProgress = CProgress + 1
                Next 'Loop ends here for dates

            Next ' Host and Vms ends here
            ' Runs after the entry loop ends, including when it was left early by cancellation.
            AggregateVMSummaryByMonth(DHostlst, CounterInstance, IsFromVM, MainTableName, StripCounterPath)

        Catch ex As Exception
            ' Err.Number comes from the VB Err object, separately from the caught exception.
            mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CollectVMSummaryMonthReport")
        End Try
    End Sub

#End Region

End Class
