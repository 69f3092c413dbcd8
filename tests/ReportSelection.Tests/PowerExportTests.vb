Public Class PowerExportTests
    ''' <summary>
    ''' The wizard's Finish (ShowCurrentStep/NavigateNext locks the window through user32 first,
    ''' which Mono lacks, so the test takes the steps that follow): the schedule page saved as a
    ''' Task Scheduler task that runs "ARKWE WindowsSchedule.exe &lt;task&gt;", the task saved in
    ''' ARKInfo.src; then the scheduled tasks list shows it and deletes it.
    ''' </summary>
    <Fact>
    Public Sub AFinishedTaskIsScheduledListedAndDeleted()
        Using data As New DataFolder()
            Dim settings As New ExportTaskSettings With {.Mode = "Create", .TaskType = DomainTreeBuilder.TaskType.TaskTypeBuiltin, .ScheduledReportCategory = PowerExportForm.ReportCategory.BuiltinReportCategory_DOMAIN_USER_RESOURCE_REPORTS}
            DomainTreeBuilder.MoveDataForTaskEx("Temp", settings)
            Using form As New PowerExportForm()
                form.SelectedBuiltinReportName = "Domains"
                form.gTaskSettings = settings
                form.Show()
                ' The schedule page of a new task, as NavigateNext opens it.
                DataFolder.Set(form, "_scheduleSettings", New ScheduleSettings())
                DataFolder.Invoke(form, "LoadDefaultSchedule", DataFolder.Get(form, "_scheduleSettings"))
                form.TxtTaskName.Text = "Nightly Domains"
                form.cboScheduleTask.Text = "Daily"
                form.UDDay.Value = 2
                form.dtpStartTime.Value = New Date(2024, 1, 1, 22, 30, 0)
                DataFolder.Get(form, "_scheduleSettings").m_strTaskName = "Nightly Domains"
                Assert.True(CBool(DataFolder.Invoke(form, "SaveSchedule", "Create")), data.Log)
                DataFolder.Invoke(form, "SaveTaskInDatabase", "Nightly Domains", False)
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
End Class
