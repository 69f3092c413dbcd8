using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using Azure_Management_Suite_Common;
using Pelvera.Enterprise.Services.Logging;
using Xunit;

namespace AzureManagementSuiteCommon.Tests
{
    // Product paths and the back end are process-wide, so every test stays in this one class.
    public partial class CommonTests : IDisposable
    {
        readonly string root = Path.Combine(Path.GetTempPath(), "amsc" + Guid.NewGuid().ToString("N"));
        readonly string azure;

        // The installed layout: ARKWEConfiguration.xml in the program data folder names the data
        // folder, whose Azure\Settings folder the installer creates.
        public CommonTests()
        {
            azure = Path.Combine(root, "Azure");
            Directory.CreateDirectory(Path.Combine(azure, "Settings"));
            Product.CommonApplicationDataFolder = root;
            Azure_Management_Suite_Common.ProductConfiguration.ConfigurationManager.ProductConfig = new Configuration { CommonAppDataPath = root };
            Azure_Management_Suite_Common.ProductConfiguration.ConfigurationManager.Serialize();
            Common.BackEndDatabase = Common.DatabaseOption.SQLite;
        }

        public void Dispose()
        {
            SQLiteConnection.ClearAllPools();
            Directory.Delete(root, true);
        }

        string Database(int rows)
        {
            string file = Path.Combine(azure, "Azure.db");
            SQLiteConnection connection;
            Assert.True(Common.OpenSQLiteConnection(file, "Test", out connection));
            Assert.True(Common.ExecuteSQLiteQuery("CREATE TABLE VMs (Name TEXT, State TEXT)", connection));
            for (int i = 1; i <= rows; i++)
                Assert.True(Common.ExecuteSQLiteQuery("INSERT INTO VMs VALUES ('vm" + i + "', 'running')", connection));
            Common.CloseSQLiteConnection(connection);
            return file;
        }

        [Fact]
        public void SQLiteHelpersCreateQueryAndListTables()
        {
            string file = Database(3);
            SQLiteConnection connection;
            Assert.True(Common.OpenSQLiteConnection(file, "Test", out connection));
            Assert.Equal(new List<string> { "VMs" }, Common.GetTableNamesinSQLite(connection));
            Assert.Equal(3, Common.ExecuteSQliteReader("SELECT * FROM VMs", connection).Rows.Count);
            Assert.Null(Common.ExecuteSQliteReader("SELECT * FROM Missing", connection));
            Assert.False(Common.ExecuteSQLiteQuery("INSERT INTO Missing VALUES (1)", connection));
            Common.CloseSQLiteConnection(connection);
            Assert.Contains("ExecuteSQliteReader", File.ReadAllText(Path.Combine(azure, "ARKWEAzureErrorLog.Log")));
        }

        [Fact]
        public void ScheduledDeliveryExportsCsvWithEvaluationCap()
        {
            string file = Database(15);
            // What the licence engine leaves for an evaluation copy: the records limit.
            CommonProject.Valuestore.AzureEvalLimit = "10";
            ExportSettingsInfo settings = new ExportSettingsInfo { ReportName = "Virtual Machines", ReportGenerateDate = "today", ApplicationDirectoryPath = azure };
            new Deliveryoptions().ExportReportinScheduleUsingReportServices(settings, "SELECT Name, State FROM VMs", file, "CSV");
            string[] lines = File.ReadAllLines(Path.Combine(azure, "Virtual Machines.CSV"));
            Assert.Contains("\"Name\",\"State\"", lines);
            Assert.Equal(10, lines.Count(l => l.StartsWith("\"vm")));
        }

        [Fact]
        public void SmtpSettingsAreStoredAndReadBack()
        {
            string server = null, from = null;
            Common.GetPreviousSettings(ref server, ref from);
            Assert.Equal("", server);
            Common.StoreConfigSettings("127.0.0.1", "reports@example.test");
            Common.GetPreviousSettings(ref server, ref from);
            Assert.Equal("127.0.0.1", server);
            Assert.Equal("reports@example.test", from);
        }

        [Fact]
        public void DatabaseProfileGivesBackEndDetails()
        {
            string profile = Path.Combine(azure, "Database.xml");
            File.WriteAllText(profile, "<DATABASEPROFILE><Database_x0020_Details><DATABASE>ARKWEAzure</DATABASE><Iswindows>False</Iswindows><SQLServerName>127.0.0.1</SQLServerName><SQLServerUserName>sa</SQLServerUserName></Database_x0020_Details></DATABASEPROFILE>");
            bool windows = true;
            string server = "", user = "";
            Assert.Equal("ARKWEAzure", Common.FindDatabase(profile, ref windows, ref server, ref user));
            Assert.False(windows);
            Assert.Equal("127.0.0.1", server);
            Assert.Equal("sa", user);
        }

        [Fact]
        public void ActivityLogGetsHeaderOnceAndOneBlockPerAction()
        {
            VMProperties vm = new VMProperties { VMName = "vm1", ResourceGroup = "rg1", SubscriptionName = "Pay-As-You-Go" };
            Common.ManageVMLogNew("Stop", vm);
            Common.ManageVMLogNew("Start", vm);
            string log = File.ReadAllText(Path.Combine(azure, "Activitylog.log"));
            Assert.Equal(1, log.Split(new[] { "ARKWE\\9x Activitylog" }, StringSplitOptions.None).Length - 1);
            Assert.Contains("Action: Stop", log);
            Assert.Contains("Action: Start", log);
            Assert.Contains("Resource Group: rg1", log);
        }

