using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using Azure_Management_Suite_Common;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite
{
    /// <summary>
    /// A start/stop schedule of virtual machines ("Azure Manager" task): a daily scheduled task
    /// with one trigger at the start time and one at the stop time, each running
    /// "ARKWE AzureSchedule.exe &lt;task&gt;", and its Task Settings\&lt;task&gt;\TaskSettings.xml naming
    /// the tenant and the machines. The runner starts the machines at the start trigger and stops
    /// them at the stop trigger.
    /// </summary>
    public class VMScheduleTask
    {
        private const string CLASS_NAME = "VMScheduleTask";

        public string TaskName { get; set; }
        public TenantInfo TenantDetails { get; set; }
        public List<VMProperties> VirtualMachines { get; set; } = new List<VMProperties>();
        public DateTime StartDate { get; set; } = DateTime.Today;
        public DateTime StartTime { get; set; }
        public DateTime StopTime { get; set; }
        public string RunAsUser { get; set; }
        public string Password { get; set; }

        /// <summary>The runner beside the application.</summary>
        public static string RunnerPath
        {
            get { return System.Windows.Forms.Application.StartupPath + @"\ARKWE AzureSchedule.exe"; }
        }

        public static string SettingsFolder(string taskName)
        {
            return Path.Combine(Product.CurrentPath("Task Settings", true), taskName);
        }

        /// <summary>
        /// Registers the task (replacing one of the same name) and writes its settings file.
        /// Returns "" on success, else the scheduler's reason.
        /// </summary>
        public string Save()
        {
            string strErrors = "";
            PelveraTaskScheduler.ScheduleTaskSettings objTaskSettings = new PelveraTaskScheduler.ScheduleTaskSettings();
            objTaskSettings.DeleteTask(TaskName);
            objTaskSettings.ScheduleTaskName = TaskName;
            objTaskSettings.EnableSchedule = true;
            objTaskSettings.Author = RunAsUser;
            objTaskSettings.UserName = RunAsUser;
            objTaskSettings.Password = Password;
            objTaskSettings.Triggers.Add(DailyTrigger(StartTime));
            objTaskSettings.Triggers.Add(DailyTrigger(StopTime));
            objTaskSettings.Actions.Add(new PelveraTaskScheduler.ScheduleTaskAction
            {
                ActionType = PelveraTaskScheduler.ScheduleTaskActionType.RunExe,
                ScheduleTaskRunnerAbsolutePath = RunnerPath,
                ScheduleTaskRunnerArguments = TaskName
            });
            objTaskSettings.SaveSettings(ref strErrors);
            if (strErrors != "")
                return strErrors;

            // The runner compares each trigger's time with the machines' times as short time
            // strings, so they are kept in that form.
            foreach (VMProperties objVM in VirtualMachines)
            {
                objVM.StartTime = StartTime.ToShortTimeString();
                objVM.EndTime = StopTime.ToShortTimeString();
            }
            AzureTaskSettings objAzureTaskSettings = new AzureTaskSettings
            {
                TaskName = TaskName,
                TaskDescription = TaskDescriptionHelper.GetTaskDescription(TaskName),
                ModuleName = Product.MODULE_AZURE_MANAGER,
                TenantDetails = TenantDetails,
                ReportDetails = new ReportInfo { ReportName = "Manage VM" },
                VMDetails = VirtualMachines.ToArray()
            };
            string strFolder = SettingsFolder(TaskName);
            Directory.CreateDirectory(strFolder);
            using (StreamWriter sw = new StreamWriter(Path.Combine(strFolder, "TaskSettings.xml")))
                new XmlSerializer(typeof(AzureTaskSettings)).Serialize(sw, objAzureTaskSettings);
            return "";
        }

        private PelveraTaskScheduler.ScheduleTrigger DailyTrigger(DateTime time)
        {
            return new PelveraTaskScheduler.ScheduleTrigger
            {
                EnableSchedule = true,
                ScheduleRunType = PelveraTaskScheduler.ScheduleTaskRunType.Daily,
                DaysInterval = 1,
                StartDateTime = StartDate.Date.Add(time.TimeOfDay)
            };
        }

        /// <summary>The settings file of a task, or null when it cannot be read.</summary>
        public static AzureTaskSettings Load(string taskName)
        {
            try
            {
                using (FileStream fs = new FileStream(Path.Combine(SettingsFolder(taskName), "TaskSettings.xml"), FileMode.Open))
                    return new XmlSerializer(typeof(AzureTaskSettings)).Deserialize(fs) as AzureTaskSettings;
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(CLASS_NAME, "Load", new string[] { ex.Message });
                return null;
            }
        }
    }
}
