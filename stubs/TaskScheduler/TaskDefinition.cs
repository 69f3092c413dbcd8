// Task definition objects of the Task Scheduler stand-in (see TaskSchedulerService.cs), with the
// Task Scheduler XML format they are stored in (XmlText).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;

namespace TaskSchedulerStandIn
{
    [ComVisible(true)]
    public class TaskDefinition
    {
        static readonly XNamespace ns = "http://schemas.microsoft.com/windows/2004/02/mit/task";
        static readonly string[] logonTypes = { "None", "Password", "S4U", "InteractiveToken", "Group", "ServiceAccount", "InteractiveTokenOrPassword" };
        static readonly string[] instancePolicies = { "Parallel", "Queue", "IgnoreNew", "StopExisting" };
        internal static readonly string[] dayNames = { "Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday" };
        internal static readonly string[] monthNames = { "January", "February", "March", "April", "May", "June", "July", "August", "September", "October", "November", "December" };

        public RegistrationInfo RegistrationInfo { get; private set; } = new RegistrationInfo();
        public TriggerCollection Triggers { get; private set; } = new TriggerCollection();
        public ActionCollection Actions { get; private set; } = new ActionCollection();
        public Principal Principal { get; private set; } = new Principal();
        public TaskSettings Settings { get; private set; } = new TaskSettings();
        public string Data { get; set; }

        public string XmlText
        {
            get => ToXml().ToString();
            set => FromXml(XDocument.Parse(value).Root);
        }

        XElement ToXml()
        {
            var r = RegistrationInfo;
            var s = Settings;
            var root = new XElement(ns + "Task", new XAttribute("version", "1.2"),
                new XElement(ns + "RegistrationInfo", Opt("Date", r.Date), Opt("Author", r.Author), Opt("Description", r.Description), Opt("Source", r.Source)),
                new XElement(ns + "Triggers", Triggers.Cast<Trigger>().Select(t => t.ToXml(ns))),
                new XElement(ns + "Principals", new XElement(ns + "Principal", new XAttribute("id", "Author"),
                    Opt("UserId", Principal.UserId), Opt("GroupId", Principal.GroupId),
                    new XElement(ns + "LogonType", logonTypes[Principal.LogonType]),
                    new XElement(ns + "RunLevel", Principal.RunLevel == 1 ? "HighestAvailable" : "LeastPrivilege"))),
                new XElement(ns + "Settings",
                    new XElement(ns + "MultipleInstancesPolicy", instancePolicies[s.MultipleInstances]),
                    Bool("DisallowStartIfOnBatteries", s.DisallowStartIfOnBatteries),
                    Bool("StopIfGoingOnBatteries", s.StopIfGoingOnBatteries),
                    Bool("StartWhenAvailable", s.StartWhenAvailable),
                    Bool("RunOnlyIfNetworkAvailable", s.RunOnlyIfNetworkAvailable),
                    new XElement(ns + "IdleSettings", Opt("Duration", s.IdleSettings.IdleDuration), Opt("WaitTimeout", s.IdleSettings.WaitTimeout),
                        Bool("StopOnIdleEnd", s.IdleSettings.StopOnIdleEnd), Bool("RestartOnIdle", s.IdleSettings.RestartOnIdle)),
                    Bool("AllowStartOnDemand", s.AllowDemandStart),
                    Bool("Enabled", s.Enabled),
                    Bool("Hidden", s.Hidden),
                    Bool("RunOnlyIfIdle", s.RunOnlyIfIdle),
                    Bool("WakeToRun", s.WakeToRun),
                    Opt("ExecutionTimeLimit", s.ExecutionTimeLimit),
                    new XElement(ns + "Priority", s.Priority)),
                new XElement(ns + "Actions", new XAttribute("Context", "Author"), Actions.Cast<ExecAction>().Select(a => new XElement(ns + "Exec",
                    Opt("Command", a.Path), Opt("Arguments", a.Arguments), Opt("WorkingDirectory", a.WorkingDirectory)))),
                Opt("Data", Data));
            return root;
        }

