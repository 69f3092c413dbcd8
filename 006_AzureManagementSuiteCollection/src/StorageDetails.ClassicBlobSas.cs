/*
 * Lists the classic storage accounts of one subscription with an access token, opens each
 * account's blob service with its primary key, and writes a database row for each stored access
 * policy on each container. A container with no policies gets one row with empty policy fields.
 * Each row is an INSERT built from a fixed prefix plus a comma-separated values list, run one at a
 * time through ExecuteQuery on a connection from GetObjectofDatabase. Progress goes through
 * DisplayStatus, and a cancel request ends the run before the next account. Failures are logged,
 * not thrown, and the connection is handed to ExecuteDisposeQuery in the finally block.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using Azure_Management_Suite_Common;
using Pelvera.Enterprise.Services.Logging;
using Microsoft.WindowsAzure.Management.Storage;
using Microsoft.WindowsAzure.Management.Storage.Models;
using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Storage.Blob;
using System.Threading.Tasks;
using System.Data.SqlTypes;

namespace Azure_Management_Suite_Collection
{
    /// <summary>
    /// This class is used to collect the Storage Account details
    /// </summary>
    public partial class StorageDetails : CommonClass
    {
        /// <summary>
        /// This method is used to collect the classic storage container access policy details and save them in the database
        /// </summary>
        /// <param name="accessToken">accessToken is a string value</param>
        /// <param name="kvpSubscription">kvpSubscription is KeyValuePair</param>        
        /// <returns>Task that represents the results of collecting the storage v1 classic reader blob details</returns>
        public async Task GetClassicBlobStorageSAS(string accessToken, KeyValuePair<string, string> kvpSubscription)
        {
            // One builder is shared by every row, so it is cleared and given the INSERT prefix
            // again before each statement.
            StringBuilder sqlQuery = new StringBuilder();
            // This stays null if GetObjectofDatabase throws, and in that case the finally block
            // passes null to ExecuteDisposeQuery.
            dynamic saveBlobStorageConnection = null;
            try
            {
                try
                {
                    await DisplayStatus.AppendProgressStatus(string.Empty, "Checking the database connection");
                    saveBlobStorageConnection = GetObjectofDatabase(DatabaseName, "GetClassicBlobStorageSAS");
                    await DisplayStatus.AppendProgressStatus(string.Empty, "Collecting Storage Accounts for the " + kvpSubscription.Value + " Subscription");
                    try
                    {
                        // The column list is Fields followed by the two session columns. The
                        // values appended later must keep that order: the ten values from remarks,
                        // then the session index, then the timestamp.
                        string sqlQry = "Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) " + "Values (";
                        string subId = kvpSubscription.Key;
                        string subName = kvpSubscription.Value;
                        StorageManagementClient client = new StorageManagementClient(new Microsoft.Azure.TokenCloudCredentials(subId, accessToken));
                        StorageAccountListResponse storageAccountListResponse = client.StorageAccounts.List();
                        foreach (StorageAccount account in storageAccountListResponse)
                        {
                            // Cancellation is checked once per account, so rows already inserted
                            // for earlier accounts stay in the table.
                            if (DisplayStatus.IsCanceled)
                            {
                                return;
                            }

                            // Only the primary key is used to open the blob client, which talks to
                            // the account at the endpoints of the storage setting.
                            StorageAccountGetKeysResponse response = client.StorageAccounts.GetKeys(account.Name);
                            string accountName = account.Name;
                            string key = response.PrimaryKey;
                            // The connection string is built from the account name and its primary
                            // key alone.
                            CloudStorageAccount cloudStorageAccount = CloudStorageAccount.Parse(AzureSdkStandIn.Endpoints.StorageConnectionString(accountName, key));
                            CloudBlobClient blobClient = cloudStorageAccount.CreateCloudBlobClient();
                            foreach (CloudBlobContainer container in blobClient.ListContainers())
                            {
                                string containerName = container.Name;
                                // Permissions are requested separately for each container. Their
                                // public access level is stored on every row of that container.
                                BlobContainerPermissions blobPermission = container.GetPermissions();
                                string publicAccess = blobPermission.PublicAccess.ToString();
                                string sessionDetails = string.Empty;
                                // The session details are built once per container and reused by
                                // all of its rows. On SQLite the formatted time is parsed back to
                                // a DateTime and quoted as that DateTime's current-culture text.
                                // Otherwise the formatted string itself is passed through
                                // ReplaceQuoteSqlite.
                                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                                {
                                    string generatedOn = Generatedon.ToString("yyyy-MM-dd HH:mm:ss");
                                    DateTime generatedDate = Convert.ToDateTime(generatedOn, CultureInfo.CurrentCulture.DateTimeFormat);
                                    sessionDetails = "," + SessionIndex + ",'" + generatedDate + "'";
                                }
                                else
                                {
                                    sessionDetails = "," + SessionIndex + "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));
                                }

                                SharedAccessBlobPolicies containerSaAs = blobPermission.SharedAccessPolicies;
                                string policyName = string.Empty;
                                string accessPermission = string.Empty;
                                DateTimeOffset startTime;
                                DateTimeOffset expiryTime;
                                string remarks = string.Empty;
                                // When the container has policies, each one becomes its own row.
                                // The continue below then skips the policy-less row.
                                if (containerSaAs.Count > 0)
                                {
                                    foreach (KeyValuePair<string, SharedAccessBlobPolicy> SAP in containerSaAs)
                                    {
                                        sqlQuery.Clear();
                                        sqlQuery.Append(sqlQry);
                                        policyName = SAP.Key;
                                        accessPermission = SAP.Value.Permissions.ToString();
                                        // A policy without a start time is stored with MinValue
                                        // and one without an expiry time with MaxValue, as the
                                        // resource manager accounts' policies are.
                                        startTime = SAP.Value.SharedAccessStartTime ?? DateTimeOffset.MinValue;
                                        expiryTime = SAP.Value.SharedAccessExpiryTime ?? DateTimeOffset.MaxValue;
                                        // The ten values are the account, container, public
                                        // access, policy name, permissions, local start time,
                                        // local expiry time, an empty eighth field, the
                                        // subscription id and the subscription name. Both times
                                        // use the yyyy-MM-dd HH:mm:ss format.
                                        remarks = string.Format("{0},{1},{2},{3},{4},{5},{6},{7},{8},{9}", ReplaceQuoteSqlite(accountName), ReplaceQuoteSqlite(containerName), ReplaceQuoteSqlite(publicAccess), ReplaceQuoteSqlite(policyName), ReplaceQuoteSqlite(accessPermission), ReplaceQuoteSqlite(startTime.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss")), ReplaceQuoteSqlite(expiryTime.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss")), ReplaceQuoteSqlite(string.Empty), ReplaceQuoteSqlite(subId), ReplaceQuoteSqlite(subName));
                                        sqlQuery.Append(remarks + sessionDetails + ")");
                                        ExecuteQuery(sqlQuery.ToString(), saveBlobStorageConnection, "GetClassicBlobStorageSAS");
                                    }

                                    // This skips the fallback insert below, so a container with
                                    // policies never also gets an empty row.
                                    continue;
                                }

                                // If there is no policy insert a record without policy details in Database
                                sqlQuery.Clear();
                                sqlQuery.Append(sqlQry);
                                // The policy name and permissions are still empty strings here.
                                // The two time slots get SqlDateTime.Null, which formats as the
                                // text Null. It is not passed through ReplaceQuoteSqlite, so the
                                // statement carries it as the NULL keyword rather than as a quoted
                                // value.
                                remarks = string.Format("{0},{1},{2},{3},{4},{5},{6},{7},{8},{9}", ReplaceQuoteSqlite(accountName), ReplaceQuoteSqlite(containerName), ReplaceQuoteSqlite(publicAccess), ReplaceQuoteSqlite(policyName), ReplaceQuoteSqlite(accessPermission), SqlDateTime.Null, SqlDateTime.Null, ReplaceQuoteSqlite(string.Empty), ReplaceQuoteSqlite(subId), ReplaceQuoteSqlite(subName));
                                sqlQuery.Append(remarks + sessionDetails + ")");
                                ExecuteQuery(sqlQuery.ToString(), saveBlobStorageConnection, "GetClassicBlobStorageSAS");
                            }
                        }

                        // This runs only when every account was processed. The finally block then
                        // calls ExecuteDisposeQuery again with the same connection.
                        ExecuteDisposeQuery(saveBlobStorageConnection, "GetClassicBlobStorageSAS");
                    }
                    catch (Exception ex)
                    {
                        // Any failure while listing or inserting stops the whole loop. Only the
                        // message is logged, so the accounts and containers after the failure
                        // point are not written.
                        LogService.WriteToLog(MODULE_NAME, "GetClassicBlobStorageSAS", new[] { ex.Message });
                    }
                }
                catch (Exception exception)
                {
                    // This catch covers the status messages and GetObjectofDatabase, which run
                    // before the inner try.
                    LogService.WriteToLog(MODULE_NAME, "GetClassicBlobStorageSAS", new[] { exception.Message });
                }
            }
            finally
            {
                // This also runs after the early return on cancellation and after either catch has
                // logged.
                ExecuteDisposeQuery(saveBlobStorageConnection, "GetClassicBlobStorageSAS");
            }

            return;
        }
    }
}
