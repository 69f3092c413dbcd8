using System;
using System.Data;
using System.Data.SQLite;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Azure_Management_Suite_Analyzer;
using Azure_Management_Suite_Common;
using Microsoft.IdentityModel.Clients.ActiveDirectory;
using Newtonsoft.Json.Linq;
using Xunit;

namespace AzureManagementSuiteCollection.Tests
{
    // Report runs that stored nothing against the Azure stand-in (stubs/azure/start.sh): each runs
    // as the report window runs it (the category's tables, the analyzer, its query read back).
    public partial class CollectionTests
    {
        const string Development = "7a2b9c4d-1e3f-4a5b-8c6d-2e4f6a8b0c1d";

        // The report window's DisplayValues: the query filled into a DataSet.
        static DataRow[] Rows(string db, string query)
        {
            SQLiteConnection connection;
            Assert.True(Common.OpenSQLiteConnection(db, "DisplayValues", out connection));
            DataSet result = new DataSet();
            try { new SQLiteDataAdapter(query, connection).Fill(result, "ResultTable"); }
            finally { Common.CloseSQLiteConnection(connection); }
            return result.Tables["ResultTable"].Rows.Cast<DataRow>().ToArray();
        }

        async Task<DataRow[]> VirtualMachines(string report, string tab = "")
        {
            string db = Database("GroupVM");
            VirtualMachineReports analyzer = new VirtualMachineReports { ClientId = ClientId, ClientSecret = "stand-in-secret", redirectClientUri = Redirect, strTenantName = Tenant, ReportName = report, TabName = tab, ReportCategory = "GroupVM", DatabaseName = db };
            await analyzer.CollectReport();
            return Rows(db, analyzer.Query);
        }

        // The deployments of a VM no longer listed, read page by page; the collection signs in
        // with the tenant's application secret.
        [Fact]
        public async Task RemovedVMIsFoundFromItsDeployment()
        {
            SignIn();
            DataRow[] rows = await VirtualMachines("Removed VMs");
            Assert.Equal("app03", Assert.Single(rows)["VM Name"]);
            Assert.DoesNotContain("Login", Log);
        }

        // A copy of the stand-in paging its lists by 2, on ports of its own with the running
        // stand-in's certificate, for the duration of the steps given.
        async Task WithPagedStandIn(Func<Task> steps)
        {
            ProcessStartInfo start = new ProcessStartInfo("python3", Source("stubs/azure/server.py") + " --port 44331 --storage-port 44332 --state " + Path.Combine(Path.GetTempPath(), "azure-standin")) { UseShellExecute = false, RedirectStandardOutput = true };
            start.EnvironmentVariables["AZURE_STANDIN_PAGESIZE"] = "2";
            using (Process standIn = Process.Start(start))
            {
                standIn.StandardOutput.ReadLine();
                Environment.SetEnvironmentVariable(AzureSdkStandIn.Endpoints.Setting, "https://localhost:44331/");
                try
                {
                    SignIn();
                    await steps();
                }
                finally
                {
                    Environment.SetEnvironmentVariable(AzureSdkStandIn.Endpoints.Setting, null);
                    standIn.Kill();
                }
            }
        }

        // A copy of the stand-in answering from its data file as edited, with its storage
        // services, on ports of its own, for the duration of the steps given.
        async Task WithEditedStandIn(Action<JObject> edit, Func<Task> steps)
        {
            string data = Path.Combine(root, "standin-data");
            Directory.CreateDirectory(data);
            JObject tenant = JObject.Parse(File.ReadAllText(Source("stubs/azure/data/tenant.json")));
            edit(tenant);
            File.WriteAllText(Path.Combine(data, "tenant.json"), tenant.ToString());
            ProcessStartInfo start = new ProcessStartInfo("python3", Source("stubs/azure/server.py") + " --port 44341 --storage-port 44342 --data " + data + " --state " + Path.Combine(Path.GetTempPath(), "azure-standin")) { UseShellExecute = false, RedirectStandardOutput = true };
            using (Process standIn = Process.Start(start))
            {
                standIn.StandardOutput.ReadLine();
                Environment.SetEnvironmentVariable(AzureSdkStandIn.Endpoints.Setting, "https://localhost:44341/");
                Environment.SetEnvironmentVariable(AzureSdkStandIn.Endpoints.StorageSetting, "http://127.0.0.1:44342/");
                try
                {
                    SignIn();
                    await steps();
                }
                finally
                {
                    Environment.SetEnvironmentVariable(AzureSdkStandIn.Endpoints.Setting, null);
                    Environment.SetEnvironmentVariable(AzureSdkStandIn.Endpoints.StorageSetting, null);
                    standIn.Kill();
                }
            }
        }

