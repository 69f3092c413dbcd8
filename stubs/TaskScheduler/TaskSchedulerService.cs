// Stand-in for the Windows Task Scheduler service (the COM class "Schedule.Service", Task Scheduler
// 2.0 API) so that the suite's scheduling code runs on Mono. It is not part of the product.
// Registered tasks are kept as Task Scheduler XML files, one "<name>.xml" per task (subfolders for
// task folders), in the folder named by the TASKSCHEDULER_DIR environment variable, else in
// <CommonApplicationData>/TaskScheduler/Tasks. A "<name>.state" file beside it keeps the last run
// time, the last result and the process id while the task runs. Run starts the task's Exec actions
// (a .NET exe under mono when running on Mono). Triggers are stored and read back but do not fire
// by themselves: a task runs when Run is called.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;

namespace TaskSchedulerStandIn
{
    [ComVisible(true)]
    [ProgId("Schedule.Service")]
    public class TaskSchedulerService
    {
        public bool Connected { get; private set; }
        public string TargetServer { get; private set; }
        public string ConnectedUser { get; private set; }
        public string ConnectedDomain { get; private set; }
        public int HighestVersion => 0x10002;

        public void Connect(object serverName = null, object user = null, object domain = null, object password = null)
        {
            string server = Convert.ToString(serverName);
            if (server.Length > 0 && !string.Equals(server.TrimStart('\\'), Environment.MachineName, StringComparison.OrdinalIgnoreCase)
                && server != "localhost" && server != "127.0.0.1" && server != ".")
                throw Errors.Com("The RPC server is unavailable.", 0x800706BA);
            Directory.CreateDirectory(Store.Root);
            TargetServer = Environment.MachineName;
            ConnectedUser = user as string ?? Environment.UserName;
            ConnectedDomain = domain as string ?? Environment.UserDomainName;
            Connected = true;
        }

        public TaskFolder GetFolder(string path)
        {
            CheckConnected();
            return new TaskFolder("").GetFolder(path);
        }

        public TaskDefinition NewTask(int flags)
        {
            CheckConnected();
            return new TaskDefinition();
        }

        void CheckConnected()
        {
            if (!Connected) throw Errors.Com("The Task Scheduler service is not connected.", 0x80070000 | 1062);
        }
    }

    static class Errors
    {
        public static COMException Com(string message, long hr) => new COMException(message + string.Format(" (Exception from HRESULT: 0x{0:X8})", hr), unchecked((int)hr));
        public static COMException NotFound() => Com("The system cannot find the file specified.", 0x80070002);
    }

    /// <summary>Where tasks are kept and how a task path maps to a file.</summary>
    static class Store
    {
        public static string Root
        {
            get
            {
                string dir = Environment.GetEnvironmentVariable("TASKSCHEDULER_DIR");
                if (string.IsNullOrEmpty(dir))
                    dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "TaskScheduler", "Tasks");
                return dir;
            }
        }

        // "\a\b" is taken from the root, "a\b" from the given folder.
        public static string[] Split(string folder, string path)
        {
            path = path ?? "";
            var parts = new List<string>();
            if (!path.StartsWith("\\") && folder.Length > 0) parts.AddRange(folder.Split('\\'));
            parts.AddRange(path.Split(new[] { '\\' }, StringSplitOptions.RemoveEmptyEntries));
            foreach (string p in parts)
                if (p.Trim().Length == 0 || p.IndexOfAny(new[] { '/', ':', '*', '?', '"', '<', '>', '|' }) >= 0 || p == "." || p == "..")
                    throw Errors.Com("The filename, directory name, or volume label syntax is incorrect.", 0x8007007B);
            return parts.ToArray();
        }

