using System;
using System.IO;
using System.Threading.Tasks;
using Azure_Management_Suite_Analyzer;
using Azure_Management_Suite_Common;
using Xunit;

namespace AzureSchedule.Tests
{
    public partial class ScheduleRunTests
    {
        // A scheduled tabbed report exported as CSV, run as the runner's GetReport does: the run's
        // folder, the category's tables, then for each tab its collection and its delivery, the
        // export named "<report> - <tab>" as the report window names a tab's export.
        [Fact]
        public async Task TabbedReportLeavesOneExportPerTab()
        {
            AzureTaskSettings settings = new AzureTaskSettings
            {
                TaskName = "Networks",
                TenantDetails = new TenantInfo { TenantName = Tenant, NativeClientId = ClientId, RedirectUri = "urn:ietf:wg:oauth:2.0:oob" },
                ReportDetails = new ReportInfo { ReportCategory = "Networking", ReportName = "Resource Groups Network Details", IsTabNeeded = true },
                ExportDetails = new ExportSettings { IsExport = true, ExportFormat = "CSV", ExportPath = Path.Combine(root, "Export") },
            };
            string folder = Path.Combine(settings.ExportDetails.ExportPath, settings.TaskName, "run");
            Directory.CreateDirectory(folder);
            Common.BackEndDatabase = Common.DatabaseOption.SQLite;
            new DataHandler { Gstr_Resource = "Networking", Gstr_Path = Product.CurrentPath("", true) }.CheckSQLiteDB("Networking");
            string db = Product.CurrentPath(DataHandler.GetSQliteDBName("Networking"), true);
            CommonProject.Valuestore.AzureEvalLimit = "";
            string[] tabs = { "Virtual Networks", "Network Interfaces", "Network Security Groups" };
            foreach (string tab in tabs)
            {
                NetworkAnalyzer network = new NetworkAnalyzer { ClientId = ClientId, strTenantName = Tenant, redirectClientUri = new Uri(settings.TenantDetails.RedirectUri), TabName = tab, ReportName = settings.ReportDetails.ReportName, DatabaseName = db };
                await network.CollectReport();
                ExportSettingsInfo export = new ExportSettingsInfo { ReportName = settings.ReportDetails.ReportName + " - " + tab, ApplicationDirectoryPath = folder, ReportGenerateDate = DateTime.Now.ToString() };
                new Deliveryoptions().ExportReportinScheduleUsingReportServices(export, network.Query, db, settings.ExportDetails.ExportFormat);
            }
            string[] expected = { "vnet-web", "nic-web01", "nsg-web" };
            for (int i = 0; i < tabs.Length; i++)
                Assert.Contains(File.ReadAllLines(Path.Combine(folder, "Resource Groups Network Details - " + tabs[i] + ".CSV")), l => l.Contains("\"" + expected[i] + "\""));
            Assert.Equal(3, Directory.GetFiles(folder).Length);
        }
    }
}
