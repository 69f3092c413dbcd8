' Turns raw performance samples into hourly averages. For each host or VM in the given list, it
' finds the instance names recorded between dtStartDate and dtEndDate, then walks that range one
' hour at a time and asks the backend for the average of every counter in Counters, per instance.
' Each instance-hour with at least one non-null average becomes one row of a wide table: identity
' columns plus one Double column per counter. Each average is also appended to the shared
' Valuelist. After all hosts are processed, the table is saved with FillDataTableinDB under
' MainTableName and Valuelist is returned. ADConnectionManager.BackEndDatabase (0 or 1) decides
' the table name, the database and the date-literal syntax of every query.
Imports Hyper_V_Suite_Common

Partial Public Class PerformanceReport
    Inherits DataCollectionBase
#Region " Local Variable Defination"
    'Added to keep the database name collect database name 
#End Region
#Region "Private Functions:"
    ''' <summary>
    ''' [Function] : This Function is used to AggregateByHour .
    ''' </summary>
    ''' <param name="strReport">This Parameter as string for report name</param>
    ''' <param name="strCounter">This Parameter as string for counter name</param>
    ''' <param name="strInstance">This Parameter as string for instance name</param>
    ''' <param name="IsFromVM">Thos Parameter as Boolen for Vm is true or false</param>
    ''' <param name="MainTableName">This Parameter as string for table name</param>
    ''' <param name="DHostlst">This Parameter as List(Of PerformanceCollection)</param>
    ''' <remarks></remarks>
    Private Function AggregateByHour(ByVal strReport As String, ByVal strCounter As String, ByVal strInstance As String,
                                ByVal IsFromVM As Boolean, ByVal MainTableName As String,
                                ByVal DHostlst As List(Of PerformanceCollection)) As Object
        Dim strTableName As String = ""
        Dim NewDt As Date
        Dim lngLogID As Object = Nothing
        Dim intDetailID As Object = Nothing
        Dim blnIsLogIDFound As Boolean = False
        Dim blnIsDuplicate As Boolean = False
        Dim VMgolbal As String = String.Empty

        Dim ds As New DataTable()
        Dim iCnt As Integer = 0
        ' Start of the current one-hour window. It moves forward by one hour per iteration and is
        ' reset to dtStartDate for each host.
        Dim startDate As Date = dtStartDate
        Dim strQuery As String = ""
        Dim sTimeRange As String = String.Empty
        Dim datestr As String = String.Empty
        Dim dt As DataTable
        ' Result table shared by all hosts. Counter columns are added on demand, so rows from
        ' every host and VM end up in one table.
        dt = New DataTable

        Dim iRow As Integer

        ' Number of rows added to dt so far. It is only incremented right after a row is added, so
        ' it always equals dt.Rows.Count, and CounterReference - 1 is the index of the newest row.
        Dim CounterReference As Integer = 0
        Dim intHourCounter As Integer
        ' Set once the current instance-hour has claimed a row, so later counters for the same
        ' instance-hour fill that row instead of adding a new one.
        Dim blnIsEntryExists As Boolean = False
        Dim strHostName As String = String.Empty
        Dim strTaskName As String = String.Empty
        Dim strVMName As String = String.Empty

        Dim ExistingInstances As New List(Of String)
        Try

            ' The identity columns are added in this order: Host Name, optional VM Name, Instance
            ' Name, time range. The object arrays passed to dt.Rows.Add rely on this exact
            ' position order.
            If Not dt.Columns.Contains("Host Name") Then
                dt.Columns.Add("Host Name", GetType(String))
            End If
            If (IsFromVM) Then
                If Not dt.Columns.Contains("VM Name") Then
                    dt.Columns.Add("VM Name", GetType(String))
                End If
            End If
            If Not dt.Columns.Contains("Instance Name") Then
                dt.Columns.Add("Instance Name", GetType(String))
            End If
            If Not dt.Columns.Contains("Summarize(By Hourly)") Then
                dt.Columns.Add("Summarize(By Hourly)", GetType(String))
            End If

            ' Number of hourly windows. For example, 08:00 to 14:00 gives 6 windows (08-09 …
            ' 13-14). If the range is shorter than an hour or reversed, this is 0 or less, the
            ' hour loop below never runs, and that host adds no rows.
            Dim NumberOfHour As Integer = CInt(DateDiff(DateInterval.Hour, dtStartDate, dtEndDate))
            For Each Hostrow As PerformanceCollection In DHostlst 'for every host collect the data.

                ' Counts the hours already processed for this host; it drives the progress bar.
                intHourCounter = 0
                Dim strInsName As String
                If IsFromVM Then
                    strVMName = Hostrow.VMName
                    strHostName = Hostrow.HostName
                    strTaskName = Hostrow.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Hourly Report for Selected VM " & Quotes(strVMName) & Space(1) & "in" & Space(1) & Quotes(strHostName) & "...")
                Else
                    strHostName = Hostrow.HostName
                    strTaskName = Hostrow.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Hourly Report for Selected Host " & Quotes(strHostName) & Space(1) & "...")
                End If
                ' The progress bar is rescaled for every host, so it shows progress within the
                ' current host, not across the whole list.
                Dim iProgress As Integer = NumberOfHour
                objProcessingDlg.SetMaxProgressBarValue(iProgress)
                ' Each host restarts the hour walk from the beginning of the range.
                startDate = dtStartDate
                Dim strInstanceQuery As String = ""
                ' Backend 0 takes its table name from DbTableName and resolves the task's own
                ' database file through GetDBName. Backend 1 takes its table name from
                ' SQLTableName and leaves CollectDB at whatever value it already held.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    strTableName = DbTableName(strReport)
                    CollectDB = CStr(GetDBName(strTaskName, "DataCollector", mGlob.CurrentPath("", True)))
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    strTableName = SQLTableName(strReport, strTaskName)
                End If
                ExistingInstances = New List(Of String)
                ' Branches on the blnFromVM field, not the IsFromVM parameter. The placeholder
                ' values passed to GetCounterInstanceFromDB are chosen by the same field, so the
                ' number of ? marks and the number of values stay in step.
                If (blnFromVM) Then
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        ' Backend 0 embeds the dates as #-delimited literals; backend 1 embeds
                        ' them as quoted strings. Both the start and end bounds are inclusive.
                        strInstanceQuery = "Select Distinct [Instance Name]  From " & strTableName &
                                " Where [Host Name] =?" &
                                " AND [VM Name]= ?" &
                           " AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                        strInstanceQuery = "Select Distinct [Instance Name]  From " & strTableName &
                                " Where [Host Name] =?" &
                                " AND [VM Name]= ?" &
                           " AND [Time Stamped Recorded] >= " & Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                Else
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        ' For hosts, the instance lookup is also narrowed to
                        ' SelectedCounterCategory, which is embedded in the query text through
                        ' Quotes rather than passed as a placeholder value.
                        strInstanceQuery = "Select Distinct [Instance Name]  From " & strTableName &
                          " Where [Host Name] =? AND [Counter Category]= " & Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                        strInstanceQuery = "Select Distinct [Instance Name]  From " & strTableName &
                          " Where [Host Name] =? AND [Counter Category]= " & Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >=" & Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <=" & Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If

                End If
                ' The values fill the ? placeholders in order: host name, then VM name when
                ' blnFromVM is set. The distinct instance names are collected into
                ' ExistingInstances.
                GetCounterInstanceFromDB(CollectDB, strInstanceQuery, ExistingInstances, If(blnFromVM, {strHostName, strVMName}, {strHostName}))
                For Each strExistingInstance As String In ExistingInstances
                    ' Registers each instance not already known for this VM and host in
                    ' CounterInstance. A VM instance is tagged with the VM name; a host instance
                    ' is tagged with the host name.
                    If (Not IsInstanceExist(strExistingInstance, strVMName, strHostName)) Then
                        If (blnFromVM) Then
                            CounterInstance.Add(New CounterInstance() With {.InstanceName = strExistingInstance, .VMName = strVMName})
                        Else
                            CounterInstance.Add(New CounterInstance() With {.InstanceName = strExistingInstance, .HostName = strHostName})
                        End If
                    End If
                Next
                ' Each iteration covers the window from startDate to startDate plus one hour.
                For iRow = 1 To NumberOfHour
                    blnIsEntryExists = False
                    ' The short time strings of both window ends form the row label, for example
                    ' "date(08:00-09:00)" with the exact formats depending on culture.
                    sTimeRange = startDate.ToShortTimeString
                    NewDt = startDate.AddHours(1)
                    objProcessingDlg.SetProgress(intHourCounter, iProgress)
                    ' If instances exist, averages are taken per instance. Otherwise, only samples
                    ' whose Instance Name is an empty string are averaged, in the Else branch.
                    If (ExistingInstances.Count > 0) Then
                        For Each strInstanceName As String In ExistingInstances
                            ' Resetting here, per instance, gives each instance its own row within
                            ' the same hour.
                            blnIsEntryExists = False
                            For Each key In Counters.Keys
                                strInsName = key
                                ' Dots are stripped from the name used as the SQL column. For
                                ' example, "Avg. Disk sec/Read" is queried as [Avg Disk sec/Read].
                                If key.Contains(".") Then
                                    key = key.Replace(".", "")
                                End If
                                ' The DataTable column name has backslashes, dots and slashes
                                ' replaced by spaces. The same example becomes the column "Avg
                                ' Disk sec Read", with a double space where ". " was.
                                If (strInsName.Contains(".") Or strInsName.Contains("\") Or strInsName.Contains("/")) Then
                                    strInsName = strInsName.Replace("\", " ")
                                    strInsName = strInsName.Replace(".", " ")
                                    strInsName = strInsName.Replace("/", " ")
                                End If
                                ' The column is created before any data is known, so every counter
                                ' gets a column even if it never returns a value.
                                If (Not dt.Columns.Contains(strInsName)) Then
                                    dt.Columns.Add(strInsName, GetType(Double))
                                End If
                                ' A fresh table per query, so a previous counter's result cannot
                                ' be read again.
                                ds = New DataTable
                                If (IsFromVM) Then
                                    If (ADConnectionManager.BackEndDatabase = 0) Then
                                        ' The @P placeholders are filled by position: host, VM,
                                        ' instance for VMs; host, instance for hosts. The AVG over
                                        ' an empty window yields a single NULL row.
                                        strQuery = "Select AVG([" & key & "]) AS TEST From  " & strTableName &
                                         " Where [Host Name] =@P0" &
                                          " AND [VM Name]= @P1" &
                                         " AND [Instance Name] =@P2" &
                                         " AND [Time Stamped Recorded] >= #" & startDate.ToString("yyyy-MM-dd HH:mm:ss") &
                                       "# AND [Time Stamped Recorded] <= #" & NewDt.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                                        strQuery = "Select AVG([" & key & "]) AS TEST From  " & strTableName &
                                        " Where [Host Name] =@P0" &
                                         " AND [VM Name]= @P1" &
                                        " AND [Instance Name] =@P2" &
                                        " AND [Time Stamped Recorded] >= " & Quotes(startDate.ToString("yyyy-MM-dd HH:mm:ss")) &
                                      " AND [Time Stamped Recorded] <= " & Quotes(NewDt.ToString("yyyy-MM-dd HH:mm:ss")) & ""

                                    End If

                                Else
                                    If (ADConnectionManager.BackEndDatabase = 0) Then
                                        strQuery = "Select AVG([" & key & "]) AS TEST From  " & strTableName &
                                       " Where [Host Name] =@P0" &
                                           " AND [Instance Name] =@P1" &
                                       " AND [Time Stamped Recorded] >= #" & startDate.ToString("yyyy-MM-dd HH:mm:ss") &
                                     "# AND [Time Stamped Recorded] <= #" & NewDt.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                                        strQuery = "Select AVG([" & key & "]) AS TEST From  " & strTableName &
                                        " Where [Host Name] =@P0" &
                                            " AND [Instance Name] =@P1" &
                                        " AND [Time Stamped Recorded] >= " & Quotes(startDate.ToString("yyyy-MM-dd HH:mm:ss")) &
                                     " AND [Time Stamped Recorded] <= " & Quotes(NewDt.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If
                                End If
                                datestr = NewDt.ToShortTimeString
                                ' Passes the member HostName as the third argument, and the
                                ' per-row values (host, optional VM, instance) in the same order
                                ' as the @P placeholders.
                                FillChartDataFromDB(ds, strQuery, HostName, If(IsFromVM, {strHostName, strVMName, strInstanceName}, {strHostName, strInstanceName}))
                                If ds.Rows.Count > 0 Then
                                    Dim dr As DataRow
                                    For Each dr In ds.Rows
                                        ' A NULL average means no samples in this window, so
                                        ' nothing is recorded and no row is added for it.
                                        If (Not IsDBNull(dr(0))) Then
                                            ' iCnt rises only on the first non-null counter of an
                                            ' instance-hour, so it counts instance-hours that have
                                            ' data.
                                            If blnIsEntryExists = False Then
                                                iCnt = iCnt + 1
                                                blnIsEntryExists = True
                                            End If
                                            Dim ValueSummarizeByHourly As Double = CDbl(dr(0))
                                            Dim timeRange As String = startDate.ToShortDateString & "(" & sTimeRange & "-" & datestr & ")"
                                            Valuelist.Add(New KeyValuePair(Of String, Double)(timeRange, ValueSummarizeByHourly))
                                            ' Example: instance A at 08:00 with counters X and Y.
                                            ' For X, iCnt goes to 1 while CounterReference is 0,
                                            ' so a row is added and CounterReference becomes 1.
                                            ' For Y, iCnt stays 1, which is at most 1, so row 0
                                            ' gets Y. For instance B, iCnt goes to 2, so a new row
                                            ' is added.
                                            If iCnt <= CounterReference Then
                                                dt.Rows(CounterReference - 1).Item(strInsName) = ValueSummarizeByHourly
                                            Else
                                                If (IsFromVM) Then
                                                    ' The values follow the identity column order. The
                                                    ' counter value is written separately by column
                                                    ' name.
                                                    dt.Rows.Add(New Object() {strHostName, strVMName, strInstanceName, timeRange})
                                                Else
                                                    dt.Rows.Add(New Object() {strHostName, strInstanceName, timeRange})
                                                End If
                                                dt.Rows(dt.Rows.Count - 1).Item(strInsName) = ValueSummarizeByHourly
                                                CounterReference = CounterReference + 1
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        Next
                    Else
                        ' Without instances, blnIsEntryExists is reset only once per hour, so all
                        ' counters of an hour share a single row with an empty Instance Name.
                        For Each key In Counters.Keys
                            strInsName = key
                            If key.Contains(".") Then
                                key = key.Replace(".", "")
                            End If
                            If (strInsName.Contains(".") Or strInsName.Contains("\") Or strInsName.Contains("/")) Then
                                strInsName = strInsName.Replace("\", " ")
                                strInsName = strInsName.Replace(".", " ")
                                strInsName = strInsName.Replace("/", " ")
                            End If
                            If (Not dt.Columns.Contains(strInsName)) Then
                                dt.Columns.Add(strInsName, GetType(Double))
                            End If

                            ds = New DataTable
                            If (IsFromVM) Then
                                If (ADConnectionManager.BackEndDatabase = 0) Then
                                    ' The empty instance name is embedded literally, so only @P0
                                    ' (and @P1 for VMs) need values.
                                    strQuery = "Select AVG([" & key & "]) AS TEST From  " & strTableName &
                                     " Where [Host Name] =@P0" &
                                      " AND [VM Name]= @P1" &
                                     " AND [Instance Name] =" & Quotes(String.Empty) &
                                     " AND [Time Stamped Recorded] >= #" & startDate.ToString("yyyy-MM-dd HH:mm:ss") &
                                   "# AND [Time Stamped Recorded] <= #" & NewDt.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                                    strQuery = "Select AVG([" & key & "]) AS TEST From  " & strTableName &
                                    " Where [Host Name] =@P0" &
                                     " AND [VM Name]= @P1" &
                                    " AND [Instance Name] =" & Quotes(String.Empty) &
                                    " AND [Time Stamped Recorded] >= " & Quotes(startDate.ToString("yyyy-MM-dd HH:mm:ss")) &
                                  " AND [Time Stamped Recorded] <= " & Quotes(NewDt.ToString("yyyy-MM-dd HH:mm:ss")) & ""

                                End If

                            Else
                                If (ADConnectionManager.BackEndDatabase = 0) Then
                                    strQuery = "Select AVG([" & key & "]) AS TEST From  " & strTableName &
                                    " Where [Host Name] =@P0" &
                                        " AND [Instance Name] =" & Quotes(String.Empty) &
                                    " AND [Time Stamped Recorded] >= #" & startDate.ToString("yyyy-MM-dd HH:mm:ss") &
                                  "# AND [Time Stamped Recorded] <= #" & NewDt.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                                    strQuery = "Select AVG([" & key & "]) AS TEST From  " & strTableName &
                                     " Where [Host Name] =@P0" &
                                         " AND [Instance Name] =" & Quotes(String.Empty) &
                                     " AND [Time Stamped Recorded] >= " & Quotes(startDate.ToString("yyyy-MM-dd HH:mm:ss")) &
                                  " AND [Time Stamped Recorded] <= " & Quotes(NewDt.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                            End If
                            datestr = NewDt.ToShortTimeString
                            ' Only host, plus VM when IsFromVM is set, are supplied, which matches
                            ' the placeholders in this branch.
                            FillChartDataFromDB(ds, strQuery, HostName, If(IsFromVM, {strHostName, strVMName}, {strHostName}))
                            If ds.Rows.Count > 0 Then
                                Dim dr As DataRow
                                For Each dr In ds.Rows
                                    If (Not IsDBNull(dr(0))) Then
                                        If blnIsEntryExists = False Then
                                            iCnt = iCnt + 1
                                            blnIsEntryExists = True
                                        End If
                                        Dim ValueSummarizeByHourly As Double = CDbl(dr(0))
                                        Dim timeRange As String = startDate.ToShortDateString & "(" & sTimeRange & "-" & datestr & ")"
                                        Valuelist.Add(New KeyValuePair(Of String, Double)(timeRange, ValueSummarizeByHourly))
                                        If iCnt <= CounterReference Then
                                            dt.Rows(CounterReference - 1).Item(strInsName) = ValueSummarizeByHourly
                                        Else
                                            If (IsFromVM) Then
                                                dt.Rows.Add(New Object() {strHostName, strVMName, String.Empty, timeRange})
                                            Else
                                                dt.Rows.Add(New Object() {strHostName, String.Empty, timeRange})
                                            End If
                                            dt.Rows(dt.Rows.Count - 1).Item(strInsName) = ValueSummarizeByHourly
                                            CounterReference = CounterReference + 1
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' The next window starts exactly where this one ended. A sample stamped
                    ' exactly on the boundary matches the inclusive bounds of both windows.
                    startDate = NewDt
                    intHourCounter = intHourCounter + 1
                Next
            Next
            ' The table is written only once, after every host and VM has been processed. An
            ' exception anywhere earlier skips this save.
            FillDataTableinDB(dt, PerformanceDB, MainTableName)

        Catch ex As Exception
            ' Errors are logged and swallowed. Execution continues to the Return, so callers get
            ' whatever Valuelist held at the point of failure.
            mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AggregateByHour")
        End Try
        ' Valuelist is a shared member that this method only appends to and never clears; it is
        ' returned typed as Object.
        Return Valuelist
    End Function
#End Region
End Class
