Imports System.IO
Imports System.Windows
Imports System.Xml.Linq

''' <summary>
''' The members of the performance collector wizard that its other pieces call and that stand
''' nowhere else: the page steps, the task name check, the rows the monitor schedule runner
''' (HyperVMonitorSchedule.exe) reads for the task, and the task definition parsing of an edit.
''' </summary>
Partial Public Class DataCollector
    Inherits System.Windows.Window

    ''' <summary>How long Windows keeps a credential (CREDENTIAL.Persist).</summary>
    Private Enum CredentialsPersistence As UInteger
        CRED_PERSIST_SESSION = 1
        CRED_PERSIST_LOCAL_MACHINE = 2
        CRED_PERSIST_ENTERPRISE = 3
    End Enum

    ' Task-detail rows already written by this Finish, as "task|host|vm".
    Private ReadOnly m_SavedTaskRows As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

#Region "Wizard steps"
    ''' <summary>Hands the wizard's pages to the page fields the step code reads.</summary>
    Private Sub Pgtransmission()
        VpgHostSelection = pgAdditionalHosts
        VpgDataCollectorSettings = PgDataCollectorSettings
        VpgCollectorSummary = pgMasterScheduleViewer
        m_objDataCollectorSettings = PgDataCollectorSettings
        m_objCollectorSummary = pgMasterScheduleViewer
        PgDataCollectorSettingsinsta = PgDataCollectorSettings
        uptExportSettings = PgDataCollectorSettings
        gobjhostselect = pgAdditionalHosts
        ' The schedule the settings page keeps (the months dialog may replace it), and the task an edit replaces.
        m_DataCollectionInfo = PgDataCollectorSettings.objScheduleInfo
        m_ScheduleInfo = PgDataCollectorSettings.objScheduleInfo
        m_ScheduleName = gTaskSettings.TaskName
        VnuPage = intCurrentControl
    End Sub

    ''' <summary>
    ''' Moves to page intCurrentControl through ToggleFrames, which checks the page being left; a
    ''' failed check keeps the earlier page. The hosts and counters chosen on page 1 are kept for
    ''' the Finish step.
    ''' </summary>
    Private Sub UpdateUI()
        Pgtransmission()
        ToggleFrames()
        intCurrentControl = VnuPage
        gintstep = intCurrentControl
        If HostlistWithCrds IsNot Nothing Then dicHostCred = HostlistWithCrds
        If CounterTable IsNot Nothing Then dtDatacollectorInfo = CounterTable
        UpdateButtonStatus()
    End Sub

    Private Sub UpdateButtonStatus()
        btnprev.IsEnabled = intCurrentControl > 1
        btnNext.Content = If(intCurrentControl = intTotalControls, "_Finish", "_Next")
        VnuPage = intCurrentControl
        AlignMarkerImage()
        SetStyleClass()
    End Sub

    ''' <summary>Back button: shows the previous page without checking the current one.</summary>
    Private Sub loadpage()
        intCurrentControl = CShort(Math.Max(1, CInt(gintstep)))
        gintstep = intCurrentControl
        Select Case intCurrentControl
            Case 1
                Me.Frame1.Navigate(pgAdditionalHosts)
            Case 2
                Me.Frame1.Navigate(PgDataCollectorSettings)
            Case Else
                Me.Frame1.Navigate(pgMasterScheduleViewer)
        End Select
        UpdateButtonStatus()
    End Sub

    Private Sub AlignMarkerImage()
        m_piPage = VnuPage
        ShowWizardStepName()
    End Sub

    Private Sub SetStyleClass()
        ShowWizardStepDescription()
    End Sub

    ''' <summary>Summary page: the schedule in words.</summary>
    Private Sub ConstructHistoricalSummaryDataGrid()
        ShowFinishSummary()
    End Sub

    ''' <summary>Summary page: the counters chosen for each host and VM.</summary>
    Private Sub ConstructCollectorSummaryDataGrid()
        If CounterTable IsNot Nothing Then VpgCollectorSummary.lstSelectedCounters.ItemsSource = CounterTable.DefaultView
    End Sub
#End Region

#Region "Task name"
    ''' <summary>
    ''' A task name must be usable as a file name; a new task must not take the name of a task the
    ''' scheduler already has. An empty name is told as Finish tells it, since the step to the
    ''' summary goes back without a message.
    ''' </summary>
    Private Function IsvalidTaskName(ByVal strName As String, ByVal strMode As String) As Boolean
        If String.IsNullOrEmpty(strName) Then
            MsgBox("Enter a Task Name", MsgBoxStyle.Information, "SELLETO")
            Return False
        End If
        If strName.IndexOfAny(Path.GetInvalidFileNameChars()) <> -1 Then Return False
        If strMode <> "Edit" AndAlso mGlob.IsTaskExist(strName) Then Return False
        Return True
    End Function
