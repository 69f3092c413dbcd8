' Builds an hour-of-day performance summary for each selected VM or host and saves it to the
' performance database. For every entry in DhostList and every hour key in lstHours, it asks the
' back end for the average of each counter in the shared Counters dictionary. The averages are
' broken down by hard-disk instance when matching counter instances exist, and by host and VM
' otherwise. Each non-null average is appended to the shared Valuelist and written into one row of
' an in-memory table, with one Double column per counter. BackEndDatabase selects a Jet OLEDB file
' or SQL Server, and the finished table goes to FillVMSummaryDataTableinDB under MainTableName.
Imports Microsoft.VisualBasic.ApplicationServices
Imports OleDb
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Management.ManagementObject
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.ADConnectionManager

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

#Region "SummarizeReport"

    ''' <summary>
    ''' Fill the all  VM performance data based on the hour-of-day and day of week with average value in DB
    ''' </summary>
    ''' <remarks>based on the hour-of-day like 1st hour of sunday/2nd hour of sunday in 7 days per week</remarks> 
    Private Sub AggregateVMSummaryByHourofDay(ByVal DhostList As List(Of PerformanceCollection), ByVal Instancelst As List(Of CounterInstance), ByVal IsFromVM As Boolean, ByVal MainTableName As String, ByVal hourofday As String, ByVal lstHours As List(Of String))
        ' Any exception, including a failed query, ends the whole run before the table is saved;
        ' it is only logged.
        Try
            Dim dtAvgCountervalues As New DataTable
            Dim dtFinalavgSummarize As New DataTable
            ' temp counts groups that have produced at least one non-null average; a group is one
            ' disk instance and hour, or one hour when there are no instances. Together with
            ' rowIndex it decides whether an average starts a new row or fills the current one.
            Dim temp As Integer = 0
            Dim hasValue As Boolean = False
            Dim i As Integer
            Dim objConnection = Nothing
            Dim SQLQuery As String
            Dim strHostName As String = String.Empty
            Dim strVMName As String = String.Empty
            Dim selectedVMName As String = String.Empty
            ' rowIndex counts rows added so far and starts at zero as an Integer default, so
            ' rowIndex - 1 is always the most recent row.
            Dim rowIndex As Integer
            ' The four text columns are created before any counter column, so their positions 0 to
            ' 3 match the positional values given to Rows.Add.
            If Not dtFinalavgSummarize.Columns.Contains("Host Name") Then
                dtFinalavgSummarize.Columns.Add("Host Name", GetType(String))
            End If
            If Not dtFinalavgSummarize.Columns.Contains("VM Name") Then
                dtFinalavgSummarize.Columns.Add("VM Name", GetType(String))
            End If
            If Not dtFinalavgSummarize.Columns.Contains("Hard Disk Name") Then
                dtFinalavgSummarize.Columns.Add("Hard Disk Name", GetType(String))
            End If
            If Not dtFinalavgSummarize.Columns.Contains("Summarize(By Every Hour of the day)") Then
                dtFinalavgSummarize.Columns.Add("Summarize(By Every Hour of the day)", GetType(String))
            End If
            ' Rows accumulate across all entries and hours in one table; nothing is written to the
            ' database until every entry has been processed.
            For Each DhostObj As PerformanceCollection In DhostList
                i = 0
                selectedVMName = DhostObj.VMName
                strHostName = DhostObj.HostName
                strVMName = DhostObj.TaskName
                objProcessingDlg.SetReportDescription("Aggregating Every Hour of the day summarize report for Selected VM " & Quotes(selectedVMName) & Space(1) & "in" & Space(1) & Quotes(strHostName) & "...")
                ' The progress bar is reset to the number of hours for each entry, and i counts
                ' the hours done.
                Dim finalCounttotal As Integer = lstHours.Count
                objProcessingDlg.SetMaxProgressBarValue(finalCounttotal)
                For Each HourDayObj As String In lstHours
                    objProcessingDlg.SetProgress(i, finalCounttotal)
                    ' hasValue marks whether the current group has already claimed its row; it is
                    ' cleared per hour here and per matching instance below.
                    hasValue = False
                    ' With counter instances the query also filters on the hard disk name; without
                    ' them that filter is dropped and the disk column stays empty.
                    If Instancelst.Count > 0 Then
                        For Each cntrInstance As CounterInstance In Instancelst
                            ' Either the host name or the VM name matching the current entry,
                            ' ignoring case, is enough for an instance to be processed.
                            If (String.Equals(cntrInstance.HostName, strHostName, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(cntrInstance.VMName, selectedVMName, StringComparison.InvariantCultureIgnoreCase)) Then
                                ' Cleared per instance so each matching disk instance starts its
                                ' own row for this hour.
                                hasValue = False
                                For Each counterName As String In Counters.Keys
                                    Dim colName As String = counterName
                                    ' Dots, backslashes and slashes become spaces, e.g.
                                    ' "Disk\Read/sec" becomes "Disk Read sec". The same cleaned
                                    ' name is both the target column and the source column in the
                                    ' query, so the hourofday table must use it too.
                                    If colName.Contains(".") Or colName.Contains("\") Or colName.Contains("/") Then
                                        colName = colName.Replace(".", " ")
                                        colName = colName.Replace("\", " ")
                                        colName = colName.Replace("/", " ")
                                    End If
                                    If Not dtFinalavgSummarize.Columns.Contains(colName) Then
                                        dtFinalavgSummarize.Columns.Add(colName, GetType(Double))
                                    End If
                                    ' A fresh table per query keeps the previous counter's result
                                    ' from being read again.
                                    dtAvgCountervalues = New DataTable
                                    ' Column and table names are concatenated in brackets because
                                    ' they cannot be parameters; only the filter values are bound.
                                    SQLQuery = "Select AVG([" & colName & "]) AS TEST From  [" & hourofday & "]  Where [Host Name] = @HostName AND [VM Name] = @VMName AND [Hard Disk Name] = @HardDiskName AND  [HourDay] = @HourDay"
                                    ' A value of 0 reads the Jet database file at PerformanceDB
                                    ' and 1 uses the SQL Server connection. For any other value no
                                    ' query runs and the empty result adds nothing.
                                    If BackEndDatabase = 0 Then
                                        Dim MDBConString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB
                                        Dim mDbDataAdapter As New OleDbDataAdapter(SQLQuery, MDBConString)
                                        Dim QueryCB As New OleDbCommandBuilder(mDbDataAdapter)
                                        ' If(x, "") passes an empty string instead of Nothing for
                                        ' a missing name. OleDb binds parameters by position, so
                                        ' they are added in the same order as the placeholders.
                                        mDbDataAdapter.SelectCommand.Parameters.AddWithValue("@HostName", If(strHostName, ""))
                                        mDbDataAdapter.SelectCommand.Parameters.AddWithValue("@VMName", If(selectedVMName, ""))
                                        mDbDataAdapter.SelectCommand.Parameters.AddWithValue("@HardDiskName", If(cntrInstance.InstanceName, ""))
                                        mDbDataAdapter.SelectCommand.Parameters.AddWithValue("@HourDay", If(HourDayObj, ""))
                                        mDbDataAdapter.Fill(dtAvgCountervalues)
                                    ElseIf BackEndDatabase = 1 Then
                                        ' The connection is opened and closed for every single
                                        ' counter query, and the Finally closes it even when Fill
                                        ' throws.
                                        OpenSQLConnection(objConnection, GetSQLDBName) ' Check and open the SQL connection.
                                        Dim sqlCmd As New SqlClient.SqlCommand(SQLQuery, objConnection)
                                        sqlCmd.Parameters.AddWithValue("@HostName", If(strHostName, ""))
                                        sqlCmd.Parameters.AddWithValue("@VMName", If(selectedVMName, ""))
                                        sqlCmd.Parameters.AddWithValue("@HardDiskName", If(cntrInstance.InstanceName, ""))
                                        sqlCmd.Parameters.AddWithValue("@HourDay", If(HourDayObj, ""))
                                        Dim sqlAdapter As New SqlClient.SqlDataAdapter(sqlCmd)
                                        Try
                                            sqlAdapter.Fill(dtAvgCountervalues)
                                        Finally
                                            CloseSQLConnection(objConnection, False) ' Close the SQL connection.
                                        End Try
                                    End If
                                    ' An AVG query returns one row, which holds DBNull when
                                    ' nothing matched; such results are skipped, so no empty row
                                    ' is created.
                                    If dtAvgCountervalues.Rows.Count > 0 Then
                                        For Each row As DataRow In dtAvgCountervalues.Rows
                                            If Not IsDBNull(row(0)) Then
                                                ' Only the first non-null average in a group
                                                ' advances temp, so later counters of the same group
                                                ' land in the same row.
                                                If Not hasValue Then
                                                    temp += 1
                                                    hasValue = True
                                                End If
                                                Dim Averageval As Double = row(0)
                                                ' Valuelist receives every average tagged with its
                                                ' hour key, independently of the table rows.
                                                Valuelist.Add(New KeyValuePair(Of String, Double)(HourDayObj, Averageval))
                                                ' Worked example: the first value of the first group
                                                ' makes temp 1 while rowIndex is 0, so a row is
                                                ' added and rowIndex becomes 1. The next counter
                                                ' finds temp 1 <= 1 and writes into row 0. The first
                                                ' value of the next group makes temp 2 > 1 and adds
                                                ' row 1.
                                                If temp <= rowIndex Then
                                                    dtFinalavgSummarize.Rows(rowIndex - 1)(colName) = Averageval
                                                Else
                                                    ' Rows.Add fills the four text columns by position,
                                                    ' and the average is then stored in its own counter
                                                    ' column by name.
                                                    If IsFromVM Then
                                                        dtFinalavgSummarize.Rows.Add(strHostName, selectedVMName, cntrInstance.InstanceName, HourDayObj)
                                                    Else
                                                        ' When the entry is not from a VM, the VM Name
                                                        ' column is left empty.
                                                        dtFinalavgSummarize.Rows.Add(strHostName, "", cntrInstance.InstanceName, HourDayObj)
                                                    End If
                                                    ' The new row sits at index rowIndex before the
                                                    ' increment.
                                                    dtFinalavgSummarize.Rows(rowIndex)(colName) = Averageval
                                                    rowIndex += 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    Else
                        ' This is the same per-counter averaging without the disk filter. hasValue
                        ' is reset only per hour here, so all counters of one hour share a single
                        ' row.
                        For Each counterName As String In Counters.Keys
                            Dim colName As String = counterName
                            If colName.Contains(".") Or colName.Contains("\") Or colName.Contains("/") Then
                                colName = colName.Replace(".", " ")
                                colName = colName.Replace("\", " ")
                                colName = colName.Replace("/", " ")
                            End If
                            If Not dtFinalavgSummarize.Columns.Contains(colName) Then
                                dtFinalavgSummarize.Columns.Add(colName, GetType(Double))
                            End If
                            dtAvgCountervalues = New DataTable
                            SQLQuery = "Select AVG([" & colName & "]) AS TEST From  [" & hourofday & "]  Where [Host Name] = @HostName AND [VM Name] = @VMName AND  [HourDay] = @HourDay"
                            If BackEndDatabase = 0 Then
                                Dim MDBConString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB
                                Dim mDbDataAdapter As New OleDbDataAdapter(SQLQuery, MDBConString)
                                Dim QueryCB As New OleDbCommandBuilder(mDbDataAdapter)
                                mDbDataAdapter.SelectCommand.Parameters.AddWithValue("@HostName", If(strHostName, ""))
                                mDbDataAdapter.SelectCommand.Parameters.AddWithValue("@VMName", If(selectedVMName, ""))
                                mDbDataAdapter.SelectCommand.Parameters.AddWithValue("@HourDay", If(HourDayObj, ""))
                                mDbDataAdapter.Fill(dtAvgCountervalues)
                            ElseIf BackEndDatabase = 1 Then
                                OpenSQLConnection(objConnection, GetSQLDBName) ' Check and open the SQL connection.
                                Dim sqlCmd As New SqlClient.SqlCommand(SQLQuery, objConnection)
                                sqlCmd.Parameters.AddWithValue("@HostName", If(strHostName, ""))
                                sqlCmd.Parameters.AddWithValue("@VMName", If(selectedVMName, ""))
                                sqlCmd.Parameters.AddWithValue("@HourDay", If(HourDayObj, ""))
                                Dim sqlAdapter As New SqlClient.SqlDataAdapter(sqlCmd)
                                Try
                                    sqlAdapter.Fill(dtAvgCountervalues)
                                Finally
                                    CloseSQLConnection(objConnection, False) ' Close the SQL connection.
                                End Try
                            End If
                            If dtAvgCountervalues.Rows.Count > 0 Then
                                For Each row As DataRow In dtAvgCountervalues.Rows
                                    If Not IsDBNull(row(0)) Then
                                        If Not hasValue Then
                                            temp += 1
                                            hasValue = True
                                        End If
                                        Dim Averageval As Double = row(0)
                                        Valuelist.Add(New KeyValuePair(Of String, Double)(HourDayObj, Averageval))
                                        If temp <= rowIndex Then
                                            dtFinalavgSummarize.Rows(rowIndex - 1)(colName) = Averageval
                                        Else
                                            If IsFromVM Then
                                                ' The disk column is empty because no counter
                                                ' instance applies.
                                                dtFinalavgSummarize.Rows.Add(strHostName, selectedVMName, "", HourDayObj)
                                            Else
                                                dtFinalavgSummarize.Rows.Add(strHostName, "", "", HourDayObj)
                                            End If
                                            dtFinalavgSummarize.Rows(rowIndex)(colName) = Averageval
                                            rowIndex += 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' Moves the progress position on for the next hour.
                    i += 1
                Next
            Next
            ' Saves the accumulated table once, after all entries; if no averages were found, the
            ' table has only its columns.
            FillVMSummaryDataTableinDB(dtFinalavgSummarize, PerformanceDB, MainTableName)
        Catch ex As Exception
            ' Err.Number is logged together with the message, the module and the method name.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AggregateVMSummaryByHourofDay")
        End Try
    End Sub

#End Region

End Class
