/*
 * Collects classic cloud service data for every subscription the tenant token can reach and stores
 * it as rows in a SQLite or SQL Server table. Collect creates a fresh DataTable and sends the
 * work, by TabName, to one of two collection routines. Those routines open the database, get a
 * token and the subscription list, and fill the shared table one subscription at a time from
 * management API calls. Each row is then written with a new session index and a timestamp, so
 * every run adds a separate history set. The shared table only exists for the duration of a
 * Collect call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Pelvera.Enterprise.Services.Logging;

//Cloud Services classic
//Cloud services - To get cloud services classic along with management certificates
using System.Data;
using Microsoft.Azure;
using Microsoft.WindowsAzure.Management.Compute;
using Microsoft.WindowsAzure.Management.Compute.Models;
using System.Threading.Tasks;
using System.IO;
using Azure_Management_Suite_Common;

using System.Windows;
using System.Data.SQLite;
using System.Data.SqlClient;
using System.Data.OleDb;

using System.Security.Cryptography.X509Certificates;
namespace Azure_Management_Suite_Collection
{
    #region Class to List Summary, Role Instances, Certificates Tabs
    /// <summary>
    /// Holds its settings in public fields and properties that the caller must set before calling
    /// Collect, and keeps one DataTable shared by all the collection methods.
    /// </summary>
    public class CloudServices_Classic : CommonClass
    {
        #region Variables
        public const string MODULE_NAME = "CloudServices_Classic - Collection";
        public string ReportName { get; set; } // Variable Declaration to the report name that assigns each collection
        /// <summary>
        /// Must be exactly "Summary", "Role Instances" or "Certificates". Any other value gives a
        /// table with only the subscription name column, and GetList collects nothing.
        /// </summary>
        public string TabName { get; set; } // Variable Declaration to the current tab name of cloud services classic
        /// <summary>
        /// Passed with redirectClientUri and strTenantName to GetAccessToken, and again to the VM
        /// role size lookup for each role instance.
        /// </summary>
        public string clientId = null;
        public Uri redirectClientUri = null;
        public string WebAppURL;
        public string strBaseAddress = null;
        public string strTenantName = null;
        public string clientSecret = null;
        /// <summary>
        /// Used both to open the connection and to read the current maximum session index.
        /// </summary>
        public string DatabaseName = null;
        /// <summary>
        /// Comma-separated column list used in the insert statement. Its order must match the
        /// DataTable columns that AddColumns creates for the tab, because values are bound by
        /// position.
        /// </summary>
        public string Fields;
        /// <summary>
        /// Target of every insert. It is also the table scanned for MAX([Session Index]) when the
        /// next session number is chosen.
        /// </summary>
        public string TableName;
        /// <summary>
        /// Created in Collect and disposed in its finally block. Every helper that adds columns or
        /// rows depends on Collect having run first.
        /// </summary>
        DataTable dt;
        /// <summary>
        /// Set once at the start of a run, so every row from that run shares the same "Status
        /// Recorded as on" value.
        /// </summary>
        public DateTime Generatedon;
        /// <summary>
        /// Left holding the session number used by the latest run, so the caller can read it
        /// afterwards.
        /// </summary>
        public int SessionIndex;
        #endregion

        #region Adding Columns
        //Method to assign columns to table based on the tabname
        private void AddColumns(string TabName)
        {
            // Each tab's column order must match the argument order of the matching dt.Rows.Add
            // call. Summary has 11 columns, Role Instances 10 and Certificates 6. Calling this
            // twice on the same table throws a duplicate-column exception, which is logged here.
            try
            {

                // Added for every tab, so the subscription display name is always the first value
                // in each row.
                dt.Columns.Add("Subscription Name", typeof(string));
                if (TabName == "Summary")
                {
                    dt.Columns.Add("Subscription Id", typeof(string));
                    dt.Columns.Add("Resource Group Name", typeof(string));
                    dt.Columns.Add("Deployment Name(Slot)", typeof(string));
                    dt.Columns.Add("Cloud Service Name", typeof(string));
                    dt.Columns.Add("Location", typeof(string));
                    dt.Columns.Add("Status", typeof(string));
                    dt.Columns.Add("Public IP Address", typeof(string));
                    dt.Columns.Add("Site URL", typeof(string));
                    dt.Columns.Add("Resverse DNS FQDN", typeof(string));
                    dt.Columns.Add("Date Created", typeof(string));
                }
                else if (TabName == "Role Instances")
                {
                    dt.Columns.Add("Cloud Service Name", typeof(string));
                    dt.Columns.Add("Deployment Name", typeof(string));
                    dt.Columns.Add("Role Name", typeof(string));
                    dt.Columns.Add("Role Instance Name", typeof(string));
                    dt.Columns.Add("Role Size", typeof(string));
                    dt.Columns.Add("Status", typeof(string));
                    dt.Columns.Add("Private IP Address", typeof(string));
                    dt.Columns.Add("Update Domain", typeof(string));
                    dt.Columns.Add("Fault Domain", typeof(string));
                }
                else if (TabName == "Certificates")
                {

                    dt.Columns.Add("Cloud Service Name", typeof(string));
                    dt.Columns.Add("Certificate Name", typeof(string));
                    dt.Columns.Add("Status", typeof(string));
                    dt.Columns.Add("ThumbPrint", typeof(string));
                    dt.Columns.Add("Expires On", typeof(string));
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "AddColumns", ex.Message);
            }
        }
        #endregion

        #region Collect
        /// <summary>
        /// Summary and Role Instances both use the parameterless GetSummaryDetails, which checks
        /// TabName again for each service to choose which row builder to run. Certificates uses its
        /// own routine.
        /// </summary>
        async private Task GetList()
        {
                if (TabName == "Role Instances")
                {
                    await GetSummaryDetails();
                }
                else if (TabName == "Certificates")
                {
                     await GetCloudServiceCertificates();
                }
                else if (TabName == "Summary")
                {
                    await GetSummaryDetails();
                }
        }

        // Async: Run Collection for the Session to get data for a specific tab and record for history
        async public System.Threading.Tasks.Task Collect()
        {
            // Exceptions from either collection routine stop here and are logged without being
            // rethrown, so callers only see that the task has finished.
            try
            {
                dt = new DataTable();
                await GetList();
            }
            catch (Exception e)
            {
               LogService.WriteToLog(MODULE_NAME, "Collec",e.Message);
            }
            finally
            {
                // The table is cleared and disposed even when collection fails. The next Collect
                // call builds a new table.
                dt.Clear();
                dt.Dispose();
            }
        }
        #endregion

        #region Summary Tab
        //To collect summary details
        async private Task GetSummaryDetails()
        {
            bool bolconn = false;
            SQLiteConnection cnn = null;
            SqlConnection scnn = null;
            Dictionary<string, string> dctKeyvalue = null;
            string accessToken = "";
            int intSessioNumber = 0;
            Generatedon = DateTime.Now;
            // New session number is the stored maximum plus one. For example, if the table already
            // holds sessions up to 4, this run writes session 5.
            intSessioNumber = GetMaxSessionIndex(DatabaseName, "SELECT MAX([Session Index]) FROM " + TableName);
            intSessioNumber = intSessioNumber + 1;
            SessionIndex = intSessioNumber;
            await DisplayStatus.AppendProgressStatus("", "Checking the database connection");

            if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
            {
                bolconn = Common.OpenSQLiteConnection(DatabaseName, "GetCloudServicesDetails", out cnn);
            }
            else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
            {
                bolconn = Common.OpenSQLConnection(DatabaseName, out scnn, "GetCloudServicesDetails");
            }

            // If no connection opens, no columns are added and nothing is collected, but the close
            // call below still runs for whichever connection variable applies.
            if (bolconn)
            {
                await DisplayStatus.AppendProgressStatus("", "Enumerating Subscription Details...");
                AddColumns(TabName);
                string accesstoken = await GetAccessToken(clientId, redirectClientUri, strTenantName, false); //To get access token for the respective tenant account
                accessToken = accesstoken;
                dctKeyvalue = await GetSubscriptions(accessToken); //To get active subscriptions under the respective tenant accounts
                // Each entry pairs a subscription id (Key) with its display name (Value). The id
                // is used for API credentials and the name goes into the rows.
                foreach (var subscriptionId in dctKeyvalue)
                {
                    // Clearing first makes sure each subscription inserts only its own rows and
                    // never again writes rows that were already stored for an earlier
                    // subscription.
                    dt.Rows.Clear();

                    try
                    {
                        await DisplayStatus.AppendProgressStatus("", "Collecting cloud services for the " + subscriptionId.Value + "" + " Subscription");
                        List<Tuple<string, string, string, string, DateTime>> lstresgrpname = await GetHostedServices(subscriptionId.Key, accessToken);
                        foreach (var strServiceName in lstresgrpname)
                        {
                            // Runs synchronously and returns null if the call fails. The row
                            // builders then throw on the null, log it, and add no rows for that
                            // service.
                            var detailedResponse = GetDetailedHostedServices(subscriptionId, accessToken, strServiceName.Item1);
                            if (TabName == "Summary")
                            {
                                await DisplayStatus.AppendProgressStatus("", "Collecting summary details for the '" + strServiceName.Item1 + "' cloud service");
                                GetSummaryDetails(detailedResponse, strServiceName, subscriptionId); //To add the collection data to the transaction table
                            }
                            else if (TabName == "Role Instances")
                            {
                                await DisplayStatus.AppendProgressStatus("", "Collecting role instances details for the '" + strServiceName.Item1 + "' cloud service");
                                await GetRoleInstanceDetails(detailedResponse, strServiceName, subscriptionId);
                            }
                        }
                        // Every cell is turned into a string, with DBNull becoming an empty
                        // string. The session number and timestamp are then appended to match the
                        // two extra column names added to Fields.
                        foreach (DataRow dr in dt.Rows)
                        {
                            List<object> rowValues = new List<object>();
                            foreach (var i in dr.ItemArray)
                            {
                                string strvalue1 = "";
                                if (i is DBNull)
                                {
                                    strvalue1 = "";
                                }
                                else
                                {
                                    strvalue1 = i.ToString();
                                }
                                rowValues.Add(strvalue1);
                            }
                            rowValues.Add(intSessioNumber);
                            rowValues.Add(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));

                            if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                            {
                                // Each row is inserted separately, and a failed insert is logged
                                // inside InsertRowValues, so the remaining rows are still written.
                                InsertRowValues(cnn, Fields + ",[Session Index],[Status Recorded as on]", rowValues, "GetCloudServicesDetails");
                            }
                            else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                            {
                                InsertRowValues(scnn, Fields + ",[Session Index],[Status Recorded as on]", rowValues, "GetCloudServicesDetails");
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        LogService.WriteToLog(MODULE_NAME, "GetCloudServicesDetails", ex.Message);
                    }
                }
            }

            // Runs once, after all subscriptions have been processed.
            if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
            {
                Common.CloseSQLiteConnection(cnn);
            }
            else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
            {
                Common.CloseSQLConnection(scnn);
            }
        }
        #endregion

        #region Details in Certificate and Role instance tab
        /// <summary>
        /// Tuple items, in order: service name, location, resource group, reverse DNS FQDN,
        /// creation date. On failure the error is logged and the list built so far is returned,
        /// which may be empty.
        /// </summary>
        private async Task<List<Tuple<string, string, string, string, DateTime>>> GetHostedServices(string subscriptionId, string accessToken)
        {
            List<Tuple<string, string, string, string, DateTime>> lstRes = new List<Tuple<string, string, string, string, DateTime>>();

            try
            {
                var creds = new TokenCloudCredentials(subscriptionId, accessToken);
                var computeClient = new ComputeManagementClient(creds);

                var detailed = await computeClient.HostedServices.ListAsync();

                foreach (var service in detailed)
                {
                    string resgrp = "";
                    var reverseFQDN = service.Properties.ReverseDnsFqdn;
                    var Date = service.Properties.DateCreated;
                    IDictionary<string, string> props = service.Properties.ExtendedProperties;
                    // When the "ResourceGroup" key is missing, TryGetValue sets resgrp to null, so
                    // that tuple carries a null resource group.
                    props.TryGetValue("ResourceGroup", out resgrp);
                    lstRes.Add(Tuple.Create(service.ServiceName, service.Properties.Location, resgrp, reverseFQDN, Date));
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetHostedServices", ex.Message);
            }
            return lstRes;
        }

        /// <summary>
        /// Builds a separate compute client for each call, with the subscription id from the pair's
        /// Key as the credential scope.
        /// </summary>
        public HostedServiceGetDetailedResponse GetDetailedHostedServices(KeyValuePair<string, string> subscriptionId, string accessToken, string serviceName)
        {
            HostedServiceGetDetailedResponse details = null;
            try
            {
                var creds = new TokenCloudCredentials(subscriptionId.Key, accessToken);
                var computeClient = new ComputeManagementClient(creds);

                details = computeClient.HostedServices.GetDetailed(serviceName);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("Subscriptionclass", "GetDetailedHostedServices", ex.Message);
            }
            return details;
        }

        /// <summary>
        /// Adds one 6-value Certificates row per service certificate and writes nothing to the
        /// database itself. The caller inserts the rows after all services are done.
        /// </summary>
        private void GetManagementCertificates(KeyValuePair<string, string> subscriptionId, string accessToken, string strServiceName)
        {
            ComputeManagementClient computeClient;
            ServiceCertificateListResponse CertResponse = null;
            try
            {
                DisplayStatus.AppendProgressStatusnonAsync("", "Collecting Management Certificates details for the '" + strServiceName + "' cloud service");
                var creds = new TokenCloudCredentials(subscriptionId.Key, accessToken);
                computeClient = new ComputeManagementClient(creds);
                CertResponse = computeClient.ServiceCertificates.List(strServiceName);

                foreach (ServiceCertificateListResponse.Certificate Cert in CertResponse)
                {
                    // On cancellation it returns early, and rows already added for earlier
                    // certificates remain in the table.
                    if (DisplayStatus.IsCanceled)
                        return;
                    // Encoding to Base64 and decoding back gives the same bytes, and
                    // X509Certificate2 parses them to read the issuer and expiry.
                    string certificateData = Convert.ToBase64String(Cert.Data);
                    X509Certificate2 certificate = new X509Certificate2(Convert.FromBase64String(certificateData));
                    // Issuer fills the "Certificate Name" column and Status is left empty. The
                    // expiry uses the same timestamp format as "Status Recorded as on".
                    dt.Rows.Add(subscriptionId.Value, strServiceName, certificate.Issuer, "", Cert.Thumbprint, certificate.NotAfter.ToString("yyyy-MM-dd HH:mm:ss"));
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetManagementCertificates", ex.Message);
            }
        }

        /// <summary>
        /// Overload of the parameterless collector. It adds one 11-value Summary row for each
        /// deployment of a single hosted service, taking the service-level fields from the tuple
        /// and the per-deployment fields from the detailed response.
        /// </summary>
        private void GetSummaryDetails(HostedServiceGetDetailedResponse objDetailedResponse, Tuple<string, string, string, string, DateTime> strServiceName, KeyValuePair<string, string> dctKeyvalue)
        {
            string status, siteurl, deploymentName;
            string ipAddress = "";
            try
            {
                foreach (var deployment in objDetailedResponse.Deployments)
                {
                    //Add the values
                    if (DisplayStatus.IsCanceled)
                        return;
                    // Reset for each deployment so that addresses do not carry over from one
                    // deployment to the next.
                    ipAddress = "";
                    status = deployment.Status.ToString();
                    deploymentName = deployment.Label;
                    // Appends the slot in parentheses. For example, label "web" in the Production
                    // slot becomes "web(Production)".
                    deploymentName = deploymentName + "(" + deployment.DeploymentSlot.ToString() + ")";
                    siteurl = deployment.Uri.AbsoluteUri;
                    foreach (VirtualIPAddress ip in deployment.VirtualIPAddresses)
                    {
                        // Leaves a trailing comma. For example, two addresses A and B produce
                        // "A,B,".
                        ipAddress = ipAddress + ip.Address + ",";
                    }
                    dt.Rows.Add(dctKeyvalue.Value, dctKeyvalue.Key, strServiceName.Item3, deploymentName, strServiceName.Item1, strServiceName.Item2, status, ipAddress, siteurl, strServiceName.Item4, strServiceName.Item5);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetSummaryDetails", ex.Message);
            }
        }
        #endregion

        #region Role Instances
        // Role instances - To get the role instances details
        private async Task GetRoleInstanceDetails(HostedServiceGetDetailedResponse objDetailedResponse, Tuple<string, string, string, string, DateTime> strServiceName, KeyValuePair<string, string> dctKeyvalue)
        {
            // Adds one 10-value Role Instances row for each instance in each deployment, so a
            // service with two deployments of three instances gives six rows.
            string status, strRoleName, strInstanceName, strInstanceSize;
            string strIpAddress = "";
            string strUpdateDomain, strDomain;
            try
            {
                foreach (var deployment in objDetailedResponse.Deployments)
                {
                    foreach (var roleinstance in deployment.RoleInstances)
                    {
                        if (DisplayStatus.IsCanceled)
                            return;
                        strInstanceName = roleinstance.InstanceName;
                        strRoleName = roleinstance.RoleName;
                        strInstanceSize = roleinstance.InstanceSize;
                        status = roleinstance.InstanceStatus;
                        strIpAddress = roleinstance.IPAddress;
                        //To get virtual machine role size details from the REST API method
                        var Vmsize = await CommonCollection.GetVMRoleSizeDetails(strInstanceSize, dctKeyvalue.Key, strServiceName.Item2, clientId, redirectClientUri, strTenantName);                        
                        if (Vmsize != null)
                        {
                            // When a size is found, the core count is appended. For example, size
                            // "Small" with 1 core becomes "Small(1)". When the lookup returns
                            // null, the plain size name is kept.
                            strInstanceSize = strInstanceSize + "(" + Vmsize.NumberOfCores + ")";
                        }

                        // Upgrade and fault domains are stored as strings to fit the all-string
                        // columns.
                        strUpdateDomain = roleinstance.InstanceUpgradeDomain.ToString();
                        strDomain = roleinstance.InstanceFaultDomain.ToString();
                        dt.Rows.Add(dctKeyvalue.Value, strServiceName.Item1, deployment.Label, strRoleName, strInstanceName, strInstanceSize, status, strIpAddress, strUpdateDomain, strDomain);
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetRoleInstanceDetails", ex.Message);
            }
        }
        #endregion

        #region Certificates
        //Certificates - to get the management certificates
        private async Task GetCloudServiceCertificates()
        {
            // Follows the same subscription-by-subscription flow as the summary collector, but
            // with certificate rows, no progress messages before the loop, and connection closing
            // inside finally.
            bool bolconn = false;
            SQLiteConnection cnn = null;
            SqlConnection scnn = null;
            Dictionary<string, string> dctKeyvalue = null;
            string accessToken = "";
            int intSessioNumber = 0;

            try
            {
                Generatedon = DateTime.Now;
                // Same session rule as the summary collector: the stored maximum plus one.
                intSessioNumber = GetMaxSessionIndex(DatabaseName, "SELECT MAX([Session Index]) FROM " + TableName);
                intSessioNumber = intSessioNumber + 1;
                SessionIndex = intSessioNumber;

                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    bolconn = Common.OpenSQLiteConnection(DatabaseName, "GetCloudServiceCertificates", out cnn);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    bolconn = Common.OpenSQLConnection(DatabaseName, out scnn, "GetCloudServiceCertificates");
                }

                if (bolconn)
                {
                    AddColumns(TabName);
                    string accesstoken = await GetAccessToken(clientId, redirectClientUri, strTenantName, false); //To get access token for the respective tenant account
                    accessToken = accesstoken;
                    dctKeyvalue = await GetSubscriptions(accessToken); //To get active subscriptions under the respective tenant accounts
                    foreach (var subscriptionId in dctKeyvalue)
                    {
                        dt.Rows.Clear();
                        try
                        {
                            List<Tuple<string, string, string, string, DateTime>> lstresgrpname = await GetHostedServices(subscriptionId.Key, accessToken);
                            foreach (Tuple<string, string, string, string, DateTime> strServiceName in lstresgrpname)
                            {
                                // Each call adds rows to the shared table for one service. All of
                                // them are inserted together after every service in the
                                // subscription has been processed.
                                GetManagementCertificates(subscriptionId, accessToken, strServiceName.Item1);
                            }
                            foreach (DataRow dr in dt.Rows)
                            {
                                List<object> rowValues = new List<object>();
                                foreach (var i in dr.ItemArray)
                                {
                                    string strvalue1 = "";
                                    if (i is DBNull)
                                    {
                                        strvalue1 = "";
                                    }
                                    else
                                    {
                                        strvalue1 = i.ToString();
                                    }
                                    rowValues.Add(strvalue1);
                                }
                                // The appended session number and timestamp line up with the two
                                // extra column names joined to Fields below.
                                rowValues.Add(intSessioNumber);
                                rowValues.Add(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));

                                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                                {
                                    InsertRowValues(cnn, Fields + ",[Session Index],[Status Recorded as on]", rowValues, "GetCloudServicesDetails");
                                }
                                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                                {
                                    InsertRowValues(scnn, Fields + ",[Session Index],[Status Recorded as on]", rowValues, "GetCloudServicesDetails");
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            LogService.WriteToLog(MODULE_NAME, "GetCloudServicesDetails", ex.Message);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetCloudServicesDetails", ex.Message);
            }
            finally
            {
                // Closes the connection whether collection succeeds or fails.
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    Common.CloseSQLiteConnection(cnn);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    Common.CloseSQLConnection(scnn);
                }
            }
        }
        #endregion

        #region Cloud Services Configuration 
        // Cloud Service Configuration: To collect the certificates of the cloud services without session history
        private async Task GetCloudServiceConfiguration()
        {
            // Writes certificate rows like GetCloudServiceCertificates, but appends no session
            // number or timestamp, so Fields here must list only the DataTable's own columns.
            bool bolconn = false;
            SqlConnection scnn = null;
            OleDbConnection dbcnn = null;
            Dictionary<string, string> dctKeyvalue = null;
            string accessToken = "";

            try
            {
                await DisplayStatus.AppendProgressStatus("", "Checking the database connection");
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    bolconn = Common.OpenMDBConnection(DatabaseName, "GetCloudServiceConfiguration", out dbcnn);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    bolconn = Common.OpenSQLConnection(DatabaseName, out scnn, "GetCloudServiceConfiguration");
                }

                if (bolconn)
                {
                    await DisplayStatus.AppendProgressStatus("", "Enumerating Subscription Details...");
                    AddColumns(TabName);
                    string accesstoken = await GetAccessToken(clientId, redirectClientUri, strTenantName, false); //To get access token for the respective tenant account
                    accessToken = accesstoken;
                    dctKeyvalue = await GetSubscriptions(accessToken); //To get active subscriptions under the respective tenant accounts
                    foreach (var subscriptionId in dctKeyvalue)
                    {
                        // Cleared for each subscription so rows already inserted are not written
                        // again.
                        dt.Rows.Clear();
                        try
                        {
                            await DisplayStatus.AppendProgressStatus("", "Collecting cloud services for the " + subscriptionId.Value + "" + " Subscription");
                            List<Tuple<string, string, string, string, DateTime>> lstresgrpname = await GetHostedServices(subscriptionId.Key, accessToken);
                            foreach (Tuple<string, string, string, string, DateTime> strServiceName in lstresgrpname)
                            {
                                GetManagementCertificates(subscriptionId, accessToken, strServiceName.Item1);
                            }
                            foreach (DataRow dr in dt.Rows)
                            {
                                List<object> rowValues = new List<object>();
                                foreach (var i in dr.ItemArray)
                                {
                                    string strvalue1 = "";
                                    if (i is DBNull)
                                    {
                                        strvalue1 = "";
                                    }
                                    else
                                    {
                                        strvalue1 = i.ToString();
                                    }
                                    rowValues.Add(strvalue1);
                                }
                                // Only the raw cell strings are bound here, so the number of
                                // columns in Fields must equal the DataTable column count.
                                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                                {
                                    InsertRowValues(dbcnn, Fields, rowValues, "GetCloudServiceConfiguration");
                                }
                                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                                {
                                    InsertRowValues(scnn, Fields, rowValues, "GetCloudServiceConfiguration");
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            LogService.WriteToLog(MODULE_NAME, "GetCloudServiceConfiguration", ex.Message);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetCloudServiceConfiguration", ex.Message);
            }
         }

        // Inserts one row into the current table with the values passed as command parameters
        private void InsertRowValues(IDbConnection conn, string columns, List<object> values, string functionName)
        {
            // Table and column names are joined into the SQL text, while each value is sent as a
            // parameter. Errors are logged under functionName and not rethrown.
            try
            {
                using (IDbCommand cmd = conn.CreateCommand())
                {
                    string[] placeholders = new string[values.Count];
                    for (int n = 0; n < values.Count; n++)
                    {
                        IDbDataParameter param = cmd.CreateParameter();
                        param.ParameterName = "@p" + n;
                        param.Value = values[n];
                        cmd.Parameters.Add(param);
                        // OLE DB uses positional "?" markers and the other providers use named
                        // ones. For three values, this produces "Values (?,?,?)" or "Values
                        // (@p0,@p1,@p2)". Both forms bind in list order.
                        placeholders[n] = conn is OleDbConnection ? "?" : param.ParameterName;
                    }
                    cmd.CommandText = "Insert Into " + TableName + "(" + columns + ") Values (" + string.Join(",", placeholders) + ")";
                    cmd.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, functionName, ex.Message);
            }
        }
        #endregion
    }
    #endregion
}
