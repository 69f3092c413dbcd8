Public Class PowerExportTests
    ''' <summary>
    ''' The wizard's Finish on the schedule page of a new task (as the last Next leaves it): the
    ''' schedule saved as a Task Scheduler task that runs "ARKWE WindowsSchedule.exe &lt;task&gt;", the
    ''' task saved, the wizard closed; then the scheduled tasks list shows it and deletes it.
    ''' </summary>
    <Fact>
    Public Sub AFinishedTaskIsScheduledListedAndDeleted()
        Using data As New DataFolder()
            Using form As PowerExportForm = NewDomainTaskForm()
                ' The schedule page of a new task, as NavigateNext opens it, and Next turned Finish.
                DataFolder.Set(form, "_scheduleSettings", New ScheduleSettings())
                DataFolder.Invoke(form, "LoadDefaultSchedule", DataFolder.Get(form, "_scheduleSettings"))
                form.TxtTaskName.Text = "Nightly Domains"
                form.cboScheduleTask.Text = "Daily"
                form.UDDay.Value = 2
                form.dtpStartTime.Value = New Date(2024, 1, 1, 22, 30, 0)
                form.cmdNext.Text = "&Finish"
                Dim message As String = Nothing
                DataFolder.WhenOpen(Of Form)(Sub(m)
                                                 message = CStr(DataFolder.Get(m, "msgbox_text"))
                                                 m.Close()
                                             End Sub)
                DataFolder.Invoke(form, "ShowCurrentStep")
                Assert.Equal("Task created successfully.", message)
                Assert.True(form.IsDisposed)
            End Using

            Dim task = New PelveraTaskScheduler.ScheduleTaskSettings().LoadScheduleSettings("Nightly Domains")
            Assert.EndsWith("ARKWE WindowsSchedule.exe", task.Actions(0).ScheduleTaskRunnerAbsolutePath)
            Assert.Equal("Nightly Domains", task.Actions(0).ScheduleTaskRunnerArguments)
            Assert.Equal(2, CInt(task.Triggers(0).DaysInterval))

            Using list As New frmSchedule()
                list.Show()
                Assert.Equal("Nightly Domains", list.lvwTasks.Items(0).Text)
                Assert.Contains("22:30", list.lvwTasks.Items(0).SubItems(1).Text)
                Assert.True(list.DeleteTask("Nightly Domains"))
                Assert.Empty(list.GetTaskNames())
            End Using
            Assert.False(New PelveraTaskScheduler.ScheduleTaskSettings().IsTaskExists("Nightly Domains"))
        End Using
    End Sub

    ''' <summary>
    ''' The export page of a domain task, as the wizard shows it, on a machine with no printer (the
    ''' form's Load lists none here): Next saves the page and goes on to the schedule step.
    ''' </summary>
    <Fact>
    Public Sub TheExportPagesNextGoesOnWithNoPrinter()
        Using data As New DataFolder()
            Using form As PowerExportForm = NewDomainTaskForm()
                DataFolder.Invoke(form, "LoadInstalledPrinters")
                Assert.Equal(-1, form.cboPrinters.SelectedIndex)
                GetType(PowerExportForm).GetMethod("LoadReportCategories", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing, {GetType(Short)}, Nothing).Invoke(form, {CShort(form.gTaskSettings.ScheduledReportCategory)})
                DataFolder.Set(form, "IsDomainMode", True)
                DataFolder.Set(form, "_currentStep", 4S)
                DataFolder.Set(form, "_totalSteps", 6S)
                DataFolder.Invoke(form, "ShowCurrentStep")
                DataFolder.Invoke(form, "OnNextClicked", form.cmdNext, EventArgs.Empty)
                Assert.Equal(5S, DataFolder.Get(form, "_currentStep"))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The second criteria of a report are read back on their own (as the wizard reads them, with the
    ''' first left out, before it saves the report's criteria again).
    ''' </summary>
    <Fact>
    Public Sub TheSecondCriteriaAreReadWithTheFirstLeftOut()
        Using data As New DataFolder()
            Dim cn As Object = CreateObject("ADODB.Connection")
            cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & MainModule.GObj_DataHandler.DbName("TempScheduleInfo"))
            cn.Execute("Insert into tblCriteria1 ([TaskName],[ReportID],[Criteria1]) values ('', 'Report5', 'Sales')")
            cn.Execute("Insert into tblCriteria2 ([TaskName],[ReportID],[Criteria2]) values ('', 'Report5', 'Enabled')")
            cn.Execute("Insert into tblCriteria2 ([TaskName],[ReportID],[Criteria2]) values ('', 'Report5', 'Disabled')")
            cn.Close()
            Dim criteria2 As Object = Nothing
            DomainTreeBuilder.GetCriteriaSettings("Report5", Nothing, criteria2, "1")
            Assert.Equal(New Object() {"Enabled", "Disabled"}, criteria2)
        End Using
    End Sub

    ''' <summary>
    ''' The schedule page of a domain and server task (step 5), reached again with a schedule
    ''' already picked, keeps the schedule settings made on it before.
    ''' </summary>
    <Fact>
    Public Sub TheDomainAndServerSchedulePageKeepsThePickedSchedule()
        Using data As New DataFolder()
            Using form As New PowerExportForm()
                Dim schedule As New ScheduleSettings With {.m_blnRepeat = True}
                DataFolder.Set(form, "_scheduleSettings", schedule)
                form.cboScheduleTask.SelectedIndex = 0
                DataFolder.Set(form, "IsDomainMode", True)
                DataFolder.Set(form, "IsServerMode", True)
                DataFolder.Set(form, "_currentStep", 5S)
                DataFolder.Set(form, "_totalSteps", 6S)
                DataFolder.Invoke(form, "NavigateNext")
                Assert.Same(schedule, DataFolder.Get(form, "_scheduleSettings"))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Saving a permissions task whose copy fails on a row of the wizard's (a host with no report
    ''' name) keeps the task's hosts saved before.
    ''' </summary>
    <Fact>
    Public Sub AFailedPermissionsTaskSaveKeepsItsSavedHosts()
        Using data As New DataFolder()
            Dim cn As Object = CreateObject("ADODB.Connection")
            cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & MainModule.GObj_DataHandler.DbName("Schedule"))
            cn.Execute("Insert into tblHostsListForObjectEnum ([TaskName],[Host Name],[Report Name],[Enum Object Type]) values ('Audit', 'HV01', 'Report211', 'Computer')")
            cn.Close()
            cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & MainModule.GObj_DataHandler.DbName("TempScheduleInfo"))
            cn.Execute("Insert into tblHostsListForObjectEnum ([TaskName],[Host Name],[Enum Object Type]) values ('Audit', 'HV02', 'Computer')")
            cn.Close()
            DomainTreeBuilder.MoveDataForTaskEx("Source", New TaskSettings With {.TaskName = "Audit", .TaskType = DomainTreeBuilder.TaskType.TaskTypeBuiltin, .ScheduledReportCategory = PowerExportForm.ReportCategory.BuiltinReportCategory_PERMISSIONS_REPORTS})
            cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & MainModule.GObj_DataHandler.DbName("Schedule"))
            Assert.Equal("HV01", cn.Execute("Select [Host Name] from tblHostsListForObjectEnum Where [TaskName] = 'Audit'")("Host Name").Value)
            cn.Close()
        End Using
    End Sub

    ''' <summary>The wizard of a new built-in domain task, its settings moved into the temporary task as the wizard starts them.</summary>
    Private Shared Function NewDomainTaskForm() As PowerExportForm
        Dim settings As New ExportTaskSettings With {.Mode = "Create", .TaskType = DomainTreeBuilder.TaskType.TaskTypeBuiltin, .ScheduledReportCategory = PowerExportForm.ReportCategory.BuiltinReportCategory_DOMAIN_USER_RESOURCE_REPORTS}
        DomainTreeBuilder.MoveDataForTaskEx("Temp", settings)
        Return New PowerExportForm() With {.SelectedBuiltinReportName = "Domains", .gTaskSettings = settings}
    End Function

End Class
