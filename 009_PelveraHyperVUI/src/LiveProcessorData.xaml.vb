' Reads recent Hyper-V guest memory and processor samples from the monitoring back end and turns
' them into GenReport items for the live report. Both routines follow the same path. They compute
' a time window ending now, ask LiveBackEndInstanceNames for the instance names in that window,
' and select the requested counter columns for the host and VM. They then walk the rows instance
' by instance, adding one item to the shared TempReportItem list for each non-null counter value.
' ADConnectionManager.BackEndDatabase picks the OLE DB path (0) or the SQL Server path (1), and it
' is read at each step, so it must not change during a call.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common

Partial Public Class LiveReport
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' How far back the live window reaches from now. Its unit is whatever TimeUnit says (seconds,
    ''' minutes or hours), so a value of 5 with TimeUnit "Minutes" means five minutes.
    ''' </summary>
    Private TimeValueInSeconds As Integer

    ''' <summary>
    ''' This method will collect the Memory performance of the given Virtual Machine.
    ''' </summary>
    ''' <param name="sGuestName">The virtual machine whose data is collected.</param>
    ''' <param name="sHostName">The host machine in which the virtual machine resides.</param>
    Private Sub CollectVMMemory(ByVal sSourceName As String, ByVal sGuestName As String, ByVal alCounter As Dictionary(Of String, String), ByVal sHostName As String, ByVal bIsCluster As Boolean)
        ' Gathers memory samples for one VM on one host. alCounter's keys name the counter columns
        ' to read, and its values are not used here. Results are appended to TempReportItem, not
        ' returned, so callers read that list afterwards.
        Dim bIsMainServerConnectionOpen As Boolean = False
        Dim dtNow As DateTime
        Dim sInstanceQuery As String = ""
        Dim sFieldnames As String = ""
        Dim sTableResName As String = ""
        Dim oAdapter As OleDbDataAdapter = Nothing
        Dim oMainServerConn As OleDbConnection = Nothing
        Dim oTable As DataTable = Nothing
        Dim oSQLAdapter As SqlDataAdapter = Nothing
        Dim oSQLConn As SqlConnection = Nothing
        Dim sVnic As String = ""
        Dim listInstance As New List(Of String)
        Dim dtDiff As DateTime
        Try
            ' Only the SQL Server back end uses a per-task table prefix. It is built from the
            ' DataCollector resource name plus TaskName and an underscore, and the OLE DB path
            ' keeps sTableResName empty and uses the bare table name.
            If ADConnectionManager.BackEndDatabase = 1 Then
                sTableResName = mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & TaskName & "_"
            End If
            ' Window example: with TimeUnit "Seconds", TimeValueInSeconds 30 and now 10:00:30,
            ' dtDiff becomes 10:00:00. If TimeUnit matches none of the three strings, dtDiff keeps
            ' the default DateTime value.
            dtNow = DateTime.Now
            If TimeUnit = "Seconds" Then
                dtDiff = dtNow.AddSeconds(-TimeValueInSeconds)
            ElseIf TimeUnit = "Minutes" Then
                dtDiff = dtNow.AddMinutes(-TimeValueInSeconds)
            ElseIf TimeUnit = "Hours" Then
                dtDiff = dtNow.AddHours(-TimeValueInSeconds)
            End If

            Dim sQuery As String = ""
            ' Both queries filter on host, VM and the window. The OLE DB form wraps dates in #
            ' delimiters, while the SQL Server form passes them through Quotes as strings. Both
            ' format dates as yyyy-MM-dd HH:mm:ss.
            If ADConnectionManager.BackEndDatabase = 0 Then
                sQuery = "Select [Instance Name] From [" & sTableResName & "tblVMMonitorMemory] WHERE [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(sHostName) & "AND [VM Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(sGuestName) & "AND [Time Stamped Recorded] >= #" & dtDiff.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtNow.ToString("yyyy-MM-dd HH:mm:ss") & "#"
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                sQuery = "Select [Instance Name] From [" & ADConnectionManager.GetSQLTablesName & sTableResName & "tblVMMonitorMemory] WHERE [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(sHostName) & "AND [VM Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(sGuestName) & "AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(dtDiff.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Hyper_V_Suite_Common.mGlob.Quotes(dtNow.ToString("yyyy-MM-dd HH:mm:ss")) & ""
            End If

            ' listInstance is handed to LiveBackEndInstanceNames together with the instance-name
            ' query. Whatever names it holds afterwards decide how rows are grouped below.
            LiveBackEndInstanceNames(sSourceName, "tblVMMonitorMemory", listInstance, sQuery)

            ' Builds the column list from the counter keys with dots removed. For example, keys
            ' "Available MBytes" and "Pages.sec" give [Instance Name],[Time Stamped
            ' Recorded],[Available MBytes],[Pagessec].
            sFieldnames = "[Instance Name],[Time Stamped Recorded],"
            For Each sCounter As String In alCounter.Keys
                'Performance Counter Values contains '.' between the counter name and some value in the database contains '_' between counter name and nothing is replaced here
                If sCounter.Contains(".") Then
                    sCounter = sCounter.Replace(".", "")
                End If
                sFieldnames = sFieldnames & "[" & sCounter & "],"
            Next
            ' Drops the last trailing comma. With no counters, only the instance and timestamp
            ' columns are selected.
            sFieldnames = sFieldnames.TrimEnd(","c)

            ' The connection is opened before the data query is built, and the open result gates
            ' the fill. The data query uses the same WHERE clause as the instance query, so every
            ' selected row lies in the same window and host/VM pair.
            If ADConnectionManager.BackEndDatabase = 0 Then
                bIsMainServerConnectionOpen = mGlob.OpenOLEDBConnection(oMainServerConn, sSourceName)
                sInstanceQuery = "SELECT " & sFieldnames & "From [" & sTableResName & "tblVMMonitorMemory] WHERE [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(sHostName) & "AND [VM Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(sGuestName) & "AND [Time Stamped Recorded] >= #" & dtDiff.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtNow.ToString("yyyy-MM-dd HH:mm:ss") & "#"
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                bIsMainServerConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenSQLConnection(oSQLConn, ADConnectionManager.GetSQLDBName)
                sInstanceQuery = "SELECT " & sFieldnames & "From [" & ADConnectionManager.GetSQLTablesName & sTableResName & "tblVMMonitorMemory] WHERE [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(sHostName) & "AND [VM Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(sGuestName) & "AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(dtDiff.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Hyper_V_Suite_Common.mGlob.Quotes(dtNow.ToString("yyyy-MM-dd HH:mm:ss")) & ""
            End If

            ' If the connection could not be opened, nothing is filled or added. Cleanup still
            ' happens in Finally.
            If bIsMainServerConnectionOpen Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    oAdapter = New OleDbDataAdapter(sInstanceQuery, oMainServerConn)
                    oTable = New DataTable
                    oAdapter.Fill(oTable)
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    oSQLAdapter = New SqlDataAdapter(sInstanceQuery, oSQLConn)
                    oTable = New DataTable
                    oSQLAdapter.Fill(oTable)
                End If
                Dim listCounters As New List(Of String)
                Dim selRows() As DataRow = Nothing
                Dim instName As String
                Dim dtTimenow As DateTime
                Dim dValue As Double
                ' An empty result adds nothing. When instance names exist, rows are matched per
                ' name, so a row whose instance is not in listInstance is never reported. A name
                ' listed twice reports its rows twice.
                If oTable.Rows.Count > 0 Then
                    If listInstance.Count > 0 Then
                        For Each instName In listInstance
                            ' DataTable.Select filters the already-filled table in memory, with
                            ' the name quoted through Quotes, so no further database round trip
                            ' happens per instance.
                            selRows = oTable.Select("[Instance Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(instName))
                            If selRows.Length > 0 Then
                                For Each row As DataRow In selRows
                                    ' The timestamp is read once per row and shared by every
                                    ' counter item built from that row.
                                    dtTimenow = CDate(row("Time Stamped Recorded"))
                                    For Each countername As String In alCounter.Keys
                                        'Performance Counter Values contains '.' between the counter name and some value in the database contains '_' between counter name and nothing is replaced here
                                        If countername.Contains(".") Then
                                            ' The dot must be stripped the same way as in the
                                            ' field list, or row(countername) would look up a
                                            ' column that was never selected.
                                            countername = countername.Replace(".", "")
                                        End If
                                        ' Null cells are skipped, so a row can yield fewer items
                                        ' than there are counters.
                                        If Not IsDBNull(row(countername)) Then
                                            ' A value that CDbl cannot convert throws to the Catch
                                            ' below. Items added before that point stay in
                                            ' TempReportItem.
                                            dValue = CDbl(row(countername))
                                            Dim objGenCounter As New GenReport
                                            objGenCounter.VMName = sGuestName
                                            objGenCounter.Counter = "Memory"
                                            objGenCounter.InstanceName = instName
                                            objGenCounter.CounterName = countername
                                            objGenCounter.TimeStamp = dtTimenow
                                            objGenCounter.CounterValue = dValue
                                            ' Each item carries VM, category "Memory", instance,
                                            ' counter, time and value. One row with three non-null
                                            ' counters adds three items.
                                            TempReportItem.Add(objGenCounter)
                                        End If
                                    Next
                                Next
                            End If
                        Next
                    Else
                        ' With no instance names, only rows whose Instance Name equals the empty
                        ' quoted string are used, and their items get an empty InstanceName.
                        selRows = oTable.Select("[Instance Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(String.Empty))
                        If selRows.Length > 0 Then
                            For Each row As DataRow In selRows
                                dtTimenow = CDate(row("Time Stamped Recorded"))
                                For Each countername As String In alCounter.Keys
                                    'Performance Counter Values contains '.' between the counter name and some value in the database contains '_' between counter name and nothing is replaced here
                                    If countername.Contains(".") Then
                                        countername = countername.Replace(".", "")
                                    End If
                                    If Not IsDBNull(row(countername)) Then
                                        dValue = CDbl(row(countername))
                                        Dim objGenCounter As New GenReport
                                        objGenCounter.Counter = "Memory"
                                        objGenCounter.VMName = sGuestName
                                        objGenCounter.InstanceName = String.Empty
                                        objGenCounter.CounterName = countername
                                        objGenCounter.TimeStamp = dtTimenow
                                        objGenCounter.CounterValue = dValue
                                        TempReportItem.Add(objGenCounter)
                                    End If
                                Next
                            Next
                        End If
                    End If
                End If
                ' The connection is closed here on the normal path. The Finally block then finds
                ' it closed and skips the second close.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    oAdapter = Nothing
                    mGlob.CloseOLEDBConnection(oMainServerConn)
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    oSQLAdapter = Nothing
                    Hyper_V_Suite_Common.mGlob.CloseSQLConnection(oSQLConn, True)
                End If

            End If

        Catch ex As Exception
            ' Failures are logged with the window and method name and not rethrown, so the caller
            ' continues with whatever items were added before the error.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "CollectVMMemory")
        Finally
            ' Runs on both paths. When an exception struck after the connection opened, this is
            ' where it gets closed.
            If oMainServerConn IsNot Nothing AndAlso oMainServerConn.State <> ConnectionState.Closed Then
                mGlob.CloseOLEDBConnection(oMainServerConn)
            End If
            If oSQLConn IsNot Nothing AndAlso oSQLConn.State <> ConnectionState.Closed Then
                Hyper_V_Suite_Common.mGlob.CloseSQLConnection(oSQLConn, True)
            End If
            ' Disposes whichever adapter and table objects are still referenced, whichever back
            ' end was used.
            If oAdapter IsNot Nothing Then
                oAdapter.Dispose()
                oAdapter = Nothing
            End If
            If oTable IsNot Nothing Then
                oTable.Dispose()
                oTable = Nothing
            End If
            If oSQLAdapter IsNot Nothing Then
                oSQLAdapter.Dispose()
                oSQLAdapter = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' This method will collect the Processor performance of the given Virtual Machine.
    ''' </summary>
    Private Sub CollectVMProcessor(ByVal sSourceName As String, ByVal sGuestName As String, ByVal alCounter As Dictionary(Of String, String), ByVal sHostName As String, ByVal bIsCluster As Boolean)
        ' Mirrors CollectVMMemory but reads tblVMMonitorProcessor and labels items "Processor".
        ' Here the SQL Server table name is built from sTableResName alone. Results again go into
        ' TempReportItem.
        Dim bIsMainServerConnectionOpen As Boolean = False
        Dim dtNow As DateTime
        Dim sInstanceQuery As String = ""
        Dim sFieldnames As String = ""
        Dim sTableResName As String = ""
        Dim oAdapter As OleDbDataAdapter = Nothing
        Dim oMainServerConn As OleDbConnection = Nothing
        Dim oTable As DataTable = Nothing
        Dim oSQLAdapter As SqlDataAdapter = Nothing
        Dim oSQLConn As SqlConnection = Nothing
        ' Used as the InstanceName in the no-instance branch. It is never reassigned, so those
        ' items carry this initial value.
        Dim sValue As String = ""
        Dim listInstance As New List(Of String)
        Dim dtDiff As DateTime
        Try
            If ADConnectionManager.BackEndDatabase = 1 Then
                sTableResName = mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & TaskName & "_"
            End If
            ' Same window rule as the memory routine: TimeValueInSeconds is applied in the unit
            ' named by TimeUnit.
            dtNow = DateTime.Now
            If TimeUnit = "Seconds" Then
                dtDiff = dtNow.AddSeconds(-TimeValueInSeconds)
            ElseIf TimeUnit = "Minutes" Then
                dtDiff = dtNow.AddMinutes(-TimeValueInSeconds)
            ElseIf TimeUnit = "Hours" Then
                dtDiff = dtNow.AddHours(-TimeValueInSeconds)
            End If

            Dim sQuery As String = ""
            If ADConnectionManager.BackEndDatabase = 0 Then
                sQuery = "Select [Instance Name] From [" & sTableResName & "tblVMMonitorProcessor] WHERE [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(sHostName) & "AND [VM Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(sGuestName) & "AND [Time Stamped Recorded] >= #" & dtDiff.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtNow.ToString("yyyy-MM-dd HH:mm:ss") & "#"
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                sQuery = "Select [Instance Name] From [" & sTableResName & "tblVMMonitorProcessor] WHERE [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(sHostName) & "AND [VM Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(sGuestName) & "AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(dtDiff.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Hyper_V_Suite_Common.mGlob.Quotes(dtNow.ToString("yyyy-MM-dd HH:mm:ss")) & ""
            End If

            ' listInstance is passed with the processor instance query, and the names it holds
            ' afterwards drive the per-instance loop below.
            LiveBackEndInstanceNames(sSourceName, "tblVMMonitorProcessor", listInstance, sQuery)

            sFieldnames = "[Instance Name],[Time Stamped Recorded],"
            ' Counter keys become bracketed columns with dots removed. Each key must match a
            ' column of tblVMMonitorProcessor after that change, or the fill fails and is logged.
            For Each sCounter As String In alCounter.Keys
                'Performance Counter Values contains '.' between the counter name and some value in the database contains '_' between counter name and nothing is replaced here
                If sCounter.Contains(".") Then
                    sCounter = sCounter.Replace(".", "")
                End If
                sFieldnames = sFieldnames & "[" & sCounter & "],"
            Next
            ' Removes the trailing comma left by the loop.
            sFieldnames = sFieldnames.TrimEnd(","c)

            If ADConnectionManager.BackEndDatabase = 0 Then
                bIsMainServerConnectionOpen = mGlob.OpenOLEDBConnection(oMainServerConn, sSourceName)
                sInstanceQuery = "SELECT " & sFieldnames & "From [" & sTableResName & "tblVMMonitorProcessor] WHERE [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(sHostName) & "AND [VM Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(sGuestName) & "AND [Time Stamped Recorded] >= #" & dtDiff.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtNow.ToString("yyyy-MM-dd HH:mm:ss") & "#"
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                bIsMainServerConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenSQLConnection(oSQLConn, ADConnectionManager.GetSQLDBName)
                sInstanceQuery = "SELECT " & sFieldnames & "From [" & sTableResName & "tblVMMonitorProcessor] WHERE [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(sHostName) & "AND [VM Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(sGuestName) & "AND [Time Stamped Recorded] >= " & Hyper_V_Suite_Common.mGlob.Quotes(dtDiff.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Hyper_V_Suite_Common.mGlob.Quotes(dtNow.ToString("yyyy-MM-dd HH:mm:ss")) & ""
            End If

            ' The table is only filled and walked when the back-end connection opened
            ' successfully.
            If bIsMainServerConnectionOpen Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    oAdapter = New OleDbDataAdapter(sInstanceQuery, oMainServerConn)
                    oTable = New DataTable
                    oAdapter.Fill(oTable)
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    oSQLAdapter = New SqlDataAdapter(sInstanceQuery, oSQLConn)
                    oTable = New DataTable
                    oSQLAdapter.Fill(oTable)
                End If
                Dim selRows() As DataRow = Nothing
                Dim listCounters As New List(Of String)
                Dim row As DataRow
                Dim dtTimenow As DateTime
                Dim dValue As Double
                Dim instName As String
                ' Rows are visited per instance name. Rows for instances missing from listInstance
                ' produce no items.
                If oTable.Rows.Count > 0 Then
                    If listInstance.Count > 0 Then
                        For Each instName In listInstance
                            ' Filters the filled table in memory for this instance's rows.
                            selRows = oTable.Select("[Instance Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(instName))
                            If selRows.Length > 0 Then
                                For Each row In selRows
                                    ' One timestamp per row, shared by all counter items from that
                                    ' row.
                                    dtTimenow = CDate(row("Time Stamped Recorded"))
                                    For Each countername As String In alCounter.Keys
                                        'Performance Counter Values contains '.' between the counter name and some value in the database contains '_' between counter name and nothing is replaced here
                                        If countername.Contains(".") Then
                                            ' Stripping must match the field list so the column
                                            ' lookup finds the selected column.
                                            countername = countername.Replace(".", "")
                                        End If
                                        ' Null counter cells produce no item.
                                        If Not IsDBNull(row(countername)) Then
                                            ' A non-numeric value throws here and ends the method
                                            ' through Catch, keeping items already added.
                                            dValue = CDbl(row(countername))
                                            Dim objGenCounter As New GenReport
                                            objGenCounter.Counter = "Processor"
                                            objGenCounter.VMName = sGuestName
                                            objGenCounter.CounterName = countername
                                            objGenCounter.InstanceName = instName
                                            objGenCounter.TimeStamp = dtTimenow
                                            objGenCounter.CounterValue = dValue
                                            TempReportItem.Add(objGenCounter)
                                        End If
                                    Next
                                Next
                            End If
                        Next
                    Else
                        ' Fallback when there are no instance names: only rows whose Instance Name
                        ' is the empty quoted string are reported.
                        selRows = oTable.Select("[Instance Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(String.Empty))
                        If selRows.Length > 0 Then
                            For Each row In selRows
                                dtTimenow = CDate(row("Time Stamped Recorded"))
                                For Each countername As String In alCounter.Keys
                                    'Performance Counter Values contains '.' between the counter name and some value in the database contains '_' between counter name and nothing is replaced here
                                    If countername.Contains(".") Then
                                        countername = countername.Replace(".", "")
                                    End If
                                    If Not IsDBNull(row(countername)) Then
                                        dValue = CDbl(row(countername))
                                        Dim objGenCounter As New GenReport
                                        objGenCounter.Counter = "Processor"
                                        objGenCounter.VMName = sGuestName
                                        objGenCounter.CounterName = countername
                                        objGenCounter.InstanceName = sValue
                                        objGenCounter.TimeStamp = dtTimenow
                                        objGenCounter.CounterValue = dValue
                                        TempReportItem.Add(objGenCounter)
                                    End If
                                Next
                            Next
                        End If
                    End If
                End If
                ' Normal-path close. Finally then sees the connection closed and does not close it
                ' again.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    oAdapter = Nothing
                    mGlob.CloseOLEDBConnection(oMainServerConn)
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    oSQLAdapter = Nothing
                    Hyper_V_Suite_Common.mGlob.CloseSQLConnection(oSQLConn, True)
                End If
            End If
        Catch ex As Exception
            ' Logs and swallows the error, so TempReportItem may hold a partial set for this VM.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "CollectVMProcessor")
        Finally
            ' Closes a connection left open by an exception raised after it was opened.
            If oMainServerConn IsNot Nothing AndAlso oMainServerConn.State <> ConnectionState.Closed Then
                mGlob.CloseOLEDBConnection(oMainServerConn)
            End If
            If oSQLConn IsNot Nothing AndAlso oSQLConn.State <> ConnectionState.Closed Then
                Hyper_V_Suite_Common.mGlob.CloseSQLConnection(oSQLConn, True)
            End If
            ' Disposes any adapter and table objects that are still referenced before the method
            ' returns.
            If oAdapter IsNot Nothing Then
                oAdapter.Dispose()
                oAdapter = Nothing
            End If
            If oTable IsNot Nothing Then
                oTable.Dispose()
                oTable = Nothing
            End If
            If oSQLAdapter IsNot Nothing Then
                oSQLAdapter.Dispose()
                oSQLAdapter = Nothing
            End If
        End Try
    End Sub

End Class
