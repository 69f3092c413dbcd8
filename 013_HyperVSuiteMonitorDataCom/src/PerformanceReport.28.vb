' Builds day-of-week summary rows for hosts or VMs and writes them to a main table. Each selected
' counter is averaged per weekday from a day-of-week table, the results are put into a DataTable,
' and that table is handed to FillVMSummaryDataTableinDB. The aggregation checks
' ADConnectionManager's back-end choice before every query, opens and closes a connection for each
' counter, and collects chart points in the shared Valuelist, which it returns. Progress goes to
' objProcessingDlg, one step per weekday for each host. Three store helpers follow one pattern for
' a single counter value with its host, VM, instance and period key: for Access, open an empty
' recordset to get the schema, add one record, fill the key columns, update and close; otherwise
' call a SQL counterpart.
Imports OleDb
Imports Microsoft.VisualBasic.MsgBoxResult
Imports Hyper_V_Suite_Common

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

#Region "Member Variables "
#End Region

    ''' <summary>
    ''' Produces one output row per host or VM and weekday, or per matching instance and weekday
    ''' when instances are selected, with one Double column for each counter in ObjCounters.
    ''' ObjCounters is enumerated late-bound, and each item must expose a Key that holds the counter
    ''' name. Any exception is logged and swallowed, so the caller still receives Valuelist,
    ''' possibly only partly filled. Nothing is written to MainTableName if the failure comes before
    ''' FillVMSummaryDataTableinDB.
    ''' </summary>
    Private Function AggregateVMSummaryByDayofWeek(ByVal DHostlst As List(Of PerformanceCollection), ByVal Instancelst As List(Of CounterInstance), ByVal ObjCounters As Object, ByVal IsFromVM As Boolean, ByVal MainTableName As String, ByVal dayWeekTableName As String) As Object

        ' Counts the rows added to DBDataTable across all hosts and weekdays. Together with
        ' InsertColCounter it decides whether a counter value starts a new row or fills the last
        ' one; RowValue - 1 is always the index of the last row added.
        Dim RowValue As Integer = 0

        ' Reset to False at the start of each row group (each weekday, and also each matching
        ' instance). The first counter value in the group sets it to True and increments
        ' InsertColCounter once for that group.
        Dim Isnewrowcreated As Boolean
        ' Receives the single-row AVG result of each query. It is replaced with a fresh table
        ' before every query, so an earlier result is never read twice.
        Dim VMPerformanceDataTable As New DataTable
        Dim strSQL As String = ""


        ' Connection values
        Dim ObjDBConnection As Object = Nothing
        Dim objRs As Object = Nothing
        Dim valueChanged As Boolean = False
        Dim PassthroughCounter As Boolean = False


        ' Output table passed to FillVMSummaryDataTableinDB. Its first four columns are fixed text
        ' columns, and the counter columns follow in the order counters are first seen. That order
        ' matters because Rows.Add below fills columns by position.
        Dim DBDataTable As New DataTable

        ' Number of weekdays finished for the current host, used only as the progress position; it
        ' is reset to 0 for each host.
        Dim ColumnCounter As Integer
        Dim countercolumn As String
        ' Counts the row groups begun. When a group begins it becomes RowValue + 1, which forces a
        ' row to be added. After that it equals RowValue, so later counters in the same group
        ' update the last row instead of adding one.
        Dim InsertColCounter As Integer
        ' Fixed Monday-to-Sunday order. Each string is both the value matched against the
        ' [Weekday] column and the text written to the summary column, so it must match what the
        ' day-of-week table stores.
        Dim WeekList As New List(Of String)

        Dim selectStatement As String


        '<2008-10-24>
        Dim VMName As String = String.Empty
        Dim TaskName As String = String.Empty

        Dim strTmpCounterName As String

        '</2008-10-24>


        Try

            WeekList.Add("Monday")
            WeekList.Add("Tuesday")
            WeekList.Add("Wednesday")
            WeekList.Add("Thursday")
            WeekList.Add("Friday")
            WeekList.Add("Saturday")
            WeekList.Add("Sunday")

            ' DBDataTable is new here, so these checks always add the four key columns, in this
            ' order. The positional Rows.Add calls below depend on this order.
            If DBDataTable.Columns.Contains("Host Name") = False Then
                DBDataTable.Columns.Add("Host Name", GetType(String))
            End If

            If DBDataTable.Columns.Contains("VM Name") = False Then
                DBDataTable.Columns.Add("VM Name", GetType(String))
            End If

            If DBDataTable.Columns.Contains("Hard Disk Name") = False Then
                DBDataTable.Columns.Add("Hard Disk Name", GetType(String))
            End If


            If DBDataTable.Columns.Contains("Summarize(By Day of week)") = False Then
                DBDataTable.Columns.Add("Summarize(By Day of week)", GetType(String))
            End If

            '<2008-10-24>
            Dim strHostName As String = ""

            ' Each entry of DHostlst is summarized separately, but rows from all entries go into
            ' the same DBDataTable and share the RowValue and InsertColCounter counters.
            For Each objperf As PerformanceCollection In DHostlst
                ColumnCounter = 0

                ' With IsFromVM, the entry's VM name is used both in the instance match and as the
                ' [VM Name] query parameter. Otherwise only the host name is taken from the entry,
                ' and VMName is not assigned in this branch.
                If IsFromVM = True Then
                    VMName = (objperf.VMName)
                    strHostName = objperf.HostName
                    TaskName = objperf.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Day of Week summarize report for Selected VM " & Quotes(VMName) & Space(1) & "in" & Space(1) & Quotes(strHostName) & "...")
                Else
                    strHostName = objperf.HostName
                    TaskName = (objperf.TaskName)
                    objProcessingDlg.SetReportDescription("Aggregating Day of Week summarize report for Host " & Quotes(strHostName) & Space(1) & "...")
                End If
                '</2008-01-24>

                'assigning counter count to loop count
                Dim CounterCount As Integer = WeekList.Count

                'Setting Maximum Progress bar Count
                objProcessingDlg.SetMaxProgressBarValue(CounterCount)

                ' Seven passes per host, one per weekday. Progress is set before that weekday's
                ' queries run, so it shows 0 of 7 while Monday is being read.
                For Each weekday As String In WeekList

                    objProcessingDlg.SetProgress(ColumnCounter, CounterCount)

                    Isnewrowcreated = False

                    'If Instance names are selected to show
                    If Instancelst.Count > 0 Then

                        ' An instance qualifies when its host name or its VM name matches the
                        ' current entry, ignoring case. Because Or does not short-circuit, both
                        ' comparisons always run, and an instance on another host still qualifies
                        ' if its VM name matches.
                        For Each instance As CounterInstance In Instancelst
                            'Checking Whether Selected Instances from UI matches the instance name in the database and inserting to the data table
                            If String.Equals(strHostName, instance.HostName, StringComparison.InvariantCultureIgnoreCase) = True Or String.Equals(VMName, instance.VMName, StringComparison.InvariantCultureIgnoreCase) = True Then

                                ' Starting a new row group for each instance gives every matching
                                ' instance its own row for the same weekday.
                                Isnewrowcreated = False

                                'UI you selected each counter for showing
                                For Each strCounter In ObjCounters


                                    ' strCounter is late-bound, so Key is resolved at run time. An
                                    ' item without Key throws, and the outer Catch then ends the
                                    ' whole aggregation.
                                    countercolumn = strCounter.Key

                                    strTmpCounterName = countercolumn

                                    ' Example: "Memory\Available MBytes" becomes "Memory Available
                                    ' MBytes". The Contains test skips the replacements only when
                                    ' none of the three characters occurs.
                                    If strTmpCounterName.Contains(".") = True Or strTmpCounterName.Contains("\") = True Or strTmpCounterName.Contains("/") = True Then
                                        strTmpCounterName = strTmpCounterName.Replace(".", " ")
                                        strTmpCounterName = strTmpCounterName.Replace("\", " ")
                                        strTmpCounterName = strTmpCounterName.Replace("/", " ")
                                    End If


                                    'Adding Column to data table
                                    If DBDataTable.Columns.Contains(strTmpCounterName) = False Then
                                        ' The column is added the first time a counter is met, so
                                        ' counter columns follow the ObjCounters order of the
                                        ' first group processed.
                                        DBDataTable.Columns.Add(strTmpCounterName, GetType(Double))
                                    End If

                                    'Clear data table
                                    VMPerformanceDataTable = New DataTable

                                    'SQL Query
                                    selectStatement = "Select AVG([" & strTmpCounterName & "]) AS TEST From  [" & dayWeekTableName & "]  Where [Host Name] = @HostName AND [VM Name] = @VMName AND [Hard Disk Name] = @InstanceName AND [Weekday] = @Weekday"

                                    ' Column and table names cannot be passed as parameters, so
                                    ' they are bracketed into the text, while host, VM, instance
                                    ' and weekday go in as parameters. AVG without GROUP BY
                                    ' returns exactly one row, and its value is NULL when no rows
                                    ' match.
                                    strSQL = selectStatement

                                    ' Only Access and SQL Server are handled. For any other back
                                    ' end no query runs, the result table stays empty, and the
                                    ' counter adds nothing for this group.
                                    If (ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access) Then ' Microsoft JET

                                        ' A connection string built from PerformanceDB lets the
                                        ' adapter open and close its own connection during Fill.
                                        Dim strConnectionString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB

                                        Dim oDataAdapter As New OleDbDataAdapter(strSQL, strConnectionString)
                                        ' OleDb binds parameters by position, not by name, so they
                                        ' are added in the order their markers appear in the SQL
                                        ' text. A Nothing host, VM or instance name is sent as an
                                        ' empty string.
                                        oDataAdapter.SelectCommand.Parameters.AddWithValue("@HostName", If(strHostName, String.Empty))
                                        oDataAdapter.SelectCommand.Parameters.AddWithValue("@VMName", If(VMName, String.Empty))
                                        oDataAdapter.SelectCommand.Parameters.AddWithValue("@InstanceName", If(instance.InstanceName, String.Empty))
                                        oDataAdapter.SelectCommand.Parameters.AddWithValue("@Weekday", weekday)
                                        Dim ocb As New OleDbCommandBuilder(oDataAdapter)

                                        'Getting Datatable to ds1 dataset
                                        oDataAdapter.Fill(VMPerformanceDataTable)

                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then

                                        ' Open the connection
                                        mGlob.OpenSQLConnection(ObjDBConnection, ADConnectionManager.GetSQLDBName())
                                        ' The Finally closes the connection opened just above even
                                        ' when the query fails, before the exception reaches the
                                        ' outer Catch.
                                        Try

                                            'SQL DB Command Object
                                            Dim oDataCommand As New SqlClient.SqlCommand(strSQL, ObjDBConnection)
                                            ' SqlClient binds parameters by name, so these names
                                            ' must match the @ markers in the text exactly.
                                            oDataCommand.Parameters.AddWithValue("@HostName", If(strHostName, String.Empty))
                                            oDataCommand.Parameters.AddWithValue("@VMName", If(VMName, String.Empty))
                                            oDataCommand.Parameters.AddWithValue("@InstanceName", If(instance.InstanceName, String.Empty))
                                            oDataCommand.Parameters.AddWithValue("@Weekday", weekday)
                                            Dim oDataAdapter As New SqlClient.SqlDataAdapter(oDataCommand)

                                            'Getting Datatable
                                            oDataAdapter.Fill(VMPerformanceDataTable)

                                        Finally
                                            ' Close the connection
                                            mGlob.CloseSQLConnection(ObjDBConnection, False)
                                        End Try
                                    End If

                                    ' The aggregate returns one row, so this loop runs once per
                                    ' counter. A NULL average, meaning no data for that weekday,
                                    ' is stored as 0.0 rather than skipped, so every group still
                                    ' gets its row.
                                    If VMPerformanceDataTable.Rows.Count > 0 Then

                                        For Each row As DataRow In VMPerformanceDataTable.Rows

                                            'If value is NULL
                                            If IsDBNull(row(0)) = False Then

                                                'Check whether summarizing counter/column is getting the value from first time or not
                                                If Isnewrowcreated = False Then
                                                    ' Example with counters A and B: on Monday, A makes
                                                    ' InsertColCounter 1 while RowValue is 0, so a row
                                                    ' is added and RowValue becomes 1. B then finds 1 <=
                                                    ' 1 and writes into row 0. On Tuesday, A makes
                                                    ' InsertColCounter 2, which is greater than 1, so a
                                                    ' new row is added.
                                                    InsertColCounter = InsertColCounter + 1
                                                    Isnewrowcreated = True
                                                End If


                                                'Counter Value
                                                Dim CounterValue As Double
                                                ' A new row gets host, VM, instance and weekday,
                                                ' then the value as the fifth positional item, which
                                                ' lands in the first counter column ever added. This
                                                ' is correct only because a new row is created
                                                ' solely by the first counter of a group, and that
                                                ' counter comes first in ObjCounters each time.
                                                CounterValue = row(0)

                                                '<2008-02-02>
                                                If InsertColCounter <= RowValue Then
                                                    'update lastrow with counter name and counter value
                                                    DBDataTable.Rows((RowValue - 1)).Item(strTmpCounterName) = CounterValue

                                                Else
                                                    'add row with counter name and counter value
                                                    If IsFromVM = True Then
                                                        'For summarizing selected host entire VMs(IsFromVM, counters, maintable, dmaintable, isfromvm, maintablw)
                                                        DBDataTable.Rows.Add(strHostName, VMName, instance.InstanceName, weekday, CounterValue)
                                                    Else
                                                        'For summarizing Selected VM(s) alone.
                                                        DBDataTable.Rows.Add(strHostName, "", instance.InstanceName, weekday, CounterValue)
                                                    End If
                                                    'increment row value by 1 if new row is created.
                                                    RowValue = RowValue + 1
                                                End If

                                            Else
                                                ' Same group handling as the non-NULL branch, so a
                                                ' missing average can start a row just as a real
                                                ' value does.
                                                If Isnewrowcreated = False Then
                                                    InsertColCounter = InsertColCounter + 1
                                                    Isnewrowcreated = True
                                                End If

                                                '<2008-02-02>
                                                If InsertColCounter <= RowValue Then
                                                    ' Only this counter's column is set on the existing
                                                    ' row; counter columns that never get a value in
                                                    ' this group stay DBNull.
                                                    DBDataTable.Rows((RowValue - 1)).Item(strTmpCounterName) = 0.0
                                                Else
                                                    If IsFromVM = True Then
                                                        DBDataTable.Rows.Add(strHostName, VMName, instance.InstanceName, weekday, 0.0)
                                                    Else
                                                        DBDataTable.Rows.Add(strHostName, "", instance.InstanceName, weekday, 0.0)
                                                    End If
                                                    ' RowValue is incremented only when a row is
                                                    ' actually added, which keeps RowValue - 1 pointing
                                                    ' at the last row.
                                                    RowValue = RowValue + 1
                                                End If
                                                '</2008-02-02>

                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next

                    Else
                        'If Instance names are not selected

                        '<2008-10-24>
                        For Each strCounter In ObjCounters

                            ' Without selected instances, all counters for a host and weekday
                            ' share one row, because Isnewrowcreated is reset only once per
                            ' weekday. The Hard Disk Name column is written as an empty string.
                            countercolumn = strCounter.Key
                            strTmpCounterName = countercolumn

                            ' Same sanitizing as in the instance branch, so both branches read and
                            ' write identical column names.
                            If strTmpCounterName.Contains(".") = True Or strTmpCounterName.Contains("\") = True Or strTmpCounterName.Contains("/") = True Then
                                strTmpCounterName = strTmpCounterName.Replace(".", " ")
                                strTmpCounterName = strTmpCounterName.Replace("\", " ")
                                strTmpCounterName = strTmpCounterName.Replace("/", " ")
                            End If

                            'Adding Column to datatable
                            If DBDataTable.Columns.Contains(strTmpCounterName) = False Then
                                DBDataTable.Columns.Add(strTmpCounterName, GetType(Double))
                            End If

                            'Clear data table
                            VMPerformanceDataTable = New DataTable

                            'SQL String
                            selectStatement = "Select AVG([" & strTmpCounterName & "]) AS TEST From  [" & dayWeekTableName & "]  Where [Host Name] = @HostName AND [VM Name] = @VMName AND [Weekday] = @Weekday"

                            ' There is no instance filter here, so the average covers every [Hard
                            ' Disk Name] row for the host, VM name and weekday.
                            strSQL = selectStatement

                            If (ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access) Then ' Microsoft JET

                                Dim strConnectionString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB

                                Dim oDataAdapter As New OleDbDataAdapter(strSQL, strConnectionString)
                                ' Added in marker order, as OleDb's positional binding requires.
                                oDataAdapter.SelectCommand.Parameters.AddWithValue("@HostName", If(strHostName, String.Empty))
                                oDataAdapter.SelectCommand.Parameters.AddWithValue("@VMName", If(VMName, String.Empty))
                                oDataAdapter.SelectCommand.Parameters.AddWithValue("@Weekday", weekday)
                                Dim ocb As New OleDbCommandBuilder(oDataAdapter)

                                'Getting Datatable to ds1 dataset
                                oDataAdapter.Fill(VMPerformanceDataTable)

                            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then

                                ' Open the connection
                                mGlob.OpenSQLConnection(ObjDBConnection, ADConnectionManager.GetSQLDBName())

                                'SQL DB Command Object
                                Dim oDataCommand As New SqlClient.SqlCommand(strSQL, ObjDBConnection)
                                oDataCommand.Parameters.AddWithValue("@HostName", If(strHostName, String.Empty))
                                oDataCommand.Parameters.AddWithValue("@VMName", If(VMName, String.Empty))
                                oDataCommand.Parameters.AddWithValue("@Weekday", weekday)
                                Dim oDataAdapter As New SqlClient.SqlDataAdapter(oDataCommand)

                                'Getting Datatable
                                Try
                                    ' The Finally closes the connection whether or not Fill
                                    ' throws.
                                    oDataAdapter.Fill(VMPerformanceDataTable)
                                Finally
                                    ' Close the connection
                                    mGlob.CloseSQLConnection(ObjDBConnection, False)
                                End Try
                            End If

                            If VMPerformanceDataTable.Rows.Count > 0 Then

                                ' Only this branch adds to Valuelist, and only for non-NULL
                                ' averages. The returned chart points therefore hold one
                                ' weekday/value pair per counter and host entry that had data, and
                                ' the instance branch contributes none.
                                For Each row As DataRow In VMPerformanceDataTable.Rows

                                    'If having row try to bind with datatable
                                    'If value is NULL
                                    If IsDBNull(row(0)) = False Then

                                        ' Starts the single row for this weekday on its first
                                        ' counter; later counters fill the same row.
                                        If Isnewrowcreated = False Then
                                            InsertColCounter = InsertColCounter + 1
                                            Isnewrowcreated = True
                                        End If

                                        'Counter Value
                                        Dim CounterValue As Double = row(0)

                                        'insert the counter value pair for chart from datatable
                                        Valuelist.Add(New KeyValuePair(Of String, Double)(weekday, CounterValue))

                                        'check row value with last row value
                                        If InsertColCounter <= RowValue Then
                                            'update lastrow with counter name and counter value
                                            DBDataTable.Rows((RowValue - 1)).Item(strTmpCounterName) = CounterValue
                                        Else
                                            'add row with counter name and counter value
                                            If IsFromVM = True Then
                                                'For summarizing selected host entire VMs(IsFromVM, counters, maintable, dmaintable, isfromvm, maintablw)
                                                DBDataTable.Rows.Add(strHostName, VMName, "", weekday, CounterValue)
                                            Else
                                                'For summarizing Selected VM(s) alone.
                                                DBDataTable.Rows.Add(strHostName, "", "", weekday, CounterValue)
                                            End If

                                            'increment row value by 1 if new row is created.
                                            RowValue = RowValue + 1
                                        End If

                                    Else
                                        If Isnewrowcreated = False Then
                                            InsertColCounter = InsertColCounter + 1
                                            Isnewrowcreated = True
                                        End If


                                        ' A NULL average is written as 0 in the table, but unlike
                                        ' a real value it is not added to Valuelist.
                                        Dim CounterValue As Double = 0

                                        '<2008-02-02>
                                        'check row value with last row value
                                        If InsertColCounter <= RowValue Then
                                            'update lastrow with counter name and counter value
                                            DBDataTable.Rows((RowValue - 1)).Item(strTmpCounterName) = CounterValue
                                        Else
                                            'add row with counter name and counter value
                                            If IsFromVM = True Then
                                                'For summarizing selected host entire VMs(IsFromVM, counters, maintable, dmaintable, isfromvm, maintablw)
                                                DBDataTable.Rows.Add(strHostName, VMName, "", weekday, CounterValue)
                                            Else
                                                'For summarizing Selected VM(s) alone.
                                                DBDataTable.Rows.Add(strHostName, "", "", weekday, CounterValue)
                                            End If
                                            'increment row value by 1 if new row is created.
                                            RowValue = RowValue + 1
                                        End If

                                    End If
                                Next
                            End If
                        Next
                    End If 'If Instancelst.Count > 0 Then

                    ' Moves the progress position on to the next weekday.
                    ColumnCounter = ColumnCounter + 1
                Next
            Next


            ' Runs once, after every host and weekday, so all accumulated rows are written to
            ' MainTableName in PerformanceDB together.
            FillVMSummaryDataTableinDB(DBDataTable, PerformanceDB, MainTableName)


        Catch ex As Exception
            ' Logged under the name AggregateVMSummaryByDayOfWeek, and the exception is not
            ' rethrown.
            Call mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AggregateVMSummaryByDayOfWeek")
        End Try
        ' Valuelist is a class member and is not created here, so new points are added to whatever
        ' it already holds.
        Return Valuelist
    End Function

    ''' <summary>
    ''' Inserts one record into strTableName with a single counter value keyed by host, optional VM,
    ''' instance or hard disk, and fifteen-minute slot. Access databases are written here through
    ''' mGlob's ADO helpers. Every other back end is passed unchanged to
    ''' StoreFifteenMinutesofDayPropertiesIntoSQLDB. halfanhourday carries the slot text for the
    ''' FifteenMinutesofDay column.
    ''' </summary>
    Private Sub StoreFifeteenMinutesofDayPropertiesIntoDB(ByVal strHostName As String, ByVal strVMName As String, ByVal strCounter As String, ByVal strCounterValue As Double, ByVal strInstance As String, ByVal halfanhourday As String, ByVal strDatabaseName As String, ByVal strTableName As String, Optional ByVal IsVMSummary As Boolean = False)

        Dim blnAddedOK As Boolean
        Dim objAdoConn As Object
        Dim objAdoRs As Object

        blnAddedOK = False


        objAdoConn = Nothing
        objAdoRs = Nothing

        Dim strSql As String

        Try

            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then ' Microsoft JET
                ' Open DB connection
                If mGlob.OpenConnection(objAdoConn, strDatabaseName) Then

                    ' WHERE 1=2 matches no rows, so the recordset only supplies the table's
                    ' columns for AddNew and reads no data. The table name is concatenated as
                    ' given, so it must be valid in the SQL text.
                    strSql = "SELECT * FROM " & strTableName & " Where 1=2"

                    ' Open a recordset
                    If mGlob.OpenRecordSet(objAdoRs, strSql, objAdoConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient) Then

                        ' Add a record
                        objAdoRs.AddNew()

                        ' strCounter must name an existing column of the table. Otherwise the
                        ' field lookup fails, and the Catch logs the error and closes the
                        ' recordset and connection.
                        objAdoRs(strCounter) = strCounterValue
                        objAdoRs("Host Name") = strHostName

                        ' VM Name is left unset for host-level records, so that column keeps its
                        ' default for them.
                        If String.IsNullOrEmpty(strVMName) = False Then
                            objAdoRs("VM Name") = strVMName
                        End If

                        ' IsVMSummary picks the column for the instance: Hard Disk Name for VM
                        ' summary tables, Instance Name otherwise.
                        If IsVMSummary = True Then
                            objAdoRs("Hard Disk Name") = strInstance
                        Else
                            objAdoRs("Instance Name") = strInstance
                        End If

                        objAdoRs("FifteenMinutesofDay") = halfanhourday

                        ' Err is checked before the update. If it holds an error number, the
                        ' pending record is cancelled and the error is logged under this method's
                        ' name.
                        If Err.Number <> 0 Then
                            blnAddedOK = False
                            objAdoRs.CancelUpdate()
                            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreFifteenMinutesofDayPropertiesIntoDB")
                        End If

                        ' update the record
                        objAdoRs.Update()

                        blnAddedOK = True

                    End If

                    ' Reached only when the connection opened. The connection itself is closed
                    ' just below whether or not the recordset opened.
                    mGlob.CloseRecordset(objAdoRs, True)
                End If

                ' Close DB connection
                mGlob.CloseConnection(objAdoConn)
            Else
                ' Any back end other than Access, SQL Server included, receives every argument
                ' unchanged.
                StoreFifteenMinutesofDayPropertiesIntoSQLDB(strHostName, strVMName, strCounter, strCounterValue, strInstance, halfanhourday, strDatabaseName, strTableName, IsVMSummary)
            End If


        Catch ex As Exception
            ' Closes both objects here because the normal close calls were skipped by the
            ' exception. Either may still be Nothing if the failure came before it opened.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "StoreFifteenMinutesofDayPropertiesIntoDB")
            mGlob.CloseRecordset(objAdoRs, True)
            mGlob.CloseConnection(objAdoConn)
        End Try

    End Sub
    ''' <summary>
    ''' Same single-record insert as the fifteen-minute version, except that the period text goes
    ''' into the HalfanHour column. Non-Access back ends go to StoreHalfanHourPropertiesIntoSQLDB.
    ''' </summary>
    Private Sub StoreHalfanHourPropertiesIntoDB(ByVal strHostName As String, ByVal strVMName As String, ByVal strCounter As String, ByVal strCounterValue As Double, ByVal strInstance As String, ByVal halfanhourday As String, ByVal strDatabaseName As String, ByVal strTableName As String, Optional ByVal IsVMSummary As Boolean = False)

        Dim blnAddedOK As Boolean
        Dim objAdoConn As Object
        Dim objAdoRs As Object

        blnAddedOK = False


        objAdoConn = Nothing
        objAdoRs = Nothing


        Dim strSql As String

        Try

            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then ' Microsoft JET

                ' Open DB connection
                If mGlob.OpenConnection(objAdoConn, strDatabaseName) Then

                    ' The empty result only provides the schema needed to add a record.
                    strSql = "SELECT * FROM " & strTableName & " Where 1=2"

                    ' Open a recordset
                    If mGlob.OpenRecordSet(objAdoRs, strSql, objAdoConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient) Then

                        ' Add a record
                        objAdoRs.AddNew()

                        ' The counter name is used directly as a field name, so it must match a
                        ' column in strTableName.
                        objAdoRs(strCounter) = strCounterValue
                        objAdoRs("Host Name") = strHostName

                        If String.IsNullOrEmpty(strVMName) = False Then
                            objAdoRs("VM Name") = strVMName
                        End If

                        ' Hard Disk Name for VM summary tables, Instance Name otherwise, as in the
                        ' other store methods.
                        If IsVMSummary = True Then
                            objAdoRs("Hard Disk Name") = strInstance
                        Else
                            objAdoRs("Instance Name") = strInstance
                        End If

                        objAdoRs("HalfanHour") = halfanhourday

                        If Err.Number <> 0 Then
                            blnAddedOK = False
                            objAdoRs.CancelUpdate()
                            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreHalfanHourPropertiesIntoDB")
                        End If

                        ' update the record
                        objAdoRs.Update()

                        blnAddedOK = True

                    End If

                    mGlob.CloseRecordset(objAdoRs, True)
                End If
                ' Close DB connection
                mGlob.CloseConnection(objAdoConn)

            Else

                StoreHalfanHourPropertiesIntoSQLDB(strHostName, strVMName, strCounter, strCounterValue, strInstance, halfanhourday, strDatabaseName, strTableName, IsVMSummary)

            End If

        Catch ex As Exception
            ' Cleans up on failure, as the normal close calls did not all run.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "StoreHalfanHourPropertiesIntoDB")
            mGlob.CloseRecordset(objAdoRs, True)
            mGlob.CloseConnection(objAdoConn)
        End Try

    End Sub
    ''' <summary>
    ''' Same insert pattern, keyed by the WeekDay column, which receives the weekday text exactly as
    ''' passed. Non-Access back ends go to StoreDayofWeekPropertiesIntoSQLDB with the same
    ''' arguments.
    ''' </summary>
    Private Sub StoreDayofWeekPropertiesIntoDB(ByVal strHostName As String, ByVal strVMName As String, ByVal strCounter As String, ByVal strCounterValue As Double, ByVal strinstanceName As String, ByVal WeekDay As String, ByVal strDatabaseName As String, ByVal strTableName As String, Optional ByVal IsVMSummary As Boolean = False)

        Dim blnAddedOK As Boolean
        Dim objAdoConn As Object
        Dim objAdoRs As Object

        blnAddedOK = False


        objAdoConn = Nothing
        objAdoRs = Nothing


        Dim strSql As String

        Try

            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then ' Microsoft JET

                ' Open DB connection
                If mGlob.OpenConnection(objAdoConn, strDatabaseName) Then

                    ' WHERE 1=2 returns no rows; the recordset exists only so AddNew has the
                    ' table's columns.
                    strSql = "SELECT * FROM " & strTableName & " Where 1=2"

                    ' Open a recordset
                    If mGlob.OpenRecordSet(objAdoRs, strSql, objAdoConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient) Then

                        ' Add a record
                        objAdoRs.AddNew()

                        ' The counter value goes into the column named by strCounter, which must
                        ' exist in the table.
                        objAdoRs(strCounter) = strCounterValue
                        objAdoRs("Host Name") = strHostName

                        If String.IsNullOrEmpty(strVMName) = False Then
                            objAdoRs("VM Name") = strVMName
                        End If

                        ' The instance name goes into Hard Disk Name for VM summaries, otherwise
                        ' into Instance Name.
                        If IsVMSummary = True Then
                            objAdoRs("Hard Disk Name") = strinstanceName
                        Else
                            objAdoRs("Instance Name") = strinstanceName
                        End If

                        objAdoRs("WeekDay") = WeekDay

                        If Err.Number <> 0 Then
                            blnAddedOK = False
                            objAdoRs.CancelUpdate()
                            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreDayofWeekPropertiesIntoDB")
                        End If

                        ' update the record
                        objAdoRs.Update()

                        blnAddedOK = True

                    End If

                    mGlob.CloseRecordset(objAdoRs, True)
                End If


                ' Close DB connection
                mGlob.CloseConnection(objAdoConn)

            Else

                ' Every back end other than Access is handled by the SQL variant.
                StoreDayofWeekPropertiesIntoSQLDB(strHostName, strVMName, strCounter, strCounterValue, strinstanceName, WeekDay, strDatabaseName, strTableName, IsVMSummary)

            End If

        Catch ex As Exception
            ' Logs under this method's name, then closes whatever was opened before the failure.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "StoreDayofWeekPropertiesIntoDB")
            mGlob.CloseRecordset(objAdoRs, True)
            mGlob.CloseConnection(objAdoConn)
        End Try

    End Sub
End Class
