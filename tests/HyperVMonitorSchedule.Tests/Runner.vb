Imports Hyper_V_Suite_Common

''' <summary>
''' "HyperVMonitorSchedule.exe &lt;task&gt;" behind its licence check: the runner's form on a UI
''' thread of its own, given what its Load sets after the check (through the form's own private
''' steps), then activated as the window manager activates it.
''' </summary>
Public Class Runner
    Public Form As frmMonitorExport
    Public ReadOnly Closed As New ManualResetEventSlim
    Private loaded As Boolean
    Private ReadOnly ready As New ManualResetEventSlim

    Private Function Field(ByVal name As String) As FieldInfo
        Return GetType(frmMonitorExport).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic)
    End Function

    Private Function CallPrivate(ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return GetType(frmMonitorExport).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Form, args)
    End Function

    ''' <summary>Load after the licence check; False where it stops (the program then ends).</summary>
    Private Function Load(ByVal task As String) As Boolean
        Field("mstr_SrcTask").SetValue(Form, task)
        Dim folder As String = mGlob.CurrentPath("Collector Tasks\" & task, True)
        Directory.CreateDirectory(folder)
        Field("strTaskFolderPath").SetValue(Form, folder)
        Dim glob As HyperVMonitorSchedule.mGlob = Field("objGlob").GetValue(Form)
        glob.ReportExportPath = folder
        Field("mblnContinue").SetValue(Form, True)
        Dim backEnd As String = CallPrivate("FindTaskBackEndDB", mGlob.CurrentPath("MonitorSchedules.XML", True), task, False)
        If String.IsNullOrEmpty(backEnd) Then Return False
        glob.BackEndDatabase = If(backEnd = "MDB", HyperVMonitorSchedule.mGlob.DatabaseOption.MDB, HyperVMonitorSchedule.mGlob.DatabaseOption.SQL)
        Dim interval As Integer
        Dim units As String = ""
        glob.FindScheduleInterval(mGlob.CurrentPath("ScheduleMonitor.lst", True), task, interval, units)
        CallPrivate("SetIntervalForSchedule", interval, units)
        Return mGlob.HasData("Select * from tblScheduleMain where lcase(TaskName) = " & mGlob.Quotes(LCase(task)), mGlob.CurrentPath("ScheduleMonitor.lst", True))
    End Function

    ''' <summary>Starts the runner for a task; returns whether its Load went through.</summary>
    Public Function Start(ByVal task As String) As Boolean
        Dim ui As New Thread(Sub()
                                 Form = New frmMonitorExport
                                 AddHandler Form.FormClosed, Sub()
                                                                Closed.Set()
                                                                Application.ExitThread()
                                                            End Sub
                                 ' The window and its status line, as when shown.
                                 Dim windows() As IntPtr = {Form.Handle, Form.LblStatus.Handle}
                                 loaded = Load(task)
                                 ready.Set()
                                 If Not loaded Then Return
                                 CallPrivate("frmMonitorExport_Activated", Form, EventArgs.Empty)
                                 Application.Run()
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        ready.Wait()
        Return loaded
    End Function
End Class
