' Collects counter readings for a VM summary report and saves them as one flat table. For each
' host or VM entry in the supplied list, it picks the task's table, reads the hard disk names
' recorded between dtStartDate and dtEndDate, and then reads every counter in Counters for each
' disk. When no disk is found, it reads them for the whole entry instead. Readings are merged into
' perfDt so that the Nth reading of each counter lands on the Nth row for that disk. The finished
' table is written out through FillVMSummaryDataTableinDB. The choice between Access and SQL
' Server comes from ADConnectionManager.BackEndDatabase and shapes both the table lookup and the
' date literals.
Imports System.Data.SqlClient
Imports System.Management
Imports System.Management.Automation
Imports Hyper_V_Suite_Common


Partial Public Class PerformanceReport
    Inherits DataCollectionBase

#Region "Summary Reports"


#Region "vmSummary Reports"
    ''' <summary>
    ''' The report's output is the set of rows saved to MainTableName in PerformanceDB. The returned
    ''' object is whatever the Valuelist field holds, because this method does not assign it.
    ''' </summary>
    Private Function SummarizeVMSummaryReport(ByVal strReport As String, ByVal strCounter As String, ByVal strInstance As String, ByVal IsFromVM As Boolean, ByVal MainTableName As String, ByVal DHostlst As List(Of PerformanceCollection)) As Object
        Dim sqlstr As String = ""
        Dim SQLCname As Object = Nothing
        Dim SQlVname As Object = Nothing
        Dim FirstTime As Boolean = False
        Dim IsdisplayHost As Boolean = False
        Dim InstanceType As String = String.Empty

        Dim dtCounterData As New DataTable
        Dim index As Integer = 0
        Dim firstRow As Integer = 0
        Dim recCount As Integer

        ' valtstampNewFrom is reset to dtStartDate for each entry and never moved, so every
        ' counter query covers the full report range.
        Dim valtstampNewFrom As DateTime = dtStartDate
        Dim valtstampNewEnd As DateTime = dtEndDate

        Dim tblVMSummary As String = ""
        Dim tblFromVM As String = ""
        Dim cHd As String = ""
        Dim recno As Integer = 0
        Dim BeanBool As Boolean = False
        Dim perfDt As New DataTable

        Dim destHost As String = String.Empty
        Dim destVM As String = String.Empty
        Dim destTask As String = String.Empty

        Try
            ' Rows.Add below fills columns by position, so these fixed columns must be created
            ' first and in this order. Each counter value is then set in its own column by name.
            If Not perfDt.Columns.Contains("Host Name") Then
                perfDt.Columns.Add("Host Name", GetType(String))
            End If
            ' Only VM reports get the VM Name column, so host reports have one fewer positional
            ' column. The Rows.Add calls below branch on IsFromVM to match this.
            If IsFromVM Then
                If Not perfDt.Columns.Contains("VM Name") Then
                    perfDt.Columns.Add("VM Name", GetType(String))
                End If
            End If

            If Not perfDt.Columns.Contains("Hard Disk Name") Then
                perfDt.Columns.Add("Hard Disk Name", GetType(String))
            End If
            ' This column receives the timestamp text of the reading that created the row, stored
            ' as a string.
            If Not perfDt.Columns.Contains("Summarize(Raw Data)") Then
                perfDt.Columns.Add("Summarize(Raw Data)", GetType(String))
            End If

            For Each hList As PerformanceCollection In DHostlst
                Dim strHardDiskQuery As String = ""
                valtstampNewFrom = dtStartDate
                Dim sourceHost As String = String.Empty
                Dim sourceVM As String = String.Empty
                Dim sourceTask As String = String.Empty
                ' Host reports leave sourceVM empty, but it is still passed as the VM value to the
                ' disk and counter lookups below.
                If IsFromVM Then
                    sourceVM = hList.VMName
                    sourceHost = hList.HostName
                    sourceTask = hList.TaskName
                Else
                    sourceHost = hList.HostName
                    sourceTask = hList.TaskName
                End If

                ' In Access mode the table name depends only on the report, and the database file
                ' is chosen per task into CollectDB. In SQL Server mode the task is part of the
                ' table name and CollectDB is left as it was.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    tblVMSummary = DbTableName(strReport)
                    CollectDB = GetDBName(sourceTask, "DataCollector", mGlob.CurrentPath("", True))
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    tblVMSummary = SQLTableName(strReport, sourceTask)
                End If

                Dim alHardDisk As New List(Of String)

                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    ' Both bounds are inclusive. Access takes the dates as #...# literals, while
                    ' SQL Server takes them wrapped by mGlob.Quotes.
                    strHardDiskQuery = "Select Distinct [Hard Disk Name]  From " & tblVMSummary & " Where [Host Name] =? AND [VM Name]= ? AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    strHardDiskQuery = "Select Distinct [Hard Disk Name]  From " & tblVMSummary & " Where [Host Name] =? AND [VM Name]= ? AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                End If

                ' Host and VM are passed separately so the helper can supply them for the two ?
                ' placeholders.
                GetHardDiskNameFromDB(CollectDB, strHardDiskQuery, alHardDisk, sourceHost, sourceVM)

                For Each hostI As String In alHardDisk
                    ' The existence check looks at disk, VM and host, but the stored entry records
                    ' only the disk name and VM name.
                    If Not IsInstanceExist(hostI, sourceVM, sourceHost) Then
                        CounterInstance.Add(New CounterInstance With {.InstanceName = hostI, .VMName = sourceVM})
                    End If
                Next

                ' With no disk names in range, the Else branch reads each counter for the whole
                ' entry and leaves the disk name empty.
                If alHardDisk.Count > 0 Then
                    For Each strHardDiskName As String In alHardDisk
                        ' index counts the rows this disk has added. A later counter whose
                        ' recno is at most index writes into an existing row instead of adding
                        ' one. For example, if the first counter gives 3 values, index becomes
                        ' 3. The next counter's values 1 to 3 then fill this disk's rows 0 to 2, and a
                        ' fourth value adds a new row.
                        index = 0
                        firstRow = perfDt.Rows.Count
                        FirstTime = False
                        ' The order of Counters.Keys fixes the order of the counter columns, and
                        ' the first counter that returns data creates this disk's rows.
                        For Each sCounter As String In Counters.Keys
                            Dim sCounterformatted As String = sCounter

                            ' The query name changes only dots, while the column name also turns
                            ' backslashes and slashes into spaces. For example, "Disk Reads/sec"
                            ' is queried unchanged but stored in column "Disk Reads sec". Keys
                            ' that differ only in these characters share one column.
                            If sCounter.Contains(".") Then 'Sets up Counter Name for Query
                                sCounter = sCounter.Replace(".", " ")
                            End If

                            If (sCounterformatted.Contains(".")) Or (sCounterformatted.Contains("\")) Or (sCounterformatted.Contains("/")) Then
                                sCounterformatted = sCounterformatted.Replace("\", " ")
                                sCounterformatted = sCounterformatted.Replace(".", " ")
                                sCounterformatted = sCounterformatted.Replace("/", " ")
                            End If
                            ' The check matters because this loop repeats for every disk and every
                            ' entry, and a column is created only the first time its counter is
                            ' seen.
                            If Not perfDt.Columns.Contains(sCounterformatted) Then
                                perfDt.Columns.Add(sCounterformatted, GetType(Double))
                            End If
                            dtCounterData = New DataTable

                            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                sqlstr = "Select Distinct [" & sCounter & "],[Time Stamped Recorded]  From  " & tblVMSummary & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Hard Disk Name] =@P2 AND [Time Stamped Recorded] >= #" & valtstampNewFrom.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & valtstampNewEnd.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                sqlstr = "Select Distinct [" & sCounter & "],[Time Stamped Recorded]  From  " & tblVMSummary & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Hard Disk Name] =@P2 AND [Time Stamped Recorded] >= " & mGlob.Quotes(valtstampNewFrom.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(valtstampNewEnd.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                            End If

                            ' Host is passed twice, followed by VM and disk, for the @P parameters
                            ' in the query.
                            FillChartDataFromDB(dtCounterData, sqlstr, sourceHost, sourceHost, sourceVM, strHardDiskName)
                            If dtCounterData.Rows.Count > 0 Then
                                recno = 0
                                For Each drow As DataRow In dtCounterData.Rows
                                    ' A null is skipped without advancing recno, so later values
                                    ' move up a row. With values 5, null, 7, the 7 lands on the
                                    ' disk's second row beside the other counters' second
                                    ' readings. Rows are matched by position, never by timestamp.
                                    If Not IsDBNull(drow.Item(0)) Then
                                        recno += 1
                                        recCount += 1
                                        If Not FirstTime Then
                                            FirstTime = True
                                        End If

                                        ' A value that CDbl cannot convert throws here, and the
                                        ' Catch below then skips the save for the whole report.
                                        Dim dbval As Double = CDbl(drow.Item(0))
                                        Dim dbvaltstamp As String = CStr(drow.Item(1))
                                        Dim vtstamp As String = valtstampNewFrom.ToShortDateString & "(" & dbvaltstamp & ")"

                                        If recno <= index Then
                                            perfDt.Rows(firstRow + recno - 1)(sCounterformatted) = CDbl(dbval)
                                        Else
                                            If IsFromVM Then
                                                ' The new row carries this counter's timestamp.
                                                ' Later counters fill their cells in it without
                                                ' comparing timestamps.
                                                perfDt.Rows.Add(sourceHost, sourceVM, strHardDiskName, dbvaltstamp).Item(sCounterformatted) = CDbl(dbval)
                                            Else
                                                perfDt.Rows.Add(sourceHost, strHardDiskName, dbvaltstamp).Item(sCounterformatted) = CDbl(dbval)
                                            End If
                                            index += 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    Next
                Else
                    ' This uses the same row-merging as the disk branch, with one block of rows
                    ' per entry. These queries have no Distinct, so repeated readings are kept as
                    ' separate rows.
                    index = 0
                    firstRow = perfDt.Rows.Count
                    For Each sCounter As String In Counters.Keys
                        Dim sCounterformatted As String = sCounter

                        If sCounter.Contains(".") Then 'Sets up Counter Name for Query
                            sCounter = sCounter.Replace(".", " ")
                        End If

                        If (sCounterformatted.Contains(".")) Or (sCounterformatted.Contains("\")) Or (sCounterformatted.Contains("/")) Then
                            sCounterformatted = sCounterformatted.Replace("\", " ")
                            sCounterformatted = sCounterformatted.Replace(".", " ")
                            sCounterformatted = sCounterformatted.Replace("/", " ")
                        End If
                        If Not perfDt.Columns.Contains(sCounterformatted) Then
                            perfDt.Columns.Add(sCounterformatted, GetType(Double))
                        End If
                        dtCounterData = New DataTable
                        If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                            sqlstr = "Select [" & sCounter & "],[Time Stamped Recorded]  From  " & tblVMSummary & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Time Stamped Recorded] >= #" & valtstampNewFrom.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & valtstampNewEnd.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                        ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                            sqlstr = "Select [" & sCounter & "],[Time Stamped Recorded]  From  " & tblVMSummary & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Time Stamped Recorded] >= " & mGlob.Quotes(valtstampNewFrom.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(valtstampNewEnd.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                        End If

                        ' No disk argument is passed, matching a query that uses only @P0 and @P1.
                        FillChartDataFromDB(dtCounterData, sqlstr, sourceHost, sourceHost, sourceVM)
                        If dtCounterData.Rows.Count > 0 Then
                            recno = 0
                            For Each drow As DataRow In dtCounterData.Rows
                                If Not IsDBNull(drow.Item(0)) Then
                                    recno += 1
                                    recCount += 1
                                    If Not FirstTime Then
                                        FirstTime = True
                                    End If

                                    Dim dbval As Double = CDbl(drow.Item(0))
                                    Dim dbvaltstamp As String = CStr(drow.Item(1))
                                    Dim vtstamp As String = valtstampNewFrom.ToShortDateString & "(" & dbvaltstamp & ")"

                                    If recno <= index Then
                                        perfDt.Rows(firstRow + recno - 1)(sCounterformatted) = CDbl(dbval)
                                    Else
                                        If IsFromVM Then
                                            perfDt.Rows.Add(sourceHost, sourceVM, "", dbvaltstamp).Item(sCounterformatted) = CDbl(dbval)
                                        Else
                                            perfDt.Rows.Add(sourceHost, "", dbvaltstamp).Item(sCounterformatted) = CDbl(dbval)
                                        End If
                                        index += 1
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            Next

            ' The table is saved once, after every entry has been read, so an exception at any
            ' earlier step leaves nothing saved.
            FillVMSummaryDataTableinDB(perfDt, PerformanceDB, MainTableName)
        Catch ex As Exception
            ' Failures are only logged, and the method still returns normally.
            mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "SummarizeVMSummaryReport")
        End Try
        Return Valuelist
    End Function
#End Region

#End Region
End Class
