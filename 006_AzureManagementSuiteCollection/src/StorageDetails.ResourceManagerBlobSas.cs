/*
 * Records the public access level and stored access policies of every blob container in every
 * storage account of one subscription as rows in a database table. The management client lists the
 * accounts and fetches each account's keys. Those keys open a blob client, which lists the
 * containers and reads their permissions. Each container yields one insert per stored policy, or a
 * single insert when it has none, and all inserts go through one database command that is released
 * at the end. Failures are logged and not rethrown.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlTypes;
using System.Text;
using System.Threading.Tasks;
using Microsoft.Azure;
using Microsoft.Azure.Management.Storage;
using Microsoft.Azure.Management.Storage.Models;
using Pelvera.Enterprise.Services.Logging;
using Microsoft.WindowsAzure.Storage.Blob;
using System.Threading;
using Microsoft.WindowsAzure.Storage;
using Azure_Management_Suite_Common;
using Azure_Management_Suite_Collection;
using Microsoft.WindowsAzure.Storage.Auth;

namespace Azure_Management_Suite_Collection
{
    public partial class StorageDetails : CommonClass
    {
        #region GetAzureRmBlobStorageSAS
        public async Task GetAzureRmBlobStorageSAS(string accessToken, KeyValuePair<string, string> kvpSubscription)
        {
            // Holds the database command from GetObjectofDatabase, which every insert reuses; it
            // stays null if that call throws, and the finally block still receives it.
            dynamic cmd = null;
            StringBuilder sbQuery = new StringBuilder();
            string rgName = string.Empty;
            string storageAccountName = string.Empty;
            StorageAccountListKeysResponse storageAccountListKeys;
            string key1 = string.Empty;
            CloudStorageAccount cloudStorage;
            CloudBlobClient blobClient;
            string containerPublicAccess = string.Empty;
            string policyKey = string.Empty;
            string containerPermissions = string.Empty;
            string query = string.Empty;
            // The MinValue and MaxValue defaults stand in for a policy that has no start time or
            // no expiry time.
            DateTimeOffset shareStarTime = DateTimeOffset.MinValue;
            DateTimeOffset shareEndtime = DateTimeOffset.MaxValue;
            SharedAccessBlobPolicy sharedAccessBlobPolicy;
            // A default token never signals, so the Azure calls cannot be cancelled through it;
            // cancellation is checked through DisplayStatus.IsCanceled before each account
            // instead.
            CancellationToken cancellationToken = new CancellationToken();

            try
            {
                cmd = GetObjectofDatabase(DatabaseName, "GetAzureRmBlobStorageSAS");
                // Statement prefix: the values appended later must follow the order of Fields,
                // then the session index, then the timestamp.
                string stringQuery = "Insert Into " + TableName + "(" + Fields +
               ",[Session Index],[Status Recorded as on]) Values (";
                await DisplayStatus.AppendProgressStatus("", "Collecting Storage Accounts for the " + kvpSubscription.Value + " Subscription");
                TokenCloudCredentials tokenCloudCredentials = new TokenCloudCredentials(kvpSubscription.Key, accessToken);
                StorageManagementClient storClient = new StorageManagementClient(tokenCloudCredentials);
                StorageAccountListResponse storinfo = await storClient.StorageAccounts.ListAsync(cancellationToken);
                foreach (var resultStorage in storinfo)
                {
                    // Returning here keeps the rows already inserted, and the finally block still
                    // disposes cmd.
                    if (DisplayStatus.IsCanceled)
                    {
                        return;
                    }
                    // ListKeysAsync needs the resource group name, which is taken from the
                    // resourceGroups segment of the account's resource Id.
                    rgName = GetDetailsFromID("resourceGroups", resultStorage.Id);
                    storageAccountName = resultStorage.Name;
                    storageAccountListKeys = await storClient.StorageAccounts.ListKeysAsync(rgName, storageAccountName, cancellationToken);
                    // Only the first key is used to build the blob client for this account.
                    key1 = storageAccountListKeys.StorageAccountKeys.Key1;
                    // The account's endpoints come from the storage setting.
                    cloudStorage = CloudStorageAccount.Parse(AzureSdkStandIn.Endpoints.StorageConnectionString(storageAccountName, key1));
                    blobClient = cloudStorage.CreateCloudBlobClient();

                    foreach (var container in blobClient.ListContainers())
                    {
                        // Reset for each container so that a container without policies writes
                        // empty values instead of the previous container's policy name and
                        // permissions.
                        policyKey = "";
                        containerPermissions = "";
                        BlobContainerPermissions containerPerm = container.GetPermissions();
                        containerPublicAccess = containerPerm.PublicAccess.ToString();
                        string additionalFields = string.Empty;
                        // SQL path: the timestamp is formatted, parsed back with the current
                        // culture, then written in quotes in the invariant yyyy-MM-ddTHH:mm:ss
                        // form.
                        if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                        {
                            string statusRecordedonDate = Generatedon.ToString("yyyy-MM-dd HH:mm:ss");
                            DateTime statusRecordedDate = Convert.ToDateTime(statusRecordedonDate, System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat);
                            additionalFields = "," + SessionIndex + ",'" + statusRecordedDate.ToString("yyyy-MM-dd'T'HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "'";
                        }
                        else
                        {
                            // SQLite path: the space-separated timestamp passes through
                            // ReplaceQuoteSqlite, like the other values.
                            additionalFields = "," + SessionIndex + "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss")) + "";
                        }

                        SharedAccessBlobPolicies sharedAccessPolicyList = containerPerm.SharedAccessPolicies;
                        query = "";
                        // A container with two stored policies produces two rows, and one with no
                        // policies produces a single row.
                        if (sharedAccessPolicyList.Count > 0)
                        {
                            foreach (KeyValuePair<string, SharedAccessBlobPolicy> policies in sharedAccessPolicyList)
                            {
                                // The builder is shared by every insert, so it is cleared and
                                // given the prefix again before each statement.
                                sbQuery.Clear();
                                sbQuery.Append(stringQuery);
                                policyKey = policies.Key;
                                sharedAccessBlobPolicy = policies.Value;
                                containerPermissions = sharedAccessBlobPolicy.Permissions.ToString();
                                // Reset for each policy so that a policy without a start or expiry
                                // time does not keep the previous policy's time.
                                shareStarTime = DateTimeOffset.MinValue;
                                shareEndtime = DateTimeOffset.MaxValue;

                                // Both times are nullable and are copied only when the policy sets
                                // them.
                                if (sharedAccessBlobPolicy.SharedAccessStartTime != null)
                                {
                                    shareStarTime = (DateTimeOffset)sharedAccessBlobPolicy.SharedAccessStartTime;
                                }
                                if (sharedAccessBlobPolicy.SharedAccessExpiryTime != null)
                                {
                                    shareEndtime = (DateTimeOffset)sharedAccessBlobPolicy.SharedAccessExpiryTime;
                                }
                                // Ten values in column order, with both times converted to local
                                // time. The session fields and the closing parenthesis are
                                // appended next.
                                query = string.Format("{0},{1},{2},{3},{4},{5},{6},{7},{8},{9}", ReplaceQuoteSqlite(storageAccountName), ReplaceQuoteSqlite(container.Name), ReplaceQuoteSqlite(containerPublicAccess), ReplaceQuoteSqlite(policyKey), ReplaceQuoteSqlite(containerPermissions), ReplaceQuoteSqlite(shareStarTime.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss")),
                                     ReplaceQuoteSqlite(shareEndtime.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss")), ReplaceQuoteSqlite(rgName), ReplaceQuoteSqlite(kvpSubscription.Key), ReplaceQuoteSqlite(kvpSubscription.Value));
                                sbQuery.Append(query + additionalFields + ")");
                                ExecuteQuery(sbQuery.ToString(), cmd, "GetAzureRmBlobStorageSAS");
                            }
                        }
                        else
                        {
                            sbQuery.Clear();
                            sbQuery.Append(stringQuery);
                            // A row without policies writes SqlDateTime.Null into the start and
                            // expiry columns, and empty strings for the policy name and
                            // permissions.
                            query = string.Format("{0},{1},{2},{3},{4},{5},{6},{7},{8},{9}", ReplaceQuoteSqlite(storageAccountName), ReplaceQuoteSqlite(container.Name), ReplaceQuoteSqlite(containerPublicAccess), ReplaceQuoteSqlite(policyKey), ReplaceQuoteSqlite(containerPermissions),
                                          SqlDateTime.Null, SqlDateTime.Null, ReplaceQuoteSqlite(rgName), ReplaceQuoteSqlite(kvpSubscription.Key), ReplaceQuoteSqlite(kvpSubscription.Value));
                            sbQuery.Append(query + additionalFields + ")");
                            ExecuteQuery(sbQuery.ToString(), cmd, "GetAzureRmBlobStorageSAS");
                        }
                    }
                }
                ExecuteDisposeQuery(cmd, "GetAzureRmBlobStorageSAS");
            }
            catch (Exception ex)
            {
                // Only the message is logged. The method then completes normally, so the caller
                // sees no failure and the accounts after the failing one are not collected.
                LogService.WriteToLog(MODULE_NAME, "GetAzureRmBlobStorageSAS", ex.Message);
            }
            finally
            {
                // Runs on every exit path, including the cancel return and a logged exception.
                ExecuteDisposeQuery(cmd, "GetAzureRmBlobStorageSAS");
            }
        }


        #endregion
    }
}
