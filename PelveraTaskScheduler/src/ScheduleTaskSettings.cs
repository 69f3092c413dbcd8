using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Serialization;
using Pelvera.Windows.Application.Schedule;

[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ARKWEScheduleMgr")]

namespace PelveraTaskScheduler
{
    /// <summary>
    /// How a trigger runs. The products name the same kinds differently (003, 004 and 009), so
    /// each kind carries all of its names; the numbers are the schedule types the products store
    /// (0 daily .. 7 when idle).
    /// </summary>
    public enum ScheduleTaskRunType
    {
        ScheduleDaily = 0, Daily = 0,
        ScheduleWeekly = 1, Weekly = 1,
        ScheduleMonthly = 2, Monthly = 2,
        ScheduleMonthlyDOW = 3, MonthlyDOW = 3, MonthlyDayOftheWeek = 3, On = 3,
        ScheduleEvent = 4, Once = 4, OneTime = 4,
        ScheduleAtSystemStart = 5, Startup = 5, System_Startup = 5, AtStartup = 5,
        ScheduleOnLogon = 6, Logon = 6, User_Logon = 6, AtLogon = 6,
        ScheduleOnIdle = 7, WhenIdle = 7, IdleInterval = 7
    }

    /// <summary>Task Scheduler action types; the products only run programs.</summary>
    public enum ScheduleTaskActionType
    {
        ActionExeCommand = 0, RunExe = 0, Execute = 0
    }

    /// <summary>Starts a program (the product's schedule runner) with its arguments.</summary>
    public class ScheduleTaskAction
    {
        public ScheduleTaskActionType ActionType { get; set; }
        public string ScheduleTaskRunnerAbsolutePath { get; set; }
        public string ScheduleTaskRunnerArguments { get; set; }
    }

    /// <summary>
    /// One trigger of a task. Lists of names (week days, months, week parts) are taken separated
    /// by "|" and given back as "Name | " per entry; DaysOfMonth holds day numbers.
    /// </summary>
    public class ScheduleTrigger
    {
        public bool EnableSchedule { get; set; } = true;
        public ScheduleTaskRunType ScheduleRunType { get; set; }
        public DateTime StartDateTime { get; set; }
        public DateTime EndDateTime { get; set; }
        public int DaysInterval { get; set; }
        public int WeeksInterval { get; set; }
        public string SelectedWeekDays { get; set; } = "";
        public string DaysOfMonth { get; set; } = "";
        public string SelectedMonths { get; set; } = "";
        public string SelectedWeekParts { get; set; } = "";
        /// <summary>Minutes the computer must be idle.</summary>
        public int IdleInterval { get; set; }
        public bool IsRepeated { get; set; }
        /// <summary>Repeat every this many minutes ...</summary>
        public int RepeatCount { get; set; }
        /// <summary>... for this many minutes.</summary>
        public int RepeatDuration { get; set; }

        /// <summary>An end date is kept only when it lies after the start.</summary>
        public bool HasEndDate => EndDateTime > StartDateTime;

        /// <summary>The trigger in words, as the task lists show it.</summary>
        [XmlIgnore]
        public string TriggerDescription
        {
            get
            {
                string at = "At " + StartDateTime.ToShortTimeString() + " ";
                string starting = ", starting " + StartDateTime.ToShortDateString();
                string text;
                switch (ScheduleRunType)
                {
                    case ScheduleTaskRunType.Daily:
                        text = at + (DaysInterval > 1 ? "every " + DaysInterval + " days" : "every day") + starting;
                        break;
                    case ScheduleTaskRunType.Weekly:
                        text = at + "every " + string.Join(", ", Names.Pick(SelectedWeekDays, Names.WeekDays)) + " of "
                            + (WeeksInterval > 1 ? "every " + WeeksInterval + " weeks" : "every week") + starting;
                        break;
                    case ScheduleTaskRunType.Monthly:
                        text = at + "on day " + string.Join(", ", Names.Days(DaysOfMonth).Select(d => d == 32 ? "Last" : d.ToString()))
                            + " of " + string.Join(", ", Names.Pick(SelectedMonths, Names.Months)) + starting;
                        break;
                    case ScheduleTaskRunType.MonthlyDOW:
                        text = at + "on the " + string.Join(", ", Names.Pick(SelectedWeekParts, Names.WeekParts)) + " "
                            + string.Join(", ", Names.Pick(SelectedWeekDays, Names.WeekDays)) + " of " + string.Join(", ", Names.Pick(SelectedMonths, Names.Months)) + starting;
                        break;
                    case ScheduleTaskRunType.Once:
                        text = at + "on " + StartDateTime.ToShortDateString();
                        break;
                    case ScheduleTaskRunType.Startup:
                        text = "At system startup";
                        break;
                    case ScheduleTaskRunType.Logon:
                        text = "At log on of any user";
                        break;
                    default:
                        text = "When computer is idle";
                        break;
                }
                if (RepeatCount > 0 && RepeatDuration > 0)
                    text += " - After triggered, repeat every " + RepeatCount + " minutes for a duration of " + RepeatDuration + " minutes";
                if (HasEndDate)
                    text += ", ending " + EndDateTime.ToShortDateString();
                return text;
            }
        }
    }

    /// <summary>
    /// A scheduled task of the suite: the runner it starts, its triggers and the account it runs
    /// as, kept by the Windows Task Scheduler service ("Schedule.Service") in its root folder.
    /// </summary>
    public class ScheduleTaskSettings
    {
        const int TASK_CREATE = 2, TASK_LOGON_PASSWORD = 1, TASK_LOGON_INTERACTIVE_TOKEN = 3;

        public string ScheduleTaskName { get; set; } = "";
        public bool EnableSchedule { get; set; } = true;
        public string Author { get; set; } = "";
        public string UserName { get; set; } = "";
        [XmlIgnore]
        public string Password { get; set; } = "";
        /// <summary>Start of an idle task, in the user's short date and time format.</summary>
        public string StartDateTime { get; set; } = "";
        /// <summary>Idle time as "&lt;n&gt; Minutes".</summary>
        public string IdleInterval { get; set; } = "";
        public bool IsRunOnIdleOnly { get; set; }
        public ScheduleTaskStopType StopTaskIfStillRunning { get; set; }
        public List<ScheduleTaskAction> Actions { get; set; } = new List<ScheduleTaskAction>();
        public List<ScheduleTrigger> Triggers { get; set; } = new List<ScheduleTrigger>();
        /// <summary>Which product's scheduler registered the task (the task's Source).</summary>
        internal string Source { get; set; }

        static dynamic RootFolder()
        {
            dynamic service = Microsoft.VisualBasic.Interaction.CreateObject("Schedule.Service");
            service.Connect();
            return service.GetFolder("\\");
        }

        public bool IsTaskExists(string strTaskName)
        {
            try
            {
                RootFolder().GetTask("\\" + strTaskName);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>Removes the task; a task that is not there is left as it is.</summary>
        public void DeleteTask(string strTaskName)
        {
            if (IsTaskExists(strTaskName))
                RootFolder().DeleteTask(strTaskName, 0);
        }

        /// <summary>Registers a new task from these settings. strErrors is empty on success, else the reason.</summary>
        public void SaveSettings(ref string strErrors)
        {
            strErrors = "";
            try
            {
                dynamic service = Microsoft.VisualBasic.Interaction.CreateObject("Schedule.Service");
                service.Connect();
                dynamic definition = service.NewTask(0);
                definition.RegistrationInfo.Author = Author;
                definition.RegistrationInfo.Date = DateTime.Now.ToString("s", CultureInfo.InvariantCulture);
                definition.RegistrationInfo.Source = Source;
                definition.Settings.Enabled = EnableSchedule;
                definition.Settings.RunOnlyIfIdle = IsRunOnIdleOnly;
                int idleMinutes = Names.LeadingNumber(IdleInterval);
                foreach (ScheduleTrigger trigger in Triggers)
                {
                    AddTrigger(definition, trigger);
                    if (trigger.ScheduleRunType == ScheduleTaskRunType.WhenIdle && trigger.IdleInterval > 0) idleMinutes = trigger.IdleInterval;
                }
                if (idleMinutes > 0) definition.Settings.IdleSettings.IdleDuration = "PT" + idleMinutes + "M";
                foreach (ScheduleTaskAction action in Actions)
                {
                    dynamic exec = definition.Actions.Create((int)action.ActionType);
                    exec.Path = action.ScheduleTaskRunnerAbsolutePath;
                    exec.Arguments = action.ScheduleTaskRunnerArguments;
                }
                // "." (or nothing) stands for "no password given": the task then runs only while the user is logged on.
                bool withPassword = !string.IsNullOrWhiteSpace(Password) && Password != ".";
                dynamic folder = service.GetFolder("\\");
                folder.RegisterTaskDefinition(ScheduleTaskName, definition, TASK_CREATE, UserName,
                    withPassword ? Password : null, withPassword ? TASK_LOGON_PASSWORD : TASK_LOGON_INTERACTIVE_TOKEN, null);
            }
            catch (Exception ex)
            {
                strErrors = ex.Message;
            }
        }

        void AddTrigger(dynamic definition, ScheduleTrigger t)
        {
            int[] types = { 2, 3, 4, 5, 1, 8, 9, 6 };
            dynamic trigger = definition.Triggers.Create(types[(int)t.ScheduleRunType]);
            trigger.Enabled = t.EnableSchedule;
            DateTime start = t.StartDateTime;
            if (start == default(DateTime) && t.ScheduleRunType == ScheduleTaskRunType.WhenIdle && StartDateTime.Length > 0)
                start = DateTime.Parse(StartDateTime, CultureInfo.CurrentCulture);
            if (start != default(DateTime)) trigger.StartBoundary = start.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture);
            if (t.HasEndDate) trigger.EndBoundary = t.EndDateTime.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture);
            if (t.RepeatCount > 0 && t.RepeatDuration > 0)
            {
                trigger.Repetition.Interval = "PT" + t.RepeatCount + "M";
                trigger.Repetition.Duration = "PT" + t.RepeatDuration + "M";
                trigger.Repetition.StopAtDurationEnd = StopTaskIfStillRunning == ScheduleTaskStopType.StopTaskIfStillRunning;
            }
            switch (t.ScheduleRunType)
            {
                case ScheduleTaskRunType.Daily:
                    trigger.DaysInterval = t.DaysInterval;
                    break;
                case ScheduleTaskRunType.Weekly:
                    trigger.WeeksInterval = t.WeeksInterval;
                    trigger.DaysOfWeek = Names.DayMask(t.SelectedWeekDays);
                    break;
                case ScheduleTaskRunType.Monthly:
                    List<int> days = Names.Days(t.DaysOfMonth);
                    trigger.DaysOfMonth = days.Where(d => d <= 31).Aggregate(0, (m, d) => m | (1 << (d - 1)));
                    trigger.RunOnLastDayOfMonth = days.Contains(32);
                    trigger.MonthsOfYear = Names.MonthMask(t.SelectedMonths);
                    break;
                case ScheduleTaskRunType.MonthlyDOW:
                    List<int> parts = Names.Indexes(t.SelectedWeekParts, Names.WeekParts);
                    trigger.WeeksOfMonth = parts.Where(p => p < 4).Aggregate(0, (m, p) => m | (1 << p));
                    trigger.RunOnLastWeekOfMonth = parts.Contains(4);
                    trigger.DaysOfWeek = Names.DayMask(t.SelectedWeekDays);
                    trigger.MonthsOfYear = Names.MonthMask(t.SelectedMonths);
                    break;
            }
        }

        /// <summary>Reads a registered task back. A task that does not exist raises an error.</summary>
        public ScheduleTaskSettings LoadScheduleSettings(string strTaskName)
        {
            dynamic task = RootFolder().GetTask("\\" + strTaskName);
            dynamic definition = task.Definition;
            var settings = new ScheduleTaskSettings
            {
                ScheduleTaskName = task.Name,
                EnableSchedule = definition.Settings.Enabled,
                Author = definition.RegistrationInfo.Author ?? "",
                UserName = definition.Principal.UserId ?? "",
                Source = definition.RegistrationInfo.Source,
                IsRunOnIdleOnly = definition.Settings.RunOnlyIfIdle,
                IdleInterval = Names.Minutes(definition.Settings.IdleSettings.IdleDuration) + " Minutes",
            };
            foreach (dynamic exec in definition.Actions)
                settings.Actions.Add(new ScheduleTaskAction { ActionType = ScheduleTaskActionType.Execute, ScheduleTaskRunnerAbsolutePath = exec.Path, ScheduleTaskRunnerArguments = exec.Arguments ?? "" });
            foreach (dynamic trigger in definition.Triggers)
                settings.Triggers.Add(ReadTrigger(trigger, settings));
            if (settings.Triggers.Count > 0)
                settings.StartDateTime = settings.Triggers[0].StartDateTime.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern + " " + CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern);
            return settings;
        }

        static ScheduleTrigger ReadTrigger(dynamic trigger, ScheduleTaskSettings settings)
        {
            int[] types = { 2, 3, 4, 5, 1, 8, 9, 6 };
            var t = new ScheduleTrigger
            {
                ScheduleRunType = (ScheduleTaskRunType)Array.IndexOf(types, (int)trigger.Type),
                EnableSchedule = trigger.Enabled,
            };
            string start = trigger.StartBoundary, end = trigger.EndBoundary, interval = trigger.Repetition.Interval;
            if (!string.IsNullOrEmpty(start)) t.StartDateTime = DateTime.Parse(start, CultureInfo.InvariantCulture);
            if (!string.IsNullOrEmpty(end)) t.EndDateTime = DateTime.Parse(end, CultureInfo.InvariantCulture);
            if (!string.IsNullOrEmpty(interval))
            {
                t.IsRepeated = true;
                t.RepeatCount = Names.Minutes(interval);
                t.RepeatDuration = Names.Minutes(trigger.Repetition.Duration);
                settings.StopTaskIfStillRunning = trigger.Repetition.StopAtDurationEnd ? ScheduleTaskStopType.StopTaskIfStillRunning : ScheduleTaskStopType.DoNotStopTaskIfStillRunning;
            }
            switch (t.ScheduleRunType)
            {
                case ScheduleTaskRunType.Daily:
                    t.DaysInterval = trigger.DaysInterval;
                    break;
                case ScheduleTaskRunType.Weekly:
                    t.WeeksInterval = trigger.WeeksInterval;
                    t.SelectedWeekDays = Names.DayList(trigger.DaysOfWeek);
                    break;
                case ScheduleTaskRunType.Monthly:
                    int days = trigger.DaysOfMonth;
                    var list = Enumerable.Range(1, 31).Where(d => (days & (1 << (d - 1))) != 0).Select(d => d.ToString()).ToList();
                    if (trigger.RunOnLastDayOfMonth) list.Add("Last");
                    t.DaysOfMonth = string.Join(",", list);
                    t.SelectedMonths = Names.MonthList(trigger.MonthsOfYear);
                    break;
                case ScheduleTaskRunType.MonthlyDOW:
                    int weeks = trigger.WeeksOfMonth;
                    t.SelectedWeekParts = string.Concat(Names.WeekParts.Where((p, i) => i < 4 && (weeks & (1 << i)) != 0 || i == 4 && trigger.RunOnLastWeekOfMonth).Select(p => p + " | "));
                    t.SelectedWeekDays = Names.DayList(trigger.DaysOfWeek);
                    t.SelectedMonths = Names.MonthList(trigger.MonthsOfYear);
                    break;
                case ScheduleTaskRunType.WhenIdle:
                    t.IdleInterval = Names.LeadingNumber(settings.IdleInterval);
                    break;
            }
            return t;
        }

        /// <summary>Keeps these settings (without the password) as an XML file.</summary>
        public void SaveTaskSettingsToXMLFile(string strXmlFilePath)
        {
            using (var writer = new StreamWriter(strXmlFilePath))
                new XmlSerializer(typeof(ScheduleTaskSettings)).Serialize(writer, this);
        }
    }

    /// <summary>Names of days, months and week parts and the Task Scheduler masks built from them.</summary>
    static class Names
    {
        // Monday first, as the products list them; the Task Scheduler masks count from Sunday.
        internal static readonly string[] WeekDays = { "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday", "Sunday" };
        internal static readonly string[] Months = CultureInfo.InvariantCulture.DateTimeFormat.MonthNames.Take(12).ToArray();
        internal static readonly string[] WeekParts = { "First", "Second", "Third", "Fourth", "Last" };

        static IEnumerable<string> Split(string list) => (list ?? "").Split('|').Select(s => s.Trim()).Where(s => s.Length > 0);

        internal static List<int> Indexes(string list, string[] names) =>
            Split(list).Select(s => Array.FindIndex(names, n => string.Equals(n, s, StringComparison.OrdinalIgnoreCase))).Where(i => i >= 0).Distinct().OrderBy(i => i).ToList();

        internal static IEnumerable<string> Pick(string list, string[] names) => Indexes(list, names).Select(i => names[i]);

        internal static int DayMask(string list) => Indexes(list, WeekDays).Aggregate(0, (m, i) => m | (1 << ((i + 1) % 7)));
        internal static int MonthMask(string list) => Indexes(list, Months).Aggregate(0, (m, i) => m | (1 << i));

        internal static string DayList(int mask) => string.Concat(WeekDays.Where((d, i) => (mask & (1 << ((i + 1) % 7))) != 0).Select(d => d + " | "));
        internal static string MonthList(int mask) => string.Concat(Months.Where((m, i) => (mask & (1 << i)) != 0).Select(m => m + " | "));

        /// <summary>Day numbers 1..31 of "5", "1, 15" or "1|15"; "Last" is 32.</summary>
        internal static List<int> Days(string list) =>
            (list ?? "").Split(new[] { ',', '|', ' ' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(s => string.Equals(s, "Last", StringComparison.OrdinalIgnoreCase) ? 32 : int.Parse(s)).Distinct().OrderBy(d => d).ToList();

        internal static int LeadingNumber(string text)
        {
            string digits = new string((text ?? "").TrimStart().TakeWhile(char.IsDigit).ToArray());
            return digits.Length == 0 ? 0 : int.Parse(digits);
        }

        /// <summary>Minutes of a Task Scheduler duration such as "PT10M" or "PT1H".</summary>
        internal static int Minutes(string duration) => string.IsNullOrEmpty(duration) ? 0 : (int)XmlConvert.ToTimeSpan(duration).TotalMinutes;
    }
}
