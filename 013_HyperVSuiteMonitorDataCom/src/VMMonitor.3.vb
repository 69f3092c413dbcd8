Imports System.Security.Permissions
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common
Imports System.Management
Imports System.Management.Automation
Imports System.Net.NetworkInformation
Imports Hyper_V_Suite_Monitor_DataCom.mFunctions

Partial Public Class VMMonitor
    Inherits DataCollectionBase
    Private Const MODULE_NAME As String = "DataCollection-MonitorInfo"

#Region "MonitorVMStorage"

    ''' <summary>
    ''' Collects utilization metrics related to VM Storage folder in the base schema with the 
    ''' counters available in physical disk folder
    ''' </summary>
    ''' <param name="strDatabaseName">Variable to store the database name</param>
    ''' <param name="strHostName">Variable to store the host name</param>
    ''' <param name="strDomainName">Variable to store the domain name</param>
    ''' <param name="strUserName">Variable to store the user name</param>
    ''' <param name="strPassword">Variable to store the password</param>
    ''' <param name="strScheduleDBName"></param>
    ''' <param name="blnHostResource">Boolean variable to report whether it is a vm data collection or 
    ''' Hyper-V data collection</param>
    ''' <param name="lstVMs">List of objects</param>
    ''' <remarks></remarks>
    Private Sub MonitorVMStorage(ByVal strDatabaseName As String, ByVal strHostName As String, ByVal strDomainName As String,
                                ByVal strUserName As String, ByVal strPassword As String, ByVal strScheduleDBName As String,
                                ByVal blnHostResource As Boolean, ByVal lstVMs As List(Of String))

        Dim objProcessorPerfCategory As System.Diagnostics.PerformanceCounterCategory
        Dim arrInstanceNames As String()
        Dim connectionOpen As Boolean
        Dim objCounterVariables As ArrayList = New ArrayList
        Dim counterIndex As Integer
        Dim objDB_Connection As Object = Nothing
        Dim objDB_RecordSet As Object = Nothing
        connectionOpen = False
        Dim IsOpen As Boolean
        Dim replyStatus As Long
        Dim recordsetExist As Boolean = False
        Dim strDBName As String = ""
        Dim strWMIString As String = ""
        Dim dictStorageCounter As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim lstPerfCategory As List(Of String) = Nothing
        Try
            replyStatus = 0
            ' When the host does not answer, nothing is opened and nothing is collected.
            ' replyStatus carries the IPStatus value into the log.
            If Not IsHostPinging(strHostName, replyStatus) Then
                WriteToLogFile(ErrorLogFilePath, Err.Number, replyStatus & "unable to ping the host", MODULE_NAME, "MonitorVMStorage", "")
                Exit Sub
            End If
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                ' On Access the passed database name is replaced by the .lst path built from
                ' the current path and TaskName.
                strDatabaseName = ""
                strDatabaseName = GetDBName(strHostName, "DataCollector", CurrentPath("", True))
                IsOpen = OpenConnection(objDB_Connection, strDatabaseName)
                ' "where 1=2" returns no rows. The recordset is opened only for its columns, so
                ' new rows can be added to it.
                recordsetExist = OpenRecordSet(objDB_RecordSet, "select * from tblVMMonitorStorage where 1=2", objDB_Connection,
                                               mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                IsOpen = OpenDBConnectionEx(objDB_Connection, strDatabaseName)
                ' Table name is built from the back-end prefix, TaskName and
                ' "_tblVMMonitorStorage". TaskName must already be set by
                ' CollectPerformanceCounterforHost.
                recordsetExist = OpenRecordsetEx(objDB_Connection, objDB_RecordSet, "select * from " & GetSQLTablePrefixNameForMonitor("DataCollector") & TaskName & "_tblVMMonitorStorage where 1=2")
            End If
            If IsOpen Then
                If recordsetExist = True Then
                    dictStorageCounter = New Dictionary(Of String, String)
                    Dim collPerfCounterCategory As New List(Of String)
                    'Collect the counter categories set for VM Storage in the schedule db
                    GetCountersCategoryFromDB(strScheduleDBName, strDomainName, strHostName, "VM Storage", TaskName, collPerfCounterCategory)

                    For Each valVMName As String In lstVMs
                        ' A fresh dictionary per VM keeps one VM's counters from carrying over to
                        ' the next.
                        dictStorageCounter = New Dictionary(Of String, String)
                        GetCountersVariablesForVMInDB(strScheduleDBName, strDomainName, strHostName, valVMName, "VM Storage", TaskName, dictStorageCounter)

                        Dim objProcessorPerf As System.Diagnostics.PerformanceCounter = Nothing
                        Dim nextValue As Single = 0

                        ' VMs with no counters set in the schedule db are skipped, and no row is
                        ' written for them.
                        If dictStorageCounter.Count > 0 Then
                            For Each valPerfCategoryName As String In collPerfCounterCategory
                                objProcessorPerfCategory = New System.Diagnostics.PerformanceCounterCategory(valPerfCategoryName, strHostName)

                                arrInstanceNames = objProcessorPerfCategory.GetInstanceNames()

                                For counterIndex = 0 To arrInstanceNames.Length - 1
                                    ' Instances are matched by substring, so every instance whose
                                    ' name contains the VM name gets its own row.
                                    If arrInstanceNames(counterIndex).Contains(valVMName) Then
                                        ' ContainsValue compares exactly, while the loop below
                                        ' matches categories ignoring case. A row is added only
                                        ' when some counter for this VM is stored with this exact
                                        ' category text.
                                        If dictStorageCounter.ContainsValue(valPerfCategoryName) Then
                                            objDB_RecordSet.AddNew()
                                            objDB_RecordSet("Domain Name") = strDomainName
                                            objDB_RecordSet("Host Name") = strHostName
                                            objDB_RecordSet("Instance Name") = arrInstanceNames(counterIndex).ToString
                                            objDB_RecordSet("VM Name") = valVMName
                                            'Value assigned based on number duplicate of instance exists
                                            Dim dblValue As Double
                                            Dim strKey As String
                                            Dim strActualCategoryName As String
                                            For Each strKey In dictStorageCounter.Keys
                                                strActualCategoryName = ""
                                                dictStorageCounter.TryGetValue(strKey, strActualCategoryName)
                                                ' Only counters of the current category are read
                                                ' into this row. Counters of other categories go
                                                ' into the rows for their own category.
                                                If String.Equals(strActualCategoryName, valPerfCategoryName, StringComparison.InvariantCultureIgnoreCase) Then
                                                    objProcessorPerf = New System.Diagnostics.PerformanceCounter(strActualCategoryName, strKey, arrInstanceNames(counterIndex), strHostName)
                                                    nextValue = objProcessorPerf.NextValue()
                                                    ' A rate or average counter reads 0 on its first
                                                    ' sample because it needs two samples to compare.
                                                    ' One more read is taken 50 ms later, so a counter
                                                    ' that really is zero still records zero.
                                                    If nextValue = 0 Then
                                                        System.Threading.Thread.Sleep(50)
                                                        nextValue = objProcessorPerf.NextValue()
                                                    End If
                                                    objProcessorPerf.Dispose()
                                                    dblValue = nextValue
                                                    ' The dot is stripped so the counter name matches
                                                    ' its column name. For example, "Avg. Disk sec/Read"
                                                    ' is written to the column "Avg Disk sec/Read".
                                                    If strKey.Contains(".") Then
                                                        strKey = strKey.Replace(".", "")
                                                    End If
                                                    objDB_RecordSet(strKey) = dblValue
                                                End If
                                            Next
                                            ' One time stamp per row, taken after all its counters
                                            ' have been read.
                                            objDB_RecordSet("Time Stamped Recorded") = DateTime.Now()
                                            objDB_RecordSet.Update()
                                        End If
                                    End If
                                Next
                            Next
                        End If
                    Next
                    ' The recordset is closed only when it opened. The connection below is closed
                    ' whenever it opened.
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        CloseRecordset(objDB_RecordSet, True)
                    Else
                        CloseRecordsetEx(objDB_RecordSet)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    CloseConnection(objDB_Connection)
                Else
                    CloseDBConnectionEx(objDB_Connection)
                End If
            End If
        Catch ex As Exception
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "MonitorVMStorage", "")
            CloseMonitorStore(objDB_RecordSet, objDB_Connection)
        End Try
    End Sub

