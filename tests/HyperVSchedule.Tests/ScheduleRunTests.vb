Imports System.IO.Compression
Imports System.Reflection
Imports HyperVSchedule

''' <summary>
''' "ARKWE Hyper-VSchedule.exe &lt;task&gt;" behind its licence check: a task as the Hyper-V UI saves it
''' (Schedules.XML and the schedule tables of HyperVInfo.src) is run by the runner's form as its
''' start goes on after the check (back end from Schedules.XML, schedule database opened), then
''' Form_Activated: each report of the task collected from the WMI stand-in host (this machine, VMs
''' WEB01 and SQL01), exported through 026 into &lt;Export Path&gt;\&lt;task&gt;\&lt;date time&gt;, mailed to the
''' SMTP sink of stubs/smtp (started by .ci/run), with its TaskInfo(&lt;report&gt;).txt.
''' </summary>
Partial Public Class ScheduleRunTests
    Implements IDisposable

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "HyperVScheduleTests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Task As String = "Nightly " & Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly Subject As String = "Hyper-V reports " & Guid.NewGuid().ToString("N")
    Private Shared ReadOnly ThisHost As String = Environment.MachineName

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Folder, "Hyper-V"))
        Hyper_V_Suite_Common.mGlob.CommonAppDataPath = Folder
        ARKWECommon.mGlob.CommonAppDataPath = Folder
        File.WriteAllText(Path.Combine(Folder, "ARKWEConfiguration.xml"), "<?xml version=""1.0""?><Configuration><CommonAppDataPath>" & Folder & "</CommonAppDataPath></Configuration>")
        CommonProject.Valuestore.HyperVEvalLimit = ""
        ' The task's back end, as the UI records it in Schedules.XML.
        Dim table As New DataTable("Database Details")
        table.Columns.Add("TaskName") : table.Columns.Add("BackEnd") : table.Columns.Add("IsSingleDatabaseSupported")
        table.Rows.Add(Task, "MDB", "False")
        Dim schedules As New DataSet("Schedules")
        schedules.Tables.Add(table)
        schedules.WriteXml(DataFile("Schedules.XML"))
        ' The schedule database with its tables as 015's DataHandler makes them.
        Dim handler As New Hyper_V_Suite_Reporter_Analyzer.DataHandler()
        handler.GStr_Path = Hyper_V_Suite_Common.mGlob.CurrentPath("", True)
        handler.CheckDb("Schedule")
        AddRow("tblScheduleMain", "TaskName", Task)
    End Sub

    Private Shared Function DataFile(ByVal name As String) As String
        Return Hyper_V_Suite_Common.mGlob.CurrentPath(name, True)
    End Function

    Private Shared Sub AddRow(ByVal table As String, ByVal ParamArray fieldsAndValues() As String)
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DataFile("HyperVInfo.src"))
        Dim rs As Object = CreateObject("ADODB.Recordset")
        rs.CursorLocation = 3
        rs.Open("Select * from " & table & " where 1=2", cn, 2, 3)
        rs.AddNew()
        For i As Integer = 0 To fieldsAndValues.Length - 1 Step 2
            rs(fieldsAndValues(i)) = fieldsAndValues(i + 1)
        Next
        rs.Update()
        rs.Close()
        cn.Close()
    End Sub

    ''' <summary>A report of the task as the UI's scheduler saves it, with its hosts ("Y") or VMs ("N").</summary>
    Private Sub SaveReport(ByVal report As String, ByVal format As String, ByVal mail As Boolean, ByVal ParamArray hostAndVM()() As String)
        AddRow("tblScheduledReports", "TaskName", Task, "Report Name", report, "Export", "Y", "Export Path", Path.Combine(Folder, "Reports"), "Export Format", format,
               "Email", If(mail, "Y", "N"), "Email Format", format, "To Address", "admin@arkwe.test", "From Address", "reports@arkwe.test",
               "Mail Subject", Subject, "Mail Body", "Scheduled Hyper-V report", "SMTP Server", "127.0.0.1:" & If(Environment.GetEnvironmentVariable("SMTP_SINK_PORT"), "2525"), "Is Zip", "N")
        For Each selection As String() In hostAndVM
            AddRow("tblScheduleTaskDetails", "TaskName", Task, "Report Name", report, "DomainName", "WORKGROUP", "Host Name", selection(0),
                   "VM Name", selection(1), "IsHostResource", If(selection(1) = "", "Y", "N"), "IsScanProfile", "N")
        Next
    End Sub

    ''' <summary>What the start (ST_Main) does after its licence check, then Form_Activated; the run's export folder.</summary>
    Private Function RunTask() As String
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Using form As New frmExporter()
            Dim args As Object() = {DataFile("Schedules.XML"), Task, False}
            Assert.Equal("MDB", GetType(frmExporter).GetMethod("FindTaskBackEndDB", flags).Invoke(form, args))
            HyperVSchedule.mGlob.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB
            Assert.True(Hyper_V_Suite_Common.mGlob.HasData("Select * from tblScheduleMain where lcase(TaskName) = " & Hyper_V_Suite_Common.mGlob.Quotes(LCase(Task)), DataFile("HyperVInfo.src")))
            Dim conn As Object = CreateObject("ADODB.Connection")
            conn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DataFile("HyperVInfo.src"))
            Dim rs As Object = CreateObject("ADODB.Recordset")
            rs.CursorLocation = 3
            Dim progress As New VssProgressControl()
            progress.Initialize()
            For Each field As KeyValuePair(Of String, Object) In {New KeyValuePair(Of String, Object)("strTaskName", Task), New KeyValuePair(Of String, Object)("blnCanContinue", True),
                                                                  New KeyValuePair(Of String, Object)("objScheduleConn", conn), New KeyValuePair(Of String, Object)("objScheduleRS", rs),
                                                                  New KeyValuePair(Of String, Object)("gOBJ_frmvssProg", progress)}
                GetType(frmExporter).GetField(field.Key, flags).SetValue(form, field.Value)
            Next
            GetType(frmExporter).GetMethod("Form_Activated", flags).Invoke(form, {form, EventArgs.Empty})
            conn.Close()
        End Using
        Return Directory.GetDirectories(Path.Combine(Folder, "Reports", Task)).Single()
    End Function

    Private Function Mails() As List(Of String)
        Dim dir As String = Environment.GetEnvironmentVariable("SMTP_SINK_DIR")
        Dim up As String = AppDomain.CurrentDomain.BaseDirectory
        Do While dir Is Nothing AndAlso up IsNot Nothing
            If Directory.Exists(Path.Combine(up, "stubs", "smtp")) Then dir = Path.Combine(up, "stubs", "smtp", "mail")
            up = Path.GetDirectoryName(up)
        Loop
        Return Directory.GetFiles(dir, "*.eml").Select(Function(f) File.ReadAllText(f)).Where(Function(m) m.Contains(Subject)).ToList()
    End Function

    Private ReadOnly Property Log As String
        Get
            Dim logFile As String = DataFile("ARKWEHyperVErrorLog.Log")
            Return If(File.Exists(logFile), File.ReadAllText(logFile), "")
        End Get
    End Property

    <Fact>
    Public Sub EachReportIsCollectedExportedMailedAndLogged()
        SaveReport("Memory - Summary", "CSV", True, {ThisHost, ""})
        SaveReport("HardDisk - Summary", "HTML", False, {ThisHost, ""})
        SaveReport("VMSettings - VMSettings", "XLSX", False, {ThisHost, ""})

        Dim run As String = RunTask()

        Dim csv As String = File.ReadAllText(Path.Combine(run, ThisHost & "-Memory - Summary.CSV"))
        Assert.Contains("""WEB01"",""Running"",""4096""", csv)
        Assert.Contains("""SQL01"",""Turned off"",""8192""", csv)
        Assert.Contains("WEB01.vhdx", File.ReadAllText(Path.Combine(run, ThisHost & "-HardDisk - Summary.HTML")))
        Using workbook As New ZipArchive(File.OpenRead(Path.Combine(run, ThisHost & "-VMSettings - VMSettings.XLSX")))
            Using sheet As New StreamReader(workbook.GetEntry("xl/worksheets/sheet1.xml").Open())
                Assert.Contains("<x:v>Startup Memory (MB)</x:v></x:c><x:c t=""str""><x:v>4096</x:v>", sheet.ReadToEnd())
            End Using
        End Using
        For Each report As String In {"Memory - Summary", "HardDisk - Summary", "VMSettings - VMSettings"}
            Dim info As String = File.ReadAllText(Path.Combine(run, "TaskInfo(" & report & ").txt"))
            Assert.Contains("Task Name: " & Task, info)
            Assert.Contains("Ended at: ", info)
        Next
        Dim message As String = Mails().Single()
        Assert.Contains("admin@arkwe.test", message)
        Assert.Contains("Host Name: " & ThisHost, message)
        Assert.Empty(Directory.GetFiles(run, "*.ark"))
    End Sub

    <Fact>
    Public Sub ChosenVMsOfAHostLimitTheReportToThem()
        SaveReport("CurrentStatus - Summary", "CSV", False, {ThisHost, "SQL01"})

        Dim csv As String = File.ReadAllText(Path.Combine(RunTask(), ThisHost & "-CurrentStatus - Summary.CSV"))

        Assert.Contains("SQL01", csv)
        Assert.DoesNotContain("WEB01", csv)
    End Sub

    <Fact>
    Public Sub TheHyperVRecordLimitOfTheLicenceCapsTheExport()
        CommonProject.Valuestore.HyperVEvalLimit = "1"
        SaveReport("Memory - Summary", "CSV", False, {ThisHost, ""})

        Dim csv As String = File.ReadAllText(Path.Combine(RunTask(), ThisHost & "-Memory - Summary.CSV"))

        Assert.Equal(1, csv.Split({vbLf}, StringSplitOptions.None).Count(Function(line) line.StartsWith("""" & ThisHost & """")))
    End Sub

    <Fact>
    Public Sub AnUnknownHostIsLoggedAndGivesAnEmptyReport()
        SaveReport("Memory - Summary", "CSV", False, {"NOSUCHHOST", ""})

        Dim run As String = RunTask()

        Assert.Contains("Unable to Bind to computer", Log)
        Assert.Contains("No data is available", File.ReadAllText(Path.Combine(run, "NOSUCHHOST-Memory - Summary.CSV")))
        Assert.Contains("Ended at: ", File.ReadAllText(Path.Combine(run, "TaskInfo(Memory - Summary).txt")))
    End Sub

    <Fact>
    Public Sub AReportWithNoHostChosenExportsAndMailsNothing()
        SaveReport("Memory - Summary", "CSV", True)

        Dim run As String = RunTask()

        Assert.Equal({"TaskInfo(Memory - Summary).txt"}, Directory.GetFiles(run).Select(Function(f) Path.GetFileName(f)).ToArray())
        Assert.Empty(Mails())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
