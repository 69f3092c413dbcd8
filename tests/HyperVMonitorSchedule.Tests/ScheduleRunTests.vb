Imports Hyper_V_Suite_Common

''' <summary>
''' The scheduled collection of a monitor task, from the stand-in Hyper-V host (this machine: VMs
''' WEB01 and SQL01), for as long as Task Scheduler shows the task running.
''' </summary>
Public Class ScheduleRunTests

    Private Shared ReadOnly SummaryCounters() As String = {"CPU Usage %", "Maximum Memory (MB)", "Assigned Memory (MB)"}

    <Fact>
    Public Sub TheVMSummaryIsCollectedEachIntervalUntilTheTaskIsNoLongerRunning()
        Using task As New MonitorTask("Nightly")
            task.Save({"WEB01"}, SummaryCounters, 1)
            Dim scheduled As Object = task.RegisterRunning()
            Dim runner As New Runner
            Assert.True(runner.Start(task.Name))
            Dim collector As String = mGlob.CurrentPath("Nightly_HyperVCollector.lst", True)
            Dim deadline As Date = Now.AddSeconds(60)
            Do While task.Rows(collector, "select * from tblVMSummaryMonitor").Count < 2 AndAlso Now < deadline
                Thread.Sleep(250)
            Loop
            scheduled.Stop(0)
            Assert.True(runner.Closed.Wait(TimeSpan.FromSeconds(30)))
            Dim rows = task.Rows(collector, "select * from tblVMSummaryMonitor")
            Thread.Sleep(2500)
            ' Nothing more is collected once the task has ended.
            Assert.Equal(rows.Count, task.Rows(collector, "select * from tblVMSummaryMonitor").Count)
            Assert.True(rows.Count >= 2)
            Assert.All(rows, Sub(r)
                                 Assert.Equal("WEB01", r("VM Name"))
                                 Assert.Equal(MonitorTask.ThisHost, r("Host Name"))
                                 Assert.NotEqual("", r("Maximum Memory (MB)"))
                             End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub ATaskMissingFromTheSchedulesStopsTheRunnerAtLoad()
        Using task As New MonitorTask("Nightly")
            task.Save({"WEB01"}, SummaryCounters, 1)
            Assert.False(New Runner().Start("Weekly"))
        End Using
    End Sub

    <Fact>
    Public Sub ATaskTaskSchedulerDoesNotKnowClosesTheRunnerBeforeItCollects()
        Using task As New MonitorTask("Nightly")
            task.Save({"WEB01"}, SummaryCounters, 1)
            Dim runner As New Runner
            Assert.True(runner.Start(task.Name))
            Assert.True(runner.Closed.Wait(TimeSpan.FromSeconds(30)))
            Thread.Sleep(2500)
            Assert.Empty(task.Rows(mGlob.CurrentPath("Nightly_HyperVCollector.lst", True), "select * from tblVMSummaryMonitor"))
        End Using
    End Sub

End Class
