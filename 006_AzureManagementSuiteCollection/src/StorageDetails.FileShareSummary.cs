/*
 * Records a summary row for each Azure file share in one subscription, with one method for
 * Resource Manager storage accounts and one for classic storage accounts. Both follow the same
 * path: open the database object from GetObjectofDatabase, list the accounts, read a key for each
 * one and build a file client, then for each share fetch its attributes and counters and run one
 * INSERT through ExecuteQuery. Rows go into TableName under Fields and are tagged with the
 * class-level SessionIndex and Generatedon. DisplayStatus reports progress and is polled for
 * cancellation, and ExecuteDisposeQuery closes the database object at the end.
 */
using System;
using System.Collections.Generic;
using System.Dynamic;
using System.Globalization;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

using Microsoft.Azure;
using Microsoft.Azure.ActiveDirectory.GraphClient;
using Microsoft.Azure.Management.Authorization;
using Microsoft.Azure.Management.Compute;
using Microsoft.Azure.Management.Network;
using Microsoft.Azure.Management.Storage;
using Microsoft.Azure.Management.Storage.Models;
using Microsoft.Rest;
using RestSharp;
using Azure_Management_Suite_Common;
using Pelvera.Enterprise.Services.Logging;
using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Storage.File;
using Microsoft.WindowsAzure.Storage.Auth;
using Microsoft.WindowsAzure.Storage.Blob;
using Microsoft.WindowsAzure.Management.Storage.Models;
using Microsoft.WindowsAzure.Management.Storage;

