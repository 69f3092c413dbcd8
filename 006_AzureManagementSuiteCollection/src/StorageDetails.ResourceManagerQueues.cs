/*
 * Collects the storage queues of one subscription's storage accounts and writes one database row
 * per queue. The method authenticates with a token, lists the subscription's storage accounts
 * through the management client, reads each account's first key, and builds a queue client from a
 * connection string. For each queue it fetches attributes to read the approximate message count.
 * It then builds an insert statement from the shared members TableName, Fields, SessionIndex and
 * Generatedon and sends it through the database object obtained at the start. Errors are logged
 * rather than thrown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Pelvera.Enterprise.Services.Logging;
using Newtonsoft.Json;
using Azure_Management_Suite_Common;

#region << Azure RM Libraries >>

using Microsoft.Azure;
using Microsoft.Azure.Management.Storage;
using Microsoft.Azure.Management.Storage.Models;

using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Storage.Auth;
using Microsoft.WindowsAzure.Storage.Blob;
using Microsoft.WindowsAzure.Storage.Queue.Protocol;
using Microsoft.WindowsAzure.Storage.Queue;
using System.Globalization;
using System.Threading;
#endregion << Azure RM Libraries >>


namespace Azure_Management_Suite_Collection
{
    public partial class StorageDetails : CommonClass
    {

        #region << Blob >>

        
        #endregion << Blob >>

        #region << Queue >>

        /// <summary>
        /// The pair's Key is the subscription id, used for the credentials and stored in the last
        /// value column; its Value is the display name, used in status text and stored just before
        /// it.
        /// </summary>
        private async Task GetAzureRmQueues(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            dynamic dialog = null;
            StringBuilder sbinsertQuery = new StringBuilder();
            // A default token is never cancelled, so these calls run to completion; user
            // cancellation is handled by the IsCanceled check instead.
            CancellationToken cancellationToken = new CancellationToken();
            StorageAccountListResponse account = null;
            StorageAccountListKeysResponse accountkeys = null;

            string resourcegroup = "";
            string storageaccountname = "";
            string accountkey = "";

            TokenCloudCredentials credentials = null;
            StorageManagementClient storgaeclient = null;

            try
            {
                await DisplayStatus.AppendProgressStatus("", "Checking the database connection");
                dialog = GetObjectofDatabase(DatabaseName, "GetAzureRmBlobStorage");
                await DisplayStatus.AppendProgressStatus("", "Collecting Storage Accounts for the " + kvpSubscriptionId.Value + " Subscription");

                credentials = new TokenCloudCredentials(kvpSubscriptionId.Key, accessToken);
                storgaeclient = new StorageManagementClient(credentials);

                account = await storgaeclient.StorageAccounts.ListAsync(cancellationToken);
                foreach (StorageAccount storageaccount in account)
                {
                    // Cancellation is checked once per storage account, so an account already in
                    // progress has all its queues written; returning here still runs the finally
                    // block.
                    if (DisplayStatus.IsCanceled == true)
                        return;
                    // The resource group is taken from the account's resource id because
                    // ListKeysAsync needs it together with the account name.
                    resourcegroup = GetDetailsFromID("resourceGroups", storageaccount.Id);
                    storageaccountname = storageaccount.Name;
                    accountkeys = await storgaeclient.StorageAccounts.ListKeysAsync(resourcegroup, storageaccountname, cancellationToken);
                    // Only Key1 is used to build the data-plane connection.
                    accountkey = accountkeys.StorageAccountKeys.Key1;
                    StorageCredentials creds = new StorageCredentials(storageaccountname, accountkey);
                    CloudStorageAccount acc = CloudStorageAccount.Parse(AzureSdkStandIn.Endpoints.StorageConnectionString(storageaccountname, accountkey));
                    CloudQueueClient queueblobClient = acc.CreateCloudQueueClient();
                                
                    string SessionDateTimeFormat = string.Empty;
                    // The session suffix depends only on shared session values, so it is built
                    // once per account and appended to every row. For SQL with SessionIndex 3 it
                    // becomes ,3,'yyyy-MM-ddTHH:mm:ss' in invariant format; the other backend gets
                    // the space-separated form passed through ReplaceQuoteSqlite.
                    if (Azure_Management_Suite_Common.Common.BackEndDatabase == Common.DatabaseOption.SQL)
                    {
                        string GeneratedDatetime = Generatedon.ToString("yyyy-MM-dd HH:mm:ss");
                        DateTime dt = Convert.ToDateTime(GeneratedDatetime, System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat);
                        SessionDateTimeFormat = "," + SessionIndex + ",'" + dt.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                    }
                    else
                        SessionDateTimeFormat = "," + SessionIndex + "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));

                    foreach (CloudQueue queue in queueblobClient.ListQueues())
                    {
                        // Listing alone does not populate ApproximateMessageCount, so attributes
                        // are fetched before it is read.
                        queue.FetchAttributes();
                        int ApproximateMessageCount = 0;
                        ApproximateMessageCount = queue.ApproximateMessageCount.Value;
                        sbinsertQuery.Clear();
                        // Values are positional: the seven appended below line up with the columns
                        // in Fields, followed by the two session columns.
                        sbinsertQuery.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");
                        sbinsertQuery.Append(ReplaceQuoteSqlite(queue.Name) + ",");
                        sbinsertQuery.Append(ReplaceQuoteSqlite(queue.Uri.AbsoluteUri) + ",");
                        sbinsertQuery.Append(ApproximateMessageCount + ",");
                        sbinsertQuery.Append(ReplaceQuoteSqlite(storageaccountname) + ",");
                        sbinsertQuery.Append(ReplaceQuoteSqlite(resourcegroup) + ",");
                        sbinsertQuery.Append(ReplaceQuoteSqlite(kvpSubscriptionId.Value) + ",");
                        sbinsertQuery.Append(ReplaceQuoteSqlite(kvpSubscriptionId.Key));
                        string insertQuery = sbinsertQuery.ToString();
                        // The builder adds no closing parenthesis; this removes any trailing ')'
                        // characters before the session values and the final parenthesis are
                        // appended.
                        insertQuery = insertQuery.TrimEnd(')');
                        insertQuery = insertQuery + SessionDateTimeFormat + ")";
                        ExecuteQuery(insertQuery, dialog, "GetResourceGroupQueues");
                    }
                }
                // Releases the database object once all accounts are written; the finally block
                // calls it again on every exit path.
                ExecuteDisposeQuery(dialog, "GetResourceGroupQueues");
            }
            catch (Exception ex)
            {
                // A failure in any account ends collection for the whole subscription, and only
                // the exception message is logged.
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(MODULE_NAME, "GetResourceGroupQueues", new string[] { ex.Message });
            }
            finally
            {
                ExecuteDisposeQuery(dialog, "GetResourceGroupQueues");
            }
        }






        #endregion << Queue >>



    }
}