        public static string FileOf(string[] parts) => Path.Combine(new[] { Root }.Concat(parts).ToArray()) + ".xml";
        public static string DirOf(string[] parts) => Path.Combine(new[] { Root }.Concat(parts).ToArray());
    }

    [ComVisible(true)]
    public class TaskFolder
    {
        readonly string folder; // "" for the root, else "a\b"

        internal TaskFolder(string folder) { this.folder = folder; }

        public string Name => folder.Length == 0 ? "\\" : folder.Split('\\').Last();
        public string Path => "\\" + folder;

        public TaskFolder GetFolder(string path)
        {
            string[] parts = Store.Split(folder, path);
            if (!Directory.Exists(Store.DirOf(parts))) throw Errors.NotFound();
            return new TaskFolder(string.Join("\\", parts));
        }

        public TaskFolder CreateFolder(string subFolderName, object sddl = null)
        {
            string[] parts = Store.Split(folder, subFolderName);
            if (Directory.Exists(Store.DirOf(parts))) throw Errors.Com("Cannot create a file when that file already exists.", 0x800700B7);
            Directory.CreateDirectory(Store.DirOf(parts));
            return new TaskFolder(string.Join("\\", parts));
        }

        // Task names are case-insensitive, as in Task Scheduler: the task file is found whatever the case given.
        public RegisteredTask GetTask(string path)
        {
            string[] parts = Store.Split(folder, path);
            string dir = Store.DirOf(parts.Take(parts.Length - 1).ToArray());
            string file = parts.Length == 0 || !Directory.Exists(dir) ? null : Directory.GetFiles(dir, "*.xml").FirstOrDefault(f => string.Equals(f, Store.FileOf(parts), StringComparison.OrdinalIgnoreCase));
            if (file == null) throw Errors.NotFound();
            parts[parts.Length - 1] = System.IO.Path.GetFileNameWithoutExtension(file);
            return new RegisteredTask(parts);
        }

        public RegisteredTaskCollection GetTasks(int flags)
        {
            string dir = Store.DirOf(Store.Split(folder, ""));
            var tasks = new List<RegisteredTask>();
            if (Directory.Exists(dir))
                foreach (string file in Directory.GetFiles(dir, "*.xml").OrderBy(f => f, StringComparer.OrdinalIgnoreCase))
                    tasks.Add(new RegisteredTask(Store.Split(folder, System.IO.Path.GetFileNameWithoutExtension(file))));
            return new RegisteredTaskCollection(tasks);
        }

        public void DeleteTask(string name, int flags)
        {
            RegisteredTask task = GetTask(name);
            task.Stop(0);
            File.Delete(task.File);
            File.Delete(task.StateFile);
        }

        public RegisteredTask RegisterTaskDefinition(string path, TaskDefinition pDefinition, int flags, object userId, object password, int logonType, object sddl = null)
        {
            const int TASK_VALIDATE_ONLY = 1, TASK_CREATE = 2, TASK_UPDATE = 4, TASK_DISABLE = 8;
            string[] parts = Store.Split(folder, path);
            if (parts.Length == 0 || pDefinition == null) throw Errors.Com("The parameter is incorrect.", 0x80070057);
            string file = Store.FileOf(parts);
            bool exists = File.Exists(file);
            if (exists && (flags & TASK_UPDATE) == 0) throw Errors.Com("Cannot create a file when that file already exists.", 0x800700B7);
            if (!exists && (flags & TASK_CREATE) == 0) throw Errors.NotFound();

            string user = Convert.ToString(userId);
            if (user.Length > 0) pDefinition.Principal.UserId = user;
            if (string.IsNullOrEmpty(pDefinition.Principal.UserId)) pDefinition.Principal.UserId = Environment.UserDomainName + "\\" + Environment.UserName;
            if (logonType != 0) pDefinition.Principal.LogonType = logonType;
            // Password logons (1, and 6 "interactive token or password") need the password given here.
            if (pDefinition.Principal.LogonType == 1 && Convert.ToString(password).Length == 0)
                throw Errors.Com("The parameter is incorrect.", 0x80070057);
            if ((flags & TASK_DISABLE) != 0) pDefinition.Settings.Enabled = false;
            if (pDefinition.Actions.Count == 0) throw Errors.Com("The task XML is missing a required element or attribute. (Actions)", 0x80041319);
            string xml = pDefinition.XmlText;
            if ((flags & TASK_VALIDATE_ONLY) != 0) return null;

            Directory.CreateDirectory(System.IO.Path.GetDirectoryName(file));
            File.WriteAllText(file, xml);
            return new RegisteredTask(parts);
        }

        public RegisteredTask RegisterTask(string path, string xmlText, int flags, object userId, object password, int logonType, object sddl = null)
        {
            var definition = new TaskDefinition { XmlText = xmlText };
            return RegisterTaskDefinition(path, definition, flags, userId, password, logonType, sddl);
        }
    }

    [ComVisible(true)]
    public class RegisteredTaskCollection : IEnumerable
    {
        readonly List<RegisteredTask> tasks;
        internal RegisteredTaskCollection(List<RegisteredTask> tasks) { this.tasks = tasks; }
        public int Count => tasks.Count;
        /// <summary>1-based index or task name, as in the COM collection.</summary>
        public RegisteredTask this[object index]
        {
            get
            {
                if (index is string name)
                    return tasks.FirstOrDefault(t => string.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase)) ?? throw Errors.NotFound();
                return tasks[Convert.ToInt32(index) - 1];
            }
        }
        public IEnumerator GetEnumerator() => tasks.GetEnumerator();
    }

    [ComVisible(true)]
    public class RegisteredTask
    {
        const int TASK_STATE_DISABLED = 1, TASK_STATE_READY = 3, TASK_STATE_RUNNING = 4;
        const int SCHED_S_TASK_RUNNING = 0x41301, SCHED_S_TASK_HAS_NOT_RUN = 0x41303;
        readonly string[] parts;

        internal RegisteredTask(string[] parts) { this.parts = parts; }

        internal string File => Store.FileOf(parts);
        internal string StateFile => System.IO.Path.ChangeExtension(File, ".state");

        public string Name => parts.Last();
        public string Path => "\\" + string.Join("\\", parts);
        public string Xml => System.IO.File.ReadAllText(File);
        public TaskDefinition Definition => new TaskDefinition { XmlText = Xml };

        public bool Enabled
        {
            get => Definition.Settings.Enabled;
            set
            {
                TaskDefinition definition = Definition;
                definition.Settings.Enabled = value;
                System.IO.File.WriteAllText(File, definition.XmlText);
            }
        }

        public int State => !Enabled ? TASK_STATE_DISABLED : RunningProcess() != null ? TASK_STATE_RUNNING : TASK_STATE_READY;

        public DateTime LastRunTime
        {
            get
            {
                string value = ReadState("LastRunTime");
                return value == null ? new DateTime(1899, 12, 30) : DateTime.Parse(value, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
            }
        }

        public int LastTaskResult
        {
            get
            {
                string value = ReadState("LastTaskResult");
                if (value == null) return SCHED_S_TASK_HAS_NOT_RUN;
                int result = int.Parse(value, CultureInfo.InvariantCulture);
                return result == SCHED_S_TASK_RUNNING && RunningProcess() == null ? 0 : result;
            }
        }

        // Triggers do not fire by themselves here (see the top), so no run is due: Task Scheduler's "never" value.
        public DateTime NextRunTime => new DateTime(1899, 12, 30);

        public int NumberOfMissedRuns => 0;

        public RunningTask Run(object parameters)
        {
            TaskDefinition definition = Definition;
            if (!definition.Settings.Enabled) throw Errors.Com("The task is disabled.", 0x80041326);
            Process running = RunningProcess();
            // MultipleInstances 2 (IgnoreNew, the default) keeps the running instance.
            if (running != null && definition.Settings.MultipleInstances == 2) return new RunningTask(this, running.Id);

            Process process = null;
            foreach (ExecAction action in definition.Actions)
            {
                try
                {
                    process = Start(action);
                }
                catch (Exception ex)
                {
                    WriteState(null, unchecked((int)0x80070002).ToString(CultureInfo.InvariantCulture));
                    throw Errors.Com("The system cannot find the file specified. " + ex.Message, 0x80070002);
                }
            }
            WriteState(process.Id, SCHED_S_TASK_RUNNING.ToString(CultureInfo.InvariantCulture));
            process.EnableRaisingEvents = true;
            process.Exited += (s, e) => { try { WriteState(null, process.ExitCode.ToString(CultureInfo.InvariantCulture)); } catch (IOException) { } };
            return new RunningTask(this, process.Id);
        }

        public RunningTask RunEx(object parameters, int flags, int sessionID, string user) => Run(parameters);

        public void Stop(int flags)
        {
            Process process = RunningProcess();
            if (process == null) return;
            process.Kill();
            process.WaitForExit(5000);
            WriteState(null, unchecked((int)0x8007042B).ToString(CultureInfo.InvariantCulture));
        }

        static Process Start(ExecAction action)
        {
            bool unix = System.IO.Path.DirectorySeparatorChar == '/';
            string command = Environment.ExpandEnvironmentVariables(action.Path ?? "").Trim('"');
            if (unix) command = command.Replace('\\', '/');
            var info = new ProcessStartInfo { UseShellExecute = false };
            string directory = action.WorkingDirectory;
            if (string.IsNullOrEmpty(directory)) directory = System.IO.Path.GetDirectoryName(command);
            if (!string.IsNullOrEmpty(directory)) info.WorkingDirectory = unix ? directory.Replace('\\', '/') : directory;
            if (Type.GetType("Mono.Runtime") != null && IsManaged(command))
            {
                info.FileName = "mono";
                info.Arguments = "\"" + command + "\" " + action.Arguments;
            }
            else
            {
                info.FileName = command;
                info.Arguments = action.Arguments ?? "";
            }
            return Process.Start(info);
        }

        static bool IsManaged(string file)
        {
            try { AssemblyName.GetAssemblyName(file); return true; }
            catch (BadImageFormatException) { return false; }
        }

        Process RunningProcess()
        {
            string pid = ReadState("Pid");
            if (pid == null) return null;
            try
            {
                Process process = Process.GetProcessById(int.Parse(pid, CultureInfo.InvariantCulture));
                return process.HasExited ? null : process;
            }
            catch (ArgumentException) { return null; }
            catch (InvalidOperationException) { return null; }
        }

        string ReadState(string key)
        {
            if (!System.IO.File.Exists(StateFile)) return null;
            // Read and written sharing both read and write (Mono checks an open against the sharing of the handles already open), so that a poll of State and a write (Run, Stop, the end of a run) never refuse each other.
            string line;
            using (var reader = new StreamReader(new FileStream(StateFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
                line = reader.ReadToEnd().Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault(l => l.StartsWith(key + "="));
            return line?.Substring(key.Length + 1);
        }

        void WriteState(int? pid, string result)
        {
            string lastRun = pid.HasValue ? DateTime.Now.ToString("o", CultureInfo.InvariantCulture) : ReadState("LastRunTime") ?? DateTime.Now.ToString("o", CultureInfo.InvariantCulture);
            var lines = new List<string> { "LastRunTime=" + lastRun, "LastTaskResult=" + result };
            if (pid.HasValue) lines.Add("Pid=" + pid.Value.ToString(CultureInfo.InvariantCulture));
            using (var writer = new StreamWriter(new FileStream(StateFile, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)))
                lines.ForEach(writer.WriteLine);
        }
    }

    [ComVisible(true)]
    public class RunningTask
    {
        readonly RegisteredTask task;
        internal RunningTask(RegisteredTask task, int pid) { this.task = task; EnginePID = pid; }
        public string Name => task.Name;
        public string Path => task.Path;
        public int EnginePID { get; }
        public int State => task.State;
        public void Stop() => task.Stop(0);
        public void Refresh() { }
    }
}