        // A VM listed on an earlier page is not taken as removed, and a removed VM's deployment on
        // a later page is.
        [Fact]
        public Task VMOfAnEarlierPageIsNotRecordedAsRemoved()
        {
            return WithPagedStandIn(async () =>
            {
                DataRow[] removed = await VirtualMachines("Removed VMs");
                Assert.DoesNotContain(removed, r => (string)r["VM Name"] == "web01");
                Assert.Contains(removed, r => (string)r["VM Name"] == "app03");
            });
        }

        // Deployments of other resources, one with parameters and one without, listed before
        // app03's.
        [Fact]
        public Task RemovedVMAfterADeploymentOfAnotherResourceIsFound()
        {
            return WithEditedStandIn(tenant =>
            {
                JArray deployments = (JArray)tenant["subscriptions"][0]["deployments"];
                foreach (string name in new[] { "storage-deployment", "empty-deployment" })
                {
                    JObject other = (JObject)deployments.Single(d => (string)d["name"] == "web02-deployment").DeepClone();
                    other["id"] = ((string)other["id"]).Replace("web02-deployment", name);
                    other["name"] = name;
                    other["properties"]["parameters"] = JObject.Parse("{storageAccountName:{type:'String',value:'contosostore'}}");
                    if (name == "empty-deployment") ((JObject)other["properties"]).Remove("parameters");
                    deployments.AddFirst(other);
                }
            }, async () => Assert.Equal("app03", Assert.Single(await VirtualMachines("Removed VMs"))["VM Name"]));
        }

        [Fact]
        public async Task PasswordResetOfAVMIsReported()
        {
            SignIn();
            DataRow row = Assert.Single(await VirtualMachines("Password Change Report"));
            Assert.Equal(new object[] { "web01", "contosoadmin", "admin@contoso.onmicrosoft.com" }, new[] { row["VM Name"], row["Target Account Name"], row["Change made by"] });
        }

        // A password reset whose activity log holds no event of it (web01's, and one on
        // classicvm01, whose deployment has no event) is still reported, with no caller.
        [Fact]
        public Task PasswordResetWithoutAnEventIsReported()
        {
            return WithEditedStandIn(tenant =>
            {
                JObject s = (JObject)tenant["subscriptions"][0];
                s["events"].Where(e => ((string)e["resourceId"] ?? "").EndsWith("/extensions/enablevmaccess")).ToList().ForEach(e => e.Remove());
                s["resources"].Single(r => (string)r["name"] == "classicvm01")["properties"]["extensions"].Last.AddAfterSelf(JObject.Parse("{extension:'VMAccessAgent',parameters:{Public:{UserName:'classicadmin'}}}"));
                JObject reset = (JObject)s["deployments"].Single(d => (string)d["name"] == "web01-resetpassword").DeepClone();
                reset["id"] = ((string)reset["id"]).Replace("rg-web", "contoso-classic").Replace("web01-resetpassword", "classicvm01-reset");
                reset["name"] = "classicvm01-reset";
                reset["_operations"][0]["properties"]["targetResource"]["id"] = "/subscriptions/" + Subscription + "/resourceGroups/contoso-classic/providers/Microsoft.ClassicCompute/virtualMachines/classicvm01/extensions/VMAccessAgent";
                ((JArray)s["deployments"]).Add(reset);
            }, async () =>
            {
                DataRow row = Assert.Single(await VirtualMachines("Password Change Report"));
                Assert.Equal(new object[] { "web01", "contosoadmin", "" }, new[] { row["VM Name"], row["Target Account Name"], row["Change made by"] });
                string db = Database("GroupVM");
                VirtualMachineReports report = new VirtualMachineReports { ReportName = "Password Change Report", ReportCategory = "GroupVM", DatabaseName = db };
                AuthenticationContext context = new AuthenticationContext(AzureSdkStandIn.Endpoints.Authority(Tenant), false, new FileCache(Product.CurrentPath("Token", true) + "\\" + Tenant + ".dat"));
                string token = (await context.AcquireTokenAsync("https://management.core.windows.net/", ClientId, new UserPasswordCredential("admin@" + Tenant, "Stand-in#1"))).AccessToken;
                await new Azure_Management_Suite_Collection.Virtual_Machines { DatabaseName = db, TableName = report.TableName, Fields = report.Fields }.GetClassicVMPassowrd(token, new System.Collections.Generic.KeyValuePair<string, string>(Subscription, "Contoso Production"));
                row = Rows(db, report.Query).Single(r => (string)r["VM Name"] == "classicvm01");
                Assert.Equal(new object[] { "classicadmin", "" }, new[] { row["Target Account Name"], row["Change made by"] });
            });
        }

