using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Azure_Management_Suite_Analyzer;
using Azure_Management_Suite_Collection;
using Azure_Management_Suite_Common;
using Microsoft.IdentityModel.Clients.ActiveDirectory;
using Xunit;

namespace AzureManagementSuiteCollection.Tests
{
    // Collections against the Azure stand-in (stubs/azure/start.sh) into the tenant's SQLite file.
    // Product paths, the tenant and the back end are process-wide, so every test stays in this class.
    public partial class CollectionTests : IDisposable
    {
        const string Tenant = "contoso.onmicrosoft.com";
        const string ClientId = "d4000000-0000-4000-8000-000000000001";
        const string Subscription = "3c8f6a1e-9d2b-4c7e-a5f3-1b2c3d4e5f60";
        static readonly Uri Redirect = new Uri("urn:ietf:wg:oauth:2.0:oob");
        readonly string root = Path.Combine(Path.GetTempPath(), "amscol" + Guid.NewGuid().ToString("N"));
        readonly string azure;

        // The installed layout and a tenant whose sign-in is in the token cache, as after "add a
        // tenant": the collectors then take their tokens silently from that cache.
        public CollectionTests()
        {
            azure = Path.Combine(root, "Azure");
            Directory.CreateDirectory(Path.Combine(azure, "Settings"));
            Directory.CreateDirectory(Path.Combine(azure, "Token"));
            Product.CommonApplicationDataFolder = root;
            Azure_Management_Suite_Common.ProductConfiguration.ConfigurationManager.ProductConfig = new Configuration { CommonAppDataPath = root };
            Azure_Management_Suite_Common.ProductConfiguration.ConfigurationManager.Serialize();
            Common.BackEndDatabase = Common.DatabaseOption.SQLite;
            Common.TenantName = Tenant;
            Common.TenantUserName = "admin";
            DisplayStatus.IsCanceled = false;
        }

        public void Dispose()
        {
            SQLiteConnection.ClearAllPools();
            Directory.Delete(root, true);
        }

        static void SignIn()
        {
            AuthenticationContext context = new AuthenticationContext(AzureSdkStandIn.Endpoints.Authority(Tenant), false, new FileCache(Product.CurrentPath("Token", true) + "\\" + Tenant + ".dat"));
            context.AcquireTokenAsync("https://management.core.windows.net/", ClientId, new UserPasswordCredential("admin@" + Tenant, "Stand-in#1")).GetAwaiter().GetResult();
        }

        // The report window's preparation: the category's tables, then its SQLite file by path.
        static string Database(string category)
        {
            DataHandler handler = new DataHandler { Gstr_Resource = category, Gstr_Path = Product.CurrentPath("", true) };
            Assert.True(handler.CheckSQLiteDB(category));
            return Product.CurrentPath(DataHandler.GetSQliteDBName(category), true);
        }

        static DataTable Read(string db, string query)
        {
            SQLiteConnection connection;
            Assert.True(Common.OpenSQLiteConnection(db, "Test", out connection));
            DataSet result = new DataSet();
            new SQLiteDataAdapter(query, connection).Fill(result, "ResultTable");
            Common.CloseSQLiteConnection(connection);
            return result.Tables["ResultTable"];
        }

        string Log => File.Exists(Path.Combine(azure, "ARKWEAzureErrorLog.Log")) ? File.ReadAllText(Path.Combine(azure, "ARKWEAzureErrorLog.Log")) : "";

        [Fact]
        public async Task SubscriptionsAreCollected()
        {
            SignIn();
            string db = Database("Subscriptions");
            SubscriptionReports report = new SubscriptionReports { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, ReportName = "Subscriptions", DatabaseName = db };
            await report.CollectReport();
            DataTable rows = Read(db, report.Query);
            Assert.True(rows.Rows.Count > 0, Log);
            Assert.Contains(rows.Rows.Cast<DataRow>(), r => r.ItemArray.Contains(Subscription));
        }

