' Holds live performance readings for a selected host and virtual machine and rebuilds a tree of
' scheduled tasks. Each objTimer tick calls CallCollect, which walks the category names in
' lstReport. For each name, PopulateInfoCollect finds the collector store for the configured
' backend and hands the matching dictionary to a Collect routine. TaskName, SelectedHost and
' SelectedVM must be set before ticks arrive, because every collection reads them.
' FillTreeWithTasks reads the schedule table, checks each task against the Windows Task Scheduler,
' and deletes the database rows of tasks that are no longer registered there.
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.VimManager
Imports mGloblive
Imports Pelvera.Hyper_V.MonitorAnalyzer.AppHandler
Partial Public Class LiveReport
    Inherits System.Windows.Controls.UserControl

#Region "Source File Name"
    Private Const strSourceFile As String = "Live Performance Data-Window"
#End Region

#Region "Variable Declarations"

#Region "Variables"    
    ''' <summary>
    ''' Each report category has its own dictionary, and PopulateInfoCollect passes only the
    ''' matching one to that category's Collect routine.
    ''' </summary>
    Public lstHostMemory As New Dictionary(Of String, String)
    Public lstHostProcessor As New Dictionary(Of String, String)
    Public lstHostNetwork As New Dictionary(Of String, String)
    Public lstHostStorage As New Dictionary(Of String, String)
    Public lstVMMemory As New Dictionary(Of String, String)
    Public lstVMProcessor As New Dictionary(Of String, String)
    Public lstVMNetwork As New Dictionary(Of String, String)
    Public lstVMStorage As New Dictionary(Of String, String)
    Public lstVMSummary As New Dictionary(Of String, String)
    ''' <summary>
    ''' CallCollect reads these category names in order. Each name must exactly match a Case label
    ''' in PopulateInfoCollect, or that entry does nothing.
    ''' </summary>
    Public lstReport As New List(Of String)
    Public WaitTime As TimeSpan
    Public lstHost As New Dictionary(Of String, String)
    Private intSeconds As Integer = 5
    Public Property lstVm As List(Of String)
    Dim objTimer As System.Windows.Threading.DispatcherTimer
    Dim WithEvents tmrUpdater As System.Windows.Forms.Timer
    Public blnFormExist As Boolean
    ''' <summary>
    ''' Checked on every timer tick. Once it is True, the next tick stops objTimer instead of
    ''' collecting, so a stop takes effect one tick later.
    ''' </summary>
    Dim IsStop As Boolean = False
    Dim lblTaskName As String
    Dim lblSHost As String
    Dim lblSVM As String
    ''' <summary>
    ''' These fields back the H*Stats and VM*Stats properties below.
    ''' </summary>
    Private mHostMemoryStats As ChartCollection(Of CollectorSample)
    Private mVMMemoryStats As ChartCollection(Of CollectorSample)
    Private mHostProcessorStats As ChartCollection(Of CollectorSample)
    Private mHostNetworkStats As ChartCollection(Of CollectorSample)
    Private mHostStorageStats As ChartCollection(Of CollectorSample)
    Private mVMProcessorStats As ChartCollection(Of CollectorSample)
    Private mVMNetworkStats As ChartCollection(Of CollectorSample)
    Private mVMStorageStats As ChartCollection(Of CollectorSample)
    Private dblCurrentValue As Double
    Private lngCurPosition As Integer = 0
    Private strNetworkNameHostPf As String = ""
    Dim WithEvents objBackGroundWorker As System.ComponentModel.BackgroundWorker
    Dim WithEvents objtmrBackGroundWorker As System.ComponentModel.BackgroundWorker
    Private strHostXML As String
    Public TimeInterval As Integer
    Public TimeUnit As String
    Public DHost As Dictionary(Of String, String)
    Public DVM As Dictionary(Of String, String)
    Dim iMonitorTime As Integer = 0


    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Host and VM chart series are exposed as plain get/set pairs over the m* fields, with no
    ''' validation.
    ''' </summary>
    Public Property HMemoryStats As ChartCollection(Of CollectorSample)
        Get
            Return mHostMemoryStats
        End Get
        Set(value As ChartCollection(Of CollectorSample))
            mHostMemoryStats = value
        End Set
    End Property
    Public Property HProcessorStats As ChartCollection(Of CollectorSample)
        Get
            Return mHostProcessorStats
        End Get
        Set(value As ChartCollection(Of CollectorSample))
            mHostProcessorStats = value
        End Set
    End Property
    Public Property HNetworkStats As ChartCollection(Of CollectorSample)
        Get
            Return mHostNetworkStats
        End Get
        Set(value As ChartCollection(Of CollectorSample))
            mHostNetworkStats = value
        End Set
    End Property
    Public Property HStorageStats As ChartCollection(Of CollectorSample)
        Get
            Return mHostStorageStats
        End Get
        Set(value As ChartCollection(Of CollectorSample))
            mHostStorageStats = value
        End Set
    End Property
    Public Property VMMemoryStats As ChartCollection(Of CollectorSample)
        Get
            Return mVMMemoryStats
        End Get
        Set(value As ChartCollection(Of CollectorSample))
            mVMMemoryStats = value
        End Set
    End Property
    Public Property VMProcessorStats As ChartCollection(Of CollectorSample)
        Get
            Return mVMProcessorStats
        End Get
        Set(value As ChartCollection(Of CollectorSample))
            mVMProcessorStats = value
        End Set
    End Property
    Public Property VMNetworkStats As ChartCollection(Of CollectorSample)
        Get
            Return mVMNetworkStats
        End Get
        Set(value As ChartCollection(Of CollectorSample))
            mVMNetworkStats = value
        End Set
    End Property
    Public Property VMStorageStats As ChartCollection(Of CollectorSample)
        Get
            Return mVMStorageStats
        End Get
        Set(value As ChartCollection(Of CollectorSample))
            mVMStorageStats = value
        End Set
    End Property

    ''' <summary>
    ''' In Access mode this feeds GetCollectorFilePath, so it decides which collector file is read.
    ''' </summary>
    Public Property TaskName As String
        Get
            Return lblTaskName
        End Get
        Set(value As String)
            lblTaskName = value
        End Set
    End Property
    Public Property TaskStatus As String
    ''' <summary>
    ''' CallCollect passes this to every Collect routine, for both host and VM categories.
    ''' </summary>
    Public Property SelectedHost As String
        Get
            Return lblSHost
        End Get
        Set(value As String)
            lblSHost = value
        End Set
    End Property
    ''' <summary>
    ''' Only the VM categories pass this on; the host categories never read it.
    ''' </summary>
    Public Property SelectedVM As String
        Get
            Return lblSVM
        End Get
        Set(value As String)
            lblSVM = value
        End Set
    End Property
    ''' <summary>
    ''' Collects with display enabled on each tick until IsStop is set.
    ''' </summary>
    Private Sub objTimer_Tick(sender As Object, e As EventArgs)
        If IsStop = False Then
            CallCollect(True)
        Else
            objTimer.Stop()
        End If
    End Sub


    ''' <summary>
    ''' Runs the categories one after another on the calling thread. An exception in one category is
    ''' caught inside PopulateInfoCollect, so the later categories still run.
    ''' </summary>
    Private Sub CallCollect(ByVal blnDispaly As Boolean)
        Dim vc As String


        ' If lstReport is empty, a tick collects nothing.
        For Each vc In lstReport
            PopulateInfoCollect(vc, SelectedHost, blnDispaly)
        Next


    End Sub
    ''' <summary>
    ''' The store location is recomputed on every call. If the backend is neither Access nor MSSQL,
    ''' the path keeps its initial value and is still passed on.
    ''' </summary>
    Private Sub PopulateInfoCollect(ByVal [Ctype] As String, ByVal shost As String, ByVal blnDispaly As Boolean)
        Dim strLogModeFilePath As String = ""
        Try
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.Access Then
                ' For example, with TaskName "Daily" and CurrentPath("") returning "base\", the
                ' file read is "base\Daily_HyperVCollector.lst".
                strLogModeFilePath = GetCollectorFilePath(TaskName, "DataCollector", CurrentPath(""))
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSSQL Then
                strLogModeFilePath = GObj_Monitor_DataHandler.SingleSQLDbName("DataCollector")
            End If


            ' The category string is compared exactly. The VM cases also pass SelectedVM, while
            ' the host cases pass only the host.
            Select Case [Ctype]
                Case "Host Memory"
                    CollectHostMemory(strLogModeFilePath, lstHostMemory, shost, blnDispaly)
                Case "Host Processor"
                    CollectHostProcessor(strLogModeFilePath, lstHostProcessor, shost, blnDispaly)
                Case "Host Network"
                    CollectHostNetwork(strLogModeFilePath, lstHostNetwork, shost, blnDispaly)
                Case "Host Storage"
                    CollectHostStorage(strLogModeFilePath, lstHostStorage, shost, blnDispaly)
                Case "VM Memory"
                    CollectVMMemory(strLogModeFilePath, SelectedVM, lstVMMemory, shost, blnDispaly)
                Case "VM Processor"
                    CollectVMProcessor(strLogModeFilePath, SelectedVM, lstVMProcessor, shost, blnDispaly)
                Case "VM Network"
                    CollectVMNetwork(strLogModeFilePath, SelectedVM, lstVMNetwork, shost, blnDispaly)
                Case "VM Storage"
                    CollectVMStorage(strLogModeFilePath, SelectedVM, lstVMStorage, shost, blnDispaly)
                Case "VM Summary"
                    CollectVMSummary(strLogModeFilePath, SelectedVM, lstVMSummary, shost, blnDispaly)
            End Select

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, strSourceFile, "CallCollect")
        End Try
    End Sub

 
    ''' <summary>
    ''' Joins path, task name and a fixed suffix without adding a separator, so path must already
    ''' end with one. There is no As clause, so the result is typed Object.
    ''' </summary>
    Private Function GetCollectorFilePath(ByVal strTaskName As String, ByVal file As String, ByVal path As String)
        Return path + strTaskName + "_HyperVCollector.lst"
    End Function
    ''' <summary>
    ''' Fills the table only when the connection exists and is already open; otherwise the table
    ''' comes back without rows. On an exception it logs the error and returns Nothing. The
    ''' connection is neither opened nor closed here, so the caller owns it.
    ''' </summary>
    Public Shared Function OpenDataTableWithQuery(ByVal query As String, ByRef objCn As SqlClient.SqlConnection, Optional ByVal callingFunction As String = "") As DataTable
        Dim dtData As New DataTable
        Dim objDataAdapter As SqlClient.SqlDataAdapter = Nothing

        Try
            If (objCn IsNot Nothing AndAlso objCn.State = ConnectionState.Open) Then
                objDataAdapter = New SqlClient.SqlDataAdapter(query, objCn)
                objDataAdapter.Fill(dtData)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, strSourceFile, "OpenDataTableWithQuery")
            dtData = Nothing
        Finally
            If (dtData IsNot Nothing) Then dtData.Dispose()
            If (objDataAdapter IsNot Nothing) Then objDataAdapter.Dispose()
        End Try
        Return dtData
    End Function


