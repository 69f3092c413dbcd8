Imports Hyper_V_Suite_Common

''' <summary>
''' A monitor task as the UI leaves it for the runner, in a fresh data folder with the Access back
''' end: its row in MonitorSchedules.XML, its settings in the MonitorInfo tables of
''' ScheduleMonitor.lst (made by the analyzer's DataHandler) and, when registered, its task in the
''' Task Scheduler stand-in (TASKSCHEDULER_DIR in the folder).
''' </summary>
Public Class MonitorTask
    Implements IDisposable

    Public Shared ReadOnly ThisHost As String = Environment.MachineName
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "HyperVMonitorScheduleTests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Name As String

    Public Sub New(ByVal taskName As String)
        Name = taskName
        Directory.CreateDirectory(Path.Combine(Root, "Hyper-V"))
        mGlob.CommonAppDataPath = Root
        ARKWECommon.mGlob.CommonAppDataPath = Root
        File.WriteAllText(Path.Combine(Root, "ARKWEConfiguration.xml"), "<?xml version=""1.0""?><Configuration><CommonAppDataPath>" & Root & "</CommonAppDataPath></Configuration>")
        Environment.SetEnvironmentVariable("TASKSCHEDULER_DIR", Path.Combine(Root, "Tasks"))
        ADConnectionManager.BackEndDatabase = 0
        mGlob.CheckandCreateTaskSettings(mGlob.CurrentPath("MonitorSchedules.XML", True), Name, "MDB", False, 0)
        Dim handler As New Hyper_V_Suite_Monitor_Analyzer.DataHandler With {.GStr_Path = mGlob.CurrentPath("", True)}
        handler.CheckDb("MonitorSchedule")
    End Sub

    Public ReadOnly Property Schedule As String
        Get
            Return mGlob.CurrentPath("ScheduleMonitor.lst", True)
        End Get
    End Property

    ''' <summary>The task's settings: one host with its VMs, credentials, counters and interval.</summary>
    Public Sub Save(ByVal vms() As String, ByVal summaryCounters() As String, ByVal intervalSeconds As Integer)
        Dim sql As New List(Of String) From {
            "insert into tblScheduleMain ([TaskName]) values ('" & Name & "')",
            "insert into tblScheduleInterval ([TaskName],[Interval],[Unit],[IsSystemStartup]) values ('" & Name & "'," & intervalSeconds & ",'Seconds','N')",
            "insert into tblHostsCredential ([TaskName],[Report Name],[Domain Name],[User Name],[Password],[IsLocal]) values ('" & Name & "','Monitor','WORKGROUP','hvadmin','Stand-in#1','N')"}
        For Each vm In vms
            sql.Add("insert into tblScheduleTaskDetails ([TaskName],[Report Name],[Domain Name],[Host Name],[VM Name],[IsHostResource],[IsScanProfile]) values ('" & Name & "','Monitor','WORKGROUP','" & ThisHost & "','" & vm & "','Y','N')")
        Next
        ' The UI keeps "VM Summary " (with its space) as the group of the VM summary counters.
        For Each counter In summaryCounters
            sql.Add("insert into tblSelectedCounters ([Domain Name],[Host Name],[VM Name],[Task Name],[Counter Name],[Counter Variable],[Counters],[Counter Path]) values ('WORKGROUP','" & ThisHost & "','','" & Name & "','VM Summary','" & counter & "','VM Summary ','\\" & ThisHost & "\VM Summary(*)\" & counter & "')")
        Next
        Execute(Schedule, sql.ToArray())
    End Sub

    ''' <summary>Registers the task in the Task Scheduler stand-in and runs it: it is Running until stopped.</summary>
    Public Function RegisterRunning() As Object
        Dim service As Object = CreateObject("Schedule.Service")
        service.Connect()
        Dim definition As Object = service.NewTask(0)
        Dim action As Object = definition.Actions.Create(0)
        action.Path = "/bin/sleep"
        action.Arguments = "300"
        Dim task As Object = service.GetFolder("\").RegisterTaskDefinition(Name, definition, 6, Nothing, Nothing, 3)
        task.Run(Nothing)
        Return task
    End Function

    Public Sub Execute(ByVal file As String, ByVal ParamArray statements() As String)
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file)
        For Each statement As String In statements
            cn.Execute(statement)
        Next
        cn.Close()
    End Sub

    ''' <summary>The rows of a query, one dictionary (column name to text) a row; none when the file or table is missing.</summary>
    Public Function Rows(ByVal file As String, ByVal sql As String) As List(Of Dictionary(Of String, String))
        Dim result As New List(Of Dictionary(Of String, String))
        If Not IO.File.Exists(file) Then Return result
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file)
        Try
            Dim rs As Object = cn.Execute(sql)
            Do While Not rs.EOF
                Dim row As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 0 To rs.Fields.Count - 1
                    row(rs.Fields(i).Name) = If(IsDBNull(rs.Fields(i).Value) OrElse rs.Fields(i).Value Is Nothing, "", CStr(rs.Fields(i).Value))
                Next
                result.Add(row)
                rs.MoveNext()
            Loop
            rs.Close()
        Catch ex As Exception
        End Try
        cn.Close()
        Return result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Dim service As Object = CreateObject("Schedule.Service")
            service.Connect()
            service.GetFolder("\").GetTask(Name).Stop(0)
        Catch ex As Exception
        End Try
        Try
            Directory.Delete(Root, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