        [Fact]
        public async Task WithoutASignedInTenantNothingIsCollected()
        {
            string db = Database("Subscriptions");
            SubscriptionReports report = new SubscriptionReports { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, ReportName = "Subscriptions", DatabaseName = db };
            await report.CollectReport();
            Assert.Empty(Read(db, report.Query).Rows);
            Assert.Contains("GetAccessToken", Log);
        }

        [Theory]
        [InlineData("Resources List", "web01")]
        [InlineData("Deployments List", "web01-deployment")]
        public async Task ResourceGroupReportsAreCollected(string reportName, string expected)
        {
            SignIn();
            string db = Database("ResourceGroups");
            ResourceGroupAnalyzer report = new ResourceGroupAnalyzer { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, ReportName = reportName, DatabaseName = db };
            await report.CollectReport();
            DataTable rows = Read(db, report.Query);
            Assert.Contains(rows.Rows.Cast<DataRow>(), r => r.ItemArray.Contains(expected));
        }

        [Theory]
        [InlineData("VMs Configuration Report", "Summary", "web01")]
        [InlineData("VMs Configuration Report", "Network", "nic-web01")]
        [InlineData("VMs Configuration Report", "Network", "nic-web02")]
        [InlineData("VMs Configuration Report", "Storage", "web01_OsDisk")]
        [InlineData("List of VMs", "", "sql01")]
        [InlineData("Access Control Lists", "", "Contributor")]
        public async Task VirtualMachineReportsAreCollected(string reportName, string tab, string expected)
        {
            SignIn();
            string db = Database("GroupVM");
            VirtualMachineReports report = new VirtualMachineReports { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, ReportName = reportName, TabName = tab, ReportCategory = "GroupVM", DatabaseName = db };
            await report.CollectReport();
            DataTable rows = Read(db, report.Query);
            Assert.True(rows.Rows.Cast<DataRow>().Any(r => r.ItemArray.Contains(expected)), Log);
        }

        [Theory]
        [InlineData("Virtual Networks", "vnet-web")]
        [InlineData("Network Security Groups", "nsg-web")]
        public async Task NetworkReportsAreCollected(string tab, string expected)
        {
            SignIn();
            string db = Database("Networking");
            NetworkAnalyzer report = new NetworkAnalyzer { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, ReportName = "Resource Groups Network Details", TabName = tab, DatabaseName = db };
            await report.CollectReport();
            DataTable rows = Read(db, report.Query);
            Assert.True(rows.Rows.Cast<DataRow>().Any(r => r.ItemArray.Contains(expected)), Log);
        }

        // Each report reads the accounts' contents from the storage services, with the account keys.
        [Theory]
        [InlineData("Account and Blobs", "banners/spring.jpg")]
        [InlineData("Blobs SAS", "cdn-read")]
        [InlineData("Queues", "orders")]
        [InlineData("Queues Storage Summary", "rebuild-index")]
        [InlineData("File Shares Summary", "webcontent")]
        [InlineData("File Shares and Directories", "ssl")]
        [InlineData("File Shares and Files", "web.config")]
        public async Task StorageReportsAreCollected(string reportName, string expected)
        {
            SignIn();
            string db = Database("StorageAccounts");
            Storage report = new Storage { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, ReportName = reportName, DatabaseName = db };
            await report.CollectReport();
            DataTable rows = Read(db, report.Query);
            Assert.True(rows.Rows.Cast<DataRow>().Any(r => r.ItemArray.Contains(expected)), Log);
        }

        [Fact]
        public async Task SqlServersAreCollected()
        {
            SignIn();
            string db = Database("SQLReports");
            SQLAnalyzer report = new SQLAnalyzer { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, ReportName = "SQL Servers", DatabaseName = db };
            await report.CollectReport();
            DataTable rows = Read(db, report.Query);
            Assert.True(rows.Rows.Cast<DataRow>().Any(r => r.ItemArray.Contains("k3x9classic")), Log);
        }

