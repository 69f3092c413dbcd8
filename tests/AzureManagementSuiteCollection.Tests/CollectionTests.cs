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
    public class CollectionTests : IDisposable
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
    }
}
