' Averages stored performance counter samples into one summary row per host or VM, instance and
' fifteen-minute slot of the day, then saves the result. AggregateByFifteenMinutesofDay walks
' every host or VM entry and every slot label. When instances are given, it also walks every
' matching instance, issuing one AVG query per counter against the table named by hourofday on
' either an Access or a SQL Server back end. AddFifteenMinutesQueryParameters binds the filter
' values for each query in the order the placeholders appear. Each non-null average goes both into
' the summary table and into the shared Valuelist, and the summary table is stored only after all
' loops finish without an exception.
Imports Hyper_V_Suite_Common
Imports System.Management

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

    ''' <summary>
    ''' The fixed columns are created first: Host Name, VM Name only in VM mode, Instance Name, and
    ''' a text column for the slot label. After them, one Double column per counter is added on
    ''' demand. Rows are appended lazily: a row exists only once its group has produced a non-null
    ''' average, so a group whose counters all average to NULL leaves no row.
    ''' </summary>
    Private Sub AggregateByFifteenMinutesofDay(DhostList As List(Of PerformanceCollection), Instancelst As List(Of CounterInstance), IsFromVM As Boolean, MainTableName As String, ByVal hourofday As String, lstfifteenMinutes As List(Of String))
        Dim strSQL As String
        Dim ds As New DataTable
        Dim summarizeTable As New DataTable
        ' nindex counts rows added to summarizeTable across the whole call; it is both the index
        ' of the next new row and, minus one, the index of the row currently being filled.
        Dim nindex As Integer = 0
        ' istrue marks whether the current group already owns a row; it is cleared at the start of
        ' each group so the group's first non-null average opens a new row.
        Dim istrue As Boolean = False
        Dim sqlcon As Object
        Dim strHOST As String = String.Empty
        Dim strVM As String = String.Empty
        Dim strTASK As String = String.Empty
        Try

            If Not summarizeTable.Columns.Contains("Host Name") Then
                summarizeTable.Columns.Add("Host Name", GetType(String))
            End If

            If IsFromVM Then
                If Not summarizeTable.Columns.Contains("VM Name") Then
                    summarizeTable.Columns.Add("VM Name", GetType(String))
                End If
            End If

            If Not summarizeTable.Columns.Contains("Instance Name") Then
                summarizeTable.Columns.Add("Instance Name", GetType(String))
            End If

            If Not summarizeTable.Columns.Contains("Summarize(By Every 15 minutes of the day)") Then
                summarizeTable.Columns.Add("Summarize(By Every 15 minutes of the day)", GetType(String))
            End If

            For Each objPSVM As PerformanceCollection In DhostList

                Dim nindexFifMinOfDay As Integer = 0
                ' Declared without an initializer inside the loop, so by VB rules it keeps its
                ' value from one host to the next instead of resetting to zero; that keeps it
                ' counting groups for the whole call, in step with nindex.
                Dim SummarizeCount As Integer

                If IsFromVM Then
                    strVM = objPSVM.VMName
                    strHOST = objPSVM.HostName
                    strTASK = objPSVM.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Every 15 minutes of the day summarize report for Selected VM " & Quotes(strVM) & Space(1) & "in" & Space(1) & Quotes(strHOST) & "...")
                Else
                    strHOST = objPSVM.HostName
                    strTASK = objPSVM.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Every 15 minutes of the day summarize report for Host " & Quotes(strHOST) & Space(1) & "...")
                End If

                ' Progress is scaled per host: the bar restarts at zero for each entry in
                ' DhostList and runs over the slot count, and SetProgress is reported before a
                ' slot is processed.
                Dim nFifteenMinutesTotal As Integer = lstfifteenMinutes.Count
                objProcessingDlg.SetMaxProgressBarValue(nFifteenMinutesTotal)
                For Each strfifteenMinutes As String In lstfifteenMinutes
                    objProcessingDlg.SetProgress(nindexFifMinOfDay, nFifteenMinutesTotal)
                    istrue = False

                    ' With instances supplied, each matching instance gets its own row per slot;
                    ' with none, one row per slot is produced with a blank Instance Name.
                    If Instancelst.Count > 0 Then
                        For Each ci As CounterInstance In Instancelst

                            ' Or evaluates both comparisons; an instance qualifies when either its
                            ' host name or its VM name matches, ignoring case. In host mode strVM
                            ' is still String.Empty here.
                            If String.Equals(ci.HostName, strHOST, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(ci.VMName, strVM, StringComparison.InvariantCultureIgnoreCase) Then
                                ' Reset per instance so this instance's first non-null average
                                ' opens a fresh row rather than writing into the previous
                                ' instance's row.
                                istrue = False
                                For Each colCounterName As String In Counters.Keys
                                    Dim strColumnname As String
                                    strColumnname = colCounterName
                                    ' Dots, backslashes and slashes in counter names become
                                    ' spaces; the same cleaned name is both the summary column and
                                    ' the column read from the source table, so the hourly table
                                    ' must carry the cleaned names too.
                                    If strColumnname.Contains(".") Or strColumnname.Contains("\") Or strColumnname.Contains("/") Then
                                        strColumnname = strColumnname.Replace(".", " ")
                                        strColumnname = strColumnname.Replace("\", " ")
                                        strColumnname = strColumnname.Replace("/", " ")
                                    End If
                                    If Not summarizeTable.Columns.Contains(strColumnname) Then 'add counter name as a column in summarize table
                                        summarizeTable.Columns.Add(strColumnname, GetType(Double))
                                    End If

                                    ' A fresh DataTable per query, so rows from the previous
                                    ' counter's result are not read again.
                                    ds = New DataTable
                                    If IsFromVM Then
                                        ' Column and table names cannot be passed as parameters,
                                        ' so they are placed in brackets in the text, while host,
                                        ' VM, instance and slot values go through parameters.
                                        strSQL = "Select AVG([" & strColumnname & "]) AS TEST From  [" & hourofday & "]  Where [Host Name] = @HostName AND [VM Name] = @VMName AND [Instance Name] = @InstanceName AND  [FifteenMinutesofDay] = @FifteenMinutes"
                                    Else
                                        strSQL = "Select AVG([" & strColumnname & "]) AS TEST From  [" & hourofday & "]  Where [Host Name] = @HostName AND [Instance Name] = @InstanceName AND  [FifteenMinutesofDay] = @FifteenMinutes"
                                    End If

                                    ' Access goes through Jet OLEDB with a connection string; the
                                    ' adapter opens and closes its own connection during Fill.
                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                        Dim adap As OleDb.OleDbDataAdapter
                                        Dim Con As String
                                        Dim objcmdbl As OleDb.OleDbCommandBuilder
                                        Con = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB
                                        adap = New OleDb.OleDbDataAdapter(strSQL, Con)
                                        ' OLE DB binds parameters by position, not by name, so the
                                        ' order used in AddFifteenMinutesQueryParameters must
                                        ' match the order of the @ placeholders in strSQL.
                                        AddFifteenMinutesQueryParameters(adap.SelectCommand, IsFromVM, strHOST, strVM, ci.InstanceName, strfifteenMinutes)
                                        objcmdbl = New OleDb.OleDbCommandBuilder(adap)
                                        adap.Fill(ds)

                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                        Dim Sqlcom As SqlClient.SqlCommand
                                        Dim Sqladpt As SqlClient.SqlDataAdapter
                                        ' SQL Server uses sqlcon opened per query; the Finally
                                        ' block closes it even when Fill throws, before the
                                        ' exception reaches the outer Catch.
                                        OpenSQLConnection(sqlcon, ADConnectionManager.GetSQLDBName())
                                        Try
                                            Sqlcom = New SqlClient.SqlCommand(strSQL, sqlcon)
                                            AddFifteenMinutesQueryParameters(Sqlcom, IsFromVM, strHOST, strVM, ci.InstanceName, strfifteenMinutes)
                                            Sqladpt = New SqlClient.SqlDataAdapter(Sqlcom)
                                            Sqladpt.Fill(ds)
                                        Finally
                                            CloseSQLConnection(sqlcon, False)
                                        End Try
                                    End If

                                    If ds.Rows.Count > 0 Then
                                        For Each dr As DataRow In ds.Rows
                                            If Not IsDBNull(dr.Item(0)) Then
                                                ' Only the first non-null average of a group
                                                ' increments SummarizeCount, which then exceeds
                                                ' nindex by one and forces a new row below.
                                                If Not (istrue) Then
                                                    SummarizeCount += 1
                                                    istrue = True
                                                End If
                                                Dim avgvalue As Double
                                                avgvalue = CType(dr.Item(0), System.Double)
                                                ' Every non-null average is also appended to
                                                ' Valuelist keyed by the slot label, whatever the
                                                ' host or instance.
                                                Valuelist.Add(New KeyValuePair(Of String, Double)(strfifteenMinutes, avgvalue))

                                                ' Example: entering a group with nindex = 4 and
                                                ' SummarizeCount = 4, the first counter's average
                                                ' raises SummarizeCount to 5, so 5 > 4 adds row
                                                ' index 4 and nindex becomes 5; the next counter
                                                ' sees 5 <= 5 and writes into row nindex - 1 = 4,
                                                ' the same row.
                                                If (SummarizeCount <= nindex) Then
                                                    summarizeTable.Rows.Item(nindex - 1).Item(strColumnname) = avgvalue
                                                Else
                                                    ' Rows.Add values are positional, so their order
                                                    ' must follow the column order built at the top; the
                                                    ' counter columns after the slot label stay DBNull
                                                    ' until set.
                                                    If IsFromVM Then
                                                        summarizeTable.Rows.Add(strHOST, strVM, ci.InstanceName, strfifteenMinutes)
                                                    Else
                                                        summarizeTable.Rows.Add(strHOST, ci.InstanceName, strfifteenMinutes)
                                                    End If
                                                    summarizeTable.Rows.Item(nindex).Item(strColumnname) = avgvalue
                                                    nindex += 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    Else
                        ' Same per-counter query and row logic as the instance branch, but istrue
                        ' is not reset per counter here, so every counter of this slot shares one
                        ' row.
                        For Each colCounterName As String In Counters.Keys
                            Dim strColumnname As String
                            strColumnname = colCounterName
                            If strColumnname.Contains(".") Or strColumnname.Contains("\") Or strColumnname.Contains("/") Then
                                strColumnname = strColumnname.Replace(".", " ")
                                strColumnname = strColumnname.Replace("\", " ")
                                strColumnname = strColumnname.Replace("/", " ")
                            End If
                            If Not summarizeTable.Columns.Contains(strColumnname) Then 'add counter name as a column in summarize table
                                summarizeTable.Columns.Add(strColumnname, GetType(Double))
                            End If

                            ds = New DataTable
                            If IsFromVM Then
                                strSQL = "Select AVG([" & strColumnname & "]) AS TEST From  [" & hourofday & "]  Where [Host Name] = @HostName AND [VM Name] = @VMName AND [Instance Name] = @InstanceName AND  [FifteenMinutesofDay] = @FifteenMinutes"
                            Else
                                strSQL = "Select AVG([" & strColumnname & "]) AS TEST From  [" & hourofday & "]  Where [Host Name] = @HostName AND [Instance Name] = @InstanceName AND  [FifteenMinutesofDay] = @FifteenMinutes"
                            End If

                            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                Dim adap As OleDb.OleDbDataAdapter
                                Dim Con As String
                                Dim objcmdbl As OleDb.OleDbCommandBuilder
                                Con = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB
                                adap = New OleDb.OleDbDataAdapter(strSQL, Con)
                                ' An empty instance name is bound, so only source rows whose
                                ' Instance Name equals an empty string are averaged.
                                AddFifteenMinutesQueryParameters(adap.SelectCommand, IsFromVM, strHOST, strVM, String.Empty, strfifteenMinutes)
                                objcmdbl = New OleDb.OleDbCommandBuilder(adap)
                                adap.Fill(ds)
                            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                Dim Sqlcom As SqlClient.SqlCommand
                                Dim Sqladpt As SqlClient.SqlDataAdapter
                                OpenSQLConnection(sqlcon, ADConnectionManager.GetSQLDBName())
                                Try
                                    Sqlcom = New SqlClient.SqlCommand(strSQL, sqlcon)
                                    AddFifteenMinutesQueryParameters(Sqlcom, IsFromVM, strHOST, strVM, String.Empty, strfifteenMinutes)
                                    Sqladpt = New SqlClient.SqlDataAdapter(Sqlcom)
                                    Sqladpt.Fill(ds)
                                Finally
                                    CloseSQLConnection(sqlcon, False)
                                End Try
                            End If

                            If ds.Rows.Count > 0 Then
                                For Each dr As DataRow In ds.Rows
                                    If Not IsDBNull(dr.Item(0)) Then
                                        If Not (istrue) Then
                                            SummarizeCount += 1
                                            istrue = True
                                        End If
                                        Dim avgvalue As Double
                                        avgvalue = CType(dr.Item(0), System.Double)
                                        Valuelist.Add(New KeyValuePair(Of String, Double)(strfifteenMinutes, avgvalue))

                                        If (SummarizeCount <= nindex) Then
                                            summarizeTable.Rows.Item(nindex - 1).Item(strColumnname) = avgvalue
                                        Else
                                            If IsFromVM Then
                                                summarizeTable.Rows.Add(strHOST, strVM, "", strfifteenMinutes)
                                            Else
                                                summarizeTable.Rows.Add(strHOST, "", strfifteenMinutes)
                                            End If
                                            summarizeTable.Rows.Item(nindex).Item(strColumnname) = avgvalue
                                            nindex += 1
                                        End If
                                    End If
                                Next
                            End If
                        Next

                    End If
                    ' Counts slots processed for this host, feeding the next SetProgress call.
                    nindexFifMinOfDay += 1
                Next

            Next

            ' Reached only when every loop finished; an exception anywhere above skips this, so
            ' nothing from the call is stored, though Valuelist keeps what was added before the
            ' failure.
            FillDataTableinDB(summarizeTable, PerformanceDB, MainTableName)
        Catch ex As Exception
            ' Errors are logged and not rethrown, so no exception reaches the caller even when the
            ' summary was not saved.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AggregateByFifteenMinutesofDay")
        End Try

    End Sub

    ''' <summary>
    ''' Takes the DbCommand base type so the same code serves the OleDb select command and the
    ''' SqlCommand. Parameters are added as HostName, VMName (VM mode only), InstanceName,
    ''' FifteenMinutes, matching the placeholder order in both query forms.
    ''' </summary>
    Private Shared Sub AddFifteenMinutesQueryParameters(cmd As System.Data.Common.DbCommand, IsFromVM As Boolean, strHOST As String, strVM As String, strInstance As String, strfifteenMinutes As String)
        Dim values As New List(Of KeyValuePair(Of String, String))
        values.Add(New KeyValuePair(Of String, String)("@HostName", strHOST))
        If IsFromVM Then
            values.Add(New KeyValuePair(Of String, String)("@VMName", strVM))
        End If
        values.Add(New KeyValuePair(Of String, String)("@InstanceName", strInstance))
        values.Add(New KeyValuePair(Of String, String)("@FifteenMinutes", strfifteenMinutes))
        For Each item As KeyValuePair(Of String, String) In values
            Dim param As System.Data.Common.DbParameter = cmd.CreateParameter()
            param.ParameterName = item.Key
            ' If returns the value unless it is Nothing, so a missing host, VM, instance or slot
            ' is sent as an empty string instead of a null parameter value.
            param.Value = If(item.Value, String.Empty)
            cmd.Parameters.Add(param)
        Next
    End Sub

End Class