        [Fact]
        public void ProfileKeepsThePasswordOfATenantAccount()
        {
            string user = "tenant-admin-" + Guid.NewGuid().ToString("N");
            Assert.True(ProfileManagement.AddProfile(user, "secret"));
            Assert.True(ProfileManagement.IsProfileExist(user));
            Assert.Equal("secret", ProfileManagement.GetPasswordForProfile(user));
        }

        [Fact]
        public void DeliveryToAnUnreachableMailServerIsLogged()
        {
            Directory.CreateDirectory(CommonProject.Product.CurrentPath("Export", true).Replace('\\', Path.DirectorySeparatorChar));
            CommonProject.Valuestore.AzureEvalLimit = "10";
            ExportSettingsInfo settings = new ExportSettingsInfo { ReportName = "Virtual Machines", ReportGenerateDate = "today", SQLQueryListExpEmail = new List<string> { "SELECT Name, State FROM VMs" } };
            string log = CommonProject.Product.CurrentPath(Common.ERROR_LOG_FILE_NAME, true).Replace('\\', Path.DirectorySeparatorChar);
            Directory.CreateDirectory(Path.GetDirectoryName(log));
            // Port 1 on this machine: nothing listens, so the send fails as with a wrong SMTP host.
            new Deliveryoptions().EmailReportScheduleViewerDataExport(settings, Database(3), "admin@example.test", "Unsent", "Scheduled report", "127.0.0.1:1", "reports@example.test", "CSV", false);
            Assert.Contains("Mailer\tSendMailInScheduleMode", File.ReadAllText(log));
        }

        [Fact]
        public void ScheduledDeliveryMailsTheReport()
        {
            // The SMTP sink of stubs/smtp (started by .ci/run) keeps each message in its mail folder.
            string mail = Environment.GetEnvironmentVariable("SMTP_SINK_DIR");
            for (string dir = AppDomain.CurrentDomain.BaseDirectory; mail == null && dir != null; dir = Path.GetDirectoryName(dir))
                if (Directory.Exists(Path.Combine(dir, "stubs", "smtp"))) mail = Path.Combine(dir, "stubs", "smtp", "mail");
            string subject = "Virtual Machines " + Guid.NewGuid().ToString("N");
            // The suite's export folder, which the installer creates.
            Directory.CreateDirectory(CommonProject.Product.CurrentPath("Export", true).Replace('\\', Path.DirectorySeparatorChar));
            CommonProject.Valuestore.AzureEvalLimit = "10";
            ExportSettingsInfo settings = new ExportSettingsInfo { ReportName = "Virtual Machines", ReportGenerateDate = "today", SQLQueryListExpEmail = new List<string> { "SELECT Name, State FROM VMs" } };
            new Deliveryoptions().EmailReportScheduleViewerDataExport(settings, Database(3), "admin@example.test", subject, "Scheduled report", "127.0.0.1:" + (Environment.GetEnvironmentVariable("SMTP_SINK_PORT") ?? "2525"), "reports@example.test", "CSV", false);
            string message = Directory.GetFiles(mail, "*.eml").Select(File.ReadAllText).Single(m => m.Contains(subject));
            Assert.Contains("admin@example.test", message);
            Assert.Contains("Virtual Machines", message);
        }

        [Fact]
        public async System.Threading.Tasks.Task TenantIsAddedOnlyWithItsClientSecret()
        {
            // The Azure stand-in (stubs/azure, started by .ci/run) is the tenant's sign-in authority.
            AzureConnectionManager.strTenantName = "contoso.onmicrosoft.com";
            AzureConnectionManager.clientId = "d4000000-0000-4000-8000-000000000001";
            // A wrong secret first: once a token is issued, ADAL answers from its shared cache.
            AzureConnectionManager.clientsecret = "wrong";
            Assert.False(await AzureConnectionManager.ConnectToClientAzureTenant());
            Assert.Contains("ConnectToClientAzureTenant", File.ReadAllText(Path.Combine(azure, "ARKWEAzureErrorLog.Log")));
            AzureConnectionManager.clientsecret = "stand-in-secret";
            Assert.True(await AzureConnectionManager.ConnectToClientAzureTenant());
        }

        // Collectors log from several threads at once into a run's folder, as the schedule runner
        // sets it; each line is written.
        [Fact]
        public void LinesLoggedFromSeveralThreadsAreAllWritten()
        {
            string tag = Guid.NewGuid().ToString("N");
            LogService.ErrorLogFolderPath = azure;
            try
            {
                System.Threading.Tasks.Parallel.For(0, 200, new System.Threading.Tasks.ParallelOptions { MaxDegreeOfParallelism = 4 }, i => LogService.WriteToLog("Test", tag, "line " + i));
            }
            finally
            {
                LogService.ErrorLogFolderPath = "";
            }
            Assert.Equal(200, File.ReadAllLines(Path.Combine(azure, "ARKWEAzureErrorLog.Log")).Count(l => l.Contains(tag)));
        }
    }
}
