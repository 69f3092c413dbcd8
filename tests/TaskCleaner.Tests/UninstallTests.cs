using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Pelvera.Windows.Management;
using PelveraTaskScheduler;
using Xunit;

namespace TaskCleaner.Tests
{
    /// <summary>
    /// An installed product as the wizard finds it: ARKWEConfiguration.xml in ProgramData\Pelvera\ARKWE\9x
    /// naming a fresh data folder, a stored profile (in a fresh credential store) and the Task
    /// Scheduler stand-in keeping its tasks in a fresh folder. The old configuration is put back afterwards (removed when there was none).
    /// </summary>
    [Collection("TaskCleaner")]
    public class UninstallTests : IDisposable
    {
        readonly string nine = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera", "ARKWE", "9x");
        readonly string root = Path.Combine(Path.GetTempPath(), "TaskCleanerTests-" + Guid.NewGuid().ToString("N"));
        readonly string data, saved, path = Environment.GetEnvironmentVariable("PATH");

        public UninstallTests()
        {
            data = Path.Combine(root, "ARKWE 9.x");
            string config = Path.Combine(nine, "ARKWEConfiguration.xml");
            saved = File.Exists(config) ? File.ReadAllText(config) : null;
            Directory.CreateDirectory(nine);
            File.WriteAllText(config, "<?xml version=\"1.0\"?><Configuration><CommonAppDataPath>" + data + "</CommonAppDataPath></Configuration>");
            Directory.CreateDirectory(Path.Combine(data, "Task Settings", "Nightly AD"));
            StoredCredential.StoreFolder = Path.Combine(root, "Credentials");
            Environment.SetEnvironmentVariable("TASKSCHEDULER_DIR", Path.Combine(root, "Tasks"));
            ARKWECommon.ProfileManagment.AddProfile("sqladmin", "Sql#Pass1");
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("PATH", path);
            Directory.CreateDirectory(nine);
            if (saved != null) File.WriteAllText(Path.Combine(nine, "ARKWEConfiguration.xml"), saved); else File.Delete(Path.Combine(nine, "ARKWEConfiguration.xml"));
            Directory.Delete(root, true);
        }

        /// <summary>Opens the wizard as its start does and goes through its pages to Finish with the given option.</summary>
        static Uninstall RunWizard(string option, Action<Uninstall> before = null)
        {
            CommonProject.Product.RefreshConfigurationData();
            Uninstall wizard = new Uninstall();
            before?.Invoke(wizard);
            Ui.WhenShown("Uninstall", f =>
            {
                Button next = (Button)f.Controls.Find("NextButton", true)[0];
                next.PerformClick();
                ((RadioButton)f.Controls.Find(option, true)[0]).Checked = true;
                next.PerformClick();
                ((Button)f.Controls.Find("FinishButton", true)[0]).PerformClick();
            });
            Application.Run(wizard);
            return wizard;
        }

        static bool TaskExists(string name) => new ScheduleTaskSettings().IsTaskExists(name);

        static void AddTask(string name)
        {
            var task = new ScheduleTaskSettings { ScheduleTaskName = name, UserName = "ARKWE\\Administrator" };
            task.Actions.Add(new ScheduleTaskAction { ScheduleTaskRunnerAbsolutePath = "ARKWE WindowsSchedule.exe", ScheduleTaskRunnerArguments = name });
            string errors = null;
            task.SaveSettings(ref errors);
            Assert.Equal("", errors);
        }

        /// <summary>
        /// Option (a) removes the ProgramData folder and starts Windows Installer; msiexec is not on
        /// this machine, so the wizard says so and closes. Data folder and profiles stay.
        /// </summary>
        [Fact]
        public void UninstallOnly_RemovesTheProgramDataFolder_AndReportsTheMissingWindowsInstaller()
        {
            string caption = null;
            Ui.WhenShown("MessageBoxForm", box => { caption = box.Text; Ui.Click(box, "OK"); });
            Uninstall wizard = RunWizard("UninstallVmmsOption");

            Assert.Equal("ARKWE", caption);
            Assert.True(wizard.IsDisposed);
            Assert.False(Directory.Exists(nine));
            Assert.True(Directory.Exists(data));
            Assert.True(ARKWECommon.ProfileManagment.IsProfileExists("sqladmin"));
        }

