' Gathers live performance data for the LiveReport user control. CollectVMSummary reads the VM
' summary table from an Access or SQL Server back end for a window that ends now. It appends one
' GenReport to TempReportItem for each non-null counter value it finds. GetHostStats and
' GetVMStats copy matching samples from shared per-category host and VM stats queues into a chart
' collection, then remove one sample from the source queue. InitalizeHost pre-fills a host queue
' with zero-valued samples spaced one interval apart, and every method logs any exception instead
' of rethrowing it.
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports Pelvera.Hyper_V.Controls
Imports System.Xml.Serialization
Imports Pelvera.Hyper_V.UI.REs
Imports System.Management
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Pelvera.Hyper_V.Reporter.Analyzer
Imports Hyper_V_Suite_Common

Partial Public Class LiveReport
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Number of time steps InitalizeHost walks through; one of them lands on the start time and is
    ''' skipped, so one fewer placeholder is created.
    ''' </summary>
    Private queuSize As Integer
    ''' <summary>
    ''' Together with recTimeUnit, this sets the length of the look-back window CollectVMSummary
    ''' queries; only "Seconds", "Minutes" and "Hours" are recognised as units.
    ''' </summary>
    Private recTimeInterval As Integer
    Private recTimeUnit As String

    ''' <summary>
    ''' Accumulates the GenReport rows built by CollectVMSummary; each call appends and nothing here
    ''' clears it, so repeated calls for the same VM and window add the same rows again.
    ''' </summary>
    Public Property TempReportItem() As New List(Of GenReport)



    ''' <summary>
    ''' Runs two queries over the same window: first the hard disk names recorded for this host and
    ''' VM, through LiveBackEndInstanceNames, then the counter columns named by CounterList's keys.
    ''' CounterMachine picks the Access connection, while the SQL Server connection comes from the
    ''' configured database name.
    ''' </summary>
    Private Sub CollectVMSummary(CounterMachine As String, VMname As String, CounterList As Dictionary(Of String, String), Host As String, ByVal isHyperV As Boolean)
        Dim TStamp As Boolean = False, FromDate As DateTime
        Dim From As String = ""
        Dim selectfield As String = ""
        Dim oOLEDBConnection As OleDbConnection = Nothing
        Dim oOLEDBDataAdapter As OleDbDataAdapter = Nothing
        Dim dtCounter As DataTable = Nothing
        Dim tblPrefix As String = ""
        Dim sqlda As SqlDataAdapter = Nothing
        Dim sqlconn As SqlConnection = Nothing
        Dim HardDisk As New List(Of String)
        Dim SQLQUeryString As String
        Try
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.SQL Then
                ' Only the SQL Server back end uses per-task table names: the resource prefix,
                ' then TaskName with any ] doubled so it stays inside the bracketed identifier,
                ' then an underscore. With Access the prefix stays empty.
                tblPrefix = mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & TaskName.Replace("]", "]]") & "_"
            End If

            ' One captured "now" bounds both queries, so the disk-name lookup and the counter read
            ' cover the same window. Example: unit "Minutes", interval 15, now 10:30:00 gives
            ' FromDate 10:15:00. For any other unit FromDate keeps its default, the earliest
            ' DateTime.
            Dim dtnow As DateTime = DateTime.Now
            If recTimeUnit = "Seconds" Then
                FromDate = dtnow.AddSeconds(-recTimeInterval)
            ElseIf recTimeUnit = "Minutes" Then
                FromDate = dtnow.AddMinutes(-recTimeInterval)
            ElseIf recTimeUnit = "Hours" Then
                FromDate = dtnow.AddHours(-recTimeInterval)
            End If
            SQLQUeryString = ""
            ' Access delimits date literals with #...#, while SQL Server receives them as quoted
            ' yyyy-MM-dd HH:mm:ss strings; both bounds are inclusive.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then

                SQLQUeryString = "Select [Hard Disk Name] From [" & tblPrefix & "tblVMSummaryMonitor] WHERE [Host Name] =" & Quotes(Host) & "AND [VM Name] =" & Quotes(VMname) & "AND [Time Stamped Recorded] >= #" & FromDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtnow.ToString("yyyy-MM-dd HH:mm:ss") & "#"
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.SQL Then

                ' SQL Server table names also get the GetSQLTablesName prefix in front of the task
                ' prefix.
                SQLQUeryString = "Select [Hard Disk Name] From [" & ADConnectionManager.GetSQLTablesName() & tblPrefix & "tblVMSummaryMonitor] WHERE [Host Name] =" & Quotes(Host) & "AND [VM Name] =" & Quotes(VMname) & "AND [Time Stamped Recorded] >= " & Quotes(FromDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(dtnow.ToString("yyyy-MM-dd HH:mm:ss")) & ""

            End If

            ' HardDisk is handed over so the call can fill it with instance names; its count
            ' afterwards decides whether the SELECT includes the disk column and whether rows are
            ' grouped by disk below.
            LiveBackEndInstanceNames(CounterMachine, "tblVMSummaryMonitor", HardDisk, SQLQUeryString)

            ' The disk name column is selected only when disk names exist, because only the
            ' per-disk branch filters on it.
            If HardDisk.Count > 0 Then
                selectfield = "[Hard Disk Name],[Time Stamped Recorded],"
            Else
                selectfield = "[Time Stamped Recorded],"
            End If

            ' Column names are the counter keys with every dot removed and any ] doubled. Example:
            ' keys "Memory.Used" and "CPU" with disks present give [Hard Disk Name],[Time Stamped
            ' Recorded],[MemoryUsed],[CPU] once the trailing comma is trimmed.
            For Each item As String In CounterList.Keys
                If item.Contains(".") Then
                    item = item.Replace(".", "")
                End If
                selectfield = selectfield & "[" & item.Replace("]", "]]") & "]" & ","
            Next
            selectfield = selectfield.TrimEnd(",")

            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                ' TStamp records whether the connection opened; when it is False nothing is read
                ' and no GenReport is added.
                TStamp = mGlob.OpenOLEDBConnection(oOLEDBConnection, CounterMachine)
                ' Same host, VM and time filter as the disk-name query, so both read the same rows
                ' of the summary table.
                From = "SELECT " & selectfield & "From [" & tblPrefix & "tblVMSummaryMonitor] WHERE [Host Name] =" & Quotes(Host) & "AND [VM Name] =" & Quotes(VMname) & "AND [Time Stamped Recorded] >= #" & FromDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtnow.ToString("yyyy-MM-dd HH:mm:ss") & "#"
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.SQL Then
                TStamp = Hyper_V_Suite_Common.mGlob.OpenSQLConnection(sqlconn, ADConnectionManager.GetSQLDBName())
                From = "SELECT " & selectfield & "From [" & ADConnectionManager.GetSQLTablesName() & tblPrefix & "tblVMSummaryMonitor] WHERE [Host Name] =" & Quotes(Host) & "AND [VM Name] =" & Quotes(VMname) & "AND [Time Stamped Recorded] >= " & Quotes(FromDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & Quotes(dtnow.ToString("yyyy-MM-dd HH:mm:ss")) & ""
            End If

            If TStamp Then
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                    oOLEDBDataAdapter = New OleDbDataAdapter(From, oOLEDBConnection)
                    dtCounter = New DataTable()
                    oOLEDBDataAdapter.Fill(dtCounter)

                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.SQL Then
                    sqlda = New SqlDataAdapter(From, sqlconn)
                    dtCounter = New DataTable()
                    sqlda.Fill(dtCounter)
                End If
                Dim rowList As New List(Of String)
                Dim tempHardRows As DataRow() = Nothing

                ' An empty result adds nothing to TempReportItem.
                If dtCounter.Rows.Count > 0 Then
                    If HardDisk.Count > 0 Then

                        ' Rows are filtered per disk name with DataTable.Select, so a row whose
                        ' disk is not in HardDisk is never reported. Every counter is read from
                        ' every row of each disk: 2 disks with 3 rows each and 2 non-null counters
                        ' add 12 GenReport items.
                        For Each harddiskname As String In HardDisk
                            tempHardRows = dtCounter.Select("[Hard Disk Name] =" & Quotes(harddiskname))
                            If tempHardRows.Length > 0 Then
                                For Each hardRow As DataRow In tempHardRows

                                    Dim curTimeStamp As DateTime = hardRow("Time Stamped Recorded")

                                    For Each counter As String In CounterList.Keys
                                        Dim realCounterName As String = counter
                                        ' The dot-stripped name is the column name that was
                                        ' selected, so the cell lookup must use it rather than the
                                        ' raw key.
                                        If counter.Contains(".") Then
                                            realCounterName = counter.Replace(".", "")
                                        End If
                                        ' Null cells are skipped. A non-null value is converted to
                                        ' Double; a value that cannot convert throws, ends the
                                        ' whole read in the Catch below and leaves earlier items
                                        ' in TempReportItem.
                                        If Not IsDBNull(hardRow(realCounterName)) Then
                                            Dim countervalue As Double = hardRow(realCounterName)
                                            Dim liveRep As New GenReport
                                            liveRep.Counter = "VM Summary"
                                            liveRep.VMName = VMname
                                            ' Only the two disk size counters carry the disk name
                                            ' as instance. Every other counter read from a disk
                                            ' row gets an empty instance, so it appears once per
                                            ' disk row.
                                            If realCounterName.Contains("Maximum Disk Size (GB)") Or realCounterName.Contains("Current Disk Size (GB)") Then
                                                liveRep.InstanceName = harddiskname
                                            Else
                                                liveRep.InstanceName = ""
                                            End If
                                            liveRep.CounterName = realCounterName
                                            liveRep.TimeStamp = curTimeStamp
                                            liveRep.CounterValue = countervalue
                                            TempReportItem.Add(liveRep)
                                        End If
                                    Next
                                Next
                            End If
                        Next
                    Else
                        If dtCounter.Rows.Count > 0 Then
                            ' Without disk names every row is reported with an empty instance
                            ' name: one GenReport per row and non-null counter.
                            For Each dRow As DataRow In dtCounter.Rows
                                Dim curTimeStamp As DateTime = dRow("Time Stamped Recorded")

                                For Each counter As String In CounterList.Keys
                                    Dim realCounterName As String = counter
                                    If counter.Contains(".") Then
                                        realCounterName = counter.Replace(".", "")
                                    End If

                                    Dim counternam As String = counter
                                    If counter.Contains("\") Or counter.Contains(".") Or counter.Contains("/") Then
                                        counternam = counternam.Replace("\", " ")
                                        counternam = counternam.Replace(".", " ")
                                        counternam = counternam.Replace("/", " ")
                                    End If

                                    If Not IsDBNull(dRow(realCounterName)) Then
                                        Dim countervalue As Double = dRow(realCounterName)
                                        Dim liveRep As New GenReport
                                        liveRep.Counter = "VM Summary"
                                        liveRep.VMName = VMname
                                        liveRep.InstanceName = String.Empty

                                        liveRep.CounterName = realCounterName
                                        liveRep.TimeStamp = curTimeStamp
                                        liveRep.CounterValue = countervalue
                                        TempReportItem.Add(liveRep)
                                    End If
                                Next
                            Next
                        End If
                    End If
                End If

                ' The connection is closed here after reading, or in Catch when reading fails. The
                ' adapters and the table are disposed in Finally on every path.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then

                    oOLEDBDataAdapter = Nothing
                    mGlob.CloseOLEDBConnection(oOLEDBConnection)

                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.SQL Then

                    sqlda = Nothing

                    Hyper_V_Suite_Common.mGlob.CloseSQLConnection(sqlconn, True)

                End If
            End If


        Catch ex As Exception
            ' A connection opened by this call is closed here when any step fails; TempReportItem
            ' keeps whatever was added before the failure.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "CollectVMSummary")
            If Not oOLEDBConnection Is Nothing Then
                mGlob.CloseOLEDBConnection(oOLEDBConnection)
            End If
            If Not sqlconn Is Nothing Then
                Hyper_V_Suite_Common.mGlob.CloseSQLConnection(sqlconn, True)
            End If
        Finally
            If Not oOLEDBDataAdapter Is Nothing Then
                oOLEDBDataAdapter.Dispose()
                oOLEDBDataAdapter = Nothing
            End If
            If Not dtCounter Is Nothing Then
                dtCounter.Dispose()
                dtCounter = Nothing
            End If
            If Not sqlda Is Nothing Then
                sqlda.Dispose()
                sqlda = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Copies every sample for this host, counter and instance from the shared host stats queue
    ''' chosen by recordCounter into collection. It then removes from that shared queue the sample
    ''' at position 0 of collection.queue. An unrecognised recordCounter leaves both untouched.
    ''' </summary>
    Private Sub GetHostStats(countermachine As String, recordCounter As String, counterName As String, instanceName As String, ByRef collection As ChartCollection(Of CollectorSample))
        Dim res As Object = Nothing
        Try
            Select Case recordCounter
                Case "Host Memory"
                    ' The query is late-bound through Object and runs as the For Each enumerates
                    ' it, so it sees the shared queue as it is at that moment.
                    res = From s In HMemoryStats.queue Where s.HostName = countermachine AndAlso s.Counter = counterName AndAlso s.InstanceName = instanceName Select s
                    For Each r In res
                        collection.Add(r)

                    Next
                    ' Runs after the copy loop, so the sample at index 0 of collection.queue may
                    ' be one that was already there before this call.
                    HMemoryStats.RemoveItem(collection.queue(0))
                Case "Host Processor"
                    res = From s In HProcessorStats.queue Where s.HostName = countermachine AndAlso s.Counter = counterName AndAlso s.InstanceName = instanceName Select s
                    For Each r In res
                        collection.Add(r)
                    Next
                    HProcessorStats.RemoveItem(collection.queue(0))
                Case "Host Network"
                    res = From s In HNetworkStats.queue Where s.HostName = countermachine AndAlso s.Counter = counterName AndAlso s.InstanceName = instanceName Select s
                    For Each r In res
                        collection.Add(r)
                    Next
                    HNetworkStats.RemoveItem(collection.queue(0))
                Case "Host Storage"
                    res = From s In HStorageStats.queue Where s.HostName = countermachine AndAlso s.Counter = counterName AndAlso s.InstanceName = instanceName Select s
                    For Each r In res
                        collection.Add(r)
                    Next
                    HStorageStats.RemoveItem(collection.queue(0))

            End Select

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "GetHostStats")
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as GetHostStats, applied to the VM stats queues. Samples are matched on host,
    ''' counter and VMName, with the Host argument compared to VMName; instance names are not
    ''' filtered.
    ''' </summary>
    Private Sub GetVMStats(CounterMachine As String, recordCounter As String, counterName As String, Host As String, ByRef collection As ChartCollection(Of CollectorSample))
        Dim res As Object = Nothing
        Try
            Select Case recordCounter
                Case "VM Memory"
                    ' Each VM category reads and prunes its own shared queue, so a recordCounter
                    ' outside these four cases changes nothing.
                    res = From s In VMMemoryStats.queue Where s.HostName = CounterMachine AndAlso s.VMName = Host AndAlso s.Counter = counterName Select s
                    For Each r In res
                        collection.Add(r)
                    Next
                    VMMemoryStats.RemoveItem(collection.queue(0))
                Case "VM Processor"
                    res = From s In VMProcessorStats.queue Where s.HostName = CounterMachine AndAlso s.VMName = Host AndAlso s.Counter = counterName Select s
                    For Each r In res
                        collection.Add(r)
                    Next
                    VMProcessorStats.RemoveItem(collection.queue(0))
                Case "VM Network"
                    res = From s In VMNetworkStats.queue Where s.HostName = CounterMachine AndAlso s.VMName = Host AndAlso s.Counter = counterName Select s
                    For Each r In res
                        collection.Add(r)
                    Next
                    VMNetworkStats.RemoveItem(collection.queue(0))
                Case "VM Storage"
                    res = From s In VMStorageStats.queue Where s.HostName = CounterMachine AndAlso s.VMName = Host AndAlso s.Counter = counterName Select s
                    For Each r In res
                        collection.Add(r)
                    Next
                    VMStorageStats.RemoveItem(collection.queue(0))
            End Select

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "GetVMStats")
        End Try
    End Sub

    ''' <summary>
    ''' Back-fills the host queue chosen by recordCounter with zero ByteCount samples, one per time
    ''' step before recStartTime, so the queue starts with a full span. Uses TimeUnit and
    ''' TimeInterval, not the recTime fields that CollectVMSummary reads.
    ''' </summary>
    Private Sub InitalizeHost(countermachine As String, recordCounter As String, counterName As String, instanceName As String, recStartTime As DateTime)
        Dim curTime As DateTime
        Try

            ' Starts queuSize intervals back, so the loop, which steps forward before adding, ends
            ' exactly on recStartTime. Only "Minutes" and "Hours" are handled; for any other unit
            ' curTime stays at its default and never advances.
            If TimeUnit = "Minutes" Then
                curTime = recStartTime.AddMinutes(-queuSize * TimeInterval)
            ElseIf TimeUnit = "Hours" Then
                curTime = recStartTime.AddHours(-queuSize * TimeInterval)
            End If


            Select Case recordCounter
                Case "Host Memory"
                    ' Example: queuSize 5, interval 10 minutes, start 12:00 gives curTime 11:10,
                    ' then samples at 11:20, 11:30, 11:40 and 11:50. The fifth step reaches 12:00
                    ' and is skipped, leaving that slot for the real sample, so queuSize - 1
                    ' placeholders are added.
                    For i = 0 To queuSize - 1
                        If TimeUnit = "Minutes" Then
                            curTime = curTime.AddMinutes(TimeInterval)
                        ElseIf TimeUnit = "Hours" Then
                            curTime = curTime.AddHours(TimeInterval)
                        End If

                        ' The skip uses exact equality, so it only fires when stepping lands
                        ' precisely on recStartTime.
                        If recStartTime = curTime Then
                            Continue For
                        End If
                        ' Each placeholder has ByteCount 0 and the same host, counter and instance
                        ' as the real samples, so GetHostStats later selects it together with
                        ' them.
                        Dim sam As New CollectorSample With {.Timestamp = curTime, .ByteCount = 0, .HostName = countermachine, .Counter = counterName, .InstanceName = instanceName}
                        HMemoryStats.AddItem(sam)

                    Next
                Case "Host Processor"
                    For i = 0 To queuSize - 1
                        If TimeUnit = "Minutes" Then
                            curTime = curTime.AddMinutes(TimeInterval)
                        ElseIf TimeUnit = "Hours" Then
                            curTime = curTime.AddHours(TimeInterval)
                        End If
                        If recStartTime = curTime Then
                            Continue For
                        End If
                        Dim sam As New CollectorSample With {.Timestamp = curTime, .ByteCount = 0, .HostName = countermachine, .Counter = counterName, .InstanceName = instanceName}
                        HProcessorStats.AddItem(sam)

                    Next
                Case "Host Network"
                    For i = 0 To queuSize - 1
                        If TimeUnit = "Minutes" Then
                            curTime = curTime.AddMinutes(TimeInterval)
                        ElseIf TimeUnit = "Hours" Then
                            curTime = curTime.AddHours(TimeInterval)
                        End If
                        If recStartTime = curTime Then
                            Continue For
                        End If
                        Dim sam As New CollectorSample With {.Timestamp = curTime, .ByteCount = 0, .HostName = countermachine, .Counter = counterName, .InstanceName = instanceName}
                        HNetworkStats.AddItem(sam)

                    Next
                Case "Host Storage"
                    For i = 0 To queuSize - 1
                        If TimeUnit = "Minutes" Then
                            curTime = curTime.AddMinutes(TimeInterval)
                        ElseIf TimeUnit = "Hours" Then
                            curTime = curTime.AddHours(TimeInterval)
                        End If
                        If recStartTime = curTime Then
                            Continue For
                        End If
                        Dim sam As New CollectorSample With {.Timestamp = curTime, .ByteCount = 0, .HostName = countermachine, .Counter = counterName, .InstanceName = instanceName}
                        HStorageStats.AddItem(sam)

                    Next
            End Select


        Catch ex As Exception
            ' An out-of-range date from the backward shift, or a failure while adding, is logged
            ' here; the queue keeps any samples added before it.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "InitalizeHost")
        End Try
    End Sub

End Class
