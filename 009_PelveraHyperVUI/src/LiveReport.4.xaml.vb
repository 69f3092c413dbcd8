' Pulls recent per-VM network and storage counter samples from the monitoring back end and turns
' them into GenReport entries for the live performance view. Both methods follow the same path.
' They build a time window that ends now and reaches back one schedule interval, and ask
' LiveBackEndInstanceNames for the instance names in that window. They then select the instance
' name, the timestamp and one column per requested counter, and group the rows by instance with
' DataTable.Select. Every non-null counter cell is appended to the shared TempReportItem list.
' BackEndDatabase chooses between an OLE DB path (value 0) and a SQL Server path (value 1), and
' every query and cleanup step is branched on it.
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class LiveReport
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Adds one "Network" GenReport to TempReportItem for each non-null counter value recorded for
    ''' VMName on HostName within the last schedule interval. The CounterList keys name the columns
    ''' to read. Errors are logged and not rethrown, so entries added before a failure stay in
    ''' TempReportItem.
    ''' </summary>
    Private Sub CollectVMNetwork(ByVal StartTime As String, ByVal VMName As String, ByVal CounterList As Dictionary(Of String, String), ByVal HostName As String, ByVal vind As Boolean)
        Dim bConnection As Boolean = False
        Dim SelectfilterTime As DateTime
        Dim filterTime As DateTime
        Dim SelectMStr As String
        Dim mddata As String = ""
        Dim cTabName As String = ""
        Dim con As OleDbConnection = Nothing
        Dim da As OleDbDataAdapter = Nothing
        Dim dt As DataTable = Nothing
        Dim dTResName As String = ""
        Dim AVMInstanceList As New List(Of String)
        Dim vCommand As String = ""
        Dim sManCon As SqlConnection = Nothing
        Dim sdv As SqlDataAdapter = Nothing
        Try
            ' Only the SQL Server back end uses a per-task table prefix, made of the DataCollector
            ' resource name, TaskName and an underscore. On the OLE DB path cTabName stays empty,
            ' so the bare table name is used there.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                cTabName = mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & TaskName & "_"
            End If
            ' The window is [now − ScheduleInterval units, now]. For example, with ScheduleUnit
            ' "Minutes", ScheduleInterval 5 and a current time of 10:30:00, the queries cover
            ' 10:25:00 through 10:30:00 inclusive.
            SelectfilterTime = Now
            ' Only "Seconds", "Minutes" and "Hours" are matched. Any other unit leaves filterTime
            ' at its default DateTime value.
            If ScheduleUnit = "Seconds" Then
                filterTime = SelectfilterTime.AddSeconds(-ScheduleInterval)
            ElseIf ScheduleUnit = "Minutes" Then
                filterTime = SelectfilterTime.AddMinutes(-ScheduleInterval)
            ElseIf ScheduleUnit = "Hours" Then
                filterTime = SelectfilterTime.AddHours(-ScheduleInterval)
            End If

            SelectMStr = ""
            ' The OLE DB form wraps the dates in # delimiters, while the SQL Server form below
            ' passes them as quoted strings. Both use the invariant-looking "yyyy-MM-dd HH:mm:ss"
            ' pattern with a 24-hour clock.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                SelectMStr = "Select [Instance Name] From [" & cTabName & "tblVMMonitorNetwork] WHERE [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(HostName) & "AND [VM Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(VMName) & "AND [Time Stamped Recorded] >= #" & filterTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & SelectfilterTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                ' On SQL Server the table name is GetSQLTablesName() followed by the task prefix
                ' and the base table name, all inside one pair of brackets.
                SelectMStr = "Select [Instance Name] From [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & cTabName & "tblVMMonitorNetwork] WHERE [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(HostName) & "AND [VM Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(VMName) & "AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(filterTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Hyper_V_Suite_Common.mGlob.Quotes(SelectfilterTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
            End If
            ' Receives the instance-name query and the AVMInstanceList that the row-grouping loop
            ' below reads. An empty list sends the code to the empty-instance branch.
            LiveBackEndInstanceNames(StartTime, "tblVMMonitorNetwork", AVMInstanceList, SelectMStr)
            ' Builds the column list: the two fixed columns, then each counter key in brackets
            ' with its dots removed. For example, the keys "Bytes.Sent" and "Packets" give
            ' "[Instance Name],[Time Stamped Recorded],[BytesSent],[Packets]".
            mddata = "[Instance Name],[Time Stamped Recorded],"
            For Each item As String In CounterList.Keys
                Dim tCount = item
                If tCount.Contains(".") Then
                    tCount = tCount.Replace(".", "")
                End If
                mddata = mddata & "[" & tCount & "],"
            Next
            ' Removes the comma left after the last column. With an empty CounterList, only the
            ' two fixed columns remain.
            mddata = mddata.TrimEnd(","c)
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                bConnection = mGlob.OpenOLEDBConnection(con, StartTime)
                ' OLE DB binds "?" placeholders by position, not by name. The HostName parameter
                ' must therefore be added before VMName, matching the order of the placeholders in
                ' the WHERE clause.
                vCommand = "SELECT " & mddata & "From [" & cTabName & "tblVMMonitorNetwork] WHERE [Host Name] = ? AND [VM Name] = ? AND [Time Stamped Recorded] >= #" & filterTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & SelectfilterTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                bConnection = Hyper_V_Suite_Common.mGlob.OpenSQLConnection(sManCon, Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName())
                ' The SQL Server command uses the named parameters @HostName and @VMName, so the
                ' order of the AddWithValue calls does not matter on this path.
                vCommand = "SELECT " & mddata & "From [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & cTabName & "tblVMMonitorNetwork] WHERE [Host Name] = @HostName AND [VM Name] = @VMName AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(filterTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Hyper_V_Suite_Common.mGlob.Quotes(SelectfilterTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
            End If
            ' If the connection could not be opened, nothing is queried and no reports are added.
            If bConnection = True Then
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    da = New OleDbDataAdapter(vCommand, con)
                    ' A null host or VM name is sent as an empty string rather than as a null
                    ' parameter value.
                    da.SelectCommand.Parameters.AddWithValue("@HostName", If(HostName, String.Empty))
                    da.SelectCommand.Parameters.AddWithValue("@VMName", If(VMName, String.Empty))
                    dt = New DataTable
                    da.Fill(dt)
                ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                    sdv = New SqlDataAdapter(vCommand, sManCon)
                    sdv.SelectCommand.Parameters.AddWithValue("@HostName", If(HostName, String.Empty))
                    sdv.SelectCommand.Parameters.AddWithValue("@VMName", If(VMName, String.Empty))
                    dt = New DataTable
                    sdv.Fill(dt)
                End If
                Dim drCollection As DataRow() = Nothing
                Dim vmCollection As New List(Of String)
                ' An empty result set adds nothing, but the connection is still closed just below.
                If dt.Rows.Count > 0 Then
                    ' When instance names were found, rows are grouped per instance in list order,
                    ' so reports come out grouped by instance and then by row. For example, 2
                    ' instances with 3 rows each and 2 non-null counters give 12 reports.
                    If AVMInstanceList.Count > 0 Then
                        For Each vm As String In AVMInstanceList
                            ' DataTable.Select filters the rows already loaded in memory; the
                            ' database is not queried again. The instance value is quoted with
                            ' mGlob.Quotes to form the filter expression.
                            drCollection = dt.Select("[Instance Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(vm))
                            If drCollection.Length > 0 Then
                                For Each row As DataRow In drCollection
                                    ' The timestamp is read once per row and shared by every
                                    ' counter report built from that row.
                                    Dim dtTime As Date = CDate(row.Item("Time Stamped Recorded"))
                                    For Each item As String In CounterList.Keys
                                        ' Reassigning the loop variable only changes this
                                        ' iteration's copy. It turns the key into the dot-free
                                        ' column name used for the row lookup and for CounterName.
                                        If item.Contains(".") Then
                                            item = item.Replace(".", "")
                                        End If
                                        ' NULL cells are skipped, so a row can produce fewer
                                        ' reports than there are counters. A non-numeric value
                                        ' would make CDbl throw, which ends up in the Catch block.
                                        If IsDBNull(row.Item(item)) = False Then
                                            Dim counterValue As Double = CDbl(row.Item(item))
                                            Dim report As New GenReport
                                            report.Counter = "Network"
                                            report.VMName = VMName
                                            report.InstanceName = vm
                                            report.CounterName = item
                                            report.TimeStamp = dtTime
                                            report.CounterValue = counterValue
                                            ' TempReportItem is class-level state shared by both
                                            ' collectors, so their entries accumulate in one list.
                                            TempReportItem.Add(report)
                                        End If
                                    Next
                                Next
                            End If
                        Next
                    Else
                        ' With no instance names, only rows whose [Instance Name] equals an empty
                        ' string are reported. Their reports carry an empty InstanceName.
                        drCollection = dt.Select("[Instance Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(String.Empty))
                        If drCollection.Length > 0 Then
                            For Each row As DataRow In drCollection
                                Dim dtTime As Date = CDate(row.Item("Time Stamped Recorded"))
                                For Each item As String In CounterList.Keys
                                    If item.Contains(".") Then
                                        item = item.Replace(".", "")
                                    End If

                                    If IsDBNull(row.Item(item)) = False Then
                                        Dim counterValue As Double = CDbl(row.Item(item))
                                        Dim report As New GenReport
                                        report.Counter = "Network"
                                        report.VMName = VMName
                                        report.InstanceName = String.Empty
                                        report.CounterName = item
                                        report.TimeStamp = dtTime
                                        report.CounterValue = counterValue
                                        TempReportItem.Add(report)
                                    End If
                                Next
                            Next
                        End If
                    End If
                End If
                ' The normal-path close. The Finally block closes again only if the connection is
                ' not already in the Closed state.
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    da = Nothing
                    mGlob.CloseOLEDBConnection(con)
                ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                    sdv = Nothing
                    Hyper_V_Suite_Common.mGlob.CloseSQLConnection(sManCon, True)
                End If
            End If
        Catch ex As Exception
            ' Err.Number and the exception message are logged under this window and method name,
            ' and the exception is swallowed so the caller continues.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "CollectVMNetwork")
        Finally
            ' This runs on both success and failure, so a connection left open by an exception
            ' part-way through is still released.
            If con IsNot Nothing AndAlso con.State <> ConnectionState.Closed Then
                mGlob.CloseOLEDBConnection(con)
            End If
            If sManCon IsNot Nothing AndAlso sManCon.State <> ConnectionState.Closed Then
                Hyper_V_Suite_Common.mGlob.CloseSQLConnection(sManCon, True)
            End If
            If da IsNot Nothing Then
                da.Dispose()
                da = Nothing
            End If
            ' The DataTable is disposed here, so the GenReport objects keep copied values rather
            ' than references to its rows.
            If dt IsNot Nothing Then
                dt.Dispose()
                dt = Nothing
            End If
            If sdv IsNot Nothing Then
                sdv.Dispose()
                sdv = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Storage counterpart of CollectVMNetwork. It reads the Storage monitor table and tags each
    ''' report with Counter "Storage"; the time window, column building, instance grouping, logging
    ''' and cleanup are the same.
    ''' </summary>
    Private Sub CollectVMStorage(ByVal StartTime As String, ByVal VMName As String, ByVal CounterList As Dictionary(Of String, String), ByVal HostName As String, ByVal vind As Boolean)
        Dim bConnection As Boolean = False
        Dim SelectfilterTime As DateTime
        Dim filterTime As DateTime
        Dim SelectMStr As String
        Dim mddata As String = ""
        Dim cTabName As String = ""
        Dim con As OleDbConnection = Nothing
        Dim da As OleDbDataAdapter = Nothing
        Dim dt As DataTable = Nothing
        Dim dTResName As String = ""
        Dim AVMInstanceList As New List(Of String)
        Dim vCommand As String = ""
        Dim sManCon As SqlConnection = Nothing
        Dim sdv As SqlDataAdapter = Nothing
        Try
            ' As with network data, the task-specific prefix applies only to the SQL Server back
            ' end.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                cTabName = mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & TaskName & "_"
            End If
            ' Same window rule as the network collector. For example, ScheduleUnit "Hours" with
            ' ScheduleInterval 1 looks back one hour from now.
            SelectfilterTime = Now
            If ScheduleUnit = "Seconds" Then
                filterTime = SelectfilterTime.AddSeconds(-ScheduleInterval)
            ElseIf ScheduleUnit = "Minutes" Then
                filterTime = SelectfilterTime.AddMinutes(-ScheduleInterval)
            ElseIf ScheduleUnit = "Hours" Then
                filterTime = SelectfilterTime.AddHours(-ScheduleInterval)
            End If

            SelectMStr = ""
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                SelectMStr = "Select [Instance Name] From [" & cTabName & "tblVMMonitorStorage] WHERE [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(HostName) & "AND [VM Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(VMName) & "AND [Time Stamped Recorded] >= #" & filterTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & SelectfilterTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                SelectMStr = "Select [Instance Name] From [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & cTabName & "tblVMMonitorStorage] WHERE [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(HostName) & "AND [VM Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(VMName) & "AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(filterTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Hyper_V_Suite_Common.mGlob.Quotes(SelectfilterTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
            End If
            ' The instance list is read from the storage table, so network and storage reports for
            ' the same VM can list different instances.
            LiveBackEndInstanceNames(StartTime, "tblVMMonitorStorage", AVMInstanceList, SelectMStr)
            mddata = "[Instance Name],[Time Stamped Recorded],"
            For Each item As String In CounterList.Keys
                Dim tCount = item
                If tCount.Contains(".") Then
                    tCount = tCount.Replace(".", "")
                End If
                mddata = mddata & "[" & tCount & "],"
            Next
            mddata = mddata.TrimEnd(","c)
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                bConnection = mGlob.OpenOLEDBConnection(con, StartTime)
                ' The "?" placeholders are positional, so the HostName then VMName order of the
                ' AddWithValue calls below must match the WHERE clause.
                vCommand = "SELECT " & mddata & "From " & cTabName & "tblVMMonitorStorage WHERE [Host Name] = ? AND [VM Name] = ? AND [Time Stamped Recorded] >= #" & filterTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & SelectfilterTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                bConnection = Hyper_V_Suite_Common.mGlob.OpenSQLConnection(sManCon, Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName())
                vCommand = "SELECT " & mddata & "From [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & cTabName & "tblVMMonitorStorage] WHERE [Host Name] = @HostName AND [VM Name] = @VMName AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(filterTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Hyper_V_Suite_Common.mGlob.Quotes(SelectfilterTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
            End If
            If bConnection = True Then
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    da = New OleDbDataAdapter(vCommand, con)
                    da.SelectCommand.Parameters.AddWithValue("@HostName", If(HostName, String.Empty))
                    da.SelectCommand.Parameters.AddWithValue("@VMName", If(VMName, String.Empty))
                    dt = New DataTable
                    da.Fill(dt)
                ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                    sdv = New SqlDataAdapter(vCommand, sManCon)
                    sdv.SelectCommand.Parameters.AddWithValue("@HostName", If(HostName, String.Empty))
                    sdv.SelectCommand.Parameters.AddWithValue("@VMName", If(VMName, String.Empty))
                    dt = New DataTable
                    sdv.Fill(dt)
                End If
                Dim vmCollection As New List(Of String)
                Dim drCollection As DataRow() = Nothing
                If dt.Rows.Count > 0 Then
                    ' Rows are matched per storage instance found in the window; rows whose
                    ' instance is not in AVMInstanceList produce no report.
                    If AVMInstanceList.Count > 0 Then
                        For Each vm As String In AVMInstanceList
                            drCollection = dt.Select("[Instance Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(vm))
                            If drCollection.Length > 0 Then
                                For Each row As DataRow In drCollection
                                    Dim dtTime As Date = CDate(row.Item("Time Stamped Recorded"))
                                    For Each item As String In CounterList.Keys
                                        If item.Contains(".") Then
                                            item = item.Replace(".", "")
                                        End If
                                        ' Only non-null cells become reports, and CDbl must be
                                        ' able to convert each one; a failure stops collection and
                                        ' is logged.
                                        If IsDBNull(row.Item(item)) = False Then
                                            Dim counterValue As Double = CDbl(row.Item(item))
                                            Dim report As New GenReport
                                            report.Counter = "Storage"
                                            report.VMName = VMName
                                            report.InstanceName = vm
                                            report.CounterName = item
                                            report.TimeStamp = dtTime
                                            report.CounterValue = counterValue
                                            TempReportItem.Add(report)
                                        End If
                                    Next
                                Next
                            End If
                        Next
                    Else
                        ' The fallback path reports only rows with an empty instance name, giving
                        ' those reports an empty InstanceName.
                        drCollection = dt.Select("[Instance Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(String.Empty))
                        If drCollection.Length > 0 Then
                            For Each row As DataRow In drCollection
                                Dim dtTime As Date = CDate(row.Item("Time Stamped Recorded"))
                                For Each item As String In CounterList.Keys
                                    Dim tmpitem As String
                                    tmpitem = item
                                    If item.Contains(".") Then
                                        item = item.Replace(".", "")
                                    End If
                                    If tmpitem.Contains("\") Or tmpitem.Contains(".") Or tmpitem.Contains("/") Then
                                        tmpitem = tmpitem.Replace("\", " ")
                                        tmpitem = tmpitem.Replace(".", " ")
                                        tmpitem = tmpitem.Replace("/", " ")
                                    End If
                                    ' The lookup uses the dot-stripped key, which must match the
                                    ' column name built into mddata above.
                                    If IsDBNull(row.Item(item)) = False Then
                                        Dim counterValue As Double = CDbl(row.Item(item))
                                        Dim report As New GenReport
                                        report.Counter = "Storage"
                                        report.VMName = VMName
                                        report.InstanceName = String.Empty
                                        report.CounterName = item
                                        report.TimeStamp = dtTime
                                        report.CounterValue = counterValue
                                        TempReportItem.Add(report)
                                    End If
                                Next
                            Next
                        End If
                    End If
                End If
                ' Explicit close on the success path. The Finally block below covers the exception
                ' path.
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    da = Nothing
                    mGlob.CloseOLEDBConnection(con)
                ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                    sdv = Nothing
                    Hyper_V_Suite_Common.mGlob.CloseSQLConnection(sManCon, True)
                End If
            End If
        Catch ex As Exception
            ' Logged with this method's name; the exception is not rethrown, so any storage
            ' reports already added remain in TempReportItem.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "CollectVMStorage")
        Finally
            ' Closes the connection only when it exists and is not already closed, so it does not
            ' repeat the close done on the success path.
            If con IsNot Nothing AndAlso con.State <> ConnectionState.Closed Then
                mGlob.CloseOLEDBConnection(con)
            End If
            If sManCon IsNot Nothing AndAlso sManCon.State <> ConnectionState.Closed Then
                Hyper_V_Suite_Common.mGlob.CloseSQLConnection(sManCon, True)
            End If
            If da IsNot Nothing Then
                da.Dispose()
                da = Nothing
            End If
            If dt IsNot Nothing Then
                dt.Dispose()
                dt = Nothing
            End If
            If sdv IsNot Nothing Then
                sdv.Dispose()
                sdv = Nothing
            End If
        End Try
    End Sub
End Class