        /// <summary>
        /// Option (b) also removes the product's scheduled tasks, the data folder named in the
        /// configuration and the stored profiles (DoCleanUP), tries the report databases on the
        /// configured SQL Server, starts the uninstaller (here a program that writes its arguments)
        /// and then removes the error log and the desktop shortcut.
        /// </summary>
        [Fact]
        public void UninstallAndCleanup_RemovesTasksDataProfilesErrorLogAndShortcut_AndStartsTheUninstaller()
        {
            string bin = Path.Combine(root, "bin"), args = Path.Combine(root, "msiexec.args");
            Directory.CreateDirectory(bin);
            File.WriteAllText(Path.Combine(bin, "MsiExec.exe"), "#!/bin/sh\necho \"$@\" > \"" + args + "\"\n");
            Process.Start("chmod", "+x \"" + Path.Combine(bin, "MsiExec.exe") + "\"").WaitForExit();
            Environment.SetEnvironmentVariable("PATH", bin + ":" + path);
            // Where 018 keeps the error log once the configuration is gone (Documents: Mono has no shell folder lookup).
            string logFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "ARKWE 9.x");
            string desktop = Environment.GetFolderPath(Environment.SpecialFolder.Desktop);
            string log = Path.Combine(logFolder, "ARKWEErrorLog.txt"), shortcut = Path.Combine(desktop, "Admin Report Kit for Windows Enterprise v9.0.lnk");
            Directory.CreateDirectory(logFolder);
            Directory.CreateDirectory(desktop);
            File.WriteAllText(log, "");
            File.WriteAllText(shortcut, "");
            AddTask("Nightly AD");
            try
            {
                // The local SQL Server's named pipe: Mono refuses it at once, as a machine without
                // SQL Server refuses the connection (a TCP address would wait out each timeout).
                Uninstall wizard = RunWizard("CleanupWorkerFilesOption", w => w.SQlServerName = @"np:\\.\pipe\sql\query");

                Assert.True(wizard.IsDisposed);
                Assert.False(Directory.Exists(nine));
                Assert.False(TaskExists("Nightly AD"));
                Assert.False(Directory.Exists(data));
                Assert.False(ARKWECommon.ProfileManagment.IsProfileExists("sqladmin"));
                for (int i = 0; i < 50 && !File.Exists(args); i++) Thread.Sleep(100);
                Thread.Sleep(200);
                Assert.Equal("/uninstall {4093A481-EDF3-4996-9B76-13659088F3E5} /qb-", File.ReadAllText(args).Trim());
                Assert.False(File.Exists(log));
                Assert.False(File.Exists(shortcut));
            }
            finally
            {
                File.Delete(log);
                File.Delete(shortcut);
            }
        }

        /// <summary>
        /// The scheduled tasks removed are those with a folder under the product's "Task Settings";
        /// other tasks stay. Then the stored profiles and the whole data folder go.
        /// </summary>
        [Fact]
        public void DoCleanUP_RemovesTheProductsScheduledTasksProfilesAndTaskEntries()
        {
            CommonProject.Product.RefreshConfigurationData();
            AddTask("Nightly AD");
            AddTask("Backup");

            typeof(Uninstall).GetMethod("DoCleanUP", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(new Uninstall(), null);

            Assert.False(TaskExists("Nightly AD"));
            Assert.True(TaskExists("Backup"));
            Assert.False(ARKWECommon.ProfileManagment.IsProfileExists("sqladmin"));
            Assert.False(Directory.Exists(data));
        }

        /// <summary>
        /// A product's SQL settings come from its own folder; only "True" means Windows
        /// authentication and the password is that of the stored profile. Without a settings file
        /// the values already held are kept.
        /// </summary>
        [Fact]
        public void SqlServerSettings_AreReadFromTheProductFolder_WithTheStoredPassword()
        {
            CommonProject.Product.RefreshConfigurationData();
            Directory.CreateDirectory(Path.Combine(data, "Azure", "Settings"));
            File.WriteAllText(Path.Combine(data, "Azure", "Settings", "SQLServerDetails.xml"),
                "<DATABASEPROFILE><Database_x0020_details><DATABASE>ARKWEAzure</DATABASE><Iswindows>true</Iswindows><SQLServerName>SQL01</SQLServerName><SQLServerUserName>sqladmin</SQLServerUserName></Database_x0020_details></DATABASEPROFILE>");
            short auth = 0;
            string server = null, user = null, password = null;

            Assert.True(Uninstall.GetSqlServerSettingsFromXML("Azure", ref auth, ref server, ref user, ref password));
            Assert.Equal("1 SQL01 sqladmin Sql#Pass1", auth + " " + server + " " + user + " " + password);

            Assert.False(Uninstall.GetSqlServerSettingsFromXML("Hyper-V", ref auth, ref server, ref user, ref password));
            Assert.Equal("1 SQL01 sqladmin Sql#Pass1", auth + " " + server + " " + user + " " + password);
        }

        /// <summary>With ARKWE running (one instance in this session) the wizard refuses and never opens.</summary>
        [Fact]
        public void WhileArkweRuns_TheWizardRefuses()
        {
            string arkwe = Path.Combine(root, "ARKWE");
            File.Copy("/bin/sleep", arkwe);
            Process.Start("chmod", "+x \"" + arkwe + "\"").WaitForExit();
            Process first = Process.Start(arkwe, "60");
            try
            {
                string caption = null;
                Ui.WhenShown("MessageBoxForm", box => { caption = box.Text; Ui.Click(box, "OK"); });
                Uninstall wizard = new Uninstall();

                Assert.Equal("ARKWE Wizard", caption);
                Assert.True(wizard.IsDisposed);
                Assert.True(Directory.Exists(nine));
            }
            finally
            {
                first.Kill();
            }
        }
    }
}
