using System;
using System.Collections.Generic;
using System.Globalization;

namespace Pelvera.Windows.Application.Schedule
{
    /// <summary>Schedule kinds of the one-trigger task settings below (same numbers as PelveraTaskScheduler.ScheduleTaskRunType).</summary>
    public enum ScheduleTaskRunType
    {
        Daily = 0,
        Weekly = 1,
        MonthlyByDate = 2,
        MonthlyByWeekDay = 3,
        OneTime = 4,
        WhenSystemStarts = 5,
        WhenUserLogs = 6,
        WhenMachineIdle = 7
    }

    /// <summary>Whether a repeated task that is still running is stopped at the end of the repetition.</summary>
    public enum ScheduleTaskStopType
    {
        DoNotStopTaskIfStillRunning = 0, NoStop = 0,
        StopTaskIfStillRunning = 1, AtEndoftheRepeatTask = 1
    }

    /// <summary>
    /// A product's scheduled task with a single schedule, as the collector wizard fills it: the
    /// runner and the product's scheduler handle are set once on the type, then each task is saved
    /// as a PelveraTaskScheduler task that starts the runner with the task name.
    /// </summary>
    public class ScheduleTaskSettings
    {
        static readonly string[] weekParts = { "First", "Second", "Third", "Fourth", "Last" };
        static readonly string[] weekDays = { "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday", "Sunday" };

        public static string ScheduleTaskRunnerAbsolutePath { get; set; }
        static string productSchedule;

        /// <summary>Names the product's scheduler (ProgId and handle); its tasks carry it as their source.</summary>
        public static void AssociateProductScheduleHandle(string progId, string scheduleHandle)
        {
            productSchedule = progId + ";" + scheduleHandle;
        }

        public string ScheduleTaskName { get; set; } = "";
        public string UserName { get; set; } = "";
        public string Password { get; set; } = "";
        public bool EnableSchedule { get; set; } = true;
        public ScheduleTaskRunType ScheduleRunType { get; set; }
        public int DaysInterval { get; set; } = 1;
        public int WeeksInterval { get; set; } = 1;
        public string SelectedWeekDays { get; set; } = "";
        public int DayOfMonth { get; set; } = 1;
        /// <summary>Index into First, Second, Third, Fourth, Last.</summary>
        public int WeekPart { get; set; }
        /// <summary>Index into Monday .. Sunday.</summary>
        public int WeekDays { get; set; }
        public string SelectedMonths { get; set; } = "";
        public DateTime StartDate { get; set; } = DateTime.Today;
        /// <summary>"HH:mm".</summary>
        public string StartTime { get; set; } = "";
        /// <summary>Empty for no end date.</summary>
        public string EndDate { get; set; } = "";
        public bool IsRepeated { get; set; }
        public int RepeatedDuration { get; set; }
        public int RepeatedCount { get; set; }
        public ScheduleTaskStopType StopTaskIfStillRunning { get; set; }
        public int IdleInterval { get; set; }

        /// <summary>Registers the task; a failure is raised with the scheduler's reason.</summary>
        public void SaveScheduleSettings()
        {
            DateTime start = StartDate.Date;
            if (StartTime.Length > 0) start = start.Add(TimeSpan.Parse(StartTime, CultureInfo.InvariantCulture));
            bool monthlyByWeekDay = ScheduleRunType == ScheduleTaskRunType.MonthlyByWeekDay;
            var trigger = new PelveraTaskScheduler.ScheduleTrigger
            {
                EnableSchedule = EnableSchedule,
                ScheduleRunType = (PelveraTaskScheduler.ScheduleTaskRunType)(int)ScheduleRunType,
                StartDateTime = start,
                DaysInterval = DaysInterval,
                WeeksInterval = WeeksInterval,
                SelectedWeekDays = monthlyByWeekDay ? weekDays[WeekDays] : SelectedWeekDays,
                DaysOfMonth = DayOfMonth.ToString(CultureInfo.InvariantCulture),
                SelectedWeekParts = monthlyByWeekDay ? weekParts[WeekPart] : "",
                SelectedMonths = SelectedMonths,
                IdleInterval = IdleInterval,
                IsRepeated = IsRepeated,
                RepeatCount = IsRepeated ? RepeatedCount : 0,
                RepeatDuration = IsRepeated ? RepeatedDuration : 0,
            };
            if (EndDate.Length > 0) trigger.EndDateTime = DateTime.Parse(EndDate, CultureInfo.CurrentCulture).Date.Add(start.TimeOfDay);
            var settings = new PelveraTaskScheduler.ScheduleTaskSettings
            {
                ScheduleTaskName = ScheduleTaskName,
                EnableSchedule = EnableSchedule,
                Author = UserName,
                UserName = UserName,
                Password = Password,
                IsRunOnIdleOnly = ScheduleRunType == ScheduleTaskRunType.WhenMachineIdle,
                IdleInterval = IdleInterval + " Minutes",
                StopTaskIfStillRunning = StopTaskIfStillRunning,
                Source = productSchedule,
                Triggers = new List<PelveraTaskScheduler.ScheduleTrigger> { trigger },
                Actions = new List<PelveraTaskScheduler.ScheduleTaskAction>
                {
                    new PelveraTaskScheduler.ScheduleTaskAction
                    {
                        ActionType = PelveraTaskScheduler.ScheduleTaskActionType.Execute,
                        ScheduleTaskRunnerAbsolutePath = ScheduleTaskRunnerAbsolutePath,
                        ScheduleTaskRunnerArguments = ScheduleTaskName
                    }
                }
            };
            string errors = "";
            settings.SaveSettings(ref errors);
            if (errors.Length > 0) throw new InvalidOperationException(errors);
        }
    }
}
