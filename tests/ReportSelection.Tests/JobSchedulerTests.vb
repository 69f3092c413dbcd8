''' <summary>
''' The suite's job scheduler component (ARKWEScheduleMgr.JobScheduler) as the reporter's code
''' reaches it: a task saved through it (SaveTask1) is found by the task-name checks.
''' </summary>
Public Class JobSchedulerTests
    Private Shared Sub SaveDailyTask(ByVal name As String)
        Dim info As New ScheduleSettings With {.m_strTaskName = name, .m_strTaskParameters = name, .m_strRunAs = "", .m_strPassword = "",
            .m_lScheduleType = 0, .m_varvnInterval = "1", .m_strStartDate = "01/02/2025", .m_strStartTime = "22:30"}
        Assert.True(DomainTreeBuilder.SaveTask1("Create", info))
    End Sub

    ''' <summary>The Power Export wizard's name for a temporary task passes over a name that is taken.</summary>
    <Fact>
    Public Sub TheTemporaryTaskNameSkipsAnExistingTask()
        Using data As New DataFolder()
            SaveDailyTask("__@ARKVolatileTask0@__")
            Using form As New PowerExportForm()
                Dim args() As Object = {""}
                Assert.True(CBool(form.GetType().GetMethod("TryGetUniqueTempTaskName", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(form, args)))
                Assert.Equal("__@ARKVolatileTask1@__", args(0))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' CheckTaskName and the wizard's name check (IsTaskNameValid, which says so in a message) refuse
    ''' the name of a registered task, whatever its case, and CheckTaskName accepts a new one.
    ''' </summary>
    <Fact>
    Public Sub CheckTaskNameComparesWithTheRegisteredTasks()
        Using data As New DataFolder()
            SaveDailyTask("Nightly Domains")
            Assert.False(DomainTreeBuilder.CheckTaskName("nightly domains"))
            DataFolder.WhenOpen(Of Form)(Sub(m) m.Close())
            Assert.False(DomainTreeBuilder.IsTaskNameValid("nightly domains"))
            Assert.True(DomainTreeBuilder.CheckTaskName("Weekly Users"))
        End Using
    End Sub

    ''' <summary>The Power Export wizard reads a repeating task back as repeating, as it opens the task to edit it.</summary>
    <Fact>
    Public Sub ARepeatingTaskIsReadBackAsRepeating()
        Using data As New DataFolder()
            Dim info As New ScheduleSettings With {.m_strTaskName = "Hourly Shares", .m_strTaskParameters = "Hourly Shares", .m_strRunAs = "", .m_strPassword = "",
                .m_lScheduleType = 0, .m_varvnInterval = "1", .m_strStartDate = "01/02/2025", .m_strStartTime = "08:00",
                .m_blnRepeat = True, .m_varRepeatDur = 600, .m_varRepeatCnt = 60, .m_lRepeatFlag = 0}
            Assert.True(DomainTreeBuilder.SaveTask1("Create", info))
            Using form As New PowerExportForm()
                Dim loaded As New ScheduleSettings()
                Assert.True(CBool(DataFolder.Invoke(form, "LoadTaskDetailsFromScheduler", "Hourly Shares", loaded)))
                Assert.True(loaded.m_blnRepeat)
            End Using
        End Using
    End Sub
End Class
