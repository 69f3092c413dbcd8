using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using Azure_Management_Suite_Analyzer;
using Azure_Management_Suite_Common;
using Xunit;

namespace AzureManagementSuiteAnalyzer.Tests
{
    // Product paths, the tenant and the back end are process-wide, so every test stays in this class.
    public class AnalyzerTests : IDisposable
    {
        readonly string root = Path.Combine(Path.GetTempPath(), "amsa" + Guid.NewGuid().ToString("N"));
        readonly string azure;

        // The installed layout (ARKWEConfiguration.xml names the data folder) and a signed-in tenant.
        public AnalyzerTests()
        {
            azure = Path.Combine(root, "Azure");
            Directory.CreateDirectory(Path.Combine(azure, "Settings"));
            Product.CommonApplicationDataFolder = root;
            Azure_Management_Suite_Common.ProductConfiguration.ConfigurationManager.ProductConfig = new Configuration { CommonAppDataPath = root };
            Azure_Management_Suite_Common.ProductConfiguration.ConfigurationManager.Serialize();
            Common.BackEndDatabase = Common.DatabaseOption.SQLite;
            Common.TenantName = "contoso.onmicrosoft.com";
            Common.TenantUserName = "admin";
        }

        public void Dispose()
        {
            SQLiteConnection.ClearAllPools();
            Directory.Delete(root, true);
        }

        string Log => File.Exists(Path.Combine(azure, "ARKWEAzureErrorLog.Log")) ? File.ReadAllText(Path.Combine(azure, "ARKWEAzureErrorLog.Log")) : "";

        // What the report window and the schedule runner do before a report: the table check of
        // the category, then the tenant's SQLite file by its path.
        static string Prepare(string category)
        {
            DataHandler handler = new DataHandler { Gstr_Resource = category, Gstr_Path = Product.CurrentPath("", true) };
            Assert.True(handler.CheckSQLiteDB(category));
            return Product.CurrentPath(DataHandler.GetSQliteDBName(category), true);
        }

        // A collector's statement: Insert Into <TableName>(<Fields>,[Session Index],[Status Recorded as on]) Values (...).
        static void Collect(string db, string table, string fields, int session, string tag)
        {
            SQLiteConnection connection;
            Assert.True(Common.OpenSQLiteConnection(db, "Test", out connection));
            Dictionary<string, string> types = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            using (SQLiteCommand info = new SQLiteCommand("PRAGMA table_info(" + table + ")", connection))
            using (SQLiteDataReader r = info.ExecuteReader())
                while (r.Read()) types[r.GetString(1)] = r.GetString(2).ToLowerInvariant();
            List<string> names = fields.Split(',').Select(f => f.Trim().Trim('[', ']')).ToList();
            if (types.ContainsKey("Session Index")) names.AddRange(new[] { "Session Index", "Status Recorded as on" });
            using (SQLiteCommand insert = new SQLiteCommand("Insert Into " + table + "(" + string.Join(",", names.Select(n => "[" + n + "]")) + ") Values (" + string.Join(",", names.Select((n, i) => "@p" + i)) + ")", connection))
            {
                for (int i = 0; i < names.Count; i++)
                {
                    string type = types[names[i]];
                    object value = names[i] == "Session Index" ? session : type == "datetime" ? DateTime.Now : type == "int" || type == "integer" ? 3 : type == "double" || type == "float" ? 1.5 : (object)(tag + " " + names[i]);
                    insert.Parameters.AddWithValue("@p" + i, value);
                }
                insert.ExecuteNonQuery();
            }
            Common.CloseSQLiteConnection(connection);
        }

        // What the report window's DisplayValues does with the analyzer's query.
        static DataTable Read(string db, string query)
        {
            SQLiteConnection connection;
            Assert.True(Common.OpenSQLiteConnection(db, "Test", out connection));
            DataSet result = new DataSet();
            new SQLiteDataAdapter(query, connection).Fill(result, "ResultTable");
            Common.CloseSQLiteConnection(connection);
            return result.Tables["ResultTable"];
        }

