' Pulls recent host network and storage counter readings for one host from the monitoring database
' and appends each non-null reading as a GenReport to the shared TempItem collection. Both methods
' share one flow. They build a look-back window from VmTime and VmType, ask
' LiveBackEndInstanceNames for the instance names in that window, and build a column list from the
' dictionary keys. They then query either the OLE DB file (BackEndDatabase 0) or SQL Server
' (BackEndDatabase 1) and fan each row out into one record per counter. VmTime and VmType must be
' set before either method runs. Failures are logged, not rethrown.
Imports Pelvera.Common
Imports Pelvera.Common.Logger
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common.mGlob
Imports Pelvera.Hyper_V.Monitor.Analyzer
Imports Hyper_V_Suite_Common

''' <summary>
''' Interaction logic for LiveReport.xaml
''' </summary>
Partial Public Class LiveReport
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Length of the look-back window, counted in the unit named by VmType. It is negated before
    ''' use, so a positive value reaches back from now.
    ''' </summary>
    Private VmTime As Integer
    ''' <summary>
    ''' Unit for VmTime. Only "Seconds", "Minutes" and "Hours" are matched, and the match is exact
    ''' and case-sensitive.
    ''' </summary>
    Private VmType As String
    ''' <summary>
    ''' HostNetwork supplies the counter column names through its keys; its values are not read.
    ''' Results go into TempItem and nothing is returned, so callers read TempItem afterwards. The
    ''' body is mirrored by CollectHostStorage, so a change to the query or row mapping here usually
    ''' needs the same change there.
    ''' </summary>
    Private Sub CollectHostNetwork(ByVal DBPath As String, ByVal HostNetwork As Dictionary(Of String, String), ByVal hstname As String, ByVal ConnVirtualize As Boolean)
        Dim connected = False
        Dim dtNow As DateTime
        Dim Dateprevtime As DateTime
        Dim sql As String = ""
        Dim sqlInstance As String
        sqlInstance = ""
        Dim Table_Name As String = ""
        Dim oleAdpt As OleDbDataAdapter = Nothing
        Dim oleConn As OleDbConnection = Nothing
        Dim Dtset As DataTable = Nothing
        Dim VmName As String = ""
        Dim InstanceName As New List(Of String)
        Dim Sqlconn As SqlClient.SqlConnection = Nothing
        Dim Sqladpt As SqlClient.SqlDataAdapter = Nothing
        Dim dtRows As DataRow()
        Try
            ' Only the SQL Server backend prefixes table names with the collector resource name,
            ' TaskName and an underscore. For the OLE DB backend, Table_Name stays empty and the
            ' table is plain tblHostMonitorNetwork.
            If ADConnectionManager.BackEndDatabase = 1 Then
                Table_Name = String.Concat(GObj_Monitor_DataHandler.GetTableResName("DataCollector"), TaskName, "_")
            End If

            ' Example: with VmType "Minutes", VmTime 5 and a current time of 10:30:00, the window
            ' runs from 10:25:00 to 10:30:00 inclusive. For any other VmType, Dateprevtime keeps
            ' its default DateTime value, so the lower bound formats as 0001-01-01 00:00:00.
            dtNow = DateTime.Now
            If VmType = "Seconds" Then
                Dateprevtime = dtNow.AddSeconds(-VmTime)
            ElseIf VmType = "Minutes" Then
                Dateprevtime = dtNow.AddMinutes(-VmTime)
            ElseIf VmType = "Hours" Then
                Dateprevtime = dtNow.AddHours(-VmTime)
            End If
            Dim sqlDistinctInstance As String = ""
            ' This query uses the same host and window as the main query below, so the instance
            ' list matches the rows fetched. Access needs #-delimited date literals, while SQL
            ' Server gets the same yyyy-MM-dd HH:mm:ss text as a quoted string.
            If ADConnectionManager.BackEndDatabase = 0 Then
                sqlDistinctInstance = "Select [Instance Name] From [" & Table_Name & "tblHostMonitorNetwork] WHERE [Host Name] =" + Quotes(hstname) & "AND [Time Stamped Recorded] >= #" + Dateprevtime.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] <= #" + dtNow.ToString("yyyy-MM-dd HH:mm:ss") + "#"
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                sqlDistinctInstance = "Select [Instance Name] From [" + ADConnectionManager.GetSQLTablesName() & Table_Name & "tblHostMonitorNetwork] WHERE [Host Name] =" + Quotes(hstname) & "AND [Time Stamped Recorded] >= " + Quotes(Dateprevtime.ToString("yyyy-MM-dd HH:mm:ss")) + " AND [Time Stamped Recorded] <= " + Quotes(dtNow.ToString("yyyy-MM-dd HH:mm:ss")) + ""
            End If
            ' Fills InstanceName with the instance names found for this table and window. The
            ' loops below use this list to decide which rows become report records.
            LiveBackEndInstanceNames(DBPath, "tblHostMonitorNetwork", InstanceName, sqlDistinctInstance)
            sqlInstance = "[Instance Name],[Time Stamped Recorded],"
            ' Dots are removed from each key to form the column name. For example, a key "A.B"
            ' selects column [AB]. The same stripping is repeated when reading rows, so both
            ' places must stay in step.
            For Each P In HostNetwork.Keys
                Dim Process = P
                If Process.Contains(".") = True Then
                    Process = Process.Replace(".", "")
                End If
                sqlInstance += "[" & Process & "]" & ","
            Next
            ' Removes the trailing comma. With an empty dictionary, only [Instance Name] and [Time
            ' Stamped Recorded] are selected, and no counter records are produced.
            sqlInstance = sqlInstance.TrimEnd(","c)
            ' The connection is opened before the SQL text is built. The result of the open
            ' decides below whether any query runs at all.
            If ADConnectionManager.BackEndDatabase = 0 Then
                connected = OpenOLEDBConnection(oleConn, DBPath)
                sql = "SELECT " & sqlInstance & "From [" & Table_Name & "tblHostMonitorNetwork] WHERE [Host Name] = ? AND [Time Stamped Recorded] >= #" + Dateprevtime.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] <= #" + dtNow.ToString("yyyy-MM-dd HH:mm:ss") + "#"
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                connected = Hyper_V_Suite_Common.mGlob.OpenSQLConnection(Sqlconn, ADConnectionManager.GetSQLDBName())
                sql = "SELECT " & sqlInstance & "From [" + ADConnectionManager.GetSQLTablesName() & Table_Name & "tblHostMonitorNetwork] WHERE [Host Name] = @HostName AND [Time Stamped Recorded] >= " + Quotes(Dateprevtime.ToString("yyyy-MM-dd HH:mm:ss")) + " AND [Time Stamped Recorded] <= " + Quotes(dtNow.ToString("yyyy-MM-dd HH:mm:ss")) + ""
            End If
            Dim RecordedTime As DateTime
            Dim LocalValue As Double
            ' If the connection fails to open, the method ends without adding records and without
            ' logging anything.
            If connected = True Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    oleAdpt = New OleDbDataAdapter(sql, oleConn)
                    ' The host name is bound as a parameter rather than spliced into the text. OLE
                    ' DB matches "?" by position, while SqlClient matches @HostName by name. A
                    ' Nothing host name is sent as an empty string.
                    oleAdpt.SelectCommand.Parameters.AddWithValue("?", If(hstname, String.Empty))
                    Dtset = New DataTable()
                    oleAdpt.Fill(Dtset)
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    Sqladpt = New SqlClient.SqlDataAdapter(sql, Sqlconn)
                    Sqladpt.SelectCommand.Parameters.AddWithValue("@HostName", If(hstname, String.Empty))
                    Dtset = New DataTable()
                    Sqladpt.Fill(Dtset)
                End If
                dtRows = Nothing
                Dim pInstance As New List(Of String)
                ' The query result is read and filtered in memory with DataTable.Select, so the
                ' database is hit only once per call, however many instances there are.
                If Dtset.Rows.Count > 0 Then
                    If InstanceName.Count > 0 Then
                        For Each ins As String In InstanceName
                            ' Only rows whose Instance Name matches a name from the instance list
                            ' are used. Rows for any other instance are skipped. A row counted
                            ' under two identical list entries is emitted twice.
                            dtRows = Dtset.Select("[Instance Name] =" + Quotes(ins))
                            If dtRows.Length > 0 Then
                                For Each returnDataRow As DataRow In dtRows
                                    RecordedTime = CDate(returnDataRow("Time Stamped Recorded"))
                                    For Each P As String In HostNetwork.Keys
                                        Dim Process = P
                                        If Process.Contains(".") = True Then
                                            Process = Process.Replace(".", "")
                                        End If
                                        ' Each row produces one record per counter key whose cell
                                        ' is not DBNull. For example, 2 instances with 3 rows each
                                        ' and 4 counters give at most 24 records. A value that
                                        ' CDbl cannot convert throws, and the records already
                                        ' added stay in TempItem.
                                        If Not IsDBNull(returnDataRow.Item(Process)) Then
                                            LocalValue = CDbl(returnDataRow.Item(Process))
                                            Dim objGenReport As New GenReport
                                            objGenReport.Counter = "Network"
                                            objGenReport.HostName = hstname
                                            objGenReport.InstanceName = ins
                                            objGenReport.CounterName = Process
                                            objGenReport.TimeStamp = RecordedTime
                                            objGenReport.CounterValue = LocalValue
                                            ' TempItem is shared state outside this method;
                                            ' records are appended to it and never cleared here.
                                            TempItem.Add(objGenReport)
                                        End If
                                    Next
                                Next
                            End If
                        Next
                    Else
                        ' With no known instance names, only rows with an empty Instance Name are
                        ' kept. These are treated as host-wide readings and recorded with an empty
                        ' InstanceName.
                        dtRows = Dtset.Select("[Instance Name] =" + Quotes(String.Empty))
                        If dtRows.Length > 0 Then
                            For Each returnDataRow As DataRow In dtRows
                                RecordedTime = CDate(returnDataRow("Time Stamped Recorded"))
                                For Each P As String In HostNetwork.Keys
                                    Dim Process = P
                                    If Process.Contains(".") = True Then
                                        Process = Process.Replace(".", "")
                                    End If
                                    If Not IsDBNull(returnDataRow.Item(Process)) Then
                                        LocalValue = CDbl(returnDataRow.Item(Process))
                                        Dim objGenReport As New GenReport
                                        objGenReport.Counter = "Network"
                                        objGenReport.HostName = hstname
                                        objGenReport.InstanceName = String.Empty
                                        objGenReport.CounterName = Process
                                        objGenReport.TimeStamp = RecordedTime
                                        objGenReport.CounterValue = LocalValue
                                        TempItem.Add(objGenReport)
                                    End If
                                Next
                            Next
                        End If
                    End If
                End If
                ' The connection is closed through the matching backend helper on the normal path.
                ' Setting the adapter to Nothing means the Finally block disposes it only after an
                ' exception.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    oleAdpt = Nothing
                    CloseOLEDBConnection(oleConn)
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    Sqladpt = Nothing
                    Hyper_V_Suite_Common.mGlob.CloseSQLConnection(Sqlconn, True)
                End If
            End If

        Catch ex As Exception
            ' Exceptions are swallowed after logging, so a caller cannot tell a failed read from
            ' an empty window except through the log.
            WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "CollectHostNetwork")
        Finally
            ' Runs on both the success and failure paths and disposes whichever objects are still
            ' referenced. Each variable is checked for Nothing first, because the backend not in
            ' use never creates its objects.
            If Not oleAdpt Is Nothing Then oleAdpt.Dispose() : oleAdpt = Nothing
            If Not oleConn Is Nothing Then oleConn.Dispose() : oleConn = Nothing
            If Not Sqlconn Is Nothing Then Sqlconn.Dispose() : Sqlconn = Nothing
            If Not Dtset Is Nothing Then Dtset.Dispose() : Dtset = Nothing
            If Not Sqladpt Is Nothing Then Sqladpt.Dispose() : Sqladpt = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as CollectHostNetwork, but against tblHostMonitorStorage, with records tagged
    ''' "Storage" and column names taken from HostStorage's keys.
    ''' </summary>
    Private Sub CollectHostStorage(ByVal DBPath As String, ByVal HostStorage As Dictionary(Of String, String), ByVal hstname As String, ByVal ConnVirtualize As Boolean)
        Dim connected = False
        Dim dtNow As DateTime
        Dim Dateprevtime As DateTime
        Dim sql As String = ""
        Dim sqlInstance As String
        sqlInstance = ""
        Dim Table_Name As String = ""
        Dim oleAdpt As OleDbDataAdapter = Nothing
        Dim oleConn As OleDbConnection = Nothing
        Dim Dtset As DataTable = Nothing

        Dim VmName As String = ""
        Dim InstanceName As New List(Of String)

        Dim Sqlconn As SqlClient.SqlConnection = Nothing
        Dim Sqladpt As SqlClient.SqlDataAdapter = Nothing
        Dim dtRows As DataRow()
        Try
            If ADConnectionManager.BackEndDatabase = 1 Then
                ' The SQL Server table prefix is built exactly as in the network method, so both
                ' tables come from the same collector task.
                Table_Name = String.Concat(GObj_Monitor_DataHandler.GetTableResName("DataCollector"), TaskName, "_")
            End If

            dtNow = DateTime.Now
            ' An unrecognized VmType leaves the lower bound at the default DateTime, exactly as in
            ' the network method.
            If VmType = "Seconds" Then
                Dateprevtime = dtNow.AddSeconds(-VmTime)
            ElseIf VmType = "Minutes" Then
                Dateprevtime = dtNow.AddMinutes(-VmTime)
            ElseIf VmType = "Hours" Then
                Dateprevtime = dtNow.AddHours(-VmTime)
            End If
            Dim sqlDistinctInstance As String = ""
            If ADConnectionManager.BackEndDatabase = 0 Then
                sqlDistinctInstance = "Select [Instance Name] From [" & Table_Name & "tblHostMonitorStorage] WHERE [Host Name] =" + Quotes(hstname) & "AND [Time Stamped Recorded] >= #" + Dateprevtime.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] <= #" + dtNow.ToString("yyyy-MM-dd HH:mm:ss") + "#"
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                sqlDistinctInstance = "Select [Instance Name] From [" + ADConnectionManager.GetSQLTablesName() & Table_Name & "tblHostMonitorStorage] WHERE [Host Name] =" + Quotes(hstname) & "AND [Time Stamped Recorded] >= " + Quotes(Dateprevtime.ToString("yyyy-MM-dd HH:mm:ss")) + " AND [Time Stamped Recorded] <= " + Quotes(dtNow.ToString("yyyy-MM-dd HH:mm:ss")) + ""
            End If
            ' The instance list is looked up against the storage table, so it can differ from the
            ' network instances for the same host.
            LiveBackEndInstanceNames(DBPath, "tblHostMonitorStorage", InstanceName, sqlDistinctInstance)
            sqlInstance = "[Instance Name],[Time Stamped Recorded],"
            ' The dot stripping here must match the stripping in the row loops below, or the
            ' column lookups fail and the whole call is logged as an error.
            For Each P In HostStorage.Keys
                Dim Process = P
                If Process.Contains(".") = True Then
                    Process = Process.Replace(".", "")
                End If
                sqlInstance += "[" & Process & "]" & ","
            Next
            sqlInstance = sqlInstance.TrimEnd(","c)
            If ADConnectionManager.BackEndDatabase = 0 Then
                connected = OpenOLEDBConnection(oleConn, DBPath)
                ' The host is parameterized here too, while the window bounds are embedded as
                ' literals built from the same dtNow captured above.
                sql = "SELECT " & sqlInstance & "From [" & Table_Name & "tblHostMonitorStorage] WHERE [Host Name] = ? AND [Time Stamped Recorded] >= #" + Dateprevtime.ToString("yyyy-MM-dd HH:mm:ss") + "# AND [Time Stamped Recorded] <= #" + dtNow.ToString("yyyy-MM-dd HH:mm:ss") + "#"
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                connected = Hyper_V_Suite_Common.mGlob.OpenSQLConnection(Sqlconn, ADConnectionManager.GetSQLDBName())
                sql = "SELECT " & sqlInstance & "From [" + ADConnectionManager.GetSQLTablesName() & Table_Name & "tblHostMonitorStorage] WHERE [Host Name] = @HostName AND [Time Stamped Recorded] >= " + Quotes(Dateprevtime.ToString("yyyy-MM-dd HH:mm:ss")) + " AND [Time Stamped Recorded] <= " + Quotes(dtNow.ToString("yyyy-MM-dd HH:mm:ss")) + ""
            End If
            Dim RecordedTime As DateTime
            Dim LocalValue As Double
            If connected = True Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    oleAdpt = New OleDbDataAdapter(sql, oleConn)
                    oleAdpt.SelectCommand.Parameters.AddWithValue("?", If(hstname, String.Empty))
                    Dtset = New DataTable()
                    oleAdpt.Fill(Dtset)
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    Sqladpt = New SqlClient.SqlDataAdapter(sql, Sqlconn)
                    Sqladpt.SelectCommand.Parameters.AddWithValue("@HostName", If(hstname, String.Empty))
                    Dtset = New DataTable()
                    Sqladpt.Fill(Dtset)
                End If
                dtRows = Nothing
                Dim pInstance As New List(Of String)
                If Dtset.Rows.Count > 0 Then
                    If InstanceName.Count > 0 Then
                        For Each ins As String In InstanceName
                            ' Only instances returned by LiveBackEndInstanceNames are reported;
                            ' rows for any other instance name are ignored.
                            dtRows = Dtset.Select("[Instance Name] =" + Quotes(ins))
                            If dtRows.Length > 0 Then
                                For Each returnDataRow As DataRow In dtRows
                                    RecordedTime = CDate(returnDataRow("Time Stamped Recorded"))
                                    For Each P As String In HostStorage.Keys
                                        Dim Process = P
                                        If Process.Contains(".") = True Then
                                            Process = Process.Replace(".", "")
                                        End If
                                        If Not IsDBNull(returnDataRow.Item(Process)) Then
                                            LocalValue = CDbl(returnDataRow.Item(Process))
                                            Dim objGenReport As New GenReport
                                            ' The "Storage" tag is what separates these records
                                            ' from the network ones in the shared TempItem
                                            ' collection.
                                            objGenReport.Counter = "Storage"
                                            objGenReport.HostName = hstname
                                            objGenReport.CounterName = Process
                                            objGenReport.InstanceName = ins
                                            objGenReport.TimeStamp = RecordedTime
                                            objGenReport.CounterValue = LocalValue
                                            TempItem.Add(objGenReport)
                                        End If
                                    Next
                                Next
                            End If
                        Next
                    Else
                        ' This fallback applies only when the instance lookup returns nothing;
                        ' rows are then matched on an empty instance name.
                        dtRows = Dtset.Select("[Instance Name] =" + Quotes(String.Empty))
                        If dtRows.Length > 0 Then
                            For Each returnDataRow As DataRow In dtRows
                                RecordedTime = CDate(returnDataRow("Time Stamped Recorded"))
                                For Each P As String In HostStorage.Keys
                                    Dim Process = P
                                    If Process.Contains(".") = True Then
                                        Process = Process.Replace(".", "")
                                    End If
                                    If Not IsDBNull(returnDataRow.Item(Process)) Then
                                        LocalValue = CDbl(returnDataRow.Item(Process))
                                        Dim objGenReport As New GenReport
                                        objGenReport.Counter = "Storage"
                                        objGenReport.HostName = hstname
                                        objGenReport.CounterName = Process
                                        objGenReport.InstanceName = String.Empty
                                        objGenReport.TimeStamp = RecordedTime
                                        objGenReport.CounterValue = LocalValue
                                        TempItem.Add(objGenReport)
                                    End If
                                Next
                            Next
                        End If
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    oleAdpt = Nothing
                    CloseOLEDBConnection(oleConn)
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    Sqladpt = Nothing
                    ' Closes through the shared helper before the Finally block disposes the
                    ' connection object.
                    Hyper_V_Suite_Common.mGlob.CloseSQLConnection(Sqlconn, True)
                End If
            End If
        Catch ex As Exception
            ' The method name logged here tells storage failures apart from network failures.
            WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "CollectHostStorage")
        Finally
            ' Disposal mirrors the network method, covering whichever backend's objects were
            ' created.
            If Not oleAdpt Is Nothing Then oleAdpt.Dispose() : oleAdpt = Nothing
            If Not oleConn Is Nothing Then oleConn.Dispose() : oleConn = Nothing
            If Not Sqlconn Is Nothing Then Sqlconn.Dispose() : Sqlconn = Nothing
            If Not Dtset Is Nothing Then Dtset.Dispose() : Dtset = Nothing
            If Not Sqladpt Is Nothing Then Sqladpt.Dispose() : Sqladpt = Nothing
        End Try
    End Sub
End Class
