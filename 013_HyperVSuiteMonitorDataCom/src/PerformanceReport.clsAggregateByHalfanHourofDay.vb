' Builds a half-hour-of-day report by averaging each performance counter for each host or VM,
' counter instance and half-hour slot, reading from a source table in the performance database.
' The one method walks the host list, then the slot list, then the matching instances and
' counters. It runs one AVG query per combination against either an Access (Jet OLE DB) or a SQL
' Server back end, as chosen by ADConnectionManager. Non-null averages go into an in-memory
' DataTable with one row per host, instance and slot, and are also appended to the shared
' Valuelist. After every host is processed, FillDataTableinDB stores the table under the given
' name.
Imports Hyper_V_Suite_Common
Imports OleDb
Imports System.Data.SqlClient
Imports System.Management.Automation
Imports Pelvera.Windows.Application

Partial Public Class PerformanceReport : Inherits DataCollectionBase

#Region "Declaration"

#End Region

#Region "Half an Hour of Day Report"

    ''' <summary>
    ''' DhostList gives the hosts or VMs to report on, and Instancelst, when non-empty, splits each
    ''' one into per-instance rows. hourofday names the table that is queried, MainTableName names
    ''' the table that is written, and lstHalfHour supplies the values matched against the
    ''' HalfanHour column, in the order rows are produced. Any exception ends the whole run and is
    ''' only logged, so a failure before the final write stores no rows.
    ''' </summary>
    Private Sub AggregateByHalfanHourofDay(DhostList As List(Of PerformanceCollection), Instancelst As List(Of CounterInstance), IsFromVM As Boolean, _
                                           MainTableName As String, hourofday As String, lstHalfHour As List(Of String))
        Try


            Dim dtVMHore As New DataTable()
            Dim Dt As New DataTable()
            ' Counts the rows added to Dt, so VMValueRowIndex - 1 is the index of the newest row.
            ' It is never reset between hosts or slots, so it tracks Dt's row count over the whole
            ' run.
            Dim VMValueRowIndex As Integer = 0
            ' Marks whether the current group (host, instance and slot) has already received a
            ' non-null value, which means its row already exists.
            Dim IsvalueXist As Boolean = False

            Dim strSQLQuery As String
            Dim con As Object
            Dim cmdTemp As SqlCommand
            Dim da As SqlDataAdapter
            Dim strperfConnectionString As String
            Dim oleDAPerf As OleDbDataAdapter
            Dim oleDBCmdPerf As OleDbCommandBuilder

            Dim strVMName As String = String.Empty
            Dim strHostName As String = String.Empty
            Dim strTaskName As String = String.Empty
            ' Starts at VB's default of 0 and rises by one for each group that gets its first
            ' non-null value. Once that group's row is added, it equals VMValueRowIndex again, and
            ' the <= test below relies on this.
            Dim ValueXistRowCount As Integer
            ' The key columns are created first and in this order because the positional Rows.Add
            ' calls below depend on it. Counter columns are appended later as Double.
            If Not Dt.Columns.Contains("Host Name") Then Dt.Columns.Add("Host Name", GetType(String))
            If IsFromVM AndAlso Not Dt.Columns.Contains("VM Name") Then Dt.Columns.Add("VM Name", GetType(String))
            If Not Dt.Columns.Contains("Instance Name") Then Dt.Columns.Add("Instance Name", GetType(String))
            ' This column holds the half-hour slot value of each row.
            If Not Dt.Columns.Contains("Summarize(By Every Half hour of the day)") Then Dt.Columns.Add("Summarize(By Every Half hour of the day)", GetType(String))

            ' strVMName is set only in the VM branch, so for host reports it stays empty for the
            ' whole run.
            For Each VMperformanceDetails As PerformanceCollection In DhostList
                Dim intRowcount As Integer = 0
                If IsFromVM Then
                    strVMName = VMperformanceDetails.VMName
                    strHostName = VMperformanceDetails.HostName
                    strTaskName = VMperformanceDetails.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Half Hour of Day Report for Selected VM " & Quotes(strVMName) & Space(1) & "in" & Space(1) & Quotes(strHostName) & "...")
                Else
                    strHostName = VMperformanceDetails.HostName
                    strTaskName = VMperformanceDetails.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Half Hour of Day Report for Host " & Quotes(strHostName) & Space(1) & "...")
                End If
                ' The progress bar is rescaled for each host to the number of slots, and
                ' intRowcount restarts at zero for each host.
                Dim TotalValueRows As Integer = lstHalfHour.Count
                objProcessingDlg.SetMaxProgressBarValue(TotalValueRows)

                For Each halhourVal As String In lstHalfHour
                    ' The count is passed before it is incremented at the end of the loop, so the
                    ' first slot reports 0 of N.
                    objProcessingDlg.SetProgress(intRowcount, TotalValueRows)
                    ' When there are no instances, IsvalueXist is reset only here, so every
                    ' counter for this slot lands in the same row.
                    IsvalueXist = False
                    If Instancelst.Count > 0 Then
                        For Each objInstance As CounterInstance In Instancelst
                            ' An instance is used when its host name or its VM name equals the
                            ' current one, ignoring case. For host reports, the VM test compares
                            ' against an empty strVMName.
                            If String.Equals(objInstance.HostName, strHostName, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(objInstance.VMName, strVMName, StringComparison.InvariantCultureIgnoreCase) Then
                                ' Resetting the flag here gives each matching instance its own row
                                ' within the slot.
                                IsvalueXist = False
                                For Each counterName As String In Counters.Keys
                                    Dim ColumnName As String = counterName
                                    ' Dots, backslashes and slashes in a counter key become spaces
                                    ' to form the column name, so "Processor\% Time" becomes
                                    ' "Processor % Time". Two keys that differ only in these
                                    ' characters share one column, and the later key overwrites
                                    ' the earlier value in the same row.
                                    If ColumnName.Contains(".") Or ColumnName.Contains("\") Or ColumnName.Contains("/") Then
                                        ColumnName = ColumnName.Replace(".", " ")
                                        ColumnName = ColumnName.Replace("\", " ")
                                        ColumnName = ColumnName.Replace("/", " ")
                                    End If
                                    ' Columns are added the first time a key is seen. Rows created
                                    ' before a column exists hold DBNull in it.
                                    If Not Dt.Columns.Contains(ColumnName) Then Dt.Columns.Add(ColumnName, GetType(Double))
                                    ' A fresh table for each query stops rows from the previous
                                    ' counter's result from being read again.
                                    dtVMHore = New DataTable
                                    If IsFromVM Then
                                        ' Table and column names cannot be parameters, so they are
                                        ' bracketed into the text, while the filter values go
                                        ' through parameters. AVG over no matching rows returns
                                        ' one row holding NULL, and the check below skips that
                                        ' row.
                                        strSQLQuery = "Select AVG([" & ColumnName & "]) AS TEST From  [" & hourofday & "]  Where [Host Name] = @HostName" _
                                                      & " AND [VM Name] = @VMName" _
                                                      & " AND [Instance Name] = @InstanceName" _
                                                      & " AND  [HalfanHour] = @HalfanHour"
                                    Else
                                        strSQLQuery = "Select AVG([" & ColumnName & "]) AS TEST From  [" & hourofday & "]  Where [Host Name] = @HostName" _
                                                      & " AND [Instance Name] = @InstanceName" _
                                                      & " AND  [HalfanHour] = @HalfanHour"
                                    End If
                                    ' Only the Access and SQL Server back ends are handled. For
                                    ' any other value no query runs, dtVMHore stays empty and the
                                    ' counter adds nothing.
                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                        strperfConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB
                                        oleDAPerf = New OleDbDataAdapter(strSQLQuery, strperfConnectionString)
                                        oleDBCmdPerf = New OleDbCommandBuilder(oleDAPerf)
                                        ' OLE DB binds parameters by position, so they are added
                                        ' in the same order as their markers appear in the query,
                                        ' with @VMName added only when the VM query contains it.
                                        ' Null names are sent as empty strings.
                                        oleDAPerf.SelectCommand.Parameters.AddWithValue("@HostName", If(strHostName, String.Empty))
                                        If IsFromVM Then oleDAPerf.SelectCommand.Parameters.AddWithValue("@VMName", If(strVMName, String.Empty))
                                        oleDAPerf.SelectCommand.Parameters.AddWithValue("@InstanceName", If(objInstance.InstanceName, String.Empty))
                                        oleDAPerf.SelectCommand.Parameters.AddWithValue("@HalfanHour", If(halhourVal, String.Empty))
                                        oleDAPerf.Fill(dtVMHore)
                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                        ' A connection is opened for each query and closed in the
                                        ' Finally, so a failed Fill still releases it before the
                                        ' exception reaches the outer Catch.
                                        OpenSQLConnection(con, ADConnectionManager.GetSQLDBName())
                                        Try
                                            cmdTemp = New SqlCommand(strSQLQuery, con)
                                            cmdTemp.Parameters.AddWithValue("@HostName", If(strHostName, String.Empty))
                                            If IsFromVM Then cmdTemp.Parameters.AddWithValue("@VMName", If(strVMName, String.Empty))
                                            cmdTemp.Parameters.AddWithValue("@InstanceName", If(objInstance.InstanceName, String.Empty))
                                            cmdTemp.Parameters.AddWithValue("@HalfanHour", If(halhourVal, String.Empty))
                                            da = New SqlDataAdapter(cmdTemp)
                                            da.Fill(dtVMHore)
                                        Finally
                                            CloseSQLConnection(con, False)
                                        End Try
                                    End If
                                    If dtVMHore.Rows.Count > 0 Then
                                        For Each dr As DataRow In dtVMHore.Rows
                                            If Not (IsDBNull(dr(0))) Then
                                                ' The first non-null average in a group pushes
                                                ' ValueXistRowCount past VMValueRowIndex, which
                                                ' forces a new row below. Later counters in the same
                                                ' group find the two equal and write into that row.
                                                If IsvalueXist = False Then
                                                    ValueXistRowCount = ValueXistRowCount + 1
                                                    IsvalueXist = True
                                                End If
                                                Dim ValCount As Double = CDbl(dr(0))
                                                ' Every non-null average is also appended to the
                                                ' shared Valuelist, keyed by its slot, separately
                                                ' from the report table.
                                                Valuelist.Add(New KeyValuePair(Of String, Double)(halhourVal, ValCount))
                                                ' Example: with VMValueRowIndex at 3, counter A
                                                ' averaging 5.0 raises ValueXistRowCount to 4, so a
                                                ' row is added, VMValueRowIndex becomes 4 and
                                                ' Dt.Rows(3)(A) = 5.0. Counter B averaging 7.0 then
                                                ' sees 4 <= 4 and sets Dt.Rows(3)(B) = 7.0. If every
                                                ' counter averages NULL, the group gets no row.
                                                If ValueXistRowCount <= VMValueRowIndex Then
                                                    Dt.Rows(VMValueRowIndex - 1)(ColumnName) = ValCount
                                                Else
                                                    If IsFromVM = True Then
                                                        ' Rows.Add fills columns by position, so this
                                                        ' argument order must match the column order set up
                                                        ' above. ValCount is then set in its own counter
                                                        ' column.
                                                        Dt.Rows.Add(strHostName, strVMName, objInstance.InstanceName, halhourVal)
                                                    Else
                                                        ' Host reports have no VM Name column, so these
                                                        ' three values fill Host Name, Instance Name and the
                                                        ' slot column.
                                                        Dt.Rows.Add(strHostName, objInstance.InstanceName, halhourVal)
                                                    End If
                                                    ' Incremented after the add so that VMValueRowIndex
                                                    ' - 1 points at the new row.
                                                    VMValueRowIndex = VMValueRowIndex + 1
                                                    Dt.Rows(VMValueRowIndex - 1)(ColumnName) = ValCount
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    Else
                        ' With no instance list, each slot is averaged over rows whose Instance
                        ' Name equals the empty string, and the report row carries an empty
                        ' instance name.
                        For Each counterName As String In Counters.Keys
                            Dim ColumnName As String = counterName
                            If ColumnName.Contains(".") Or ColumnName.Contains("\") Or ColumnName.Contains("/") Then
                                ColumnName = ColumnName.Replace(".", " ")
                                ColumnName = ColumnName.Replace("\", " ")
                                ColumnName = ColumnName.Replace("/", " ")
                            End If
                            If Not Dt.Columns.Contains(ColumnName) Then Dt.Columns.Add(ColumnName, GetType(Double))
                            dtVMHore = New DataTable
                            If IsFromVM Then
                                strSQLQuery = "Select AVG([" & ColumnName & "]) AS TEST From  [" & hourofday & "]  Where [Host Name] = @HostName" _
                                              & " AND [VM Name] = @VMName" _
                                              & " AND [Instance Name] = @InstanceName" _
                                              & " AND  [HalfanHour] = @HalfanHour"
                            Else
                                strSQLQuery = "Select AVG([" & ColumnName & "]) AS TEST From  [" & hourofday & "]  Where [Host Name] = @HostName" _
                                              & " AND [Instance Name] = @InstanceName" _
                                              & " AND  [HalfanHour] = @HalfanHour"
                            End If

                            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                strperfConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB
                                oleDAPerf = New OleDbDataAdapter(strSQLQuery, strperfConnectionString)
                                oleDBCmdPerf = New OleDbCommandBuilder(oleDAPerf)
                                oleDAPerf.SelectCommand.Parameters.AddWithValue("@HostName", If(strHostName, String.Empty))
                                If IsFromVM Then oleDAPerf.SelectCommand.Parameters.AddWithValue("@VMName", If(strVMName, String.Empty))
                                oleDAPerf.SelectCommand.Parameters.AddWithValue("@InstanceName", String.Empty)
                                oleDAPerf.SelectCommand.Parameters.AddWithValue("@HalfanHour", If(halhourVal, String.Empty))
                                oleDAPerf.Fill(dtVMHore)
                            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                OpenSQLConnection(con, ADConnectionManager.GetSQLDBName())
                                cmdTemp = New SqlCommand(strSQLQuery, con)
                                cmdTemp.Parameters.AddWithValue("@HostName", If(strHostName, String.Empty))
                                If IsFromVM Then cmdTemp.Parameters.AddWithValue("@VMName", If(strVMName, String.Empty))
                                cmdTemp.Parameters.AddWithValue("@InstanceName", String.Empty)
                                cmdTemp.Parameters.AddWithValue("@HalfanHour", If(halhourVal, String.Empty))
                                da = New SqlDataAdapter(cmdTemp)
                                Try
                                    da.Fill(dtVMHore)
                                Finally
                                    CloseSQLConnection(con, False)
                                End Try
                            End If
                            If dtVMHore.Rows.Count > 0 Then
                                For Each dr As DataRow In dtVMHore.Rows
                                    If Not (IsDBNull(dr(0))) Then
                                        If IsvalueXist = False Then
                                            ValueXistRowCount = ValueXistRowCount + 1
                                            IsvalueXist = True
                                        End If
                                        Dim ValCount As Double = CDbl(dr(0))
                                        Valuelist.Add(New KeyValuePair(Of String, Double)(halhourVal, ValCount))
                                        ' Uses the same row logic as the instance branch, with one
                                        ' group per slot.
                                        If ValueXistRowCount <= VMValueRowIndex Then
                                            Dt.Rows(VMValueRowIndex - 1)(ColumnName) = ValCount
                                        Else
                                            If IsFromVM = True Then
                                                Dt.Rows.Add(strHostName, strVMName, "", halhourVal)
                                            Else
                                                Dt.Rows.Add(strHostName, "", halhourVal)
                                            End If
                                            VMValueRowIndex = VMValueRowIndex + 1
                                            Dt.Rows(VMValueRowIndex - 1)(ColumnName) = ValCount
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                    intRowcount = intRowcount + 1
                Next
            Next
            ' Written once after all hosts and slots, so the stored table holds the rows of every
            ' host together.
            FillDataTableinDB(Dt, PerformanceDB, MainTableName)
        Catch ex As Exception
            ' Logs the error number, message, module and method name. The exception is not
            ' rethrown, so callers cannot tell that the report failed.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AggregateByHalfanHourofDay")
        End Try
    End Sub

#End Region


End Class
