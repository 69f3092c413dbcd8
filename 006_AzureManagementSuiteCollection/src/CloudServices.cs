/*
 * Collects details of classic Azure virtual machines, the roles of hosted services, for every
 * subscription the access token can see, and stores them as rows of one database table. Set
 * ReportName or TabName, TableName, Fields, DatabaseName and the sign-in fields, then call
 * Collect, which picks the uptime path or one tab path. Each path gets a token and the
 * subscriptions, lists hosted services, and fetches each service's detailed response. It turns
 * that service's roles into value strings or rows of the shared objDataSource table, then writes
 * them as INSERT statements. Failures are logged and the loops go on.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Data.SQLite;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Azure_Management_Suite_Common;
using Microsoft.Azure;
using Microsoft.Azure.Insights;
using Microsoft.Azure.Insights.Models;
using Microsoft.WindowsAzure.Management.Compute;
using Microsoft.WindowsAzure.Management.Compute.Models;
using Pelvera.Enterprise.Services.Logging;
using Microsoft.Rest.Azure.OData;
using Microsoft.Rest.Azure;

namespace Azure_Management_Suite_Collection
{
    /// <summary>
    /// Helpers called here without a receiver, such as GetAccessToken, GetSubscriptions,
    /// GetMaxSessionIndex, ReplaceQuoteSqlite, GetObjectofDatabase, ExecuteQuery and IsExist, are
    /// not declared in this class, so they come from CommonClass or its bases. One instance keeps
    /// state between calls, mainly objDataSource, Generatedon and SessionIndex. Two collections
    /// running at once on the same instance would share that table and those fields.
    /// </summary>
    public class CloudServices :CommonClass
    {
        /// <summary>
        /// Passed as the first argument of every log call in this class, so all of its log entries
        /// carry this module label.
        /// </summary>
        public const string MODULE_NAME = "Cloud Services - Collection";

        #region Declarations
        /// <summary>
        /// Collect compares this without regard to case against "UP Time History (Classic)". A
        /// match selects the uptime path, and TabName is then ignored. Each tab path also writes
        /// this value to the log when it starts.
        /// </summary>
        public string ReportName { get; set; }
        /// <summary>
        /// Chooses the tab path in Collect and the extra columns in AddColumns. Both use exact,
        /// case-sensitive string equality, so "network" matches neither, and Collect then does
        /// nothing beyond creating an empty table.
        /// </summary>
        public string TabName { get; set; }  
        /// <summary>
        /// clientId, together with redirectClientUri and strTenantName, is handed to GetAccessToken
        /// at the start of each path and to the size lookup in GetVMRoleDetails.
        /// </summary>
        public string clientId, WebAppURL;
        public Uri redirectClientUri;
        public string strBaseAddress;
        public string strTenantName;
        public string clientSecret;        
        /// <summary>
        /// Fields is pasted in as the column list of every INSERT, so its count and order must
        /// match the values each path builds. For the Summary tab the values are subscription name,
        /// subscription id, resource group, role name, role type, power state, deployment host and
        /// location: eight names, to which the statement adds [Session Index] and [Status Recorded
        /// as on]. TableName is also pasted into the session-index query and, for uptime, into the
        /// existence check.
        /// </summary>
        public string DatabaseName, Fields, TableName;
        /// <summary>
        /// Scratch table shared by the collection methods and their helpers. Collect creates it
        /// new. AddColumns shapes it for the Network and Storage tabs, and GetVMRoleUptimeDetails
        /// replaces its columns for uptime. Helpers add rows, and the caller then reads them back
        /// and turns each row into an INSERT.
        /// </summary>
        private DataTable objDataSource;
        /// <summary>
        /// Taken once at the start of a run and written as yyyy-MM-dd HH:mm:ss into every row, so
        /// all rows of one run carry the same time.
        /// </summary>
        public DateTime Generatedon;
        /// <summary>
        /// Set by each tab path to one above the largest stored [Session Index] of TableName, and
        /// shared by all rows that path writes. The uptime path neither sets nor writes it.
        /// </summary>
        public int SessionIndex;
        #endregion

        /// <summary>
        /// Column order matters here. Rows are later filled partly by position through Rows.Add and
        /// written out in ItemArray order, so the five shared columns must stay first and in this
        /// order, and Fields must follow the same order. The Network tab ends with 14 columns and
        /// the Storage tab with 18. Any other tab name leaves only the five shared columns.
        /// </summary>
        private void AddColumns(string tabname)
        {
            try
            {
                objDataSource.Columns.Add("Subscription Name", typeof(string));
                objDataSource.Columns.Add("Subscription Id", typeof(string));
                objDataSource.Columns.Add("Resource Group Name", typeof(string));
                objDataSource.Columns.Add("VM Name", typeof(string));
                objDataSource.Columns.Add("Status", typeof(string));                
                if (tabname == "Network")
                {
                    objDataSource.Columns.Add("Virtual Network Name", typeof(string));                    
                    objDataSource.Columns.Add("Virtual IP Address", typeof(string));
                    objDataSource.Columns.Add("Virtual IP Name", typeof(string));
                    objDataSource.Columns.Add("IP Address", typeof(string));
                    objDataSource.Columns.Add("Subnet Name", typeof(string));
                    objDataSource.Columns.Add("Network Security Group", typeof(string));
                    objDataSource.Columns.Add("EndPoint Name", typeof(string));
                    objDataSource.Columns.Add("Port", typeof(string));                    
                    objDataSource.Columns.Add("Protocol", typeof(string));                    
                }
                else if (tabname == "Storage")
                {
                    objDataSource.Columns.Add("OS Name", typeof(string));
                    objDataSource.Columns.Add("OS Host Caching", typeof(string));
                    objDataSource.Columns.Add("OS IO Type", typeof(string));
                    objDataSource.Columns.Add("Operating System", typeof(string));
                    objDataSource.Columns.Add("Source Image Name", typeof(string));
                    objDataSource.Columns.Add("Resized Size GB", typeof(string));
                    objDataSource.Columns.Add("OS Storage Name", typeof(string));
                    objDataSource.Columns.Add("Data Disk Name", typeof(string));
                    objDataSource.Columns.Add("Data Host Caching", typeof(string));
                    objDataSource.Columns.Add("Data IO Type", typeof(string));
                    objDataSource.Columns.Add("LogicalDiskSizeInGB", typeof(string));
                    objDataSource.Columns.Add("LogicalUnitNumber", typeof(string));
                    objDataSource.Columns.Add("Data Disk Storage", typeof(string));     
                }
            }
            catch (Exception ex)
            {
                // A failure, such as adding a column name the table already has, is only logged,
                // and the table keeps the columns added before it. Collect builds a new table each
                // run, so a normal run adds each name once.
                LogService.WriteToLog(MODULE_NAME, "AddColumns", ex.Message);
            }
        }

        /// <summary>
        /// Every call starts from a new, empty table, so no columns or rows of an earlier run reach
        /// this one. Only one path runs per call, chosen by ReportName first and by TabName only
        /// when ReportName is not the uptime report.
        /// </summary>
        public async Task Collect()
        {
            objDataSource = new DataTable();
            if (string.Equals(ReportName, "UP Time History (Classic)", StringComparison.InvariantCultureIgnoreCase))
            {
                await GetClassicUpTimeData();
            }
            else { 
            switch(TabName)
                {
                    case "Summary":
                        await GetClassicSummaryDetails();
                        break;
                    case "Hardware":
                        await GetClassicVMHardWareDetails();
                        break;
                    case "Network":
                        await GetClassicVMNetworkDetails();
                        break;
                    case "Storage":
                        await GetClassicVMStorageDetails();
                        break;
                }
            }


        }

        /// <summary>
        /// Lists the hosted services of one subscription as pairs of service name and the value
        /// stored under the ResourceGroup key of the service's extended properties. When that key
        /// is missing, TryGetValue leaves the resource group null, and the pair is still added. On
        /// any failure the error is logged and the pairs gathered so far are returned, possibly
        /// none, so the caller just sees fewer services.
        /// </summary>
        public async Task<List<Tuple<string, string>>> GetHostedServices(string subscriptionId, string accessToken)
        {
            List<Tuple<string, string>> lstServices = new List<Tuple<string, string>>();
            try
            {
                SubscriptionCloudCredentials credentials = new TokenCloudCredentials(subscriptionId, accessToken);
                // The using block disposes the client once the list has been read. The returned
                // pairs hold only strings, so nothing refers to the client afterwards.
                using (ComputeManagementClient client = new ComputeManagementClient(credentials))
                    {
                        HostedServiceListResponse response = await client.HostedServices.ListAsync();
                        foreach (HostedServiceListResponse.HostedService service in response)
                        {
                            var extProperties = service.Properties.ExtendedProperties;
                            string resourceGroup;
                            extProperties.TryGetValue("ResourceGroup", out resourceGroup);

                            lstServices.Add(Tuple.Create(service.ServiceName, resourceGroup));
                        }

                    }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetHostedServices", ex.Message);
            }
            return lstServices;
        }

        /// <summary>
        /// Fetches the detailed description of one hosted service, including its deployments, roles
        /// and role instances, with a blocking call. Only the Key of the subscription pair, the
        /// subscription id, is used. On failure it logs and returns null. A role helper that
        /// receives this null throws in its loop over Deployments, catches and logs the exception,
        /// and yields nothing for that service.
        /// </summary>
        public HostedServiceGetDetailedResponse GetDetailedHostedServices(KeyValuePair<string, string> subscriptionId, string accessToken, string serviceName)
        {

            ComputeManagementClient client = null;
            HostedServiceGetDetailedResponse response = null;
            try
            {
                SubscriptionCloudCredentials credentials = new TokenCloudCredentials(subscriptionId.Key, accessToken);
                client = new ComputeManagementClient(credentials);
                response = client.HostedServices.GetDetailed(serviceName);

            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetDetailedHostedServices", ex.Message);
            }
            return response;
        }

        #region Tab Details

        /// <summary>
        /// This function is for done to execute the suuscription asynchonously and 
        /// save the machine summary details to database 
        /// </summary>
        private async Task GetClassicSummaryDetails()
        {
            LogService.WriteToLog(MODULE_NAME, "GetClassicVMDetails", "Selected Report: " + ReportName);
            StringBuilder objBuilder = new StringBuilder();
            bool blnFound = false;
            SqlConnection objConnection = null;
            SQLiteConnection objConnection1 = null;
            Generatedon = DateTime.Now;
            string strGeneratedon = "";
            // The run's index is the stored maximum plus one. If the largest [Session Index] in
            // TableName is 7, every row of this run gets 8. The query runs before the connection
            // below is opened.
            SessionIndex = GetMaxSessionIndex(DatabaseName, "SELECT MAX([Session Index]) FROM " + TableName);
            SessionIndex = SessionIndex + 1;
            try
            {
                await DisplayStatus.AppendProgressStatus("", "Checking the database connection");
                // The back end decides which connection is opened here and, later, which execute
                // and close calls are used. With neither option set, blnFound stays false, nothing
                // is collected, and the finally block closes nothing.
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    blnFound = Common.OpenSQLiteConnection(DatabaseName, "GetClassicVMDetails", out objConnection1);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    blnFound = Common.OpenSQLConnection(DatabaseName, out objConnection, "GetClassicVMDetails");
                }
                if (blnFound)
                {
                    await DisplayStatus.AppendProgressStatus("", "Enumerating Subscription Details...");

                    // The token is fetched once and reused for every subscription and service of
                    // this run. In the dictionary from GetSubscriptions, each Key is used as the
                    // subscription id and each Value as the display name written as the
                    // subscription name.
                    Task<string> taskGetAccessToken = GetAccessToken(clientId, redirectClientUri, strTenantName, false);

                    Dictionary<string, string> lstsub = new Dictionary<string, string>();
                    string strAccessToken = await taskGetAccessToken;
                    lstsub = await GetSubscriptions(strAccessToken);

                    foreach (var Subscription in lstsub)
                    {
                        // This inner try confines an exception thrown while handling one
                        // subscription to that subscription. The error is logged and the loop goes
                        // on with the next one.
                        try
                        {
                            await
                                DisplayStatus.AppendProgressStatus("",
                                    "Collecting Classic Virtual Machines for the " + Subscription.Value +
                                    " Subscription");

                            List<Tuple<string, string>> lstHostedService = await GetHostedServices(Subscription.Key, strAccessToken);

                            foreach (Tuple<string, string> objServiceName in lstHostedService)
                            {
                                // Services are fetched and turned into strings one after another.
                                // With a null response, GetVMRoleSummaryDetails logs the exception
                                // and returns an empty list, so that service adds no rows.
                                HostedServiceGetDetailedResponse objDetailedResponse = GetDetailedHostedServices(Subscription, strAccessToken, objServiceName.Item1);
                                List<string> lstVmSummaryInfo = new List<string>();
                                lstVmSummaryInfo = GetVMRoleSummaryDetails(objDetailedResponse);

                                foreach (string strVirtualMachine in lstVmSummaryInfo)
                                {
                                    string ResourceGroupName = objServiceName.Item2;
                                    // The tail of the values list: a comma, the session index, a
                                    // comma and the quoted timestamp. It supplies the values for
                                    // the two columns the statement adds after Fields.
                                    strGeneratedon = "," + SessionIndex + "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));
                                    objBuilder.Clear();
                                    // One INSERT is built per role. It holds subscription name,
                                    // subscription id and resource group from this method, then
                                    // the five comma-separated values of the role string, then
                                    // session index and time. The builder is cleared first because
                                    // the same one is reused for every statement of the run.
                                    objBuilder.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (" + ReplaceQuoteSqlite(Subscription.Value) + ",");
                                    objBuilder.Append(ReplaceQuoteSqlite(Subscription.Key) + "," + ReplaceQuoteSqlite(ResourceGroupName) + ",");
                                    objBuilder.Append(strVirtualMachine);
                                    objBuilder.Append(strGeneratedon + ")");
                                    // Each statement is executed as soon as it is built, on the
                                    // connection opened above.
                                    if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                                    {
                                        Common.ExecuteSQLiteQuery(objBuilder.ToString(), objConnection1, "GetClassicVMDetails");
                                    }
                                    else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                                    {
                                        Common.ExecuteSQLQuery(objBuilder.ToString(), objConnection, "GetClassicVMDetails");
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            LogService.WriteToLog(MODULE_NAME, "GetClassicVMDetails", ex.Message);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetClassicVMDetails", ex.Message);
            }
            finally
            {
                // Runs whether the collection finished, failed or was cancelled, and closes the
                // connection of the chosen back end.
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    Common.CloseSQLiteConnection(objConnection1);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    Common.CloseSQLConnection(objConnection);
                }
            }
        }

        /// <summary>
        /// Turns every role of every deployment of one service into one string of five quoted
        /// values: role name, role type, the power state of its first matching instance, the host
        /// of the deployment URI, and the service location. Roles whose RoleType is null are left
        /// out. Cancellation returns the strings built so far, and so does any exception, which is
        /// logged first.
        /// </summary>
        private List<string> GetVMRoleSummaryDetails(HostedServiceGetDetailedResponse objDetailedResponse)
        {
            IList<Role> lstRole;
            string strRoleName = "";
            string strRoleType = "";
            string strHostName = "";
            string strRoleStatus = "";
            List<string> lstVirtualMachines = new List<string>();
            try
            {
                foreach (HostedServiceGetDetailedResponse.Deployment ObjDeployment in objDetailedResponse.Deployments)
                {
                    lstRole = ObjDeployment.Roles;
                    // Every role of a deployment shares this host name, taken from the
                    // deployment's URI.
                    strHostName = ObjDeployment.Uri.Host;

                    foreach (Role objRole in lstRole)
                    {
                        // Checked before each role, so a cancel stops within one role's work and
                        // the caller still writes the strings already built.
                        if (DisplayStatus.IsCanceled)
                        {
                            return lstVirtualMachines;
                        }
                        if (objRole.RoleType != null)
                        {
                            strRoleName = objRole.RoleName;
                            strRoleType = objRole.RoleType;
                            strRoleStatus = GetRoleInstanceStatus(ObjDeployment.RoleInstances, objRole.RoleName);
                            lstVirtualMachines.Add(ReplaceQuoteSqlite(strRoleName) + "," + ReplaceQuoteSqlite(strRoleType) + "," + ReplaceQuoteSqlite(strRoleStatus) + "," + ReplaceQuoteSqlite(strHostName) + "," + ReplaceQuoteSqlite(objDetailedResponse.Properties.Location));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetVMRoleDetails", ex.Message);
            }
            return lstVirtualMachines;
        }

        /// <summary>
        /// This function is for done to execute the suuscription asynchonously and 
        /// save the machine hardware details to database 
        /// </summary>
        private async Task GetClassicVMHardWareDetails()
        {
            LogService.WriteToLog(MODULE_NAME, "GetClassicVMHardWareDetails", "Selected Report: " + ReportName);
            StringBuilder objBuilder = new StringBuilder();
            bool blnFound = false;
            SqlConnection objConnection = null;
            SQLiteConnection objConnection1 = null;
            Generatedon = DateTime.Now;
            string strGeneratedon = "";
            SessionIndex = GetMaxSessionIndex(DatabaseName, "SELECT MAX([Session Index]) FROM " + TableName);
            SessionIndex = SessionIndex + 1;
            try
            {
                await DisplayStatus.AppendProgressStatus("", "Checking the database connection");
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    blnFound = Common.OpenSQLiteConnection(DatabaseName, "GetClassicVMHardWareDetails", out objConnection1);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    blnFound = Common.OpenSQLConnection(DatabaseName, out objConnection, "GetClassicVMHardWareDetails");
                }
                if (blnFound)
                {
                    await DisplayStatus.AppendProgressStatus("", "Enumerating Subscription Details...");

                    Task<string> taskGetAccessToken = GetAccessToken(clientId, redirectClientUri, strTenantName, false);

                    Dictionary<string, string> lstsub = new Dictionary<string, string>();
                    string strAccessToken = await taskGetAccessToken;
                    lstsub = await GetSubscriptions(strAccessToken);                    

                    foreach (var Subscription in lstsub)
                    {
                        try
                        {
                            await
                                DisplayStatus.AppendProgressStatus("",
                                    "Collecting Classic Virtual Machines for the " + Subscription.Value +
                                    " Subscription");

                            List<Tuple<string, string>> lstHostedService = await GetHostedServices(Subscription.Key, strAccessToken);

                            foreach (Tuple<string, string> objServiceName in lstHostedService)
                            {
                                HostedServiceGetDetailedResponse objDetailedResponse = GetDetailedHostedServices(Subscription, strAccessToken, objServiceName.Item1);
                                List<string> lstVmHardWareInfo = new List<string>();
                                // Unlike the summary helper, this one is awaited because each role
                                // needs a size lookup. Services are processed one at a time, and
                                // each role's lookup finishes before the next role starts.
                                lstVmHardWareInfo = await GetVMRoleDetails(objDetailedResponse, Subscription.Key);

                                foreach (string strVirtualMachine in lstVmHardWareInfo)
                                {
                                    string ResourceGroupName = objServiceName.Item2;                                    
                                    strGeneratedon = "," + SessionIndex + "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));
                                    objBuilder.Clear();
                                    // The values are subscription name, id and resource group,
                                    // then the eight values from GetVMRoleDetails. Fields for the
                                    // hardware table therefore names eleven columns before the
                                    // appended session index and time.
                                    objBuilder.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (" + ReplaceQuoteSqlite(Subscription.Value) + ",");
                                    objBuilder.Append(ReplaceQuoteSqlite(Subscription.Key) + "," + ReplaceQuoteSqlite(ResourceGroupName) + ",");
                                    objBuilder.Append(strVirtualMachine);
                                    objBuilder.Append(strGeneratedon + ")");
                                    if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                                    {
                                        Common.ExecuteSQLiteQuery(objBuilder.ToString(), objConnection1, "GetClassicVMHardWareDetails");
                                    }
                                    else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                                    {
                                        Common.ExecuteSQLQuery(objBuilder.ToString(), objConnection, "GetClassicVMHardWareDetails");
                                    }
                                }
                            }

                        }
                        catch (Exception ex)
                        {
                            LogService.WriteToLog(MODULE_NAME, "GetClassicVMHardWareDetails", ex.Message);
                        }
                    }
                }
            }

            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetClassicVMHardWareDetails", ex.Message);
            }
            finally
            {
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    Common.CloseSQLiteConnection(objConnection1);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    Common.CloseSQLConnection(objConnection);
                }
            }

        }

        /// <summary>
        /// Builds one string of eight quoted values for each role with a non-null RoleType: name,
        /// power state, size name, memory in MB, cores, OS disk MB, resource disk MB and maximum
        /// data disks. The size figures come from CommonCollection.GetVMRoleSizeDetails, called
        /// once per role with the role's size name, the subscription, the service location and the
        /// sign-in fields.
        /// </summary>
        private async Task<List<string>> GetVMRoleDetails(HostedServiceGetDetailedResponse objDetailedResponse, string subscriptionId)
        {
            IList<Role> lstRole;
            string strRoleName = "";
            List<string> lstVirtualMachines = new List<string>();
            try
            {
                foreach (HostedServiceGetDetailedResponse.Deployment ObjDeployment in objDetailedResponse.Deployments)
                {
                    lstRole = ObjDeployment.Roles;

                    foreach (Role objRole in lstRole)
                    {
                        if (DisplayStatus.IsCanceled)
                        {
                            return lstVirtualMachines;
                        }
                        if (objRole.RoleType != null)
                        {
                            strRoleName = objRole.RoleName;                            
                            string strRoleStatus = GetRoleInstanceStatus(ObjDeployment.RoleInstances, objRole.RoleName);
                            
                            // The size type is written out in full because it comes from the
                            // resource-manager compute models, not from the classic compute models
                            // imported at the top of the file.
                            Microsoft.Azure.Management.Compute.Models.VirtualMachineSize objVMRoleSize = await CommonCollection.GetVMRoleSizeDetails(objRole.RoleSize, subscriptionId,
                                objDetailedResponse.Properties.Location, clientId, redirectClientUri, strTenantName);

                            // The figures start as null so that a missing size gives empty text.
                            // ToString on an int? without a value returns an empty string, so a
                            // role whose size is not found gets five empty number values rather
                            // than zeros.
                            int? memoryInMB = null;
                            int? numberOfCores = null;
                            int? osDiskSizeInMB = null;
                            int? resourceSizeInMB = null;
                            int? maxDataDiskCount = null;

                            if (objVMRoleSize != null)
                            {
                                memoryInMB = objVMRoleSize.MemoryInMB;
                                numberOfCores = objVMRoleSize.NumberOfCores;
                                osDiskSizeInMB = objVMRoleSize.OsDiskSizeInMB;
                                resourceSizeInMB = objVMRoleSize.ResourceDiskSizeInMB;
                                maxDataDiskCount = objVMRoleSize.MaxDataDiskCount;
                            }

                            lstVirtualMachines.Add(ReplaceQuoteSqlite(strRoleName) + "," + ReplaceQuoteSqlite(strRoleStatus) + "," + ReplaceQuoteSqlite(objRole.RoleSize) + "," + ReplaceQuoteSqlite(memoryInMB.ToString()) + "," + ReplaceQuoteSqlite(numberOfCores.ToString())
                                + "," + ReplaceQuoteSqlite(osDiskSizeInMB.ToString()) + "," + ReplaceQuoteSqlite(resourceSizeInMB.ToString()) + "," + ReplaceQuoteSqlite(maxDataDiskCount.ToString()));
                        }

                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetVMRoleDetails", ex.Message);
            }
            return lstVirtualMachines;
        }

        /// <summary>
        /// This function is for done to execute the suuscription asynchonously and 
        /// save the machine storage details to database 
        /// </summary>
        private async Task GetClassicVMStorageDetails()
        {
            LogService.WriteToLog(MODULE_NAME, "GetClassicVMStorageDetails", "Selected Report: " + ReportName);
            StringBuilder objBuilder = new StringBuilder();
            bool blnFound = false;
            SqlConnection objConnection = null;
            SQLiteConnection objConnection1 = null;
            string strGeneratedon = "";
            Generatedon = DateTime.Now;
            SessionIndex = GetMaxSessionIndex(DatabaseName, "SELECT MAX([Session Index]) FROM " + TableName);
            SessionIndex = SessionIndex + 1;
            try
            {
                await DisplayStatus.AppendProgressStatus("", "Checking the database connection");
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    blnFound = Common.OpenSQLiteConnection(DatabaseName, "GetClassicVMStorageDetails", out objConnection1);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    blnFound = Common.OpenSQLConnection(DatabaseName, out objConnection, "GetClassicVMStorageDetails");
                }
                if (blnFound)
                {
                    await DisplayStatus.AppendProgressStatus("", "Enumerating Subscription Details...");
                    // AddColumns runs only after the connection has opened, so the 18 storage
                    // columns are in place before any helper adds rows.
                    AddColumns(TabName);

                    Task<string> taskGetAccessToken = GetAccessToken(clientId, redirectClientUri, strTenantName, false);

                    Dictionary<string, string> lstsub = new Dictionary<string, string>();
                    string strAccessToken = await taskGetAccessToken;
                    lstsub = await GetSubscriptions(strAccessToken);                    

                    foreach (var Subscription in lstsub)
                    {
                        try
                        {
                            await
                                DisplayStatus.AppendProgressStatus("",
                                    "Collecting Classic Virtual Machines for the " + Subscription.Value +
                                    " Subscription");

                            List<Tuple<string, string>> lstHostedService = await GetHostedServices(Subscription.Key, strAccessToken);

                            foreach (Tuple<string, string> objServiceName in lstHostedService)
                            {
                                // The table is emptied for each service because
                                // GetVMRoleDiskDetails starts its row counter at 0 and uses it as
                                // a row index. Without the clear, rows of the previous service
                                // would be indexed again and written a second time by the loop
                                // below.
                                objDataSource.Rows.Clear();
                                string strResourceGroup = objServiceName.Item2;
                                HostedServiceGetDetailedResponse objDetailedResponse = GetDetailedHostedServices(Subscription, strAccessToken, objServiceName.Item1);
                                GetVMRoleDiskDetails(objDetailedResponse, Subscription, strResourceGroup);

                                // Each row becomes one INSERT whose values are every cell in
                                // column order. Fields must therefore list all 18 storage columns,
                                // in AddColumns order, before the appended session index and time.
                                foreach (DataRow objDataRow in objDataSource.Rows)
                                {
                                    objBuilder.Clear();                                    
                                    strGeneratedon = ","  + SessionIndex + "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));
                                    objBuilder.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");
                                    string strRow = "";
                                    foreach (object strRowValue in objDataRow.ItemArray)
                                    {
                                        string strColumnValue = "";
                                        // Cells that no helper set are DBNull, for example the OS
                                        // columns of a second data-disk row, and they are written
                                        // as empty text.
                                        if (strRowValue is DBNull)
                                        {
                                            strColumnValue = "";
                                        }
                                        else
                                        {
                                            strColumnValue = strRowValue.ToString();
                                        }
                                        strRow = strRow + ReplaceQuoteSqlite(strColumnValue) + ",";
                                    }
                                    // Removes the comma left after the last value, so the
                                    // session-index tail can follow directly.
                                    strRow = strRow.TrimEnd(',');
                                    objBuilder.Append(strRow + strGeneratedon + ")");
                                    if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                                    {
                                        Common.ExecuteSQLiteQuery(objBuilder.ToString(), objConnection1, "GetClassicVMStorageDetails");
                                    }
                                    else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                                    {
                                        Common.ExecuteSQLQuery(objBuilder.ToString(), objConnection, "GetClassicVMStorageDetails");
                                    }
                                }
                            }

                        }
                        catch (Exception ex)
                        {
                            LogService.WriteToLog(MODULE_NAME, "GetClassicVMStorageDetails", ex.Message);
                        }
                    }
                }
            }

            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetClassicVMStorageDetails", ex.Message);
            }
            finally
            {
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    Common.CloseSQLiteConnection(objConnection1);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    Common.CloseSQLConnection(objConnection);
                }
            }

        }

        /// <summary>
        /// Returns, as text, the power state of the first role instance whose RoleName equals the
        /// given name exactly. If no instance matches or the list is empty, the result is empty
        /// text. A null list throws on Count, which is caught and also gives empty text. The
        /// Network savers compare this text with "Stopped".
        /// </summary>
        public string GetRoleInstanceStatus(IList<RoleInstance> lstRoleInstance, string RoleName)
        {
            string strStatus = "";
            try
            {
                if (lstRoleInstance.Count > 0)
                {
                    foreach (RoleInstance objRoleInstance in lstRoleInstance)
                    {
                        if (objRoleInstance.RoleName == RoleName)
                        {
                            strStatus = objRoleInstance.PowerState.ToString();
                            break;
                        }

                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetVMRoleInstanceStatus", ex.Message);
            }
            return strStatus;
        }

        /// <summary>
        /// Same lookup as GetRoleInstanceStatus, but it returns the instance itself, or null when
        /// no instance carries the role's name. GetVMIPAddress then throws on the null, logs it,
        /// and returns empty text.
        /// </summary>
        private RoleInstance GetRoleInstance(IList<RoleInstance> lstRoleInstance, string strRoleName)
        {
            RoleInstance objRoleInstance = null;
            try
            {

                if (lstRoleInstance.Count > 0)
                {
                    foreach (RoleInstance objInstance in lstRoleInstance)
                    {
                        if (objInstance.RoleName == strRoleName)
                        {
                            objRoleInstance = objInstance;
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetVMRoleInstanceStatus", ex.Message);
            }
            return objRoleInstance;
        }

        /// <summary>
        /// Adds the Storage rows of one service. iCount holds the table's row count and runs across
        /// all roles of all deployments, so each role's rows follow the previous role's. Trace:
        /// role A with two data disks puts its OS disk in row 0 (iCount 1), its first data disk
        /// into row 0 as well, and its second into a new row 1 (iCount 2). Role B's OS disk then
        /// lands in row 2.
        /// </summary>
        private void GetVMRoleDiskDetails(HostedServiceGetDetailedResponse objDetailedResponse, KeyValuePair<string, string> subscriptionId, string strResourceGroup)
        {
            string strRoleName = "";
            VMClassicDetails objVMDetails = null;
            int iCount = 0;
            string strRoleStatus = "";
            try
            {
                foreach (HostedServiceGetDetailedResponse.Deployment ObjDeployment in objDetailedResponse.Deployments)
                {
                    IList<Role> lstRole = ObjDeployment.Roles;

                    foreach (Role objRole in lstRole)
                    {
                        if (DisplayStatus.IsCanceled)
                        {
                           return;
                        }
                        if (objRole.RoleType != null)
                        {
                            strRoleName = objRole.RoleName;                           
                            strRoleStatus = GetRoleInstanceStatus(ObjDeployment.RoleInstances, objRole.RoleName);

                            // A new details object is made per role. It carries the identity
                            // values that each of that role's rows repeats in its first five
                            // columns.
                            objVMDetails = new VMClassicDetails();
                            objVMDetails.ResourceGroupName = strResourceGroup;
                            objVMDetails.subscriptionId = subscriptionId.Key;
                            objVMDetails.subscriptionName = subscriptionId.Value;
                            objVMDetails.VMName = strRoleName;
                            objVMDetails.VMStatus = strRoleStatus;

                            // Order matters here. The OS disk must add the role's first row before
                            // the data disks run, because GetVirtualDataDisk starts on the row
                            // just before iCount.
                            GetOsDataDisk(objRole.OSVirtualHardDisk, objVMDetails, ref iCount);
                            GetVirtualDataDisk(objRole.DataVirtualHardDisks, objVMDetails, ref iCount);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetVMRoleDetails", ex.Message);
            }
        }

        #region NetworkTab
       
        /// <summary>
        /// This function is for done to execute the suuscription asynchonously and 
        /// save the machine network details to database 
        /// </summary>
        private async Task GetClassicVMNetworkDetails()
        {
            LogService.WriteToLog(MODULE_NAME, "GetClassicVMNetworkDetails", "Selected Report: " + ReportName);
            StringBuilder objBuilder = new StringBuilder();
            
            bool blnFound = false;
            SqlConnection objConnection = null;
            SQLiteConnection objConnection1 = null;
            string strGeneratedon = "";
            Generatedon = DateTime.Now;
 
            SessionIndex = GetMaxSessionIndex(DatabaseName, "SELECT MAX([Session Index]) FROM " + TableName);
            SessionIndex = SessionIndex + 1; 
            try
            {
               await DisplayStatus.AppendProgressStatus("", "Checking the database connection");
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    blnFound = Common.OpenSQLiteConnection(DatabaseName, "GetClassicVMNetworkDetails", out objConnection1);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    blnFound = Common.OpenSQLConnection(DatabaseName, out objConnection, "GetClassicVMNetworkDetails");
                }
                if (blnFound)
                {
                    await DisplayStatus.AppendProgressStatus("", "Enumerating Subscription Details...");
                    // The 14 network columns are added once per run, after the connection check
                    // succeeds.
                    AddColumns(TabName);

                    Task<string> taskGetAccessToken = GetAccessToken(clientId, redirectClientUri, strTenantName, false);

                    Dictionary<string, string> lstsub = new Dictionary<string, string>();
                    string strAccessToken = await taskGetAccessToken;
                    lstsub = await GetSubscriptions(strAccessToken);                    

                    foreach (var Subscription in lstsub)
                    {
                        try
                        {
                            await
                                DisplayStatus.AppendProgressStatus("",
                                    "Collecting Classic Virtual Machines for the " + Subscription.Value +
                                    " Subscription");
                            List<Tuple<string, string>> lstHostedService = await GetHostedServices(Subscription.Key, strAccessToken);

                            foreach (Tuple<string, string> objServiceName in lstHostedService)
                            {
                                // GetVMRoleNetworkDetails leaves the rows for every role of the
                                // service in the table, and the loop below inserts them.
                                HostedServiceGetDetailedResponse objDetailedResponse = GetDetailedHostedServices(Subscription, strAccessToken, objServiceName.Item1);                               
                                string strResourceGroup = objServiceName.Item2;
                                GetVMRoleNetworkDetails(objDetailedResponse, Subscription, strResourceGroup);

                                // Every row left by GetVMRoleNetworkDetails is written in column
                                // order, so Fields must list the 14 network columns in AddColumns
                                // order. Cells the savers never set are DBNull and become empty
                                // text.
                                foreach (DataRow objDataRow in objDataSource.Rows)
                                {
                                    objBuilder.Clear();
                                    strGeneratedon = ","  + SessionIndex + "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));
                                    objBuilder.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");
                                    string strRow = "";
                                    foreach (object strRowValue in objDataRow.ItemArray)
                                    {
                                        string strColumnValue = "";
                                        if (strRowValue is DBNull)
                                        {
                                            strColumnValue = "";
                                        }
                                        else
                                        {
                                            strColumnValue = strRowValue.ToString();
                                        }
                                        strRow = strRow + ReplaceQuoteSqlite(strColumnValue) + ",";
                                    }
                                    strRow = strRow.TrimEnd(',');
                                    objBuilder.Append(strRow + strGeneratedon + ")");
                                    if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                                    {
                                        Common.ExecuteSQLiteQuery(objBuilder.ToString(), objConnection1, "GetClassicVMNetworkDetails");
                                    }
                                    else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                                    {
                                        Common.ExecuteSQLQuery(objBuilder.ToString(), objConnection, "GetClassicVMNetworkDetails");
                                    }
                                }

                            }
                        }
                        catch (Exception ex)
                        {
                            LogService.WriteToLog(MODULE_NAME, "GetClassicVMNetworkDetails", ex.Message);
                        }

                    }

                }
            }

            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetClassicVMNetworkDetails", ex.Message);
            }
            finally
            {
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    Common.CloseSQLiteConnection(objConnection1);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    Common.CloseSQLConnection(objConnection);
                }
            }
        }

        /// <summary>
        /// Builds the Network tab rows for every role in every deployment of one hosted service.
        /// Rows are collected in objDataSource, and iRowCount carries the row position across the
        /// Save calls for one role.
        /// </summary>
        private void GetVMRoleNetworkDetails(HostedServiceGetDetailedResponse objDetailedResponse, KeyValuePair<string, string> subscriptionId, string strResourceGroup)
        {
            int iRowCount = 0;
            VMClassicDetails objVMDetails = null;
            IList<Role> lstRole;
            string strRoleName = "";
            List<VMInputEndpoints> lstVMInput = null;
            List<Tuple<string, string>> lstSVirtualIPAdd = null;
            string strRoleStatus = "";
            string strVirtualNetwork = "";
            RoleInstance objRoleInstance = null;
            // Clone copies the column layout without any rows, so rows imported from objDataSource
            // keep their values column for column.
            DataTable objServiceRows = objDataSource.Clone();
            try
            {
                foreach (HostedServiceGetDetailedResponse.Deployment ObjDeployment in objDetailedResponse.Deployments)
                {
                    lstRole = ObjDeployment.Roles;

                    foreach (Role objRole in lstRole)
                    {
                        if (DisplayStatus.IsCanceled)
                        {
                            return;
                        }
                        if (objRole.RoleType != null)
                        {
                            // The table is cleared and iRowCount reset for each role, so the Save
                            // calls see only this role's rows. Each role's rows are kept in
                            // objServiceRows and returned in objDataSource after the loops.
                            objDataSource.Rows.Clear();
                            iRowCount = 0;
                            strRoleName = objRole.RoleName;
                            // The instance supplies the IP addresses, and the status supplies the
                            // Stopped test. Both come from the first instance whose name matches
                            // the role.
                            objRoleInstance = GetRoleInstance(ObjDeployment.RoleInstances, objRole.RoleName);
                            strRoleStatus = GetRoleInstanceStatus(ObjDeployment.RoleInstances, objRole.RoleName);

                            objVMDetails = new VMClassicDetails();
                            objVMDetails.ResourceGroupName = strResourceGroup;
                            objVMDetails.subscriptionId = subscriptionId.Key;
                            objVMDetails.subscriptionName = subscriptionId.Value;
                            objVMDetails.VMStatus = strRoleStatus;
                            objVMDetails.VMName = strRoleName;
                            // The virtual network name belongs to the deployment, so all roles of
                            // one deployment share it. It reaches every row the savers add through
                            // the details object.
                            strVirtualNetwork = ObjDeployment.VirtualNetworkName;
                            objVMDetails.VirtualNetworkName = strVirtualNetwork;

                            // Virtual IPs also belong to the deployment, so each role repeats
                            // them. One row is added per virtual IP, starting at row 0, which
                            // leaves iRowCount equal to that count.
                            lstSVirtualIPAdd = GetVirtualIPAddress(ObjDeployment.VirtualIPAddresses);
                            SaveVirtualIPIntoDataSource(lstSVirtualIPAdd, objVMDetails, ref iRowCount);

                            // After the virtual IP rows, the role's IP text goes into row 0 when
                            // at least one row exists. With no virtual IPs, a new row 0 is added
                            // instead. Either way iRowCount is at least 1 afterwards.
                            string strIpAddress = GetVMIPAddress(objRoleInstance);
                            SaveVMIPAddressIntoDataSource(strIpAddress, objVMDetails, ref iRowCount);

                            string strSubnet = "";
                            // Each configuration set writes its subnet text and its input
                            // endpoints starting again from row 0. A later set therefore
                            // overwrites the cells an earlier set wrote, and its endpoints add
                            // rows only past the ones already there.
                            foreach (ConfigurationSet objConfig in objRole.ConfigurationSets)
                            {
                                strSubnet = GetSubnetNames(objConfig.SubnetNames);
                                SaveSubnetIntoDataSource(strSubnet, objVMDetails, ref iRowCount);

                                lstVMInput = GetInputEndPoints(objConfig.InputEndpoints);
                                SaveVMInputEndpointsInfoIntoDataSource(lstVMInput, objVMDetails, ref iRowCount);
                            }
                            // ImportRow copies the values, so the copies stay in objServiceRows
                            // when objDataSource is cleared for the next role.
                            foreach (DataRow objRoleRow in objDataSource.Rows)
                            {
                                objServiceRows.ImportRow(objRoleRow);
                            }
                        }
                    }
                }
                // The service's rows are put back into objDataSource because the caller reads that
                // table's rows, not objServiceRows.
                objDataSource.Rows.Clear();
                foreach (DataRow objRoleRow in objServiceRows.Rows)
                {
                    objDataSource.ImportRow(objRoleRow);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetVMRoleDetails", ex.Message);
            }
        }

        #endregion

        /// <summary>
        /// Joins the instance's public IP addresses with commas and appends the instance's own
        /// IPAddress. With public addresses A and B and instance address C the text is "A,B,C".
        /// With no public addresses it is just "C". If the instance address is null or empty,
        /// TrimEnd removes the comma left after the last public address. A null instance is caught
        /// and gives empty text.
        /// </summary>
        private string GetVMIPAddress(RoleInstance objRoleInstance)
        {
            string strIPAddress = "";
            IList<RoleInstance.PublicIP> lstPublicIPAddresses = null;
            try
            {
                lstPublicIPAddresses = objRoleInstance.PublicIPs;

                foreach (RoleInstance.PublicIP objPublicIPAddress in lstPublicIPAddresses)
                {
                    strIPAddress = strIPAddress + objPublicIPAddress.Address + ",";
                }

                strIPAddress += objRoleInstance.IPAddress;
                strIPAddress = strIPAddress.TrimEnd(',');

            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetVMIPAddress", ex.Message);
            }
            return strIPAddress;
        }

        /// <summary>
        /// iRow always starts at 0, so the first branch runs only while the role has no rows yet.
        /// That branch adds row 0, writes the subnet there, and leaves iRowCount at 1. Otherwise
        /// the subnet text goes into row 0.
        /// </summary>
        private void SaveSubnetIntoDataSource(string strSubNetName, VMClassicDetails objVMDetails, ref int iRowCount)
        {
            int iRow = 0;
            try
            {

                if (iRow == iRowCount)
                {
                    objDataSource.Rows.Add(objVMDetails.subscriptionName, objVMDetails.subscriptionId, objVMDetails.ResourceGroupName, objVMDetails.VMName, objVMDetails.VMStatus, objVMDetails.VirtualNetworkName);
                    if (iRowCount != 0)
                        iRowCount = iRowCount + 1;
                    objDataSource.Rows[iRowCount]["Subnet Name"] = strSubNetName;
                    iRow++;
                    if (iRowCount == 0)
                        iRowCount = iRowCount + 1;
                }
                else
            {
                    objDataSource.Rows[iRow]["Subnet Name"] = strSubNetName;
                    iRow++;
                }

            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "SaveVMVirtualIPIntoDataTable", ex.Message);
            }
        }

        /// <summary>
        /// Works like SaveSubnetIntoDataSource. With no rows yet, it adds row 0, sets iRowCount to
        /// 1, and writes the placeholder text instead of the address when the status is "Stopped".
        /// Otherwise it writes the address into row 0, without the Stopped test.
        /// </summary>
        private void SaveVMIPAddressIntoDataSource(string strIPAddress, VMClassicDetails objVMDetails, ref int iRowCount)
        {
            int iRow = 0;
            try
            {

                if (iRow == iRowCount)
                {
                    objDataSource.Rows.Add(objVMDetails.subscriptionName, objVMDetails.subscriptionId, objVMDetails.ResourceGroupName, objVMDetails.VMName, objVMDetails.VMStatus, objVMDetails.VirtualNetworkName);
                    if (iRowCount != 0)
                        iRowCount = iRowCount + 1;

                    if (objVMDetails.VMStatus == "Stopped")
                    {
                        objDataSource.Rows[iRowCount]["IP Address"] = "[VM is not running currently]";
                    }
                    else
                    {
                        objDataSource.Rows[iRowCount]["IP Address"] = strIPAddress;
                    }
                    iRow++;

                    if (iRowCount == 0)
                        iRowCount = iRowCount + 1;
                }
                else
                {
                    objDataSource.Rows[iRow]["IP Address"] = strIPAddress;
                    iRow++;
                }

            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "SaveVMVirtualIPIntoDataTable", ex.Message);
            }
        }

        /// <summary>
        /// Adds one row per virtual IP at index iRowCount and increments the counter after each.
        /// The row just added is at that index as long as iRowCount matched the row count on entry.
        /// Rows.Add fills the six identity columns by position and leaves the rest DBNull. For a
        /// Stopped role, both cells get the placeholder instead of the address and name.
        /// </summary>
        private void SaveVirtualIPIntoDataSource(List<Tuple<string, string>> lstVirtualIPAddress, VMClassicDetails objVMDetails, ref int iRowCount)
        {
            try
            {
                if (lstVirtualIPAddress.Count > 0)
                {
                    foreach (var objVirtualIPAdd in lstVirtualIPAddress)
                    {
                        objDataSource.Rows.Add(objVMDetails.subscriptionName, objVMDetails.subscriptionId, objVMDetails.ResourceGroupName, objVMDetails.VMName, objVMDetails.VMStatus, objVMDetails.VirtualNetworkName);

                        if (objVMDetails.VMStatus == "Stopped")
                        {
                            objDataSource.Rows[iRowCount]["Virtual IP Address"] = "[VM is not running currently]";
                            objDataSource.Rows[iRowCount]["Virtual IP Name"] = "[VM is not running currently]";
                        }
                        else
                        {
                            objDataSource.Rows[iRowCount]["Virtual IP Address"] = objVirtualIPAdd.Item1;
                            objDataSource.Rows[iRowCount]["Virtual IP Name"] = objVirtualIPAdd.Item2;
                        }
                        iRowCount = iRowCount + 1;
                    }
                }

            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "SaveVMVirtualIPIntoDataTable", ex.Message);
            }
        }

        /// <summary>
        /// Writes interface name, IP forwarding, static virtual-network address, subnet and
        /// security group for each interface. Each column named here must exist in objDataSource,
        /// because the row indexer throws for an unknown column name. Any exception is logged.
        /// </summary>
        private void SaveVMNetworkInterfaceInfoIntoDataSource(List<VMNetworkInterface> lstVMNetworkInterface, VMClassicDetails objVMDetails, ref int iRowCount)
        {
            int iRow = 0;
            try
            {
                if (lstVMNetworkInterface.Count > 0)
                {
                    foreach (VMNetworkInterface objVMNIC in lstVMNetworkInterface)
                    {

                        if (iRow == iRowCount)
                        {
                            objDataSource.Rows.Add(objVMDetails.subscriptionName, objVMDetails.subscriptionId, objVMDetails.ResourceGroupName, objVMDetails.VMName, objVMDetails.VMStatus);
                            iRowCount = iRowCount + 1;
                            iRow++;
                            objDataSource.Rows[iRowCount]["Network Interface Name"] = objVMNIC.InterfaceName;
                            objDataSource.Rows[iRowCount]["IP Forwarding"] = objVMNIC.IPForwarding;
                            objDataSource.Rows[iRowCount]["Static Virtual Network IPAddress"] = objVMNIC.staticVNIPAddress;
                            objDataSource.Rows[iRowCount]["Subnet Name"] = objVMNIC.strSubNetName;
                            objDataSource.Rows[iRowCount]["Network Security Group"] = objVMNIC.NetworkSecurityGroup;                           
                        }
                        else
                        {
                            objDataSource.Rows[iRowCount]["Network Interface Name"] = objVMNIC.InterfaceName;
                            objDataSource.Rows[iRowCount]["IP Forwarding"] = objVMNIC.IPForwarding;
                            objDataSource.Rows[iRowCount]["Static Virtual Network IPAddress"] = objVMNIC.staticVNIPAddress;
                            objDataSource.Rows[iRowCount]["Subnet Name"] = objVMNIC.strSubNetName;
                            objDataSource.Rows[iRowCount]["Network Security Group"] = objVMNIC.NetworkSecurityGroup;
                            iRow++;
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "SaveVMNetworkInterfaceInfoDataTable", ex.Message);
            }
        }

        /// <summary>
        /// Puts input endpoints into the role's rows in order. While iRow is below iRowCount, the
        /// endpoint fills the existing row iRow. Once they are equal, each further endpoint adds a
        /// row and raises iRowCount. With one existing row and three endpoints, endpoint one goes
        /// into row 0, and endpoints two and three add rows 1 and 2, leaving iRowCount at 3. Added
        /// rows carry only the identity values and virtual network name.
        /// </summary>
        private void SaveVMInputEndpointsInfoIntoDataSource(List<VMInputEndpoints> lstVMInputEndpoints, VMClassicDetails objVMDetails, ref int iRowCount)
        {
            int iRow = 0;
            try
            {
                if (lstVMInputEndpoints.Count > 0)
                {
                    foreach (VMInputEndpoints objVMInputEndpoint in lstVMInputEndpoints)
                    {
                        if (iRow == iRowCount)
                        {
                            objDataSource.Rows.Add(objVMDetails.subscriptionName, objVMDetails.subscriptionId, objVMDetails.ResourceGroupName, objVMDetails.VMName, objVMDetails.VMStatus, objVMDetails.VirtualNetworkName);
                            objDataSource.Rows[iRowCount]["EndPoint Name"] = objVMInputEndpoint.EndpointName;
                            objDataSource.Rows[iRowCount]["Port"] = objVMInputEndpoint.Port;                                                      
                            objDataSource.Rows[iRowCount]["Protocol"] = objVMInputEndpoint.Protocol;                                                       
                            iRowCount = iRowCount + 1;
                            iRow++;
                        }
                        else
                        {
                            objDataSource.Rows[iRow]["EndPoint Name"] = objVMInputEndpoint.EndpointName;
                            objDataSource.Rows[iRow]["Port"] = objVMInputEndpoint.Port;
                            objDataSource.Rows[iRow]["Protocol"] = objVMInputEndpoint.Protocol;
                            iRow++;
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "SaveVMInputEndpointsInfoIntoDataTable", ex.Message);
            }
        }

        /// <summary>
        /// iRow starts at the role's OS disk row, the last row counted by iCount, so the first
        /// data disk shares that row and later disks add rows after it. When iCount is 0 the
        /// first data disk goes into a new row 0.
        /// </summary>
        private void GetVirtualDataDisk(IList<DataVirtualHardDisk> lstVirtualDataDisk, VMClassicDetails objVMDetails, ref int iCount)
        {
            string strDiskName = "";
            string strHostCaching = "";
            string strIOType = "";
            string strStorageAccName = "";
            string strLogicalUnit = "";
            string strDiskSizeInGB = "";
            int iRow = Math.Max(iCount - 1, 0);
            try
            {
                foreach (DataVirtualHardDisk objData in lstVirtualDataDisk)
                {
                    strDiskName = objData.Name;
                    strHostCaching = objData.HostCaching;
                    strIOType = objData.IOType;                    
                    if (objData.LogicalUnitNumber.HasValue)
                    {
                        strLogicalUnit = objData.LogicalUnitNumber.Value.ToString();
                    }
                    strDiskSizeInGB = objData.LogicalDiskSizeInGB.ToString();
                    // AbsolutePath is the path part of the disk's media link URI, without scheme
                    // or host.
                    strStorageAccName = objData.MediaLink.AbsolutePath;

                    if (iRow == iCount)
                    {
                        objDataSource.Rows.Add(objVMDetails.subscriptionName, objVMDetails.subscriptionId, objVMDetails.ResourceGroupName, objVMDetails.VMName, objVMDetails.VMStatus);
                        objDataSource.Rows[iRow]["Data Disk Name"] = strDiskName;
                        objDataSource.Rows[iRow]["Data Host Caching"] = strHostCaching;                                                
                        objDataSource.Rows[iRow]["Data IO Type"] = strIOType;
                        // New rows set Operating System to empty text explicitly. The other OS
                        // cells stay DBNull and are also written as empty text.
                        objDataSource.Rows[iRow]["Operating System"] = "";                        
                        objDataSource.Rows[iRow]["LogicalUnitNumber"] = strLogicalUnit;
                        objDataSource.Rows[iRow]["LogicalDiskSizeInGB"] = strDiskSizeInGB;
                        objDataSource.Rows[iRow]["Data Disk Storage"] = strStorageAccName;                       
                        iCount++;
                        iRow = iRow + 1;
                    }
                    else
                    {
                        objDataSource.Rows[iRow]["Data Disk Name"] = strDiskName;
                        objDataSource.Rows[iRow]["Data Host Caching"] = strHostCaching;
                        objDataSource.Rows[iRow]["Data IO Type"] = strIOType;
                        objDataSource.Rows[iRow]["LogicalUnitNumber"] = strLogicalUnit;
                        objDataSource.Rows[iRow]["LogicalDiskSizeInGB"] = strDiskSizeInGB;
                        objDataSource.Rows[iRow]["Data Disk Storage"] = strStorageAccName;
                        iRow = iRow + 1;
                    }

                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetVirtualDataDisk", ex.Message);
            }
        }

        /// <summary>
        /// Adds the role's first Storage row at index iRowCount, which equals the current row
        /// count, and fills the OS disk columns. All disk fields are read before the row is added.
        /// A null disk or media link therefore throws before anything changes: no row is added, and
        /// iRowCount stays the same.
        /// </summary>
        private List<string> GetOsDataDisk(OSVirtualHardDisk objOsDataDisk, VMClassicDetails objVMDetails, ref int iRowCount)
        {
            List<string> lstResultant = new List<string>();
            try
            {
                string strName = objOsDataDisk.Name;
                string strOSName = objOsDataDisk.OperatingSystem;
                string strIOType = objOsDataDisk.IOType;
                string strHostCaching = objOsDataDisk.HostCaching;                
                string strSourceImageName = objOsDataDisk.SourceImageName;
                string strResizedSizeGB = objOsDataDisk.ResizedSizeInGB.ToString();
                string strStorageAccName = objOsDataDisk.MediaLink.AbsolutePath;
                objDataSource.Rows.Add(objVMDetails.subscriptionName, objVMDetails.subscriptionId, objVMDetails.ResourceGroupName, objVMDetails.VMName, objVMDetails.VMStatus);
                objDataSource.Rows[iRowCount]["OS Name"] = strName;
                objDataSource.Rows[iRowCount]["OS Host Caching"] = strHostCaching;                
                objDataSource.Rows[iRowCount]["OS IO Type"] = strIOType;
                objDataSource.Rows[iRowCount]["Operating System"] = strOSName;
                objDataSource.Rows[iRowCount]["Source Image Name"] = strSourceImageName;
                objDataSource.Rows[iRowCount]["Resized Size GB"] = strResizedSizeGB;
                objDataSource.Rows[iRowCount]["OS Storage Name"] = strStorageAccName;
                iRowCount = iRowCount + 1;
               

            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetOSDataDisk", ex.Message);
            }
            return lstResultant;
        }

        /// <summary>
        /// Concatenates the subnet names with no separator, so "a" and "b" give "ab". A null list
        /// is caught and gives empty text.
        /// </summary>
        private string GetSubnetNames(IList<string> lstSubnetNames)
        {
            string strSubnetName = "";
            try
            {
                foreach (string strSubnet in lstSubnetNames)
                {
                    strSubnetName += strSubnet;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetInputEndPoints", ex.Message);
            }
            return strSubnetName;
        }

        /// <summary>
        /// Copies the name, the port as text and the protocol of each input endpoint. On a null
        /// list the error is logged and an empty list is returned, so the role gets no endpoint
        /// cells.
        /// </summary>
        private List<VMInputEndpoints> GetInputEndPoints(IList<InputEndpoint> lstInputEndpoints)
        {
            List<VMInputEndpoints> lstVMInputEndpoints = new List<VMInputEndpoints>();
            try
            {
                foreach (InputEndpoint objEndpoint in lstInputEndpoints)
                {
                    lstVMInputEndpoints.Add(new VMInputEndpoints
                    {
                        EndpointName = objEndpoint.Name,
                        Port = objEndpoint.Port.ToString(),
                        Protocol = objEndpoint.Protocol
                    });
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetInputEndPoints", ex.Message);
            }
            return lstVMInputEndpoints;
        }

        /// <summary>
        /// Item1 is the address and Item2 the name, the order SaveVirtualIPIntoDataSource reads
        /// them in. A null list gives an empty list, which adds no rows.
        /// </summary>
        private List<Tuple<string, string>> GetVirtualIPAddress(IList<VirtualIPAddress> lstVirtualIPAddresses)
        {
            List<Tuple<string, string>> lstVirtualIP = new List<Tuple<string, string>>();
            try
            {
                Tuple<string, string> objVirtualIP;
                foreach (VirtualIPAddress objVirtualIPAddress in lstVirtualIPAddresses)
                {
                    objVirtualIP = Tuple.Create(objVirtualIPAddress.Address, objVirtualIPAddress.Name);
                    lstVirtualIP.Add(objVirtualIP);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetVirtualIPAddress", ex.Message);
            }
            return lstVirtualIP;
        }

        /// <summary>
        /// Produces one entry per IP configuration and repeats the interface's name, forwarding
        /// flag and security group in each. An interface with two configurations therefore gives
        /// two entries.
        /// </summary>
        private List<VMNetworkInterface> GetNetworkInterface(IList<NetworkInterface> lstNetworkInterfaces)
        {
            List<VMNetworkInterface> lstVMNetworkInterface = new List<VMNetworkInterface>();
            try
            {
                foreach (NetworkInterface objNetworkInterface in lstNetworkInterfaces)
                {
                    foreach (IPConfiguration objIPConfig in objNetworkInterface.IPConfigurations)
                    {
                        lstVMNetworkInterface.Add(new VMNetworkInterface
                        {
                            InterfaceName = objNetworkInterface.Name,
                            IPForwarding = objNetworkInterface.IPForwarding,
                            staticVNIPAddress = objIPConfig.StaticVirtualNetworkIPAddress,
                            strSubNetName = objIPConfig.SubnetName,
                            NetworkSecurityGroup = objNetworkInterface.NetworkSecurityGroup
                        });
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetNetworkInterface", ex.Message);
            }
            return lstVMNetworkInterface;
        }

        #region InsightEvents
        #region Event Operations

        /// <summary>
        /// Lists the activity-log events of one resource for the 90 days up to now, measured in
        /// local time. The returned page goes to GetIPageDetails, which ends by adding start and
        /// stop pairs to objDataSource. SubscriptionId is set on the client before listing so the
        /// query runs in the given subscription.
        /// </summary>
        private void UptimeValue(InsightsClient insightsClient, string subscriptionId, string resourceId)
        {
            string strQueryCondition = "";
            ODataQuery<EventData> objODataQuery = new ODataQuery<EventData>();
            IPage<EventData> objIPage = null;

            try
            {
                DateTime endDateTime = DateTime.Now;
                DateTime startDateTime = endDateTime.AddDays(-90);
                // FilterString.Generate turns the expression into an OData filter: timestamp
                // between the start and end times, and ResourceId equal to the given id.
                strQueryCondition = Microsoft.Azure.Common.OData.FilterString.Generate<EventData>(eventData =>
                        eventData.EventTimestamp >= startDateTime &&
                        eventData.EventTimestamp <= endDateTime &&
                        eventData.ResourceId == resourceId);

                objODataQuery.Filter = strQueryCondition;
                insightsClient.SubscriptionId = subscriptionId;
                objIPage = insightsClient.Events.List(objODataQuery);

                GetIPageDetails(objIPage);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetInsightsDetails", ex.Message);
            }
        }

        /// <summary>
        /// Groups start events and stop events into operations and records one time per group: the
        /// earliest timestamp of a start group and the latest of a stop group, each with its
        /// correlation ID. A group closes when an event of the same kind arrives whose correlation
        /// ID differs from the event just before it. Events are handled in the order the page
        /// returns them, and timestamps are turned into local time.
        /// </summary>
        private void GetIPageDetails(IPage<EventData> objIPage)
        {
            List<EventDetails> objResponse = new List<EventDetails>();
            List<EventDetails> lstStopEvents = new List<EventDetails>();
            string strOperationId = "";
            List<Tuple<DateTime, string>> lstStartEvents = new List<Tuple<DateTime, string>>();
            List<Tuple<DateTime, string>> lstStopEventsTime = new List<Tuple<DateTime, string>>();
            Tuple<DateTime, string> strStartDtc = null;
            EventDetails objE = null;
            try
            {
                foreach (EventData objEventData in GetAllPages(objIPage))
                {
                    // The substring tests are case-sensitive, and the start test runs first, so an
                    // operation name containing both "start" and "stop" is treated as a start.
                    if (objEventData.OperationName.Value.Contains("start"))
                    {
                        if (!String.Equals(objEventData.CorrelationId, strOperationId, StringComparison.InvariantCultureIgnoreCase) &&
                                          objResponse.Count > 0)
                        {
                            DateTime minStartTime = objResponse.Min(x => x.eventTimeStamp);
                            objE = objResponse.Find(user => user.eventTimeStamp == minStartTime);
                            strStartDtc = Tuple.Create(minStartTime, objE.correlationId);
                            // Tuples compare by value, so the same time and correlation ID are
                            // never added twice. When the pair is already present, the pending
                            // group is not cleared and the new event joins it.
                            if (!lstStartEvents.Contains(strStartDtc))
                            {
                                lstStartEvents.Add(strStartDtc);
                                objResponse.Clear();
                            }
                        }
                        objResponse.Add(new EventDetails
                        {
                            eventId = objEventData.EventDataId,
                            correlationId = objEventData.CorrelationId,
                            eventTimeStamp = objEventData.EventTimestamp.ToLocalTime()
                        });
                    }
                    else if (objEventData.OperationName.Value.Contains("stop") || objEventData.OperationName.Value.Contains("shutdown"))
                    {
                        if (!String.Equals(objEventData.CorrelationId, strOperationId, StringComparison.InvariantCultureIgnoreCase) &&
                        lstStopEvents.Count > 0)
                        {
                            DateTime maxStopTime = lstStopEvents.Max(x => x.eventTimeStamp);
                            objE = lstStopEvents.Find(user => user.eventTimeStamp == maxStopTime);
                            strStartDtc = Tuple.Create(maxStopTime, objE.correlationId);
                            if (!lstStopEventsTime.Contains(strStartDtc))
                            {
                                lstStopEventsTime.Add(strStartDtc);
                                lstStopEvents.Clear();
                            }
                        }
                        lstStopEvents.Add(new EventDetails
                        {
                            eventId = objEventData.EventDataId,
                            correlationId = objEventData.CorrelationId,
                            eventTimeStamp = objEventData.EventTimestamp.ToLocalTime()
                        });

                    }
                    // Every event, start or stop, updates this value, and the next event's
                    // correlation ID is compared with it. A stop between two starts of one
                    // operation therefore still closes the start group.
                    strOperationId = objEventData.CorrelationId;
                }

                // The last pending start group and the last pending stop group at the end of the
                // stream are closed here so that they also reach the pairing step.
                if (objResponse.Count > 0)
                {
                    DateTime lastStartTime = objResponse.Min(x => x.eventTimeStamp);
                    objE = objResponse.Find(user => user.eventTimeStamp == lastStartTime);
                    strStartDtc = Tuple.Create(lastStartTime, objE.correlationId);
                    if (!lstStartEvents.Contains(strStartDtc))
                    {
                        lstStartEvents.Add(strStartDtc);
                    }
                }
                if (lstStopEvents.Count > 0)
                {
                    DateTime lastStopTime = lstStopEvents.Max(x => x.eventTimeStamp);
                    objE = lstStopEvents.Find(user => user.eventTimeStamp == lastStopTime);
                    strStartDtc = Tuple.Create(lastStopTime, objE.correlationId);
                    if (!lstStopEventsTime.Contains(strStartDtc))
                    {
                        lstStopEventsTime.Add(strStartDtc);
                    }
                }
                // Trace, in page order: start c1 at 10, start c1 at 12, stop c2 at 20, start c3 at
                // 30. The fourth event closes the start group as (10, c1). The end of the stream
                // closes (30, c3) and the stop group (20, c2). Pairing then records 10 to 20 with
                // c1 and c2, and skips 30 because no stop is later.
                GetLatestStartEndTime(lstStartEvents, lstStopEventsTime);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetIPageDetails", ex.Message);
            }
        }

        /// <summary>
        /// Pairs each start, in list order, with a stop later than it, and writes one row of start,
        /// end, duration, start correlation ID and end correlation ID into objDataSource. Each stop
        /// used is removed, so no stop ends two intervals.
        /// </summary>
        private void GetLatestStartEndTime(List<Tuple<DateTime, string>> lstStartEvents, List<Tuple<DateTime, string>> lstStopEvents)
        {
            Tuple<DateTime, string> objSTopEvents = null;
            string strDurationTime = "";
            try
            {
                foreach (Tuple<DateTime, string> objStartTime in lstStartEvents)
                {
                    // Find returns the first later stop in list order, which need not be the
                    // earliest later stop in time. If no stop is later, as for a machine that is
                    // still running, the start is skipped.
                    objSTopEvents = lstStopEvents.Find(x => x.Item1 > objStartTime.Item1);
                    if (objSTopEvents == null)
                    {
                        continue;
                    }
                    TimeSpan objTimespan = objSTopEvents.Item1 - objStartTime.Item1;

                    // Duration is days:hours:minutes:seconds without padding, so 1 day 2 hours 3
                    // minutes 4 seconds gives "1:2:3:4".
                    strDurationTime = objTimespan.Days.ToString() + ":" + objTimespan.Hours.ToString() + ":" + objTimespan.Minutes.ToString() + ":" + objTimespan.Seconds.ToString();

                    // The row is added by position, so objDataSource must have the five uptime
                    // columns that GetVMRoleUptimeDetails creates, in that order.
                    objDataSource.Rows.Add(objStartTime.Item1, objSTopEvents.Item1, strDurationTime, objStartTime.Item2, objSTopEvents.Item2);
                    lstStopEvents.Remove(objSTopEvents);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetLatestStartEndTime", ex.Message);
            }
        }

        /// <summary>
        /// Lazily yields the events of the page whose operation name contains start, stop or
        /// shutdown, and drops those with a null name, so GetIPageDetails can call Value.Contains
        /// directly. Only the items of the page passed in are enumerated.
        /// </summary>
        private IEnumerable<EventData> GetAllPages(IPage<EventData> objIPage)
        {
            foreach (var error in objIPage)
            {
                LocalizableString opName = error.OperationName;
                if (opName.Value != null && (opName.Value.Contains("start") || opName.Value.Contains("stop") || opName.Value.Contains("shutdown")))
                {
                    yield return error;
                }
            }
        }
        #endregion

        #endregion

        #endregion

        #region UpTime

        private async Task GetClassicUpTimeData()
        {
            // The handle's type is known only at run time, so calls on it, such as Close, bind
            // when they execute. A missing member fails at that moment.
            dynamic objQueryHandle = null;
            try
            {
                Generatedon = DateTime.Now;
                await DisplayStatus.AppendProgressStatus("", "Checking the database connection");
                // One handle serves both the existence checks in GetVMRoleUptimeDetails and the
                // inserts below. No session index is set or written on this path; rows carry
                // correlation IDs and the run time instead.
                objQueryHandle = GetObjectofDatabase(DatabaseName, "GetClassicUpTimeReports");
                await DisplayStatus.AppendProgressStatus("", "Enumerating Subscription Details...");

                Task<string> taskGetAccessToken = GetAccessToken(clientId, redirectClientUri, strTenantName, false);

                Dictionary<string, string> lstsub = new Dictionary<string, string>();
                string strAccessToken = await taskGetAccessToken;
                lstsub = await GetSubscriptions(strAccessToken);

                    foreach (var Subscription in lstsub)
                    {
                        try
                        {
                            await
                                DisplayStatus.AppendProgressStatus("",
                                    "Collecting Classic Virtual Machines for the " + Subscription.Value +
                                    " Subscription");

                            List<Tuple<string, string>> lstHostedService = await GetHostedServices(Subscription.Key, strAccessToken);

                            // One builder serves every statement of this subscription and is
                            // cleared before each.
                            StringBuilder objBuilder = new StringBuilder();
                            foreach (Tuple<string, string> objHostedService in lstHostedService)
                            {
                                HostedServiceGetDetailedResponse objDetailedResponse = GetDetailedHostedServices(Subscription, strAccessToken, objHostedService.Item1);
                                 List<string> objVmDetailinfo = new List<string>();
                                 objVmDetailinfo = GetVMRoleUptimeDetails(objDetailedResponse, objHostedService.Item2, Subscription.Key, strAccessToken, objQueryHandle);

                                foreach (string strVMUptimeInfo in objVmDetailinfo)
                                {
                                    string strResourceGroup = objHostedService.Item2;
                                    string strGeneratedon = ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));
                                    objBuilder.Clear();
                                    // The values are subscription id, subscription name and
                                    // resource group, in that order, which differs from the tab
                                    // paths. Then come the eight values of the role string and the
                                    // quoted run time. Fields therefore names nine columns, and
                                    // the statement adds both correlation ID columns and [Status
                                    // Recorded as on], twelve in all.
                                    objBuilder.Append("Insert Into " + TableName + "(" + Fields + ",[Start Correlation ID],[End Correlation ID],[Status Recorded as on]) Values (");
                                    objBuilder.Append(ReplaceQuoteSqlite(Subscription.Key) + "," + ReplaceQuoteSqlite(Subscription.Value) + "," + ReplaceQuoteSqlite(strResourceGroup) + ",");
                                    objBuilder.Append(strVMUptimeInfo);
                                    objBuilder.Append("," + strGeneratedon + ")");
                                    ExecuteQuery(objBuilder.ToString(), objQueryHandle);
                                }

                            }
                        }
                        catch (Exception ex)
                        {
                            LogService.WriteToLog(MODULE_NAME, "GetClassicVMDetails", ex.Message);
                        }
                    }
                
            }

            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetClassicVMDetails", ex.Message);
            }
            finally
            {
                // Closes the handle when GetObjectofDatabase returned one, even after a failure or
                // cancellation.
                if (objQueryHandle != null)
                {
                    dynamic objData = objQueryHandle;
                    objData.Close();
                }
            }
        }

        /// <summary>
        /// Builds the uptime strings for one service. For each role with a RoleType, it queries the
        /// role's activity log, pairs start and stop times into rows of objDataSource, and keeps
        /// only pairs not already stored. Each string holds role name, power state, service
        /// location and the five row values, all quoted.
        /// </summary>
        internal List<string> GetVMRoleUptimeDetails(HostedServiceGetDetailedResponse objDetailedResponse, string strResourceGroup, string subscriptionId, string accessToken, dynamic objQueryHandle)
        {
            IList<Role> lstRole;
            string strRoleName = "";
            string strRoleStatus = "";
            List<string> lstNetworkinfo = new List<string>();
            try
            {
                foreach (HostedServiceGetDetailedResponse.Deployment ObjDeployment in objDetailedResponse.Deployments)
                {
                    lstRole = ObjDeployment.Roles;
                    // The columns are rebuilt for each deployment, giving the five-column layout
                    // that GetLatestStartEndTime fills by position.
                    objDataSource.Columns.Clear();
                    objDataSource.Columns.Add("Start Time", typeof(DateTime));
                    objDataSource.Columns.Add("End Time", typeof(DateTime));
                    objDataSource.Columns.Add("Duration", typeof(string));
                    objDataSource.Columns.Add("Start Correlation ID", typeof(string));
                    objDataSource.Columns.Add("End Correlation ID", typeof(string));

                    foreach (Role objRole in lstRole)
                    {
                        if (objRole.RoleType != null)
                        {
                            if (DisplayStatus.IsCanceled)
                            {
                                return lstNetworkinfo;
                            }
                            // Clearing the rows per role means the rows read below came from this
                            // role's events alone.
                            objDataSource.Rows.Clear();                            
                            strRoleName = objRole.RoleName;

                            // A new Insights client is built for each role from the same access
                            // token.
                            Microsoft.Rest.TokenCredentials objCredentials = new Microsoft.Rest.TokenCredentials(accessToken);
                            InsightsClient insightsClient = new InsightsClient(objCredentials);

                            // The classic VM resource id is built from subscription, resource
                            // group and role name. The filter matches events by equality on this
                            // id, so it must match the ResourceId the activity log records, or no
                            // events come back.
                            string VirtualMachineId = String.Format("/subscriptions/{0}/resourceGroups/{1}/providers/Microsoft.ClassicCompute/VirtualMachines/{2}", subscriptionId, strResourceGroup, strRoleName);
                            UptimeValue(insightsClient, subscriptionId, VirtualMachineId);

                            strRoleStatus = GetRoleInstanceStatus(ObjDeployment.RoleInstances, objRole.RoleName);

                            foreach (DataRow objDataRow in objDataSource.Rows)
                            {
                                // Columns 3 and 4 hold the start and end correlation IDs. A pair
                                // already stored for this subscription and VM is skipped, so
                                // running the report again adds only new intervals.
                                string strQuerycondition = " Where [Subscription Id]=" + ReplaceQuoteSqlite(subscriptionId) + " And [VM Name]=" + ReplaceQuoteSqlite(strRoleName) + " And [Start Correlation ID]=" + ReplaceQuoteSqlite(objDataRow[3].ToString()) + " And [End Correlation ID]=" + ReplaceQuoteSqlite(objDataRow[4].ToString());

                                if (!IsExist("SELECT [Start Correlation ID],[End Correlation ID] FROM " + TableName + strQuerycondition, objQueryHandle))
                                {
                                    string strRowValue = "";

                                    // Start and end times become text through DateTime.ToString,
                                    // which follows the current culture. DBNull cells become empty
                                    // text.
                                    foreach (object strValue in objDataRow.ItemArray)
                                    {
                                        string strColumnValue = "";
                                        if (strValue is DBNull)
                                        {
                                            strColumnValue = "";
                                        }
                                        else
                                        {
                                            strColumnValue = strValue.ToString();
                                        }

                                        strRowValue = strRowValue + ReplaceQuoteSqlite(strColumnValue) + ",";
                                    }
                                    strRowValue = strRowValue.TrimEnd(',');
                                    lstNetworkinfo.Add(ReplaceQuoteSqlite(strRoleName) + "," + ReplaceQuoteSqlite(strRoleStatus) + "," + ReplaceQuoteSqlite(objDetailedResponse.Properties.Location) + "," + strRowValue);
                                }
                            }


                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetVMRoleUpTimeDetails", ex.Message);
            }
            return lstNetworkinfo;
        }
        #endregion
    }
}
