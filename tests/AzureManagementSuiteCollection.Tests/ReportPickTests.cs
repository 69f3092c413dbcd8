using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;
using Azure_Management_Suite_Analyzer;
using Azure_Management_Suite_Collection;
using Azure_Management_Suite_Common;
using Xunit;

namespace AzureManagementSuiteCollection.Tests
{
    // The collections that the report window starts for the reports the UI's pop-up lists and for
    // the activity log dialog's date ranges.
    public partial class CollectionTests
    {
        static string Source(string file)
        {
            for (string dir = AppDomain.CurrentDomain.BaseDirectory; dir != null; dir = Path.GetDirectoryName(dir))
                if (File.Exists(Path.Combine(dir, file))) return Path.Combine(dir, file);
            throw new FileNotFoundException(file);
        }

        // The ranges SubscriptionSelection offers; the window hands the picked one to the
        // collector as it is (Tuple item 3), as ActivityLogsViewer does.
        [Fact]
        public async Task ActivityLogIsCollectedForEachRangeTheDialogOffers()
        {
            SignIn();
            string db = Database("ActivityLogs");
            XNamespace wpf = "http://schemas.microsoft.com/winfx/2006/xaml/presentation";
            string[] ranges = XDocument.Load(Source("004_AzureManagementSuite/src/SubscriptionSelection.xaml")).Descendants(wpf + "ComboBoxItem").Select(i => (string)i.Attribute("Content")).Where(r => r != "Custom").ToArray();
            Assert.Equal(3, ranges.Length);
            foreach (string range in ranges)
            {
                ActivityLogsAnalyzer report = new ActivityLogsAnalyzer { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, ReportName = "Activity Logs", DatabaseName = db };
                report.Subscription = Tuple.Create(Subscription, "Contoso Production", range, default(DateTime), default(DateTime));
                await report.CollectReport();
                Assert.True(Read(db, report.Query).Rows.Count > 0, range + Log);
            }
        }

        [Theory]
        [InlineData("Classic Network Details", "Virtual Networks", "ClassicVNet")]
        [InlineData("Classic Network Details", "Network Security Groups", "classic-nsg")]
        public async Task PopUpNetworkReportsAreCollected(string reportName, string tab, string expected)
        {
            SignIn();
            string db = Database("Networking");
            NetworkAnalyzer report = new NetworkAnalyzer { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, ReportName = reportName, TabName = tab, DatabaseName = db };
            await report.CollectReport();
            Assert.True(Read(db, report.Query).Rows.Cast<DataRow>().Any(r => r.ItemArray.Contains(expected)), Log);
        }

        [Fact]
        public async Task FirewallRulesAreCollected()
        {
            SignIn();
            string db = Database("SQLReports");
            SQLAnalyzer report = new SQLAnalyzer { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, ReportName = "List of Firewall rules", DatabaseName = db };
            await report.CollectReport();
            Assert.True(Read(db, report.Query).Rows.Cast<DataRow>().Any(r => r.ItemArray.Contains("Office")), Log);
        }

        [Theory]
        [InlineData("Summary", "classicvm01")]
        [InlineData("Storage", "classicvm01-data0")]
        public async Task ClassicVirtualMachineReportIsCollected(string tab, string expected)
        {
            SignIn();
            string db = Database("GroupVM");
            VirtualMachineReports report = new VirtualMachineReports { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, ReportName = "Classic VMs Configuration Report", TabName = tab, ReportCategory = "GroupVM", DatabaseName = db };
            await report.CollectReport();
            Assert.True(Read(db, report.Query).Rows.Cast<DataRow>().Any(r => r.ItemArray.Contains(expected)), Log);
        }

        // classicvm01's deployment, made from a platform image, gets its row in the report's columns.
        [Fact]
        public async Task CategoryOfAClassicVMIsCollected()
        {
            SignIn();
            DataRow row = (await VirtualMachines("List Categories of VM")).Single(r => (string)r["VM Name"] == "classicvm01");
            Assert.Equal(new object[] { "East US", "Microsoft Windows Server Group", "contoso-classic", Subscription }, new[] { row["Location"], row["Publisher Name"], row["Resource Group Name"], row["Subscription Id"] });
        }
    }
}