namespace Azure_Management_Suite_Collection
{
    public partial class StorageDetails : CommonClass
    {
        /// <summary>
        /// kvpSubscriptionId.Key is the subscription ID used for credentials, and .Value is its
        /// display name used in messages and rows. Any exception stops the remaining accounts and
        /// shares, and only its message is logged.
        /// </summary>
        public async Task GetAzureRmFileSharesSummary(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {

            dynamic databaseObject = null;
            StringBuilder objSBsql = new StringBuilder();
            string resourceGroupName = "";
            string resourceName = "";
            try
            {
                await DisplayStatus.AppendProgressStatus("", "Checking the database connection");

                // The database object is created before any Azure call, and every insert in this
                // method goes through it.
                databaseObject = GetObjectofDatabase(DatabaseName, "GetAzureRmBlobStorage");

                await DisplayStatus.AppendProgressStatus("", "Collecting Storage Accounts for the " + kvpSubscriptionId.Value + " Subscription");
                SubscriptionCloudCredentials credentials = new TokenCloudCredentials(kvpSubscriptionId.Key, accessToken);
                Microsoft.Azure.Management.Storage.StorageManagementClient storageClient = new Microsoft.Azure.Management.Storage.StorageManagementClient(credentials);

                var accounts = await storageClient.StorageAccounts.ListAsync(cancellationToken: System.Threading.CancellationToken.None);

                foreach (var account in accounts)
                {
                    // Cancellation is only checked between accounts, so once an account has
                    // started, all its shares are still written.
                    if (DisplayStatus.IsCanceled == true)
                    {
                        break;
                    }

                    // The value from GetDetailsFromID is used as the resource group name both for
                    // the key request and for the stored row.
                    resourceGroupName = GetDetailsFromID("resourceGroups", account.Id);
                    resourceName = account.Name;
                    var prop = await storageClient.StorageAccounts.ListKeysAsync(resourceGroupName, resourceName, cancellationToken: System.Threading.CancellationToken.None);

                    // Only the first account key is used to connect to the file service.
                    var key1 = prop.StorageAccountKeys.Key1;

                    // The file service's endpoints come from the storage setting.
                    CloudStorageAccount cStorageAccount = CloudStorageAccount.Parse(AzureSdkStandIn.Endpoints.StorageConnectionString(resourceName, key1));
                    CloudFileClient fileClient = cStorageAccount.CreateCloudFileClient();

                    DateTime _Statuson = new DateTime();
                    string strGeneratedon = String.Empty;

                    // The timestamp suffix is built once per account because it depends only on
                    // SessionIndex and Generatedon, not on the share.
                    if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                    {
                        DateTime _dtDateTime = Generatedon;

                        string dateString = _dtDateTime.ToString("yyyy-MM-dd HH:mm:ss");
                        // Formatting to seconds and parsing back drops fractional seconds, so the
                        // SQL branch stores whole seconds in the invariant "yyyy-MM-ddTHH:mm:ss"
                        // form.
                        _Statuson = Convert.ToDateTime(dateString, System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat);
                        strGeneratedon = "," + SessionIndex + ",'" + _Statuson.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                    }
                    else
                    {
                        // Outside SQL the timestamp keeps a space between date and time and is
                        // formatted with the current culture.
                        strGeneratedon = "," + SessionIndex + ",'" + Generatedon.ToString("yyyy-MM-dd HH:mm:ss") + "'";
                    }
                    // ListShares enumerates synchronously here, so each share, and the directory
                    // walk below it, blocks this async method.
                    foreach (CloudFileShare cloudshare in fileClient.ListShares())
                    {

                        int iShareFilesCount = 0;
                        // Despite the names, ProcessDirectory counts directories into the first
                        // counter and files into this one ([Directory Count], [File Count]).
                        int iShareFilesSize = 0;
                        // FetchAttributes loads the share properties from the service, which
                        // Properties.Quota is read from below.
                        cloudshare.FetchAttributes();

                        // The builder is shared across shares, so clearing it keeps a previous
                        // share's statement out of this one.
                        objSBsql.Clear();

                        // Values are appended in the order name, URI, quota, the two counters,
                        // account, resource group, subscription name and subscription ID, and that
                        // order has to match the column order in Fields.
                        objSBsql.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");
                        objSBsql.Append(ReplaceQuoteSqlite(cloudshare.Name) + ",");
                        objSBsql.Append(ReplaceQuoteSqlite(cloudshare.Uri.AbsoluteUri) + ",");

                        if (cloudshare.Properties.Quota.HasValue)
                        {
                            objSBsql.Append(cloudshare.Properties.Quota.Value + ",");
                        }
                        else
                        {
                            // A share with no quota set is stored as 0.
                            objSBsql.Append(0 + ",");
                        }

                        CloudFileDirectory rootDir = cloudshare.GetRootDirectoryReference();
                        // ProcessDirectory fills both counters by reference starting from the root
                        // directory, so they must start at zero for each share.
                        ProcessDirectory(rootDir, ref iShareFilesCount, ref iShareFilesSize);

                        objSBsql.Append(iShareFilesCount + ",");
                        objSBsql.Append(iShareFilesSize + ",");

                        objSBsql.Append(ReplaceQuoteSqlite(resourceName) + ",");
                        objSBsql.Append(ReplaceQuoteSqlite(resourceGroupName) + ",");

                        objSBsql.Append(ReplaceQuoteSqlite(kvpSubscriptionId.Value) + ",");
                        objSBsql.Append(ReplaceQuoteSqlite(kvpSubscriptionId.Key));
                        string strSql = objSBsql.ToString();
                        // TrimEnd removes any trailing close parentheses before the session index,
                        // timestamp and the one closing parenthesis are added.
                        strSql = strSql.TrimEnd(')');
                        strSql = strSql + strGeneratedon + ")";
                        ExecuteQuery(strSql, databaseObject, "GetResourceGroupFileShares");

                    }

                }

                // The finally block calls ExecuteDisposeQuery as well, so the database object is
                // also closed on the exception path.
                ExecuteDisposeQuery(databaseObject, "GetResourceGroupFileShares");
            }
            catch (Exception objExp)
            {
                LogService.WriteToLog(MODULE_NAME, "GetResourceGroupFileShares", objExp.Message);
            }
            finally
            {
                ExecuteDisposeQuery(databaseObject, "GetResourceGroupFileShares");
            }
        }

        /// <summary>
        /// This follows the same flow as the Resource Manager method but uses the classic storage
        /// management client, which needs only an account name to fetch keys.
        /// </summary>
        public async Task GetClassicFileSharesSummary(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            dynamic databaseObject = null;
            StringBuilder objSBsql = new StringBuilder();
            string _azurestoragename = "";
            string _locationname = "";
            try
            {
                await DisplayStatus.AppendProgressStatus("", "Checking the database connection");

                // The database object is opened in the outer try, so a failure here is logged with
                // the "- Main" suffix.
                databaseObject = GetObjectofDatabase(DatabaseName, "GetClassicFileShares");

                await DisplayStatus.AppendProgressStatus("", "Collecting Storage Accounts for the " + kvpSubscriptionId.Value + " Subscription");
                // The inner try wraps account and share collection, so its failures are logged
                // under the plain method name.
                try
                {
                    SubscriptionCloudCredentials credentials = new TokenCloudCredentials(kvpSubscriptionId.Key, accessToken);
                    Microsoft.WindowsAzure.Management.Storage.StorageManagementClient objStorageManagementClient = new Microsoft.WindowsAzure.Management.Storage.StorageManagementClient(credentials);

                    // The synchronous List call blocks the calling thread until all classic
                    // accounts have been returned.
                    var storageAccounts = objStorageManagementClient.StorageAccounts.List();

                    foreach (var account in storageAccounts)
                    {
                        if (DisplayStatus.IsCanceled == true)
                        {
                            break;
                        }

                        // GetKeys takes only the account name, because the classic API has no
                        // resource groups.
                        var prop = objStorageManagementClient.StorageAccounts.GetKeys(account.Name);
                        _azurestoragename = account.Name;
                        // The primary key plays the same role here as Key1 in the Resource Manager
                        // method.
                        var key1 = prop.PrimaryKey;

                        CloudStorageAccount cStorageAccount = CloudStorageAccount.Parse(AzureSdkStandIn.Endpoints.StorageConnectionString(_azurestoragename, key1));
                        CloudFileClient fileClient = cStorageAccount.CreateCloudFileClient();

                        String strGeneratedon = String.Empty;
                        if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                        {
                            DateTime _dtDateTime = Generatedon;

                            string dateString = _dtDateTime.ToString("yyyy-MM-dd HH:mm:ss");
                            // This parses back and reformats exactly like the Resource Manager
                            // method, so rows from both methods share the same timestamp format.
                            DateTime _Statuson = Convert.ToDateTime(dateString, System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat);
                            strGeneratedon = "," + SessionIndex + ",'" + _Statuson.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                        }
                        else
                        {
                            strGeneratedon = "," + SessionIndex + ",'" + Generatedon.ToString("yyyy-MM-dd HH:mm:ss") + "'";
                        }

                        foreach (CloudFileShare cloudshare in fileClient.ListShares())
                        {
                            int iShareFilesCount = 0;
                            int iShareFilesSize = 0;

                            // Attributes must be fetched before the quota is read below.
                            cloudshare.FetchAttributes();

                            objSBsql.Clear();
                            objSBsql.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");
                            objSBsql.Append(ReplaceQuoteSqlite(cloudshare.Name) + ",");
                            objSBsql.Append(ReplaceQuoteSqlite(cloudshare.Uri.AbsoluteUri) + ",");
                            if (cloudshare.Properties.Quota.HasValue)
                            {
                                objSBsql.Append(cloudshare.Properties.Quota.Value + ",");
                            }
                            else
                            {
                                objSBsql.Append(0 + ",");
                            }

                            CloudFileDirectory rootDir = cloudshare.GetRootDirectoryReference();
                            // The counters are reset for each share and filled by ProcessDirectory
                            // before they are appended.
                            ProcessDirectory(rootDir, ref iShareFilesCount, ref iShareFilesSize);

                            objSBsql.Append(iShareFilesCount + ",");
                            objSBsql.Append(iShareFilesSize + ",");
                            objSBsql.Append(ReplaceQuoteSqlite(_azurestoragename) + ",");
                            // Where the Resource Manager method stores the resource group, this
                            // column holds _locationname.
                            objSBsql.Append(ReplaceQuoteSqlite(_locationname) + ",");
                            objSBsql.Append(ReplaceQuoteSqlite(kvpSubscriptionId.Value) + ",");
                            objSBsql.Append(ReplaceQuoteSqlite(kvpSubscriptionId.Key));
                            string strSql = objSBsql.ToString();
                            strSql = strSql.TrimEnd(')');
                            strSql = strSql + strGeneratedon + ")";
                            ExecuteQuery(strSql, databaseObject, "GetClassicFileShares");

                        }

                    }
                    // This runs inside the inner try, so it is skipped when collection fails, and
                    // the outer finally then makes the dispose call.
                    ExecuteDisposeQuery(databaseObject, "GetClassicFileShares");

                }
                catch (Exception objExp)
                {
                    LogService.WriteToLog(MODULE_NAME, "GetClassicFileShares", objExp.Message);
                }

            }
            catch (Exception objExp)
            {
                LogService.WriteToLog(MODULE_NAME, "GetClassicFileShares - Main", objExp.Message);
            }
            finally
            {
                // This dispose call runs whichever try block failed, including when the database
                // object could not be created.
                ExecuteDisposeQuery(databaseObject, "GetClassicFileShares");
            }
        }
    }
}
