/*
 * Collects Azure SQL inventory for one selected report (SQL servers, SQL databases, deleted
 * databases, access control lists or firewall rules) and writes it as rows into a database table.
 * Collect creates a fresh dtTemp and awaits GetSQLDetails. GetSQLDetails opens the database
 * object, shapes dtTemp's columns with AddColumns, computes a new session index and timestamp,
 * gets an access token and walks every subscription. For each server in a subscription, a
 * report-specific helper appends rows to dtTemp, which are copied into dtMain. Each dtMain row
 * then becomes one INSERT carrying the session index and timestamp. Fields, TableName,
 * DatabaseName, ReportName and the credential fields must be set before Collect runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Microsoft.Azure;
using Microsoft.WindowsAzure.Management.Models;
using Microsoft.WindowsAzure.Management;
using Microsoft.WindowsAzure.Management.Compute;
using Microsoft.WindowsAzure.Management.Compute.Models;
using Microsoft.Azure.Management.Resources;
using Microsoft.Azure.Management.Resources.Models;
using System.Data;
using Microsoft.WindowsAzure.Management.Storage;
using Microsoft.WindowsAzure.Management.Sql;
using Azure_Management_Suite_Common;
using Microsoft.Azure.Management.Authorization.Models;
using Pelvera.Enterprise.Services.Logging;
using System.Net;
using System.IO;
using Azure_Management_Suite_Collection;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Threading;
using System.Data.SqlClient;
using Microsoft.Azure.Management.Authorization;
using Microsoft.Rest;
using System.Data.SQLite;
using Azure_Management_Suite_Collection.SQLDatabaseClasses;

namespace Azure_Management_Suite_Collection
{
    public class SQLCollection : CommonClass
    {
        public SQLCollection()
        {

        }
        /// <summary>
        /// Passed as the module tag to every LogService.WriteToLog call in this class.
        /// </summary>
        public const string MODULE_NAME = "Cloud Services - SQLCollection";
        /// <summary>
        /// clientId, redirectClientUri and strTenantName are passed to GetAccessToken and to
        /// GetobjectNameFromId, so they must be set before Collect.
        /// </summary>
        public string clientId;
        public Uri redirectClientUri;
        public string WebAppURL;
        public string strBaseAddress;
        public string strTenantName;
        public string clientSecret;
        /// <summary>
        /// Passed to GetObjectofDatabase and GetMaxSessionIndex to select the database that
        /// receives the rows.
        /// </summary>
        public string DatabaseName;
        /// <summary>
        /// Comma-separated column list placed as-is into each INSERT, followed by [Session Index]
        /// and [Status Recorded as on]. Values are emitted in dtTemp column order, so this list
        /// must name the columns in exactly the order AddColumns creates them.
        /// </summary>
        public string Fields;
        /// <summary>
        /// Concatenated directly into both the MAX([Session Index]) query and every INSERT
        /// statement.
        /// </summary>
        public string TableName;
        /// <summary>
        /// Compared by exact string in AddColumns and GetSQLDetails; any value other than the five
        /// handled names gives no columns, no collector and so no inserted rows.
        /// </summary>
        public string ReportName { get; set; }
        public string TabName { get; set; }
        /// <summary>
        /// Holds the rows to insert for the current subscription. It is cleared before each merge
        /// so that it mirrors dtTemp instead of piling up copies. The first Merge also brings in
        /// dtTemp's columns, because dtMain starts with none.
        /// </summary>
        DataTable dtMain = new DataTable();
        /// <summary>
        /// Receives rows from the per-server helpers. It stays null until Collect assigns it, so
        /// GetSQLDetails must not be called on its own first.
        /// </summary>
        DataTable dtTemp;
        /// <summary>
        /// One timestamp taken per run and stamped on every row inserted in that run.
        /// </summary>
        public DateTime Generatedon;
        /// <summary>
        /// One more than the highest [Session Index] already in TableName, so every row of a run
        /// shares a new index.
        /// </summary>
        public int SessionIndex;

        /// <summary>
        /// Adds the column set for the named report to dtTemp. The order of the Add calls fixes the
        /// position of each value in row.ItemArray, which the INSERT relies on. Some helpers also
        /// fill rows by position (GetQuotaDetails fills the first eight columns, GetVMstatus fills
        /// indexes 0 to 5). Any exception, such as a duplicate column name if this runs twice on
        /// the same table, is logged and the method returns.
        /// </summary>
        public void AddColumns(string strReportName)
        {
            try
            {
                if (strReportName == "SQL Servers")
                {
                    // The first eight columns here line up with the positional values passed to
                    // Rows.Add in GetQuotaDetails and GetActiveDirectoryAdmin.
                    dtTemp.Columns.Add("SQL Server Name", typeof(string));
                    dtTemp.Columns.Add("SQL Server Full name", typeof(string));
                    dtTemp.Columns.Add("Location", typeof(string));
                    dtTemp.Columns.Add("Subscription Name", typeof(string));
                    dtTemp.Columns.Add("Subscription Id", typeof(string));
                    dtTemp.Columns.Add("Resource Group Name", typeof(string));
                    dtTemp.Columns.Add("Resource ID", typeof(string));
                    dtTemp.Columns.Add("Server admin account", typeof(string));
                    dtTemp.Columns.Add("Quota Name", typeof(string));
                    dtTemp.Columns.Add("Quota Value", typeof(string));
                    dtTemp.Columns.Add("Active Directory admin name", typeof(string));
                    dtTemp.Columns.Add("Active Directory admin ID", typeof(string));
                }
                else if (strReportName == "SQL Databases")
                {
                    dtTemp.Columns.Add("SQL Database Name", typeof(string));
                    dtTemp.Columns.Add("State", typeof(string));
                    dtTemp.Columns.Add("Subscription Name", typeof(string));
                    dtTemp.Columns.Add("Subscription Id", typeof(string));
                    dtTemp.Columns.Add("Resource Group Name", typeof(string));
                    dtTemp.Columns.Add("Resource Group ID", typeof(string));
                    dtTemp.Columns.Add("Collation Name", typeof(string));
                    dtTemp.Columns.Add("Creation Date", typeof(string));
                    dtTemp.Columns.Add("Edition", typeof(string));
                    dtTemp.Columns.Add("Database size", typeof(string));
                    dtTemp.Columns.Add("Pricing tier", typeof(string));
                }
                else if (strReportName == "Deleted Databases")
                {
                    dtTemp.Columns.Add("Server Name", typeof(string));
                    dtTemp.Columns.Add("Database Name", typeof(string));
                    dtTemp.Columns.Add("State", typeof(string));
                    dtTemp.Columns.Add("Subscription Name", typeof(string));
                    dtTemp.Columns.Add("Subscription Id", typeof(string));
                    // DateTime-typed columns: the insert loop formats these values as yyyy-MM-dd
                    // HH:mm:ss, not with culture-dependent ToString.
                    dtTemp.Columns.Add("Creation date", typeof(DateTime));
                    dtTemp.Columns.Add("Deletion date", typeof(DateTime));
                    dtTemp.Columns.Add("Edition", typeof(string));
                    dtTemp.Columns.Add("Database size", typeof(string));
                    dtTemp.Columns.Add("Recovery period start date", typeof(DateTime));
                }
                else if (strReportName == "Access Control Lists")
                {
                    // These six columns are filled by index 0 to 5 in GetVMstatus, so their order
                    // must not change.
                    dtTemp.Columns.Add("Server Name", typeof(string));
                    dtTemp.Columns.Add("Account Name", typeof(string));
                    dtTemp.Columns.Add("Account Type", typeof(string));
                    dtTemp.Columns.Add("Role Assignment Name", typeof(string));
                    dtTemp.Columns.Add("Created by", typeof(string));
                    dtTemp.Columns.Add("Created on", typeof(string));
                }
                else if (strReportName == "List of Firewall rules")
                {
                    dtTemp.Columns.Add("Rule Name", typeof(string));
                    dtTemp.Columns.Add("Start IP Address", typeof(string));
                    dtTemp.Columns.Add("End IP Address", typeof(string));
                    dtTemp.Columns.Add("State", typeof(string));
                    dtTemp.Columns.Add("Server Name", typeof(string));
                    dtTemp.Columns.Add("Resource Group", typeof(string));
                    dtTemp.Columns.Add("Subscription Name", typeof(string));
                    dtTemp.Columns.Add("Subscription Id", typeof(string));
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "AddColumns", ex.Message);
            }
        }
        /// <summary>
        /// A new DataTable is created each run so that columns from an earlier call do not collide
        /// with the ones AddColumns adds.
        /// </summary>
        public async Task Collect()
        {
            dtTemp = new DataTable();
            await GetSQLDetails();
        }
        /// <summary>
        /// Reads the current maximum session index from TableName and adds one; for example, a
        /// maximum of 4 gives SessionIndex 5.
        /// </summary>
        private void GetSessionIndex()
        {
            int index = 0;
            index = GetMaxSessionIndex(DatabaseName, "SELECT MAX([Session Index]) FROM " + TableName);
            index++;
            SessionIndex = index;
        }
        /// <summary>
        /// Main driver. It prepares the schema, session index and token, loops over subscriptions
        /// and servers, dispatches on ReportName, and then inserts the collected rows once per
        /// subscription. Exceptions anywhere stop the whole run: they are logged, and the database
        /// object is closed in finally.
        /// </summary>
        public async Task GetSQLDetails()
        {
            // dynamic because it comes from GetObjectofDatabase; the same object is passed to
            // ExecuteQuery and closed in finally.
            dynamic databaseObject = null;
            StringBuilder InsertQuery = new StringBuilder();
            string Values = "";
            ResourceManagementClient objResourceMangClient = null;
            Microsoft.Azure.Management.Resources.Models.ResourceListResult lstResourcesName = null;
            SqlManagementClient objSQLManagementClient = null;
            string AccessToken = "";
            SQLDetails objSQLDetails = new SQLDetails();
            try
            {
                LogService.WriteToLog(MODULE_NAME, "GetSQLDetails", "Selected Report: " + ReportName);
                await DisplayStatus.AppendProgressStatus("", "Checking the database connection");
                databaseObject = GetObjectofDatabase(DatabaseName, "GetSQLDetails");
                // Columns must exist before any helper adds rows, since several helpers set values
                // by column name or position.
                AddColumns(ReportName);
                Generatedon = DateTime.Now;
                GetSessionIndex();
                // Shared tail for every VALUES list. With SessionIndex 5 it is ",5," followed by
                // the timestamp after it has passed through ReplaceQuoteSqlite.
                Values = "," + SessionIndex + "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));
                string accessToken = await GetAccessToken(clientId, redirectClientUri, strTenantName, false);
                AccessToken = accessToken;
                await DisplayStatus.AppendProgressStatus("", "Enumerating Subscription Details...");
                // Each entry's Key is the subscription ID and its Value is the display name, as
                // used for the credentials and the row fields below.
                var subscriptionIds = await GetSubscriptions(AccessToken);
                foreach (var eachSubscription in subscriptionIds)
                {
                    // A new credential and new clients are built per subscription because the
                    // credential is bound to that subscription ID.
                    var cloudCredential = new TokenCloudCredentials(eachSubscription.Key, AccessToken);
                    objResourceMangClient = new ResourceManagementClient(cloudCredential);
                    objSQLManagementClient = new SqlManagementClient(cloudCredential);
                    await DisplayStatus.AppendProgressStatus("", "Collecting SQL Servers from the '" + eachSubscription.Value + "' subscription");
                    Microsoft.WindowsAzure.Management.Sql.Models.ServerListResponse SQLServerListResponse = await objSQLManagementClient.Servers.ListAsync();
                    // Lists all resources in the subscription (null filter) so that each SQL
                    // server can be matched to its resource ID by name.
                    lstResourcesName = await objResourceMangClient.Resources.ListAsync(null);
                    // Cleared at the start of each subscription so that rows already inserted for
                    // the previous subscription are not inserted again.
                    dtTemp.Rows.Clear();
                    dtMain.Rows.Clear();
                    foreach (var server in SQLServerListResponse)
                    {
                        // Cancellation returns at once. Rows from earlier subscriptions are
                        // already inserted, the current subscription's rows are dropped, and
                        // finally still closes the database object.
                        if (DisplayStatus.IsCanceled == true)
                        {
                            return;
                        }
                        else
                        {
                            objSQLDetails = new SQLDetails();
                            // Matches on name only; if several resources share the server's name,
                            // the first ID wins, and if none match, resourceid is null.
                            var res = from r in lstResourcesName.Resources.AsEnumerable()
                                      where r.Name == server.Name
                                      select r.Id;
                            string resourceid = res.FirstOrDefault();
                            // The resource group name is taken from the resource ID; the REST URIs
                            // built later depend on it.
                            string resourceGroupName = GetDetailsFromID("resourceGroups", resourceid);
                            objSQLDetails.subscriptionId = eachSubscription.Key;
                            objSQLDetails.subscriptionName = eachSubscription.Value;
                            objSQLDetails.ResourceId = resourceid;
                            objSQLDetails.ResourceGroupName = resourceGroupName;
                            objSQLDetails.SQLServerName = server.Name;
                            objSQLDetails.SQLServerLocation = server.Location;

                            #region SQL
                            if (ReportName == "SQL Servers")
                            {
                                // dtTemp keeps the rows of every earlier server in this
                                // subscription, so dtMain is cleared and refilled rather than
                                // merged onto, which avoids duplicate rows.
                                dtMain.Rows.Clear();
                                GetSQLServerDetails(objResourceMangClient, objSQLManagementClient, objSQLDetails, server, AccessToken);
                                dtMain.Merge(dtTemp);
                            }
                            #endregion SQL
                            #region Databases
                            else if (ReportName == "SQL Databases")
                            {
                                dtMain.Rows.Clear();
                                await GetSQLDatabaseDetails(objResourceMangClient, objSQLManagementClient, objSQLDetails, server, AccessToken);
                                dtMain.Merge(dtTemp);
                            }
                            #endregion Databases
                            #region DeletedDatabases
                            else if (ReportName == "Deleted Databases")
                            {
                                // dtTemp is cleared here as well, and the helper itself walks
                                // every server in the subscription. After the loop, dtMain
                                // therefore holds the rows from the final call only.
                                dtMain.Rows.Clear();
                                dtTemp.Rows.Clear();
                                await GetDeletedDatabaseDetails(AccessToken, eachSubscription);
                                dtMain.Merge(dtTemp);
                            }
                            #endregion DeletedDatabases
                            #region AccessControlList
                            else if (ReportName == "Access Control Lists")
                            {
                                dtMain.Rows.Clear();
                                // Role definitions are reloaded before each server, because
                                // GetVMstatus maps role definition IDs to names through
                                // lstroleDefinitions.
                                await GetRoleDefinitions(eachSubscription.Key, AccessToken);
                                await GetAccessControlListforSQL(objResourceMangClient, objSQLManagementClient, objSQLDetails, server, AccessToken);
                                dtMain.Merge(dtTemp);
                            }
                            #endregion AccessControlList
                            #region FirewallRules
                            else if (ReportName == "List of Firewall rules")
                            {
                                dtMain.Rows.Clear();
                                await GetFirewallRulesFromServer(objSQLManagementClient, server, objSQLDetails);
                                dtMain.Merge(dtTemp);
                            }
                            #endregion
                        }
                    }
                    // One INSERT per row. For a row with values a and b, strValues becomes the
                    // ReplaceQuoteSqlite form of each value joined by commas, and then Values and
                    // ")" are appended.
                    foreach (DataRow row in dtMain.Rows)
                    {
                        InsertQuery.Clear();
                        InsertQuery.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");
                        string strValues = "";
                        foreach (object item in row.ItemArray)
                        {
                            string FieldValue = "";
                            // DBNull, for example columns a helper left unset, is written as an
                            // empty string rather than skipped, so the value count still matches
                            // Fields.
                            if (item is DBNull)
                            {
                                FieldValue = "";
                            }
                            else
                            {
                                // DateTime values are formatted explicitly; everything else uses
                                // ToString, so numbers such as the deleted-database size are
                                // written as text.
                                FieldValue = item is DateTime ? ((DateTime)item).ToString("yyyy-MM-dd HH:mm:ss") : item.ToString();
                            }
                            strValues = strValues + ReplaceQuoteSqlite(FieldValue) + ",";
                        };
                        // Removes the comma left after the last value before the session index and
                        // timestamp are appended.
                        strValues = strValues.TrimEnd(',');
                        InsertQuery.Append(strValues + Values + ")");
                        ExecuteQuery(InsertQuery.ToString(), databaseObject, "GetSQLDetails");
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetSQLDetails", ex.Message);
            }
            finally
            {
                // Runs even after cancellation or an exception, so the database object is closed
                // on every path out of the try.
                databaseObject.Close();
            }
        }
        /// <summary>
        /// Builds the SQL Servers report rows for one server. counter is passed by ref:
        /// GetQuotaDetails counts the rows it adds, and GetActiveDirectoryAdmin uses that count to
        /// find and extend the same block of rows. The call order matters because of this.
        /// </summary>
        private void GetSQLServerDetails(ResourceManagementClient objResourceMangClient, SqlManagementClient objSQLManagementClient, SQLDetails objSQLDetails, Microsoft.WindowsAzure.Management.Sql.Models.Server ServerDetails, string token)
        {
            int counter = 0;
            try
            {
                DisplayStatus.AppendProgressStatusnonAsync("", "Collecting details for the '" + objSQLDetails.SQLServerName + "' SQL server");
                GetQuotaDetails(objSQLManagementClient, objSQLDetails, ServerDetails, ref counter);
                GetActiveDirectoryAdmin(objResourceMangClient, objSQLManagementClient, objSQLDetails, ServerDetails, token, ref counter);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetSQLServerDetails", ex.Message);
            }
        }
        /// <summary>
        /// Adds one row per quota. The first eight columns are passed by position, and the quota
        /// name and value are then set by name on the row just added. Columns left out of Rows.Add,
        /// such as the admin columns, stay DBNull until GetActiveDirectoryAdmin fills them.
        /// outerCount ends up as the number of rows this server contributed.
        /// </summary>
        private void GetQuotaDetails(SqlManagementClient odjSQLManagementClient, SQLDetails objSQLDetails, Microsoft.WindowsAzure.Management.Sql.Models.Server ServerDetails, ref int outerCount)
        {
            string Name = "";
            string Value = "";
            try
            {
                ///Quota List
                var quotaListResponse = Microsoft.WindowsAzure.Management.Sql.QuotaOperationsExtensions.List(odjSQLManagementClient.Quotas, ServerDetails.Name);
                foreach (var Quota in quotaListResponse)
                {
                    Name = Quota.Name;
                    Value = Quota.Value;
                    dtTemp.Rows.Add(objSQLDetails.SQLServerName, ServerDetails.FullyQualifiedDomainName, objSQLDetails.SQLServerLocation,
                     objSQLDetails.subscriptionName, objSQLDetails.subscriptionId, objSQLDetails.ResourceGroupName,
                    objSQLDetails.ResourceId, ServerDetails.AdministratorUserName);
                    dtTemp.Rows[dtTemp.Rows.Count - 1]["Quota Name"] = Name;
                    dtTemp.Rows[dtTemp.Rows.Count - 1]["Quota Value"] = Value;
                    outerCount = outerCount + 1;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetQuotaDetails", ex.Message);
            }
        }
        /// <summary>
        /// Spreads the server's Active Directory admins over the rows just added for it, one admin
        /// per row. firstRow is the index of the server's first quota row. Example: Count 12 and
        /// outerCount 2 give firstRow 10. Admin 0 goes into row 10 and admin 1 into row 11. For
        /// admin 2, innerCounter equals outerCount, so a new row 12 is added with the base columns,
        /// outerCount becomes 3, and the admin is written there. With no quotas, firstRow equals
        /// Count and every admin gets a new row.
        /// </summary>
        private void GetActiveDirectoryAdmin(ResourceManagementClient objResourceMangClient, SqlManagementClient odjSQLManagementClient, SQLDetails objSQLDetails, Microsoft.WindowsAzure.Management.Sql.Models.Server ServerDetails, string token, ref int outerCount)
        {
            string strURI = "";
            string strResult = "";
            int innerCounter = 0;
            int firstRow = dtTemp.Rows.Count - outerCount;
            string strLogin = "";
            string strSid = "";
            try
            {
                ///Active Directory administrator
                strURI = BuildURIforRestAPI(objResourceMangClient, objSQLDetails, "Microsoft.Sql", "servers/administrators");
                strResult = doGET(strURI, token);
                SQLDetailsClass mainResult = JsonConvert.DeserializeObject<SQLDetailsClass>(strResult);
                foreach (SQloginDetails loginDetails in mainResult.value)
                {
                    strLogin = loginDetails.properties.login;
                    strSid = loginDetails.properties.sid;
                    if (innerCounter == outerCount)
                    {
                        dtTemp.Rows.Add(objSQLDetails.SQLServerName, ServerDetails.FullyQualifiedDomainName, objSQLDetails.SQLServerLocation,
                                              objSQLDetails.subscriptionName, objSQLDetails.subscriptionId,
                                              objSQLDetails.ResourceGroupName,
                                              objSQLDetails.ResourceId, ServerDetails.AdministratorUserName);
                        outerCount = outerCount + 1;
                        dtTemp.Rows[firstRow + innerCounter]["Active Directory admin name"] = strLogin;
                        dtTemp.Rows[firstRow + innerCounter]["Active Directory admin ID"] = strSid;
                        innerCounter = innerCounter + 1;

                    }
                    else
                    {
                        dtTemp.Rows[firstRow + innerCounter]["Active Directory admin name"] = strLogin;
                        dtTemp.Rows[firstRow + innerCounter]["Active Directory admin ID"] = strSid;
                        innerCounter = innerCounter + 1;
                    }


                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetActiveDirectoryAdmin", ex.Message);
            }
        }
        /// <summary>
        /// Adds one row per database on the server, skipping master. counter starts at the current
        /// row count because dtTemp keeps rows from earlier servers in the subscription, and each
        /// new row is filled by that index. Errors are logged under the GetSQLServerDetails label.
        /// </summary>
        public async Task GetSQLDatabaseDetails(Microsoft.Azure.Management.Resources.ResourceManagementClient objResourceMangClient, SqlManagementClient objSQLManagementClient, SQLDetails objSQLDetails, Microsoft.WindowsAzure.Management.Sql.Models.Server objServer, string token)
        {
            int counter = dtTemp.Rows.Count;
            string strDBName = "";
            string strDBState = "";
            string strDBColName = "";
            DateTime strCreationDate = new DateTime();
            string strEdition = "";
            string strMaximumDatabaseSize = "";
            string strURI = "";
            string strResult = "";
            try
            {
                await DisplayStatus.AppendProgressStatus("", "Collecting database details for the '" + objSQLDetails.SQLServerName + "' SQL server");
                ///Database List
                var DatabaselistResponse = await objSQLManagementClient.Databases.ListAsync(objSQLDetails.SQLServerName, CancellationToken.None);
                foreach (Microsoft.WindowsAzure.Management.Sql.Models.Database db in DatabaselistResponse)
                {
                    if (db.Name != "master")
                    {
                        strDBName = db.Name;
                        strDBState = db.State;
                        strDBColName = db.CollationName;
                        // The creation date is formatted, parsed back with the current culture,
                        // and formatted again when stored, so the stored text uses the yyyy-MM-dd
                        // HH:mm:ss pattern.
                        string strDBcreationdate = db.CreationDate.ToString("yyyy-MM-dd HH:mm:ss");
                        DateTime DBcreationdate = Convert.ToDateTime(strDBcreationdate, CultureInfo.CurrentCulture.DateTimeFormat);
                        strCreationDate = DBcreationdate;
                        strEdition = db.Edition;
                        // Size is stored as text with a suffix; for example, 250 becomes "250 GB".
                        strMaximumDatabaseSize = db.MaximumDatabaseSizeInGB + " GB";
                        // The same server-level databases list is requested for each database, and
                        // the pricing tier is then picked out by name.
                        strURI = BuildURIforRestAPI(objResourceMangClient, objSQLDetails, "Microsoft.Sql", "servers/databases");
                        strResult = doGET(strURI, token);

                        SQLDBClass mainResult = JsonConvert.DeserializeObject<SQLDBClass>(strResult);
                        dtTemp.Rows.Add();
                        dtTemp.Rows[counter]["SQL Database Name"] = strDBName;
                        dtTemp.Rows[counter]["State"] = strDBState;
                        dtTemp.Rows[counter]["Subscription Name"] = objSQLDetails.subscriptionName;
                        dtTemp.Rows[counter]["Subscription Id"] = objSQLDetails.subscriptionId;
                        dtTemp.Rows[counter]["Resource Group Name"] = objSQLDetails.ResourceGroupName;
                        dtTemp.Rows[counter]["Resource Group ID"] = objSQLDetails.ResourceId;
                        dtTemp.Rows[counter]["Collation Name"] = strDBColName;
                        dtTemp.Rows[counter]["Creation Date"] = strCreationDate.ToString("yyyy-MM-dd HH:mm:ss");
                        dtTemp.Rows[counter]["Edition"] = strEdition;
                        dtTemp.Rows[counter]["Database size"] = strMaximumDatabaseSize;
                        // Sets the pricing tier from the REST entry whose name matches. If more
                        // than one matches, the last one wins; if none matches, the column stays
                        // DBNull.
                        foreach (SQLDatabaseDetails dbDetail in mainResult.value)
                        {
                            if (dbDetail.name == strDBName)
                            {
                                dtTemp.Rows[counter]["Pricing tier"] = dbDetail.properties.requestedServiceObjectiveName;
                            }
                        }
                        counter++;
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetSQLServerDetails", ex.Message);
            }
        }
        /// <summary>
        /// Lists restorable dropped databases for every server in the subscription, using its own
        /// SqlManagementClient built from the token and subscription ID. Rows are filled by index
        /// starting at the current row count. It takes no server argument, so each call covers the
        /// whole subscription.
        /// </summary>
        public async Task GetDeletedDatabaseDetails(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            int innerCounter = dtTemp.Rows.Count;
            string strServerName = "";
            string strDBName = "";
            string strState = "";
            DateTime CreationDate = new DateTime();
            DateTime DeletedDate = new DateTime();
            string Edition = "";
            long MaximumDatabaseSizeinGB = 0;
            DateTime? RecoveryPeriodStartDate = new DateTime?();
            SqlManagementClient sqlMgmntClient = null;
            try
            {
                sqlMgmntClient = null;
                var cancloudCredential = new TokenCloudCredentials(kvpSubscriptionId.Key, accessToken);
                sqlMgmntClient = new SqlManagementClient(cancloudCredential);
                Microsoft.WindowsAzure.Management.Sql.Models.ServerListResponse serverListResponse = Microsoft.WindowsAzure.Management.Sql.ServerOperationsExtensions.List(sqlMgmntClient.Servers);
                foreach (var server in serverListResponse)
                {
                    await DisplayStatus.AppendProgressStatus("", "Collecting recovered database details for the '" + server.Name + "' SQL server");

                    var recoveredDatabaseResultList = await Microsoft.WindowsAzure.Management.Sql.RestorableDroppedDatabaseOperationsExtensions.ListAsync(sqlMgmntClient.RestorableDroppedDatabases, server.Name);
                    foreach (var database in recoveredDatabaseResultList)
                    {
                        strServerName = database.ServerName;
                        strDBName = database.Name;
                        strState = database.State;
                        CreationDate = database.CreationDate;
                        DeletedDate = database.DeletionDate;
                        Edition = database.Edition;
                        // Integer division by 1024^3 gives whole GiB, rounded down; for example,
                        // 5368709120 bytes gives 5, and anything under 1 GiB gives 0.
                        MaximumDatabaseSizeinGB = database.MaximumDatabaseSizeInBytes / (1024 * 1024 * 1024);
                        RecoveryPeriodStartDate = database.RecoveryPeriodStartDate;
                        dtTemp.Rows.Add();
                        dtTemp.Rows[innerCounter]["Server Name"] = strServerName;
                        dtTemp.Rows[innerCounter]["Database Name"] = strDBName;
                        dtTemp.Rows[innerCounter]["State"] = strState;
                        dtTemp.Rows[innerCounter]["Subscription Name"] = kvpSubscriptionId.Value;
                        dtTemp.Rows[innerCounter]["Subscription Id"] = kvpSubscriptionId.Key;
                        dtTemp.Rows[innerCounter]["Creation date"] = CreationDate;
                        dtTemp.Rows[innerCounter]["Deletion date"] = DeletedDate;
                        dtTemp.Rows[innerCounter]["Edition"] = Edition;
                        dtTemp.Rows[innerCounter]["Database size"] = MaximumDatabaseSizeinGB;
                        dtTemp.Rows[innerCounter]["Recovery period start date"] = RecoveryPeriodStartDate;
                        innerCounter = innerCounter + 1;
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetDeletedDatabaseDetails", ex.Message);
            }
        }
        /// <summary>
        /// Builds a roleAssignments URI. Because the type has no "/", it is scoped to the server's
        /// resource group, not to the server itself. GetVMstatus then writes each assignment as a
        /// row tagged with this server's name.
        /// </summary>
        private async Task GetAccessControlListforSQL(ResourceManagementClient objResourceMangClient, SqlManagementClient odjSQLManagementClient, SQLDetails objSQLDetails, Microsoft.WindowsAzure.Management.Sql.Models.Server ServerDetails, string token)
        {
            string strURI = "";
            try
            {
                await DisplayStatus.AppendProgressStatus("", "Collecting access control lists for the '" + objSQLDetails.SQLServerName + "' SQL server");
                strURI = BuildURIforRestAPI(objResourceMangClient, objSQLDetails, "Microsoft.Authorization", "roleAssignments");
                await GetVMstatus(strURI, token, objSQLDetails.SQLServerName);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetAccessControlListforSQL", ex.Message);
            }
        }
        /// <summary>
        /// Replaced by each GetRoleDefinitions call and read by GetVMstatus; it stays null if no
        /// role definitions have been loaded yet.
        /// </summary>
        private List<Microsoft.Azure.Management.Authorization.Models.RoleDefinition> lstroleDefinitions;
        /// <summary>
        /// Loads all role definitions at subscription scope, following NextPageLink until it is
        /// empty. A failure part-way is logged, and the list keeps the pages already read.
        /// </summary>
        private async Task GetRoleDefinitions(string subscriptionId, string accessToken)
        {
            try
            {
                lstroleDefinitions = new List<Microsoft.Azure.Management.Authorization.Models.RoleDefinition>();
                Microsoft.Rest.TokenCredentials objaccessToken = new Microsoft.Rest.TokenCredentials(accessToken);
                AuthorizationManagementClient objAuthorization = new AuthorizationManagementClient(objaccessToken);
                objAuthorization.SubscriptionId = subscriptionId;
                var roleDefinitionResultList = await objAuthorization.RoleDefinitions.ListWithHttpMessagesAsync("/subscriptions/" + subscriptionId);
                lstroleDefinitions.AddRange(roleDefinitionResultList.Body);
                while (!string.IsNullOrEmpty(roleDefinitionResultList.Body.NextPageLink))
                {
                    roleDefinitionResultList = await objAuthorization.RoleDefinitions.ListNextWithHttpMessagesAsync(roleDefinitionResultList.Body.NextPageLink);
                    lstroleDefinitions.AddRange(roleDefinitionResultList.Body);
                }

            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetRoleDefinitions", ex.Message);
            }
        }

        /// <summary>
        /// Calls the role assignment REST URI and adds one dtTemp row per entry in "value", filling
        /// columns 0 to 5 by position. Principal and creator IDs are resolved to names where
        /// GetobjectNameFromId returns a tuple; otherwise the raw ID is kept. Each entry has its
        /// own try, so one bad entry is logged and the rest continue. If the call returns null, the
        /// cast of "value" throws outside that try and the exception reaches the caller's catch.
        /// </summary>
        private async Task<string> GetVMstatus(string strRoleAssignmentURI, string accessToken, string serverName)
        {
            string accountName = "";
            JObject jsonResult = null;
            jsonResult = AzureRestApiCall(strRoleAssignmentURI, accessToken);
            JArray entries = (JArray)jsonResult["value"];
            foreach (JToken token in entries)
            {
                try
                {
                    var subToken = token["properties"];
                    DataRow newDataRow = dtTemp.NewRow();
                    Tuple<string, string> strADName = await GetobjectNameFromId(clientId, redirectClientUri, strTenantName, ((string)subToken["principalId"]));
                    newDataRow[0] = serverName;
                    // When the principal cannot be resolved, the raw principalId is kept and the
                    // account type is left empty.
                    if (strADName == null)
                    {
                        newDataRow[1] = ((string)subToken["principalId"]);
                        newDataRow[2] = "";
                    }
                    else
                    {
                        newDataRow[1] = strADName.Item1;
                        newDataRow[2] = strADName.Item2;
                    }

                    // The role definition ID is reduced to its definition name, which is matched
                    // against RoleDefinition.Name. An unmatched name leaves the role column
                    // DBNull.
                    var roleDefinition = GetDetailsFromID("roleDefinitions", ((string)subToken["roleDefinitionId"]));
                    var strData = lstroleDefinitions.FirstOrDefault(p => p.Name == roleDefinition);
                    if (strData != null)
                    {
                        newDataRow[3] = strData.Properties.RoleName;
                    }
                    Tuple<string, string> strCreatedbyName = await GetobjectNameFromId(clientId, redirectClientUri, strTenantName, ((string)subToken["createdBy"]));
                    if (strCreatedbyName == null)
                    {
                        newDataRow[4] = ((string)subToken["createdBy"]);
                    }
                    else
                    {
                        newDataRow[4] = strCreatedbyName.Item1;
                    }

                    // createdOn is copied as the raw JSON string, matching the string-typed
                    // "Created on" column.
                    roleDefinition = ((string)subToken["createdOn"]);
                    newDataRow[5] = roleDefinition;
                    dtTemp.Rows.Add(newDataRow);
                }
                catch (Exception ex)
                {
                    LogService.WriteToLog(MODULE_NAME, "GetVMstatus", ex.Message);
                }
            }
            return accountName;
        }
        /// <summary>
        /// Adds one row per firewall rule on the server and sets every column by name, so column
        /// order does not matter here.
        /// </summary>
        private async Task GetFirewallRulesFromServer(SqlManagementClient odjSQLManagementClient, Microsoft.WindowsAzure.Management.Sql.Models.Server ServerDetails, SQLDetails objSQLDetails)
        {
            try
            {
                Microsoft.WindowsAzure.Management.Sql.Models.FirewallRuleListResponse lstRules = await Microsoft.WindowsAzure.Management.Sql.FirewallRuleOperationsExtensions.ListAsync(odjSQLManagementClient.FirewallRules, ServerDetails.Name);
                foreach (Microsoft.WindowsAzure.Management.Sql.Models.FirewallRule rule in lstRules)
                {
                    DataRow newDataRow = dtTemp.NewRow();
                    newDataRow["Rule Name"] = rule.Name;
                    newDataRow["Start IP Address"] = rule.StartIPAddress;
                    newDataRow["End IP Address"] = rule.EndIPAddress;
                    newDataRow["State"] = rule.State;
                    newDataRow["Server Name"] = ServerDetails.Name;
                    newDataRow["Resource Group"] = objSQLDetails.ResourceGroupName;
                    newDataRow["Subscription Name"] = objSQLDetails.subscriptionName;
                    newDataRow["Subscription Id"] = objSQLDetails.subscriptionId;
                    dtTemp.Rows.Add(newDataRow);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetFirewallRulesFromServer", ex.Message);
            }
        }
        /// <summary>
        /// Sends an authenticated GET and parses the body as a JObject. If GetResponse fails, the
        /// error is logged, and reading from the null response then throws into the outer catch,
        /// which logs again. In that case null is returned.
        /// </summary>
        private JObject AzureRestApiCall(string uri, string accessToken)
        {
            string result = null;
            result = "";
            JObject jsonResponse = null;
            try
            {
                // The URI is passed through Endpoints.Resolve before the request is created.
                var url = AzureSdkStandIn.Endpoints.Resolve((string.Format(uri)));
                HttpWebRequest Request;
                Request = (HttpWebRequest)WebRequest.Create(url);
                Request.Headers.Add(HttpRequestHeader.Authorization, "Bearer " + accessToken);
                // Adds the x-ms-version header and an XML content type to the request.
                Request.Headers.Add("x-ms-version", "2013-08-01");
                Request.ContentType = "application/xml";
                Request.Method = "GET";
                HttpWebResponse Response = null;
                try
                {
                    Response = (HttpWebResponse)Request.GetResponse();
                }
                catch (Exception ex)
                {
                    LogService.WriteToLog(MODULE_NAME, "AzureRestApiCall-HttpWebResponse", ("Error from : " + url + ": " + ex.Message));
                }
                using (var sr = new StreamReader(Response.GetResponseStream()))
                {
                    result = sr.ReadToEnd();
                    jsonResponse = JObject.Parse(result);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "AzureRestApiCall", ("Error from : " + uri + ": " + ex.Message));
            }
            return jsonResponse;
        }
        /// <summary>
        /// Sends a GET with only the bearer token and returns the raw body. On a request failure it
        /// logs and returns null, which the callers hand straight to JsonConvert.
        /// </summary>
        private string doGET(string uri, string accessToken)
        {
            var url = AzureSdkStandIn.Endpoints.Resolve((string.Format(uri)));
            HttpWebRequest Request = (HttpWebRequest)WebRequest.Create(url);
            Request.Headers.Add(HttpRequestHeader.Authorization, "Bearer " + accessToken);
            HttpWebResponse Response = null;
            try
            {
                Response = (HttpWebResponse)Request.GetResponse();
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "doGET", ex.Message);
                return null;
            }
            string result = null;
            using (var sr = new StreamReader(Response.GetResponseStream()))
            {
                result = sr.ReadToEnd();
            }
            return result;
        }
        /// <summary>
        /// Builds a resource-group-scoped management REST URI and appends the first API version the
        /// provider lists for the exact resource type. Example: "servers/databases" for server X
        /// gives .../providers/Microsoft.Sql/servers/X/databases?api-version=V. A type without "/"
        /// is appended directly. If no resource type matches, indexing [0] throws, the error is
        /// logged, and the URI is returned ending in "?" with no api-version.
        /// </summary>
        private string BuildURIforRestAPI(ResourceManagementClient objResourceMangClient, SQLDetails objSQLDetails, string strProviderNamespace, string strResourceType)
        {
            Microsoft.Azure.Management.Resources.Models.ProviderGetResult providerResult = null;
            string strURI = "";
            string strApiVersion = "";
            string[] resourceTypeParts = null;
            try
            {
                strURI = "https://management.azure.com/subscriptions/" + objSQLDetails.subscriptionId + "/resourceGroups/" + objSQLDetails.ResourceGroupName + "/providers/";
                providerResult = objResourceMangClient.Providers.Get(strProviderNamespace);
                strURI = strURI + strProviderNamespace + "/";
                var matchingResourceTypes = providerResult.Provider.ResourceTypes.Where(t => t.Name == strResourceType).ToList();
                if (!strResourceType.Contains("/"))
                {
                    strURI = strURI + strResourceType + "?";
                }
                else
                {
                    // Only the first two segments are used, with the server name inserted between
                    // them; any further segments are dropped.
                    resourceTypeParts = strResourceType.Split('/');
                    strURI = strURI + resourceTypeParts[0] + "/" + objSQLDetails.SQLServerName + "/" + resourceTypeParts[1] + "?";
                }
                strApiVersion = matchingResourceTypes[0].ApiVersions[0];
                strURI = strURI + "api-version=" + strApiVersion;
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "BuildURIforRestAPI", ex.Message);
            }
            return strURI;
        }
    }
}
