' Samples Windows performance counters on a Hyper-V host and writes each sample as a new row in
' per-task collector tables. CollectData first stores the task name, which later steps need. It
' then loads the counters selected for the task, builds the collector tables, and hands off to
' GetPerformanceCounters. GetPerformanceCounters chooses a monitor routine by report name. Each
' host routine shown follows the same pattern: ping the host, open a connection and an empty
' recordset for its table, read the selected counters from the schedule database, sample them
' remotely, add and update one row per instance, then close the recordset before the connection.
' Failures are written to the error log at ErrorLogFilePath and are not passed back to the caller.
Option Explicit On

Imports Pelvera.Windows.Application
Imports Pelvera.Windows.Application.UI
Imports System.Collections.Generic
Imports Hyper_V_Suite_Common
Imports System.Management.Automation.Runspaces
Imports System.Collections.ObjectModel
Imports System.Threading

<System.Runtime.InteropServices.ProgId("VMMonitorInfo_NET.VMMonitorInfo")>
Partial Public Class VMMonitor
    Inherits DataCollectionBase

#Region "Constants and Variables"

    Private WithEvents objProcessingDlg As ProcessingDialog
    Private mstrScanProfileName As String
    Private mobjConnectionMGR As Object
    Private miEnumerationMode As Integer

    Private WithEvents objStatusUpdater As New ProcessStatusUpdater(False)
    ''' <summary>
    ''' Reads and writes _EnumMode only; the separate miEnumerationMode field is not touched by this
    ''' property.
    ''' </summary>
    Public Property EnumMode() As Integer
        Get
            Return _EnumMode
        End Get
        Set(ByVal value As Integer)
            _EnumMode = value
        End Set
    End Property
    Private _EnumMode As Integer
    ''' <summary>
    ''' Write-only: the value is kept in mobjConnectionMGR and cannot be read back through this
    ''' class's public members.
    ''' </summary>
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            mobjConnectionMGR = value
        End Set
    End Property
    ''' <summary>
    ''' Setting this writes both the instance field and gstrAppPath, so code that reads gstrAppPath
    ''' sees the latest value assigned here.
    ''' </summary>
    Public Property AppPath() As String
        Get
            Return mstrAppPath
        End Get
        Set(ByVal value As String)
            mstrAppPath = value
            gstrAppPath = value
        End Set
    End Property
    ''' <summary>
    ''' Fills mstrErrorLogFile, which is a different store from ErrorLogFilePath; every logging call
    ''' in the methods shown uses ErrorLogFilePath.
    ''' </summary>
    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal value As String)
            mstrErrorLogFile = value
        End Set
    End Property
    ''' <summary>
    ''' Write-only and kept in mstrPassword; CollectData passes its own strPassword parameter on to
    ''' the monitor routines rather than reading this value.
    ''' </summary>
    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal value As String)
            mstrPassword = value
        End Set
    End Property
    ''' <summary>
    ''' A plain stored value; CollectData and the monitor routines use their strDomainName parameter
    ''' instead of this property.
    ''' </summary>
    Public Property DomainName() As String
        Get
            Return _DomainName
        End Get
        Set(ByVal value As String)
            _DomainName = value
        End Set
    End Property
    Private _DomainName As String
    ''' <summary>
    ''' A plain stored value; the sampling code takes the host from its strHostName parameter, not
    ''' from this property.
    ''' </summary>
    Public Property HostName() As String
        Get
            Return _HostName
        End Get
        Set(ByVal value As String)
            _HostName = value
        End Set
    End Property
    Private _HostName As String
    Private mstrVMName As String
    Public WriteOnly Property VMName() As String
        Set(ByVal value As String)
            mstrVMName = value
        End Set
    End Property

    ''' <summary>
    ''' Write-only and kept in mstrUserName; the credentials used during collection come from
    ''' CollectData's parameters.
    ''' </summary>
    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal value As String)
            mstrUserName = value
        End Set
    End Property

    Public Property DatabaseName() As String
        Get
            Return _DatabaseName
        End Get
        Set(ByVal value As String)
            _DatabaseName = value
        End Set
    End Property
    Private _DatabaseName As String
    ''' <summary>
    ''' Every error handler in these methods logs to this path, so it should be set before
    ''' CollectData is called.
    ''' </summary>
    Public Property ErrorLogFilePath() As String
        Get
            Return _strErrorLogFilePath
        End Get
        Set(ByVal value As String)
            _strErrorLogFilePath = value
        End Set
    End Property
    Private _strErrorLogFilePath As String
    ''' <summary>
    ''' Set by CollectData before any sampling happens. It filters the counter lookups in the
    ''' schedule database and, on a non-zero back end, becomes part of every collector table name.
    ''' </summary>
    Friend TaskName As String
