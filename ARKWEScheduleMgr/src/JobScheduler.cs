using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using PelveraTaskScheduler;

namespace ARKWEScheduleMgr
{
    /// <summary>
    /// The suite's job scheduler component, as the AD reporter (ProgId ARKWEScheduleMgr.JobScheduler)
    /// and the Hyper-V suite (HyperVSuiteScheduleMgr.JobScheduler, the same class) use it late-bound:
    /// the scheduled tasks' names, a task's account, program and first schedule, read and saved
    /// through PelveraTaskScheduler. Job(name) raises when no such task exists.
    /// </summary>
    [ComVisible(true)]
    [ProgId("ARKWEScheduleMgr.JobScheduler")]
    public class JobScheduler
    {
        readonly Dictionary<string, Task> edits = new Dictionary<string, Task>(StringComparer.OrdinalIgnoreCase);

        /// <summary>The product's handle; tasks this scheduler saves carry it with the ProgId as their source.</summary>
        public string ScheduleHandle { get; set; } = "";

        string Source => ((ProgIdAttribute)Attribute.GetCustomAttribute(GetType(), typeof(ProgIdAttribute))).Value + ";" + ScheduleHandle;

        internal static dynamic RootFolder()
        {
            dynamic service = Microsoft.VisualBasic.Interaction.CreateObject("Schedule.Service");
            service.Connect();
            return service.GetFolder("\\");
        }

        /// <summary>The names of the scheduled tasks; also given back in tasks.</summary>
        public object[] GetTasks(ref object tasks)
        {
            var names = new List<object>();
            foreach (dynamic task in RootFolder().GetTasks(0))
                names.Add((string)task.Name);
            tasks = names.ToArray();
            return names.ToArray();
        }

        /// <summary>The task as it is registered; raises when it does not exist.</summary>
        public Task Job(string name) => new Task(new ScheduleTaskSettings().LoadScheduleSettings(name));

        /// <summary>Starts a new task, registered by SaveTask; raises when the name is taken.</summary>
        public void AddTask(string name)
        {
            if (new ScheduleTaskSettings().IsTaskExists(name))
                throw new COMException("Cannot create a file when that file already exists.", unchecked((int)0x800700B7));
            edits[name] = new Task(new ScheduleTaskSettings { ScheduleTaskName = name }) { IsNew = true };
        }

        /// <summary>The task to change (one added or a registered one); SaveTask keeps the changes.</summary>
        public Task EditTask(string name)
        {
            if (!edits.TryGetValue(name, out Task task))
                edits[name] = task = Job(name);
            return task;
        }

        /// <summary>Registers the tasks added or edited; raises with the scheduler's reason on failure.</summary>
        public void SaveTask()
        {
            foreach (Task task in edits.Values.ToList())
            {
                ScheduleTaskSettings settings = task.Settings;
                settings.Source = Source;
                if (!task.IsNew) settings.DeleteTask(settings.ScheduleTaskName);
                string errors = "";
                settings.SaveSettings(ref errors);
                if (errors.Length > 0) throw new COMException(errors);
                edits.Remove(settings.ScheduleTaskName);
            }
        }
    }

    /// <summary>One scheduled task: account, program, idle time, status and its schedules.</summary>
    [ComVisible(true)]
    public class Task
    {
        internal readonly ScheduleTaskSettings Settings;
        internal bool IsNew;

        internal Task(ScheduleTaskSettings settings) { Settings = settings; }

        public string Account
        {
            get => Settings.UserName;
            set { Settings.UserName = value; Settings.Author = value; }
        }

        public string Password { set => Settings.Password = value; }

        ScheduleTaskAction Action
        {
            get
            {
                if (Settings.Actions.Count == 0)
                    Settings.Actions.Add(new ScheduleTaskAction { ActionType = ScheduleTaskActionType.Execute, ScheduleTaskRunnerArguments = "" });
                return Settings.Actions[0];
            }
        }

