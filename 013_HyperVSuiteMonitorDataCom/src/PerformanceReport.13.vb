' Builds a month-by-month performance summary for hosts or VMs by averaging each counter column of
' a monthly table and saving the result into a main table. AggregateByMonth walks each host entry,
' then twelve periods, then each matching counter instance, then each counter key. For each
' combination it issues one AVG query against Access through Jet OLE DB or against SQL Server,
' chosen by ADConnectionManager.BackEndDatabase. Both query paths fill their parameters through
' AddMonthParameters, which relies on AddTextParameter so one routine serves OleDb and SqlClient
' commands alike. Results collect in one in-memory DataTable, with one Double column per counter,
' which FillDataTableinDB writes out once after every loop has finished.
Imports OleDb
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Management.Automation
Imports Pelvera.Win32
Imports Hyper_V_Suite_Common

Partial Public Class PerformanceReport
    Inherits DataCollectionBase


#Region "Constants"
#End Region

#Region "Variables"


#End Region

#Region "Hash tables"

#End Region

#Region "Properties"



#End Region

#Region "Aggregate Month wise"
    ''' <summary>
    ''' MonthTable is the table queried and MainTableName is the destination. IsFromVM adds a VM
    ''' Name column and a VM filter throughout. Any exception anywhere ends the whole run with
    ''' nothing saved, because the save is the last step inside the Try.
    ''' </summary>
    Private Function AggregateByMonth(Dhostlist As List(Of Hyper_V_Suite_Common.PerformanceCollection), Instancelst As List(Of Hyper_V_Suite_Common.CounterInstance), IsFromVM As Boolean, MainTableName As String, MonthTable As String)
        Try
            Dim conPerfomance As Object = Nothing
            ' Counts the (month, instance) groups that have produced a result so far. Compared
            ' with RowCount, it decides whether a counter value opens a new row or fills the row
            ' added last.
            Dim inccount As Integer
            ' Set on the first result of a group so inccount rises only once per group, however
            ' many counters follow.
            Dim incvmhost As Boolean = False
            Dim InfoTable As New DataTable
            Dim j As Integer = 0
            Dim strQuery As String = ""
            Dim TblPerfo As New DataTable
            Dim CurrentHostName As String = String.Empty
            Dim CurrentVMName As String = String.Empty
            Dim CurrentTaskName As String = String.Empty
            ' Number of rows added to TblPerfo. Rows(RowCount - 1) is always the row for the group
            ' currently being filled.
            Dim RowCount As Integer = 0

            ' Identity columns are added before any counter column so that the positional Rows.Add
            ' calls below line up with them. The order is Host Name, optional VM Name, Instance
            ' Name, then the period.
            If Not TblPerfo.Columns.Contains("Host Name") Then TblPerfo.Columns.Add("Host Name", GetType(String))
            If IsFromVM = True Then
                If Not TblPerfo.Columns.Contains("VM Name") Then TblPerfo.Columns.Add("VM Name", GetType(String))
            End If

            If Not TblPerfo.Columns.Contains("Instance Name") Then TblPerfo.Columns.Add("Instance Name", GetType(String))

            If Not TblPerfo.Columns.Contains("Summarize(By Month)") Then TblPerfo.Columns.Add("Summarize(By Month)", GetType(String))

            ' Host and VM names carry over from one host item to the next. In host mode
            ' CurrentVMName therefore stays at its initial empty value.
            For Each Hostitem As Hyper_V_Suite_Common.PerformanceCollection In Dhostlist
                If IsFromVM = True Then
                    CurrentVMName = Hostitem.VMName
                    CurrentHostName = Hostitem.HostName
                    CurrentTaskName = Hostitem.TaskName
                Else
                    CurrentHostName = Hostitem.HostName
                    CurrentTaskName = Hostitem.TaskName
                End If
                ' j drives the progress bar and counts the twelve periods of the current host.
                j = 0
                If IsFromVM = True Then
                    objProcessingDlg.SetReportDescription("Aggregating Monthly summarize report for Selected VM " & Hyper_V_Suite_Common.mGlob.Quotes(CurrentVMName) & Space(1) & "in" & Space(1) & Hyper_V_Suite_Common.mGlob.Quotes(CurrentHostName) & "...")
                Else
                    objProcessingDlg.SetReportDescription("Aggregating Monthly summarize report for Host " & Hyper_V_Suite_Common.mGlob.Quotes(CurrentHostName) & Space(1) & "...")
                End If
                Dim maxProgress As Integer = 12

                objProcessingDlg.SetMaxProgressBarValue(maxProgress)
                ' The period label comes from DayofMonth and is used both as the @Month filter and
                ' as the Summarize(By Month) cell.
                For cntPeriod As Integer = 1 To 12

                    objProcessingDlg.SetProgress(j, maxProgress)
                    Dim strMonth As String = DayofMonth(cntPeriod)

                    ' Reset per period so the first result of each period can start a new group.
                    incvmhost = False
                    ' With counter instances present, one row is made per matching instance and
                    ' period. Without them, the Else branch makes one row per period with an empty
                    ' instance name.
                    If Instancelst.Count > 0 Then

                        For Each InstanceItem As Hyper_V_Suite_Common.CounterInstance In Instancelst

                            ' An instance matches when either its host name or its VM name equals
                            ' the current one, ignoring case.
                            If (String.Equals(CurrentHostName, InstanceItem.HostName, StringComparison.InvariantCultureIgnoreCase) = True) Or String.Equals(CurrentVMName, InstanceItem.VMName, StringComparison.InvariantCultureIgnoreCase) Then

                                ' Reset per instance so each matching instance gets its own row
                                ' within the same period.
                                incvmhost = False

                                For Each Countitem As String In Counters.Keys
                                    Dim strCounter As String = Countitem
                                    ' Dots and slashes are turned into spaces so the key matches
                                    ' the column name used in MonthTable and in TblPerfo. For
                                    ' example, a key written as "Read/sec" becomes "Read sec".
                                    If strCounter.Contains(".") = True Or strCounter.Contains("\") = True Or strCounter.Contains("/") = True Then
                                        strCounter = strCounter.Replace(".", " ")
                                        strCounter = strCounter.Replace("\", " ")
                                        strCounter = strCounter.Replace("/", " ")
                                    End If

                                    ' A counter column is created the first time its key is seen
                                    ' and reused for every later host, period and instance.
                                    If Not TblPerfo.Columns.Contains(strCounter) Then TblPerfo.Columns.Add(strCounter, GetType(Double))
                                    InfoTable = New DataTable

                                    If (IsFromVM = True) Then
                                        ' Only the counter and table names are concatenated into
                                        ' the SQL, inside brackets, while the filter values are
                                        ' bound as parameters. The placeholders appear in the same
                                        ' order that AddMonthParameters adds them, which matters
                                        ' for OLE DB because it binds parameters by position.
                                        strQuery = "Select AVG([" & strCounter & "]) AS TEST From  [" & MonthTable & "]  Where [Host Name] = @HostName AND [VM Name] = @VMName AND [Instance Name] = @InstanceName AND [Month] = @Month"
                                    Else
                                        strQuery = "Select AVG([" & strCounter & "]) AS TEST From  [" & MonthTable & "]  Where [Host Name] = @HostName AND [Instance Name] = @InstanceName AND [Month] = @Month"
                                    End If
                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                        Dim cnstring As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB
                                        Dim daOrginal As New OleDbDataAdapter(strQuery, cnstring)
                                        ' In VM mode four parameters are added, and in host mode
                                        ' three, matching the placeholders of the query chosen
                                        ' just above.
                                        AddMonthParameters(daOrginal.SelectCommand, IsFromVM, CurrentHostName, CurrentVMName, InstanceItem.InstanceName, strMonth)
                                        Dim cbOriginal As New OleDbCommandBuilder(daOrginal)
                                        daOrginal.Fill(InfoTable)
                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                        ' A connection is opened for every single counter query
                                        ' and closed in the Finally below, so a failed Fill does
                                        ' not leave it open.
                                        mGlob.OpenSQLConnection(conPerfomance, ADConnectionManager.GetSQLDBName)
                                        Dim cmdSQL As SqlClient.SqlCommand = New SqlClient.SqlCommand(strQuery, conPerfomance)
                                        AddMonthParameters(cmdSQL, IsFromVM, CurrentHostName, CurrentVMName, InstanceItem.InstanceName, strMonth)
                                        Dim daSQL As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(cmdSQL)
                                        Try
                                            daSQL.Fill(InfoTable)
                                        Finally
                                            mGlob.CloseSQLConnection(conPerfomance, False)
                                        End Try
                                    End If
                                    ' An AVG query without GROUP BY returns one row even when
                                    ' nothing matches, with a null value in that case.
                                    If InfoTable.Rows.Count > 0 Then

                                        For Each rowitem As DataRow In InfoTable.Rows
                                            If IsDBNull(rowitem(0)) = False Then
                                                If incvmhost = False Then
                                                    inccount += 1
                                                    incvmhost = True
                                                End If
                                                Dim dbvalue As Double = CDbl(rowitem(0))
                                                ' A worked case: the first counter of a new group
                                                ' raises inccount to 1 while RowCount is 0, so a row
                                                ' is added and RowCount becomes 1. The next counter
                                                ' finds 1 <= 1 and writes into Rows(0). The next
                                                ' instance raises inccount to 2, which is greater
                                                ' than 1, so a new row is added.
                                                If inccount <= RowCount Then

                                                    TblPerfo.Rows(RowCount - 1)(strCounter) = dbvalue

                                                Else
                                                    If IsFromVM = True Then
                                                        ' Rows.Add fills columns in order, so the value
                                                        ' lands in the first counter column. That column
                                                        ' belongs to the counter that opened the group, as
                                                        ' long as Counters.Keys keeps the same order on
                                                        ' every pass.
                                                        TblPerfo.Rows.Add(CurrentHostName, CurrentVMName, InstanceItem.InstanceName, strMonth, dbvalue)
                                                    Else
                                                        TblPerfo.Rows.Add(CurrentHostName, InstanceItem.InstanceName, strMonth, dbvalue)
                                                    End If

                                                    RowCount += 1

                                                End If
                                            Else

                                                ' A null average still opens or fills the row,
                                                ' writing 0.0 so that every group yields a row.
                                                If incvmhost = False Then
                                                    inccount += 1
                                                    incvmhost = True
                                                End If
                                                If inccount <= RowCount Then
                                                    TblPerfo.Rows(RowCount - 1)(strCounter) = 0.0
                                                Else
                                                    If IsFromVM = True Then
                                                        TblPerfo.Rows.Add(CurrentHostName, CurrentVMName, InstanceItem.InstanceName, strMonth, 0.0)
                                                    Else
                                                        TblPerfo.Rows.Add(CurrentHostName, InstanceItem.InstanceName, strMonth, 0.0)
                                                    End If

                                                    RowCount += 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    Else
                        ' With no instances listed, the same query runs with an empty instance
                        ' name. Since incvmhost is only reset per period here, all counters of a
                        ' period share one row.
                        For Each Countitem As String In Counters.Keys
                            Dim strCounter As String = Countitem
                            If strCounter.Contains(".") = True Or strCounter.Contains("\") = True Or strCounter.Contains("/") = True Then
                                strCounter = strCounter.Replace("/", " ")
                                strCounter = strCounter.Replace(".", " ")
                                strCounter = strCounter.Replace("\", " ")
                            End If
                            If Not TblPerfo.Columns.Contains(strCounter) Then TblPerfo.Columns.Add(strCounter, GetType(Double))
                            InfoTable = New DataTable

                            If (IsFromVM = True) Then
                                strQuery = "Select AVG([" & strCounter & "]) AS TEST From  [" & MonthTable & "]  Where [Host Name] = @HostName AND [VM Name] = @VMName AND [Instance Name] = @InstanceName AND [Month] = @Month"
                            Else
                                strQuery = "Select AVG([" & strCounter & "]) AS TEST From  [" & MonthTable & "]  Where [Host Name] = @HostName AND [Instance Name] = @InstanceName AND [Month] = @Month"
                            End If

                            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                Dim cnstring As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB
                                Dim daOrginal As New OleDbDataAdapter(strQuery, cnstring)
                                ' The empty instance name is bound as the @InstanceName filter
                                ' value, so only rows whose Instance Name is empty are averaged.
                                AddMonthParameters(daOrginal.SelectCommand, IsFromVM, CurrentHostName, CurrentVMName, "", strMonth)
                                Dim cbOriginal As New OleDbCommandBuilder(daOrginal)
                                daOrginal.Fill(InfoTable)
                            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                mGlob.OpenSQLConnection(conPerfomance, ADConnectionManager.GetSQLDBName)
                                Dim cmdSQL As SqlClient.SqlCommand = New SqlClient.SqlCommand(strQuery, conPerfomance)
                                AddMonthParameters(cmdSQL, IsFromVM, CurrentHostName, CurrentVMName, "", strMonth)
                                Dim daSQL As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(cmdSQL)
                                Try
                                    daSQL.Fill(InfoTable)
                                Finally
                                    mGlob.CloseSQLConnection(conPerfomance, False)
                                End Try
                            End If
                            If InfoTable.Rows.Count > 0 Then

                                For Each T As DataRow In InfoTable.Rows
                                    If IsDBNull(T(0)) = False Then
                                        If incvmhost = False Then
                                            inccount += 1
                                            incvmhost = True
                                        End If
                                        Dim d As Double = CDbl(T(0))
                                        ' Same row logic as the instance branch: a new row when
                                        ' inccount has moved past RowCount, otherwise the value
                                        ' goes into the latest row.
                                        If inccount <= RowCount Then
                                            TblPerfo.Rows(RowCount - 1)(strCounter) = d
                                        Else
                                            If IsFromVM = True Then
                                                TblPerfo.Rows.Add(CurrentHostName, CurrentVMName, "", strMonth, d)
                                            Else
                                                TblPerfo.Rows.Add(CurrentHostName, "", strMonth, d)
                                            End If

                                            RowCount += 1

                                        End If
                                    Else
                                        If incvmhost = False Then
                                            inccount += 1
                                            incvmhost = True
                                        End If
                                        If inccount <= RowCount Then
                                            TblPerfo.Rows(RowCount - 1)(strCounter) = 0.0
                                        Else
                                            If IsFromVM = True Then
                                                TblPerfo.Rows.Add(CurrentHostName, CurrentVMName, "", strMonth, 0.0)
                                            Else
                                                TblPerfo.Rows.Add(CurrentHostName, "", strMonth, 0.0)
                                            End If
                                            RowCount += 1
                                        End If
                                    End If
                                Next
                            End If
                        Next

                    End If
                    ' Advanced once per period, after all instances and counters, so the bar
                    ' reaches at most 11 of 12 when SetProgress runs.
                    j += 1
                Next
                ' Resets the progress counter before the next host starts its twelve periods.
                j = 0

            Next

            ' Saves the complete table in one call after all hosts have been processed, so nothing
            ' is written for a partial run.
            FillDataTableinDB(TblPerfo, PerformanceDB, MainTableName)
        Catch ex As Exception
            ' Failures are logged under this method's name rather than rethrown, so the caller
            ' receives Valuelist either way.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AggregateByMonth")
        End Try
        ' The summary table built above is only persisted, not returned. The caller gets the
        ' Valuelist member instead.
        Return Valuelist
    End Function

    Private Shared Sub AddMonthParameters(cmd As System.Data.Common.DbCommand, IsFromVM As Boolean, HostName As String, VMName As String, InstName As String, Month As String)
        AddTextParameter(cmd, "@HostName", HostName)
        If IsFromVM = True Then AddTextParameter(cmd, "@VMName", VMName)
        AddTextParameter(cmd, "@InstanceName", InstName)
        AddTextParameter(cmd, "@Month", Month)
    End Sub

    ''' <summary>
    ''' Takes the common DbCommand base type so the same code creates parameters for OleDb and
    ''' SqlClient commands.
    ''' </summary>
    Private Shared Sub AddTextParameter(cmd As System.Data.Common.DbCommand, Name As String, Value As String)
        Dim prm As System.Data.Common.DbParameter = cmd.CreateParameter()
        prm.ParameterName = Name
        ' A Nothing value becomes an empty string, so the parameter always carries a value and
        ' filters on an empty text instead of being left unset.
        prm.Value = If(Value, String.Empty)
        cmd.Parameters.Add(prm)
    End Sub
#End Region

End Class
