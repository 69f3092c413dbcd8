Imports Hyper_V_Suite_Common
Imports Pelvera.Windows.Application.Schedule

''' <summary>
''' A monitor task saved as the UI's collector wizard saves it on Finish (009 DataCollector, a WPF
''' window: its steps through the classes it calls, the analyzer's DataHandler pointed at the data
''' folder as the UI's start sets it, 010's recordset helpers and PelveraTaskScheduler), then run by
''' the runner behind its licence check.
''' </summary>
Public Class WizardTaskTests

    Private Shared ReadOnly VMs() As String = {"WEB01", "SQL01"}
    Private Shared ReadOnly SummaryCounters() As String = {"CPU Usage %", "Maximum Memory (MB)", "Assigned Memory (MB)"}

    ''' <summary>One row added through an updatable recordset, as the wizard's Save steps add theirs.</summary>
    Private Shared Sub AddRow(ByVal db As String, ByVal table As String, ByVal ParamArray fieldsAndValues() As Object)
        Dim cn As Object = CreateObject("ADODB.Connection")
        Assert.True(mGlob.OpenConnection(cn, db))
        Dim rs As Object = CreateObject("ADODB.Recordset")
        Assert.True(mGlob.OpenRecordSet(rs, "Select * from " & table & " where 1=2", cn, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient))
        rs.AddNew()
        For i As Integer = 0 To fieldsAndValues.Length - 1 Step 2
            rs(fieldsAndValues(i)) = fieldsAndValues(i + 1)
        Next
        rs.Update()
        mGlob.CloseRecordset(rs, True)
        mGlob.CloseConnection(cn)
    End Sub

    ''' <summary>btnNext_Click on Finish: collector tables, the task's rows, MonitorSchedules.XML, CreateSchedule.</summary>
    Private Shared Sub FinishWizard(ByVal task As String, ByVal host As String)
        Dim handler As New Hyper_V_Suite_Monitor_Analyzer.DataHandler With {.GStr_Path = mGlob.CurrentPath("", True), .GstrTaskName = task, .GStr_Host = host}
        handler.CheckDb("MonitorSchedule")
        handler.CheckDb("DataCollector")
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & handler.DbName("DataCollector"))
        ' FormTableCreateQueryForMDB for the "VM Summary" area.
        cn.Execute("Create Table [tblVMSummaryMonitor]([Domain Name] Text(255), [Host Name] Text(255),[VM Name] Text(255),[Time Stamped Recorded] Date,[Hard Disk Name] memo," &
                   String.Join(",", SummaryCounters.Select(Function(c) "[" & c & "] Double")) & ")", , 128)
        cn.Close()
        Dim db As String = handler.DbName("MonitorSchedule")
        AddRow(db, "[tblScheduleMain]", "TaskName", task)
        AddRow(db, "tblHostsCredential", "TaskName", task, "Domain Name", "WORKGROUP", "Host Name", host, "User Name", "hvadmin", "Password", "Stand-in#1", "IsLocal", "N")
        For Each vm In VMs
            AddRow(db, "tblScheduleTaskDetails", "TaskName", task, "Report Name", "VM Summary", "Domain Name", "WORKGROUP", "Host Name", host, "VM Name", vm, "IsHostResource", "N", "IsScanProfile", "N")
            For Each counter In SummaryCounters
                AddRow(db, "tblSelectedCounters", "Task Name", task, "Domain Name", "WORKGROUP", "Host Name", host, "VM Name", vm, "Counter Name", "VM Summary",
                       "Counter Variable", counter, "Counters", "VM Summary ", "Counter Path", "\\" & host & "\VM Summary(*)\" & counter)
            Next
        Next
        AddRow(db, "tblScheduleInterval", "TaskName", task, "Unit", "Seconds", "Interval", 1, "IsSystemStartup", "N")
        mGlob.CheckandCreateTaskSettings(mGlob.CurrentPath("MonitorSchedules.XML", True), task, "MDB", False, 0)
        ScheduleTaskSettings.ScheduleTaskRunnerAbsolutePath = Application.StartupPath & "\HyperVMonitorSchedule.exe"
        ScheduleTaskSettings.AssociateProductScheduleHandle("HyperVSuiteScheduleMgr.JobScheduler", "HyperVSuiteScheduleMgrLIB_1286")
        Dim schedule As New ScheduleTaskSettings With {.ScheduleTaskName = task, .UserName = Environment.UserName, .Password = ".", .ScheduleRunType = ScheduleTaskRunType.Daily, .DaysInterval = 1, .StartTime = "09:00"}
        schedule.SaveScheduleSettings()
    End Sub

    <Fact>
    Public Sub ATaskSavedByTheWizardIsCollectedByTheRunnerIntoTheReportTables()
        Using task As New MonitorTask("Wizard")
            FinishWizard(task.Name, MonitorTask.ThisHost)

            Dim service As Object = CreateObject("Schedule.Service")
            service.Connect()
            Dim action As Object = service.GetFolder("\").GetTask(task.Name).Definition.Actions(1)
            Assert.EndsWith("HyperVMonitorSchedule.exe", CStr(action.Path))
            Assert.Equal(task.Name, CStr(action.Arguments))
            ' The runner itself stops at its licence check here: the task is held running as Task Scheduler holds it while the runner works.
            Dim scheduled As Object = task.RegisterRunning()
            Dim runner As New Runner
            Assert.True(runner.Start(task.Name))
            Dim collector As String = mGlob.CurrentPath("Wizard_HyperVCollector.lst", True)
            Dim sql As String = "select [Domain Name],[VM Name],[Hard Disk Name],[Time Stamped Recorded],[Maximum Memory (MB)] from tblVMSummaryMonitor where [Host Name] = " & mGlob.Quotes(MonitorTask.ThisHost)
            Dim deadline As Date = Now.AddSeconds(60)
            Do While task.Rows(collector, sql).Select(Function(r) r("Time Stamped Recorded")).Distinct().Count() < 4 AndAlso Now < deadline
                Thread.Sleep(250)
            Loop
            scheduled.Stop(0)
            Assert.True(runner.Closed.Wait(TimeSpan.FromSeconds(30)))

            Dim rows = task.Rows(collector, sql)
            Assert.Equal(VMs.OrderBy(Function(v) v), rows.Select(Function(r) r("VM Name")).Distinct().OrderBy(Function(v) v))
            Assert.All(VMs, Sub(vm) Assert.True(rows.Where(Function(r) r("VM Name") = vm).Select(Function(r) r("Time Stamped Recorded")).Distinct().Count() >= 2))
            Assert.All(rows, Sub(r)
                                 Assert.Equal("WORKGROUP", r("Domain Name"))
                                 Assert.NotEqual("", r("Maximum Memory (MB)"))
                             End Sub)
        End Using
    End Sub

End Class
