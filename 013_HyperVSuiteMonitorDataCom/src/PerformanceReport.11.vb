' Summarizes stored performance counters into half-hour averages for each host or VM in a list,
' writes the resulting table to the performance database and returns the same averages as
' label/value pairs. For each host entry the method finds which counter instances have data in the
' selected date range and registers new ones in the shared CounterInstance list. It then walks the
' range in 30-minute windows, issuing one AVG query per window, instance and counter. Table names,
' the source database and the date literal syntax follow ADConnectionManager.BackEndDatabase, with
' Access and SQL Server branches built side by side. Progress is reported through
' objProcessingDlg, and results accumulate in the Valuelist member, which is returned even when an
' error is logged.
Imports Hyper_V_Suite_Common.mGlob
Imports System.Management
Imports Microsoft.VisualBasic.DateAndTime

Imports Pelvera.Windows.Application.Office2007Application
Imports Pelvera.Windows.Application

Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports OleDb
Imports System.Management.Automation.Runspaces
Imports Hyper_V_Suite_Common

Partial Public Class PerformanceReport
    Inherits DataCollectionBase



#Region " Private Const Declaration "

#End Region

#Region " Private Variables "

#End Region


    ''' <summary>
    ''' Returns the Valuelist member typed as Object. IsFromVM decides whether the report carries a
    ''' VM Name column and whether the VM name is part of each average's filter. MainTableName is
    ''' the table in PerformanceDB that receives the finished report, and each DHostlst entry
    ''' supplies the host, VM and task names for one pass.
    ''' </summary>
    Private Function AggregateByhalfanHour(ByVal strReport As String, ByVal strCounter As String, ByVal strInstance As String, ByVal IsFromVM As Boolean, ByVal MainTableName As String,
                                              ByVal DHostlst As List(Of PerformanceCollection)) As Object


        Dim strTableName As String = ""
        Dim strAGCounterValue As String = ""
        Dim dtReportCounter As New DataTable
        ' Counts instance-window groups that have produced at least one non-null average. It is
        ' compared with jcnt to decide whether a value opens a new report row or fills the last
        ' one; neither count is reset between windows or hosts, so the two stay in step for the
        ' whole report.
        Dim lngInstanceCount As Integer = 0
        Dim i As Integer
        Dim lstInstance As New List(Of String)

        ' Number of rows added to dtReport so far, starting at 0; wherever it is used as an index,
        ' jcnt - 1 is the last added row.
        Dim jcnt As Integer

        Dim dtinner As DateTime

        ' Start of the current half-hour window; it advances by 30 minutes per window and is reset
        ' to dtStartDate for each host.
        dtinner = dtStartDate
        Dim strEndtime As String = ""
        Dim strStarttime As String = ""
        Dim value As Double
        Dim dtReport As New DataTable


        Dim counter As Boolean = False
        Dim strHostName As String = ""
        Dim strVMName As String = ""
        Dim strTaskName As String = ""
        Dim strhourlydatetime As String = ""
        Dim strdatefromdb As String = ""
        Dim CounterName As String

        ' Any exception stops the remaining hosts and windows and skips saving to the database.
        ' The exception is written to the log, and the values gathered so far are still returned.
        Try
            ' The fixed leading columns are created first, in this order, because rows are later
            ' added positionally: host, optional VM, instance, then the period label; counter
            ' columns follow.
            If dtReport.Columns.Contains("Host Name") = False Then
                dtReport.Columns.Add("Host Name", GetType(String))
            End If

            If IsFromVM = True Then
                If dtReport.Columns.Contains("VM Name") = False Then
                    dtReport.Columns.Add("VM Name", GetType(String))
                End If
            End If

            If dtReport.Columns.Contains("Instance Name") = False Then
                dtReport.Columns.Add("Instance Name", GetType(String))
            End If

            If dtReport.Columns.Contains("Summarize(Every Half Hourly)") = False Then
                dtReport.Columns.Add("Summarize(Every Half Hourly)", GetType(String))
            End If

            ' DateDiff with DateInterval.Hour yields a whole number of hours, and there are two
            ' windows per hour. For example, 08:00 to 10:00 gives 2 hours and 4 windows starting
            ' at 08:00, 08:30, 09:00 and 09:30.
            Dim hours As Integer = CInt(DateDiff(DateInterval.Hour, dtStartDate, dtEndDate))
            Dim TotalRows As Integer = 0
            TotalRows = hours * 2
            For Each item In DHostlst
                Dim SQLCounterInstance As String = ""
                ' Each host restarts at dtStartDate and s restarts the progress count at zero, so
                ' the bar fills once per host.
                dtinner = dtStartDate
                Dim s As Integer = 0
                If IsFromVM = True Then
                    strVMName = item.VMName
                    strHostName = item.HostName
                    strTaskName = item.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Every Half hour of the day summarize report for VM " & Quotes(strVMName) & Space(1) & "in" & Space(1) & Quotes(strHostName) & "...")
                Else
                    strHostName = item.HostName
                    strTaskName = item.TaskName
                    objProcessingDlg.SetReportDescription("Collecting Every Half hour of the day summarize report for Host " & Quotes(strHostName) & Space(1) & "...")
                End If

                ' Access reads the task's own collector database from GetDBName and a table name
                ' derived from strReport alone, while SQL Server uses a table name that also
                ' depends on the task. CollectDB is assigned only in the Access branch, so the SQL
                ' Server path passes on whatever value it already holds.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    strTableName = DbTableName(strReport)
                    CollectDB = Me.GetDBName(strTaskName, "DataCollector", mGlob.CurrentPath("", True))
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    strTableName = SQLTableName(strReport, strTaskName)
                End If

                lstInstance = New List(Of String)

                ' This branch tests the blnFromVM member rather than the IsFromVM argument. The
                ' values passed with the instance lookup are chosen by the same member, so two ?
                ' placeholders meet host and VM, and one meets the host alone. Access date bounds
                ' are wrapped in # signs and SQL Server bounds go through Quotes, both in
                ' yyyy-MM-dd HH:mm:ss form.
                If blnFromVM = True Then
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        SQLCounterInstance = "Select Distinct [Instance Name] " & _
                                                   " From " & strTableName & _
                                                   " Where [Host Name] =?" & _
                                                   " AND [VM Name]= ?" & _
                                                   " AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# " & _
                                                   "AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                        SQLCounterInstance = "Select Distinct [Instance Name] " & _
                                                   " From " & strTableName & _
                                                   " Where [Host Name] =?" & _
                                                   " AND [VM Name]= ?" & _
                                                   " AND [Time Stamped Recorded] >= " & Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " " & _
                                                   "AND [Time Stamped Recorded] <=" & Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                Else
                    ' For hosts the instance list is narrowed by SelectedCounterCategory, which is
                    ' inlined through Quotes rather than passed as a value; VM lookups are not
                    ' filtered by category.
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        SQLCounterInstance = "Select Distinct [Instance Name] " & _
                                                   " From " & strTableName & _
                                                   " Where [Host Name] =?" & _
                                                   " AND [Counter Category]= " & Quotes(SelectedCounterCategory) & _
                                                   " AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# " & _
                                                   "AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                        SQLCounterInstance = "Select Distinct [Instance Name] " & _
                                                     " From " & strTableName & _
                                                     " Where [Host Name] =?" & _
                                                     " AND [Counter Category]= " & Quotes(SelectedCounterCategory) & _
                                                     " AND [Time Stamped Recorded] >= " & Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " " & _
                                                     "AND [Time Stamped Recorded] <= " & Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                    End If
                End If

                ' Fills lstInstance with the distinct instance names for the whole date range. An
                ' empty list sends every window through the no-instance branch below.
                GetCounterInstanceFromDB(CollectDB, SQLCounterInstance, lstInstance, If(blnFromVM, {strHostName, strVMName}, {strHostName}))

                For Each itemI In lstInstance
                    ' Only instances that IsInstanceExist does not already report are added to the
                    ' shared CounterInstance list, so repeated hosts or calls do not add them
                    ' twice. VM entries record the VM name and host entries record the host name.
                    If IsInstanceExist(itemI, strVMName, strHostName) = False Then
                        If blnFromVM Then
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance() With {.InstanceName = itemI, .VMName = strVMName})
                        Else
                            CounterInstance.Add(New Hyper_V_Suite_Common.CounterInstance() With {.InstanceName = itemI, .HostName = strHostName})
                        End If
                    End If
                Next


                objProcessingDlg.SetMaxProgressBarValue(TotalRows)
                ' One iteration per half-hour window, with dtestimestamp as the window end. Both
                ' bounds are inclusive in the queries, so a sample stamped exactly 08:30:00 is
                ' averaged into both the 08:00-08:30 and the 08:30-09:00 windows.
                For i = 1 To hours * 2
                    objProcessingDlg.SetProgress(s, TotalRows)

                    strStarttime = dtinner.ToShortTimeString
                    Dim dtestimestamp = dtinner.AddMinutes(30)
                    counter = False
                    If lstInstance.Count > 0 Then
                        For Each itemI As String In lstInstance

                            ' Reset per instance so that the first non-null counter of each
                            ' instance in this window opens its own row.
                            counter = False
                            ' Each Counters key yields two names. items drops dots and becomes the
                            ' queried column, while CounterName turns backslashes, dots and
                            ' slashes into spaces and becomes the report column; for example, a
                            ' key X.Y/Z is read from [XY/Z] and written to column X Y Z.
                            For Each items In Counters.Keys
                                CounterName = items
                                If items.Contains(".") Then
                                    items = items.Replace(".", "")
                                End If

                                If CounterName.Contains(".") = True Or CounterName.Contains("\") = True Or CounterName.Contains("/") = True Then
                                    CounterName = CounterName.Replace("\", " ")
                                    CounterName = CounterName.Replace(".", " ")
                                    CounterName = CounterName.Replace("/", " ")
                                End If

                                ' Counter columns are created on first use and typed Double, so
                                ' they appear in the order their keys are first reached.
                                If dtReport.Columns.Contains(CounterName) = False Then
                                    dtReport.Columns.Add(CounterName, GetType(Double))
                                End If

                                ' A fresh table per query keeps the previous counter's average
                                ' from being read again.
                                dtReportCounter = New DataTable
                                If IsFromVM Then
                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                        ' Host, VM and instance appear as @P0, @P1 and @P2, whose
                                        ' values come from the array passed to FillChartDataFromDB
                                        ' in that order. The window bounds are inlined, and the
                                        ' averaged column is the dot-free key in brackets.
                                        strAGCounterValue = "Select AVG([" & items & "]) AS TEST " & _
                                            "From  " & strTableName & _
                                            " Where [Host Name] =@P0" & _
                                            " AND [VM Name] =@P1" & _
                                             " AND [Instance Name] = @P2" & _
                                            " AND [Time Stamped Recorded] >= #" & dtinner.ToString("yyyy-MM-dd HH:mm:ss") & "# " & _
                                            "AND [Time Stamped Recorded] <= #" & dtestimestamp.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                        strAGCounterValue = "Select AVG([" & items & "]) AS TEST " & _
                                            "From  " & strTableName & _
                                            " Where [Host Name] =@P0" & _
                                            " AND [VM Name] =@P1" & _
                                             " AND [Instance Name] = @P2" & _
                                            " AND [Time Stamped Recorded] >= " & Quotes(dtinner.ToString("yyyy-MM-dd HH:mm:ss")) & " " & _
                                            "AND [Time Stamped Recorded] <= " & Quotes(dtestimestamp.ToString("yyyy-MM-dd HH:mm:ss")) & ""

                                    End If
                                Else
                                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                        strAGCounterValue = "Select AVG([" & items & "]) AS TEST " & _
                                            "From  " & strTableName & _
                                            " Where [Host Name] =@P0" & _
                                             " AND [Instance Name] = @P1" & _
                                            " AND [Time Stamped Recorded] >= #" & dtinner.ToString("yyyy-MM-dd HH:mm:ss") & "# " & _
                                            "AND [Time Stamped Recorded] <= #" & dtestimestamp.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                        strAGCounterValue = "Select AVG([" & items & "]) AS TEST " & _
                                            "From  " & strTableName & _
                                            " Where [Host Name] =@P0" & _
                                             " AND [Instance Name] = @P1" & _
                                            " AND [Time Stamped Recorded] >= " & Quotes(dtinner.ToString("yyyy-MM-dd HH:mm:ss")) & " " & _
                                            "AND [Time Stamped Recorded] <= " & Quotes(dtestimestamp.ToString("yyyy-MM-dd HH:mm:ss")) & ""

                                    End If
                                End If

                                strEndtime = dtestimestamp.ToShortTimeString
                                ' The value array must follow placeholder order: host, VM and
                                ' instance for VMs, or host and instance for hosts.
                                FillChartDataFromDB(dtReportCounter, strAGCounterValue, HostName, If(IsFromVM, {strHostName, strVMName, itemI}, {strHostName, itemI}))

                                If dtReportCounter.Rows.Count > 0 Then
                                    For Each IItem As DataRow In dtReportCounter.Rows
                                        ' A window without samples makes AVG return NULL, which is
                                        ' skipped here, so that window produces no row and no
                                        ' Valuelist entry.
                                        If IsDBNull(IItem(0)) = False Then
                                            ' Traced from zero: the first non-null average raises
                                            ' lngInstanceCount to 1, which exceeds jcnt 0, so a
                                            ' row is added and jcnt becomes 1. Later counters for
                                            ' the same instance leave lngInstanceCount at 1, pass
                                            ' 1 <= 1 and fill row 0. The next instance raises the
                                            ' count to 2 and opens row 1.
                                            If counter = False Then
                                                lngInstanceCount = lngInstanceCount + 1
                                                counter = True
                                            End If
                                            value = IItem(0)
                                            strhourlydatetime = strStarttime & "-" & strEndtime

                                            ' The label is the window's short date followed by its
                                            ' start and end times, in the current culture's short
                                            ' formats. It serves both as the row's period text and
                                            ' as the Valuelist key, so Valuelist can hold several
                                            ' values under one label.
                                            strdatefromdb = dtinner.ToShortDateString & "(" & strhourlydatetime & ")"
                                            Valuelist.Add(New KeyValuePair(Of String, Double)(strdatefromdb, value))

                                            If lngInstanceCount <= jcnt Then
                                                dtReport.Rows(jcnt - 1)(CounterName) = value
                                            Else
                                                If IsFromVM Then
                                                    dtReport.Rows.Add(strHostName, strVMName, itemI, strdatefromdb)
                                                Else
                                                    dtReport.Rows.Add(strHostName, itemI, strdatefromdb)
                                                End If

                                                jcnt = jcnt + 1
                                                dtReport.Rows(jcnt - 1)(CounterName) = value
                                            End If
                                        End If
                                    Next
                                End If

                            Next
                        Next
                    Else
                        ' With no instances found, each counter is averaged over rows whose
                        ' instance matches the inlined Quotes(String.Empty) literal, and the
                        ' report row gets an empty instance name. Here counter is reset only once
                        ' per window, so all counters of a window share one row.
                        For Each itemI As String In Counters.Keys
                            CounterName = itemI
                            If itemI.Contains(".") Then
                                itemI = itemI.Replace(".", "")
                            End If

                            If CounterName.Contains(".") = True Or CounterName.Contains("\") = True Or CounterName.Contains("/") = True Then
                                CounterName = CounterName.Replace("\", " ")
                                CounterName = CounterName.Replace(".", " ")
                                CounterName = CounterName.Replace("/", " ")
                            End If

                            If dtReport.Columns.Contains(CounterName) = False Then
                                dtReport.Columns.Add(CounterName, GetType(Double))
                            End If
                            dtReportCounter = New DataTable

                            If IsFromVM Then
                                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                    strAGCounterValue = "Select AVG([" & itemI & "]) AS TEST " & _
                                        "From  " & strTableName & _
                                        " Where [Host Name] =@P0" & _
                                        " AND [VM Name] =@P1" & _
                                         " AND [Instance Name] = " & Quotes(String.Empty) & _
                                        " AND [Time Stamped Recorded] >= #" & dtinner.ToString("yyyy-MM-dd HH:mm:ss") & "# " & _
                                        "AND [Time Stamped Recorded] <= #" & dtestimestamp.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                    strAGCounterValue = "Select AVG([" & itemI & "]) AS TEST " & _
                                        "From  " & strTableName & _
                                        " Where [Host Name] =@P0" & _
                                        " AND [VM Name] =@P1" & _
                                         " AND [Instance Name] = " & Quotes(String.Empty) & _
                                        " AND [Time Stamped Recorded] >= " & Quotes(dtinner.ToString("yyyy-MM-dd HH:mm:ss")) & " " & _
                                        "AND [Time Stamped Recorded] <= " & Quotes(dtestimestamp.ToString("yyyy-MM-dd HH:mm:ss")) & ""

                                End If
                            Else
                                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                                    strAGCounterValue = "Select AVG([" & itemI & "]) AS TEST " & _
                                        "From  " & strTableName & _
                                        " Where [Host Name] =@P0" & _
                                         " AND [Instance Name] = " & Quotes(String.Empty) & _
                                        " AND [Time Stamped Recorded] >= #" & dtinner.ToString("yyyy-MM-dd HH:mm:ss") & "# " & _
                                        "AND [Time Stamped Recorded] <= #" & dtestimestamp.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                                    strAGCounterValue = "Select AVG([" & itemI & "]) AS TEST " & _
                                        "From  " & strTableName & _
                                        " Where [Host Name] =@P0" & _
                                         " AND [Instance Name] = " & Quotes(String.Empty) & _
                                        " AND [Time Stamped Recorded] >= " & Quotes(dtinner.ToString("yyyy-MM-dd HH:mm:ss")) & " " & _
                                        "AND [Time Stamped Recorded] <= " & Quotes(dtestimestamp.ToString("yyyy-MM-dd HH:mm:ss")) & ""

                                End If

                            End If

                            strEndtime = dtestimestamp.ToShortTimeString
                            ' Only the host, or the host and VM, are passed, because the instance
                            ' filter is already part of the query text.
                            FillChartDataFromDB(dtReportCounter, strAGCounterValue, HostName, If(IsFromVM, {strHostName, strVMName}, {strHostName}))
                            If dtReportCounter.Rows.Count > 0 Then
                                For Each IItem As DataRow In dtReportCounter.Rows
                                    If IsDBNull(IItem(0)) = False Then
                                        If counter = False Then
                                            lngInstanceCount = lngInstanceCount + 1
                                            counter = True
                                        End If
                                        value = IItem(0)
                                        strhourlydatetime = strStarttime & "-" & strEndtime

                                        strdatefromdb = dtinner.ToShortDateString & "(" & strhourlydatetime & ")"
                                        Valuelist.Add(New KeyValuePair(Of String, Double)(strdatefromdb, value))

                                        If lngInstanceCount <= jcnt Then
                                            dtReport.Rows(jcnt - 1)(CounterName) = value
                                        Else
                                            If IsFromVM Then
                                                dtReport.Rows.Add(strHostName, strVMName, "", strdatefromdb)
                                            Else
                                                dtReport.Rows.Add(strHostName, "", strdatefromdb)
                                            End If

                                            jcnt = jcnt + 1
                                            dtReport.Rows(jcnt - 1)(CounterName) = value
                                        End If
                                    End If

                                Next
                            End If
                        Next

                    End If

                    ' Moving to the window end keeps the windows contiguous; the label times were
                    ' taken before this step.
                    dtinner = dtestimestamp
                    s = s + 1
                Next
            Next

            ' The report for all hosts is written in one call to MainTableName in PerformanceDB,
            ' after every window has been processed.
            FillDataTableinDB(dtReport, PerformanceDB, MainTableName)

        Catch ex As Exception
            ' Logged under MODULE_NAME and this method's name, along with the error number and
            ' message.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AggregateByhalfanHour")
        End Try

        ' Valuelist is a member that is not cleared in this method, so it also carries any pairs
        ' added before this call.
        Return Valuelist
    End Function


End Class