        // A classic container's access policy with neither a start nor an expiry time.
        [Fact]
        public Task AccessPolicyWithoutTimesIsCollected()
        {
            return WithEditedStandIn(tenant =>
            {
                JObject account = (JObject)tenant["subscriptions"][0]["classic"]["storageServices"].Single(a => (string)a["Name"] == "contosoclassic01");
                ((JArray)account["_storage"]["containers"][0]["policies"]).Add(JObject.Parse("{id:'open-ended',permission:'r'}"));
            }, async () =>
            {
                string db = Database("StorageAccounts");
                Storage report = new Storage { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, ReportName = "Blobs SAS", DatabaseName = db };
                await report.CollectReport();
                Assert.Contains(Rows(db, report.Query), r => (string)r["Policy Name"] == "open-ended");
            });
        }

        // A VM with a second data disk, which gets a row of its own on the Storage tab.
        [Fact]
        public Task EveryDataDiskIsCollected()
        {
            return WithEditedStandIn(tenant =>
            {
                JArray disks = (JArray)tenant["subscriptions"][0]["resources"].Single(r => (string)r["name"] == "web01")["properties"]["storageProfile"]["dataDisks"];
                disks.Add(JObject.Parse("{lun:1,name:'web01_DataDisk_1',caching:'None',createOption:'Empty',diskSizeGB:64}"));
            }, async () =>
            {
                DataRow[] rows = await VirtualMachines("VMs Configuration Report", "Storage");
                Assert.Equal(new[] { "web01_DataDisk_0", "web01_DataDisk_1" }, rows.Where(r => (string)r["VM Name"] == "web01").Select(r => r["Disk Name"] as string));
            });
        }

        // web01's boot diagnostics account lies in another resource group; its event log table
        // holds a logon and the logoff that ends it.
        [Fact]
        public async Task LogonOfAVMIsReported()
        {
            SignIn();
            DataRow row = Assert.Single(await VirtualMachines("User Log on/off History"));
            Assert.Equal(new object[] { "web01", "contosoadmin", "0:8:30:0" }, new[] { row["VM Name"], row["Account Name"], row["Duration"] });
        }

        // web02 and sql01 have no extensions.
        [Fact]
        public async Task HardwareOfEveryVMIsCollected()
        {
            SignIn();
            DataRow[] rows = await VirtualMachines("VMs Configuration Report", "Hardware");
            Assert.Equal(new[] { "rg-data/sql01/14336", "rg-web/web01/7168", "rg-web/web02/3584" }, rows.Select(r => r["Resource Group Name"] + "/" + r["VM Name"] + "/" + r["Memory (MB)"]).OrderBy(s => s));
        }