        [Fact]
        public async Task AccessControlListOfAResourceGroupIsCollected()
        {
            SignIn();
            string db = Database("AccessControlList");
            string scope = "/subscriptions/" + Subscription + "/resourceGroups/rg-web";
            AccessControlListAnalyzer report = new AccessControlListAnalyzer { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, strACLAnalyzerReportName = "AccessControlList", DataBaseNameAnalyzer = db };
            report.objTreeViewItemCollection = new SubscriptionsCollection { ContentName = "rg-web", ContentCategory = new KeyValuePair<string, List<string>>(scope, new List<string> { "Contoso Production", Subscription }) };
            await report.Collect();
            DataTable rows = Read(db, report.Query);
            Assert.True(rows.Rows.Cast<DataRow>().Any(r => r.ItemArray.Contains("Alice Smith")), Log);
        }

        [Fact]
        public async Task ActivityLogIsCollected()
        {
            SignIn();
            string db = Database("ActivityLogs");
            ActivityLogsAnalyzer report = new ActivityLogsAnalyzer { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, ReportName = "Activity Logs", DatabaseName = db };
            report.Subscription = Tuple.Create(Subscription, "Contoso Production", "Last month", DateTime.Now, DateTime.Now);
            await report.CollectReport();
            DataTable rows = Read(db, report.Query);
            Assert.True(rows.Rows.Count > 0, Log);
        }

        [Fact]
        public async Task VirtualMachineIsStoppedAndStarted()
        {
            SignIn();
            ManageVM manage = new ManageVM { clientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant };
            KeyValuePair<string, string> subscription = new KeyValuePair<string, string>(Subscription, "Contoso Production");
            await manage.GetVMForSpecificSubscr(subscription);
            await manage.CommandResourceActions(manage.observableVMProperties.Single(v => v.VMName == "web02"), "Stop");
            await manage.GetVMForSpecificSubscr(subscription);
            Assert.Equal("VM deallocated", manage.observableVMProperties.Single(v => v.VMName == "web02").Status);
            await manage.CommandResourceActions(manage.observableVMProperties.Single(v => v.VMName == "web02"), "Start");
            await manage.GetVMForSpecificSubscr(subscription);
            Assert.Equal("VM running", manage.observableVMProperties.Single(v => v.VMName == "web02").Status);
        }

        [Fact]
        public async Task RoleAssignmentIsAddedAndRemoved()
        {
            SignIn();
            SubscriptionsCollection group = await ResourceGroupNode("rg-data");
            ManageACLCollection add = new ManageACLCollection { clientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, strACLCollectionReportName = "AddAccessEntry", objTreeViewItemCollection = group };
            add.objListOfRoles = new ListOfRoles { strRoles = "Reader", RoleID = new KeyValuePair<string, string>("Reader", "/subscriptions/" + Subscription + "/providers/Microsoft.Authorization/roleDefinitions/acdd72a7-3385-48ef-bd42-f606fba81ae7") };
            add.strSelectedUsersandGroups.Add(new ListSelectedUsersandGroups { SelectedAccountID = "a1000000-0000-4000-8000-000000000002" });
            await add.CollectReport();
            ListEntries entry = await Entries(group, "Reader");
            Assert.NotNull(entry);
            ManageACLCollection remove = new ManageACLCollection { clientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, strACLCollectionReportName = "RemoveEntry", objTreeViewItemCollection = group, AccountID = entry.ID };
            await remove.CollectReport();
            Assert.Null(await Entries(group, "Reader"));
        }

        // A resource group's node in the tenant's subscription tree, as the access control window
        // shows it.
        async Task<SubscriptionsCollection> ResourceGroupNode(string name)
        {
            ManageACLCollection tree = new ManageACLCollection { clientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, strACLCollectionReportName = "Subscriptions" };
            await tree.CollectReport();
            return tree.observableSubCollection.SelectMany(t => t.lstCategory).SelectMany(s => s.lstCategory).Single(g => g.ContentName == name);
        }

        async Task<ListEntries> Entries(SubscriptionsCollection node, string role)
        {
            ManageACLCollection list = new ManageACLCollection { clientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, strACLCollectionReportName = "AccessControlList", objTreeViewItemCollection = node };
            await list.CollectReport();
            return list.lstEntries.FirstOrDefault(e => e.Role == role && e.Scope == "Assigned");
        }
    }
}