#End Region

#Region "GetDBName"

    ''' <summary>
    ''' The function is used for getting the database name
    ''' </summary>
    ''' <param name="strHostName">Variable to store the host name</param>
    ''' <param name="ResourceName">Variable to store the resource name</param>
    ''' <param name="GstrPath">Variable to store the path</param>
    ''' <returns>Returns the database name</returns>
    ''' <remarks></remarks>
    Private Function GetDBName(ByVal strHostName As String, ByVal ResourceName As String, ByVal GstrPath As String)
        Dim strDBName As String
        ' For example, with TaskName "Daily" the result is the path followed by
        ' "Daily_HyperVCollector.lst". strHostName and ResourceName do not affect the result.
        strDBName = GstrPath & TaskName & "_HyperVCollector.lst"
        Return strDBName
    End Function

#End Region

#Region "Properties"

    Private Sub objStatusUpdater_ProcessCancel(sender As Object, e As Pelvera.Windows.Application.UI.ProcessCancelEventArgs) Handles objStatusUpdater.ProcessCancel

    End Sub

    Private Sub objStatusUpdater_ProcessStart(sender As Object, e As Pelvera.Windows.Application.UI.ProcessStartEventArgs) Handles objStatusUpdater.ProcessStart
        ' Cancel is turned off and a marquee is shown, since the work gives no progress figures.
        objStatusUpdater.CanCancel = False
        objStatusUpdater.MarqueeStyle = True

        Try
            Select Case e.ProcessName
                Case "PrepareReport"

            End Select
        Catch ex As Exception
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "objStatusUpdater_ProcessStart", "")
        End Try
    End Sub
