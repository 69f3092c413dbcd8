' Builds summary tables of performance counters for hosts or VMs, one averaged value per disk
' instance and per fifteen-minute or half-hour slot of the day. Both methods follow the same flow.
' They create an in-memory DataTable with name and slot columns, then walk hosts, slots, matching
' disk instances and every counter key in turn. For each combination they run one AVG query
' against either an Access file or SQL Server, and pack the non-null averages into one row per
' instance and slot. The finished table goes to FillVMSummaryDataTableinDB under MainTableName,
' each average is also appended to Valuelist, and objProcessingDlg shows progress per host and
' slot.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports OleDb
Imports System.Data.SqlClient
Imports System.Management
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.CommonReportValue
Imports Pelvera.Win32.VMWare

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

#Region "Constants"

#End Region

#Region "Variables"

#End Region

    ''' <summary>
    ''' Averages every key of Counters for each entry of DhostList and each slot label in
    ''' lstFifeteen, reading the table named by hourofday and filtering on its FifteenMinutesofDay
    ''' column. IsFromVM decides whether the output has a VM Name column, so the values passed to
    ''' Rows.Add must match that column count. When Instancelst has entries, each matching disk
    ''' instance gets its own rows; when it is empty, one row per slot is built with a blank disk
    ''' name. Nothing is written unless the whole loop finishes without an exception.
    ''' </summary>
    Private Sub AggregateVMSummaryByFifteenMinutesofDay(ByVal DhostList As  _
                                                        List(Of PerformanceCollection), ByVal Instancelst As List(Of CounterInstance), ByVal IsFromVM As Boolean, ByVal MainTableName As String, ByVal hourofday As String, ByVal lstFifeteen As List(Of String))
        ' Target of each AVG query; it is replaced with a fresh table before every query so
        ' earlier results never mix in.
        Dim objRS As New DataTable()
        Dim HostDT As New DataTable()
        ' Counts instance-and-slot groups that produced at least one non-null average; compared
        ' with AddNewRow to choose between adding a row and filling the newest one.
        Dim rcdCnt As Integer = 0
        ' Set once the current group has incremented rcdCnt, so later counters of the same group
        ' reuse its row instead of counting again.
        Dim DiskCounter As Boolean = False
        ' Handed to mGlob.OpenSQLConnection before each SQL Server query and to
        ' mGlob.CloseSQLConnection right after it.
        Dim dbConn As Object

        Try
            ' Fixed columns come first and in this order, because Rows.Add below fills by
            ' position: host, optional VM, disk name and slot must stay ahead of the counter
            ' columns added later.
            If Not HostDT.Columns.Contains("Host Name") Then
                HostDT.Columns.Add("Host Name", GetType(String))
            End If
            If IsFromVM = True Then
                If Not HostDT.Columns.Contains("VM Name") Then
                    HostDT.Columns.Add("VM Name", GetType(String))
                End If
            End If
            If Not HostDT.Columns.Contains("Hard Disk Name") Then
                HostDT.Columns.Add("Hard Disk Name", GetType(String))
            End If
            If Not HostDT.Columns.Contains("Summarize(By Every 15 minutes of the day)") Then
                HostDT.Columns.Add("Summarize(By Every 15 minutes of the day)", GetType(String))
            End If

            Dim strSQL As String
            Dim HostName As String = String.Empty
            Dim VMName As String = String.Empty
            Dim TaskName As String = String.Empty
            ' Starts at 0 and counts rows added to HostDT. It is never reset, so rows from every
            ' host build up in the one table, and AddNewRow - 1 is always the index of the newest
            ' row.
            Dim AddNewRow As Integer
            For Each PerformanceColl As PerformanceCollection In DhostList
                ' Slot index for the progress bar, restarted for each host.
                Dim F As Integer = 0

                ' VMName is only assigned in VM mode; in host mode it keeps its initial empty
                ' value, which the instance match below also compares against.
                If IsFromVM = True Then
                    VMName = PerformanceColl.VMName
                    HostName = PerformanceColl.HostName
                    TaskName = PerformanceColl.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Every 15 minutes of the day summarize report for Selected VM " & mGlob.Quotes(VMName) & Space(1) & "in" & Space(1) & mGlob.Quotes(HostName) & "...")
                Else
                    HostName = PerformanceColl.HostName
                    TaskName = PerformanceColl.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Every 15 minutes of the day summarize report for Host " & mGlob.Quotes(HostName) & Space(1) & "...")
                End If

                ' The progress bar range is reset for each host to the number of slot labels.
                Dim TotalCountFifeteenMinutes As Integer = lstFifeteen.Count
                objProcessingDlg.SetMaxProgressBarValue(TotalCountFifeteenMinutes)
                Dim FifeteenMinutes As String
                For Each FifeteenMinutes In lstFifeteen
                    objProcessingDlg.SetProgress(F, TotalCountFifeteenMinutes)
                    ' Reset at the start of every slot so the first non-null average of the slot
                    ' opens a new group.
                    DiskCounter = False
                    ' With instances, rows are split by disk; without them, one row per slot is
                    ' built from queries that carry no disk parameter.
                    If Instancelst.Count > 0 Then
                        Dim Instance As CounterInstance
                        For Each Instance In Instancelst
                            ' Case-insensitive match on host name or on VM name; either one alone
                            ' is enough to include the instance.
                            If (String.Equals(Instance.HostName, HostName, StringComparison.InvariantCultureIgnoreCase)) Or (String.Equals(Instance.VMName, VMName, StringComparison.InvariantCultureIgnoreCase)) Then
                                ' Reset for each matched instance so every disk gets its own row
                                ' within the slot.
                                DiskCounter = False
                                Dim Counter As String
                                ' Each counter key becomes one Double column, added the first time
                                ' the key is seen, so the column set is complete after the first
                                ' pass.
                                For Each Counter In Me.Counters.Keys
                                    Dim CounterColumn As String = Counter

                                    ' Dots, backslashes and slashes become spaces so the key
                                    ' matches the column name used in the source table; for
                                    ' example Memory.Pages/sec becomes Memory Pages sec.
                                    If (CounterColumn.Contains(".") Or CounterColumn.Contains("\") Or CounterColumn.Contains("/")) Then
                                        CounterColumn = CounterColumn.Replace(".", " ")
                                        CounterColumn = CounterColumn.Replace("\", " ")
                                        CounterColumn = CounterColumn.Replace("/", " ")
                                    End If

                                    If Not HostDT.Columns.Contains(CounterColumn) Then
                                        HostDT.Columns.Add(CounterColumn, GetType(Double))
                                    End If
                                    objRS = New DataTable
                                    ' AVG over all samples of this host, VM and disk in the slot
                                    ' returns a single row, whose value is DBNull when no sample
                                    ' matches. Column and table names are bracketed into the text,
                                    ' the three names are bound as @P0 to @P2, and the slot label
                                    ' is quoted inline.
                                    strSQL = "Select AVG([" & CounterColumn & "]) AS TEST From  [" & hourofday & "]  Where [Host Name] = @P0 AND [VM Name] = @P1 AND [Hard Disk Name] = @P2 AND  [FifteenMinutesofDay] =" & mGlob.Quotes(FifeteenMinutes) & ""
                                    ' The backend choice is global; any other backend value runs
                                    ' no query and leaves objRS empty, so nothing is added for
                                    ' that counter.
                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                        Dim strConn As String
                                        ' Each query points the Jet provider at the database file
                                        ' in PerformanceDB; the adapter opens and closes that
                                        ' connection itself during Fill.
                                        strConn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB

                                        Dim objds As OleDbDataAdapter
                                        Dim cmdmore As OleDbCommandBuilder

                                        objds = New OleDbDataAdapter(strSQL, strConn)
                                        AddQueryParameters(objds.SelectCommand, HostName, VMName, Instance.InstanceName)
                                        cmdmore = New OleDbCommandBuilder(objds)
                                        objds.Fill(objRS)
                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                        ' A connection is opened and closed around every single
                                        ' query. With 2 hosts, 96 slot labels, 2 instances and 5
                                        ' counters, that is 1920 round trips.
                                        mGlob.OpenSQLConnection(dbConn, ADConnectionManager.GetSQLDBName)

                                        Dim objmore As New SqlCommand(strSQL, dbConn)
                                        AddQueryParameters(objmore, HostName, VMName, Instance.InstanceName)
                                        Dim objda As New SqlDataAdapter(objmore)
                                        objda.Fill(objRS)
                                        mGlob.CloseSQLConnection(dbConn, False)
                                    End If
                                    ' The first non-null average of a group adds a row, and later
                                    ' ones fill columns of that same row.
                                    If objRS.Rows.Count > 0 Then
                                        Dim drOrgFill As DataRow
                                        For Each drOrgFill In objRS.Rows
                                            If Not IsDBNull(drOrgFill.Item(0)) Then
                                                If DiskCounter = False Then
                                                    rcdCnt += 1
                                                    DiskCounter = True
                                                End If

                                                Dim Value As Double = drOrgFill.Item(0)
                                                ' Valuelist is a member this method only appends to,
                                                ' so pairs from every host, instance and counter
                                                ' build up under the same slot label across calls.
                                                Me.Valuelist.Add(New KeyValuePair(Of String, Double)(FifeteenMinutes, Value))
                                                ' Example: rcdCnt and AddNewRow start at 0, and
                                                ' instance C: has counters A and B returning 5.0 and
                                                ' 7.0. A raises rcdCnt to 1, and since 1 > 0 a row
                                                ' is added and AddNewRow becomes 1. B leaves rcdCnt
                                                ' at 1, and since 1 <= 1 row 0 gets 7.0 in column B.
                                                ' The next instance resets DiskCounter, raises
                                                ' rcdCnt to 2 and adds a second row.
                                                If rcdCnt <= AddNewRow Then
                                                    HostDT.Rows(AddNewRow - 1).Item(CounterColumn) = Value
                                                Else
                                                    If IsFromVM = True Then
                                                        ' Rows.Add fills by position, so Value lands in the
                                                        ' column right after the slot column, which is the
                                                        ' first counter column ever added rather than
                                                        ' necessarily CounterColumn.
                                                        HostDT.Rows.Add(HostName, VMName, Instance.InstanceName, FifeteenMinutes, Value)
                                                    Else
                                                        ' Without the VM Name column the array is one item
                                                        ' shorter, which keeps Value at the same place
                                                        ' relative to the slot column.
                                                        HostDT.Rows.Add(HostName, Instance.InstanceName, FifeteenMinutes, Value)
                                                    End If
                                                    AddNewRow = AddNewRow + 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    Else
                        ' The instance-less path runs the same per-counter loop, but its query has
                        ' no disk condition and the disk name cell holds an empty string.
                        Dim Counter As String
                        For Each Counter In Me.Counters.Keys
                            Dim CounterColumn As String = Counter

                            If (CounterColumn.Contains(".") Or CounterColumn.Contains("\") Or CounterColumn.Contains("/")) Then
                                CounterColumn = CounterColumn.Replace(".", " ")
                                CounterColumn = CounterColumn.Replace("\", " ")
                                CounterColumn = CounterColumn.Replace("/", " ")
                            End If

                            If Not HostDT.Columns.Contains(CounterColumn) Then
                                HostDT.Columns.Add(CounterColumn, GetType(Double))
                            End If
                            objRS = New DataTable
                            ' Averages over every disk of the host and VM in the slot, since no
                            ' Hard Disk Name condition is applied.
                            strSQL = "Select AVG([" & CounterColumn & "]) AS TEST From  [" & hourofday & "]  Where [Host Name] = @P0 AND [VM Name] = @P1 AND  [FifteenMinutesofDay] =" & mGlob.Quotes(FifeteenMinutes) & ""
                            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                Dim strConn As String
                                strConn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB

                                Dim objds As OleDbDataAdapter
                                Dim cmdmore As OleDbCommandBuilder

                                objds = New OleDbDataAdapter(strSQL, strConn)
                                ' Only the two name parameters are bound, matching @P0 and @P1 in
                                ' this query.
                                AddQueryParameters(objds.SelectCommand, HostName, VMName)
                                cmdmore = New OleDbCommandBuilder(objds)
                                objds.Fill(objRS)
                            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                mGlob.OpenSQLConnection(dbConn, ADConnectionManager.GetSQLDBName)

                                Dim objmore As New SqlCommand(strSQL, dbConn)
                                AddQueryParameters(objmore, HostName, VMName)
                                Dim objda As New SqlDataAdapter(objmore)
                                objda.Fill(objRS)
                                mGlob.CloseSQLConnection(dbConn, False)
                            End If
                            If objRS.Rows.Count > 0 Then
                                Dim drOrgFill As DataRow
                                For Each drOrgFill In objRS.Rows
                                    If Not IsDBNull(drOrgFill.Item(0)) Then
                                        ' DiskCounter is reset only once per slot on this path, so
                                        ' all counters of a slot share one row.
                                        If DiskCounter = False Then
                                            rcdCnt += 1
                                            DiskCounter = True
                                        End If

                                        Dim Value As Double = drOrgFill.Item(0)
                                        Me.Valuelist.Add(New KeyValuePair(Of String, Double)(FifeteenMinutes, Value))
                                        If rcdCnt <= AddNewRow Then
                                            HostDT.Rows(AddNewRow - 1).Item(CounterColumn) = Value
                                        Else
                                            If IsFromVM = True Then
                                                HostDT.Rows.Add(HostName, VMName, "", FifeteenMinutes, Value)
                                            Else
                                                HostDT.Rows.Add(HostName, "", FifeteenMinutes, Value)
                                            End If
                                            AddNewRow = AddNewRow + 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' Advances the progress index once all instances and counters of the slot are
                    ' done.
                    F = F + 1
                Next
            Next
            ' Writes the accumulated table once, after all hosts, into the table named by
            ' MainTableName.
            FillVMSummaryDataTableinDB(HostDT, PerformanceDB, MainTableName)

        Catch ex As Exception
            ' Any exception stops the remaining hosts and slots and skips the write above; only
            ' the error number and message are logged.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AggregateByHalfanHourofDay")
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same algorithm as the fifteen-minute version, but iterates lsthalfHour and filters
    ''' on the HalfanHour column of the hourofday table. Its slot column carries the half-hour
    ''' label. The one difference in behaviour is on the instance-less path, whose query adds a Hard
    ''' Disk Name condition.
    ''' </summary>
    Private Sub AggregateVMSummaryByHalfanHourofDay(ByVal DhostList As  _
                                                        List(Of PerformanceCollection), ByVal Instancelst As List(Of CounterInstance), ByVal IsFromVM As Boolean, ByVal MainTableName As String, ByVal hourofday As String, ByVal lsthalfHour As List(Of String))
        Dim objRS As New DataTable()
        Dim HostDT As New DataTable()
        Dim rcdCnt As Integer = 0
        Dim DiskCounter As Boolean = False
        ' Starts as Nothing and is handed to mGlob.OpenSQLConnection before each SQL Server query.
        Dim dbConn As Object = Nothing

        Try
            If Not HostDT.Columns.Contains("Host Name") Then
                HostDT.Columns.Add("Host Name", GetType(String))
            End If
            If IsFromVM = True Then
                If Not HostDT.Columns.Contains("VM Name") Then
                    HostDT.Columns.Add("VM Name", GetType(String))
                End If
            End If

            If Not HostDT.Columns.Contains("Hard Disk Name") Then
                HostDT.Columns.Add("Hard Disk Name", GetType(String))
            End If
            ' The slot column must stay the last fixed column so the positional Rows.Add calls put
            ' the slot label and the first value in the right places.
            If Not HostDT.Columns.Contains("Summarize(By Every Half hour of the day)") Then
                HostDT.Columns.Add("Summarize(By Every Half hour of the day)", GetType(String))
            End If

            Dim strSQL As String
            Dim HostName As String = String.Empty
            Dim VMName As String = String.Empty
            Dim TaskName As String = String.Empty
            ' Shared row counter across all hosts, starting at 0; rcdCnt is compared with it to
            ' decide between a new row and filling the newest one.
            Dim AddNewRow As Integer
            For Each PerformanceColl As PerformanceCollection In DhostList
                Dim F As Integer = 0

                If IsFromVM = True Then
                    VMName = PerformanceColl.VMName
                    HostName = PerformanceColl.HostName
                    TaskName = PerformanceColl.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Every Half hour of the day summarize report for Selected VM " & mGlob.Quotes(VMName) & Space(1) & "in" & Space(1) & mGlob.Quotes(HostName) & "...")
                Else
                    HostName = PerformanceColl.HostName
                    TaskName = PerformanceColl.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Every Half hour of the day summarize report for Host " & mGlob.Quotes(HostName) & Space(1) & "...")
                End If

                ' The progress range is reset per host to the number of half-hour labels.
                Dim TotalCountHalfaHour As Integer = lsthalfHour.Count
                objProcessingDlg.SetMaxProgressBarValue(TotalCountHalfaHour)
                Dim halfhour As String
                For Each halfhour In lsthalfHour
                    objProcessingDlg.SetProgress(F, TotalCountHalfaHour)
                    DiskCounter = False
                    If Instancelst.Count > 0 Then
                        Dim Instance As CounterInstance
                        For Each Instance In Instancelst
                            ' Matches on host name or on VM name, ignoring case; in host mode
                            ' VMName is still empty.
                            If (String.Equals(Instance.HostName, HostName, StringComparison.InvariantCultureIgnoreCase)) Or (String.Equals(Instance.VMName, VMName, StringComparison.InvariantCultureIgnoreCase)) Then
                                DiskCounter = False
                                Dim Counter As String
                                For Each Counter In Me.Counters.Keys
                                    Dim CounterColumn As String = Counter

                                    If (CounterColumn.Contains(".") Or CounterColumn.Contains("\") Or CounterColumn.Contains("/")) Then
                                        CounterColumn = CounterColumn.Replace(".", " ")
                                        CounterColumn = CounterColumn.Replace("\", " ")
                                        CounterColumn = CounterColumn.Replace("/", " ")
                                    End If

                                    If Not HostDT.Columns.Contains(CounterColumn) Then
                                        HostDT.Columns.Add(CounterColumn, GetType(Double))
                                    End If
                                    objRS = New DataTable
                                    ' Same AVG query as the fifteen-minute variant but filtered on
                                    ' HalfanHour; a DBNull result means no samples for that disk
                                    ' in the slot.
                                    strSQL = "Select AVG([" & CounterColumn & "]) AS TEST From  [" & hourofday & "]  Where [Host Name] = @P0 AND [VM Name] = @P1 AND [Hard Disk Name] = @P2 AND  [HalfanHour] =" & mGlob.Quotes(halfhour) & ""
                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                        Dim strConn As String
                                        strConn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB

                                        Dim objds As OleDbDataAdapter
                                        Dim cmdmore As OleDbCommandBuilder

                                        objds = New OleDbDataAdapter(strSQL, strConn)
                                        AddQueryParameters(objds.SelectCommand, HostName, VMName, Instance.InstanceName)
                                        cmdmore = New OleDbCommandBuilder(objds)
                                        objds.Fill(objRS)
                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                        ' Opened here and closed right after Fill, once per query.
                                        mGlob.OpenSQLConnection(dbConn, ADConnectionManager.GetSQLDBName)

                                        Dim objmore As New SqlCommand(strSQL, dbConn)
                                        AddQueryParameters(objmore, HostName, VMName, Instance.InstanceName)
                                        Dim objda As New SqlDataAdapter(objmore)
                                        objda.Fill(objRS)
                                        mGlob.CloseSQLConnection(dbConn, False)
                                    End If
                                    If objRS.Rows.Count > 0 Then
                                        Dim drOrgFill As DataRow
                                        For Each drOrgFill In objRS.Rows
                                            If Not IsDBNull(drOrgFill.Item(0)) Then
                                                If DiskCounter = False Then
                                                    rcdCnt += 1
                                                    DiskCounter = True
                                                End If

                                                Dim Value As Double = drOrgFill.Item(0)
                                                Me.Valuelist.Add(New KeyValuePair(Of String, Double)(halfhour, Value))
                                                ' A group's second and later non-null counters land
                                                ' in row AddNewRow - 1, the row its first counter
                                                ' created.
                                                If rcdCnt <= AddNewRow Then
                                                    HostDT.Rows(AddNewRow - 1).Item(CounterColumn) = Value
                                                Else
                                                    If IsFromVM = True Then
                                                        ' Positional fill: Value goes into the first counter
                                                        ' column after the slot label.
                                                        HostDT.Rows.Add(HostName, VMName, Instance.InstanceName, halfhour, Value)
                                                    Else
                                                        HostDT.Rows.Add(HostName, Instance.InstanceName, halfhour, Value)
                                                    End If
                                                    AddNewRow = AddNewRow + 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    Else
                        Dim Counter As String
                        For Each Counter In Me.Counters.Keys
                            Dim CounterColumn As String = Counter

                            If (CounterColumn.Contains(".") Or CounterColumn.Contains("\") Or CounterColumn.Contains("/")) Then
                                CounterColumn = CounterColumn.Replace(".", " ")
                                CounterColumn = CounterColumn.Replace("\", " ")
                                CounterColumn = CounterColumn.Replace("/", " ")
                            End If

                            If Not HostDT.Columns.Contains(CounterColumn) Then
                                HostDT.Columns.Add(CounterColumn, GetType(Double))
                            End If
                            objRS = New DataTable

                            ' Unlike the fifteen-minute variant, this query keeps a Hard Disk Name
                            ' condition, compared inline against mGlob.Quotes(String.Empty)
                            ' instead of being bound as a parameter.
                            strSQL = "Select AVG([" & CounterColumn & "]) AS TEST From  [" & hourofday & "]  Where [Host Name] = @P0 AND [VM Name] = @P1 AND [Hard Disk Name] = " & mGlob.Quotes(String.Empty) & " AND  [HalfanHour] =" & mGlob.Quotes(halfhour) & ""

                            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                Dim strConn As String
                                strConn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB

                                Dim objds As OleDbDataAdapter
                                Dim cmdmore As OleDbCommandBuilder

                                objds = New OleDbDataAdapter(strSQL, strConn)
                                ' Only @P0 and @P1 appear in this query, so only host and VM names
                                ' are bound.
                                AddQueryParameters(objds.SelectCommand, HostName, VMName)
                                cmdmore = New OleDbCommandBuilder(objds)
                                objds.Fill(objRS)
                            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                mGlob.OpenSQLConnection(dbConn, ADConnectionManager.GetSQLDBName)

                                Dim objmore As New SqlCommand(strSQL, dbConn)
                                AddQueryParameters(objmore, HostName, VMName)
                                Dim objda As New SqlDataAdapter(objmore)
                                objda.Fill(objRS)
                                mGlob.CloseSQLConnection(dbConn, False)
                            End If
                            If objRS.Rows.Count > 0 Then
                                Dim drOrgFill As DataRow
                                For Each drOrgFill In objRS.Rows
                                    If Not IsDBNull(drOrgFill.Item(0)) Then
                                        If DiskCounter = False Then
                                            rcdCnt += 1
                                            DiskCounter = True
                                        End If

                                        Dim Value As Double = drOrgFill.Item(0)
                                        ' Pairs are appended under the half-hour label and never
                                        ' removed here, so the list grows with every call.
                                        Me.Valuelist.Add(New KeyValuePair(Of String, Double)(halfhour, Value))
                                        If rcdCnt <= AddNewRow Then
                                            HostDT.Rows(AddNewRow - 1).Item(CounterColumn) = Value
                                        Else
                                            If IsFromVM = True Then
                                                ' The empty string fills the Hard Disk Name cell so
                                                ' the slot label and value keep their positions.
                                                HostDT.Rows.Add(HostName, VMName, "", halfhour, Value)
                                            Else
                                                HostDT.Rows.Add(HostName, "", halfhour, Value)
                                            End If
                                            AddNewRow = AddNewRow + 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If

                    ' Moves the progress bar after all counters of the slot are done.
                    F = F + 1
                Next
            Next
            ' The single write of all rows gathered for every host.
            FillVMSummaryDataTableinDB(HostDT, PerformanceDB, MainTableName)

        Catch ex As Exception
            ' A failure anywhere skips the write above, and the error number and message are
            ' logged.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AggregateVMSummaryByHalfanHourofDay")
        End Try
    End Sub

End Class