#End Region

    Friend lstSelectedVM As List(Of String)
    ''' <summary>
    ''' Method to start collection of performance counters
    ''' </summary>
    Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, ByVal strDatabaseName As String, _
                             ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, ByVal lngWndHandle As Integer, ByVal strHostName As String, ByVal strDomainName As String, ByVal strReportName As String, ByRef blnFormClosed As Boolean, ByVal strUserName As String, ByVal strPassword As String, ByVal strScheduleDBName As String, ByVal blnHostResource As Boolean, ByVal lstVms As List(Of String), ByVal strTaskName As String, Optional ByVal strScanProfileName As String = "")

        ' Any error in the three steps below skips the remaining steps and jumps to ErrorHandler.
        ' If that happens before dispatch, blnFormClosed is left unchanged.
        On Error GoTo ErrorHandler
        TaskName = strTaskName
        ' The task's collector tables are made from the counters selected for it.
        Dim lstCounterInstance As New List(Of CounterInstance)
        ' The same lstCounterInstance object is passed to both calls, so anything
        ' GetSelectedCounters adds to it reaches CreateCollectorTables.
        GetSelectedCounters(strScheduleDBName, strHostName, lstCounterInstance, New List(Of String), "")
        CreateCollectorTables(strDatabaseName, lstCounterInstance, New List(Of String))
        ' Sampling runs only after the tables exist, because each monitor routine opens a
        ' recordset on its table and inserts into it.
        GetPerformanceCounters(strDatabaseName, strHostName, strDomainName, strReportName, blnFormClosed, strUserName, strPassword, strScheduleDBName, blnHostResource, lstVms)
        Exit Sub

' Logs the error number and description under "CollectData" and then returns normally, so the
' caller gets no failure signal.
ErrorHandler:
        WriteToLogFile(ErrorLogFilePath, Err.Number, Err.Description, MODULE_NAME, "CollectData", "")
    End Sub

#Region "Variables defined for Host Monitor"
    Dim lstHostMemory As New List(Of AnalyzerCounter)
    Dim lstHostProcessor As New List(Of AnalyzerCounter)
    Dim lstHostNetwork As New List(Of AnalyzerCounter)
    Dim lstHostStorage As New List(Of AnalyzerCounter)

    Dim lstVMMemory As New List(Of AnalyzerCounter)
    Dim lstVMProcessor As New List(Of AnalyzerCounter)
    Dim lstVMNetwork As New List(Of AnalyzerCounter)
    Dim lstVMStorage As New List(Of AnalyzerCounter)

    Dim lstHostMemoryInstance As New Dictionary(Of String, String)
    Dim lstHostProcessorInstance As New List(Of CounterInstance)
    Dim lstHostNetworkInstance As New Dictionary(Of String, String)
    Dim lstHostStorageInstance As New Dictionary(Of String, String)

    Dim lstVMMemoryInstance As New List(Of CounterInstance)
    Dim lstVMProcessorInstance As New List(Of CounterInstance)
    Dim lstVMNetworkInstance As New List(Of CounterInstance)
    Dim lstVMStorageInstance As New List(Of CounterInstance)


#End Region
    ''' <summary>
    ''' Method to handle GetPerformanceCounters 
    ''' </summary>
    ''' <remarks>Handles collection of performance counter variables</remarks>
    Private Sub GetPerformanceCounters(ByVal strDatabaseName As String, ByVal strHostName As String, ByVal strDomainName As String, ByVal strReportName As String, ByRef blnFormClosed As Boolean, ByVal strUsername As String, ByVal strPassword As String, ByVal strScheduleDBName As String, ByVal blnHostResource As Boolean, ByVal lstVMs As List(Of String))

        Try
            ' Matching uses the exact report names below. A name that matches no case samples
            ' nothing, yet still reaches the line that sets blnFormClosed.
            Select Case strReportName

                ' Only the memory and storage routines receive the user name and password; the
                ' processor and network routines get no credentials.
                Case "Host Memory"
                    MonitorHostMemory(strDatabaseName, strHostName, strDomainName, strUsername, strPassword, strScheduleDBName)
                Case "Host Processor"
                    MonitorHostProcessor(strDatabaseName, strHostName, strDomainName, strScheduleDBName)
                Case "Host Network"
                    MonitorHostNetwork(strDatabaseName, strHostName, strDomainName, strScheduleDBName)
                Case "Host Storage"
                    MonitorHostStorage(strDatabaseName, strHostName, strDomainName, strUsername, strPassword, strScheduleDBName)

                ' The VM cases also receive blnHostResource and the caller's VM list, lstVMs,
                ' which are handed on unchanged.
                Case "VM Memory"
                    MonitorVMMemory(strDatabaseName, strHostName, strDomainName, strUsername, strPassword, strScheduleDBName, blnHostResource, lstVMs)
                Case "VM Processor"
                    MonitorVMProcessor(strDatabaseName, strHostName, strDomainName, strScheduleDBName, blnHostResource, lstVMs)
                Case "VM Network"
                    MonitorVMNetwork(strDatabaseName, strHostName, strDomainName, strScheduleDBName, blnHostResource, lstVMs)
                Case "VM Storage"
                    MonitorVMStorage(strDatabaseName, strHostName, strDomainName, strUsername, strPassword, strScheduleDBName, blnHostResource, lstVMs)
            End Select
            ' Reached after any case returns normally. The host routines shown catch their own
            ' exceptions, so this flag becomes True even when their sampling failed.
            blnFormClosed = True
        Catch ex As Exception
            ' An exception escaping a monitor routine skips the line above, so blnFormClosed keeps
            ' the value it had on entry.
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "GetPerformanceCounters", "")
        End Try
    End Sub
#Region "Monitor Host Memory"
    ''' <summary>
    ''' Method to hanlde Memory
    ''' </summary>
    Private Sub MonitorHostMemory(ByVal strDatabaseName As String, ByVal strHostName As String, ByVal strDomainName As String, ByVal strUsername As String, ByVal strPassword As String, ByVal strScheduleDBName As String)

        Dim objPerformanceCounter As PerformanceCounterCategory = Nothing
        Dim objValue As String()
        Dim lstValue As New ArrayList
        Dim iCount As Integer
        Dim objWbemServices As Object = Nothing
        Dim objWbemObjectSet As Object = Nothing
        Dim blnDBOpen As Boolean = False
        Dim blnRecordSet As Boolean = False
        Dim objPc As PerformanceCounter = Nothing
        Dim iInstanceCount As Integer 'added to handle the instance count for network and storage
        objValue = Nothing
        objWbemServices = Nothing
        objWbemObjectSet = Nothing
        blnDBOpen = False
        blnRecordSet = False
        iCount = 0
        Dim i As Integer
        Dim iLoginAttempts As Integer
        Try
            Dim lngConnectionTime As Long
            lngConnectionTime = 0
            ' If the host does not answer the ping, the routine writes nothing and logs nothing.
            If IsHostPinging(strHostName, lngConnectionTime) Then
                ' With back end 0, the passed database name is replaced by one that GetDBName
                ' builds from the host name, and the table name is fixed. Otherwise the passed
                ' name is used, and the table name is the monitor prefix, then TaskName, then
                ' "_tblHostMonitorMemory". For example, task "Daily" gives the prefix followed by
                ' "Daily_tblHostMonitorMemory".
                If (ADConnectionManager.BackEndDatabase = 0) Then
                    strDatabaseName = ""
                    strDatabaseName = GetDBName(strHostName, "DataCollector", CurrentPath("", True))
                    blnDBOpen = OpenConnection(objWbemServices, strDatabaseName)
                    ' The condition 1=2 is never true, so the recordset opens with the table's
                    ' columns but no rows; it is used only to append new rows.
                    blnRecordSet = OpenRecordSet(objWbemObjectSet, "select * from tblHostMonitorMemory where 1=2", objWbemServices, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                Else
                    blnDBOpen = OpenDBConnectionEx(objWbemServices, strDatabaseName)
                    blnRecordSet = OpenRecordsetEx(objWbemServices, objWbemObjectSet, "select * from " & GetSQLTablePrefixNameForMonitor("DataCollector") & TaskName & "_tblHostMonitorMemory where 1=2")
                End If
                ' The recordset is closed inside this branch before the connection is closed
                ' below, and each close call is chosen to match the back end that opened it.
                If blnDBOpen Then
                    If blnRecordSet Then
                        Dim DictHostMemory As New Dictionary(Of String, String)

                        ' Fills the dictionary with counter name as the key and category name as
                        ' the value, limited to this host, domain, report and task. The
                        ' constructor below takes category first and counter second, which matches
                        ' this layout.
                        GetCountersVariablesFromDB(strScheduleDBName, strDomainName, strHostName, "Host Memory", TaskName, DictHostMemory)
                        Dim PC As PerformanceCounter = Nothing
                        Dim fechedValue As Single = 0.0
                        ' When no counters are selected for the task, no row is added, but the
                        ' store is still closed.
                        If DictHostMemory.Count > 0 Then
                            objWbemObjectSet.AddNew()
                            objWbemObjectSet("Domain Name") = strDomainName
                            objWbemObjectSet("Host Name") = strHostName
                            ' Memory counters are read without an instance, so the row's instance
                            ' column is empty and an empty instance name is passed to each
                            ' counter.
                            objWbemObjectSet("Instance Name") = ""
                            For Each key As String In DictHostMemory.Keys
                                Dim str As String = ""
                                DictHostMemory.TryGetValue(key, str)
                                ' A counter object is opened on the remote host for each counter
                                ' in turn and disposed right after its reading.
                                PC = New PerformanceCounter(str, key, "", strHostName)
                                ' Calculated counters need two samples, so the first NextValue
                                ' often returns 0. A zero triggers a second read 50 ms later. A
                                ' true zero reading also gets that retry, and the second value is
                                ' stored either way.
                                fechedValue = PC.NextValue()
                                'If value is 0 then again trying to fetch a new value because counter is returing 0 at first go
                                If (fechedValue = 0.0) Then
                                    System.Threading.Thread.Sleep(50)
                                    fechedValue = PC.NextValue()
                                End If
                                PC.Dispose()
                                ' Dots are removed from the counter name to get the column name,
                                ' so the table must have matching columns. For example, a counter
                                ' named "Avg. Rate" writes to the column "Avg Rate".
                                If (key.Contains(".")) Then
                                    key = key.Replace(".", "")
                                End If
                                ' NextValue returns Single; it is widened to Double before being
                                ' stored in the field.
                                Dim cnvrVal As Double = CDbl(fechedValue)
                                objWbemObjectSet(key) = cnvrVal
                            Next
                            ' One local-time stamp is taken after all counters are read, so every
                            ' value in the row shares it.
                            objWbemObjectSet("Time Stamped Recorded") = DateTime.Now
                            ' The row is written only here. An exception earlier in the loop
                            ' leaves the added row unsaved.
                            objWbemObjectSet.Update()
                        End If
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            CloseRecordset(objWbemObjectSet, True)
                        Else
                            CloseRecordsetEx(objWbemObjectSet)
                        End If
                    End If
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseConnection(objWbemServices)
                    Else
                        CloseDBConnectionEx(objWbemServices)
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "MonitorHostMemory", "")
            ' Closes whatever recordset and connection were opened before the error, because the
            ' normal close calls above are skipped.
            CloseMonitorStore(objWbemObjectSet, objWbemServices)
        End Try
    End Sub

    Private Sub MonitorHostProcessor(ByVal strDatabaseName As String, ByVal strHostName As String, ByVal strDomainName As String, ByVal strScheduleDBName As String)
        Dim objPerformanceCounter As PerformanceCounterCategory
        Dim objValue As String()
        Dim lstValue As New ArrayList
        Dim iCount As Integer
        Dim objWbemServices As Object = Nothing
        Dim objWbemObjectSet As Object = Nothing
        Dim blnDBOpen As Boolean = False
        Dim iInstanceCount As Integer
        Dim objPc As PerformanceCounter
        Dim i As Integer
        Dim iLoginAttempts As Integer
        Dim lngConnectionTime As Long
        lngConnectionTime = 0
        Dim blnRecordSet As Boolean = False
        Try
            ' If the ping fails, the routine does nothing. The database choice below matches the
            ' memory routine, using the _tblHostMonitorProcessor table.
            If IsHostPinging(strHostName, lngConnectionTime) Then
                If (ADConnectionManager.BackEndDatabase = 0) Then
                    strDatabaseName = ""
                    strDatabaseName = GetDBName(strHostName, "DataCollector", CurrentPath("", True))
                    blnDBOpen = OpenConnection(objWbemServices, strDatabaseName)
                    blnRecordSet = OpenRecordSet(objWbemObjectSet, "select * from tblHostMonitorProcessor where 1=2", objWbemServices, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                Else
                    blnDBOpen = OpenDBConnectionEx(objWbemServices, strDatabaseName)
                    blnRecordSet = OpenRecordsetEx(objWbemServices, objWbemObjectSet, "select * from " & GetSQLTablePrefixNameForMonitor("DataCollector") & TaskName & "_tblHostMonitorProcessor where 1=2")
                End If
                If blnDBOpen Then
                    If blnRecordSet Then
                        Dim lstHostPro As New List(Of String)
                        Dim lstInstancepro As New List(Of String)
                        ' Fills lstInstancepro with the category names selected for the task; one
                        ' group of rows is written per category.
                        GetCountersCategoryFromDB(strScheduleDBName, strDomainName, strHostName, "Host Processor", TaskName, lstInstancepro)
                        objPerformanceCounter = New PerformanceCounterCategory("Processor", strHostName)
                        ' The "Processor" category is checked first. If it has no instances, its
                        ' counters go into the local lstValue and no row is written.
                        objValue = objPerformanceCounter.GetInstanceNames()
                        ' Each entry holds a counter and a category joined by "|". For example, "%
                        ' Processor Time|Processor" splits into counter "% Processor Time" at
                        ' index 0 and category "Processor" at index 1. An entry without "|" throws
                        ' when index 1 is read, and the handler then ends the whole routine.
                        GetProcessorCountersVariablesFromDB(strScheduleDBName, strDomainName, strHostName, "Host Processor", TaskName, lstHostPro)
                        If objValue.Length = 0 Then
                            lstValue.AddRange(objPerformanceCounter.GetCounters())
                        Else
                            ' Instance names are read again for each selected category. For
                            ' example, two categories with three instances each produce six rows.
                            For Each str As String In lstInstancepro
                                objPerformanceCounter = New PerformanceCounterCategory(str, strHostName)
                                objValue = objPerformanceCounter.GetInstanceNames()
                                For iInstanceCount = 0 To objValue.Length - 1
                                    objWbemObjectSet.AddNew()
                                    objWbemObjectSet("Domain Name") = strDomainName
                                    objWbemObjectSet("Host Name") = strHostName
                                    ' Each row records the instance it was sampled from, such as
                                    ' one processor or a total instance.
                                    objWbemObjectSet("Instance Name") = objValue(iInstanceCount).ToString()

                                    For Each pc As String In lstHostPro
                                        Dim pcstring = pc.Split("|")
                                        Dim objCounter As PerformanceCounter = Nothing
                                        Dim gettingValue As Single = 0.0
                                        Dim FieldName As String = ""
                                        ' Only entries whose category equals the current category,
                                        ' ignoring case, are sampled into this row; columns for
                                        ' other categories' counters are not assigned.
                                        If (String.Equals(str, pcstring(1).ToString(), StringComparison.InvariantCultureIgnoreCase)) Then
                                            ' The counter is opened for the current instance on
                                            ' the remote host, so every row gets its own
                                            ' per-instance reading.
                                            objCounter = New PerformanceCounter(pcstring(1).ToString(), pcstring(0).ToString(), objValue(iInstanceCount), strHostName)
                                            gettingValue = objCounter.NextValue()
                                            If (gettingValue = 0.0) Then
                                                'If value is 0 then again trying to fetch a new value because counter is returing 0 at first go
                                                System.Threading.Thread.Sleep(50)
                                                gettingValue = objCounter.NextValue()
                                            End If
                                            objCounter.Dispose()
                                            ' The column name is the counter name with all dots
                                            ' removed, matching the rule used by the memory
                                            ' routine.
                                            FieldName = pcstring(0).ToString().Replace(".", "")
                                            If (FieldName.Contains(".")) Then
                                                FieldName = FieldName.Replace(".", "")
                                            End If
                                            Dim cnvrVal As Double = CDbl(gettingValue)
                                            objWbemObjectSet(FieldName) = cnvrVal
                                        End If
                                    Next
                                    ' The row is stamped and written even if no entry matched the
                                    ' category, so it can hold only the domain, host, instance and
                                    ' time.
                                    objWbemObjectSet("Time Stamped Recorded") = DateTime.Now()
                                    objWbemObjectSet.Update()
                                Next
                            Next
                        End If
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            CloseRecordset(objWbemObjectSet, True)
                        Else
                            CloseRecordsetEx(objWbemObjectSet)
                        End If
                    End If

                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseConnection(objWbemServices)
                    Else
                        CloseDBConnectionEx(objWbemServices)
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "MonitorHostProcessor", "")
            ' Closes the store opened before the failure, since the normal close steps are
            ' skipped. Rows already updated stay written.
            CloseMonitorStore(objWbemObjectSet, objWbemServices)
        End Try
    End Sub

    Private Sub MonitorHostNetwork(ByVal strDatabaseName As String, ByVal strHostName As String, ByVal strDomainName As String, ByVal strScheduleDBName As String)
        Dim objPerformanceCounter As PerformanceCounterCategory
        Dim objValue As String()
        Dim lstValue As New ArrayList
        Dim iCount As Integer
        Dim objWbemServices As Object = Nothing
        Dim objWbemObjectSet As Object = Nothing
        Dim blnDBOpen As Boolean = False
        Dim objPc As PerformanceCounter
        Dim iInstanceCount As Integer 'added to handle the instance count for network and storage
        Dim i As Integer
        Dim iLoginAttempts As Integer
        Dim lngConnectionTime As Long
        lngConnectionTime = 0
        Dim blnRecordSet As Boolean = False

        Try
            ' A host that does not answer is skipped silently. Otherwise the database choice
            ' matches the memory routine, using the _tblHostMonitorNetwork table.
            If IsHostPinging(strHostName, lngConnectionTime) Then
                If (ADConnectionManager.BackEndDatabase = 0) Then
                    strDatabaseName = ""
                    strDatabaseName = GetDBName(strHostName, "DataCollector", CurrentPath("", True))
                    blnDBOpen = OpenConnection(objWbemServices, strDatabaseName)
                    blnRecordSet = OpenRecordSet(objWbemObjectSet, "select * from tblHostMonitorNetwork where 1=2", objWbemServices, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                Else
                    blnDBOpen = OpenDBConnectionEx(objWbemServices, strDatabaseName)
                    blnRecordSet = OpenRecordsetEx(objWbemServices, objWbemObjectSet, "select * from " & GetSQLTablePrefixNameForMonitor("DataCollector") & TaskName & "_tblHostMonitorNetwork where 1=2")
                End If

                If blnDBOpen Then
                    If blnRecordSet Then
                        Dim DictNetwork As New Dictionary(Of String, String)
                        ' Each instance of the "Network Interface" category on the remote host
                        ' gets its own row.
                        objPerformanceCounter = New PerformanceCounterCategory("Network Interface", strHostName)
                        objValue = objPerformanceCounter.GetInstanceNames()
                        ' Same dictionary shape as for memory: counter name as key, category name
                        ' as value.
                        GetCountersVariablesFromDB(strScheduleDBName, strDomainName, strHostName, "Host Network", TaskName, DictNetwork)
                        ' With no network interface instances, the category's counters go into
                        ' lstValue and nothing is written to the table.
                        If objValue.Length = 0 Then
                            lstValue.AddRange(objPerformanceCounter.GetCounters())
                        Else
                            ' For example, two interfaces and three selected counters give two
                            ' rows and six counter objects. Any zero readings add a 50 ms pause
                            ' and a second read each.
                            For iInstanceCount = 0 To objValue.Length - 1
                                Dim PC As PerformanceCounter = Nothing
                                Dim fechedValue As Single = 0.0
                                ' The check is repeated for each instance; an empty dictionary
                                ' means no rows at all.
                                If DictNetwork.Count > 0 Then
                                    objWbemObjectSet.AddNew()
                                    objWbemObjectSet("Domain Name") = strDomainName
                                    objWbemObjectSet("Host Name") = strHostName
                                    objWbemObjectSet("Instance Name") = objValue(iInstanceCount).ToString()
                                    For Each key As String In DictNetwork.Keys
                                        Dim str As String = ""
                                        DictNetwork.TryGetValue(key, str)
                                        ' Unlike the memory routine, each counter is opened for
                                        ' the current interface instance.
                                        PC = New PerformanceCounter(str, key, objValue(iInstanceCount), strHostName)
                                        fechedValue = PC.NextValue
                                        'If value is 0 then again trying to fetch a new value because counter is returing 0 at first go
                                        If (fechedValue = 0.0) Then
                                            System.Threading.Thread.Sleep(50)
                                            fechedValue = PC.NextValue()
                                        End If
                                        PC.Dispose()
                                        ' Column names follow the same dot-removal rule, so the
                                        ' network table's columns must match the counter names
                                        ' without dots.
                                        If (key.Contains(".")) Then
                                            key = key.Replace(".", "")
                                        End If
                                        Dim cnvrVal As Double = CDbl(fechedValue)
                                        objWbemObjectSet(key) = cnvrVal
                                    Next
                                    objWbemObjectSet("Time Stamped Recorded") = DateTime.Now
                                    ' Each interface's row is written as soon as its counters are
                                    ' read, so a later failure keeps the rows already updated.
                                    objWbemObjectSet.Update()
                                End If
                            Next
                        End If
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            CloseRecordset(objWbemObjectSet, True)
                        Else
                            CloseRecordsetEx(objWbemObjectSet)
                        End If
                    End If
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseConnection(objWbemServices)
                    Else
                        CloseDBConnectionEx(objWbemServices)
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "MonitorHostNetwork", "")
            ' Releases the recordset and connection after a failure, because the close steps in
            ' the normal path are never reached.
            CloseMonitorStore(objWbemObjectSet, objWbemServices)
        End Try
    End Sub
#End Region
End Class
