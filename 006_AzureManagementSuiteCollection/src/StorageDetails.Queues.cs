/*
 * Collects the queues of a subscription's storage accounts and writes one database row per queue.
 * GetQueues runs the classic collection first and then the resource-manager one. The classic path
 * lists the accounts, gets each account's primary key, builds a queue client from a connection
 * string, and inserts the name, URI, approximate message count, account, resource group,
 * subscription name and id of every queue. A session index and a generation timestamp are appended
 * to every row. Progress is reported through the display status, and a cancel flag is checked once
 * per account.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Threading.Tasks;
using Microsoft.Azure;
using Microsoft.WindowsAzure.Management.Storage;
using Microsoft.WindowsAzure.Management.Storage.Models;
using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Storage.Auth;
using Microsoft.WindowsAzure.Storage.Queue;
using Microsoft.WindowsAzure.Storage.Queue.Protocol;
using Pelvera.Enterprise.Services.Logging;
using static Azure_Management_Suite_Common.Common;
using static Azure_Management_Suite_Common.DisplayStatus;
using DisplayStatus = Azure_Management_Suite_Common.DisplayStatus;

namespace Azure_Management_Suite_Collection
{
    public partial class StorageDetails : CommonClass
    {
        public async Task GetQueues(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            try
            {
                // Get all queues under classic storage accounts in the subscription
                await GetClassicQueues(accessToken, kvpSubscriptionId);

                // Get all queues under managed storage accounts in the subscription
                await GetAzureRmQueues(accessToken, kvpSubscriptionId);
            }
            catch (Exception ex)
            {
                // Any exception ends the whole collection and is only logged; if the classic step
                // throws, the resource-manager step is skipped.
                LogService.WriteToLog(MODULE_NAME, "GetQueues", ex.Message);
            }
        }

        public async Task GetClassicQueues(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            StringBuilder sb = new StringBuilder();
            dynamic ojbGetClassicQueues = null;
            try
            {
                await AppendProgressStatus("", "Checking the database connection");
                // The database object from this call is shared by every insert below and is
                // released by the dispose calls.
                ojbGetClassicQueues = GetObjectofDatabase(DatabaseName, "GetClassicQueues");
                await AppendProgressStatus("", $"Collecting Storage Accounts for the {kvpSubscriptionId.Value} Subscription");

                // Failures while listing accounts, reading keys or inserting rows are logged under
                // the plain method name; failures in the database setup above reach the outer
                // catch and are logged with the "- Main" suffix.
                try
                {
                    TokenCloudCredentials credential = new TokenCloudCredentials(kvpSubscriptionId.Key, accessToken);
                    StorageManagementClient storageMgmtClient = new StorageManagementClient(credential);
                    StorageAccountListResponse response = storageMgmtClient.StorageAccounts.List();
                    foreach (StorageAccount account in response)
                    {
                        string strstorageAccountName = "";
                        // Classic accounts have no resource group here, so every row gets an empty
                        // resource group value.
                        string strResourceGroup = "";

                        // Cancellation is only noticed between accounts, so an account that has
                        // started is finished first; the finally block still runs on this return.
                        if (Azure_Management_Suite_Common.DisplayStatus.IsCanceled)
                            return;

                        // The keys request is made once per account, and only the primary key is
                        // used.
                        StorageAccountGetKeysResponse returnedKeys = storageMgmtClient.StorageAccounts.GetKeys(account.Name);

                        strstorageAccountName = account.Name;
                        string strPrimaryKey = returnedKeys.PrimaryKey;

                        // The queue client's endpoints come from the storage setting.
                        CloudStorageAccount cloudStorageAccount = CloudStorageAccount.Parse(AzureSdkStandIn.Endpoints.StorageConnectionString(strstorageAccountName, strPrimaryKey));

                        CloudQueueClient queueClient = cloudStorageAccount.CreateCloudQueueClient();

                        string strDtblData1 = string.Empty;
                        // SQL Server gets the timestamp reparsed with the current culture and
                        // quoted inline in ISO 8601 form, while other back ends get the fixed "yyyy-MM-dd HH:mm:ss"
                        // text passed through AddText. The suffix is built once per account
                        // because it does not depend on the queue.
                        if (BackEndDatabase == DatabaseOption.SQL)
                        {
                            String strDate = Generatedon.ToString("yyyy-MM-dd HH:mm:ss");
                            DateTime dt = Convert.ToDateTime(strDate, CultureInfo.CurrentCulture.DateTimeFormat);
                            // With session index 7, the suffix has the form
                            // ",7,'yyyy-MM-ddTHH:mm:ss'", with the date written in invariant form;
                            // the round trip through the current culture assumes that culture can
                            // read the fixed text made on the line above.
                            strDtblData1 = "," + SessionIndex.ToString() + @",'" + dt.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture) + @"'";
                        }
                        else
                            strDtblData1 = "," + SessionIndex.ToString() + "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));

                        foreach (CloudQueue queue in queueClient.ListQueues())
                        {
                            // The approximate message count is only filled in after the attributes
                            // are fetched, and the Value read below depends on it.
                            queue.FetchAttributes();

                            int intApproximateMessageCount = 0;
                            intApproximateMessageCount = queue.ApproximateMessageCount.Value;

                            sb.Clear();
                            // The column list is the shared Fields followed by session index and
                            // timestamp, so the seven values appended below must match Fields in
                            // count and order.
                            sb.Append($"Insert Into {TableName}({Fields},[Session Index],[Status Recorded as on])" + @" Values (");
                            sb.Append(ReplaceQuoteSqlite(queue.Name) + ",");
                            sb.Append(ReplaceQuoteSqlite(queue.Uri.AbsoluteUri) + ",");
                            sb.Append(intApproximateMessageCount + ",");
                            sb.Append(ReplaceQuoteSqlite(strstorageAccountName) + ",");
                            sb.Append(ReplaceQuoteSqlite(strResourceGroup) + ",");
                            sb.Append(ReplaceQuoteSqlite(kvpSubscriptionId.Value) + ",");
                            sb.Append(ReplaceQuoteSqlite(kvpSubscriptionId.Key));

                            string strDtblData = sb.ToString();
                            strDtblData = strDtblData.TrimEnd(')');
                            // The closing parenthesis is added only after the session and
                            // timestamp suffix, so both values come last in the statement.
                            strDtblData = strDtblData + strDtblData1 + ")";
                            // Each queue is inserted with its own statement rather than as a
                            // batch.
                            ExecuteQuery(strDtblData, ojbGetClassicQueues, "GetClassicQueues");
                        }
                    }
                    ExecuteDisposeQuery(ojbGetClassicQueues, "GetClassicQueues");
                }
                catch (Exception ex)
                {
                    LogService.WriteToLog(MODULE_NAME, "GetClassicQueues", ex.Message);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetClassicQueues - Main", ex.Message);
            }
            finally
            {
                // Runs on every exit, including the cancel return and any logged failure.
                ExecuteDisposeQuery(ojbGetClassicQueues, "GetClassicQueues");
            }
        }
    }
}
