' Builds a weekly summary of performance counters for the selected hosts or VMs. For each entry
' and each week from 1 to 52, AggregateByWeek averages every counter column of the week table,
' once per matching instance or once per week when no instances are given. It reads through either
' the Jet OLE DB provider or SQL Server, collects one summary row per entry, instance and week,
' and writes the whole table out with FillDataTableinDB at the end. AddWeekQueryParameters binds
' the filter values in the same order as the query text, and AddQueryParameter builds each value.
' Option Compare Text makes the = comparisons of host and VM names below case-insensitive.
Option Compare Text

Imports System.Windows.Forms
Imports System.Data
Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common
Imports System.Management
Imports System.Security.Permissions
Imports Hyper_V_Suite_Common.mGlob


Partial Public Class PerformanceReport
    Inherits DataCollectionBase
#Region "Variables"
#End Region
#Region "Function"

    ''' <summary>
    ''' Returns Valuelist, a member this method never assigns; the summary reaches storage only
    ''' through the table written to MainTableName. Any exception ends the run early and is logged,
    ''' and because the write is the last step of the Try block, nothing is stored in that case.
    ''' </summary>
    Private Function AggregateByWeek(ByVal Dhostlst As List(Of PerformanceCollection), ByVal Instancelst As List(Of CounterInstance), ByVal IsFromVM As Boolean, ByVal MainTableName As String, ByVal weekTable As String)
        'Collecting weekly data in Weekly datatable
        Dim strQuery As String = ""
        Dim mIndex As Integer
        ' Number of rows added to DTSummarizeValues so far. Rows(pIndex - 1) is the newest row,
        ' which later counters of the same group fill in.
        Dim pIndex As Integer = 0
        Dim lblnIsColFilled As Boolean
        Dim cnstring As Object = Nothing
        Dim mGroupBy As Object = Nothing
        Dim mAggregateBy As Integer
        Dim mWeekCtr As Integer
        Dim lblnHasHour As Boolean = False
        Dim lblnHasData As Boolean = False
        Dim strInstanceName As String = String.Empty
        Dim DTValues As New DataTable
        Dim Query As String = ""
        Dim VMName As String = ""
        Dim HostName As String = ""
        Dim TaskName As String = ""
        ' Number of summary groups started so far. A group is one matched instance in one week, or
        ' one week when there are no instances. It is kept in step with pIndex, so dr <= pIndex
        ' means the current group already has its row.
        Dim dr As Integer = 0
        ' Marks that the current group has already advanced dr, so only its first counter result
        ' does.
        Dim blnDRExist As Boolean = False
        Dim DTSummarizeValues As New DataTable
        Try
            ' Column order matters because Rows.Add below fills columns by position: Host Name, VM
            ' Name for VM data only, Instance Name, the week, and then the first counter column.
            If DTSummarizeValues.Columns.Contains("Host Name") = False Then
                DTSummarizeValues.Columns.Add("Host Name", GetType(System.String))
            End If
            'To fix Print week data incorrect when select from Host 
            If IsFromVM = True Then
                ' VM Name exists only for VM data, which is why the host-side Rows.Add calls pass
                ' one value fewer.
                If DTSummarizeValues.Columns.Contains("VM Name") = False Then
                    DTSummarizeValues.Columns.Add("VM Name", GetType(System.String))
                End If
            End If
            If DTSummarizeValues.Columns.Contains("Instance Name") = False Then
                DTSummarizeValues.Columns.Add("Instance Name", GetType(System.String))
            End If
            If DTSummarizeValues.Columns.Contains("Summarize(By Week)") = False Then
                DTSummarizeValues.Columns.Add("Summarize(By Week)", GetType(System.String))
            End If
            'Aggregate Data filter and its display based on Hosts and VM should be based on Data selection
            For Each objHostData In Dhostlst
                If IsFromVM = True Then
                    VMName = objHostData.VMName
                    HostName = objHostData.HostName
                    TaskName = objHostData.TaskName

                    objProcessingDlg.SetReportDescription("Collecting Weekly summarize report for Selected VM " & Quotes(VMName) & Space(1) & "in" & Space(1) & Quotes(HostName) & "...")
                Else
                    HostName = objHostData.HostName
                    TaskName = objHostData.TaskName
                    objProcessingDlg.SetReportDescription("Aggregating Weekly summarize report for Selected Host " & Quotes(HostName) & Space(1) & "...")
                End If
                ' The week range is fixed at 52, so week table rows for any other week number are
                ' never read.
                mAggregateBy = 52

                'Start rechecking from week 1,we don't need the data lesser than the Week 1st
                objProcessingDlg.SetMaxProgressBarValue(mAggregateBy)
                ' The counter is turned into a string because the @Week parameter is bound as a
                ' string.
                For mWeekCtr = 1 To 52
                    blnDRExist = False
                    Dim wkno As String = mWeekCtr.ToString
                    ' mIndex runs from 0 to 51 within each host or VM and is reset after it, so
                    ' the progress bar restarts for every entry.
                    objProcessingDlg.SetProgress(mIndex, mAggregateBy)
                    ' With instances, each instance matched in a given week gets its own row. With
                    ' no instances, one row per entry per week is built.
                    If Instancelst.Count > 0 Then
                        'we need to consider for all instance collected in the selected host/VM after re-indexing
                        'Print week data displayed incorrect when select VM
                        'Weekly/summarising data are not collected for host perfromance report
                        For Each objCounter In Instancelst
                            ' An instance is taken when its host name matches the current entry
                            ' or, for VM data, its VM name matches.
                            If objCounter.HostName = HostName Or (IsFromVM And objCounter.VMName = VMName) Then
                                ' Reset for each matched instance, so every instance in the week
                                ' starts a new summary row.
                                blnDRExist = False
                                ' The order of Counters.Keys decides the layout. The first key's
                                ' average is the value passed to Rows.Add, and every later key is
                                ' written into that same row by name.
                                For Each DCounter In Counters.Keys
                                    Dim countername As String = DCounter
                                    'Month and year cannot be updated.
                                    If countername.Contains(".") = True Or countername.Contains("\") = True Or countername.Contains("/") = True Then
                                        countername = countername.Replace(".", " ")
                                        countername = countername.Replace("\", " ")
                                        countername = countername.Replace("/", " ")
                                    End If
                                    'Month and year cannot be updated.
                                    If DTSummarizeValues.Columns.Contains(countername) = False Then
                                        DTSummarizeValues.Columns.Add(countername, GetType(System.Double))
                                    End If
                                    'Based on the Host Name (selected from the drop down list),accessing Host performance table
                                    'then filter the records in week performance table based on the selection like week,host name
                                    DTValues = New DataTable
                                    'when select VM based weekly data modified  
                                    If IsFromVM = True Then
                                        ' The counter and table names are joined into the query
                                        ' text inside brackets, since only filter values can be
                                        ' bound as parameters. AVG always returns one row, which
                                        ' holds DBNull when no week rows match.
                                        Query = "Select AVG([" & countername & "]) AS TEST From  [" & weekTable & "]  " & _
                                        "Where [Host Name] = @HostName AND [VM Name] = @VMName AND [Instance Name] = @InstanceName AND [Week] = @Week"
                                    Else
                                        Query = "Select AVG([" & countername & "]) AS TEST From  [" & weekTable & "]  " & _
                                        "Where [Host Name] = @HostName AND [Instance Name] = @InstanceName AND [Week] = @Week"
                                    End If

                                    ' On Access, a new adapter is built for each query against
                                    ' PerformanceDB, and Fill opens and closes the connection
                                    ' itself.
                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                        Dim DBDTargetString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB
                                        Dim objDAPerformance As New OleDb.OleDbDataAdapter(Query, DBDTargetString)
                                        AddWeekQueryParameters(objDAPerformance.SelectCommand, IsFromVM, HostName, VMName, objCounter.InstanceName, wkno)
                                        Dim DBCBDTarget As New OleDb.OleDbCommandBuilder(objDAPerformance)
                                        objDAPerformance.Fill(DTValues)
                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                        ' On SQL Server, a connection is opened for each query and
                                        ' closed in the Finally block even if Fill throws.
                                        OpenSQLConnection(cnstring, ADConnectionManager.GetSQLDBName)
                                        Try
                                            Dim cmd As New SqlCommand(Query, cnstring)
                                            AddWeekQueryParameters(cmd, IsFromVM, HostName, VMName, objCounter.InstanceName, wkno)
                                            Dim DAPerformance As New SqlDataAdapter(cmd)
                                            DAPerformance.Fill(DTValues)
                                        Finally
                                            CloseSQLConnection(cnstring, False)
                                        End Try
                                    End If
                                    If DTValues.Rows.Count > 0 Then
                                        For Each DRLst As DataRow In DTValues.Rows
                                            If IsDBNull(DRLst(0)) = False Then
                                                ' Only the first result in the group advances dr.
                                                ' This decides whether the group needs a new row.
                                                If blnDRExist = False Then
                                                    dr = dr + 1
                                                    blnDRExist = True
                                                End If

                                                Dim limittime As Double = DRLst(0)
                                                ' Example: for the first instance in week 1, dr
                                                ' becomes 1 while pIndex is 0, so a row is added and
                                                ' pIndex becomes 1. The next counter of that
                                                ' instance finds dr 1 <= pIndex 1 and writes into
                                                ' Rows(0). The next instance raises dr to 2, which
                                                ' adds a second row.
                                                If dr <= pIndex Then
                                                    DTSummarizeValues.Rows(pIndex - 1).Item(countername) = limittime
                                                Else
                                                    'To fix Print week data incorrect when select from Host 
                                                    If IsFromVM = True Then
                                                        DTSummarizeValues.Rows.Add(HostName, VMName, objCounter.InstanceName, wkno, limittime)
                                                    Else
                                                        DTSummarizeValues.Rows.Add(HostName, objCounter.InstanceName, wkno, limittime)
                                                    End If
                                                    pIndex = pIndex + 1
                                                End If
                                            Else
                                                ' A DBNull average means no week rows matched. It is
                                                ' recorded as 0.0 and follows the same row logic, so
                                                ' every group still gets a row.
                                                If blnDRExist = False Then
                                                    dr = dr + 1
                                                    blnDRExist = True
                                                End If
                                                If dr <= pIndex Then
                                                    DTSummarizeValues.Rows(pIndex - 1).Item(countername) = 0.0
                                                Else
                                                    'To fix Print week data incorrect when select from Host 
                                                    If IsFromVM = True Then
                                                        DTSummarizeValues.Rows.Add(HostName, VMName, objCounter.InstanceName, wkno, 0.0)
                                                    Else
                                                        DTSummarizeValues.Rows.Add(HostName, objCounter.InstanceName, wkno, 0.0)
                                                    End If
                                                    pIndex = pIndex + 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    Else

                        ' blnDRExist is reset here only at the start of the week. All counters of
                        ' that week therefore share a single row for the entry.
                        For Each DCounter In Counters.Keys
                            Dim countername As String = DCounter
                            'Month and year cannot be updated.
                            If countername.Contains(".") = True Or countername.Contains("\") = True Or countername.Contains("/") = True Then
                                countername = countername.Replace(".", " ")
                                countername = countername.Replace("\", " ")
                                countername = countername.Replace("/", " ")
                            End If
                            'Month and year cannot be updated.
                            If DTSummarizeValues.Columns.Contains(countername) = False Then
                                DTSummarizeValues.Columns.Add(countername, GetType(System.Double))
                            End If
                            'Based on the Host Name (selected from the drop down list),accessing Host performance table
                            'then filter the records in week performance table based on the selection like week,host name
                            DTValues = New DataTable
                            'when select VM based weekly data modified
                            If IsFromVM = True Then
                                ' This query uses the cleaned counter name, the same as the summary
                                ' column.
                                Query = "Select AVG([" & countername & "]) AS TEST From  [" & weekTable & "]  " & _
                                      "Where [Host Name] = @HostName AND [VM Name] = @VMName AND [Instance Name] = @InstanceName AND [Week] = @Week"
                            Else
                                Query = "Select AVG([" & countername & "]) AS TEST From  [" & weekTable & "]  " & _
                                        "Where [Host Name] = @HostName AND [Instance Name] = @InstanceName AND [Week] = @Week"
                            End If

                            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                Dim DBDTargetString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PerformanceDB
                                Dim objDAPerformance As New OleDb.OleDbDataAdapter(Query, DBDTargetString)
                                ' A single space is sent as the instance name, so only week rows
                                ' stored with that instance name are averaged. The summary row
                                ' still shows a blank Instance Name.
                                AddWeekQueryParameters(objDAPerformance.SelectCommand, IsFromVM, HostName, VMName, " ", wkno)
                                Dim DBCBDTarget As New OleDb.OleDbCommandBuilder(objDAPerformance)
                                objDAPerformance.Fill(DTValues)
                            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                ' The same connection variable as the instance branch is used,
                                ' opened and closed around each single query.
                                OpenSQLConnection(cnstring, ADConnectionManager.GetSQLDBName)
                                Try
                                    Dim cmd As New SqlCommand(Query, cnstring)
                                    AddWeekQueryParameters(cmd, IsFromVM, HostName, VMName, " ", wkno)
                                    Dim DAPerformance As New SqlDataAdapter(cmd)
                                    DAPerformance.Fill(DTValues)
                                Finally
                                    CloseSQLConnection(cnstring, False)
                                End Try
                            End If
                            If DTValues.Rows.Count > 0 Then
                                For Each DRLst As DataRow In DTValues.Rows
                                    If IsDBNull(DRLst(0)) = False Then
                                        If blnDRExist = False Then
                                            dr = dr + 1
                                            blnDRExist = True
                                        End If
                                        Dim limittime As Double = DRLst(0)
                                        ' The same dr and pIndex test as the instance branch: the
                                        ' first counter of the week adds the row, and later
                                        ' counters fill it.
                                        If dr <= pIndex Then
                                            DTSummarizeValues.Rows(pIndex - 1).Item(countername) = limittime
                                        Else
                                            'To fix Print week data incorrect when select from Host 
                                            If IsFromVM = True Then
                                                DTSummarizeValues.Rows.Add(HostName, VMName, "", wkno, limittime)
                                            Else
                                                DTSummarizeValues.Rows.Add(HostName, "", wkno, limittime)
                                            End If
                                            pIndex = pIndex + 1
                                        End If
                                    Else
                                        If blnDRExist = False Then
                                            dr = dr + 1
                                            blnDRExist = True
                                        End If
                                        If dr <= pIndex Then
                                            ' A week with no matching rows still gets a row, with
                                            ' 0.0 for the missing counter.
                                            DTSummarizeValues.Rows(pIndex - 1).Item(countername) = 0.0
                                        Else
                                            'To fix Print week data incorrect when select from Host 
                                            If IsFromVM = True Then
                                                DTSummarizeValues.Rows.Add(HostName, VMName, "", wkno, 0.0)
                                            Else
                                                DTSummarizeValues.Rows.Add(HostName, "", wkno, 0.0)
                                            End If
                                            pIndex = pIndex + 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' Counts weeks only to drive the progress bar; it indexes no data.
                    mIndex = mIndex + 1
                Next
                ' Reset so the next host or VM starts its progress from zero. pIndex and dr carry
                ' on, because all entries share one summary table.
                mIndex = 0
            Next
            ' The table holds the rows of every entry in Dhostlst together and is handed over in a
            ' single call.
            FillDataTableinDB(DTSummarizeValues, PerformanceDB, MainTableName)
        Catch oExceptipn As Exception
            ' Err.Number from the VB Err object is logged together with the message. The exception
            ' is not rethrown, so the method returns the same value whether or not the run failed.
            WriteToLog(Err.Number, oExceptipn.Message, MODULE_NAME, "AggregateByWeek")
        End Try

        Return Valuelist
    End Function

#End Region


#Region "Procedures"

    'Parameters are added in the order they appear in the query, so that positional providers bind them correctly
    Private Sub AddWeekQueryParameters(ByVal objCommand As Common.DbCommand, ByVal IsFromVM As Boolean, ByVal strHostName As String, ByVal strVMName As String, ByVal strInstanceName As String, ByVal strWeek As String)
        ' The host name is always the first parameter, matching the first condition in both query
        ' texts.
        AddQueryParameter(objCommand, "@HostName", strHostName)
        ' @VMName is added only for the VM query, the only one that contains it. Adding it to the
        ' host query would shift every later value one place under positional binding.
        If IsFromVM = True Then
            AddQueryParameter(objCommand, "@VMName", strVMName)
        End If
        ' Instance and week come last, in the same order as they appear in both WHERE clauses.
        AddQueryParameter(objCommand, "@InstanceName", strInstanceName)
        AddQueryParameter(objCommand, "@Week", strWeek)
    End Sub

    Private Sub AddQueryParameter(ByVal objCommand As Common.DbCommand, ByVal strName As String, ByVal strValue As String)
        ' CreateParameter lets the command's own provider build the parameter, so this one helper
        ' serves both the OleDb and the SqlClient commands.
        Dim objParameter As Common.DbParameter = objCommand.CreateParameter()
        objParameter.ParameterName = strName
        ' A Nothing value is bound as an empty string, so the parameter always has a value.
        objParameter.Value = If(strValue, String.Empty)
        objCommand.Parameters.Add(objParameter)
    End Sub

#End Region


End Class