        void FromXml(XElement root)
        {
            RegistrationInfo = new RegistrationInfo();
            Triggers = new TriggerCollection();
            Actions = new ActionCollection();
            Principal = new Principal();
            Settings = new TaskSettings();
            XElement reg = root.Element(ns + "RegistrationInfo");
            RegistrationInfo.Date = Text(reg, "Date");
            RegistrationInfo.Author = Text(reg, "Author");
            RegistrationInfo.Description = Text(reg, "Description");
            RegistrationInfo.Source = Text(reg, "Source");
            foreach (XElement t in root.Element(ns + "Triggers")?.Elements() ?? Enumerable.Empty<XElement>())
                Triggers.Add(Trigger.FromXml(t, ns));
            XElement principal = root.Element(ns + "Principals")?.Element(ns + "Principal");
            Principal.UserId = Text(principal, "UserId");
            Principal.GroupId = Text(principal, "GroupId");
            Principal.LogonType = Math.Max(0, Array.IndexOf(logonTypes, Text(principal, "LogonType") ?? "None"));
            Principal.RunLevel = Text(principal, "RunLevel") == "HighestAvailable" ? 1 : 0;
            XElement s = root.Element(ns + "Settings");
            Settings.MultipleInstances = Math.Max(0, Array.IndexOf(instancePolicies, Text(s, "MultipleInstancesPolicy") ?? "IgnoreNew"));
            Settings.DisallowStartIfOnBatteries = Text(s, "DisallowStartIfOnBatteries") != "false";
            Settings.StopIfGoingOnBatteries = Text(s, "StopIfGoingOnBatteries") != "false";
            Settings.StartWhenAvailable = Text(s, "StartWhenAvailable") == "true";
            Settings.RunOnlyIfNetworkAvailable = Text(s, "RunOnlyIfNetworkAvailable") == "true";
            XElement idle = s?.Element(ns + "IdleSettings");
            Settings.IdleSettings.IdleDuration = Text(idle, "Duration");
            Settings.IdleSettings.WaitTimeout = Text(idle, "WaitTimeout");
            Settings.IdleSettings.StopOnIdleEnd = Text(idle, "StopOnIdleEnd") != "false";
            Settings.IdleSettings.RestartOnIdle = Text(idle, "RestartOnIdle") == "true";
            Settings.AllowDemandStart = Text(s, "AllowStartOnDemand") != "false";
            Settings.Enabled = Text(s, "Enabled") != "false";
            Settings.Hidden = Text(s, "Hidden") == "true";
            Settings.RunOnlyIfIdle = Text(s, "RunOnlyIfIdle") == "true";
            Settings.WakeToRun = Text(s, "WakeToRun") == "true";
            Settings.ExecutionTimeLimit = Text(s, "ExecutionTimeLimit");
            Settings.Priority = int.Parse(Text(s, "Priority") ?? "7");
            foreach (XElement e in root.Element(ns + "Actions")?.Elements(ns + "Exec") ?? Enumerable.Empty<XElement>())
            {
                var a = (ExecAction)Actions.Create(0);
                a.Path = Text(e, "Command");
                a.Arguments = Text(e, "Arguments");
                a.WorkingDirectory = Text(e, "WorkingDirectory");
            }
            Data = Text(root, "Data");
        }

        internal static XElement Opt(string name, string value) => string.IsNullOrEmpty(value) ? null : new XElement(ns + name, value);
        static XElement Bool(string name, bool value) => new XElement(ns + name, value ? "true" : "false");
        internal static string Text(XElement parent, string name) => parent?.Element(ns + name)?.Value;
    }

    [ComVisible(true)]
    public class RegistrationInfo
    {
        public string Author { get; set; }
        public string Description { get; set; }
        public string Date { get; set; }
        public string Source { get; set; }
    }

    [ComVisible(true)]
    public class Principal
    {
        public string Id { get; set; } = "Author";
        public string UserId { get; set; }
        public string GroupId { get; set; }
        /// <summary>TASK_LOGON_TYPE: 1 password, 3 interactive token, ...</summary>
        public int LogonType { get; set; } = 3;
        public int RunLevel { get; set; }
    }

    [ComVisible(true)]
    public class TaskSettings
    {
        public bool AllowDemandStart { get; set; } = true;
        public bool StartWhenAvailable { get; set; }
        public bool Enabled { get; set; } = true;
        public bool Hidden { get; set; }
        public bool RunOnlyIfIdle { get; set; }
        public bool RunOnlyIfNetworkAvailable { get; set; }
        public bool DisallowStartIfOnBatteries { get; set; } = true;
        public bool StopIfGoingOnBatteries { get; set; } = true;
        public bool WakeToRun { get; set; }
        public string ExecutionTimeLimit { get; set; } = "PT72H";
        /// <summary>TASK_INSTANCES_POLICY: 0 parallel, 1 queue, 2 ignore new, 3 stop existing.</summary>
        public int MultipleInstances { get; set; } = 2;
        public int Priority { get; set; } = 7;
        public IdleSettings IdleSettings { get; } = new IdleSettings();
    }