#End Region

#Region "GetMemoryInformationForHost"

    ''' <summary>
    ''' This function is used to get only the host free memory and total physical memory values
    ''' </summary>
    ''' <param name="scope">Variable to connect to WMI provider</param>
    ''' <param name="strAvailableMemory">Integer to store the available memory value</param>
    ''' <param name="TotalPhysicalMemory">Integer to store the total physical memory value</param>
    ''' <remarks></remarks>
    Private Sub GetMemoryInformationForHost(ByVal scope As ManagementScope, ByRef strAvailableMemory As Integer,
                                             ByRef TotalPhysicalMemory As Integer)
        Try
            ' The host memory of the particular host using WMI is fetched here
            Dim objQuery As ObjectQuery = New ObjectQuery("select * from Win32_OperatingSystem")
            Dim objSearcher As ManagementObjectSearcher = New ManagementObjectSearcher(scope, objQuery)
            Dim objOS As ManagementObject

            ' Win32_OperatingSystem returns one instance. If it returns none, both ByRef values
            ' are left as the caller passed them.
            For Each objOs In objSearcher.Get()
                ' FreePhysicalMemory and TotalVisibleMemorySize are in KB, so dividing by 1024
                ' gives MB. For example, 8388608 KB gives 8192.
                strAvailableMemory = Convert.ToInt64(objOs("FreePhysicalMemory") / 1024)
                TotalPhysicalMemory = Convert.ToInt64(objOs("TotalVisibleMemorySize") / 1024)
            Next
        Catch ex As Exception
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "GetMemoryInformationForHost", "")
        End Try
    End Sub

#End Region

#Region "IsHostPinging"
    ''' <summary>
    ''' This method checks whether host is connected and returns true if IP address get status of host is success ,else returns false
    ''' </summary>
    ''' <param name="strHostName">Variable to store the host name</param>
    ''' <param name="replyStatus">Int64 Variable to store the host reply status</param>
    ''' <returns>True if status is success else false</returns>
    ''' <remarks></remarks>
    Public Function IsHostPinging(ByVal strHostName As String, ByRef replyStatus As Int64) As Boolean
        Dim pingStatus As Boolean = False
        Dim ObjPing As Ping = New Ping()
        Dim objPingOptn As PingOptions = New PingOptions
        Dim objPingReply As PingReply
        Dim arrPingbuffer As Byte() = Text.Encoding.ASCII.GetBytes("Data Buffer")
        objPingReply = Nothing
        Try
            objPingOptn.DontFragment = True
            ' The wait is 2000 ms, with an 11-byte payload that must not be fragmented.
            objPingReply = ObjPing.Send(strHostName, 2000, arrPingbuffer, objPingOptn)
            If objPingReply.Status = System.Net.NetworkInformation.IPStatus.Success Then
                pingStatus = True
            End If
            ' Set only when Send returns. If Send throws, for example on a name that cannot be
            ' resolved, replyStatus keeps the caller's value and False is returned.
            replyStatus = objPingReply.Status
        Catch ex As Exception
            WriteToLogFile(ErrorLogFilePath, Err.Number, strHostName & Space(3) & Err.Description, MODULE_NAME, "IsHostPinging", "")
        Finally
            ObjPing.Dispose()
            ObjPing = Nothing
            objPingOptn = Nothing
        End Try

        Return pingStatus
    End Function