        [Fact]
        public void SQLiteSchemaIsCreatedOnceForEveryArea()
        {
            string[] areas = { "Subscriptions", "ResourceGroups", "GroupVM", "VirtualMachineUpTime", "StorageAccounts", "CloudServices", "ActivityLogs", "Networking", "SQLReports", "AccessControlList", "CostAnalysisReport", "Filter" };
            foreach (string area in areas) Prepare(area);
            foreach (string area in areas) Prepare(area);
            SQLiteConnection connection;
            Assert.True(Common.OpenSQLiteConnection(Path.Combine(azure, "contoso.onmicrosoft.comadmin.sqlite"), "Test", out connection));
            List<string> tables = Common.GetTableNamesinSQLite(connection);
            Common.CloseSQLiteConnection(connection);
            Assert.Equal(46, tables.Count);
            Assert.Contains("tblAzureSubscriptions", tables);
            Assert.Contains("tblClassicVMUptimeHistory", tables);
            Assert.Contains("tblNetworkSecurityGroupsClassic", tables);
            Assert.Contains("tblFilter", tables);
            // The second pass finds every table and creates none again.
            Assert.DoesNotContain("already exists", Log);
        }

        [Theory]
        [InlineData("Subscriptions", "Subscriptions", "", 1)]
        [InlineData("ResourceGroups", "Resources List", "", 1)]
        [InlineData("ResourceGroups", "Deployments List", "", 1)]
        [InlineData("ResourceGroups", "Administrative Account Privileges", "", 1)]
        [InlineData("GroupVM", "List of VMs", "", 1)]
        [InlineData("GroupVM", "User Log on/off History", "", 2)]
        [InlineData("GroupVM", "Usage Timeline History", "", 2)]
        [InlineData("GroupVM", "List Categories of VM", "", 1)]
        [InlineData("GroupVM", "Password Change Report", "", 2)]
        [InlineData("GroupVM", "Access Control Lists", "", 1)]
        [InlineData("GroupVM", "Removed VMs", "", 1)]
        [InlineData("GroupVM", "VMs Configuration Report", "Summary", 1)]
        [InlineData("GroupVM", "VMs Configuration Report", "Hardware", 1)]
        [InlineData("GroupVM", "VMs Configuration Report", "Network", 1)]
        [InlineData("GroupVM", "VMs Configuration Report", "Storage", 1)]
        [InlineData("GroupVM", "Classic VMs Configuration Report", "Summary", 1)]
        [InlineData("GroupVM", "Classic VMs Configuration Report", "Hardware", 1)]
        [InlineData("GroupVM", "Classic VMs Configuration Report", "Network", 1)]
        [InlineData("GroupVM", "Classic VMs Configuration Report", "Storage", 1)]
        [InlineData("VirtualMachineUpTime", "UP Time History", "", 2)]
        [InlineData("VirtualMachineUpTime", "UP Time History (Classic)", "", 2)]
        [InlineData("StorageAccounts", "Account and Blobs", "", 1)]
        [InlineData("StorageAccounts", "Blobs SAS", "", 1)]
        [InlineData("StorageAccounts", "Queues", "", 1)]
        [InlineData("StorageAccounts", "Queues Storage Summary", "", 1)]
        [InlineData("StorageAccounts", "File Shares Summary", "", 1)]
        [InlineData("StorageAccounts", "File Shares and Directories", "", 1)]
        [InlineData("StorageAccounts", "File Shares and Files", "", 1)]
        [InlineData("CloudServices", "Cloud Services", "Summary", 1)]
        [InlineData("CloudServices", "Cloud Services", "Role Instances", 1)]
        [InlineData("CloudServices", "Cloud Services", "Certificates", 1)]
        [InlineData("Networking", "Resource Groups Network Details", "Virtual Networks", 1)]
        [InlineData("Networking", "Resource Groups Network Details", "Network Interfaces", 1)]
        [InlineData("Networking", "Resource Groups Network Details", "Network Security Groups", 1)]
        [InlineData("Networking", "Classic Network Details", "Virtual Networks", 1)]
        [InlineData("Networking", "Classic Network Details", "Network Security Groups", 1)]
        [InlineData("SQLReports", "SQL Servers", "", 1)]
        [InlineData("SQLReports", "SQL Databases", "", 1)]
        [InlineData("SQLReports", "Deleted Databases", "", 1)]
        [InlineData("SQLReports", "Access Control Lists", "", 1)]
        [InlineData("SQLReports", "List of Firewall rules", "", 1)]
        [InlineData("ActivityLogs", "Activity Logs", "", 1)]
        [InlineData("AccessControlList", "Access Control List", "", 2)]
        [InlineData("CostAnalysisReport", "Cost Analysis Report", "", 2)]
        public void ReportReadsBackTheCollectedRows(string category, string report, string tab, int rows)
        {
            // Each analyzer as the report window sets it up; the table and column list it hands its
            // collector, and the query it reads back with. No collection has run: session 0.
            string table, fields, query;
            switch (category)
            {
                case "Subscriptions": { var a = new SubscriptionReports { ReportName = report }; table = a.TableName; fields = a.Fields; query = a.Query; break; }
                case "ResourceGroups": { var a = new ResourceGroupAnalyzer { ReportName = report }; table = a.TableName; fields = a.Fields; query = a.Query; break; }
                case "StorageAccounts": { var a = new Storage { ReportName = report }; table = a.TableName; fields = a.Fields; query = a.Query; break; }
                case "CloudServices": { var a = new CloudServiceAnalyzer { ReportName = report, TabName = tab }; table = a.TableName; fields = a.Fields; query = a.Query; break; }
                case "Networking": { var a = new NetworkAnalyzer { ReportName = report, TabName = tab }; table = a.TableName; fields = a.FieldsForCollection; query = a.Query; break; }
                case "SQLReports": { var a = new SQLAnalyzer { ReportName = report }; table = a.TableName; fields = a.Fields; query = a.Query; break; }
                case "ActivityLogs": { var a = new ActivityLogsAnalyzer { ReportName = report }; table = a.TableName; fields = a.Fields; query = a.Query; break; }
                case "AccessControlList": { var a = new AccessControlListAnalyzer { strACLAnalyzerReportName = report }; table = a.TableName; fields = a.Fields; query = a.Query; break; }
                case "CostAnalysisReport": { var a = new AnalyzerCommon { ReportName = report }; table = a.TableName; fields = a.Fields; query = a.Query; break; }
                default: { var a = new VirtualMachineReports { ReportName = report, TabName = tab, ReportCategory = category }; table = a.TableName; fields = a.Fields; query = a.Query; break; }
            }
            string db = Prepare(category);
            Collect(db, table, fields, 0, "now");
            Collect(db, table, fields, 4, "then");
            DataTable result = Read(db, query);
            Assert.Equal(query.Substring(0, query.IndexOf(" From ")).Split(',').Length, result.Columns.Count);
            Assert.Equal(rows, result.Rows.Count);
            // A report read per session shows only the latest run's rows; the rest show every run.
            Assert.Contains(result.Rows.Cast<DataRow>(), r => r.ItemArray.OfType<string>().Any(v => v.StartsWith("now ")));
        }

