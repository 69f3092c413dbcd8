' Builds a month-by-month summary table of counter averages for each host or VM in a list, then
' hands the table to a database write. For every collection entry and each of the twelve months,
' it queries the month table once per counter. The query goes to either an Access file through OLE
' DB or to SQL Server. The per-counter averages are folded into one row per entry, instance and
' month. Rows grow one counter column at a time, so the row counters and the verify flag must stay
' in step across all the nested loops.
Imports OleDb
Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common
Partial Public Class PerformanceReport
    Inherits DataCollectionBase

    ''' <summary>
    ''' Each output row holds the host, VM and disk names, the month, and one Double column per
    ''' counter. When the instance list has items, a row is made for each matching instance in each
    ''' month; otherwise each entry gets one row per month. IsFromVM decides whether the VM name is
    ''' read from each entry and written into the rows.
    ''' </summary>
    Private Function AggregateVMSummaryByMonth(ByVal Dhostlist As List(Of PerformanceCollection), ByVal Instancelst As List(Of Hyper_V_Suite_Common.CounterInstance), ByVal IsFromVM As Boolean, ByVal MainTableName As String, ByVal MonthTable As String)
        ' verify becomes True once the first counter's result for the current instance (or month)
        ' has started a row, so later counters fill that row instead of adding a new one.
        Dim verify As Boolean
        Dim cmdstr As String = ""
        Dim rowcnt As Integer = 0
        Dim data_table As New DataTable
        ' instcnt counts the rows added to valuetable across the whole call, so Rows(instcnt - 1)
        ' is always the newest row.
        Dim instcnt As Integer = 0
        Dim columnname As String = ""
        Dim valuetable As New DataTable
        Dim hostn As String = String.Empty
        ' vmn is assigned only when IsFromVM; on the host path it keeps its starting empty value,
        ' and the queries compare [VM Name] against an empty string.
        Dim vmn As String = String.Empty
        Dim taskn As String = String.Empty
        Try
            Dim HyperVhostConnection As SqlConnection = Nothing
            Dim VMHOSTConnection As SqlConnection = Nothing
            Dim bflag As Boolean = False
            Dim bVMHFlag As Boolean = False
            Dim InsName As String = String.Empty
            ' The four text columns come first, so Rows.Add with five values puts the names and
            ' month in them and places the first counter's result in the fifth position, which is
            ' the first counter column added below.
            If Not valuetable.Columns.Contains("Host Name") Then valuetable.Columns.Add("Host Name", GetType(String))
            If Not valuetable.Columns.Contains("VM Name") Then valuetable.Columns.Add("VM Name", GetType(String))
            If Not valuetable.Columns.Contains("Hard Disk Name") Then valuetable.Columns.Add("Hard Disk Name", GetType(String))
            If Not valuetable.Columns.Contains("Summarize(By Month)") Then valuetable.Columns.Add("Summarize(By Month)", GetType(String))
            For Each data As PerformanceCollection In Dhostlist
                If IsFromVM Then
                    vmn = data.VMName
                    hostn = data.HostName
                    taskn = data.TaskName
                Else
                    hostn = data.HostName
                    taskn = data.TaskName
                End If
                Dim DayCnt As Integer = 0
                If IsFromVM Then
                    objProcessingDlg.SetReportDescription("Aggregating Monthly summarize report for Selected VM " & Quotes(vmn) & Space(1) & "in" & Space(1) & Quotes(hostn) & "...")
                Else
                    objProcessingDlg.SetReportDescription("Aggregating Monthly summarize report for Host " & Quotes(hostn) & Space(1) & "...")
                End If
                Dim iMaxProgBar As Integer = 12
                objProcessingDlg.SetMaxProgressBarValue(iMaxProgBar)
                For dayi = 1 To 12
                    objProcessingDlg.SetProgress(DayCnt, iMaxProgBar)
                    ' curmonth is both the value compared with the [Month] column and the text
                    ' stored in the Summarize(By Month) column of each row.
                    Dim curmonth As String = DayofMonth(dayi)
                    ' Declared without an initializer inside the loop, discnt keeps its value
                    ' across months and entries in Visual Basic. It therefore keeps pace with
                    ' instcnt: it is raised once per new row, and a new row is added only when it
                    ' has moved past instcnt.
                    Dim discnt As Integer
                    verify = False
                    If Instancelst.Count > 0 Then
                        For Each ls In Instancelst
                            ' An instance is taken when its host name or its VM name equals the
                            ' current one, ignoring case; verify is then cleared so this instance
                            ' starts its own row.
                            If (String.Equals(hostn, ls.HostName, StringComparison.InvariantCultureIgnoreCase)) Or (String.Equals(vmn, ls.VMName, StringComparison.InvariantCultureIgnoreCase)) Then
                                verify = False
                                For Each kvp In Counters.Keys
                                    Dim NewKvp As String = kvp
                                    ' Dots, backslashes and slashes in a counter key become
                                    ' spaces. The same cleaned name is used as the valuetable
                                    ' column and as the bracketed column in the query, so the two
                                    ' stay aligned.
                                    If NewKvp.Contains(".") Or (NewKvp.Contains("\")) Or (NewKvp.Contains("/")) Then
                                        NewKvp = NewKvp.Replace(".", " ")
                                        NewKvp = NewKvp.Replace("\", " ")
                                        NewKvp = NewKvp.Replace("/", " ")
                                    End If
                                    ' Each counter column is added on first use, before any value
                                    ' is stored in it, so the assignment by name below always
                                    ' finds it.
                                    If Not valuetable.Columns.Contains(NewKvp) Then valuetable.Columns.Add(NewKvp, GetType(Double))
                                    data_table = New DataTable
                                    ' The counter and table names are joined into the query text
                                    ' inside brackets, while the filter values go through
                                    ' parameters. AVG without GROUP BY returns one row, which
                                    ' holds NULL when no rows match.
                                    cmdstr = "Select AVG([" & NewKvp & "]) AS TEST From  [" & MonthTable & "]  Where [Host Name] = @HostName AND [VM Name] = @VMName AND [Hard Disk Name] = @HardDiskName AND [Month] = @Month"
                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                        Dim strCon As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB
                                        Dim da As New OleDbDataAdapter(cmdstr, strCon)
                                        ' OLE DB binds these parameters by position, not by name,
                                        ' so they must be added in the order the placeholders
                                        ' appear in the query; If(x, String.Empty) turns Nothing
                                        ' into an empty string.
                                        da.SelectCommand.Parameters.AddWithValue("@HostName", If(hostn, String.Empty))
                                        da.SelectCommand.Parameters.AddWithValue("@VMName", If(vmn, String.Empty))
                                        da.SelectCommand.Parameters.AddWithValue("@HardDiskName", If(ls.InstanceName, String.Empty))
                                        da.SelectCommand.Parameters.AddWithValue("@Month", If(curmonth, String.Empty))
                                        Dim dsb As New OleDbCommandBuilder(da)
                                        da.Fill(data_table)
                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                        ' The SQL Server connection is opened for each single
                                        ' query and closed in the Finally block, so it does not
                                        ' stay open between counters even when Fill throws.
                                        OpenSQLConnection(HyperVhostConnection, ADConnectionManager.GetSQLDBName())
                                        Dim SqlCmd As SqlCommand = New SqlCommand(cmdstr, HyperVhostConnection)
                                        SqlCmd.Parameters.AddWithValue("@HostName", If(hostn, String.Empty))
                                        SqlCmd.Parameters.AddWithValue("@VMName", If(vmn, String.Empty))
                                        SqlCmd.Parameters.AddWithValue("@HardDiskName", If(ls.InstanceName, String.Empty))
                                        SqlCmd.Parameters.AddWithValue("@Month", If(curmonth, String.Empty))
                                        Dim da As New SqlDataAdapter(SqlCmd)
                                        Try
                                            da.Fill(data_table)
                                        Finally
                                            CloseSQLConnection(HyperVhostConnection, False)
                                        End Try
                                    End If
                                    If data_table.Rows.Count > 0 Then
                                        For Each row As DataRow In data_table.Rows
                                            ' A NULL average means no rows matched for that month;
                                            ' the Else branch below stores it as 0.0 through the
                                            ' same row logic.
                                            If Not IsDBNull(row(0)) Then
                                                If Not verify Then
                                                    discnt += 1
                                                    verify = True
                                                End If
                                                Dim result As Double = CDbl(row(0))
                                                ' Worked example: with instcnt 0 and discnt 0, the
                                                ' first counter of an instance raises discnt to 1,
                                                ' and since 1 > 0 a row is added and instcnt becomes
                                                ' 1. The second counter finds verify True and discnt
                                                ' 1 <= instcnt 1, so it writes into Rows(0). The
                                                ' next instance clears verify, discnt becomes 2 > 1,
                                                ' and a second row is started.
                                                If discnt <= instcnt Then
                                                    valuetable.Rows(instcnt - 1)(NewKvp) = result
                                                Else
                                                    If IsFromVM Then
                                                        ' On the host path, the VM Name column is written as
                                                        ' an empty string rather than vmn.
                                                        valuetable.Rows.Add(hostn, vmn, ls.InstanceName, curmonth, result)
                                                    Else
                                                        valuetable.Rows.Add(hostn, "", ls.InstanceName, curmonth, result)
                                                    End If
                                                    instcnt += 1
                                                End If
                                            Else
                                                If Not verify Then
                                                    discnt += 1
                                                    verify = True
                                                End If
                                                If discnt <= instcnt Then
                                                    valuetable.Rows(instcnt - 1)(NewKvp) = 0.0
                                                Else
                                                    If IsFromVM Then
                                                        valuetable.Rows.Add(hostn, vmn, ls.InstanceName, curmonth, 0.0)
                                                    Else
                                                        valuetable.Rows.Add(hostn, "", ls.InstanceName, curmonth, 0.0)
                                                    End If
                                                    instcnt += 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    Else
                        ' Without instances, the query drops the disk filter and each entry gets
                        ' one row per month with an empty Hard Disk Name. verify is cleared only
                        ' at the top of each month, so all counters of that month share one row.
                        For Each kvp In Counters.Keys
                            Dim NewKvp As String = kvp
                            If NewKvp.Contains(".") Or (NewKvp.Contains("\")) Or (NewKvp.Contains("/")) Then
                                NewKvp = NewKvp.Replace("/", " ")
                                NewKvp = NewKvp.Replace(".", " ")
                                NewKvp = NewKvp.Replace("\", " ")
                            End If

                            If Not valuetable.Columns.Contains(NewKvp) Then valuetable.Columns.Add(NewKvp, GetType(Double))
                            data_table = New DataTable
                            cmdstr = "Select AVG([" & NewKvp & "]) AS TEST From  [" & MonthTable & "]  Where [Host Name] = @HostName AND [VM Name] = @VMName AND [Month] = @Month"
                            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                Dim strCon As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB
                                Dim da As New OleDbDataAdapter(cmdstr, strCon)
                                da.SelectCommand.Parameters.AddWithValue("@HostName", If(hostn, String.Empty))
                                da.SelectCommand.Parameters.AddWithValue("@VMName", If(vmn, String.Empty))
                                da.SelectCommand.Parameters.AddWithValue("@Month", If(curmonth, String.Empty))
                                Dim dsb As New OleDbCommandBuilder(da)
                                da.Fill(data_table)
                            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                OpenSQLConnection(HyperVhostConnection, ADConnectionManager.GetSQLDBName())
                                Dim SqlCmd As SqlCommand = New SqlCommand(cmdstr, HyperVhostConnection)
                                SqlCmd.Parameters.AddWithValue("@HostName", If(hostn, String.Empty))
                                SqlCmd.Parameters.AddWithValue("@VMName", If(vmn, String.Empty))
                                SqlCmd.Parameters.AddWithValue("@Month", If(curmonth, String.Empty))
                                Dim da As New SqlDataAdapter(SqlCmd)
                                Try
                                    da.Fill(data_table)
                                Finally
                                    CloseSQLConnection(HyperVhostConnection, False)
                                End Try
                            End If
                            ' This mirrors the instance branch: the first counter adds the row and
                            ' later counters fill the newest row, with NULL averages stored as
                            ' 0.0.
                            If data_table.Rows.Count > 0 Then
                                For Each row As DataRow In data_table.Rows
                                    If Not IsDBNull(row(0)) Then
                                        If Not verify Then
                                            discnt += 1
                                            verify = True
                                        End If
                                        Dim result As Double = CDbl(row(0))
                                        If discnt <= instcnt Then
                                            valuetable.Rows(instcnt - 1)(NewKvp) = result
                                        Else
                                            If IsFromVM Then
                                                valuetable.Rows.Add(hostn, vmn, "", curmonth, result)
                                            Else
                                                valuetable.Rows.Add(hostn, "", "", curmonth, result)
                                            End If
                                            instcnt += 1
                                        End If
                                    Else
                                        If Not verify Then
                                            discnt += 1
                                            verify = True
                                        End If
                                        If discnt <= instcnt Then
                                            valuetable.Rows(instcnt - 1)(NewKvp) = 0.0
                                        Else
                                            If IsFromVM Then
                                                valuetable.Rows.Add(hostn, vmn, "", curmonth, 0.0)
                                            Else
                                                valuetable.Rows.Add(hostn, "", "", curmonth, 0.0)
                                            End If
                                            instcnt += 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' DayCnt drives the progress bar from 0 to 11 across the twelve months and is
                    ' reset for the next entry.
                    DayCnt += 1
                Next
                DayCnt = 0
            Next
            ' Rows for every entry are written in a single call after all loops finish, so nothing
            ' reaches the database when an exception stops the loops earlier.
            FillVMSummaryDataTableinDB(valuetable, PerformanceDB, MainTableName)
        Catch ex As Exception
            ' Any failure, including a failed query or a failed cast of the average to Double, is
            ' logged under this method's name and is not rethrown.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AggregateVMSummaryByMonth")
        End Try
        ' Valuelist is not set in this method; the aggregated data reaches storage only through
        ' the write above.
        Return Valuelist
    End Function

End Class
