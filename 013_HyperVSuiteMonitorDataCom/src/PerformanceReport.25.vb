' Builds a half-hourly summary table of disk performance counters for hosts or virtual machines,
' then hands it to FillVMSummaryDataTableinDB for storage. For each host or VM entry it finds the
' distinct hard disk names recorded in the report range and registers any new ones in
' CounterInstance. It then walks the range in 30-minute slots, averaging every counter in Counters
' per disk, or per host or VM when no disk names are found. The function relies on shared state
' that must be set before the call: dtStartDate, dtEndDate, Counters, Valuelist, objProcessingDlg
' and, for Access, CollectDB.
Imports Hyper_V_Suite_Common
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Management
Imports System.Management.Automation
Imports Pelvera.Windows.Application

''' <summary>
''' This class responsible doing the logic part of Performance Reports
''' </summary>
''' <remarks></remarks>
Partial Public Class PerformanceReport
    Inherits DataCollectionBase

#Region "Global variables"

#End Region

#Region "Private Methods"


    ''' <summary>
    ''' Aggregate the VM Summary performance with every half hour of the day
    ''' </summary>
    ''' <param name="strReport"></param>
    ''' <param name="strCounter"></param>
    ''' <param name="strInstance"></param>
    ''' <param name="IsFromVM"></param>
    ''' <param name="MainTableName"></param>
    ''' <param name="DHostlst"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AggregateVMSummaryByhalfanHour(ByVal strReport As String, ByVal strCounter As String, ByVal strInstance As String, ByVal IsFromVM As Boolean, ByVal MainTableName As String, ByVal DHostlst As List(Of PerformanceCollection))
        Dim strTableName As String = ""
        Dim strQuery As String = ""
        Dim dtchartdata As New DataTable
        Dim dReader As Object = Nothing
        Dim dbReader As Object = Nothing
        Dim dbPath As String = String.Empty
        Dim NextDay As New DateTime
        Dim intTotalRows As Integer = 0
        Dim strstartdate As DateTime = dtStartDate
        Dim strQueryshortdate As String = ""
        Dim strQueryformateddate As String = ""
        Dim dtTargetTable As New DataTable
        Dim intRowIndex As Integer = 0
        Dim intInsertValueHavingIndex As Integer = 0
        Dim boolIsValueexist As Boolean
        Dim strQueryEndtimeshortdate As String = ""
        Dim strQueryHostInstanceCount As String = String.Empty
        Dim strHostName As String = ""
        Dim strVMName As String = ""
        Dim strTaskName As String = ""
        Dim lsInstanceList As New List(Of String)
        Try
            ' The fixed columns are added in this order (Host Name, optional VM Name, Hard Disk
            ' Name, Summarize) because later Rows.Add calls fill columns by position, with the
            ' first counter column coming right after them.
            If dtTargetTable.Columns.Contains("Host Name") = False Then
                dtTargetTable.Columns.Add("Host Name", GetType(String))

            End If
            If IsFromVM = True AndAlso dtTargetTable.Columns.Contains("VM Name") = False Then
                dtTargetTable.Columns.Add("VM Name", GetType(String))

            End If
            If dtTargetTable.Columns.Contains("Hard Disk Name") = False Then
                dtTargetTable.Columns.Add("Hard Disk Name", GetType(String))

            End If
            If dtTargetTable.Columns.Contains("Summarize(Every Half Hourly)") = False Then
                dtTargetTable.Columns.Add("Summarize(Every Half Hourly)", GetType(String))

            End If
            ' DateDiff with an hour interval counts hour boundaries crossed, and doubling it gives
            ' the number of half-hour slots. For example, 08:00 to 10:00 gives 2 hours and 4
            ' slots: 08:00-08:30, 08:30-09:00, 09:00-09:30 and 09:30-10:00.
            intTotalRows = DateDiff(DateInterval.Hour, dtStartDate, dtEndDate)
            Dim intTotalRowscount As Integer = intTotalRows * 2
            For Each DHost As PerformanceCollection In DHostlst
                strQueryHostInstanceCount = ""
                ' The slot cursor and the progress count restart for each host or VM, but
                ' intRowIndex and intInsertValueHavingIndex carry on across entries, since every
                ' entry writes into the same dtTargetTable.
                strstartdate = dtStartDate
                Dim intProgressIndex As Integer = 0
                If IsFromVM = True Then
                    strVMName = DHost.VMName
                    strHostName = DHost.HostName
                    strTaskName = DHost.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Every Half hour of the day summarize report for VM " & mGlob.Quotes(strVMName) & Space(1) & "in" & Space(1) & mGlob.Quotes(strHostName) & "...")
                Else
                    strHostName = DHost.HostName
                    strTaskName = DHost.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Every Half hour of the day summarize report for Host " & mGlob.Quotes(strHostName) & Space(1) & "...")
                End If

                'Define Database name
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    ' The source table name depends on the back end. Access reads a per-task
                    ' database file located through GetDBName, while SQL Server maps the report
                    ' and task to a table name.
                    strTableName = DbTableName(strReport)
                    CollectDB = GetDBName(strTaskName, "DataCollector", mGlob.CurrentPath("", True))
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    strTableName = SQLTableName(strReport, strTaskName)
                End If
                lsInstanceList = New List(Of String)
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    ' Access needs date literals wrapped in # marks, while SQL Server takes quoted
                    ' strings. Both filter on the whole report range and bind host, and VM when
                    ' relevant, as positional ? parameters.
                    strQueryHostInstanceCount = "Select Distinct [Hard Disk Name]  From " & strTableName & " Where [Host Name] =?" & If(IsFromVM, " AND [VM Name]= ?", "") & " AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    strQueryHostInstanceCount = "Select Distinct [Hard Disk Name]  From " & strTableName & " Where [Host Name] =?" & If(IsFromVM, " AND [VM Name]= ?", "") & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & mGlob.Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                End If
                ' Fills lsInstanceList with the distinct disk names. The parameter array has to
                ' match the placeholders, so it has two values for a VM and one for a host.
                GetHardDiskNameFromDB(CollectDB, strQueryHostInstanceCount, lsInstanceList, If(IsFromVM, {strHostName, strVMName}, {strHostName}))
                For Each InstanceName As String In lsInstanceList
                    ' Each disk name is registered once in CounterInstance. The field blnFromVM,
                    ' not the IsFromVM argument, decides whether the entry is tagged with the VM
                    ' or the host name.
                    If Not IsInstanceExist(InstanceName, strVMName, strHostName) Then
                        If blnFromVM = True Then
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance() With {.InstanceName = InstanceName, .VMName = strVMName})
                        Else
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance() With {.InstanceName = InstanceName, .HostName = strHostName})
                        End If
                    End If
                Next
                'progress bar
                objProcessingDlg.SetMaxProgressBarValue(intTotalRowscount)

                ' Each pass handles one slot, from strstartdate to NextDay. Both ends of the time
                ' filter are inclusive, so a sample stamped exactly on a slot boundary counts
                ' toward both neighbouring slots.
                For i As Integer = 1 To intTotalRows * 2
                    'Progress bar 
                    objProcessingDlg.SetProgress(intProgressIndex, intTotalRowscount)
                    ' ToShortTimeString and ToShortDateString follow the current culture. The
                    ' label built later therefore looks like a short date followed by
                    ' "(08:00-08:30)" in local format.
                    strQueryshortdate = strstartdate.ToShortTimeString
                    NextDay = strstartdate.AddMinutes(30)
                    boolIsValueexist = False
                    If lsInstanceList.Count > 0 Then
                        For Each strInstance In lsInstanceList
                            ' The flag is reset per disk, so each slot-and-disk pair claims its
                            ' own row number the first time any of its counters returns a non-null
                            ' average.
                            boolIsValueexist = False
                            For Each key As String In Counters.Keys
                                Dim strTargetcolumn As String = key
                                ' Dots are removed from the SQL column name, while dots,
                                ' backslashes and slashes become spaces in the DataTable column
                                ' name. For example, key "A.B" queries [AB] and fills the column
                                ' "A B".
                                If key.Contains(".") Then
                                    key = key.Replace(".", "")
                                End If
                                If strTargetcolumn.Contains(".") = True Or strTargetcolumn.Contains("\") = True Or strTargetcolumn.Contains("/") = True Then
                                    strTargetcolumn = strTargetcolumn.Replace("\", " ")
                                    strTargetcolumn = strTargetcolumn.Replace(".", " ")
                                    strTargetcolumn = strTargetcolumn.Replace("/", " ")
                                End If
                                ' Counter columns are created the first time a key is seen, so
                                ' their order follows the enumeration order of Counters.Keys.
                                If dtTargetTable.Columns.Contains(strTargetcolumn) = False Then
                                    dtTargetTable.Columns.Add(strTargetcolumn, GetType(Double))
                                End If
                                dtchartdata = New DataTable
                                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                    ' Averages one counter over the slot for one disk. The named
                                    ' placeholders @P0 to @P2 are filled in order from the array
                                    ' passed to FillChartDataFromDB.
                                    strQuery = "Select AVG([" & key & "]) AS TEST From  " & strTableName & " Where [Host Name] =@P0" & If(IsFromVM, " AND [VM Name] =@P1 AND [Hard Disk Name] = @P2", " AND [Hard Disk Name] = @P1") & " AND [Time Stamped Recorded] >= #" & strstartdate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & NextDay.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                    strQuery = "Select AVG([" & key & "]) AS TEST From  " & strTableName & " Where [Host Name] =@P0" & If(IsFromVM, " AND [VM Name] =@P1 AND [Hard Disk Name] = @P2", " AND [Hard Disk Name] = @P1") & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(strstartdate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(NextDay.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                                strQueryEndtimeshortdate = NextDay.ToShortTimeString
                                FillChartDataFromDB(dtchartdata, strQuery, HostName, If(IsFromVM, {strHostName, strVMName, strInstance}, {strHostName, strInstance}))
                                If dtchartdata.Rows.Count > 0 Then

                                    For Each dr As DataRow In dtchartdata.Rows
                                        ' A null AVG means no samples fell in the slot, so that
                                        ' counter adds nothing to the table or to Valuelist.
                                        If Not IsDBNull(dr.Item(0)) Then
                                            If boolIsValueexist = False Then
                                                ' intInsertValueHavingIndex counts slot-and-disk
                                                ' pairs that have data, and intRowIndex counts rows
                                                ' already added. If the counter is not ahead of the
                                                ' row count, the current pair already owns the last
                                                ' row.
                                                intInsertValueHavingIndex = intInsertValueHavingIndex + 1
                                                boolIsValueexist = True
                                            End If
                                            Dim intKPI As Double = dr.Item(0)
                                            'Add Value in From the data table
                                            Dim CurrentTimeinterval As String = strQueryshortdate & "-" & strQueryEndtimeshortdate
                                            strQueryformateddate = strstartdate.ToShortDateString & "(" & CurrentTimeinterval & ")"
                                            ' Each non-null per-disk average is also appended to
                                            ' Valuelist under its slot label, and that list is the
                                            ' function's return value.
                                            Valuelist.Add(New KeyValuePair(Of String, Double)(strQueryformateddate, intKPI))
                                            ' Worked example: in slot 1, disk A's first counter
                                            ' moves the index to 1 while the row count is 0, so a
                                            ' new row is added and the row count becomes 1. Disk
                                            ' A's second counter finds 1 <= 1 and fills row 0.
                                            ' Disk B's first counter moves the index to 2, which
                                            ' exceeds 1, so a second row is added.
                                            If intInsertValueHavingIndex <= intRowIndex Then
                                                dtTargetTable.Rows(intRowIndex - 1)(strTargetcolumn) = intKPI
                                            Else
                                                If IsFromVM = True Then
                                                    ' The new row takes its values positionally, so the
                                                    ' average lands in the first counter column. Later
                                                    ' counters for the same pair are written by column
                                                    ' name through the branch above.
                                                    dtTargetTable.Rows.Add(strHostName, strVMName, strInstance, strQueryformateddate, intKPI)
                                                Else
                                                    dtTargetTable.Rows.Add(strHostName, strInstance, strQueryformateddate, intKPI)
                                                End If

                                                intRowIndex = intRowIndex + 1

                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        Next
                    Else
                        ' With no disk names found, the same averaging runs per host or VM without
                        ' a disk filter. The flag was reset once before this loop, so all counters
                        ' in the slot share one row.
                        For Each key As String In Counters.Keys
                            Dim strTargetcolumn As String = key
                            If key.Contains(".") Then
                                key = key.Replace(".", "")
                            End If
                            If strTargetcolumn.Contains(".") = True Or strTargetcolumn.Contains("\") = True Or strTargetcolumn.Contains("/") = True Then
                                strTargetcolumn = strTargetcolumn.Replace("\", " ")
                                strTargetcolumn = strTargetcolumn.Replace(".", " ")
                                strTargetcolumn = strTargetcolumn.Replace("/", " ")
                            End If
                            If dtTargetTable.Columns.Contains(strTargetcolumn) = False Then
                                dtTargetTable.Columns.Add(strTargetcolumn, GetType(Double))
                            End If
                            dtchartdata = New DataTable
                            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                strQuery = "Select AVG([" & key & "]) AS TEST From  " & strTableName & " Where [Host Name] =@P0" & If(IsFromVM, " AND [VM Name] =@P1", "") & " AND [Time Stamped Recorded] >= #" & strstartdate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & NextDay.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                ' Same as the Access query apart from the date syntax. The
                                ' parameter array carries only host, plus VM when the source is a
                                ' VM.
                                strQuery = "Select AVG([" & key & "]) AS TEST From  " & strTableName & " Where [Host Name] =@P0" & If(IsFromVM, " AND [VM Name] =@P1", "") & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(strstartdate.ToString("yyyy-MM-dd HH:mm:ss")) & "AND [Time Stamped Recorded] <= " & mGlob.Quotes(NextDay.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                            End If
                            strQueryEndtimeshortdate = NextDay.ToShortTimeString
                            FillChartDataFromDB(dtchartdata, strQuery, HostName, If(IsFromVM, {strHostName, strVMName}, {strHostName}))
                            If dtchartdata.Rows.Count > 0 Then
                                For Each dr As DataRow In dtchartdata.Rows
                                    If Not IsDBNull(dr.Item(0)) Then
                                        If boolIsValueexist = False Then
                                            intInsertValueHavingIndex = intInsertValueHavingIndex + 1
                                            boolIsValueexist = True
                                        End If


                                        Dim intKPI As Double = dr.Item(0)
                                        'Add Value in From the data table
                                        Dim CurrentTimeinterval As String = strQueryshortdate & "-" & strQueryEndtimeshortdate

                                        strQueryformateddate = strstartdate.ToShortDateString & "(" & CurrentTimeinterval & ")"

                                        If intInsertValueHavingIndex <= intRowIndex Then

                                            ' Updates the row created earlier in this slot for the
                                            ' host or VM.
                                            dtTargetTable.Rows(intRowIndex - 1)(strTargetcolumn) = intKPI

                                        Else

                                            If IsFromVM = True Then
                                                ' The Hard Disk Name column is filled with an empty
                                                ' string in this branch. Unlike the per-disk branch,
                                                ' this branch does not add to Valuelist.
                                                dtTargetTable.Rows.Add(strHostName, strVMName, "", strQueryformateddate, intKPI)
                                            Else
                                                dtTargetTable.Rows.Add(strHostName, "", strQueryformateddate, intKPI)
                                            End If

                                            intRowIndex = intRowIndex + 1

                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' Moves the cursor to the end of the slot just processed, so the slots tile
                    ' the range without gaps.
                    strstartdate = NextDay
                    intProgressIndex = intProgressIndex + 1
                Next
            Next
            ' The combined table for all hosts and VMs is written once, after every slot of every
            ' entry has been processed.
            FillVMSummaryDataTableinDB(dtTargetTable, PerformanceDB, MainTableName)
        Catch ex As Exception
            ' Any exception stops the remaining processing and is only logged. Valuelist is still
            ' returned with whatever had been added before the failure.
            mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AggregateVMSummaryByhalfanHour")
        End Try
        Return Valuelist

    End Function

#End Region

End Class