    [ComVisible(true)]
    public class IdleSettings
    {
        public string IdleDuration { get; set; } = "PT10M";
        public string WaitTimeout { get; set; } = "PT1H";
        public bool StopOnIdleEnd { get; set; } = true;
        public bool RestartOnIdle { get; set; }
    }

    [ComVisible(true)]
    public class ActionCollection : IEnumerable
    {
        readonly List<ExecAction> actions = new List<ExecAction>();
        public int Count => actions.Count;
        public ExecAction this[int index] => actions[index - 1];
        public string Context { get; set; } = "Author";

        /// <summary>Only TASK_ACTION_EXEC (0) is kept by this stand-in.</summary>
        public ExecAction Create(int type)
        {
            if (type != 0) throw new COMException("The parameter is incorrect. (Exception from HRESULT: 0x80070057)", unchecked((int)0x80070057));
            var action = new ExecAction();
            actions.Add(action);
            return action;
        }
        public void Remove(object index) => actions.RemoveAt(Convert.ToInt32(index) - 1);
        public void Clear() => actions.Clear();
        public IEnumerator GetEnumerator() => actions.GetEnumerator();
    }

    [ComVisible(true)]
    public class ExecAction
    {
        public string Id { get; set; }
        public int Type => 0;
        public string Path { get; set; }
        public string Arguments { get; set; }
        public string WorkingDirectory { get; set; }
    }

    [ComVisible(true)]
    public class TriggerCollection : IEnumerable
    {
        readonly List<Trigger> triggers = new List<Trigger>();
        public int Count => triggers.Count;
        public Trigger this[int index] => triggers[index - 1];

        /// <summary>TASK_TRIGGER_TYPE2: 1 time, 2 daily, 3 weekly, 4 monthly, 5 monthly day of week, 6 idle, 8 boot, 9 logon.</summary>
        public Trigger Create(int type)
        {
            Trigger trigger;
            switch (type)
            {
                case 1: trigger = new TimeTrigger(); break;
                case 2: trigger = new DailyTrigger(); break;
                case 3: trigger = new WeeklyTrigger(); break;
                case 4: trigger = new MonthlyTrigger(); break;
                case 5: trigger = new MonthlyDOWTrigger(); break;
                case 6: trigger = new IdleTrigger(); break;
                case 8: trigger = new BootTrigger(); break;
                case 9: trigger = new LogonTrigger(); break;
                default: throw new COMException("The parameter is incorrect. (Exception from HRESULT: 0x80070057)", unchecked((int)0x80070057));
            }
            triggers.Add(trigger);
            return trigger;
        }
        internal void Add(Trigger trigger) => triggers.Add(trigger);
        public void Remove(object index) => triggers.RemoveAt(Convert.ToInt32(index) - 1);
        public void Clear() => triggers.Clear();
        public IEnumerator GetEnumerator() => triggers.GetEnumerator();
    }

    [ComVisible(true)]
    public class RepetitionPattern
    {
        public string Interval { get; set; }
        public string Duration { get; set; }
        public bool StopAtDurationEnd { get; set; }
    }

    [ComVisible(true)]
    public abstract class Trigger
    {
        public abstract int Type { get; }
        public string Id { get; set; }
        public string StartBoundary { get; set; }
        public string EndBoundary { get; set; }
        public string ExecutionTimeLimit { get; set; }
        public bool Enabled { get; set; } = true;
        public RepetitionPattern Repetition { get; } = new RepetitionPattern();

        protected abstract string ElementName { get; }
        protected virtual IEnumerable<XElement> Body(XNamespace ns) => Enumerable.Empty<XElement>();
        protected virtual void ReadBody(XElement e, XNamespace ns) { }