#End Region

#Region "GetSQLTablePrefixNameForMonitor"
    ''' <summary>
    ''' This function is used for getting the SQL prefix table names
    ''' </summary>
    ''' <param name="ReportName">Variable to store the report name</param>
    ''' <returns>Returns SQL prefix name</returns>
    ''' <remarks></remarks>
    Private Function GetSQLTablePrefixNameForMonitor(ByVal ReportName As String)
        Dim strSQLPrefix As String = String.Empty
        Dim strPrefix As String = String.Empty
        Try
            Select Case ReportName
                Case "DataCollector"
                    strPrefix = "CollectorInfo"
            End Select
            ' The "CollectorInfo" prefix is added only for the SQL Server back end. Any ReportName
            ' other than "DataCollector" adds nothing.
            strSQLPrefix = ADConnectionManager.GetSQLTablesName() & IIf(ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer, strPrefix, "")
        Catch ex As Exception
        End Try
        ' Errors are swallowed, so a failure returns an empty prefix.
        Return strSQLPrefix
    End Function

#End Region

#Region "GetLogicalInformationForHost"

    ''' <summary>
    ''' This function is used to get particular disk total and free space of a particular host 
    ''' </summary>
    ''' <param name="scope">Variable to connect to WMI provider</param>
    ''' <param name="elementName">Variable to store the element name</param>
    ''' <param name="totalspace">Integer to store the total space value</param>
    ''' <param name="freeSpace">Integer to store the free space value</param>
    ''' <param name="blnContinue">Boolean variable to store whether connection is esatblis hed or nt</param>
    ''' <remarks></remarks>
    Private Sub GetLogicalInformationForHost(ByVal scope As ManagementScope, ByVal elementName As String,
                                             ByRef totalspace As Integer, ByRef freeSpace As Integer,
                                            ByRef blnContinue As Boolean)
        blnContinue = False
        Try
            ' The hard disk information of the particular host using WMI is fetched here
            Dim strElementName As String = If(elementName, "").Replace("\", "\\").Replace("'", "\'")
            Dim objQuery As ObjectQuery = New ObjectQuery("SELECT * FROM Win32_LogicalDisk WHERE Name='" & strElementName & "'")
            Dim objSearcher As ManagementObjectSearcher = New ManagementObjectSearcher(scope, objQuery)
            Dim objDisk As ManagementObject
            ' Giving the particular disk for obtaining the disk related information from WMI object
            For Each objDisk In objSearcher.Get()
                ' passing the total space and get the free space of a particular disk
                totalspace = Convert.ToInt64(objDisk("Size") / 1073741824)
                freeSpace = Convert.ToInt64(objDisk("FreeSpace") / 1073741824)
                ' Set only when a disk with this name was found. It stays False on no match or on
                ' error.
                blnContinue = True
            Next
        Catch ex As Exception
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "GetLogicalInformationForHost", "")
        End Try
    End Sub
#End Region


#Region "GetVMState"

    ''' <summary>
    ''' This function is used for getting the VM state
    ''' </summary>
    ''' <param name="scope">Variable to connect with WMI provider</param>
    ''' <returns>Returns the VM state</returns>
    ''' <remarks></remarks>
    Function GetVMState(ByVal scope As ManagementScope)
        Dim VMManagementPath As ManagementPath = Nothing
        Dim strVMState As String
        Dim dictVMState As New Dictionary(Of String, String)
        Dim mgmtScope As Management.ManagementScope = Nothing
        Try
            Dim strQuery As String
            Dim objQuery As ObjectQuery
            Dim objSearcher As ManagementObjectSearcher
            Dim collection As ManagementObjectCollection
            Dim enumerator As ManagementObjectCollection.ManagementObjectEnumerator
            Dim VirtualSystemObject As ManagementObject
            Dim strState As String
            Try
                dictVMState = New Dictionary(Of String, String)
                strQuery = "SELECT * FROM Msvm_ComputerSystem"
                objQuery = New ObjectQuery(strQuery)
                objSearcher = New ManagementObjectSearcher(scope, objQuery)
                collection = objSearcher.Get
                enumerator = collection.GetEnumerator
                Do While enumerator.MoveNext
                    VirtualSystemObject = enumerator.Current
                    'Return the state of a virtual machine
                    'http://msdn.microsoft.com/en-us/library/cc136853(v=vs.85).aspx
                    Select Case VirtualSystemObject("EnabledState").ToString
                        Case "2"
                            strState = "Running"
                        Case "3"
                            strState = "Turned off"
                        Case "4"
                            strState = "Shutting Down"
                        Case "32768"
                            strState = "Paused"
                        Case "32769"
                            strState = "Saved"
                        Case "32770"
                            strState = "Starting"
                        Case "32773"
                            strState = "Saving"
                        Case "32774"
                            strState = "Stopping"
                        Case "32776"
                            strState = "Pausing"
                        Case "32777"
                            strState = "Resuming"
                        Case Else
                            strState = ""
                    End Select

                    ' Keyed by ElementName. A duplicate name makes Add throw, the loop stops, and
                    ' the states gathered so far are still returned.
                    dictVMState.Add(VirtualSystemObject("ElementName").ToString, strState)
                Loop
            Catch ex As Exception
                WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "GetVMState", "")
            End Try


            ' Returned even after an error, so the dictionary may be partial or empty.
            Return dictVMState

        Finally
        End Try
    End Function

#End Region

#Region "Collect Performance Counter"
    ''' <summary>
    ''' 
    ''' Following functions are used for collecting the counters from the client machine
    ''' Created Date : 15=4-2013
    ''' </summary>
    ''' <param name="strTaskName"></param>
    ''' <param name="strDomainName"></param>
    ''' <param name="strDatabaseName"></param>
    ''' <param name="strHostName"></param>
    ''' <param name="strUserName"></param>
    ''' <param name="strPassword"></param>
    ''' <param name="lstVM"></param>
    ''' <param name="lstCounterPath"></param>
    ''' <param name="lstCounterInstance"></param>
    ''' <param name="Dcounterlist"></param>
    ''' <param name="lstVMSummaryCounter"></param>
    ''' <remarks></remarks>
    Public Sub CollectPerformanceCounterforHost(ByVal strTaskName As String,
                                                ByVal strDomainName As String,
                                                ByVal strDatabaseName As String,
                                                ByVal strHostName As String,
                                                ByVal strUserName As String,
                                                ByVal strPassword As String,
                                                ByVal lstVM As List(Of String),
                                                ByVal lstCounterPath As List(Of String),
                                                ByVal lstCounterInstance As List(Of CounterInstance),
                                                ByVal Dcounterlist As Dictionary(Of String, String),
                                                ByVal lstVMSummaryCounter As List(Of String))

        Dim objTaskSummaryCounter As Task
        Dim objTaskCounter As Task
        Try
            ' These fields are read by the collection methods and by the table and file names, so
            ' they are set before any work starts.
            TaskName = strTaskName
            lstSelectedVM = lstVM
            HostName = strHostName
            DomainName = strDomainName
            CreateCollectorTables(strDatabaseName, lstCounterInstance, lstVMSummaryCounter)
            ' With both lists non-empty, host counters and VM summaries are collected in parallel.
            ' WaitAll waits for both and rethrows a task failure as an AggregateException, which
            ' is logged below.
            If lstVMSummaryCounter.Count > 0 And lstCounterPath.Count > 0 Then
                objTaskCounter = Task.Factory.StartNew(Sub() GetCounterFromHost(strHostName, lstCounterPath, lstCounterInstance, False, strUserName, strPassword, lstVM, Dcounterlist, strDatabaseName))
                objTaskSummaryCounter = Task.Factory.StartNew(Sub() GetVMSummaryInformation(lstVMSummaryCounter, lstVM, strDatabaseName, strUserName, strPassword))
                Task.WaitAll(objTaskCounter, objTaskSummaryCounter)
            ElseIf lstCounterPath.Count > 0 Then
                GetCounterFromHost(strHostName, lstCounterPath, lstCounterInstance, False, strUserName, strPassword, lstVM, Dcounterlist, strDatabaseName)
            ElseIf lstVMSummaryCounter.Count > 0 Then
                GetVMSummaryInformation(lstVMSummaryCounter, lstVM, strDatabaseName, strUserName, strPassword)
            End If
        Catch ex As Exception
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "CollectPerformanceCounterforHost", "")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Creates the task's collector tables that do not exist yet, in the shape the Store methods
    ''' write and PerformanceReport reads: one table per counter group of lstCounterInstance
    ''' (tblHostMonitorMemory ... tblVMMonitorStorage) with the key columns and one number column
    ''' per counter, named as SaveCounterValueToChartCollection names it (last part of the counter
    ''' path without dots), and tblVMSummaryMonitor when VM summary counters are selected. Access
    ''' keeps them in the task's collector file (created here when missing), SQL Server as prefix +
    ''' TaskName + "_" + table name.
    ''' </summary>
    Friend Sub CreateCollectorTables(ByVal strDatabaseName As String, ByVal lstCounterInstance As List(Of CounterInstance), ByVal lstVMSummaryCounter As List(Of String))
        Dim objConn As Object = Nothing
        Dim blnAccess As Boolean = (ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access)
        Dim strText As String = IIf(blnAccess, "Text(255)", "nvarchar(255)")
        Dim strNumber As String = IIf(blnAccess, "Double", "float")
        Dim strColumns As String
        Dim dictColumns As New Dictionary(Of String, List(Of String))
        Try
            For Each objCounter As CounterInstance In lstCounterInstance
                Dim strTable As String = ""
                Select Case objCounter.CounterCategory
                    Case "Host Memory" : strTable = "tblHostMonitorMemory"
                    Case "Host Processor" : strTable = "tblHostMonitorProcessor"
                    Case "Host Network" : strTable = "tblHostMonitorNetwork"
                    Case "Host Storage" : strTable = "tblHostMonitorStorage"
                    Case "VM Memory" : strTable = "tblVMMonitorMemory"
                    Case "VM Processor" : strTable = "tblVMMonitorProcessor"
                    Case "VM Network" : strTable = "tblVMMonitorNetwork"
                    Case "VM Storage" : strTable = "tblVMMonitorStorage"
                End Select
                If strTable <> "" Then
                    Dim strColumn As String = objCounter.CounterPath.Substring(objCounter.CounterPath.LastIndexOf("\") + 1).Replace(".", "")
                    If Not dictColumns.ContainsKey(strTable) Then dictColumns.Add(strTable, New List(Of String))
                    If Not dictColumns(strTable).Contains(strColumn) Then dictColumns(strTable).Add(strColumn)
                End If
            Next
            If dictColumns.Count = 0 And lstVMSummaryCounter.Count = 0 Then Exit Sub

            If blnAccess Then
                strDatabaseName = GetDBName(HostName, "DataCollector", CurrentPath("", True))
                Try
                    CreateObject("ADOX.Catalog").Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDatabaseName)
                Catch ex As Exception
                    ' The task's file exists already (the create fails then) and is kept.
                End Try
                If Not OpenConnection(objConn, strDatabaseName) Then Exit Sub
            ElseIf Not OpenDBConnectionEx(objConn, strDatabaseName) Then
                Exit Sub
            End If

            For Each strTable As String In dictColumns.Keys
                strColumns = "[Domain Name] " & strText & ",[Host Name] " & strText & IIf(strTable.StartsWith("tblVM"), ",[VM Name] " & strText, "") &
                             ",[Instance Name] " & strText & ",[Counter Category] " & strText & ",[Time Stamped Recorded] DateTime"
                For Each strColumn As String In dictColumns(strTable)
                    strColumns &= ",[" & strColumn & "] " & strNumber
                Next
                CreateCollectorTable(objConn, strTable, strColumns)
            Next
            If lstVMSummaryCounter.Count > 0 Then
                CreateCollectorTable(objConn, "tblVMSummaryMonitor", "[Domain Name] " & strText & ",[Host Name] " & strText & ",[VM Name] " & strText & ",[Hard Disk Name] " & strText &
                                     ",[CPU Usage %] " & strNumber & ",[Start Up Memory (MB)] " & strNumber & ",[Minimum Memory (MB)] " & strNumber & ",[Maximum Memory (MB)] " & strNumber &
                                     ",[Assigned Memory (MB)] " & strNumber & ",[Memory Demand (MB)] " & strNumber & ",[Current Disk Size (GB)] " & strNumber & ",[Maximum Disk Size (GB)] " & strNumber &
                                     ",[Time Stamped Recorded] DateTime")
            End If
        Catch ex As Exception
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "CreateCollectorTables", "")
        Finally
            If blnAccess Then
                CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads the counters selected for the task (TaskName) and host from the monitor schedule
    ''' (tblSelectedCounters): the counters with their object names and groups, the VMs and the
    ''' domain. VM summary values are left out.
    ''' </summary>
    Friend Sub GetSelectedCounters(ByVal strScheduleDBName As String, ByVal strHostName As String, ByVal lstCounterInstance As List(Of CounterInstance), ByVal lstVM As List(Of String), ByRef strDomainName As String)
        Dim objConn As Object = Nothing
        Dim objRs As Object = Nothing
        Dim blnAccess As Boolean = (ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access)
        Dim blnOpen As Boolean
        Dim strQuery As String
        Try
            strQuery = "SELECT [Domain Name],[VM Name],[Counter Name],[Counter Path],[Counters] FROM [" & ADConnectionManager.GetSQLTablesName() & IIf(blnAccess, "", "MonitorInfo") &
                       "tblSelectedCounters] WHERE [Task Name] = " & Quotes(TaskName) & " AND [Host Name] = " & Quotes(strHostName)
            If blnAccess Then
                blnOpen = OpenConnection(objConn, strScheduleDBName) AndAlso
                          OpenRecordSet(objRs, strQuery, objConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                blnOpen = OpenDBConnectionEx(objConn, strScheduleDBName) AndAlso OpenRecordsetEx(objConn, objRs, strQuery)
            End If
            If blnOpen Then
                Do While Not objRs.EOF
                    strDomainName = objRs("Domain Name").Value & ""
                    ' VM summary values are read from WMI, not counters.
                    If Not String.Equals(Trim(objRs("Counters").Value & ""), "VM Summary", StringComparison.InvariantCultureIgnoreCase) Then
                        lstCounterInstance.Add(New CounterInstance With {.CounterName = objRs("Counter Name").Value, .CounterPath = objRs("Counter Path").Value, .CounterCategory = objRs("Counters").Value})
                        If Not ISEmpty(objRs("VM Name").Value & "") AndAlso Not lstVM.Contains(objRs("VM Name").Value) Then lstVM.Add(objRs("VM Name").Value)
                    End If
                    objRs.MoveNext()
                Loop
            End If
        Catch ex As Exception
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "GetSelectedCounters", "")
        Finally
            If blnAccess Then
                CloseRecordset(objRs, True)
                CloseConnection(objConn)
            Else
                CloseRecordsetEx(objRs)
                CloseDBConnectionEx(objConn)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' A table that already exists is kept as it is: its create fails and is passed over.
    ''' </summary>
    Private Sub CreateCollectorTable(ByVal objConn As Object, ByVal strTable As String, ByVal strColumns As String)
        If ADConnectionManager.BackEndDatabase <> ADConnectionManager.BackEndDatabaseType.Access Then strTable = GetSQLTablePrefixNameForMonitor("DataCollector") & TaskName & "_" & strTable
        Try
            objConn.Execute("Create Table [" & strTable & "] (" & strColumns & ")", , adExecuteNoRecords)
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
