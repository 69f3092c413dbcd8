using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Azure_Management_Suite;
using Azure_Management_Suite_Common;
using PelveraTaskScheduler;
using Xunit;

namespace AzureManagementSuite.Tests
{
    // The settings and schedules of the Azure module (its windows are WPF, which Mono cannot load:
    // these are the classes they call). Product paths are process-wide, so the tests stay in this
    // one class; scheduled tasks go to the Task Scheduler stand-in, in a fresh folder per test.
    public class SuiteTests : IDisposable
    {
        readonly string root = Path.Combine(Path.GetTempPath(), "ams" + Guid.NewGuid().ToString("N"));
        readonly string settings;

        public SuiteTests()
        {
            settings = Path.Combine(root, "Azure", "Settings");
            Directory.CreateDirectory(settings);
            Product.CommonApplicationDataFolder = root;
            Azure_Management_Suite_Common.ProductConfiguration.ConfigurationManager.ProductConfig = new Configuration { CommonAppDataPath = root };
            Azure_Management_Suite_Common.ProductConfiguration.ConfigurationManager.Serialize();
            Environment.SetEnvironmentVariable("TASKSCHEDULER_DIR", Path.Combine(root, "Tasks"));
        }

        public void Dispose() => Directory.Delete(root, true);

        static List<ListSettingsItem> Tenants()
        {
            using (TenantSettingsReader reader = new TenantSettingsReader())
            {
                var list = reader.ReadTenantSettings();
                return list == null ? null : list.ToList();
            }
        }

        // Settings, tenants: what the settings window stores on add, edit and delete, and the
        // tenant lists of the schedule windows read back.
        [Fact]
        public void TenantsAreKeptOnePerUserListedAndDeleted()
        {
            Assert.Null(Tenants());
            string file = Path.Combine(settings, "TenantDetails.xml");
            mGlob.CheckandCreateTenantSettings(file, "contoso.onmicrosoft.com", "admin@contoso.onmicrosoft.com", "client-1", "urn:ietf:wg:oauth:2.0:oob");
            mGlob.CheckandCreateTenantSettings(file, "fabrikam.onmicrosoft.com", "ops@fabrikam.onmicrosoft.com", "client-2", "urn:ietf:wg:oauth:2.0:oob");
            mGlob.CheckandCreateTenantSettings(file, "contoso.onmicrosoft.com", "admin@contoso.onmicrosoft.com", "client-3", "https://localhost/");

            List<ListSettingsItem> tenants = Tenants();
            Assert.Equal(new[] { "contoso.onmicrosoft.com", "fabrikam.onmicrosoft.com" }, tenants.Select(t => t.TenantName));
            Assert.Equal("client-3", tenants[0].ClientID);
            Assert.Equal("https://localhost/", tenants[0].redirectURI);
            Assert.All(tenants, t => Assert.Equal("Connected", t.Status));

            mGlob.DeleteTenantSettingsXMLFile(file, "", "ops@fabrikam.onmicrosoft.com", "", "");
            Assert.Equal("contoso.onmicrosoft.com", Tenants().Single().TenantName);
        }

        // Settings, database back end: the last choice replaces the earlier one, and is read back
        // as the runner and the analyzers read it.
        [Fact]
        public void DatabaseChoiceIsKeptAsOneRow()
        {
            string file = Path.Combine(settings, "SQLServerDetails.xml");
            mGlob.CheckandCreateDatabaseSettings(file, "SQLite");
            mGlob.CheckandCreateDatabaseSettings(file, "SQL", false, "127.0.0.1", "sa", false);
            bool windows = true;
            string server = "", user = "";
            Assert.Equal("SQL", Common.FindDatabase(file, ref windows, ref server, ref user));
            Assert.False(windows);
            Assert.Equal("127.0.0.1", server);
            Assert.Equal("sa", user);
            Assert.DoesNotContain("SQLite", File.ReadAllText(file));
        }

        // VM start/stop schedule: a daily task with a trigger at each time runs the runner with the
        // task name, and its settings give the runner the machines with the same times.
        [Fact]
        public void VMScheduleRunsTheRunnerAtStartAndStopTime()
        {
            VMScheduleTask task = new VMScheduleTask
            {
                TaskName = "Nightly VMs",
                TenantDetails = new TenantInfo { TenantName = "contoso.onmicrosoft.com", NativeClientId = "client-1", RedirectUri = "urn:ietf:wg:oauth:2.0:oob", UserName = "admin@contoso.onmicrosoft.com" },
                VirtualMachines = new List<VMProperties> { new VMProperties { VMName = "web02", ResourceGroup = "web-rg", SubscriptionID = "3c8f6a1e-9d2b-4c7e-a5f3-1b2c3d4e5f60", DeploymentModel = "Resource Manager" } },
                StartDate = new DateTime(2030, 1, 7),
                StartTime = new DateTime(2000, 1, 1, 7, 0, 0),
                StopTime = new DateTime(2000, 1, 1, 19, 30, 0),
                RunAsUser = "SUITE\\admin",
                Password = "."
            };
            Assert.Equal("", task.Save());
            task.StopTime = new DateTime(2000, 1, 1, 20, 0, 0);
            Assert.Equal("", task.Save());

            ScheduleTaskSettings registered = new ScheduleTaskSettings().LoadScheduleSettings("Nightly VMs");
            Assert.Equal(new[] { new DateTime(2030, 1, 7, 7, 0, 0), new DateTime(2030, 1, 7, 20, 0, 0) }, registered.Triggers.Select(t => t.StartDateTime));
            Assert.All(registered.Triggers, t => Assert.Equal(ScheduleTaskRunType.Daily, t.ScheduleRunType));
            Assert.EndsWith("\\ARKWE AzureSchedule.exe", registered.Actions.Single().ScheduleTaskRunnerAbsolutePath);
            Assert.Equal("Nightly VMs", registered.Actions.Single().ScheduleTaskRunnerArguments);

            AzureTaskSettings saved = VMScheduleTask.Load("Nightly VMs");
            Assert.Equal("Azure Manager", saved.ModuleName);
            Assert.Equal("Manage VM", saved.ReportDetails.ReportName);
            Assert.Equal("client-1", saved.TenantDetails.NativeClientId);
            Assert.Equal(registered.Triggers[1].TriggerDescription, saved.TaskDescription);
            VMProperties vm = saved.VMDetails.Single();
            Assert.Equal("web02", vm.VMName);
            Assert.Equal(registered.Triggers[0].StartDateTime.ToShortTimeString(), vm.StartTime);
            Assert.Equal(registered.Triggers[1].StartDateTime.ToShortTimeString(), vm.EndTime);
        }
    }
}
