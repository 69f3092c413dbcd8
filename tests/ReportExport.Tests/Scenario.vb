Imports System.Reflection

''' <summary>
''' One scheduled task as the schedule manager leaves it (ARKInfo.src with the schedule tables,
''' Schedules.XML, Settings\SQLServerDetails.xml in the product's data folder, which the
''' configuration file points at a fresh temporary folder), and the runner's form taken through
''' the rest of its start behind the licence check.
''' </summary>
Friend Class Scenario
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ReportExportTests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly UserData As String = Path.Combine(Root, "ARKWE 9.x")
    Public ReadOnly ExportRoot As String = Path.Combine(Root, "Exports")
    Public ReadOnly Info As String = Path.Combine(UserData, "ARKInfo.src")
    Private ReadOnly mSaved As String

    Public Sub New()
        Directory.CreateDirectory(ARKWECommon.mGlob.CommonAppDataPath)
        mSaved = If(File.Exists(ARKWECommon.mGlob.ConfigurationFilePath), File.ReadAllText(ARKWECommon.mGlob.ConfigurationFilePath), Nothing)
        Directory.CreateDirectory(Path.Combine(UserData, "Settings"))
        Directory.CreateDirectory(ExportRoot)
        File.WriteAllText(ARKWECommon.mGlob.ConfigurationFilePath, "<?xml version=""1.0""?><Configuration><CommonAppDataPath>" & Root & "</CommonAppDataPath></Configuration>")
        ARKWECommon.mGlob.RefreshConfigurationData()
        File.WriteAllText(Path.Combine(UserData, "Settings", "SQLServerDetails.xml"), "<DATABASEPROFILE />")
        ' The settings database as the report engine creates it, with the task table of later
        ' versions (the engine's definition).
        Dim handler As New WelraTor.DataHandler With {.GStr_Path = UserData & Path.DirectorySeparatorChar}
        handler.CheckDb("Schedule")
        Execute("Create Table [tblScheduledReports]  ([TaskName] Text(255), [Report Name] Text(55), [Export] Text(1), [Export Path] Text(255), [Export Format] Text(25), [Print] Text(1), [Printer] Text(255), [File Name] Text(255), [Report Title] Text(255),[Email] text(6),[Email Format] text(6),[To Address] memo,[From Address] memo,[Mail Subject] Text(255),[Mail Body] memo,[SMTP Server] text(50),[Is Zip] text(6),[Display Name] memo,[CanValidate] Text(6),[SkipCollection] Text(6),[ValdSMTPServer] Text(50),[ValdMailBody] memo,[ValdMailSubject] Text(255),[ValdFromAddress] memo,[ValdToAddress] memo)")
    End Sub

    ''' <summary>A task as the schedule manager saves it: Schedules.XML, tblScheduleMain and one tblScheduledReports row per report.</summary>
    Public Sub AddTask(ByVal task As String, ByVal taskType As String, ParamArray reports() As String)
        ARKWECommon.mGlob.CheckandCreateTaskSettings(ARKWECommon.mGlob.CurrentPath("Schedules.XML"), task, "MDB", False, 1)
        Execute("Insert Into tblScheduleMain Values (" & Q(task) & ", " & Q(taskType) & ")")
        For Each report As String In reports
            Execute("Insert Into tblScheduledReports ([TaskName], [Report Name], [Export], [Export Path], [Export Format], [Print], [Printer], [File Name], [Report Title], [Email], [Email Format], [To Address], [From Address], [Mail Subject], [Mail Body], [SMTP Server], [Is Zip]) Values (" &
                    Q(task) & ", " & Q(report) & ", 'Y', " & Q(ExportRoot) & ", 'CSV', 'N', '', '', '', 'N', '', '', '', '', '', '', 'N')")
        Next
    End Sub

    Public Shared Function Q(ByVal value As String) As String
        Return "'" & value.Replace("'", "''") & "'"
    End Function

    Public Sub Execute(ByVal ParamArray statements() As String)
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Info)
        For Each sql As String In statements
            cn.Execute(sql)
        Next
        cn.Close()
    End Sub

    ''' <summary>
    ''' "ARKWE WindowsSchedule.exe &lt;task&gt;": what the form's Load does after the licence check for
    ''' an Access task (the task's back end, the saved domain connections, its type and report category,
    ''' the schedule rows), then
    ''' its Activated handler, which runs the task and closes the form.
    ''' </summary>
    Public Function Run(ByVal task As String, Optional ByVal form As ReportExportForm = Nothing) As ReportExportForm
        If form Is Nothing Then form = New ReportExportForm()
        Dim isSingleDB As Boolean
        [Set](form, "_taskName", task)
        [Set](form, "_initializationOk", True)
        Assert.Equal("MDB", ScheduleModule.FindTaskBackEndDB(ARKWECommon.mGlob.CurrentPath("Schedules.XML"), task, isSingleDB))
        ScheduleModule.BackEndDatabase = 0
        ARKWECommon.ADConnectionManager.ReadExistingDomainConnections(Path.Combine(UserData, "Settings", "ConnectionDetails.xml"))
        [Set](form, "_enumMode", ScheduleModule.FindEnumMode(ARKWECommon.mGlob.CurrentPath("Schedules.XML"), task, False))
        Assert.True(CBool(Invoke(form, "QueryHasRows", "Select * from tblScheduleMain where lcase(TaskName) = " & ScheduleModule.Quotes(LCase(task)), Info)))
        Dim connection As Object = CreateObject("ADODB.Connection")
        Dim recordset As Object = CreateObject("ADODB.Recordset")
        connection.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Info)
        recordset.CursorLocation = 3
        recordset.Open("Select * from tblScheduleMain where lcase(TaskName) = " & ScheduleModule.Quotes(LCase(task)), connection, 2, 3)
        [Set](form, "_connection", connection)
        [Set](form, "_recordset", recordset)
        [Set](form, "_statusText", CStr(recordset("TaskType").Value))
        recordset.Close()
        Dim pages As Object = 0S, minimized As Object = False, valid As Object = False
        If [Get](form, "_statusText") = "Built-in" Then
            Dim args() As Object = {task, Info, pages, minimized, valid}
            GetType(ReportExportForm).GetMethod("LoadScheduledReportSelections", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, args)
            pages = args(2)
        End If
        [Set](form, "_maxPages", CShort(pages))
        Dim progress As New VssProgressControl()
        progress.Initialize()
        [Set](form, "_progressControl", progress)
        Invoke(form, "OnFormActivated", form, EventArgs.Empty)
        Return form
    End Function

    Public Shared Sub [Set](ByVal target As Object, ByVal field As String, ByVal value As Object)
        target.GetType().GetField(field, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(target, value)
    End Sub

    Public Shared Function [Get](ByVal target As Object, ByVal field As String) As Object
        Return target.GetType().GetField(field, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(target)
    End Function

    Public Shared Function Invoke(ByVal target As Object, ByVal method As String, ParamArray args() As Object) As Object
        Return target.GetType().GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(target, args)
    End Function

    ''' <summary>The one folder a run made under ExportPath\Task (named after the run's date and time).</summary>
    Public Function RunFolder(ByVal task As String) As String
        Return Directory.GetDirectories(Path.Combine(ExportRoot, task)).Single()
    End Function

    Public ReadOnly Property Log As String
        Get
            Dim file As String = Path.Combine(UserData, "ARKWEErrorLog.Log")
            Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        If mSaved IsNot Nothing Then File.WriteAllText(ARKWECommon.mGlob.ConfigurationFilePath, mSaved) Else File.Delete(ARKWECommon.mGlob.ConfigurationFilePath)
        ARKWECommon.mGlob.RefreshConfigurationData()
        Directory.Delete(Root, True)
    End Sub
End Class

''' <summary>The SMTP sink of stubs/smtp (started by .ci/run): one .eml a message in its mail folder.</summary>
Friend Module Sink
    Public Function MailWithSubject(ByVal subject As String) As String
        Dim dir As String = Environment.GetEnvironmentVariable("SMTP_SINK_DIR")
        Dim up As String = AppDomain.CurrentDomain.BaseDirectory
        Do While dir Is Nothing AndAlso up IsNot Nothing
            If Directory.Exists(Path.Combine(up, "stubs", "smtp")) Then dir = Path.Combine(up, "stubs", "smtp", "mail")
            up = Path.GetDirectoryName(up.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        For attempt As Integer = 1 To 20
            For Each file As String In Directory.GetFiles(dir, "*.eml")
                Dim text As String = IO.File.ReadAllText(file)
                If text.Contains("Subject: " & subject) Then Return text
            Next
            Threading.Thread.Sleep(100)
        Next
        Return Nothing
    End Function
End Module