        [Fact]
        public void SQLServerNamesFollowTenantAndDatabaseMode()
        {
            // The SQL Server branch (no server here): one database, per machine or shared, and a
            // per-tenant table prefix.
            Common.BackEndDatabase = Common.DatabaseOption.SQL;
            Common.TenantUserName = "bob";
            Common.SQLDatabaseCreated = Common.SQLDatabaseCreation.SingleDB;
            Assert.Equal("ARKWEAzure", DataHandler.GetSQLDBName("SQLReports"));
            Common.SQLDatabaseCreated = Common.SQLDatabaseCreation.MultipleDB;
            Assert.Equal("ARKWEAzure-" + Environment.MachineName, DataHandler.GetSQLDBName("SQLReports"));
            Assert.Equal("contosobob", DataHandler.GetTableResName());
            Assert.Equal("SELECT DISTINCT [Server Name],[Account Name],[Account Type],[Role Assignment Name],[Created by],[Created on] From [contosobobtblAccessControlList] Where [Session Index] =0", new SQLAnalyzer { ReportName = "Access Control Lists" }.Query);
            Common.BackEndDatabase = Common.DatabaseOption.SQLite;
            Assert.Equal("", DataHandler.GetTableResName());
            Assert.False(new DataHandler().CheckSQLExistence("ARKWEAzure"));
        }
    }
}