        public string ApplicationName { get => Action.ScheduleTaskRunnerAbsolutePath; set => Action.ScheduleTaskRunnerAbsolutePath = value; }
        public string Parameters { get => Action.ScheduleTaskRunnerArguments; set => Action.ScheduleTaskRunnerArguments = value; }

        /// <summary>The schedule numbered from 1; EditSchedule adds it when the task has none yet.</summary>
        public Trigger Schedule(int index) => new Trigger(Settings.Triggers[index - 1], Settings);

        public Trigger EditSchedule(int index)
        {
            while (Settings.Triggers.Count < index)
                Settings.Triggers.Add(new ScheduleTrigger { StartDateTime = DateTime.Today });
            return Schedule(index);
        }

        /// <summary>Minutes the computer must be idle before the task starts (and the minutes to wait for that).</summary>
        public void SetTaskIdleTime(int idleMinutes, int deadlineMinutes)
        {
            Settings.IdleInterval = idleMinutes + " Minutes";
            Settings.IsRunOnIdleOnly = true;
            foreach (ScheduleTrigger trigger in Settings.Triggers) trigger.IdleInterval = idleMinutes;
        }

        public void GetTaskIdleTime(ref object idleMinutes, ref object deadlineMinutes)
        {
            int.TryParse(Settings.IdleInterval.Split(' ')[0], out int minutes);
            idleMinutes = minutes;
            deadlineMinutes = minutes;
        }

        /// <summary>The Task Scheduler status code name of the registered task.</summary>
        public string Status
        {
            get
            {
                dynamic task = JobScheduler.RootFolder().GetTask("\\" + Settings.ScheduleTaskName);
                switch ((int)task.State)
                {
                    case 1: return "SCHED_S_TASK_DISABLED";
                    case 2: return "SCHED_S_TASK_QUEUED";
                    case 4: return "SCHED_S_TASK_RUNNING";
                }
                if (Settings.Triggers.Count == 0) return "SCHED_S_TASK_NOT_SCHEDULED";
                return (int)task.LastTaskResult == 0x41303 ? "SCHED_S_TASK_HAS_NOT_RUN" : "SCHED_S_TASK_READY";
            }
        }

        /// <summary>Each schedule in words; also given back in schedules.</summary>
        public string[] GetSchedules(ref object schedules)
        {
            string[] texts = Settings.Triggers.Select(t => t.TriggerDescription).ToArray();
            schedules = texts;
            return texts;
        }
    }

    /// <summary>
    /// One schedule of a task. Types: 0 daily, 1 weekly, 2 monthly by date, 3 monthly by week day,
    /// 4 once, 5 at start, 6 at logon, 7 when idle. Dates are text in the invariant "G" format.
    /// </summary>
    [ComVisible(true)]
    public class Trigger
    {
        static readonly string[] weekDays = { "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday", "Sunday" };
        static readonly string[] weekParts = { "First", "Second", "Third", "Fourth", "Last" };
        readonly ScheduleTrigger trigger;
        readonly ScheduleTaskSettings settings;

        internal Trigger(ScheduleTrigger trigger, ScheduleTaskSettings settings) { this.trigger = trigger; this.settings = settings; }

        public int ScheduleType { get => (int)trigger.ScheduleRunType; set => trigger.ScheduleRunType = (ScheduleTaskRunType)value; }

        public void SetDaysInterval(int days) { trigger.ScheduleRunType = ScheduleTaskRunType.Daily; trigger.DaysInterval = days; }
        public void GetDaysInterval(ref object days) => days = trigger.DaysInterval;