        internal XElement ToXml(XNamespace ns)
        {
            XElement repetition = string.IsNullOrEmpty(Repetition.Interval) ? null : new XElement(ns + "Repetition",
                new XElement(ns + "Interval", Repetition.Interval), TaskDefinition.Opt("Duration", Repetition.Duration),
                new XElement(ns + "StopAtDurationEnd", Repetition.StopAtDurationEnd ? "true" : "false"));
            return new XElement(ns + ElementName, string.IsNullOrEmpty(Id) ? null : new XAttribute("id", Id), repetition,
                TaskDefinition.Opt("StartBoundary", StartBoundary), TaskDefinition.Opt("EndBoundary", EndBoundary),
                TaskDefinition.Opt("ExecutionTimeLimit", ExecutionTimeLimit), new XElement(ns + "Enabled", Enabled ? "true" : "false"), Body(ns));
        }

        internal static Trigger FromXml(XElement e, XNamespace ns)
        {
            Trigger t;
            switch (e.Name.LocalName)
            {
                case "TimeTrigger": t = new TimeTrigger(); break;
                case "IdleTrigger": t = new IdleTrigger(); break;
                case "BootTrigger": t = new BootTrigger(); break;
                case "LogonTrigger": t = new LogonTrigger(); break;
                case "CalendarTrigger":
                    t = e.Element(ns + "ScheduleByDay") != null ? new DailyTrigger()
                      : e.Element(ns + "ScheduleByWeek") != null ? new WeeklyTrigger()
                      : e.Element(ns + "ScheduleByMonth") != null ? (Trigger)new MonthlyTrigger()
                      : new MonthlyDOWTrigger();
                    break;
                default: throw new COMException("The task XML contains an unexpected node. (" + e.Name.LocalName + ")", unchecked((int)0x8004131A));
            }
            t.Id = (string)e.Attribute("id");
            t.StartBoundary = TaskDefinition.Text(e, "StartBoundary");
            t.EndBoundary = TaskDefinition.Text(e, "EndBoundary");
            t.ExecutionTimeLimit = TaskDefinition.Text(e, "ExecutionTimeLimit");
            t.Enabled = TaskDefinition.Text(e, "Enabled") != "false";
            XElement r = e.Element(ns + "Repetition");
            t.Repetition.Interval = TaskDefinition.Text(r, "Interval");
            t.Repetition.Duration = TaskDefinition.Text(r, "Duration");
            t.Repetition.StopAtDurationEnd = TaskDefinition.Text(r, "StopAtDurationEnd") == "true";
            t.ReadBody(e, ns);
            return t;
        }

        // Bit masks as in the Task Scheduler API: days Sunday = 1 .. Saturday = 64, months January = 1 .. December = 2048.
        protected static XElement Names(XNamespace ns, string element, string[] names, int mask) =>
            new XElement(ns + element, names.Where((n, i) => (mask & (1 << i)) != 0).Select(n => new XElement(ns + n)));
        protected static int Mask(XElement e, string[] names) =>
            e == null ? 0 : e.Elements().Select(x => Array.IndexOf(names, x.Name.LocalName)).Where(i => i >= 0).Aggregate(0, (m, i) => m | (1 << i));
    }

    [ComVisible(true)]
    public class TimeTrigger : Trigger
    {
        public override int Type => 1;
        protected override string ElementName => "TimeTrigger";
    }

    [ComVisible(true)]
    public class IdleTrigger : Trigger
    {
        public override int Type => 6;
        protected override string ElementName => "IdleTrigger";
    }

    [ComVisible(true)]
    public class BootTrigger : Trigger
    {
        public override int Type => 8;
        protected override string ElementName => "BootTrigger";
    }

    [ComVisible(true)]
    public class LogonTrigger : Trigger
    {
        public override int Type => 9;
        public string UserId { get; set; }
        protected override string ElementName => "LogonTrigger";
        protected override IEnumerable<XElement> Body(XNamespace ns) { if (!string.IsNullOrEmpty(UserId)) yield return new XElement(ns + "UserId", UserId); }
        protected override void ReadBody(XElement e, XNamespace ns) => UserId = TaskDefinition.Text(e, "UserId");
    }

    [ComVisible(true)]
    public class DailyTrigger : Trigger
    {
        public override int Type => 2;
        public int DaysInterval { get; set; } = 1;
        protected override string ElementName => "CalendarTrigger";
        protected override IEnumerable<XElement> Body(XNamespace ns) { yield return new XElement(ns + "ScheduleByDay", new XElement(ns + "DaysInterval", DaysInterval)); }
        protected override void ReadBody(XElement e, XNamespace ns) => DaysInterval = int.Parse(TaskDefinition.Text(e.Element(ns + "ScheduleByDay"), "DaysInterval") ?? "1");
    }

