using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;
using PelveraTaskScheduler;
using Xunit;

namespace PelveraTaskScheduler.Tests
{
    /// <summary>
    /// Tasks are registered with the Task Scheduler stand-in (stubs/TaskScheduler), which keeps
    /// them in a fresh folder per test (TASKSCHEDULER_DIR).
    /// </summary>
    public class ScheduleTaskSettingsTests : IDisposable
    {
        readonly string dir = Path.Combine(Path.GetTempPath(), "PelveraTaskScheduler.Tests-" + Guid.NewGuid().ToString("N"));

        public ScheduleTaskSettingsTests()
        {
            Directory.CreateDirectory(dir);
            Environment.SetEnvironmentVariable("TASKSCHEDULER_DIR", Path.Combine(dir, "Tasks"));
        }

        public void Dispose() => Directory.Delete(dir, true);

        /// <summary>A runner that writes the arguments it was started with; named the way the products name theirs.</summary>
        string Runner()
        {
            string script = Path.Combine(dir, "runner.sh");
            File.WriteAllText(script, "#!/bin/sh\necho \"$@\" > \"" + Path.Combine(dir, "runner.out") + "\"\n");
            Process.Start("chmod", "+x \"" + script + "\"").WaitForExit();
            return dir + "\\runner.sh";
        }

        string RunnerOutput()
        {
            string file = Path.Combine(dir, "runner.out");
            for (int i = 0; i < 100 && !File.Exists(file); i++) Thread.Sleep(100);
            Thread.Sleep(200);
            return File.ReadAllText(file).Trim();
        }

        /// <summary>Built as the Azure schedule window builds a weekly task.</summary>
        static ScheduleTaskSettings WeeklyTask(string name, string runner)
        {
            var settings = new ScheduleTaskSettings { ScheduleTaskName = name, EnableSchedule = true, Author = "SUITE\\admin", UserName = "SUITE\\admin", Password = "." };
            settings.Triggers = new List<ScheduleTrigger>
            {
                new ScheduleTrigger { EnableSchedule = true, ScheduleRunType = ScheduleTaskRunType.Weekly, WeeksInterval = 2, StartDateTime = new DateTime(2030, 1, 7, 9, 30, 0), SelectedWeekDays = " Monday | Friday" }
            };
            settings.Actions = new List<ScheduleTaskAction>
            {
                new ScheduleTaskAction { ActionType = ScheduleTaskActionType.RunExe, ScheduleTaskRunnerAbsolutePath = runner, ScheduleTaskRunnerArguments = name }
            };
            return settings;
        }

        [Fact]
        public void CreatedTaskIsListedRunsItsRunnerWithTheTaskNameAndIsDeleted()
        {
            string errors = null;
            WeeklyTask("Weekly Users", Runner()).SaveSettings(ref errors);
            Assert.Equal("", errors);

            var scheduler = new ScheduleTaskSettings();
            Assert.True(scheduler.IsTaskExists("Weekly Users"));
            ScheduleTaskSettings loaded = scheduler.LoadScheduleSettings("Weekly Users");
            Assert.Equal("SUITE\\admin", loaded.UserName);
            Assert.Equal(ScheduleTaskRunType.Weekly, loaded.Triggers[0].ScheduleRunType);
            Assert.Equal("Monday | Friday | ", loaded.Triggers[0].SelectedWeekDays);
            Assert.Equal(2, loaded.Triggers[0].WeeksInterval);
            Assert.StartsWith("At ", loaded.Triggers[0].TriggerDescription);
            Assert.Contains("every Monday, Friday of every 2 weeks", loaded.Triggers[0].TriggerDescription);

            // The service starts the task's action when the trigger fires; here it is asked to.
            dynamic service = Microsoft.VisualBasic.Interaction.CreateObject("Schedule.Service");
            service.Connect();
            service.GetFolder("\\").GetTask("\\Weekly Users").Run(null);
            Assert.Equal("Weekly Users", RunnerOutput());

            scheduler.DeleteTask("Weekly Users");
            Assert.False(scheduler.IsTaskExists("Weekly Users"));
        }

        [Fact]
        public void SavingUnderAnExistingTaskNameReportsTheSchedulerError()
        {
            string runner = Runner(), errors = null;
            WeeklyTask("Nightly", runner).SaveSettings(ref errors);
            Assert.Equal("", errors);

            WeeklyTask("Nightly", runner).SaveSettings(ref errors);
            Assert.Contains("already exists", errors);
        }

        [Fact]
        public void AMissingTaskCannotBeLoadedAndDeletingItChangesNothing()
        {
            var scheduler = new ScheduleTaskSettings();
            Assert.ThrowsAny<Exception>(() => scheduler.LoadScheduleSettings("Nowhere"));
            scheduler.DeleteTask("Nowhere");
            Assert.False(scheduler.IsTaskExists("Nowhere"));
        }

        [Fact]
        public void CollectorWizardMonthlyTaskIsSavedWithWeekPartMonthsRepetitionAndEnd()
        {
            Pelvera.Windows.Application.Schedule.ScheduleTaskSettings.ScheduleTaskRunnerAbsolutePath = Runner();
            Pelvera.Windows.Application.Schedule.ScheduleTaskSettings.AssociateProductScheduleHandle("HyperVSuiteScheduleMgr.JobScheduler", "HyperVSuiteScheduleMgrLIB_1286");
            var collector = new Pelvera.Windows.Application.Schedule.ScheduleTaskSettings
            {
                ScheduleTaskName = "Monitor",
                UserName = "SUITE\\admin",
                Password = "secret",
                ScheduleRunType = Pelvera.Windows.Application.Schedule.ScheduleTaskRunType.MonthlyByWeekDay,
                WeekPart = 4,
                WeekDays = 0,
                SelectedMonths = "JANUARY | JULY",
                StartDate = new DateTime(2030, 1, 1),
                StartTime = "22:15",
                EndDate = new DateTime(2030, 12, 31).ToShortDateString(),
                IsRepeated = true,
                RepeatedCount = 15,
                RepeatedDuration = 120,
            };
            collector.SaveScheduleSettings();

            ScheduleTaskSettings loaded = new ScheduleTaskSettings().LoadScheduleSettings("Monitor");
            ScheduleTrigger trigger = loaded.Triggers[0];
            Assert.Equal(ScheduleTaskRunType.MonthlyDayOftheWeek, trigger.ScheduleRunType);
            Assert.Equal("Last | ", trigger.SelectedWeekParts);
            Assert.Equal("Monday | ", trigger.SelectedWeekDays);
            Assert.Equal("January | July | ", trigger.SelectedMonths);
            Assert.Equal(new DateTime(2030, 1, 1, 22, 15, 0), trigger.StartDateTime);
            Assert.True(trigger.HasEndDate);
            Assert.True(trigger.IsRepeated);
            Assert.Equal(15, trigger.RepeatCount);
            Assert.Equal(120, trigger.RepeatDuration);
            Assert.Equal("Monitor", loaded.Actions[0].ScheduleTaskRunnerArguments);
        }
    }
}