        /// <summary>Days as names separated by "|", e.g. "MONDAY | THURSDAY"; given back in capitals.</summary>
        public void SetWeekInfo(int weeks, string days) { trigger.ScheduleRunType = ScheduleTaskRunType.Weekly; trigger.WeeksInterval = weeks; trigger.SelectedWeekDays = days; }
        public void GetWeekInfo(ref object weeks, ref object days)
        {
            weeks = trigger.WeeksInterval;
            days = trigger.SelectedWeekDays.Trim().TrimEnd('|').Trim().ToUpperInvariant();
        }

        /// <summary>Day of the month and the months' names separated by "|".</summary>
        public void SetMonthlyDateInfo(int day, string months) { trigger.ScheduleRunType = ScheduleTaskRunType.Monthly; trigger.DaysOfMonth = day.ToString(CultureInfo.InvariantCulture); trigger.SelectedMonths = months; }
        public void GetMonthlyDateInfo(ref object day, ref object months)
        {
            day = int.Parse(trigger.DaysOfMonth.Split(',')[0], CultureInfo.InvariantCulture);
            months = trigger.SelectedMonths;
        }

        /// <summary>The week of the month (0 first .. 4 last), the day (0 Monday .. 6 Sunday) and the months.</summary>
        public void SetMonthlyDOWInfo(int week, int day, string months)
        {
            trigger.ScheduleRunType = ScheduleTaskRunType.MonthlyDOW;
            trigger.SelectedWeekParts = weekParts[week];
            trigger.SelectedWeekDays = weekDays[day];
            trigger.SelectedMonths = months;
        }

        public void GetMonthlyDOWInfo(ref object day, ref object week, ref object months)
        {
            day = Array.FindIndex(weekDays, d => trigger.SelectedWeekDays.StartsWith(d, StringComparison.OrdinalIgnoreCase));
            week = Array.FindIndex(weekParts, p => trigger.SelectedWeekParts.StartsWith(p, StringComparison.OrdinalIgnoreCase));
            months = trigger.SelectedMonths;
        }

        public string StartDate
        {
            get => trigger.StartDateTime.Date.ToString("G", CultureInfo.InvariantCulture);
            set => trigger.StartDateTime = DateTime.Parse(value, CultureInfo.InvariantCulture).Date + trigger.StartDateTime.TimeOfDay;
        }

        /// <summary>"HH:mm".</summary>
        public string StartTime
        {
            get => trigger.StartDateTime.ToString("HH:mm", CultureInfo.InvariantCulture);
            set => trigger.StartDateTime = trigger.StartDateTime.Date + TimeSpan.Parse(value, CultureInfo.InvariantCulture);
        }

        /// <summary>"" when the schedule has no end.</summary>
        public string EndDate
        {
            get => trigger.HasEndDate ? trigger.EndDateTime.Date.ToString("G", CultureInfo.InvariantCulture) : "";
            set => trigger.EndDateTime = string.IsNullOrEmpty(value) ? default(DateTime) : DateTime.Parse(value, CultureInfo.InvariantCulture).Date + trigger.StartDateTime.TimeOfDay;
        }

        /// <summary>Repeat every count minutes for duration minutes; stop = 1 stops a run still going at the end. Zeros: no repeat.</summary>
        public void SetRepeatTask(int duration, int count, int stop)
        {
            trigger.IsRepeated = duration > 0 && count > 0;
            trigger.RepeatDuration = duration;
            trigger.RepeatCount = count;
            settings.StopTaskIfStillRunning = (Pelvera.Windows.Application.Schedule.ScheduleTaskStopType)stop;
        }

        public void GetRepeatTask(ref object count, ref object duration, ref object stop)
        {
            count = trigger.RepeatCount;
            duration = trigger.RepeatDuration;
            stop = (int)settings.StopTaskIfStillRunning;
        }
    }
}

namespace HyperVSuiteScheduleMgr
{
    /// <summary>The Hyper-V suite's name for the same component.</summary>
    [ComVisible(true)]
    [ProgId("HyperVSuiteScheduleMgr.JobScheduler")]
    public class JobScheduler : ARKWEScheduleMgr.JobScheduler { }
}