#End Region


#End Region


#Region "FillTreeWithTasks"

    ''' <summary>
    ''' On Error Resume Next lets failing COM calls fall through to the next statement. Err is
    ''' cleared before each check, so each check sees only the calls made since. The result is False
    ''' only when the Task Scheduler connection or root folder fails; every other path returns True.
    ''' </summary>
    Private Function FillTreeWithTasks() As Boolean
        On Error Resume Next
        Dim objCn As Object = Nothing
        Dim objRs As Object = Nothing
        Dim blnRes As Boolean = False
        Dim isSuccess As Boolean = False
        Dim strConn As String = String.Empty
        Dim lstTasks As New List(Of String)
        FillTreeWithTasks = True
        Err.Clear()
        Dim objTask As Object
        Dim objTaskService As Object
        Dim objTaskFolder As Object

        ' The Task Scheduler is reached through late-bound COM, and GetFolder("\") returns the
        ' root folder that all task lookups use.
        objTaskService = CreateObject("Schedule.Service")
        objTaskService.Connect()
        objTaskFolder = objTaskService.GetFolder("\")

        ' Connect to the scheduleer and get the root task folder
        If Err.Number <> 0 Then
            ' error occured.  Could not connect to the Task Scheduler or get root folder
            ' unlock treeview and report error.
            LockWindowUpdate(0)
            ' This exit happens before ParentNode is cleared, so the existing tree stays as it
            ' was.
            FillTreeWithTasks = False
            Call WriteToLog(Err.Number, Err.Description, "frmSchedule", "FillTreeWithTasks1")
            Exit Function
        End If

        'For updation / clearing existing items
        ParentNode.Items.Clear()
        ' Access uses ADO objects over the MonitorSchedule store, while MSSQL goes through the Ex
        ' helpers with a table-name prefix.
        If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.Access Then
            objCn = CreateObject("ADODB.Connection")
            objRs = CreateObject("ADODB.Recordset")
            blnRes = OpenConnection(objCn, GObj_Monitor_DataHandler.DbName("MonitorSchedule"))

            isSuccess = OpenRecordSet(objRs, "Select * From tblScheduleMain", objCn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClientBatch)
        ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSSQL Then
            blnRes = OpenDBConnectionEx(objCn, GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule"))
            strConn = GObj_Monitor_DataHandler.GetTableResName("MonitorSchedule")
            ' The table name is built as "[" + tables prefix + resource name + "tblScheduleMain]".
            isSuccess = OpenRecordsetEx(objCn, objRs, "Select * From [" + ADConnectionManager.GetSQLTablesName + strConn + "tblScheduleMain]")
        End If
        'Fetch Tasks created by Scheduler application from it's DB
        Dim intCnt As Integer = 0
        ' If the connection fails, the loop and recordset close are skipped, but the connection is
        ' still closed further down.
        If blnRes Then
            If isSuccess Then
                Do While Not objRs.EOF
                    ' A task name already listed skips only this row; later records are still read.
                    If lstTasks.Contains(objRs("TaskName").Value) Then
                        objRs.MoveNext()
                        Continue Do
                    End If
                    Err.Clear()
                    ' Err was cleared just before this call, so only a failed GetTask for this
                    ' name leads to the cleanup branch.
                    objTask = objTaskFolder.GetTask("\" & objRs("TaskName").Value)
                    'Scheduler application created Tasks does not exist in Task folder
                    ' Some Error occured during deleting/updating the 
                    ' delete Task details from Scheduler application DB
                    If Err.Number <> 0 Then
                        ' For example, a row named "Backup" with no matching task in the root
                        ' folder has its rows removed from the main, reports, schedules and
                        ' task-details tables, and no node is added for it.
                        If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.Access Then
                            Zap("tblScheduleMain", CurrentPath("ScheduleMonitor.lst"), "[TaskName]=" & Quotes(objRs("TaskName")))
                            Zap("tblScheduleReports", CurrentPath("ScheduleMonitor.lst"), "[TaskName]=" & Quotes(objRs("TaskName")))
                            Zap("tblSchedules", CurrentPath("ScheduleMonitor.lst"), "[TaskName]=" & Quotes(objRs("TaskName").Value))
                            Zap("tblScheduleTaskDetails", CurrentPath("ScheduleMonitor.lst"), "[TaskName]=" & Quotes(objRs("TaskName").Value))
                        ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSSQL Then
                            ZapSQLTable("[" + ADConnectionManager.GetSQLTablesName() + "MonitorInfotblScheduleMain]", ADConnectionManager.GetSQLDBName(), "[TaskName]=" & Quotes(objRs("TaskName")))
                            ZapSQLTable("[" + ADConnectionManager.GetSQLTablesName() + "MonitorInfotblScheduleReports]", ADConnectionManager.GetSQLDBName(), "[TaskName]=" & Quotes(objRs("TaskName")))
                            ZapSQLTable("[" + ADConnectionManager.GetSQLTablesName() + "MonitorInfotblSchedules]", ADConnectionManager.GetSQLDBName(), "[TaskName]=" & Quotes(objRs("TaskName").Value))
                            ZapSQLTable("[" + ADConnectionManager.GetSQLTablesName() + "MonitorInfotblScheduleTaskDetails]", ADConnectionManager.GetSQLDBName(), "[TaskName]=" & Quotes(objRs("TaskName").Value))
                        End If
                    Else
                        Err.Clear()
                        ' Err is cleared before this step so that the later check logs only
                        ' failures from reading the state or adding the node.
                        Dim strState As String = GetTaskState(objTask.State)
                        Call AddTaskNode(ParentNode, Trim(objRs("TaskName").Value), strState)
                        ' A name is recorded only after its task was found. A later row with the
                        ' same name, following a failed lookup, is therefore looked up and purged
                        ' again.
                        lstTasks.Add(objRs("TaskName").Value)
                        'For debugging purposes only
                        If Err.Number <> 0 Then
                            Call WriteToLog(Err.Number, Err.Description, "frmSchedule", "FillTreeWithTasks-2")
                        End If
                    End If
                    ' The recordset advances in both branches, so one bad row never stops the
                    ' scan.
                    objRs.MoveNext()
                Loop

            End If

            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.Access Then
                CloseRecordset(objRs, True)
            Else
                CloseRecordsetEx(objRs)
            End If
        End If

        If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.Access Then
            CloseConnection(objCn)
        Else
            CloseDBConnectionEx(objCn)
        End If

        ' Expands the first node of tvwEnterprise so its children are visible after the refresh.
        If tvwEnterprise.Items.Count > 0 Then
            tvwEnterprise.Items(0).Expand()
        End If

        objTask = Nothing
        objTaskService = Nothing

        Return FillTreeWithTasks
    End Function
    ''' <summary>
    ''' Maps Task Scheduler state codes 0 to 4 to labels. Any other value returns an empty string,
    ''' which AddTaskNode receives as the state.
    ''' </summary>
    Private Function GetTaskState(ByVal taskState)
        Dim func = ""
        Select Case taskState
            Case "0"
                func = "Unknown"
            Case "3"
                func = "Ready"
            Case "2"
                func = "Queued"
            Case "4"
                func = "Running"
            Case "1"
                func = "Disabled"
        End Select
        Return func
    End Function
#End Region

End Class