    [ComVisible(true)]
    public class WeeklyTrigger : Trigger
    {
        public override int Type => 3;
        public int DaysOfWeek { get; set; }
        public int WeeksInterval { get; set; } = 1;
        protected override string ElementName => "CalendarTrigger";
        protected override IEnumerable<XElement> Body(XNamespace ns)
        {
            yield return new XElement(ns + "ScheduleByWeek", Names(ns, "DaysOfWeek", TaskDefinition.dayNames, DaysOfWeek), new XElement(ns + "WeeksInterval", WeeksInterval));
        }
        protected override void ReadBody(XElement e, XNamespace ns)
        {
            XElement w = e.Element(ns + "ScheduleByWeek");
            DaysOfWeek = Mask(w.Element(ns + "DaysOfWeek"), TaskDefinition.dayNames);
            WeeksInterval = int.Parse(TaskDefinition.Text(w, "WeeksInterval") ?? "1");
        }
    }

    [ComVisible(true)]
    public class MonthlyTrigger : Trigger
    {
        public override int Type => 4;
        /// <summary>Bit d-1 for day d of the month.</summary>
        public int DaysOfMonth { get; set; }
        public int MonthsOfYear { get; set; }
        public bool RunOnLastDayOfMonth { get; set; }
        protected override string ElementName => "CalendarTrigger";
        protected override IEnumerable<XElement> Body(XNamespace ns)
        {
            var days = new XElement(ns + "DaysOfMonth", Enumerable.Range(1, 31).Where(d => (DaysOfMonth & (1 << (d - 1))) != 0).Select(d => new XElement(ns + "Day", d)));
            if (RunOnLastDayOfMonth) days.Add(new XElement(ns + "Day", "Last"));
            yield return new XElement(ns + "ScheduleByMonth", days, Names(ns, "Months", TaskDefinition.monthNames, MonthsOfYear));
        }
        protected override void ReadBody(XElement e, XNamespace ns)
        {
            XElement m = e.Element(ns + "ScheduleByMonth");
            foreach (XElement d in m.Element(ns + "DaysOfMonth")?.Elements(ns + "Day") ?? Enumerable.Empty<XElement>())
            {
                if (d.Value == "Last") RunOnLastDayOfMonth = true;
                else DaysOfMonth |= 1 << (int.Parse(d.Value) - 1);
            }
            MonthsOfYear = Mask(m.Element(ns + "Months"), TaskDefinition.monthNames);
        }
    }

    [ComVisible(true)]
    public class MonthlyDOWTrigger : Trigger
    {
        static readonly string[] weekNames = { "1", "2", "3", "4" };
        public override int Type => 5;
        public int DaysOfWeek { get; set; }
        /// <summary>First = 1, Second = 2, Third = 4, Fourth = 8; the last week is RunOnLastWeekOfMonth.</summary>
        public int WeeksOfMonth { get; set; }
        public int MonthsOfYear { get; set; }
        public bool RunOnLastWeekOfMonth { get; set; }
        protected override string ElementName => "CalendarTrigger";
        protected override IEnumerable<XElement> Body(XNamespace ns)
        {
            var weeks = new XElement(ns + "Weeks", weekNames.Where((w, i) => (WeeksOfMonth & (1 << i)) != 0).Select(w => new XElement(ns + "Week", w)));
            if (RunOnLastWeekOfMonth) weeks.Add(new XElement(ns + "Week", "Last"));
            yield return new XElement(ns + "ScheduleByMonthDayOfWeek", weeks,
                Names(ns, "DaysOfWeek", TaskDefinition.dayNames, DaysOfWeek), Names(ns, "Months", TaskDefinition.monthNames, MonthsOfYear));
        }
        protected override void ReadBody(XElement e, XNamespace ns)
        {
            XElement m = e.Element(ns + "ScheduleByMonthDayOfWeek");
            foreach (XElement w in m.Element(ns + "Weeks")?.Elements(ns + "Week") ?? Enumerable.Empty<XElement>())
            {
                if (w.Value == "Last") RunOnLastWeekOfMonth = true;
                else WeeksOfMonth |= 1 << (int.Parse(w.Value) - 1);
            }
            DaysOfWeek = Mask(m.Element(ns + "DaysOfWeek"), TaskDefinition.dayNames);
            MonthsOfYear = Mask(m.Element(ns + "Months"), TaskDefinition.monthNames);
        }
    }
}
