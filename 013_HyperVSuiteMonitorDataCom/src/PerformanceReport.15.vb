' Builds a day-of-week summary of performance counters for each host or VM and stores it in a main
' table. AggregateByDayofWeek goes through each host or VM item, each weekday from Monday to
' Sunday, each matching counter instance and each counter. For each of these it asks the backend
' for that counter's average in the day-of-week table. AddDayOfWeekParameters binds the host, VM,
' instance and weekday filters for both the Jet OLE DB path and the SQL Server path. The averages
' are gathered into one in-memory table with one row per item, instance and weekday and one Double
' column per counter, and that table is stored in a single call at the end.
Imports OleDb
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common


Partial Public Class PerformanceReport
    Inherits DataCollectionBase

    ''' <summary>
    ''' Returns Valuelist. It appends (weekday, average) pairs to that list only in the branch with
    ''' no instances, and it never clears the list first. ObjCounters is enumerated late-bound, so
    ''' each element must expose Key. IsFromVM adds the VM Name column and the VM filter.
    ''' dayWeekTableName is the table that is queried, and MainTableName receives the result.
    ''' </summary>
    Private Function AggregateByDayofWeek(ByVal DHostlst As List(Of PerformanceCollection), ByVal Instancelst As List(Of CounterInstance), ByVal ObjCounters As Object, ByVal IsFromVM As Boolean, ByVal MainTableName As String, ByVal dayWeekTableName As String)
        Dim counterInstanceName As String = ""
        Dim CardCount As Integer
        Dim CardIndex As Integer
        Dim SQLconn As SqlClient.SqlConnection = Nothing
        Dim sqlCmd As SqlClient.SqlCommand = Nothing
        Dim objDataAdapter As OleDbDataAdapter
        Dim SqlDataAdap As SqlClient.SqlDataAdapter
        Dim instanceFound As Boolean = False
        Dim IncorrectInstanceName As Boolean = False
        Dim InstanceValue As String = String.Empty
        Dim dt As New DataTable
        Dim WeekdayQuery As String = ""
        Dim resultStr As String = ""
        Dim dayList As New List(Of String)
        Dim objDataTable As New DataTable
        ' RowIndex counts rows added to objDataTable and RowCount counts row groups started.
        ' Comparing the two decides whether a counter value opens a new row or fills the last one.
        Dim RowIndex As Integer = 0
        Dim RowCount As Integer
        ' Marks that the current group has already started, so RowCount rises only once per group.
        ' A group is one instance on one weekday, or one item on one weekday when there are no
        ' instances.
        Dim FoundCounterValue As Boolean = False
        Dim temphostname As String = String.Empty
        Dim HostTaskName As String = String.Empty
        Dim strVMName As String = String.Empty
        Try
            ' Each name is sent as the @Weekday value, so it must match the text stored in the
            ' Weekday column of the day-of-week table. The list order also sets the row order
            ' within each item.
            dayList.Add("Monday")
            dayList.Add("Tuesday")
            dayList.Add("Wednesday")
            dayList.Add("Thursday")
            dayList.Add("Friday")
            dayList.Add("Saturday")
            dayList.Add("Sunday")
            ' The fixed columns must come first and in this order, because Rows.Add below fills
            ' columns by position: host, optional VM, instance, weekday, then the first counter
            ' column.
            If Not objDataTable.Columns.Contains("Host Name") Then
                objDataTable.Columns.Add("Host Name", GetType(String))
            End If
            If IsFromVM = True Then
                If Not objDataTable.Columns.Contains("VM Name") Then
                    objDataTable.Columns.Add("VM Name", GetType(String))
                End If
            End If
            If Not objDataTable.Columns.Contains("Instance Name") Then
                objDataTable.Columns.Add("Instance Name", GetType(String))
            End If
            If Not objDataTable.Columns.Contains("Summarize(By Day of week)") Then
                objDataTable.Columns.Add("Summarize(By Day of week)", GetType(String))
            End If
            For Each DataItem In DHostlst
                ' CardIndex restarts for every item, so the progress bar runs from 0 to 6 again
                ' for each host or VM.
                CardIndex = 0
                If IsFromVM = True Then
                    strVMName = DataItem.VMName
                    temphostname = DataItem.HostName
                    HostTaskName = DataItem.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Day of Week summarize report for Selected VM " & Hyper_V_Suite_Common.mGlob.Quotes(CType(strVMName, Object)) & Space(1) & "in" & Space(1) & Hyper_V_Suite_Common.mGlob.Quotes(CType(temphostname, Object)) & "...")
                Else
                    temphostname = DataItem.HostName
                    HostTaskName = DataItem.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Day of Week summarize report for Host " & Hyper_V_Suite_Common.mGlob.Quotes(CType(temphostname, Object)) & Space(1) & "...")
                End If
                ' CardCount is always 7, the number of weekdays.
                CardCount = dayList.Count
                objProcessingDlg.SetMaxProgressBarValue(CardCount)
                For Each dayorder In dayList
                    objProcessingDlg.SetProgress(CardIndex, CardCount)
                    Dim AverageValue As Double
                    FoundCounterValue = False
                    ' With instances, each matching instance gets its own row per weekday. With an
                    ' empty list, each item gets one row per weekday with an empty Instance Name,
                    ' and that empty name is also the query filter.
                    If Instancelst.Count > 0 Then
                        For Each Instance As CounterInstance In Instancelst
                            ' Or evaluates both comparisons, ignoring case. In host mode strVMName
                            ' keeps its initial empty value, so the VM test matches only instances
                            ' whose VMName is empty.
                            If String.Equals(temphostname, Instance.HostName, StringComparison.InvariantCultureIgnoreCase) Or _
                                     String.Equals(strVMName, Instance.VMName, StringComparison.InvariantCultureIgnoreCase) Then
                                ' Resetting here makes each instance open its own row on the
                                ' current weekday.
                                FoundCounterValue = False
                                For Each Counter In ObjCounters
                                    Dim key As String = Counter.Key
                                    ' Dots, backslashes and slashes become spaces so the key
                                    ' matches the column names in the day-of-week table and in
                                    ' objDataTable. For example, A.B/C becomes "A B C".
                                    If key.Contains(".") Or key.Contains("\") Or key.Contains("/") Then
                                        key = key.Replace(".", " ")
                                        key = key.Replace("\", " ")
                                        key = key.Replace("/", " ")
                                    End If
                                    If Not (objDataTable.Columns.Contains(key)) Then
                                        objDataTable.Columns.Add(key, GetType(Double))
                                    End If
                                    ' A fresh table per query keeps the previous counter's result
                                    ' from being read again.
                                    dt = New DataTable
                                    If IsFromVM = True Then
                                        ' Column and table names cannot be parameters, so they are
                                        ' placed in brackets in the text, while the filter values
                                        ' go through parameters. AVG with no GROUP BY returns a
                                        ' single row, which is NULL when no rows match.
                                        WeekdayQuery = "Select AVG([" & key & "]) AS TEST From  [" & dayWeekTableName & "]  Where [Host Name] = @HostName AND [VM Name] = @VMName AND [Instance Name] = @InstanceName AND [Weekday] = @Weekday"
                                    Else
                                        WeekdayQuery = "Select AVG([" & key & "]) AS TEST From  [" & dayWeekTableName & "]  Where [Host Name] = @HostName AND [Instance Name] = @InstanceName AND [Weekday] = @Weekday"
                                    End If
                                    ' A value of 0 selects the Jet file at PerformanceDB and 1
                                    ' selects SQL Server. Any other value runs no query and leaves
                                    ' dt empty, so nothing is written for this counter.
                                    If ADConnectionManager.BackEndDatabase = 0 Then
                                        Dim strConnect As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB
                                        objDataAdapter = New OleDbDataAdapter(WeekdayQuery, strConnect)
                                        AddDayOfWeekParameters(objDataAdapter.SelectCommand, IsFromVM, temphostname, strVMName, Instance.InstanceName, dayorder)
                                        Dim objDataCommandBuilder As New OleDbCommandBuilder(objDataAdapter)
                                        objDataAdapter.Fill(dt)
                                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                        ' The connection is opened and closed around each
                                        ' counter's query. The catch block also closes it if Fill
                                        ' throws.
                                        mGlob.OpenSQLConnection(SQLconn, ADConnectionManager.GetSQLDBName)
                                        sqlCmd = New SqlClient.SqlCommand(WeekdayQuery, SQLconn)
                                        AddDayOfWeekParameters(sqlCmd, IsFromVM, temphostname, strVMName, Instance.InstanceName, dayorder)
                                        SqlDataAdap = New SqlClient.SqlDataAdapter(sqlCmd)
                                        SqlDataAdap.Fill(dt)
                                        mGlob.CloseSQLConnection(SQLconn, False)
                                    End If
                                    ' A non-empty result updates the row bookkeeping below,
                                    ' whether the average is a number or NULL.
                                    If dt.Rows.Count > 0 Then
                                        For Each Row As DataRow In dt.Rows
                                            If Not (IsDBNull(Row(0))) Then
                                                If (FoundCounterValue = False) Then
                                                    RowCount += 1
                                                    FoundCounterValue = True
                                                End If
                                                AverageValue = CDbl(Row(0))
                                                ' Worked example with counters A then B for one
                                                ' instance on Monday and RowIndex 0. A raises
                                                ' RowCount to 1, which is greater than 0, so a row
                                                ' is added and RowIndex becomes 1. B sees RowCount 1
                                                ' <= 1 and writes into Rows(0)(B). The next group
                                                ' raises RowCount to 2 and adds a new row.
                                                If (RowCount <= RowIndex) Then
                                                    objDataTable.Rows(RowIndex - 1)(key) = AverageValue
                                                Else
                                                    If IsFromVM = True Then
                                                        ' The value lands in the first counter column by
                                                        ' position. That column is this key's column when
                                                        ' this is the first counter of the group.
                                                        objDataTable.Rows.Add(temphostname, strVMName, Instance.InstanceName, dayorder, (AverageValue))
                                                    Else
                                                        objDataTable.Rows.Add(temphostname, Instance.InstanceName, dayorder, (AverageValue))
                                                    End If
                                                    RowIndex += 1
                                                End If
                                            Else
                                                ' A NULL average, meaning no samples for that
                                                ' weekday, is stored as 0.0 and still opens the row.
                                                ' So the weekday gets a row even without data.
                                                If (FoundCounterValue = False) Then
                                                    RowCount += 1
                                                    FoundCounterValue = True
                                                End If
                                                If (RowCount <= RowIndex) Then
                                                    objDataTable.Rows(RowIndex - 1)(key) = 0.0
                                                Else
                                                    If IsFromVM = True Then
                                                        objDataTable.Rows.Add(temphostname, strVMName, Instance.InstanceName, dayorder, 0.0)
                                                    Else
                                                        objDataTable.Rows.Add(temphostname, Instance.InstanceName, dayorder, 0.0)
                                                    End If
                                                    RowIndex += 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    Else
                        ' Same steps as the instance branch, but with an empty instance name.
                        ' FoundCounterValue is reset only per weekday here, so all counters share
                        ' one row per item and weekday.
                        For Each Counter In ObjCounters
                            Dim key As String = Counter.Key
                            If key.Contains(".") Or key.Contains("\") Or key.Contains("/") Then
                                key = key.Replace(".", " ")
                                key = key.Replace("\", " ")
                                key = key.Replace("/", " ")
                            End If
                            If Not (objDataTable.Columns.Contains(key)) Then
                                objDataTable.Columns.Add(key, GetType(Double))
                            End If
                            dt = New DataTable
                            If IsFromVM = True Then
                                WeekdayQuery = "Select AVG([" & key & "]) AS TEST From  [" & dayWeekTableName & "]  Where [Host Name] = @HostName AND [VM Name] = @VMName AND [Instance Name] = @InstanceName AND [Weekday] = @Weekday"
                            Else
                                WeekdayQuery = "Select AVG([" & key & "]) AS TEST From  [" & dayWeekTableName & "]  Where [Host Name] = @HostName AND [Instance Name] = @InstanceName AND [Weekday] = @Weekday"
                            End If
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                Dim strConnect As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB
                                objDataAdapter = New OleDbDataAdapter(WeekdayQuery, strConnect)
                                ' Passing "" as the instance value averages only rows whose
                                ' Instance Name is empty.
                                AddDayOfWeekParameters(objDataAdapter.SelectCommand, IsFromVM, temphostname, strVMName, "", dayorder)
                                Dim objDataCommandBuilder As New OleDbCommandBuilder(objDataAdapter)
                                objDataAdapter.Fill(dt)
                            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                mGlob.OpenSQLConnection(SQLconn, ADConnectionManager.GetSQLDBName)
                                sqlCmd = New SqlClient.SqlCommand(WeekdayQuery, SQLconn)
                                AddDayOfWeekParameters(sqlCmd, IsFromVM, temphostname, strVMName, "", dayorder)
                                SqlDataAdap = New SqlClient.SqlDataAdapter(sqlCmd)
                                SqlDataAdap.Fill(dt)
                                mGlob.CloseSQLConnection(SQLconn, False)
                            End If
                            If dt.Rows.Count > 0 Then
                                For Each Row As DataRow In dt.Rows
                                    Dim val As Double
                                    If Not (IsDBNull(Row(0))) Then
                                        If (FoundCounterValue = False) Then
                                            RowCount += 1
                                            FoundCounterValue = True
                                        End If
                                        val = CDbl(Row(0))

                                        ' Only non-null averages from this branch are appended,
                                        ' keyed by weekday name. A day with no data adds no pair
                                        ' to the returned list, even though it gets a 0.0 row in
                                        ' the table.
                                        Valuelist.Add(New KeyValuePair(Of String, Double)(dayorder, val))
                                        If (RowCount <= RowIndex) Then
                                            objDataTable.Rows(RowIndex - 1)(key) = val
                                        Else
                                            If IsFromVM = True Then
                                                objDataTable.Rows.Add(temphostname, strVMName, "", dayorder, (val))
                                            Else
                                                objDataTable.Rows.Add(temphostname, "", dayorder, (val))
                                            End If

                                            RowIndex += 1
                                        End If
                                    Else
                                        If (FoundCounterValue = False) Then
                                            RowCount += 1
                                            FoundCounterValue = True
                                        End If
                                        ' Keeps the same 0.0 default as the instance branch, so
                                        ' the table shape does not depend on which branch ran.
                                        Dim avg As Double = 0.0
                                        If (RowCount <= RowIndex) Then
                                            objDataTable.Rows(RowIndex - 1)(key) = avg
                                        Else
                                            If IsFromVM = True Then
                                                objDataTable.Rows.Add(temphostname, strVMName, "", dayorder, (avg))
                                            Else
                                                objDataTable.Rows.Add(temphostname, "", dayorder, (avg))
                                            End If

                                            RowIndex += 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' Progress advances once per weekday, after all instances and counters for
                    ' that day are queried.
                    CardIndex += 1
                Next

            Next
            ' The whole table is written in one call after all items are processed. An exception
            ' anywhere before this jumps to the catch block, so nothing is stored.
            FillDataTableinDB(objDataTable, PerformanceDB, MainTableName)
        Catch ex As Exception
            ' Errors are logged and not rethrown. The caller still receives Valuelist with
            ' whatever pairs were appended before the failure.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AggregateByDayOfWeek")
            mGlob.CloseSQLConnection(SQLconn, False)

        End Try
        Return Valuelist
    End Function

    ''' <summary>
    ''' Adds the filter parameters in the same order as the placeholders in WeekdayQuery. It works
    ''' on DbCommand, so the same code serves the OleDb and SqlClient commands. The order matters
    ''' because the OLE DB provider binds parameters by position, not by name.
    ''' </summary>
    Private Shared Sub AddDayOfWeekParameters(ByVal Command As System.Data.Common.DbCommand, ByVal IsFromVM As Boolean, ByVal HostValue As String, ByVal VMValue As String, ByVal InstanceValue As String, ByVal DayName As String)
        Dim Names As String()
        Dim Values As String()
        ' The VM variant has four placeholders and the host variant three. IsFromVM must match the
        ' query text the caller built, or the values shift to the wrong placeholders.
        If IsFromVM = True Then
            Names = {"@HostName", "@VMName", "@InstanceName", "@Weekday"}
            Values = {HostValue, VMValue, InstanceValue, DayName}
        Else
            Names = {"@HostName", "@InstanceName", "@Weekday"}
            Values = {HostValue, InstanceValue, DayName}
        End If
        ' Names and Values have equal lengths in both branches, so the index pairs each name with
        ' its value.
        For Index As Integer = 0 To Names.Length - 1
            Dim Parameter As System.Data.Common.DbParameter = Command.CreateParameter()
            Parameter.ParameterName = Names(Index)
            ' A Nothing value is sent as an empty string, so each placeholder always receives a
            ' value.
            Parameter.Value = If(Values(Index), String.Empty)
            Command.Parameters.Add(Parameter)
        Next
    End Sub
End Class
