' Reads recent performance rows for one host from the configured backend and turns each non-null
' counter value into a GenReport item added to TempItem. The backend is OLE DB through a DSN when
' ADConnectionManager.BackEndDatabase is 0, and SQL Server when it is 1. Each collector follows
' the same path: it works out a look-back window from ScheduleInterval and ScheduleUnit, then asks
' LiveBackEndInstanceNames for the instance names in that window. It then builds a column list
' from the counter dictionary keys, fills a DataTable, and walks the rows grouped by instance.
' ScheduleInterval, ScheduleUnit, TaskName and TempItem are class state that must be set before a
' collector runs. Failures are logged and not rethrown.
Imports System.Data.OleDb
Imports Hyper_V_Suite_Common

''' <summary>
''' Class is used for logic of Live Performance Data
''' </summary>
Partial Public Class LiveReport
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Length of the look-back window, counted in the unit held in ScheduleUnit.
    ''' </summary>
    Private ScheduleInterval As Integer
    ''' <summary>
    ''' Both collectors read this together with ScheduleInterval on every call, so a change to
    ''' either applies from the next collection.
    ''' </summary>
    Private ScheduleUnit As String

#Region "Retrieving  Collector Metrics via Configured Counter Values"
    ''' <summary>
    ''' Function collects the Memory counters 
    '''  </summary>
    Private Sub CollectHostMemory(ByVal DSNName As String, ByVal hMemCounters As Dictionary(Of String, String), ByVal HostName As String, ByVal IsDesktop As Boolean)
        ' Collects memory counters for HostName. It adds items to TempItem and returns nothing.
        ' Any exception is logged under "CollectHostMemory" and swallowed, so a failed run adds
        ' only what was added before the failure.
        Dim HostMemoryconur As OleDbConnection = Nothing
        Dim HostMemoryAdapter As OleDbDataAdapter = Nothing
        Dim HostMemoryDT As DataTable = Nothing
        ' Stays empty for OLE DB, so the table is plain tblHostMonitorMemory. For SQL Server it
        ' becomes the "DataCollector" resource name followed by TaskName and "_", which prefixes
        ' the table name.
        Dim vyResTableNames As String = ""
        ' Filled by LiveBackEndInstanceNames. Whether this list is empty decides which of the two
        ' row-walking branches runs below.
        Dim listObjectsCombo As List(Of String) = New List(Of String)
        Dim HostMemorySQLConn As SqlClient.SqlConnection = Nothing
        Dim HostMemorySQLAdapter As SqlClient.SqlDataAdapter = Nothing
        Try
            ' Only the values 0 and 1 are handled anywhere. Any other value leaves bConnSuccess
            ' False, so no rows are read and nothing is added.
            If ADConnectionManager.BackEndDatabase = 1 Then
                vyResTableNames = mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & TaskName & "_"
            End If
            Dim bConnSuccess As Boolean = False
            ' Uses local time, so the window bounds are written as local-time text and compared
            ' against the stored timestamps as such.
            Dim dCurrDate As DateTime = DateTime.Now
            Dim dDateMinusTime As DateTime
            ' The window starts ScheduleInterval units before now, in the unit named by ScheduleUnit. For example,
            ' "Minutes" with 5 at 10:30:00 gives 10:25:00 to 10:30:00, and both ends are
            ' inclusive. Any other unit string leaves dDateMinusTime at the DateTime default.
            If ScheduleUnit = "Seconds" Then
                dDateMinusTime = dCurrDate.AddSeconds(-ScheduleInterval)
            ElseIf ScheduleUnit = "Minutes" Then
                dDateMinusTime = dCurrDate.AddMinutes(-ScheduleInterval)
            ElseIf ScheduleUnit = "Hours" Then
                dDateMinusTime = dCurrDate.AddHours(-ScheduleInterval)
            End If

            ' Holds the instance-name query passed to LiveBackEndInstanceNames first, and is
            ' reused afterwards for the data query.
            Dim SelQuery As String = ""
            Dim strSQL As String = ""
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' The OLE DB form wraps each date in # delimiters, while the SQL Server form
                ' passes it as a quoted string. Both use the 24-hour "yyyy-MM-dd HH:mm:ss" format,
                ' so 2:05 PM is written as "14:05:00".
                SelQuery = "Select [" & "Instance Name" + "] From " + vyResTableNames + "tblHostMonitorMemory WHERE [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(HostName) & "AND [Time Stamped Recorded] >= #" + dDateMinusTime.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] <= #" + dCurrDate.ToString("yyyy-MM-dd HH:mm:ss") + "#"
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                ' The SQL Server table name is GetSQLTablesName() plus the prefix plus the base
                ' name, all inside one pair of brackets.
                SelQuery = "Select [" & "Instance Name" + "] From [" + ADConnectionManager.GetSQLTablesName() + vyResTableNames + "tblHostMonitorMemory] WHERE [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(HostName) & "AND [Time Stamped Recorded] >= " + Hyper_V_Suite_Common.mGlob.Quotes(dDateMinusTime.ToString("yyyy-MM-dd HH:mm:ss")) + " AND [Time Stamped Recorded] <= " + Hyper_V_Suite_Common.mGlob.Quotes(dCurrDate.ToString("yyyy-MM-dd HH:mm:ss")) + ""
            End If
            ' Runs before this method opens its own connection. The names it puts into
            ' listObjectsCombo decide which rows become report items.
            LiveBackEndInstanceNames(DSNName, "tblHostMonitorMemory", listObjectsCombo, SelQuery)
            ' The two fixed columns come first. With keys "Available MBytes" and "Pages.sec", the
            ' finished list is "[Instance Name],[Time Stamped Recorded],[Available
            ' MBytes],[Pagessec]".
            strSQL = "[Instance Name]" & "," & "[Time Stamped Recorded]" & ","
            For Each CounterDetails As String In hMemCounters.Keys
                Dim sCounterName As String = CounterDetails
                ' Dots are stripped here and again when the rows are read. Both places must strip
                ' the same way, because the stripped name is what indexes the DataRow.
                If sCounterName.Contains(".") Then
                    sCounterName = sCounterName.Replace(".", "")
                End If
                strSQL = strSQL & "[" & sCounterName & "],"
            Next
            ' Removes the last comma. With an empty dictionary only the two fixed columns are
            ' selected, and the loops below add no items.
            strSQL = strSQL.TrimEnd(","c)
            If ADConnectionManager.BackEndDatabase = 0 Then
                'Open the connection
                bConnSuccess = mGlob.OpenOLEDBConnection(HostMemoryconur, DSNName)
                SelQuery = "SELECT " & strSQL + "" + "From " + vyResTableNames + "tblHostMonitorMemory WHERE [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(HostName) & "AND [Time Stamped Recorded] >= #" + dDateMinusTime.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] <= #" + dCurrDate.ToString("yyyy-MM-dd HH:mm:ss") + "#"
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                bConnSuccess = Hyper_V_Suite_Common.mGlob.OpenSQLConnection(HostMemorySQLConn, ADConnectionManager.GetSQLDBName())
                SelQuery = "SELECT " & strSQL + "" + "From [" + ADConnectionManager.GetSQLTablesName() + vyResTableNames + "tblHostMonitorMemory] WHERE [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(HostName) & "AND [Time Stamped Recorded] >= " + Hyper_V_Suite_Common.mGlob.Quotes(dDateMinusTime.ToString("yyyy-MM-dd HH:mm:ss")) + " AND [Time Stamped Recorded] <= " + Hyper_V_Suite_Common.mGlob.Quotes(dCurrDate.ToString("yyyy-MM-dd HH:mm:ss")) + ""
            End If
            ' If opening the connection fails, nothing is queried and control passes straight to
            ' Finally.
            If (bConnSuccess = True) Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    HostMemoryAdapter = New OleDbDataAdapter(SelQuery, HostMemoryconur)
                    HostMemoryDT = New DataTable()
                    HostMemoryAdapter.Fill(HostMemoryDT)
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    HostMemorySQLAdapter = New SqlClient.SqlDataAdapter(SelQuery, HostMemorySQLConn)
                    HostMemoryDT = New DataTable
                    HostMemorySQLAdapter.Fill(HostMemoryDT)
                End If
                Dim HostMemoryDR() As DataRow = Nothing
                ' An empty result adds nothing, but the connection is still closed below.
                If HostMemoryDT.Rows.Count > 0 Then
                    If listObjectsCombo.Count > 0 Then
                        For Each sListItem As String In listObjectsCombo
                            ' Filters the filled table in memory by instance name. Rows whose
                            ' instance is not in the list are never reported, and a name that
                            ' appears twice in the list would add its rows twice.
                            HostMemoryDR = HostMemoryDT.Select("[" + "Instance Name" + "] =" & Hyper_V_Suite_Common.mGlob.Quotes(sListItem))
                            If HostMemoryDR.Length > 0 Then
                                For Each HostMemoryRow As DataRow In HostMemoryDR
                                    ' Converts the timestamp implicitly to Date. A DBNull here
                                    ' throws, and the error is logged, but items already added to
                                    ' TempItem stay there.
                                    Dim SnapShotTime As Date = HostMemoryRow("Time Stamped Recorded")
                                    For Each CounterDetails As String In hMemCounters.Keys
                                        Dim CounterName As String = CounterDetails
                                        If CounterName.Contains(".") Then
                                            CounterName = CounterName.Replace(".", "")
                                        End If
                                        ' Null counters are skipped, so a row can yield fewer
                                        ' items than there are counters. For example, 3 rows with
                                        ' 2 counters each and one null value give 5 items.
                                        If Not (IsDBNull(HostMemoryRow(CounterName))) Then
                                            ' Implicit conversion to Double. A value that cannot
                                            ' convert throws, and the exception is logged by the
                                            ' Catch.
                                            Dim CounterValue As Double = HostMemoryRow(CounterName)
                                            Dim obj As New GenReport()
                                            obj.HostName = HostName
                                            obj.Counter = "Memory"
                                            obj.InstanceName = sListItem
                                            ' Stores the stripped name, such as "Pagessec", rather
                                            ' than the original dictionary key.
                                            obj.CounterName = CounterName
                                            obj.TimeStamp = SnapShotTime
                                            obj.CounterValue = CounterValue
                                            TempItem.Add(obj)
                                        End If
                                    Next
                                Next
                            End If
                        Next
                    Else
                        ' When no instance names were found, only rows whose Instance Name matches
                        ' the quoted empty string are read, and every item gets an empty
                        ' InstanceName.
                        HostMemoryDR = HostMemoryDT.Select("[" + "Instance Name" + "] =" & Hyper_V_Suite_Common.mGlob.Quotes(String.Empty))
                        If HostMemoryDR.Length > 0 Then
                            For Each HostMemoryRow As DataRow In HostMemoryDR
                                Dim SnapShotTime As Date = HostMemoryRow("Time Stamped Recorded")
                                For Each CounterDetails As String In hMemCounters.Keys
                                    Dim CounterName As String = CounterDetails
                                    If CounterName.Contains(".") Then
                                        CounterName = CounterName.Replace(".", "")
                                    End If
                                    If Not (IsDBNull(HostMemoryRow(CounterName))) Then
                                        Dim CounterValue As Double = HostMemoryRow(CounterName)
                                        Dim obj As New GenReport()
                                        obj.Counter = "Memory"
                                        obj.HostName = HostName
                                        obj.InstanceName = String.Empty
                                        obj.CounterName = CounterName
                                        obj.TimeStamp = SnapShotTime
                                        obj.CounterValue = CounterValue
                                        TempItem.Add(obj)
                                    End If
                                Next
                            Next
                        End If
                    End If
                End If
                ' Closes the connection on the success path. Finally calls the same close helper
                ' again, so each helper runs twice here.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    mGlob.CloseOLEDBConnection(HostMemoryconur)
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    Hyper_V_Suite_Common.mGlob.CloseSQLConnection(HostMemorySQLConn, True)
                End If
            End If
        Catch ex As Exception
            ' Err.Number comes from the Visual Basic Err object, which is set for the caught
            ' exception. The message is logged and the method returns normally.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "CollectHostMemory")
        Finally
            ' Runs on every path, including after a failed Fill. It disposes whichever adapter and
            ' table were created, then calls the close helper for the active backend even if that
            ' connection never opened.
            If HostMemoryAdapter IsNot Nothing Then
                HostMemoryAdapter.Dispose()
                HostMemoryAdapter = Nothing
            End If
            If HostMemoryDT IsNot Nothing Then
                ' Safe to dispose because the GenReport items hold copied values, not rows of this
                ' table.
                HostMemoryDT.Dispose()
                HostMemoryDT = Nothing
            End If
            If HostMemorySQLAdapter IsNot Nothing Then
                HostMemorySQLAdapter.Dispose()
                HostMemorySQLAdapter = Nothing
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                mGlob.CloseOLEDBConnection(HostMemoryconur)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                Hyper_V_Suite_Common.mGlob.CloseSQLConnection(HostMemorySQLConn, True)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Function collects the Processor counters 
    ''' </summary>
    Private Sub CollectHostProcessor(ByVal DSNName As String, ByVal hProcessorCounters As Dictionary(Of String, String), ByVal HostName As String, ByVal IsDesktop As Boolean)
        ' Follows the same flow as CollectHostMemory against tblHostMonitorProcessor, tagging
        ' items "Processor" and logging under "CollectHostProcessor". On the OLE DB side the table
        ' name is bracketed.
        Dim hProcessorconur As OleDbConnection = Nothing
        Dim hProcessorAdapter As OleDbDataAdapter = Nothing
        Dim hProcessorDT As DataTable = Nothing
        Dim vyResTableNames As String = ""
        Dim listObjectsCombo As List(Of String) = New List(Of String)
        Dim hProcessorSQLConn As SqlClient.SqlConnection = Nothing
        Dim hProcessorSQLAdapter As SqlClient.SqlDataAdapter = Nothing
        Try
            If ADConnectionManager.BackEndDatabase = 1 Then
                vyResTableNames = mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & TaskName & "_"
            End If
            Dim bConnSuccess As Boolean = False
            Dim dCurrDate As DateTime = DateTime.Now
            Dim dDateMinusTime As DateTime
            ' Same window rule as the memory collector: with "Hours" and 2 at 13:00:00 the window
            ' runs from 11:00:00 to 13:00:00, and any other unit leaves the start at the DateTime
            ' default.
            If ScheduleUnit = "Seconds" Then
                dDateMinusTime = dCurrDate.AddSeconds(-ScheduleInterval)
            ElseIf ScheduleUnit = "Minutes" Then
                dDateMinusTime = dCurrDate.AddMinutes(-ScheduleInterval)
            ElseIf ScheduleUnit = "Hours" Then
                dDateMinusTime = dCurrDate.AddHours(-ScheduleInterval)
            End If

            Dim SelQuery As String = ""
            Dim strSQL As String = ""

            If ADConnectionManager.BackEndDatabase = 0 Then
                ' Unlike the memory query, the OLE DB table name is bracketed here, which also
                ' wraps any prefix.
                SelQuery = "Select [" & "Instance Name" + "] From [" + vyResTableNames + "tblHostMonitorProcessor] WHERE [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(HostName) & "AND [Time Stamped Recorded] >= #" + dDateMinusTime.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] <= #" + dCurrDate.ToString("yyyy-MM-dd HH:mm:ss") + "#"
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                SelQuery = "Select [" & "Instance Name" + "] From [" + ADConnectionManager.GetSQLTablesName() + vyResTableNames + "tblHostMonitorProcessor] WHERE [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(HostName) & "AND [Time Stamped Recorded] >= " + Hyper_V_Suite_Common.mGlob.Quotes(dDateMinusTime.ToString("yyyy-MM-dd HH:mm:ss")) + " AND [Time Stamped Recorded] <= " + Hyper_V_Suite_Common.mGlob.Quotes(dCurrDate.ToString("yyyy-MM-dd HH:mm:ss")) + ""
            End If
            ' Fills listObjectsCombo with the processor instances found in the window. These names
            ' then select which rows are reported.
            LiveBackEndInstanceNames(DSNName, "tblHostMonitorProcessor", listObjectsCombo, SelQuery)
            strSQL = "[Instance Name]" & "," & "[Time Stamped Recorded]" & ","
            For Each CounterDetails As String In hProcessorCounters.Keys
                Dim sCounterName As String = CounterDetails
                If sCounterName.Contains(".") Then
                    sCounterName = sCounterName.Replace(".", "")
                End If
                strSQL = strSQL & "[" & sCounterName & "],"
            Next
            ' Drops the trailing comma after the last counter column, the same way as in the
            ' memory collector.
            strSQL = strSQL.TrimEnd(","c)
            If ADConnectionManager.BackEndDatabase = 0 Then
                'Open the connection
                bConnSuccess = mGlob.OpenOLEDBConnection(hProcessorconur, DSNName)
                SelQuery = "SELECT " & strSQL + "" + "From [" + vyResTableNames + "tblHostMonitorProcessor] WHERE [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(HostName) & "AND [Time Stamped Recorded] >= #" + dDateMinusTime.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] <= #" + dCurrDate.ToString("yyyy-MM-dd HH:mm:ss") + "#"
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                bConnSuccess = Hyper_V_Suite_Common.mGlob.OpenSQLConnection(hProcessorSQLConn, ADConnectionManager.GetSQLDBName())
                SelQuery = "SELECT " & strSQL + "" + "From [" + ADConnectionManager.GetSQLTablesName() + vyResTableNames + "tblHostMonitorProcessor] WHERE [Host Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(HostName) & "AND [Time Stamped Recorded] >= " + Hyper_V_Suite_Common.mGlob.Quotes(dDateMinusTime.ToString("yyyy-MM-dd HH:mm:ss")) + " AND [Time Stamped Recorded] <= " + Hyper_V_Suite_Common.mGlob.Quotes(dCurrDate.ToString("yyyy-MM-dd HH:mm:ss")) + ""
            End If
            ' A failed open skips the query, and Finally still calls the close helper.
            If (bConnSuccess = True) Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    hProcessorAdapter = New OleDbDataAdapter(SelQuery, hProcessorconur)
                    hProcessorDT = New DataTable()
                    hProcessorAdapter.Fill(hProcessorDT)
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    hProcessorSQLAdapter = New SqlClient.SqlDataAdapter(SelQuery, hProcessorSQLConn)
                    hProcessorDT = New DataTable
                    hProcessorSQLAdapter.Fill(hProcessorDT)
                End If
                Dim HostProcessorDR() As DataRow = Nothing
                If hProcessorDT.Rows.Count > 0 Then
                    If listObjectsCombo.Count > 0 Then
                        For Each sListItem As String In listObjectsCombo
                            ' Only rows whose Instance Name equals this list entry are turned into
                            ' items for it.
                            HostProcessorDR = hProcessorDT.Select("[" + "Instance Name" + "] =" & Hyper_V_Suite_Common.mGlob.Quotes(sListItem))
                            If HostProcessorDR.Length > 0 Then
                                For Each HostProcessorRow As DataRow In HostProcessorDR
                                    Dim SnapShotTime As Date = HostProcessorRow("Time Stamped Recorded")
                                    For Each CounterDetails As String In hProcessorCounters.Keys
                                        Dim CounterName As String = CounterDetails
                                        If CounterName.Contains(".") Then
                                            CounterName = CounterName.Replace(".", "")
                                        End If
                                        ' Skips DBNull counter values. Each remaining value
                                        ' becomes one GenReport carrying the row's timestamp.
                                        If Not (IsDBNull(HostProcessorRow(CounterName))) Then
                                            Dim CounterValue As Double = HostProcessorRow(CounterName)
                                            Dim obj As New GenReport()
                                            obj.Counter = "Processor"
                                            obj.HostName = HostName
                                            obj.InstanceName = sListItem
                                            obj.CounterName = CounterName
                                            obj.TimeStamp = SnapShotTime
                                            obj.CounterValue = CounterValue
                                            TempItem.Add(obj)
                                        End If
                                    Next
                                Next
                            End If
                        Next
                    Else
                        ' Used when the instance list is empty. It reads only rows that match the
                        ' quoted empty name and reports them with an empty InstanceName.
                        HostProcessorDR = hProcessorDT.Select("[" + "Instance Name" + "] =" & Hyper_V_Suite_Common.mGlob.Quotes(String.Empty))
                        If HostProcessorDR.Length > 0 Then
                            For Each HostProcessorRow As DataRow In HostProcessorDR
                                Dim SnapShotTime As Date = HostProcessorRow("Time Stamped Recorded")
                                For Each CounterDetails As String In hProcessorCounters.Keys
                                    Dim CounterName As String = CounterDetails
                                    If CounterName.Contains(".") Then
                                        CounterName = CounterName.Replace(".", "")
                                    End If
                                    If Not (IsDBNull(HostProcessorRow(CounterName))) Then
                                        Dim CounterValue As Double = HostProcessorRow(CounterName)
                                        Dim obj As New GenReport()
                                        obj.Counter = "Processor"
                                        obj.HostName = HostName
                                        obj.InstanceName = String.Empty
                                        obj.CounterName = CounterName
                                        obj.TimeStamp = SnapShotTime
                                        obj.CounterValue = CounterValue
                                        TempItem.Add(obj)
                                    End If
                                Next
                            Next
                        End If
                    End If
                End If
                ' On the success path the adapter reference is cleared before closing, so Finally
                ' finds it Nothing and does not call Dispose on it.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    hProcessorAdapter = Nothing
                    mGlob.CloseOLEDBConnection(hProcessorconur)
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    hProcessorSQLAdapter = Nothing
                    Hyper_V_Suite_Common.mGlob.CloseSQLConnection(hProcessorSQLConn, True)
                End If
            End If
        Catch ex As Exception
            ' Logs and swallows the error. Items added to TempItem before the failure remain.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "CollectHostProcessor")
        Finally
            ' Runs on every path. It disposes any adapter still referenced and the table, then
            ' closes the connection for the active backend again.
            If hProcessorAdapter IsNot Nothing Then
                hProcessorAdapter.Dispose()
                hProcessorAdapter = Nothing
            End If
            If hProcessorDT IsNot Nothing Then
                hProcessorDT.Dispose()
                hProcessorDT = Nothing
            End If
            If hProcessorSQLAdapter IsNot Nothing Then
                hProcessorSQLAdapter.Dispose()
                hProcessorSQLAdapter = Nothing
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                mGlob.CloseOLEDBConnection(hProcessorconur)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                Hyper_V_Suite_Common.mGlob.CloseSQLConnection(hProcessorSQLConn, True)
            End If
        End Try
    End Sub
#End Region

End Class
