using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Serialization;
using Azure_Management_Suite;
using Azure_Management_Suite_Analyzer;
using Azure_Management_Suite_Collection;
using Azure_Management_Suite_Common;
using Microsoft.IdentityModel.Clients.ActiveDirectory;
using Xunit;

namespace AzureSchedule.Tests
{
    // "ARKWE AzureSchedule.exe <task>" behind its licence check (its window is WPF, which Mono
    // cannot load): a VM schedule as the schedule manager saves it, read from
    // Task Settings\<task>\TaskSettings.xml as the runner reads it and carried out through the
    // analyzer the runner calls, against the Azure stand-in (stubs/azure/start.sh).
    public partial class ScheduleRunTests : IDisposable
    {
        const string Tenant = "contoso.onmicrosoft.com";
        const string ClientId = "d4000000-0000-4000-8000-000000000001";
        const string Subscription = "3c8f6a1e-9d2b-4c7e-a5f3-1b2c3d4e5f60";
        readonly string root = Path.Combine(Path.GetTempPath(), "amss" + Guid.NewGuid().ToString("N"));

        // The installed layout and a tenant signed in once (its token in the cache), as after
        // "add a tenant": the scheduled run then takes its token silently.
        public ScheduleRunTests()
        {
            Directory.CreateDirectory(Path.Combine(root, "Azure", "Settings"));
            Directory.CreateDirectory(Path.Combine(root, "Azure", "Token"));
            Product.CommonApplicationDataFolder = root;
            Azure_Management_Suite_Common.ProductConfiguration.ConfigurationManager.ProductConfig = new Configuration { CommonAppDataPath = root };
            Azure_Management_Suite_Common.ProductConfiguration.ConfigurationManager.Serialize();
            Environment.SetEnvironmentVariable("TASKSCHEDULER_DIR", Path.Combine(root, "Tasks"));
            Common.TenantName = Tenant;
            AuthenticationContext context = new AuthenticationContext(AzureSdkStandIn.Endpoints.Authority(Tenant), false, new FileCache(Product.CurrentPath("Token", true) + "\\" + Tenant + ".dat"));
            context.AcquireTokenAsync("https://management.core.windows.net/", ClientId, new UserPasswordCredential("admin@" + Tenant, "Stand-in#1")).GetAwaiter().GetResult();
        }

        public void Dispose() => Directory.Delete(root, true);

        static async Task<string> Status(string vm)
        {
            ManageVM manage = new ManageVM { clientId = ClientId, redirectClientUri = new Uri("urn:ietf:wg:oauth:2.0:oob"), strTenantName = Tenant };
            await manage.GetVMForSpecificSubscr(new KeyValuePair<string, string>(Subscription, "Contoso Production"));
            return manage.observableVMProperties.Single(v => v.VMName == vm).Status;
        }

        [Fact]
        public async Task VMScheduleStopsAndStartsTheSavedMachines()
        {
            TenantInfo tenant = new TenantInfo { TenantName = Tenant, NativeClientId = ClientId, RedirectUri = "urn:ietf:wg:oauth:2.0:oob", UserName = "admin@" + Tenant };
            // The schedule window lists the tenant's machines and saves the checked ones.
            ManageVirtualMachine listing = new ManageVirtualMachine { ClientId = ClientId, redirectClientUri = new Uri(tenant.RedirectUri), strTenantName = Tenant };
            await listing.Collect();
            VMScheduleTask schedule = new VMScheduleTask
            {
                TaskName = "Web VMs",
                TenantDetails = tenant,
                VirtualMachines = listing.observableVMProperties.Where(v => v.VMName == "web02").ToList(),
                StartTime = DateTime.Today.AddHours(7),
                StopTime = DateTime.Today.AddHours(19),
                RunAsUser = "SUITE\\admin",
                Password = "."
            };
            Assert.Equal("", schedule.Save());

            // The runner's reading of the task, then the command for each machine.
            AzureTaskSettings settings;
            using (XmlReader reader = XmlReader.Create(new FileStream(Path.Combine(Product.CurrentPath("Task Settings", true), "Web VMs") + "\\TaskSettings.xml", FileMode.Open)))
                settings = (AzureTaskSettings)new XmlSerializer(typeof(AzureTaskSettings)).Deserialize(reader);
            Assert.Equal("Azure Manager", settings.ModuleName);
            foreach (string command in new[] { "Stop", "Start" })
            {
                foreach (VMProperties vm in settings.VMDetails)
                {
                    ManageVirtualMachine objVM = new ManageVirtualMachine { ClientId = settings.TenantDetails.NativeClientId, redirectClientUri = new Uri(settings.TenantDetails.RedirectUri), strTenantName = settings.TenantDetails.TenantName };
                    await objVM.CommandAction(command, vm);
                }
                Assert.Equal(command == "Stop" ? "VM deallocated" : "VM running", await Status("web02"));
            }
        }
    }
}
