/*
 * Runs one scheduled task without user input and closes the window when the task finishes. The
 * task name comes from the command line. It locates a TaskSettings.xml under the "Task Settings"
 * folder, and the file is deserialized into AzureTaskSettings. That object's values are copied
 * into the static Common settings: back-end database, SQL login and tenant. The run then checks
 * the database tables and branches two ways: it sends start or stop commands to each listed VM, or
 * it collects one report per tab and exports or emails the result. Every stage catches and logs
 * its own exceptions, so a failure in one stage is written to the log and the run goes on or
 * closes.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Threading.Tasks;
using System.Windows;
using System.Xml;
using System.Xml.Serialization;
using Azure_Management_Suite_Analyzer;
using Azure_Management_Suite_Common;
using CommonProject;
using Microsoft.VisualBasic;
using Pelvera.Enterprise.Services.Logging;
using Product = Azure_Management_Suite_Common.Product;

namespace AzureSchedule
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
    {
        /// <summary>
        /// Module name passed to LogService for most log entries this window writes.
        /// </summary>
        private const string strModuleName = "ScheduleTask";
        /// <summary>
        /// Task name rebuilt from the command-line arguments. It is used as the task's settings
        /// folder, as a subfolder of the export path and as the name passed to the task scheduler
        /// lookup.
        /// </summary>
        private string strArguments = string.Empty;
        /// <summary>
        /// Time-stamped export folder for this run. It stays "" for "Manage VM" tasks, and then
        /// error logs and exports get no folder.
        /// </summary>
        private string folderName = "";
        /// <summary>
        /// Data handler created by CheckTablesForDB for the report category being run.
        /// </summary>
        private DataHandler objData;

        public MainWindow()
        {
            InitializeComponent();
        }

        /// <summary>
        /// To load the Task settings from the XML when startup call
        /// </summary>
        private async void Window_Loaded(object sender, RoutedEventArgs e)
        {
            var licenseInfo = new LicenseInfo();             
            // The first argument after the executable is the task name. When there are more
            // arguments, the name contained spaces, so all arguments from index 1 onward are
            // joined with single spaces. For example, the arguments "Daily", "VM" and "Report"
            // become "Daily VM Report".
            strArguments = Environment.GetCommandLineArgs()[1];
            if (Environment.GetCommandLineArgs().Length > 2)
            {
                strArguments = string.Empty;
                for (int i = 1; i <= Environment.GetCommandLineArgs().Length - 1; i++)
                {
                    strArguments = string.Format("{0} {1}", strArguments, Environment.GetCommandLineArgs()[i]);
                }
                strArguments = strArguments.Trim();
            }
            LogService.WriteToLog(strModuleName, "Window_Loaded", new string[] { "Schedule Task Started -", strArguments });
            // Hands the two status text boxes to DisplayStatus so collection code can write
            // progress into this window.
            DisplayStatus.txtCollectingReport = txtcollectingreport;
            DisplayStatus.txtProgressReport = txtprogressreport;
            licenseInfo.CheckEval(false, "Azure", "1.0.0");                
            // Loading runs on a thread-pool thread, so the window stays responsive while reports
            // are collected.
            await Task.Run(new Action(async () => await LoadTaskSettings()));                
        }

        /// <summary>
        /// Load Task Settings from XML 
        /// </summary>
        private async Task LoadTaskSettings()
        {                     
            try
            {
                // Uses a 12-hour clock with an AM/PM marker. The colons are then replaced with
                // dots so the stamp can be a folder name, e.g. a time of 03:15:42 PM becomes
                // 03.15.42 PM.
                string strTimeStamp = System.DateTime.Now.ToString("yyyy-MM-dd hh:mm:ss tt");
                strTimeStamp = strTimeStamp.Replace(":", ".");               
                string strTaskSettingsPath = Product.CurrentPath("Task Settings", true);
                string strPath = Path.Combine(strTaskSettingsPath, this.strArguments);
                // Returns null when the XML cannot be read or deserialized. The property access on
                // the next line then throws, and the catch below logs the error and closes the
                // window.
                AzureTaskSettings objTaskSettings = ReadXMLSettings(strPath);

                if (objTaskSettings.ReportDetails.ReportName != "Manage VM")
                {
                    // The export folder is ExportPath\<task name>\<time stamp>, so each run writes
                    // to a fresh folder under the task's own folder.
                    this.folderName = Path.Combine(objTaskSettings.ExportDetails.ExportPath, this.strArguments, strTimeStamp);
                    if (!Directory.Exists(folderName))
                    {
                        Directory.CreateDirectory(folderName);
                    }
                }                
                // Error logs for this run go into the export folder until collection ends. The
                // path is reset to "" afterwards.
                LogService.ErrorLogFolderPath = this.folderName;
                // This call must come before CheckTablesForDB and Collect. Both of those read
                // Common.BackEndDatabase, and it is set here.
                AssignDatabaseSection(objTaskSettings.DatabaseDetails);
                AssignTenantDetails(objTaskSettings);
                CheckTablesForDB(objTaskSettings.ReportDetails.ReportCategory);
                await Collect(objTaskSettings);               
                LogService.ErrorLogFolderPath = "";
                LogService.WriteToLog(strModuleName, "Window_Loaded", new string[] { "Schedule Task Ended -", strArguments });               
                // This method runs off the UI thread, so the window is closed through the
                // Dispatcher. The catch below does the same, so the window closes on success and
                // on failure.
                Dispatcher.Invoke(() => Close());
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(strModuleName, "LoadTaskSettings", new string[] { ex.Message });
                Dispatcher.Invoke(() => Close());
            }
        }               
        /// <summary>
        /// Assign Tenant Details from Task Settings
        /// </summary>
        /// <param name="objTaskSettings">objTaskSettings is the class which holds Task Scheduler settings</param>
        private void AssignTenantDetails(AzureTaskSettings objTaskSettings)
        {          
            try
            {
                    // Copies the tenant name, user and native client id into Common's static
                    // settings for code that reads them from there.
                    Common.TenantName = objTaskSettings.TenantDetails.TenantName;
                    Common.TenantUserName = objTaskSettings.TenantDetails.UserName;
                    Common.ClientID = objTaskSettings.TenantDetails.NativeClientId;              
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(strModuleName, "AssignTenantDetails", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// Chooses what the task does. The "Azure Manager" module sends VM commands; any other
        /// module collects reports.
        /// </summary>
        private async Task Collect(AzureTaskSettings objTaskSettings)
        {
            try
            {
                if ((objTaskSettings.ModuleName == "Azure Manager"))
                {
                    await CommandAction(strArguments, objTaskSettings);
                }
                else
                {
                    await GetReport(objTaskSettings);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(strModuleName, "Collect", new string[] { ex.Message });
            }
        }
        /// <summary>
        /// To handle the VM commands, it reads the commands for each VM from the XML and executes each
        /// </summary>
        /// <param name="filename"></param>
        /// <param name="objTaskSettings"></param>
        private async Task CommandAction(string filename, AzureTaskSettings objTaskSettings)
        {
            try
            {
                string result = "";
                string strFinalResult = "";
                // Builds a fresh ManageVirtualMachine for each VM listed in the settings and gives
                // it the tenant's client id, redirect URI and tenant name.
                foreach (VMProperties objXMLVM in objTaskSettings.VMDetails)
                {
                    var objVM = new ManageVirtualMachine();
                    objVM.ClientId = objTaskSettings.TenantDetails.NativeClientId;
                    objVM.redirectClientUri = new Uri(objTaskSettings.TenantDetails.RedirectUri);
                    objVM.strTenantName = objTaskSettings.TenantDetails.TenantName;
                    result = GetCommandDetails(objXMLVM, filename);
                    // strFinalResult keeps the first non-empty command found. Each later VM gets
                    // that same command, even when its own triggers give a different one. If a VM
                    // yields "", the next VM's result is taken instead.
                    if (strFinalResult == "")
                    {
                        strFinalResult = result;
                    }
                    await objVM.CommandAction(strFinalResult, objXMLVM);
                    objVM = null;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(strModuleName, "CommandAction", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// To read the command for the VM from the schedule triggers
        /// </summary>
        /// <param name="objVMProperties"></param>
        /// <param name="strTaskName"></param>
        private string GetCommandDetails(VMProperties objVMProperties, string strTaskName)
        {
            string result = "";

            PelveraTaskScheduler.ScheduleTaskSettings objSetting = null;
            try
            {
                var cmdSettings = new PelveraTaskScheduler.ScheduleTaskSettings();
                // Loads the scheduled task's settings by the task name, which is the same name as
                // the task's settings folder.
                objSetting = cmdSettings.LoadScheduleSettings(strTaskName);

                foreach (PelveraTaskScheduler.ScheduleTrigger objTrigger in objSetting.Triggers)
                {
                    // Times are compared as short time strings in the current culture, so the
                    // match is to the minute. A trigger at the VM's StartTime gives "Start" only
                    // when the current minute equals the trigger's minute.
                    if (string.Equals(objTrigger.StartDateTime.ToShortTimeString(), objVMProperties.StartTime, StringComparison.InvariantCultureIgnoreCase))
                    {
                        if (string.Equals(System.DateTime.Now.ToShortTimeString(), objTrigger.StartDateTime.ToShortTimeString(), StringComparison.InvariantCultureIgnoreCase))
                        {
                            result = "Start";
                        }
                    }
                    else if (string.Equals(objTrigger.StartDateTime.ToShortTimeString(), objVMProperties.EndTime, StringComparison.InvariantCultureIgnoreCase))
                    {
                        // Same check for the VM's EndTime. It gives "Stop" only when the run
                        // happens in the trigger's minute.
                        if (string.Equals(System.DateTime.Now.ToShortTimeString(), objTrigger.StartDateTime.ToShortTimeString(), StringComparison.InvariantCultureIgnoreCase))
                        {
                            result = "Stop";
                        }
                    }
                    else
                    {
                        // A trigger matching neither the VM's start nor its end time sets "Start"
                        // only when no result has been set yet. Start and stop triggers overwrite
                        // result, so the last of them in the list decides. With no triggers the
                        // result stays "".
                        if (result == "")
                        {
                            result = "Start";
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are logged under the name "GetCommandName". The result set before the
                // failure, or "", is still returned.
                LogService.WriteToLog(strModuleName, "GetCommandName", new string[] { ex.Message });
            }
            finally
            {
                objSetting = null;
            }
            return result;
        }
        /// <summary>
        /// Collects a report, once per tab when the report has tabs. Nothing happens if
        /// ReportDetails is null.
        /// </summary>
        private async Task GetReport(AzureTaskSettings objTaskSettings)
        {
            try
            {
                if (objTaskSettings.ReportDetails != null)
                {
                    if (objTaskSettings.ReportDetails.IsTabNeeded)
                    {
                        // A report name that GetTabList does not know gives an empty list. In that
                        // case no report is generated, even with IsTabNeeded set.
                        foreach (var TabName in GetTabList(objTaskSettings.ReportDetails.ReportName))
                        {
                            await GenerateReport(objTaskSettings.ReportDetails.ReportCategory, objTaskSettings.ReportDetails.ReportName, TabName, objTaskSettings.TenantDetails, objTaskSettings);
                        }
                    }
                    else
                    {
                        await GenerateReport(objTaskSettings.ReportDetails.ReportCategory, objTaskSettings.ReportDetails.ReportName, "", objTaskSettings.TenantDetails, objTaskSettings);
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(strModuleName, "GetReport", new string[] { ex.Message });
            }
        }
        /// <summary>
        /// Maps a report name to the tab names its report shows, in display order. Names not listed
        /// here give an empty list.
        /// </summary>
        private List<string> GetTabList(string reportname)
        {
            List<string> TabList = new List<string>();
            switch (reportname)
            {
                case "VMs Configuration Report":
                case "Classic VMs Configuration Report":
                    TabList.Add("Summary");
                    TabList.Add("Hardware");
                    TabList.Add("Network");
                    TabList.Add("Storage");
                    break;
                case "Classic Network Details":
                    TabList.Add("Virtual Networks");
                    TabList.Add("Network Security Groups");
                    break;
                case "Resource Groups Network Details":
                    TabList.Add("Virtual Networks");
                    TabList.Add("Network Interfaces");
                    TabList.Add("Network Security Groups");
                    break;
                case "Cloud Services":
                    TabList.Add("Summary");
                    TabList.Add("Role Instances");
                    TabList.Add("Certificates");
                    break;
            }
            return TabList;
        }

        /// <summary>
        /// Collects one report or tab into the category's database. It then passes the collector's
        /// Query to DeliveryReports for export or email.
        /// </summary>
        private async Task GenerateReport(string resourcename, string reportname, string TabName, TenantInfo objTenantDetails, AzureTaskSettings objTaskSettings)
        {
            try
            {
                string Query = "";
                string DBName = "";
                // With SQLite, the database is a file under the product path named for the
                // category. With SQL Server, only a database name is used.
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    DBName = Product.CurrentPath((DataHandler.GetSQliteDBName(resourcename)), true);
                }
                else
                {
                    DBName = DataHandler.GetSQLDBName(resourcename);
                }
                // Each category has its own collector class. All of them except AccessControlList
                // get the same tenant values, tab, report name and database name before
                // CollectReport is awaited. Query is read only after collection finishes.
                switch (resourcename)
                {
                    case "SQLReports":
                        var sqlCollection = new SQLAnalyzer();
                        sqlCollection.ClientId = objTenantDetails.NativeClientId;
                        sqlCollection.redirectClientUri = new Uri(objTenantDetails.RedirectUri);
                        sqlCollection.strTenantName = objTenantDetails.TenantName;
                        sqlCollection.TabName = TabName;
                        sqlCollection.ReportName = reportname;
                        sqlCollection.DatabaseName = DBName;
                        await sqlCollection.CollectReport();
                        Query = sqlCollection.Query;
                        break;
                    // Cost analysis also takes the date range, start and end dates and the
                    // summarize option from the task's additional report details.
                    case "CostAnalysisReport":
                        var objAnalyzer = new AnalyzerCommon();
                        var CostReportInput = new CostAnalysisInput();
                        CostReportInput.DateRange = objTaskSettings.ReportDetails.AdditionalReportDetails.DateRange;
                        CostReportInput.StartDate = objTaskSettings.ReportDetails.AdditionalReportDetails.startDate;
                        CostReportInput.EndDate = objTaskSettings.ReportDetails.AdditionalReportDetails.endDate;
                        CostReportInput.SummarizeBy = objTaskSettings.ReportDetails.AdditionalReportDetails.SummarizeType;
                        objAnalyzer.ClientId = objTenantDetails.NativeClientId;
                        objAnalyzer.strTenantName = objTenantDetails.TenantName;
                        objAnalyzer.redirectClientUri = new Uri(objTenantDetails.RedirectUri);
                        objAnalyzer.ReportName = reportname;
                        objAnalyzer.ReportCategory = resourcename;
                        objAnalyzer.DatabaseName = DBName;
                        objAnalyzer.SelectedDateRange = CostReportInput;
                        await objAnalyzer.CollectReport();
                        Query = objAnalyzer.Query;
                        break;
                    case "Subscriptions":
                        var subscription = new SubscriptionReports();
                        subscription.ClientId = objTenantDetails.NativeClientId;
                        subscription.strTenantName = objTenantDetails.TenantName;
                        subscription.redirectClientUri = new Uri(objTenantDetails.RedirectUri);
                        subscription.TabName = TabName;
                        subscription.ReportName = reportname;
                        subscription.DatabaseName = DBName;
                        await subscription.CollectReport();
                        Query = subscription.Query;
                        break;
                    case "StorageAccounts":
                    case "StorageAccountsClassic":
                        var storage = new Storage();
                        storage.ClientId = objTenantDetails.NativeClientId;
                        storage.strTenantName = objTenantDetails.TenantName;
                        storage.redirectClientUri = new Uri(objTenantDetails.RedirectUri);
                        storage.TabName = TabName;
                        storage.ReportName = reportname;
                        storage.DatabaseName = DBName;
                        await storage.CollectReport();
                        Query = storage.Query;
                        break;
                    case "Networking":
                        var network = new NetworkAnalyzer();
                        network.ClientId = objTenantDetails.NativeClientId;
                        network.strTenantName = objTenantDetails.TenantName;
                        network.redirectClientUri = new Uri(objTenantDetails.RedirectUri);
                        network.TabName = TabName;
                        network.ReportName = reportname;
                        network.DatabaseName = DBName;
                        await network.CollectReport();
                        Query = network.Query;
                        break;
                    case "ResourceGroups":
                        var resourcegroup = new ResourceGroupAnalyzer();
                        resourcegroup.ClientId = objTenantDetails.NativeClientId;
                        resourcegroup.strTenantName = objTenantDetails.TenantName;
                        resourcegroup.redirectClientUri = new Uri(objTenantDetails.RedirectUri);
                        resourcegroup.TabName = TabName;
                        resourcegroup.ReportName = reportname;
                        resourcegroup.DatabaseName = DBName;
                        await resourcegroup.CollectReport();
                        Query = resourcegroup.Query;
                        break;
                    case "CloudServices":
                        var CloudServices = new CloudServiceAnalyzer();
                        CloudServices.ClientId = objTenantDetails.NativeClientId;
                        CloudServices.strTenantName = objTenantDetails.TenantName;
                        CloudServices.redirectClientUri = new Uri(objTenantDetails.RedirectUri);
                        CloudServices.TabName = TabName;
                        CloudServices.ReportName = reportname;
                        CloudServices.DatabaseName = DBName;
                        await CloudServices.CollectReport();
                        Query = CloudServices.Query;
                        break;
                    case "GroupVM":
                        var virtualmachine = new VirtualMachineReports();
                        virtualmachine.ClientId = objTenantDetails.NativeClientId;
                        virtualmachine.strTenantName = objTenantDetails.TenantName;
                        virtualmachine.redirectClientUri = new Uri(objTenantDetails.RedirectUri);
                        virtualmachine.TabName = TabName;
                        virtualmachine.ReportName = reportname;
                        virtualmachine.ReportCategory = resourcename;
                        virtualmachine.DatabaseName = DBName;
                        await virtualmachine.CollectReport();
                        Query = virtualmachine.Query;
                        break;
                    // The access control collector takes the whole task settings and a fixed
                    // report name. It runs through Collect instead of CollectReport.
                    case "AccessControlList":
                        var accessControlList = new AccessControlListAnalyzer();
                        accessControlList.ClientId = objTenantDetails.NativeClientId;
                        accessControlList.strTenantName = objTenantDetails.TenantName;
                        accessControlList.redirectClientUri = new Uri(objTenantDetails.RedirectUri);
                        accessControlList.strACLAnalyzerReportName = "AccessControlListSchedule";
                        accessControlList.DataBaseNameAnalyzer = DBName;
                        accessControlList.TaskSettingsAnalyzer = objTaskSettings;
                        await accessControlList.Collect();
                        Query = accessControlList.Query;
                        break;
                    case "ActivityLogs":
                        var activityLogs = new ActivityLogsAnalyzer();
                        activityLogs.ClientId = objTenantDetails.NativeClientId;
                        activityLogs.redirectClientUri = new Uri(objTenantDetails.RedirectUri);
                        activityLogs.strTenantName = objTenantDetails.TenantName;
                        activityLogs.TabName = TabName;
                        activityLogs.ReportName = reportname;
                        activityLogs.DatabaseName = DBName;
                        await activityLogs.CollectReport();
                        Query = activityLogs.Query;
                        break;
                }
                // Delivery runs for any category. For a category not matched above, Query is still
                // "".
                DeliveryReports(objTaskSettings, Query, DBName, TabName);
            }
            catch (Exception ex)
            {
                // This method logs under "Schedule-Window"/"TabSelected", not the module name used
                // elsewhere.
                LogService.WriteToLog("Schedule-Window", "TabSelected", new string[] { ex.Message });
            }
        }
        /// <summary>
        /// Delivers one collected report. If export is on, it is written to the run's folder in the
        /// export format. If email is on, it is also mailed through the given SMTP settings. Both
        /// can happen for the same report.
        /// </summary>
        private void DeliveryReports(AzureTaskSettings objTaskSettings, string Query, string DBName, string TabName)
        {
            Deliveryoptions objDel = null;
            ExportSettingsInfo objExpEmail = null;
            List<string> SQLQueryList = new List<string>();
            EmailSettings objEmailSetting = objTaskSettings.EmailDetails;
            try
            {
                if (objTaskSettings.ExportDetails != null && objTaskSettings.ExportDetails.IsExport)
                {
                    objDel = new Deliveryoptions();
                    objExpEmail = new ExportSettingsInfo();
                    // This report name is swapped for a version without the slash before it is
                    // used for delivery.
                    if (objTaskSettings.ReportDetails.ReportName == "User Log on/off History")
                    {
                        objExpEmail.ReportName = "User Log on and off History";
                    }
                    else
                    {
                        // A tab's export is named as the report window names it, "<report> - <tab>".
                        objExpEmail.ReportName = objTaskSettings.ReportDetails.ReportName + (TabName == "" ? "" : " - " + TabName);
                    }
                    // Export goes into the time-stamped folder created in LoadTaskSettings.
                    objExpEmail.ApplicationDirectoryPath = folderName;
                    objExpEmail.ReportGenerateDate = System.DateTime.Now.ToString();
                    objDel.ExportReportinScheduleUsingReportServices(objExpEmail, Query, DBName, objTaskSettings.ExportDetails.ExportFormat);
                }
                if ((objEmailSetting != null) && objEmailSetting.IsEmail)
                {
                    objDel = new Deliveryoptions();
                    objExpEmail = new ExportSettingsInfo();
                    if (objTaskSettings.ReportDetails.ReportName == "User Log on/off History")
                    {
                        objExpEmail.ReportName = "User Log on and off History";
                    }
                    else
                    {
                        // Unlike the export, the emailed report name has no tab suffix. With
                        // several tabs, each emailed report carries the same report name.
                        objExpEmail.ReportName = objTaskSettings.ReportDetails.ReportName;
                    }
                    // The query list is created once per call, so it holds only this report's
                    // query.
                    SQLQueryList.Add(Query);
                    objExpEmail.SQLQueryListExpEmail = SQLQueryList;
                    objExpEmail.ReportGenerateDate = System.DateTime.Now.ToString();
                    objDel.EmailReportScheduleViewerDataExport(objExpEmail, DBName, objEmailSetting.ToAddress, objEmailSetting.Subject, objEmailSetting.BodyContent, objEmailSetting.SMTPServer, objEmailSetting.FromAddress, objEmailSetting.ExportFormat, objEmailSetting.IsCompressed);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(strModuleName, "DeliveryReports", new string[] { ex.Message });
            }
            finally
            {
                objExpEmail = null;
                objDel = null;
            }
        }
        /// <summary>
        /// Wraps a value in single quotes and doubles any single quotes inside it, for use in a
        /// filter expression. For example, it's becomes 'it''s'. Strings.Replace starts at position
        /// 1 with count -1, so every quote is replaced.
        /// </summary>
        public String Quotes(String Data)
        {
            return ("'" + Strings.Replace(Data, "'", "''", 1, -1, CompareMethod.Binary) + "'");
        }
        /// <summary>
        /// To Initialize the settings to connect the SQL database, this will be used for both SQL Reports via DB and for Email report
        /// </summary>
        private void AssignDatabaseSection(DatabaseInfo objDBInfo)
        {
            try
            {
                if (objDBInfo != null)
                {
                    if (objDBInfo.BackEnd == "SQL")
                    {
                        string strSettingsPath = Product.CurrentPath("Settings", true);
                        string strSQLFile = Path.Combine(strSettingsPath, "SQLServerDetails.xml");
                        // SQL Server is selected even when SQLServerDetails.xml is missing. In
                        // that case the server name, credentials and database mode stay as they
                        // were.
                        Common.BackEndDatabase = Common.DatabaseOption.SQL;
                        if (File.Exists(strSQLFile))
                        {
                            DataSet dataSet = new DataSet("DATABASEPROFILE");
                            dataSet.ReadXml(strSQLFile);
                            // Quotes("") gives '', so the filter selects the rows whose DATABASE
                            // column is not empty.
                            DataRow[] databaseSets = dataSet.Tables["Database Details"].Select("[DATABASE]<>" + Quotes(""));
                            // Each selected row overwrites the same static settings, so the last
                            // matching row is the one that takes effect.
                            foreach (DataRow setting in databaseSets)
                            {
                                string strWindowAuth = setting["Iswindows"].ToString();
                                // Only the exact string "False" selects SQL authentication. Any
                                // other value, including an empty one, selects Windows
                                // authentication.
                                if (strWindowAuth == "False")
                                {
                                    Common.CurrentAuthMode = Common.AuthenticationMode.SQLAuthentication;
                                }
                                else
                                {
                                    Common.CurrentAuthMode = Common.AuthenticationMode.WindowsAuthentication;
                                }
                                Common.SQLServerName = setting["SQLServerName"].ToString();
                                Common.SQLServerUserName = setting["SQLServerUserName"].ToString();
                                // The password is looked up by the SQL user name, not read from
                                // the XML file.
                                Common.SQLServerUserPassword = ProfileManagement.GetPasswordForProfile(Common.SQLServerUserName);
                                // When single-database support is on, the one shared database is
                                // used. Otherwise each machine gets its own database.
                                if (objDBInfo.IsSingleDatabaseSupported)
                                {
                                    Common.SQLDatabaseCreated = Common.SQLDatabaseCreation.SingleDB;
                                }
                                else
                                {
                                    Common.SQLDatabaseCreated = Common.SQLDatabaseCreation.MultipleDB;
                                }
                            }
                        }
                    }
                    else
                    {
                        Common.BackEndDatabase = Common.DatabaseOption.SQLite;
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(strModuleName, "AssignDatabaseSection", new string[] { ex.Message });
            }
        }
        /// <summary>
        /// To Read the Task Settings from the XMl file
        /// </summary>
        private AzureTaskSettings ReadXMLSettings(string strTaskName)
        {
            AzureTaskSettings objTaskSettings = null;
            XmlSerializer formatter = null;
            FileStream aFile = null;
            XmlReader reader = null;

            try
            {
                // The argument is the task's folder, and the settings file is always
                // TaskSettings.xml inside it.
                strTaskName = strTaskName + "\\TaskSettings.xml";
                aFile = new FileStream(strTaskName, FileMode.Open);
                reader = XmlReader.Create(aFile);
                formatter = new XmlSerializer(typeof(AzureTaskSettings));
                // Any read or deserialize error is logged, and null is returned. The finally block
                // disposes the reader and then the file stream, whichever of them were created.
                objTaskSettings = formatter.Deserialize(reader) as AzureTaskSettings;
                aFile.Close();                
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(strModuleName, "ReadXMLSettings", new string[] { ex.Message });
            }
            finally
            {
                if (reader != null)
                {
                    reader.Dispose();
                }
                if (aFile != null)
                {
                    aFile.Dispose();
                }
            }
            return objTaskSettings;
        }                  
        /// <summary>
        /// Creates the data handler for the report category and checks its database for the back
        /// end chosen in AssignDatabaseSection. If neither back end is set, no check is made.
        /// </summary>
        private void CheckTablesForDB(string resourcename)
        {
            try
            {
                objData = new DataHandler();
                objData.Gstr_Resource = resourcename;
                // The handler's base path is the product's root path, which is the same base as
                // the SQLite database files.
                objData.Gstr_Path = Product.CurrentPath("", true);
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    objData.CheckSQLiteDB(resourcename);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    objData.CheckSQLDB(resourcename);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(strModuleName, "CheckTablesForDB", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// Handles the Cancel button click
        /// </summary>
        private void Button_Cancel(object sender, RoutedEventArgs e)
        {
            RaiseEvent(e);
        }

    }
}