#End Region

#Region "Task rows"
    ''' <summary>The distinct VMs chosen for a host (rows of the host with a VM name).</summary>
    Private Sub GetVMCollInDataSet(ByRef lstVMs As List(Of String), ByVal strHost As String, ByVal dtCounters As DataTable)
        For Each dr As DataRow In dtCounters.Select("HostName ='" & strHost.Replace("'", "''") & "' AND VMName <> ''")
            If Not lstVMs.Contains(CStr(dr("VMName"))) Then lstVMs.Add(CStr(dr("VMName")))
        Next
    End Sub

    ''' <summary>The distinct VMs chosen under strFilterHost for the host strHost collects from.</summary>
    Private Sub GetFilterVMCollInDataSet(ByRef lstVMs As List(Of String), ByVal strHost As String, ByVal strFilterHost As String, ByVal dtCounters As DataTable)
        GetVMCollInDataSet(lstVMs, strFilterHost, dtCounters)
    End Sub

    ''' <summary>
    ''' Records a VM of the task in tblScheduleTaskDetails, once per task, host and VM.
    ''' </summary>
    Private Sub SaveDataCollectorVMDetails(ByVal strTask As String, ByVal strVM As String, ByVal strCredentials As String, ByVal strHost As String, ByVal strFilterHost As String, ByVal blnHostCollected As Boolean, ByVal blnScanProfile As Boolean)
        If m_SavedTaskRows.Add(strTask & "|" & strHost & "|" & strVM) Then
            AddTaskDetailsRow(strTask, strHost, strVM, blnScanProfile)
        End If
    End Sub

    ''' <summary>
    ''' Adds the rows of a host or VM of the task to the monitor schedule database, one per monitor
    ''' report chosen for it ([Report Name], which the live view collects by).
    ''' </summary>
    Private Sub AddTaskDetailsRow(ByVal strTask As String, ByVal strHost As String, ByVal strVM As String, ByVal blnScanProfile As Boolean)
        Dim ocn As Object = Nothing
        Dim ors As Object = Nothing
        Dim bstatus As Boolean
        Dim strRepName As String = String.Empty
        Dim strDomain As String = String.Empty
        Try
            If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
                ocn = CreateObject("ADODB.Connection")
                bstatus = mGloblive.OpenConnection(ocn, gobj_Monitor_DataHandler.DbName("MonitorSchedule"))
            Else
                bstatus = OpenDBConnectionEx(ocn, gobj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule"))
                strRepName = gobj_Monitor_DataHandler.GetTableResName("MonitorSchedule")
            End If
            If Not bstatus Then Exit Sub
            If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
                ors = CreateObject("ADODB.Recordset")
                bstatus = OpenRecordSet(ors, "Select * from tblScheduleTaskDetails where 1=2", ocn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
            Else
                bstatus = OpenRecordsetEx(ocn, ors, "Select * from [" & ADConnectionManager.GetSQLTablesName() & strRepName & "tblScheduleTaskDetails] where 1=2")
            End If
            If bstatus Then
                pgAdditionalHosts.HostDomains.TryGetValue(strHost, strDomain)
                Dim lstReports As New List(Of String)
                If String.IsNullOrEmpty(strVM) Then GetSelectedReportForHost(lstReports, strHost, dtDatacollectorInfo) Else GetSelectedReportForVM(lstReports, strHost, strVM, dtDatacollectorInfo)
                For Each strReport As String In lstReports
                    ors.AddNew()
                    ors("TaskName") = strTask
                    ors("Report Name") = strReport
                    ors("Domain Name") = strDomain
                    ors("Host Name") = strHost
                    ors("VM Name") = strVM
                    ors("IsHostResource") = IIf(String.IsNullOrEmpty(strVM), "Y", "N")
                    ors("IsScanProfile") = IIf(blnScanProfile, "Y", "N")
                    ors.Update()
                Next
                If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then CloseRecordset(ors, True) Else CloseRecordsetEx(ors)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, tsVirtualizationHost, "AddTaskDetailsRow")
        Finally
            If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then CloseConnection(ocn) Else CloseDBConnectionEx(ocn)
        End Try
    End Sub

    ''' <summary>Drops the task's earlier host/VM rows (an edited task is written afresh).</summary>
    Private Sub ClearTaskDetailsRows(ByVal strTask As String)
        Dim ocn As Object = Nothing
        Dim bstatus As Boolean
        Dim strRepName As String = String.Empty
        Try
            If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
                ocn = CreateObject("ADODB.Connection")
                bstatus = mGloblive.OpenConnection(ocn, gobj_Monitor_DataHandler.DbName("MonitorSchedule"))
            Else
                bstatus = OpenDBConnectionEx(ocn, gobj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule"))
                strRepName = gobj_Monitor_DataHandler.GetTableResName("MonitorSchedule")
            End If
            If bstatus Then
                Dim cmd As Object = CreateObject("ADODB.Command")
                cmd.ActiveConnection = ocn
                cmd.CommandText = "Delete from [" & ADConnectionManager.GetSQLTablesName() & strRepName & "tblScheduleTaskDetails] where [TaskName] = ?"
                cmd.Parameters.Append(cmd.CreateParameter("TaskName", 200, 1, 255, strTask))
                cmd.Execute()
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, tsVirtualizationHost, "ClearTaskDetailsRows")
        Finally
            If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then CloseConnection(ocn) Else CloseDBConnectionEx(ocn)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the task for the monitor schedule runner: its name, hosts with credentials, chosen
    ''' counters, the hosts themselves and the collection interval.
    ''' </summary>
    Private Sub CreateScheduler(ByVal strTask As String, ByVal intInterval As Integer, ByVal strUnits As String, ByVal blnAtStartup As Boolean)
        SaveTaskInDB(strTask)
        hostCredential = dicHostCred
        hostTasks = pgAdditionalHosts.HostDomains
        SaveHostToDB(strTask)
        Gbl_DtData = dtDatacollectorInfo
        SaveCounterToDB(strTask)
        For Each strHost As String In dicHostCred.Keys
            If m_SavedTaskRows.Add(strTask & "|" & strHost & "|") Then AddTaskDetailsRow(strTask, strHost, "", False)
        Next
        SaveIntervalForScheduleInDB(strTask, intInterval, strUnits, blnAtStartup)
    End Sub

    ''' <summary>
    ''' Ping check of a VM end point named in the VM details; an unreachable one is logged, since
    ''' collection from it will fail.
    ''' </summary>
    Private Function CheckIsEndPointAvailable(ByVal strHost As String, ByVal strEndPoint As String, ByVal strVM As String) As Boolean
        Try
            Using objPing As New System.Net.NetworkInformation.Ping()
                If objPing.Send(strEndPoint, 2000).Status = System.Net.NetworkInformation.IPStatus.Success Then Return True
            End Using
        Catch ex As Exception
        End Try
        WriteToLog(0, "End point '" & strEndPoint & "' of VM '" & strVM & "' on host '" & strHost & "' is not reachable.", tsVirtualizationHost, "CheckIsEndPointAvailable")
        Return False
    End Function
