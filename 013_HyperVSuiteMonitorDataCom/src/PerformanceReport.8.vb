' Builds an hour-of-day summary for hosts or VMs by averaging each performance counter over an
' existing per-hour table, then stores the result in the performance database.
' AggregateByHourofDay walks each host or VM, each hour label, each matching counter instance and
' each counter. For each combination it runs one AVG query against either a Jet file or SQL Server
' and merges the averages into one row per host, instance and hour. It shares state with the rest
' of the partial class: Counters supplies the column names, Valuelist collects every average,
' objProcessingDlg shows progress and PerformanceDB names the database file. The finished table is
' written only after all loops complete.
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Monitor_DataCom.WMI
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.Security
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Management
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.Collection
Imports OleDb
Imports Hyper_V_Suite_Common

Partial Public Class PerformanceReport
    Inherits DataCollectionBase


    ''' <summary>
    ''' The hourofday argument names the source table, which already holds per-hour samples with an
    ''' HourDay column; lstHours lists the HourDay values to summarize, and MainTableName is the
    ''' table the result is written to.
    ''' </summary>
    Private Sub AggregateByHourofDay(ByVal DhostList As List(Of PerformanceCollection), ByVal Instancelst As List(Of CounterInstance), ByVal IsFromVM As Boolean, ByVal MainTableName As String, ByVal hourofday As String, ByVal lstHours As List(Of String))
        Dim dt As New DataTable
        Dim dtmain As New DataTable
        ' RowsProcessed counts rows added to dtmain across all hosts, and CheckedColumn counts
        ' groups that produced a first non-null average; comparing the two decides whether a value
        ' opens a new row or fills the last one.
        Dim RowsProcessed As Integer = 0
        Dim IsInstanceMatched As Boolean = False
        Dim SqlConn As Object = Nothing
        Dim CheckedColumn As Integer
        Try
            If Not dtmain.Columns.Contains("Host Name") Then
                dtmain.Columns.Add("Host Name", GetType(String))
            End If
            ' The VM Name column exists only for VM reports, so the Rows.Add calls below pass four
            ' values for VMs and three for hosts, in the column order set here.
            If IsFromVM Then
                If Not dtmain.Columns.Contains("VM Name") Then
                    dtmain.Columns.Add("VM Name", GetType(String))
                End If
            End If
            If Not dtmain.Columns.Contains("Instance Name") Then
                dtmain.Columns.Add("Instance Name", GetType(String))
            End If
            ' This column holds the hour label as text, taken from lstHours.
            If Not dtmain.Columns.Contains("Summarize(By Every Hour of the day)") Then
                dtmain.Columns.Add("Summarize(By Every Hour of the day)", GetType(String))
            End If

            For Each objDhostlist As PerformanceCollection In DhostList
                Dim HoursProcessed As Integer = 0
                Dim RowsSelected As Integer = 0

                Dim HostName As String = String.Empty
                Dim VMName As String = String.Empty
                Dim TaskName As String = String.Empty

                If IsFromVM Then
                    VMName = objDhostlist.VMName
                    HostName = objDhostlist.HostName
                    TaskName = objDhostlist.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Hour of Day Report for Selected VM " & mGlob.Quotes(VMName) & Space(1) & "in" & Space(1) & mGlob.Quotes(HostName) & "...")
                Else
                    HostName = objDhostlist.HostName
                    TaskName = objDhostlist.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Hour of Day Report for Host " & mGlob.Quotes(HostName) & Space(1) & "...")
                End If
                ' The progress maximum is the hour count and is reset for each host, so the bar
                ' restarts per host.
                RowsSelected = lstHours.Count
                objProcessingDlg.SetMaxProgressBarValue(RowsSelected)
                For Each hour As String In lstHours
                    objProcessingDlg.SetProgress(HoursProcessed, RowsSelected)
                    ' Reset per hour so that, when there are no instances, each hour starts its
                    ' own row.
                    IsInstanceMatched = False
                    If Instancelst.Count > 0 Then
                        For Each objInstLst As CounterInstance In Instancelst
                            ' An instance is taken when either its host name or its VM name
                            ' matches, ignoring case.
                            If String.Equals(objInstLst.HostName, HostName, StringComparison.InvariantCultureIgnoreCase) = True Or _
                                String.Equals(objInstLst.VMName, VMName, StringComparison.InvariantCultureIgnoreCase) = True Then
                                ' Reset per instance so that this instance's first non-null
                                ' average at this hour opens a new row.
                                IsInstanceMatched = False
                                For Each countername As String In Counters.Keys
                                    Dim counterModifiedName As String = countername
                                    ' Counter names become column names with dots and slashes
                                    ' replaced by spaces, e.g. "Memory\Available MBytes" becomes
                                    ' "Memory Available MBytes". The same name is read as the
                                    ' source column in the query, so the hour-of-day table must
                                    ' use that spelling.
                                    If counterModifiedName.Contains(".") = True Or _
                                                     counterModifiedName.Contains("\") = True Or _
                                     counterModifiedName.Contains("/") = True Then
                                        counterModifiedName = counterModifiedName.Replace(".", " ") 'replace dot by space 
                                        counterModifiedName = counterModifiedName.Replace("\", " ") ' replace backslash 
                                        counterModifiedName = counterModifiedName.Replace("/", " ") ' replace forward slash 
                                    End If
                                    ' The column is added once, typed Double. Rows that get no
                                    ' average for this counter leave it DBNull.
                                    If Not dtmain.Columns.Contains(counterModifiedName) Then
                                        dtmain.Columns.Add(counterModifiedName, GetType(Double))
                                    End If

                                    dt = New DataTable
                                    Dim query As String
                                    If IsFromVM Then
                                        ' Table and column names are identifiers and cannot be
                                        ' passed as parameters, so they are concatenated inside
                                        ' brackets; the filter values go through parameters.
                                        query = "Select AVG([" & counterModifiedName & "]) AS TEST From  [" & hourofday & "]  Where [Host Name] = @HostName AND [VM Name] = @VMName AND [Instance Name] = @InstanceName AND  [HourDay] = @HourDay"
                                    Else
                                        query = "Select AVG([" & counterModifiedName & "]) AS TEST From  [" & hourofday & "]  Where [Host Name] = @HostName AND [Instance Name] = @InstanceName AND  [HourDay] = @HourDay"
                                    End If

                                    ' A BackEndDatabase value of 0 selects the Jet file in
                                    ' PerformanceDB, and 1 selects SQL Server. For any other value
                                    ' no query runs, dt stays empty and nothing is recorded for
                                    ' the counter.
                                    If ADConnectionManager.BackEndDatabase = 0 Then
                                        Dim connection As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB
                                        Dim adapte As OleDbDataAdapter = New OleDbDataAdapter(query, connection)
                                        ' OleDb binds parameters by position, not by name, so
                                        ' these calls must follow the order of the placeholders.
                                        ' The VM parameter is added only when the query contains
                                        ' the VM Name condition. If(x, String.Empty) sends an
                                        ' empty string in place of Nothing.
                                        adapte.SelectCommand.Parameters.AddWithValue("@HostName", If(HostName, String.Empty))
                                        If IsFromVM Then adapte.SelectCommand.Parameters.AddWithValue("@VMName", If(VMName, String.Empty))
                                        adapte.SelectCommand.Parameters.AddWithValue("@InstanceName", If(objInstLst.InstanceName, String.Empty))
                                        adapte.SelectCommand.Parameters.AddWithValue("@HourDay", If(hour, String.Empty))
                                        Dim commandbuild As OleDbCommandBuilder = New OleDbCommandBuilder(adapte)
                                        ' Built from a connection string, the adapter opens and
                                        ' closes its own connection inside Fill.
                                        adapte.Fill(dt)
                                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                        ' A connection is opened and closed around every single
                                        ' counter query. The Finally closes it even when Fill
                                        ' throws, and the exception then reaches the outer Catch.
                                        Call OpenSQLConnection(SqlConn, ADConnectionManager.GetSQLDBName())
                                        Try
                                            Using cmdQuery As New SqlClient.SqlCommand(query, SqlConn)
                                                cmdQuery.Parameters.AddWithValue("@HostName", If(HostName, String.Empty))
                                                If IsFromVM Then cmdQuery.Parameters.AddWithValue("@VMName", If(VMName, String.Empty))
                                                cmdQuery.Parameters.AddWithValue("@InstanceName", If(objInstLst.InstanceName, String.Empty))
                                                cmdQuery.Parameters.AddWithValue("@HourDay", If(hour, String.Empty))
                                                Using da As New SqlClient.SqlDataAdapter(cmdQuery)
                                                    da.Fill(dt)
                                                End Using
                                            End Using
                                        Finally
                                            Call CloseSQLConnection(SqlConn, False)
                                        End Try
                                    End If
                                    ' An AVG with no GROUP BY returns one row even when nothing
                                    ' matches, holding NULL, so the DBNull check below is what
                                    ' skips hours without samples.
                                    If dt.Rows.Count > 0 Then
                                        For Each dr As DataRow In dt.Rows
                                            If Not IsDBNull(dr(0)) Then
                                                ' The first non-null average in a group bumps
                                                ' CheckedColumn, which puts it one ahead of
                                                ' RowsProcessed until the new row is added.
                                                If IsInstanceMatched = False Then
                                                    CheckedColumn = CheckedColumn + 1
                                                    IsInstanceMatched = True
                                                End If
                                                Dim avgvalue As Double = CType(dr(0), Double)
                                                ' Every average, in either branch, is appended with
                                                ' its hour label to Valuelist.
                                                Valuelist.Add(New KeyValuePair(Of String, Double)(hour, avgvalue))
                                                ' Take instances A and B at hour "3" with two
                                                ' counters. A's first average sets CheckedColumn to
                                                ' 1, which is above RowsProcessed 0, so row 0 is
                                                ' added and RowsProcessed becomes 1. A's second
                                                ' average sees 1 <= 1 and writes into row 0. B's
                                                ' first average makes CheckedColumn 2, which is
                                                ' above 1, so row 1 is added.
                                                If CheckedColumn <= RowsProcessed Then
                                                    dtmain.Rows(RowsProcessed - 1)(counterModifiedName) = avgvalue
                                                Else
                                                    If IsFromVM Then
                                                        ' The average is then written into its own
                                                        ' counter column.
                                                        dtmain.Rows.Add(HostName, VMName, objInstLst.InstanceName, hour)
                                                    Else
                                                        dtmain.Rows.Add(HostName, objInstLst.InstanceName, hour)
                                                    End If
                                                    ' Before the increment, RowsProcessed is the index
                                                    ' of the row just added.
                                                    dtmain.Rows(RowsProcessed)(counterModifiedName) = avgvalue
                                                    RowsProcessed = RowsProcessed + 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If

                        Next
                    Else
                        ' With no instances, one query runs per counter with an empty instance
                        ' filter, and any row it produces records an empty Instance Name.
                        For Each countername As String In Counters.Keys
                            Dim counterModifiedName As String = countername
                            If counterModifiedName.Contains(".") = True Or _
                                             counterModifiedName.Contains("\") = True Or _
                                             counterModifiedName.Contains("/") = True Then
                                counterModifiedName = counterModifiedName.Replace(".", " ") 'replace dot by space 
                                counterModifiedName = counterModifiedName.Replace("\", " ") ' replace backslash 
                                counterModifiedName = counterModifiedName.Replace("/", " ") ' replace forward slash 
                            End If
                            If Not dtmain.Columns.Contains(counterModifiedName) Then
                                dtmain.Columns.Add(counterModifiedName, GetType(Double))
                            End If
                            dt = New DataTable
                            Dim query As String

                            If IsFromVM Then
                                query = "Select AVG([" & counterModifiedName & "]) AS TEST From  [" & hourofday & "]  Where [Host Name] = @HostName AND [VM Name] = @VMName AND [Instance Name] = @InstanceName AND  [HourDay] = @HourDay"
                            Else
                                query = "Select AVG([" & counterModifiedName & "]) AS TEST From  [" & hourofday & "]  Where [Host Name] = @HostName AND [Instance Name] = @InstanceName AND  [HourDay] = @HourDay"
                            End If

                            If ADConnectionManager.BackEndDatabase = 0 Then
                                Dim connection As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB
                                Dim adapte As OleDbDataAdapter = New OleDbDataAdapter(query, connection)
                                adapte.SelectCommand.Parameters.AddWithValue("@HostName", If(HostName, String.Empty))
                                If IsFromVM Then adapte.SelectCommand.Parameters.AddWithValue("@VMName", If(VMName, String.Empty))
                                ' The instance filter is an empty string, so only source rows
                                ' whose Instance Name equals '' match; rows with NULL there do
                                ' not.
                                adapte.SelectCommand.Parameters.AddWithValue("@InstanceName", String.Empty)
                                adapte.SelectCommand.Parameters.AddWithValue("@HourDay", If(hour, String.Empty))
                                Dim commandbuild As OleDbCommandBuilder = New OleDbCommandBuilder(adapte)
                                adapte.Fill(dt)
                            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                Call OpenSQLConnection(SqlConn, ADConnectionManager.GetSQLDBName())
                                Try
                                    Dim cmdQuery As New SqlClient.SqlCommand(query, SqlConn)
                                    cmdQuery.Parameters.AddWithValue("@HostName", If(HostName, String.Empty))
                                    If IsFromVM Then cmdQuery.Parameters.AddWithValue("@VMName", If(VMName, String.Empty))
                                    cmdQuery.Parameters.AddWithValue("@InstanceName", String.Empty)
                                    cmdQuery.Parameters.AddWithValue("@HourDay", If(hour, String.Empty))
                                    Dim da As New SqlClient.SqlDataAdapter(cmdQuery)
                                    da.Fill(dt)
                                Finally
                                    Call CloseSQLConnection(SqlConn, False)
                                End Try
                            End If
                            If dt.Rows.Count > 0 Then
                                For Each dr As DataRow In dt.Rows
                                    If Not IsDBNull(dr(0)) Then
                                        ' Here IsInstanceMatched was reset only at the start of
                                        ' the hour, so all counters for one hour share a single
                                        ' row.
                                        If IsInstanceMatched = False Then
                                            CheckedColumn = CheckedColumn + 1
                                            IsInstanceMatched = True
                                        End If
                                        Dim avgvalue As Double = CType(dr(0), Double)

                                        Valuelist.Add(New KeyValuePair(Of String, Double)(hour, avgvalue))
                                        If CheckedColumn <= RowsProcessed Then
                                            dtmain.Rows(RowsProcessed - 1)(counterModifiedName) = avgvalue
                                        Else
                                            If IsFromVM Then
                                                dtmain.Rows.Add(HostName, VMName, "", hour)
                                            Else
                                                dtmain.Rows.Add(HostName, "", hour)
                                            End If
                                            dtmain.Rows(RowsProcessed)(counterModifiedName) = avgvalue

                                            RowsProcessed = RowsProcessed + 1

                                        End If
                                    End If
                                Next
                            End If
                        Next

                    End If

                    ' This counts hours for the progress call at the top of the next iteration, so
                    ' the bar shows hours already finished for the current host.
                    HoursProcessed = HoursProcessed + 1
                Next hour
            Next objDhostlist
            ' The whole table is written once, at the end. An exception anywhere skips this call,
            ' so nothing is stored for any host.
            FillDataTableinDB(dtmain, PerformanceDB, MainTableName)
        Catch ex As Exception
            ' The error is logged with its number and message, and the method then returns
            ' normally, so the caller gets no failure signal.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AggregateByHourofDay")
        End Try
    End Sub

End Class
