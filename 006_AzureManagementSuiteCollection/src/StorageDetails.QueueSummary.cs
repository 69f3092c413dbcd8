/*
 * Reads Azure storage queues and file shares for one subscription and writes one database row for
 * each peeked queue message or each file share. Each collector opens a database object with
 * GetObjectofDatabase, lists the subscription's storage accounts through a management client built
 * from the access token, gets each account's primary key, and opens a data-plane client with it.
 * Rows are built as literal Insert statements against the shared TableName and Fields, with
 * SessionIndex and Generatedon appended, and each is sent through ExecuteQuery on that object,
 * which is then passed to ExecuteDisposeQuery. Errors are logged by message only, and
 * DisplayStatus.IsCanceled is checked once per account.
 */
#region Using Directives

using Azure_Management_Suite_Common;
using Microsoft.Azure;
using Microsoft.Azure.Management.Storage;
using Microsoft.WindowsAzure.Management.Storage;
using Microsoft.WindowsAzure.Management.Storage.Models;
using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Storage.Auth;
using Microsoft.WindowsAzure.Storage.File;
using Microsoft.WindowsAzure.Storage.Queue;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Pelvera.Enterprise.Services.Logging;
using Azure = Microsoft.Azure.Management.Storage.Models;

#endregion

namespace Azure_Management_Suite_Collection
{
    public partial class StorageDetails : CommonClass
    {
        /// <summary>
        /// Method: GetClassicStorageAccountsQueuesDetails
        /// Description: This method will get the Classic Storage Accounts Queues Details.
        /// </summary>
        private async Task GetClassicStorageAccountsQueuesDetails(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            // Declared outside the try so the finally block can pass it to ExecuteDisposeQuery; it
            // stays null if GetObjectofDatabase throws.
            dynamic dwobj = null;
            try
            {
                await DisplayStatus.AppendProgressStatus("", "Checking the database connection");
                dwobj = GetObjectofDatabase(DatabaseName, "GetClassiceQueuesDetails");
                await DisplayStatus.AppendProgressStatus("", "Collecting Storage Accounts for the " + kvpSubscriptionId.Value + " Subscription");
                // The pair's Key is the subscription id and, with the bearer token, authenticates
                // the classic management client; the pair's Value is the display name used in
                // status text and in every row.
                var credentials = new TokenCloudCredentials(kvpSubscriptionId.Key, accessToken);
                var storageClient = new Microsoft.WindowsAzure.Management.Storage.StorageManagementClient(credentials);
                Microsoft.WindowsAzure.Management.Storage.Models.StorageAccountListResponse accountlist = storageClient.StorageAccounts.List();
                string SAPKey = string.Empty;
                string SAAname = string.Empty;
                StringBuilder sbInsert = new StringBuilder();
                // This is never reassigned, so in every row the column after the account name gets
                // ReplaceQuoteSqlite of an empty string.
                string sbName = string.Empty;
                foreach (Microsoft.WindowsAzure.Management.Storage.Models.StorageAccount account in accountlist)
                {
                    // Cancellation is checked once per account, not per queue or message, so it
                    // takes effect only when the next account starts. Returning here skips the
                    // dispose call after the loop and leaves the finally block to make it.
                    if (DisplayStatus.IsCanceled)
                        return;
                    // Each account needs one key request, and only the primary key is used to
                    // build the connection string parsed below.
                    Microsoft.WindowsAzure.Management.Storage.Models.StorageAccountGetKeysResponse accountkeyresponse = storageClient.StorageAccounts.GetKeys(account.Name);
                    SAAname = account.Name;
                    SAPKey = accountkeyresponse.PrimaryKey;
                    // The connection string is built from the account name and primary key and
                    // then parsed, and the queue client below is created from the resulting
                    // account.
                    CloudStorageAccount storageaccount = CloudStorageAccount.Parse(AzureSdkStandIn.Endpoints.StorageConnectionString(SAAname, SAPKey));
                    CloudQueueClient queueclient = storageaccount.CreateCloudQueueClient();
                    string includeParam = String.Empty;
                    // includeParam is the tail appended to every Insert for this account: a comma,
                    // SessionIndex, a comma and the Generatedon timestamp. It depends only on
                    // instance values, so it has the same text for every account.
                    if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                    {
                        // For SQL the timestamp is written to whole seconds, parsed back with the
                        // current culture, then written in ISO form with a literal T in the
                        // invariant culture and wrapped in single quotes here.
                        string generatedOn = Generatedon.ToString("yyyy-MM-dd HH:mm:ss");
                        DateTime generatedDate = Convert.ToDateTime(generatedOn, CultureInfo.CurrentCulture.DateTimeFormat);
                        includeParam = "," + SessionIndex + ",'" + generatedDate.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                    }
                    else
                    {
                        // For the other backend the space-separated timestamp goes through
                        // ReplaceQuoteSqlite like the other text values, and no quotes are added
                        // here.
                        includeParam = "," + SessionIndex + "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss")) + "";
                    }
                    foreach (CloudQueue queue in queueclient.ListQueues())
                    {
                        // FetchAttributes loads the queue's metadata from the service, which fills
                        // ApproximateMessageCount for the lines below.
                        queue.FetchAttributes();
                        int messagecount = 0;
                        long? cnt = queue.ApproximateMessageCount;
                        messagecount = (int)cnt;
                        // A queue with no messages writes no row at all.
                        if (messagecount <= 0)
                            continue;
                        // Peeking leaves the messages on the queue and does not raise their
                        // dequeue count. The count is capped by the library's peek limit: with a
                        // limit of 32, an approximate count of 50 peeks 32 and a count of 5 peeks
                        // 5, so a queue yields at most that many rows.
                        IEnumerable<CloudQueueMessage> queuemessages = queue.PeekMessages(Math.Min(messagecount, CloudQueueMessage.MaxNumberOfMessagesToPeek));
                        foreach (CloudQueueMessage queuemsg in queuemessages)
                        {
                            // The insertion and expiration times are converted to the local zone,
                            // their offset is dropped, and they are written below to whole
                            // seconds.
                            DateTimeOffset getinserttime = (DateTimeOffset)queuemsg.InsertionTime;
                            DateTime insertedtime = getinserttime.ToLocalTime().DateTime;
                            DateTimeOffset getexpiretime = (DateTimeOffset)queuemsg.ExpirationTime;
                            DateTime expiretime = getexpiretime.ToLocalTime().DateTime;
                            // The builder is reused for every message and cleared first, so each
                            // Insert starts empty.
                            sbInsert.Clear();
                            // Values must follow the column order in Fields: queue name, message
                            // text, message id, a constant 0, dequeue count, inserted time, expiry
                            // time, an empty value, account name, an empty value, subscription
                            // name and subscription id. The two extra columns named here take the
                            // values in includeParam.
                            sbInsert.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");
                            sbInsert.Append(ReplaceQuoteSqlite(queue.Name) + ",");
                            sbInsert.Append(ReplaceQuoteSqlite(queuemsg.AsString) + ",");
                            sbInsert.Append(ReplaceQuoteSqlite(queuemsg.Id) + ",");
                            // Numeric values are appended as they are, without ReplaceQuoteSqlite.
                            sbInsert.Append(0 + ",");
                            sbInsert.Append(queuemsg.DequeueCount + ",");
                            sbInsert.Append(ReplaceQuoteSqlite(insertedtime.ToString("yyyy-MM-dd HH:mm:ss")) + ",");
                            sbInsert.Append(ReplaceQuoteSqlite(expiretime.ToString("yyyy-MM-dd HH:mm:ss")) + ",");
                            sbInsert.Append(ReplaceQuoteSqlite("") + ",");
                            sbInsert.Append(ReplaceQuoteSqlite(SAAname) + ",");
                            sbInsert.Append(ReplaceQuoteSqlite(sbName) + ",");
                            sbInsert.Append(ReplaceQuoteSqlite(kvpSubscriptionId.Value) + ",");
                            sbInsert.Append(ReplaceQuoteSqlite(kvpSubscriptionId.Key));
                            string query = sbInsert.ToString();
                            query = query.TrimEnd(')');
                            // No closing parenthesis was appended above, so the Values list ends
                            // with includeParam, and the parenthesis added here closes it.
                            query = query + includeParam + ")";
                            // Each message runs as its own statement on dwobj as soon as it is
                            // built.
                            ExecuteQuery(query, dwobj, "GetClassiceQueuesDetails");
                        }
                    }
                }
                // This line is reached only when every account was processed without an exception;
                // the finally block calls ExecuteDisposeQuery again on every exit path.
                ExecuteDisposeQuery(dwobj, "GetClassiceQueuesDetails");
            }
            catch (Exception ex)
            {
                // Only the message is logged, and the exception is not rethrown, so the remaining
                // accounts and queues are skipped while the caller carries on.
                LogService.WriteToLog(MODULE_NAME, "GetClassiceQueuesDetails", ex.Message);
            }
            finally
            {
                ExecuteDisposeQuery(dwobj, "GetClassiceQueuesDetails");
            }
        }

        /// <summary>
        /// Method: CollectAzureStorageAccountsQueuesDetails
        /// Description: This method will get the Azure Resource Manager Storage Queues and File Details.
        /// </summary>
        private async Task CollectAzureStorageAccountsQueuesDetails(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            // The two collectors run one after another. Each catches its own exceptions, so a
            // failure while reading queues does not stop the file-share pass.
            await GetAzureResourceManagerStorageAccountsQueuesDetails(accessToken, kvpSubscriptionId);
            await GetAzureResourceManagerStorageAccountsFileDetails(accessToken, kvpSubscriptionId);
        }

        /// <summary>
        /// Method: GetAzureResourceManagerStorageAccountsQueuesDetails
        /// Description: This method will get the azure resource manager storage accounts queues details.
        /// </summary>
        private async Task GetAzureResourceManagerStorageAccountsQueuesDetails(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            dynamic dwobj = null;
            try
            {
                await DisplayStatus.AppendProgressStatus("", "Checking the database connection");
                dwobj = GetObjectofDatabase(DatabaseName, "GetARMStorageQueueDetails");
                await DisplayStatus.AppendProgressStatus("", "Collecting Azure Resource Manager Storage Queues for the " + kvpSubscriptionId.Value + " Subscription");
                var credentials = new TokenCloudCredentials(kvpSubscriptionId.Key, accessToken);
                // The Resource Manager client uses the same token credentials; its List and
                // ListKeys calls return the model types aliased as Azure.
                var storageClient = new Microsoft.Azure.Management.Storage.StorageManagementClient(credentials);
                Azure.StorageAccountListResponse accountlist = storageClient.StorageAccounts.List();
                string SAPKey = string.Empty;
                // This is never reassigned, so the column after the account name gets
                // ReplaceQuoteSqlite of an empty string, as in the classic rows.
                string storageAccountName = string.Empty;
                CloudStorageAccount storageaccount;
                StringBuilder sbInsert = new StringBuilder();
                foreach (Azure.StorageAccount account in accountlist)
                {
                    // Unlike the classic collector, cancelling breaks out of the loop, so the
                    // dispose call after the loop still runs before the finally block.
                    if (DisplayStatus.IsCanceled)
                        break;
                    Azure.StorageAccountListKeysResponse listAccountKeys = storageClient.StorageAccounts.ListKeys(account.Name);
                    string SAAname = account.Name;
                    SAPKey = listAccountKeys.PrimaryKey;
                    storageaccount = CloudStorageAccount.Parse(AzureSdkStandIn.Endpoints.StorageConnectionString(SAAname, SAPKey));
                    CloudQueueClient queueclient = storageaccount.CreateCloudQueueClient();
                    string includeParam = String.Empty;
                    if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                    {
                        // Generatedon is formatted directly in the invariant culture, without the
                        // parse round trip the classic collector does, which gives the ISO form
                        // with a literal T.
                        includeParam = "," + SessionIndex + ",'" + Generatedon.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                    }
                    else
                    {
                        includeParam = "," + SessionIndex + "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss")) + "";
                    }
                    foreach (CloudQueue queue in queueclient.ListQueues())
                    {
                        queue.FetchAttributes();
                        int messagecount = 0;
                        long? cnt = queue.ApproximateMessageCount;
                        messagecount = (int)cnt;
                        if (messagecount <= 0)
                            continue;
                        // The peek rule is the same as in the classic collector: at most the
                        // library's peek limit per queue, and no message is removed.
                        IEnumerable<CloudQueueMessage> queuemessages = queue.PeekMessages(Math.Min(messagecount, CloudQueueMessage.MaxNumberOfMessagesToPeek));
                        foreach (CloudQueueMessage queuemsg in queuemessages)
                        {
                            DateTimeOffset getinserttime = (DateTimeOffset)queuemsg.InsertionTime;
                            DateTime insertedtime = getinserttime.ToLocalTime().DateTime;
                            DateTimeOffset getexpiretime = (DateTimeOffset)queuemsg.ExpirationTime;
                            DateTime expiretime = getexpiretime.ToLocalTime().DateTime;
                            sbInsert.Clear();
                            // The value order matches the classic rows exactly, ending with the
                            // account name, an empty value, the subscription name and the
                            // subscription id.
                            sbInsert.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");
                            sbInsert.Append(ReplaceQuoteSqlite(queue.Name) + ",");
                            sbInsert.Append(ReplaceQuoteSqlite(queuemsg.AsString) + ",");
                            sbInsert.Append(ReplaceQuoteSqlite(queuemsg.Id) + ",");
                            sbInsert.Append(0 + ",");
                            sbInsert.Append(queuemsg.DequeueCount + ",");
                            sbInsert.Append(ReplaceQuoteSqlite(insertedtime.ToString("yyyy-MM-dd HH:mm:ss")) + ",");
                            sbInsert.Append(ReplaceQuoteSqlite(expiretime.ToString("yyyy-MM-dd HH:mm:ss")) + ",");
                            sbInsert.Append(ReplaceQuoteSqlite("") + ",");
                            sbInsert.Append(ReplaceQuoteSqlite(SAAname) + ",");
                            sbInsert.Append(ReplaceQuoteSqlite(storageAccountName) + ",");
                            sbInsert.Append(ReplaceQuoteSqlite(kvpSubscriptionId.Value) + ",");
                            sbInsert.Append(ReplaceQuoteSqlite(kvpSubscriptionId.Key));
                            string query = sbInsert.ToString();
                            query = query.TrimEnd(')');
                            query = query + includeParam + ")";
                            // Each message is inserted as soon as its statement is built.
                            ExecuteQuery(query, dwobj, "GetARMStorageQueueDetails");
                        }
                    }
                }
                ExecuteDisposeQuery(dwobj, "GetARMStorageQueueDetails");
            }
            catch (Exception ex)
            {
                // The exception is logged by message and not rethrown, so
                // CollectAzureStorageAccountsQueuesDetails goes on to the file-share collector.
                LogService.WriteToLog(MODULE_NAME, "GetARMStorageQueueDetails", ex.Message);
            }
            finally
            {
                ExecuteDisposeQuery(dwobj, "GetARMStorageQueueDetails");
            }
        }

        /// <summary>
        /// Method: GetAzureResourceManagerStorageAccountsFileDetails
        /// Description: This method will get the azure resource manager storage accounts file details.
        /// </summary>
        private async Task GetAzureResourceManagerStorageAccountsFileDetails(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            dynamic dwobj = null;
            try
            {
                await DisplayStatus.AppendProgressStatus("", "Checking the database connection");
                dwobj = GetObjectofDatabase(DatabaseName, "GetARMStorageFileDetails");
                await DisplayStatus.AppendProgressStatus("", "Collecting Azure Resource Manager Storage Accounts for the " + kvpSubscriptionId.Value + " Subscription");
                // A default CancellationToken can never be cancelled, so the async calls below
                // always run to completion; stopping early relies only on the IsCanceled check per
                // account.
                CancellationToken cancellationToken = new CancellationToken();
                var credentials = new TokenCloudCredentials(kvpSubscriptionId.Key, accessToken);
                var storageClient = new Microsoft.Azure.Management.Storage.StorageManagementClient(credentials);
                string SAPKey = string.Empty;
                string storageAccountName = string.Empty;
                CloudStorageAccount storageAccount;
                CloudFileClient fileClient;
                DateTime createdDate;
                StringBuilder sbInsert = new StringBuilder();                
                string pershare;
                // The async overloads are awaited here, while the queue collectors call the
                // synchronous List and ListKeys.
                Azure.StorageAccountListResponse accountlist = await storageClient.StorageAccounts.ListAsync(cancellationToken);
                foreach (Azure.StorageAccount account in accountlist)
                {
                    if (DisplayStatus.IsCanceled)
                        break;
                    Azure.StorageAccountListKeysResponse listAccountKeys = await storageClient.StorageAccounts.ListKeysAsync(account.Name, cancellationToken);
                    string savename = account.Name;
                    string sapkey = listAccountKeys.PrimaryKey;
                    // The account is built straight from the name and primary key, and the true
                    // argument selects HTTPS endpoints, instead of parsing a connection string as
                    // the queue collectors do.
                    storageAccount = new CloudStorageAccount(new StorageCredentials(savename, sapkey), true);
                    fileClient = storageAccount.CreateCloudFileClient();
                    string includeParam = String.Empty;
                    if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                    {
                        includeParam = "," + SessionIndex + ",'" + Generatedon.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                    }
                    else
                    {
                        includeParam = "," + SessionIndex + "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss")) + "";
                    }
                    // Each share yields one row; the shares are listed, but no files or
                    // directories inside them are read.
                    foreach (var fileService in fileClient.ListShares())
                    {
                        // The share's LastModified value is turned into a local DateTime and
                        // stored under the name createdDate; the share's creation time is not
                        // read.
                        createdDate = Convert.ToDateTime(fileService.Properties.LastModified.Value.DateTime.ToLocalTime());
                        sbInsert.Clear();
                        // The twelve values use the same Fields order as the queue rows: share
                        // name first, quota third, the date fifth, then account name, an empty
                        // value, subscription name and subscription id at the end, and empty
                        // strings in the other slots.
                        sbInsert.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");
                        sbInsert.Append(ReplaceQuoteSqlite(fileService.Name) + ",");
                        sbInsert.Append(ReplaceQuoteSqlite("") + ",");
                        // A share with no quota set is recorded as "0"; otherwise the quota number
                        // is written as text, so a quota of 5120 becomes "5120".
                        if (fileService.Properties.Quota == null)
                            pershare = "0";
                        else
                            pershare = fileService.Properties.Quota.ToString();
                        sbInsert.Append(ReplaceQuoteSqlite(pershare) + ",");
                        sbInsert.Append(ReplaceQuoteSqlite("") + ",");
                        // createdDate is written with the current culture's default date pattern,
                        // not the fixed yyyy-MM-dd HH:mm:ss pattern used for the queue timestamps.
                        sbInsert.Append(ReplaceQuoteSqlite(createdDate.ToString()) + ",");
                        sbInsert.Append(ReplaceQuoteSqlite("") + ",");
                        sbInsert.Append(ReplaceQuoteSqlite("") + ",");
                        sbInsert.Append(ReplaceQuoteSqlite("") + ",");
                        sbInsert.Append(ReplaceQuoteSqlite(savename) + ",");
                        sbInsert.Append(ReplaceQuoteSqlite(storageAccountName) + ",");
                        sbInsert.Append(ReplaceQuoteSqlite(kvpSubscriptionId.Value) + ",");
                        sbInsert.Append(ReplaceQuoteSqlite(kvpSubscriptionId.Key));
                        string query = sbInsert.ToString();
                        query = query.TrimEnd(')');
                        query = query + includeParam + ")";
                        // Each share is inserted as soon as its statement is built, with the same
                        // includeParam tail for every share in the account.
                        ExecuteQuery(query, dwobj, "GetARMStorageFileDetails");
                    }
                }
                ExecuteDisposeQuery(dwobj, "GetARMStorageFileDetails");
            }
            catch (Exception ex)
            {
                // The exception is logged by message only; the shares and accounts not yet reached
                // are skipped, and the caller is not told.
                LogService.WriteToLog(MODULE_NAME, "GetARMStorageFileDetails", ex.Message);
            }
            finally
            {
                ExecuteDisposeQuery(dwobj, "GetARMStorageFileDetails");
            }
        }
    }
}
