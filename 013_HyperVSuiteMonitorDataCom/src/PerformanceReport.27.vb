' Builds a weekly performance summary for each host or VM in a list by averaging every counter in
' Counters from a weekly table, for weeks 1 to 52, then hands the finished table to
' FillVMSummaryDataTableinDB. When counter instances are supplied, each matching instance gets its
' own row per week, named in Hard Disk Name; otherwise one row per week is built. Each average
' comes from a parameterized AVG query, run against a Jet file through OleDb or against SQL
' Server, as chosen by ADConnectionManager.BackEndDatabase. AddQueryParameters binds the filter
' values in the order their @P placeholders appear in each query. Progress and a description are
' reported through objProcessingDlg as weeks are processed.
#Region " Imports "

Imports OleDb
Imports Hyper_V_Suite_Common
Imports System.Management
Imports System.Management.Automation
Imports System.Data.SqlClient
Imports System.Data
Imports Microsoft.VisualBasic

#End Region

#Region " HyperVMonitorDataCom "

Partial Public Class PerformanceReport
   Inherits DataCollectionBase


#Region " Variables / Objects "

#End Region

   ''' <summary>
   ''' Aggregate VM Performance Summary By Week
   ''' </summary>
    Private Function AggregateVMSummaryByWeek(ByVal Dhostlst As List(Of PerformanceCollection), ByVal Instancelst As List(Of CounterInstance),
                                              ByVal IsFromVM As Boolean, ByVal MainTableName As String, ByVal weekTable As String) As Object
     ' Opened by mGlob.OpenSQLConnection before each SQL Server query and closed by
     ' mGlob.CloseSQLConnection after it, so no connection is held from one query to the next.
     Dim con As Object = Nothing
     Dim HDCounterValue As Double
     ' Counts the weeks finished for the current entry and drives the progress bar; it is reset to
     ' zero after each entry.
     Dim ConRecords As Integer
     ' Counts row groups that produced a result, where a group is one instance in one week or just
     ' one week. ColCount counts the rows added to DtSummary. While a group is in progress the two
     ' are equal, so later counters write into the last row. When a new group starts, RecordCount
     ' moves one past ColCount, and that is what adds a new row.
     Dim RecordCount As Integer
     Dim TotalWeeks As Integer
     Dim dt As New System.Data.DataTable
     Dim query As String = ""
     Dim ColCount As Integer = 0
     ' Marks that the current group has already bumped RecordCount, so only its first result can
     ' add a row.
     Dim FoundRecordCount As Boolean = False
     Dim DtSummary As New DataTable
     Dim TaskName As String = ""
     Dim HostName As String = ""
     Dim PerformanceValue As Double
     Dim VMName As String = ""

     Try
            ' The four text columns come first, so the fifth positional value given to Rows.Add
            ' lands in the first counter column added later.
            If Not DtSummary.Columns.Contains("Host Name") Then
                DtSummary.Columns.Add("Host Name", GetType(String))
            End If
            If Not DtSummary.Columns.Contains("VM Name") Then
                DtSummary.Columns.Add("VM Name", GetType(String))
            End If
            If Not DtSummary.Columns.Contains("Hard Disk Name") Then
                DtSummary.Columns.Add("Hard Disk Name", GetType(String))
            End If
            If Not DtSummary.Columns.Contains("Summarize(By Week)") Then
                DtSummary.Columns.Add("Summarize(By Week)", GetType(String))
            End If
            '----Insert HostName,VM Name and Hard Disk Name in Datatable
            For Each Dhost As PerformanceCollection In Dhostlst

                ' VMName is only assigned in VM mode; in host mode it is never set, so the VM Name
                ' filter and the VM Name column of added rows stay empty for the whole call.
                If IsFromVM = True Then
                    VMName = Dhost.VMName
                    HostName = Dhost.HostName
                    TaskName = Dhost.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Weekly summarize Report for Selected VM " & mGlob.Quotes(VMName) & Space(1) & "in" & Space(1) & mGlob.Quotes(HostName) & "...")
                Else
                    HostName = Dhost.HostName
                    TaskName = Dhost.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Weekly summarize Report for Selected Host " & mGlob.Quotes(HostName) & Space(1) & "...")
                End If

                ' The week range is fixed at 1 to 52, and the progress bar maximum is set again
                ' for each entry.
                TotalWeeks = 52
                objProcessingDlg.SetMaxProgressBarValue(TotalWeeks)
                For i = 1 To 52
                    FoundRecordCount = False

                    Dim Week As String = i.ToString()
                    ' Called before ConRecords is incremented, so it shows the weeks already done;
                    ' for example, 0 of 52 while week 1 is queried.
                    objProcessingDlg.SetProgress(ConRecords, TotalWeeks)

                    ' With instances, rows are per instance and week and carry the instance name;
                    ' without them, there is one row per week with an empty Hard Disk Name.
                    If Instancelst.Count > 0 Then

                        For Each Cinstance As CounterInstance In Instancelst
                            ' An instance is taken if its host name or its VM name matches the
                            ' current one, ignoring case; Or evaluates both comparisons.
                            If String.Equals(Cinstance.HostName, HostName, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(Cinstance.VMName, VMName, StringComparison.InvariantCultureIgnoreCase) Then
                                ' Starts a new row group for each matching instance, so its first
                                ' result adds a fresh row.
                                FoundRecordCount = False
                                For Each strCounterKey As String In Counters.Keys
                                    Dim CounterName As String = strCounterKey
                                    ' Dots, backslashes and slashes become spaces, so "a.b/c"
                                    ' turns into "a b c". The same cleaned name is used for the
                                    ' DtSummary column and for the bracketed column in the query.
                                    If CounterName.Contains(".") Or CounterName.Contains("\") Or CounterName.Contains("/") Then
                                        CounterName = CounterName.Replace(".", " ")
                                        CounterName = CounterName.Replace("\", " ")
                                        CounterName = CounterName.Replace("/", " ")
                                    End If
                                    ' Each counter column is added only the first time it is seen;
                                    ' later entries and weeks reuse it.
                                    If Not DtSummary.Columns.Contains(CounterName) Then
                                        DtSummary.Columns.Add(CounterName, GetType(Double))
                                    End If
                                    dt = New DataTable
                                    ' The counter and table names are joined into the SQL inside
                                    ' brackets, while host, VM, disk name and week are passed as
                                    ' @P0 to @P3 in that order.
                                    query = "Select AVG(" & "[" & CounterName & "]" & ") AS TEST From  " & "[" & weekTable & "]" & " " & " Where [Host Name]" & " = @P0" & " AND [VM Name]" & " ="
                                    query &= "@P1" + " AND [Hard Disk Name]" + "=" + "@P2" + " AND [Week]" & " =" & "@P3"
                                    ' On Access, the adapter built from a connection string opens
                                    ' and closes its own connection around Fill; on SQL Server,
                                    ' the Finally closes the shared connection even when Fill
                                    ' throws.
                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                        Dim ResultsDB As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB
                                        Dim adp As New OleDb.OleDbDataAdapter(query, ResultsDB)
                                        ' OleDb binds parameters by position rather than by name,
                                        ' so the argument order here must follow the placeholder
                                        ' order in the query.
                                        AddQueryParameters(adp.SelectCommand, HostName, VMName, Cinstance.InstanceName, Week)
                                        Dim builder As OleDbCommandBuilder = New OleDbCommandBuilder(adp)
                                        adp.Fill(dt)
                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                        mGlob.OpenSQLConnection(con, ADConnectionManager.GetSQLDBName)
                                        Try
                                            Dim sqlc As SqlCommand = New SqlCommand(query, con)
                                            AddQueryParameters(sqlc, HostName, VMName, Cinstance.InstanceName, Week)
                                            Dim sqld As New SqlDataAdapter(sqlc)
                                            sqld.Fill(dt)
                                        Finally
                                            mGlob.CloseSQLConnection(con, False)
                                        End Try
                                    End If

                                    ' An AVG without GROUP BY returns a single row, which holds
                                    ' DBNull when no data matches; that case is stored as 0.0
                                    ' below.
                                    If dt.Rows.Count > 0 Then
                                        For Each DRow As DataRow In dt.Rows
                                            If IsDBNull(DRow(0)) = False Then
                                                ' For the first instance in week 1, RecordCount
                                                ' becomes 1, which is more than ColCount 0, so row 0
                                                ' is added and ColCount becomes 1. Each further
                                                ' counter then sees 1 <= 1 and writes into Rows(0).
                                                ' The next instance raises RecordCount to 2 and adds
                                                ' row 1.
                                                If FoundRecordCount = False Then
                                                    RecordCount += 1
                                                    FoundRecordCount = True
                                                End If
                                                HDCounterValue = DRow(0)
                                                If RecordCount <= ColCount Then
                                                    DtSummary.Rows(ColCount - 1).Item(CounterName) = HDCounterValue
                                                Else
                                                    If IsFromVM = True Then
                                                        ' Rows.Add fills columns by position: Host Name, VM
                                                        ' Name, the instance as Hard Disk Name, the week
                                                        ' number as text, then the value into the first
                                                        ' counter column.
                                                        DtSummary.Rows.Add(HostName, VMName, Cinstance.InstanceName, Week, HDCounterValue)
                                                    Else
                                                        ' Host mode leaves VM Name empty in the stored row.
                                                        DtSummary.Rows.Add(HostName, "", Cinstance.InstanceName, Week, HDCounterValue)
                                                    End If

                                                    ColCount += 1
                                                End If
                                            Else
                                                If FoundRecordCount = False Then
                                                    RecordCount += 1
                                                    FoundRecordCount = True
                                                End If
                                                If RecordCount <= ColCount Then
                                                    ' A null average is written as 0.0, so a counter
                                                    ' without data reads the same as a zero average.
                                                    DtSummary.Rows(ColCount - 1).Item(CounterName) = 0.0
                                                Else
                                                    If IsFromVM = True Then
                                                        DtSummary.Rows.Add(HostName, VMName, Cinstance.InstanceName, Week, 0.0)
                                                    Else
                                                        DtSummary.Rows.Add(HostName, "", Cinstance.InstanceName, Week, 0.0)
                                                    End If
                                                    ColCount += 1
                                                End If
                                            End If

                                        Next
                                    End If
                                Next
                            End If
                        Next
                    Else
                        ' This is the same per-counter loop without a disk filter.
                        ' FoundRecordCount is only reset at the start of each week, so each week
                        ' forms one row group.
                        For Each strCounterKey As String In Counters.Keys
                            Dim CounterName As String = strCounterKey
                            If CounterName.Contains(".") Or CounterName.Contains("\") Or CounterName.Contains("/") Then
                                CounterName = CounterName.Replace(".", " ")
                                CounterName = CounterName.Replace("\", " ")
                                CounterName = CounterName.Replace("/", " ")
                            End If
                            If Not DtSummary.Columns.Contains(CounterName) Then
                                DtSummary.Columns.Add(CounterName, GetType(Double))
                            End If
                            dt = New DataTable
                            ' This query uses the replaced name, and the value is written to the
                            ' column with the replaced name.
                            query = "Select AVG(" & "[" & CounterName & "]" & ") AS TEST From  " & "[" & weekTable & "]" & " " & " Where [Host Name]" & " = @P0" & " AND [VM Name]" & " = "
                            ' Only three filters here: host, VM and week, bound as @P0 to @P2.
                            query &= "@P1" & " AND [Week]" & " =" & "@P2"
                            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                Dim ResultsDB As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB
                                Dim adp As New OleDb.OleDbDataAdapter(query, ResultsDB)
                                AddQueryParameters(adp.SelectCommand, HostName, VMName, Week)
                                Dim builder As OleDbCommandBuilder = New OleDbCommandBuilder(adp)
                                adp.Fill(dt)
                            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                mGlob.OpenSQLConnection(con, ADConnectionManager.GetSQLDBName)
                                Dim sqlc As SqlCommand = New SqlCommand(query, con)
                                AddQueryParameters(sqlc, HostName, VMName, Week)
                                Dim sqld As New SqlDataAdapter(sqlc)
                                ' Fill runs inside the Try, so the connection is closed by mGlob
                                ' even if the query fails.
                                Try
                                    sqld.Fill(dt)
                                Finally
                                    mGlob.CloseSQLConnection(con, False)
                                End Try
                            End If
                            If dt.Rows.Count > 0 Then

                                For Each DRow As DataRow In dt.Rows
                                    If IsDBNull(DRow(0)) = False Then
                                        If FoundRecordCount = False Then
                                            RecordCount += 1
                                            FoundRecordCount = True
                                        End If
                                        PerformanceValue = DRow(0)
                                        If RecordCount <= ColCount Then
                                            DtSummary.Rows(ColCount - 1).Item(CounterName) = PerformanceValue
                                        Else
                                            If IsFromVM = True Then
                                                ' With no instance to report, Hard Disk Name is
                                                ' stored as an empty string.
                                                DtSummary.Rows.Add(HostName, VMName, "", Week, PerformanceValue)
                                            Else
                                                DtSummary.Rows.Add(HostName, "", "", Week, PerformanceValue)
                                            End If
                                            ColCount += 1
                                        End If
                                    Else
                                        If FoundRecordCount = False Then
                                            RecordCount += 1
                                            FoundRecordCount = True
                                        End If
                                        If RecordCount <= ColCount Then
                                            DtSummary.Rows(ColCount - 1).Item(CounterName) = 0.0
                                        Else
                                            If IsFromVM = True Then
                                                DtSummary.Rows.Add(HostName, VMName, "", Week, 0.0)
                                            Else
                                                DtSummary.Rows.Add(HostName, "", "", Week, 0.0)
                                            End If
                                            ColCount += 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If

                    ' One more week done, which the next SetProgress call reports.
                    ConRecords += 1
                Next
                ' Reset so the progress for the next entry starts from zero.
                ConRecords = 0
            Next

            '-----------------INSERT IN DB-------------------------
            FillVMSummaryDataTableinDB(DtSummary, PerformanceDB, MainTableName)
        Catch ex As Exception
            ' Any exception, even from one query, ends the whole run here. The error is logged and
            ' not rethrown. Nothing reaches FillVMSummaryDataTableinDB, because that call comes
            ' after the loops.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AggregateVMSummaryByWeek")
        End Try

        ' Returns the class's Valuelist whether or not the run succeeded; DtSummary itself is not
        ' returned.
        Return Valuelist
    End Function

    ''' <summary>
    ''' Adds the filter values of a summary query as parameters @P0, @P1, ... in the given order
    ''' </summary>
    Private Shared Sub AddQueryParameters(ByVal cmd As IDbCommand, ByVal ParamArray values() As String)
        ' Values must be passed in the order their placeholders appear in the query, because OleDb
        ' matches parameters by position.
        For Each value As String In values
            Dim param As IDbDataParameter = cmd.CreateParameter()
            ' The name is built from the current parameter count, so the first value becomes @P0
            ' and the third becomes @P2.
            param.ParameterName = "@P" & cmd.Parameters.Count
            ' A Nothing value is bound as an empty string, so the filter compares against ""
            ' rather than NULL.
            param.Value = If(value, "")
            cmd.Parameters.Add(param)
        Next
    End Sub

End Class

#End Region
