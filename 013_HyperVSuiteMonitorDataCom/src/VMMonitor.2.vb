' Reads Windows performance counters from a Hyper-V host and appends one timestamped row per
' sampled counter instance into monitor tables, covering host logical-disk storage and per-VM
' memory, processor and network usage. Each monitor method follows the same path: it checks the
' host answers a ping, opens a connection and an empty append-only recordset on either an Access
' store or the alternative backend, loads the counters to sample from the schedule database, fills
' rows, then closes the recordset before the connection. Which counters are read is driven by
' dictionaries keyed by counter name whose values are the category name. If a step throws,
' CloseMonitorStore releases whatever the failing method had opened.
Imports System.Collections.Generic
Imports System.Management
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Threading

Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.Log4Net
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.FileIO

Partial Public Class VMMonitor
    Inherits DataCollectionBase


    ''' <summary>
    ''' To monitor the host storage.
    ''' </summary>
    Private Sub MonitorHostStorage(ByVal strDatabaseName As String, ByVal strHostName As String, ByVal strDomainName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal strScheduleDBName As String)

        ' The connection and recordset are declared outside the Try so the Catch block can still
        ' hand them to CloseMonitorStore when a later step throws.
        Dim objMonDataColl As Object = Nothing

        Dim objLoggerInfo As Object = Nothing
        Try
            Dim rsAvailable As Boolean = False

            Dim lngPingStatus As Long = 0
            ' When the host does not answer, the method returns without opening anything and
            ' without writing a log entry.
            If (Me.IsHostPinging(strHostName, lngPingStatus) = True) Then
                Dim success As Boolean = False

                Dim dicHostStorage As Dictionary(Of String, String)

                Const dataCom As String = "DataCollector"

                ' The backend type decides both how the store is opened and how it must later be
                ' closed, so the same test is repeated at each close step below.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then

                    ' For Access the passed database name is ignored, and the name is looked
                    ' up for this host instead.
                    strDatabaseName = ""
                    'Here we will get the actual DB Name
                    strDatabaseName = Me.GetDBName(strHostName, dataCom, mGlob.CurrentPath("", True))
                    success = mGlob.OpenConnection(objMonDataColl, strDatabaseName)

                    ' The 1=2 filter returns no rows; the recordset is opened only for its column
                    ' layout and so that AddNew can append to it.
                    rsAvailable = mGlob.OpenRecordSet(objLoggerInfo, "select * from tblHostMonitorStorage where 1=2", objMonDataColl, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)

                Else
                    success = mGlob.OpenDBConnectionEx(objMonDataColl, strDatabaseName)

                    ' The table name is built from the monitor prefix, the task name and a fixed
                    ' suffix, so for a task named Daily it ends in Daily_tblHostMonitorStorage
                    ' after the prefix.
                    rsAvailable = mGlob.OpenRecordsetEx(objMonDataColl, objLoggerInfo, "select * from " & Me.GetSQLTablePrefixNameForMonitor(dataCom) & TaskName & "_tblHostMonitorStorage where 1=2")

                End If
                ' Rows are written only when both the connection and the recordset opened; if only
                ' the connection opened it is still closed below.
                If success = True Then
                    If rsAvailable = True Then
                        dicHostStorage = New Dictionary(Of String, String)
                        ' Each entry maps a counter name (key) to its category name (value), which
                        ' is why the value is passed as the first argument when the counter is
                        ' built.
                        GetCountersVariablesFromDB(strScheduleDBName, strDomainName, strHostName, "Host Storage", TaskName, dicHostStorage)

                        'Get the instance names for the logical disks in the host storage
                        Dim pcCompCluster As System.Diagnostics.PerformanceCounterCategory = New System.Diagnostics.PerformanceCounterCategory("LogicalDisk", strHostName)
                        ' Instance names come from the LogicalDisk category on the remote host, so
                        ' one row is written per disk instance the host reports.
                        Dim strInstanceNames() As String = pcCompCluster.GetInstanceNames()
                        Dim arlNWList As New ArrayList
                        Dim intCnt As Integer

                        If strInstanceNames.Length = 0 Then
                            arlNWList.AddRange(pcCompCluster.GetCounters())
                        Else
                            For intCnt = 0 To strInstanceNames.Length - 1
                                Dim pcNetwork_Per As System.Diagnostics.PerformanceCounter = Nothing
                                Dim ValueFloat As Single = 0
                                ' With no counters configured for this host, no rows are added for
                                ' any instance.
                                If dicHostStorage.Count > 0 Then
                                    'To add the monitor data to the storage table.
                                    objLoggerInfo.AddNew()

                                    objLoggerInfo("Domain Name") = strDomainName
                                    objLoggerInfo("Host Name") = strHostName
                                    objLoggerInfo("Instance Name") = strInstanceNames(intCnt).ToString()
                                    For Each key As String In dicHostStorage.Keys
                                        Dim CounterName As String = ""
                                        dicHostStorage.TryGetValue(key, CounterName)
                                        ' Arguments are category, counter, instance and machine,
                                        ' so every configured counter is read for the current disk
                                        ' instance.
                                        pcNetwork_Per = New System.Diagnostics.PerformanceCounter(CounterName, key, strInstanceNames(intCnt), strHostName)
                                        ValueFloat = pcNetwork_Per.NextValue
                                        ' Rate counters return 0 on their first sample, so a zero
                                        ' is treated as unprimed and the counter is sampled once
                                        ' more after 50 ms; a counter whose true value is 0 simply
                                        ' reads 0 twice.
                                        If (ValueFloat = 0) Then
                                            System.Threading.Thread.Sleep(50)
                                            ValueFloat = pcNetwork_Per.NextValue
                                        End If
                                        ' A new counter object is created and disposed for each
                                        ' reading, so nothing is held open between loop passes.
                                        pcNetwork_Per.Dispose()

                                        Dim monCounterValue As Double

                                        monCounterValue = ValueFloat

                                        ' Column names have the dots removed, so a counter named
                                        ' Avg. Disk Queue Length is stored in the column Avg Disk
                                        ' Queue Length.
                                        If key.Contains(".") = True Then
                                            key = key.Replace(".", "")
                                        End If
                                        objLoggerInfo(key) = monCounterValue
                                    Next
                                    ' The timestamp is taken after all counters are read, so it
                                    ' marks the end of that instance's sampling rather than its
                                    ' start.
                                    objLoggerInfo("Time Stamped Recorded") = Date.Now
                                    objLoggerInfo.Update()
                                End If
                            Next
                        End If

                        'If it is sql than close the table of one instance
                        'In case of SQLLITE we have created a seprate table for a vm 
                        'thats why we have written else part of it
                        If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                            mGlob.CloseRecordset(objLoggerInfo, True)
                        Else
                            mGlob.CloseRecordsetEx(objLoggerInfo)
                        End If

                    End If
                    ' Reached whenever the connection opened, including when the recordset failed
                    ' to open.
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        mGlob.CloseConnection(objMonDataColl)
                    Else
                        mGlob.CloseDBConnectionEx(objMonDataColl)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Err.Number is the Visual Basic error number set when the exception was caught.
            mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "MonitorHostStorage", "")
            ' The failing pass may have left the recordset or connection open; both are passed on
            ' for closing regardless of how far the method got.
            CloseMonitorStore(objLoggerInfo, objMonDataColl)
        End Try


    End Sub

    ''' <summary>
    ''' To monitor the available Virtual machines on the server using the performance monitor.
    ''' </summary>
    ''' <remarks>This method collects the memory data for Virtual Machines</remarks>
    Private Sub MonitorVMMemory(ByVal strDatabaseName As String, ByVal strHostName As String, ByVal strDomainName As String, _
                         ByVal strUsername As String, ByVal strPassword As String, ByVal strScheduleDBName As String, _
                         ByVal blnHostResource As Boolean, ByVal lstVMs As List(Of String))
        ' Kept outside the Try so the Catch block can close them.
        Dim objMonDataColl As Object = Nothing
        Dim objMonDataCollVM As Object = Nothing
        Try
            Dim pcQueue As System.Diagnostics.PerformanceCounterCategory
            Dim arrName() As String
            Dim arlNWList As New ArrayList
            Dim result As String
            Dim success As Boolean = False
            Dim blnAvailable As Boolean = False
            Dim lngPingStatus As Long = 0
            Dim strGUID As String = ""
            Dim strGUIDVal As String = ""
            Dim strInstanceCode As String = String.Empty
            Dim strVMCode As String = String.Empty
            Dim strFailoverClusterCode As String = String.Empty
            Dim strVMName As String = String.Empty
            Dim strClusterGUID As String = String.Empty
            Dim intiCount As Integer = 0
            Dim intMonitorStatus As UShort = 0
            Dim strKey As String = ""


            ' An unreachable host skips the whole memory pass silently.
            If (Me.IsHostPinging(strHostName, lngPingStatus) = True) Then

                Const dataCom As String = "DataCollector"

                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then

                    strDatabaseName = ""
                    'Here we will get the actual DB Name
                    strDatabaseName = Me.GetDBName(strHostName, dataCom, mGlob.CurrentPath("", True))

                    success = mGlob.OpenConnection(objMonDataColl, strDatabaseName)

                    ' The empty recordset exists only to append rows to tblVMMonitorMemory.
                    blnAvailable = mGlob.OpenRecordSet(objMonDataCollVM, "select * from tblVMMonitorMemory where 1=2", objMonDataColl, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)

                Else
                    success = mGlob.OpenDBConnectionEx(objMonDataColl, strDatabaseName)

                    ' Same naming scheme as the storage table, ending in the task name followed by
                    ' _tblVMMonitorMemory.
                    blnAvailable = mGlob.OpenRecordsetEx(objMonDataColl, objMonDataCollVM, "select * from " & Me.GetSQLTablePrefixNameForMonitor(dataCom) & TaskName & "_tblVMMonitorMemory where 1=2")
                End If

                Dim VmName As String
                Dim instName As String

                If success = True Then
                    If blnAvailable = True Then
                        'Open all the connections to access the data from the VM Schedule Database
                        Dim dicMemoryUsage As New Dictionary(Of String, String)
                        Dim lstCounterCategory As New List(Of String)
                        Dim blnResult As Boolean = False
                        ' Loads the list of counter categories configured for VM Memory; each is
                        ' queried on the host for every VM below.
                        GetCountersCategoryFromDB(strScheduleDBName, strDomainName, strHostName, "VM Memory", TaskName, lstCounterCategory)

                        'Enumerating through each memory counter category and read counters from the host
                        Dim arrInstanceNames As String() = Nothing
                        Dim pcCategory As System.Diagnostics.PerformanceCounterCategory = Nothing
                        pcCategory = New System.Diagnostics.PerformanceCounterCategory("Hyper-V Dynamic Memory VM", strHostName)
                        arrInstanceNames = pcCategory.GetInstanceNames()
                        ' Each VM in the caller's list is processed independently, with its own
                        ' counter set.
                        For Each VmName In lstVMs
                            dicMemoryUsage = New Dictionary(Of String, String)
                            ' The dictionary is rebuilt per VM so counters configured for one VM
                            ' never leak into another VM's rows.
                            GetCountersVariablesForVMInDB(strScheduleDBName, strDomainName, strHostName, VmName, "VM Memory", TaskName, dicMemoryUsage)
                            blnResult = False
                            Dim pcNetwork_Per As System.Diagnostics.PerformanceCounter = Nothing
                            Dim ValueFloat As Single = 0


                            ' A VM with no configured memory counters produces no rows.
                            If dicMemoryUsage.Count > 0 Then
                                For Each counterCat As String In lstCounterCategory
                                    ' Instance names are read fresh for every category and every
                                    ' VM, so a VM started or stopped mid-pass affects only the
                                    ' categories read after the change.
                                    pcQueue = New System.Diagnostics.PerformanceCounterCategory(counterCat, strHostName)
                                    arrName = pcQueue.GetInstanceNames()
                                    Dim iInstanceIndex As Integer = 0
                                    For iInstanceIndex = 0 To arrName.Length - 1
                                        ' Contains is a substring test, so a VM named web1 also
                                        ' matches an instance named web10; the category must also
                                        ' appear among this VM's configured values or the instance
                                        ' is skipped.
                                        If arrName(iInstanceIndex).Contains(VmName) AndAlso dicMemoryUsage.ContainsValue(counterCat) Then
                                            'Enumerating through all the instances in the guest counters
                                            objMonDataCollVM.AddNew()

                                            objMonDataCollVM("Domain Name") = strDomainName
                                            objMonDataCollVM("Host Name") = strHostName
                                            ' One row is written per matching instance, so a VM
                                            ' matched by several instances in a category gets
                                            ' several rows.
                                            objMonDataCollVM("Instance Name") = arrName(iInstanceIndex).ToString()
                                            objMonDataCollVM("VM Name") = VmName

                                            For Each key As String In dicMemoryUsage.Keys
                                                Dim strCategoryName As String = ""
                                                dicMemoryUsage.TryGetValue(key, strCategoryName)
                                                ' This comparison is case-sensitive, and counters
                                                ' belonging to other categories are left unset in
                                                ' this row, so a row carries values only for its own
                                                ' category.
                                                If String.Equals(counterCat, strCategoryName) Then

                                                    ' Category, counter, instance and host, in that
                                                    ' order, so the reading is for this exact VM
                                                    ' instance.
                                                    pcNetwork_Per = New System.Diagnostics.PerformanceCounter(strCategoryName, key, arrName(iInstanceIndex), strHostName)
                                                    ValueFloat = pcNetwork_Per.NextValue
                                                    ' A first sample of 0 is retried once after 50 ms,
                                                    ' as rate counters need two samples.
                                                    If (ValueFloat = 0) Then
                                                        System.Threading.Thread.Sleep(50)
                                                        ValueFloat = pcNetwork_Per.NextValue
                                                    End If
                                                    pcNetwork_Per.Dispose()

                                                    Dim monCounterValue As Double
                                                    monCounterValue = ValueFloat

                                                    ' Unlike the other monitors, the counter name is
                                                    ' used as the column name without removing dots.
                                                    objMonDataCollVM(key) = monCounterValue
                                                End If
                                            Next
                                            ' Each row is stamped after its counters are read and
                                            ' committed with Update before the next instance is
                                            ' handled.
                                            objMonDataCollVM("Time Stamped Recorded") = Date.Now
                                            objMonDataCollVM.Update()
                                        End If
                                    Next
                                Next
                            End If
                        Next

                        ' Closed once after all VMs, so every row in this pass goes through the
                        ' one recordset.
                        If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                            mGlob.CloseRecordset(objMonDataCollVM, True)
                        Else
                            mGlob.CloseRecordsetEx(objMonDataCollVM)
                        End If
                    End If


                    ' Reached whenever the connection opened, even if the recordset did not.
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        mGlob.CloseConnection(objMonDataColl)
                    Else
                        mGlob.CloseDBConnectionEx(objMonDataColl)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Logs the error then releases the recordset and connection left by the failed pass.
            mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "MonitorVMMemory", "")
            CloseMonitorStore(objMonDataCollVM, objMonDataColl)
        End Try

    End Sub
    ''' <summary>
    ''' To monitor the available Virtual machines on the server using the performance monitor.
    ''' </summary>
    Private Sub MonitorVMProcessor(ByVal strDatabaseName As String, ByVal strHostName As String, ByVal strDomainName As String, _
                                 ByVal strScheduleDBName As String, ByVal blnHostResource As Boolean, ByVal lstVMs As List(Of String))

        'To monitor the Virtual machine Processor usage using the performance monitor

        Dim objMonDataColl As Object = Nothing
        ' Kept outside the Try so the Catch block can close them.
        Dim objMonDataCollVM As Object = Nothing
        Try

            Dim success As Boolean = False
            Dim blnAvailable As Boolean = False
            Dim lngPingStatus As Long = 0
            Dim strGUID As String = ""
            Dim strGUIDVal As String = ""
            Dim intiCount As Integer

            ' An unreachable host skips the processor pass without logging.
            If (Me.IsHostPinging(strHostName, lngPingStatus) = True) Then

                Const dataCom As String = "DataCollector"

                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then

                    strDatabaseName = ""
                    'Here we will get the actual DB Name
                    strDatabaseName = Me.GetDBName(strHostName, dataCom, mGlob.CurrentPath("", True))
                    success = mGlob.OpenConnection(objMonDataColl, strDatabaseName)

                    ' The empty recordset is used only for appending rows to
                    ' tblVMMonitorProcessor.
                    blnAvailable = mGlob.OpenRecordSet(objMonDataCollVM, "select * from tblVMMonitorProcessor where 1=2", objMonDataColl, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)

                Else
                    success = mGlob.OpenDBConnectionEx(objMonDataColl, strDatabaseName)

                    ' The table name ends in the task name followed by _tblVMMonitorProcessor
                    ' after the monitor prefix.
                    blnAvailable = mGlob.OpenRecordsetEx(objMonDataColl, objMonDataCollVM, "select * from " & Me.GetSQLTablePrefixNameForMonitor(dataCom) & TaskName & "_tblVMMonitorProcessor where 1=2")

                End If

                Dim instName As String

                If success = True Then
                    If blnAvailable = True Then
                        'Open all the connections to access the data from the VM Schedule Database
                        Dim dicProcessorUsage As New Dictionary(Of String, String)


                        ' A single counter set for the whole host is loaded here, so every VM gets
                        ' the same processor counters, unlike the memory and network passes which
                        ' load counters per VM.
                        GetCountersVariablesFromDB(strScheduleDBName, strDomainName, strHostName, "VM Processor", TaskName, dicProcessorUsage)
                        Dim pcCompCluster As System.Diagnostics.PerformanceCounterCategory = New System.Diagnostics.PerformanceCounterCategory("Hyper-V Hypervisor Virtual Processor", strHostName)
                        ' Instance names of the virtual processor category are read once and
                        ' reused for every VM in the list.
                        Dim arrInstanceNames() As String = pcCompCluster.GetInstanceNames()
                        Dim arlNWList As ArrayList
                        Dim intCnt As Integer
                        If arrInstanceNames.Length = 0 Then
                            arlNWList = New ArrayList
                            arlNWList.AddRange(pcCompCluster.GetCounters())
                        Else

                            ' For each VM the instance list is scanned in order looking for the
                            ' first name containing the VM name.
                            For Each VM As String In lstVMs
                                For intCnt = 0 To arrInstanceNames.Length - 1
                                    ' This is a substring match, so a VM named web1 can match an
                                    ' instance belonging to web10 if that instance comes first.
                                    If (arrInstanceNames(intCnt).Contains(VM)) Then
                                        'The instance name contains the Virtual Machine Name
                                        Dim pcNetwork_Per As System.Diagnostics.PerformanceCounter = Nothing
                                        Dim ValueFloat As Single = 0

                                        ' With no configured counters the row is skipped, but the
                                        ' scan for this VM still stops at the Exit For below.
                                        If dicProcessorUsage.Count > 0 Then
                                            objMonDataCollVM.AddNew()

                                            objMonDataCollVM("Domain Name") = strDomainName
                                            objMonDataCollVM("Host Name") = strHostName
                                            objMonDataCollVM("Instance Name") = arrInstanceNames(intCnt).ToString()
                                            objMonDataCollVM("VM Name") = VM
                                            For Each key As String In dicProcessorUsage.Keys
                                                Dim strCategoryName As String = ""
                                                dicProcessorUsage.TryGetValue(key, strCategoryName)
                                                ' The value in the dictionary is the category and
                                                ' the key is the counter name.
                                                pcNetwork_Per = New System.Diagnostics.PerformanceCounter(strCategoryName, key, arrInstanceNames(intCnt), strHostName)
                                                ValueFloat = pcNetwork_Per.NextValue
                                                ' A first sample of 0 is retried once after 50 ms,
                                                ' as rate counters need two samples.
                                                If (ValueFloat = 0) Then
                                                    System.Threading.Thread.Sleep(50)
                                                    ValueFloat = pcNetwork_Per.NextValue
                                                End If
                                                pcNetwork_Per.Dispose()

                                                Dim monCounterValue As Double
                                                monCounterValue = ValueFloat
                                                ' Dots are removed to form the column name, matching
                                                ' the storage monitor.
                                                If key.Contains(".") = True Then
                                                    key = key.Replace(".", "")
                                                End If
                                                objMonDataCollVM(key) = monCounterValue
                                            Next
                                            objMonDataCollVM("Time Stamped Recorded") = Date.Now
                                            ' The row is stamped after its counters are read and
                                            ' committed before moving on.
                                            objMonDataCollVM.Update()
                                        End If
                                        ' Only the first matching instance per VM is recorded;
                                        ' later instances that also contain the VM name are not
                                        ' sampled.
                                        Exit For
                                    End If


                                Next
                            Next

                        End If
                        ' The recordset is closed once after all VMs, before the connection.
                        If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                            mGlob.CloseRecordset(objMonDataCollVM, True)
                        Else
                            mGlob.CloseRecordsetEx(objMonDataCollVM)
                        End If
                    End If
                    ' Runs whenever the connection opened, even if the recordset did not.
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        mGlob.CloseConnection(objMonDataColl)
                    Else
                        mGlob.CloseDBConnectionEx(objMonDataColl)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Logs the error then closes the recordset and connection of the failed pass.
            mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "MonitorVMProcessor", "")
            CloseMonitorStore(objMonDataCollVM, objMonDataColl)
        End Try
    End Sub

    ''' <summary>
    ''' To monitor the available Virtual machines on the server using the performance monitor.
    ''' </summary>
    Private Sub MonitorVMNetwork(ByVal strDatabaseName As String, ByVal strHostName As String, ByVal strDomainName As String, ByVal strScheduleDBName As String, ByVal blnHostResource As Boolean, ByVal lstVMs As List(Of String))
        Dim objMonDataColl As Object = Nothing
        ' Kept outside the Try so the Catch block can close them.
        Dim objMonDataCollVM As Object = Nothing
        'Monitoring the Virtual Machine properties using the performance counters
        Try

            Dim pcQueue As System.Diagnostics.PerformanceCounterCategory
            Dim arrName() As String
            Dim arlNWList As New ArrayList
            Dim intiCount As Integer = 0
            Dim intICnt As Integer
            Dim result As String
            Dim success As Boolean = False
            Dim blnAvailable As Boolean = False
            Dim lngPingStatus As Long = 0
            Dim strGUID As String = ""
            Dim strGUIDVal As String = ""

            ' Unlike the other monitors, a failed ping is only logged; the method still opens the
            ' store and tries to read counters, and any resulting failure lands in the Catch
            ' block.
            If (Me.IsHostPinging(strHostName, lngPingStatus) = True) Then
            Else
                mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, CType(lngPingStatus, String) & "unable to ping the host", MODULE_NAME, "MonitorVMNetwork", "")
            End If

            Const dataCom As String = "DataCollector"

            ' Access stores look up their database name per host, discarding the one passed in.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then

                ' For Access the passed database name is ignored, and the name is looked up
                ' for this host instead.
                strDatabaseName = ""
                'Here we will get the actual DB Name
                strDatabaseName = Me.GetDBName(strHostName, dataCom, mGlob.CurrentPath("", True))

                success = mGlob.OpenConnection(objMonDataColl, strDatabaseName)

                ' The empty recordset is used only for appending rows to tblVMMonitorNetwork.
                blnAvailable = mGlob.OpenRecordSet(objMonDataCollVM, "select * from tblVMMonitorNetwork where 1=2", objMonDataColl, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)

            Else
                success = mGlob.OpenDBConnectionEx(objMonDataColl, strDatabaseName)

                ' The table name ends in the task name followed by _tblVMMonitorNetwork after the
                ' monitor prefix.
                blnAvailable = mGlob.OpenRecordsetEx(objMonDataColl, objMonDataCollVM, "select * from " & Me.GetSQLTablePrefixNameForMonitor(dataCom) & TaskName & "_tblVMMonitorNetwork where 1=2")
            End If

            If success = True Then
                If blnAvailable = True Then

                    Dim lstCounterCategory As New List(Of String)
                    Dim dicNetworkCategory As New Dictionary(Of String, String)
                    ' Loads the network counter categories configured for this host; each is
                    ' queried for every VM below.
                    GetCountersCategoryFromDB(strScheduleDBName, strDomainName, strHostName, "VM Network", TaskName, lstCounterCategory)
                    For Each VmName As String In lstVMs
                        dicNetworkCategory = New Dictionary(Of String, String)
                        ' The counter set is rebuilt per VM, so only counters configured for this
                        ' VM are read into its rows.
                        GetCountersVariablesForVMInDB(strScheduleDBName, strDomainName, strHostName, VmName, "VM Network", TaskName, dicNetworkCategory)
                        Dim pcNetwork_Per As System.Diagnostics.PerformanceCounter = Nothing
                        Dim ValueFloat As Single = 0

                        ' A VM with no configured network counters produces no rows.
                        If dicNetworkCategory.Count > 0 Then
                            For Each counterCat As String In lstCounterCategory
                                pcQueue = New System.Diagnostics.PerformanceCounterCategory(counterCat, strHostName)
                                arrName = pcQueue.GetInstanceNames()
                                For intICnt = 0 To arrName.Length - 1
                                    ' A substring match of the VM name against each instance,
                                    ' gated by a case-sensitive check that the category is one of
                                    ' this VM's configured values.
                                    If arrName(intICnt).Contains(VmName) AndAlso dicNetworkCategory.ContainsValue(counterCat) Then
                                        objMonDataCollVM.AddNew()
                                        objMonDataCollVM("Domain Name") = strDomainName
                                        objMonDataCollVM("Host Name") = strHostName
                                        objMonDataCollVM("Instance Name") = arrName(intICnt).ToString()
                                        objMonDataCollVM("VM Name") = VmName
                                        'For every instance there will be an entry in the table.
                                        For Each key As String In dicNetworkCategory.Keys
                                            Dim strCategoryName As String = ""
                                            dicNetworkCategory.TryGetValue(key, strCategoryName)
                                            ' This comparison ignores case, so a category
                                            ' configured with different casing still has its
                                            ' counters read, provided it passed the check above.
                                            If String.Equals(strCategoryName, counterCat, StringComparison.InvariantCultureIgnoreCase) Then
                                                pcNetwork_Per = New System.Diagnostics.PerformanceCounter(strCategoryName, key, arrName(intICnt), strHostName)
                                                ValueFloat = pcNetwork_Per.NextValue
                                                If (ValueFloat = 0) Then
                                                    System.Threading.Thread.Sleep(50)
                                                    ValueFloat = pcNetwork_Per.NextValue
                                                End If
                                                pcNetwork_Per.Dispose()

                                                Dim monCounterValue As Double
                                                monCounterValue = ValueFloat
                                                ' Dots are removed to form the column name, so a
                                                ' counter name containing a dot is stored under the
                                                ' name without it.
                                                If key.Contains(".") = True Then
                                                    key = key.Replace(".", "")
                                                End If
                                                objMonDataCollVM(key) = monCounterValue

                                            End If
                                        Next
                                        ' One row per matching instance, stamped after its
                                        ' counters are read and committed with Update.
                                        objMonDataCollVM("Time Stamped Recorded") = Date.Now
                                        objMonDataCollVM.Update()
                                    End If
                                Next
                            Next
                        End If
                    Next

                    'If it is sql than close the table of one instance
                    'In case of SQLLITE we have created a seprate table for a vm 
                    'thats why we have written else part of it
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        ' The recordset is closed once after all VMs and before the connection.
                        mGlob.CloseRecordset(objMonDataCollVM, True)
                    Else
                        mGlob.CloseRecordsetEx(objMonDataCollVM)
                    End If
                End If
                ' Runs whenever the connection opened, even if the recordset failed.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    mGlob.CloseConnection(objMonDataColl)
                Else
                    mGlob.CloseDBConnectionEx(objMonDataColl)
                End If

            End If
        Catch ex As Exception
            ' Logs the error then closes the recordset and connection of the failed pass.
            mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "MonitorVMNetwork", "")
            CloseMonitorStore(objMonDataCollVM, objMonDataColl)
        End Try

    End Sub

    ''' <summary>
    ''' Closes the recordset and connection of a monitor pass that ended with an exception.
    ''' </summary>
    Private Sub CloseMonitorStore(ByRef objRecordset As Object, ByRef objConnection As Object)
        ' Uses the same backend test as the monitors so each object is closed with the helper that
        ' matches how it was opened; the recordset is always closed before its connection.
        If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
            mGlob.CloseRecordset(objRecordset, True)
            mGlob.CloseConnection(objConnection)
        Else
            mGlob.CloseRecordsetEx(objRecordset)
            mGlob.CloseDBConnectionEx(objConnection)
        End If
    End Sub

End Class