        [Theory]
        [InlineData(0)]
        [InlineData(1)]
        public async Task CostOfAMonthIsCollected(int monthsBack)
        {
            SignIn();
            DateTime first = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1).AddMonths(-monthsBack);
            CostAnalysisInput range = new CostAnalysisInput { DateRange = monthsBack == 0 ? "This Month" : "Last Month", StartDate = first, EndDate = monthsBack == 0 ? DateTime.Today : first.AddMonths(1).AddSeconds(-1) };
            string db = Database("CostAnalysisReport");
            AnalyzerCommon analyzer = new AnalyzerCommon { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, ReportName = "Cost Analysis Report", ReportCategory = "CostAnalysisReport", DatabaseName = db, SelectedDateRange = range };
            await analyzer.CollectReport();
            DataRow web01 = Rows(db, analyzer.Query).Single(r => (string)r["Resource Name"] == "web01");
            Assert.True(Convert.ToDouble(web01["Bill Usage"]) > 0, Log);
        }

        // The classic server is the Resource Manager server of rg-data too.
        [Theory]
        [InlineData("SQL Databases", "inventory")]
        [InlineData("Access Control Lists", "Owner")]
        public async Task ReportsOfAClassicSqlServerAreCollected(string report, string expected)
        {
            SignIn();
            string db = Database("SQLReports");
            SQLAnalyzer analyzer = new SQLAnalyzer { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, ReportName = report, DatabaseName = db };
            await analyzer.CollectReport();
            Assert.Contains(Rows(db, analyzer.Query), r => r.ItemArray.Contains(expected));
        }

        // A regional format whose own date text does not parse back.
        [Theory]
        [InlineData("GroupVM", "Usage Timeline History", "web01")]
        [InlineData("StorageAccounts", "Queues Storage Summary", "rebuild-index")]
        [InlineData("SQLReports", "Deleted Databases", "olddb")]
        [InlineData("SQLReports", "SQL Databases", "inventory")]
        public async Task DatesAreReadBackWhateverTheRegionalFormat(string category, string report, string expected)
        {
            SignIn();
            CultureInfo culture = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = CultureInfo.DefaultThreadCurrentCulture = new CultureInfo("et-EE");
            try
            {
                string db = Database(category), query;
                switch (category)
                {
                    case "GroupVM": { var a = new VirtualMachineReports { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, ReportName = report, ReportCategory = category, DatabaseName = db }; await a.CollectReport(); query = a.Query; break; }
                    case "StorageAccounts": { var a = new Storage { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, ReportName = report, DatabaseName = db }; await a.CollectReport(); query = a.Query; break; }
                    default: { var a = new SQLAnalyzer { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, ReportName = report, DatabaseName = db }; await a.CollectReport(); query = a.Query; break; }
                }
                Assert.Contains(Rows(db, query), r => r.ItemArray.Contains(expected));
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = culture;
                CultureInfo.DefaultThreadCurrentCulture = null;
            }
        }

        [Theory]
        [InlineData(Subscription, "Contoso Subscription", "Microsoft.Compute/virtualMachines/start/action")]
        [InlineData(Development, "Contoso Development", "Microsoft.Resources/subscriptions/resourceGroups/write")]
        public async Task ActivityOfLastMonthIsCollected(string subscription, string name, string operation)
        {
            SignIn();
            string db = Database("ActivityLogs");
            ActivityLogsAnalyzer analyzer = new ActivityLogsAnalyzer { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, ReportName = "Activity Logs", DatabaseName = db };
            analyzer.Subscription = Tuple.Create(subscription, name, "Last month", DateTime.Now, DateTime.Now);
            await analyzer.CollectReport();
            Assert.Contains(Rows(db, analyzer.Query), r => (string)r["Operation Name"] == operation);
        }

        [Fact]
        public async Task SecondSubscriptionHasItsCreationAndQuotas()
        {
            SignIn();
            string db = Database("Subscriptions");
            SubscriptionReports analyzer = new SubscriptionReports { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, ReportName = "Subscriptions", DatabaseName = db };
            await analyzer.CollectReport();
            DataRow row = Rows(db, analyzer.Query).Single(r => r.ItemArray.Contains(Development));
            Assert.Equal(DateTime.UtcNow.AddDays(-400).ToShortDateString(), row["Created Time"]);
            Assert.Equal(new object[] { "0/20", "0/100", "0/20" }, new[] { row["Core Count(Min/Max)"], row["Storage Accounts Count (Min/Max)"], row["Hosted Services Count (Min/Max)"] });
        }
    }
}