#End Region

#Region "Task options"
    ' Options of each collector task, one row per task (TaskName, Status, PurgeData, SendMail).
    Private Const TASK_OPTIONS_FILE As String = "MonitorTaskOptions.XML"

    ''' <summary>A new task starts as "Ready".</summary>
    Private Sub CheckSetTaskStatusSettings(ByVal strTask As String)
        SetTaskOption(strTask, "Status", "Ready")
    End Sub

    ''' <summary>The wizard offers no purge, so the task keeps its collected data ("N").</summary>
    Private Sub CheckSetTaskPurgeDataSettings(ByVal strTask As String)
        SetTaskOption(strTask, "PurgeData", "N")
    End Sub

    ''' <summary>The task mails its results when the suite's mail settings are saved.</summary>
    Private Sub CheckSetTaskMailSettings(ByVal strTask As String)
        SetTaskOption(strTask, "SendMail", IIf(File.Exists(Hyper_V_Suite_Common.mGlob.CurrentPath("EmailSettings.xml", True)), "Y", "N"))
    End Sub

    Private Sub SetTaskOption(ByVal strTask As String, ByVal strOption As String, ByVal strValue As String)
        Dim strFile As String = Hyper_V_Suite_Common.mGlob.CurrentPath(TASK_OPTIONS_FILE, True)
        Dim ds As New DataSet("TaskOptions")
        Try
            If File.Exists(strFile) Then ds.ReadXml(strFile)
            If ds.Tables.Count = 0 Then ds.Tables.Add("Task Options").Columns.Add("TaskName")
            Dim dt As DataTable = ds.Tables(0)
            If Not dt.Columns.Contains(strOption) Then dt.Columns.Add(strOption)
            Dim rows() As DataRow = dt.Select("TaskName = '" & strTask.Replace("'", "''") & "'")
            Dim dr As DataRow = If(rows.Length > 0, rows(0), dt.Rows.Add(strTask))
            dr(strOption) = strValue
            ds.WriteXml(strFile)
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, tsVirtualizationHost, "SetTaskOption")
        End Try
    End Sub
#End Region

#Region "Reports and task definition"
    ''' <summary>The monitor reports a counter's Attributes can name (see GetTableName).</summary>
    Private Sub GetHostReportList(ByRef lstReports As List(Of String))
        lstReports.AddRange(New String() {"Host Memory", "Host Processor", "Host Network", "Host Storage",
                                          "VM Memory", "VM Processor", "VM Network", "VM Storage", "VM Summary"})
    End Sub

    Private Function UTCToLocal(ByVal varUtc As Object) As Date
        Return DateTime.SpecifyKind(CDate(varUtc), DateTimeKind.Utc).ToLocalTime()
    End Function

    ''' <summary>
    ''' Reads one schedule of a calendar trigger (Task Scheduler XML): the months, the week days,
    ''' the weeks of the month and the days of the month it names, each as a "|"-ended list.
    ''' </summary>
    Private Sub ParseTaskDefinitionText(ByVal strTrigger As String, ByVal strSchedule As String, ByRef strMonths As String, ByRef strWeekDays As String, ByRef strWeeks As String, ByRef strDays As String)
        strMonths = "" : strWeekDays = "" : strWeeks = "" : strDays = ""
        Try
            Dim xSchedule As XElement = XElement.Parse(strTrigger).DescendantsAndSelf().FirstOrDefault(Function(x) x.Name.LocalName = strSchedule)
            If xSchedule Is Nothing Then Exit Sub
            For Each x As XElement In xSchedule.Elements()
                Select Case x.Name.LocalName
                    Case "Months"
                        For Each m As XElement In x.Elements() : strMonths &= m.Name.LocalName & "|" : Next
                    Case "DaysOfWeek"
                        For Each d As XElement In x.Elements() : strWeekDays &= d.Name.LocalName & "|" : Next
                    Case "Weeks"
                        For Each w As XElement In x.Elements() : strWeeks &= w.Value & "|" : Next
                    Case "DaysOfMonth"
                        For Each d As XElement In x.Elements() : strDays &= d.Value & "|" : Next
                End Select
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, tsVirtualizationHost, "ParseTaskDefinitionText")
        End Try
    End Sub
#End Region

End Class
