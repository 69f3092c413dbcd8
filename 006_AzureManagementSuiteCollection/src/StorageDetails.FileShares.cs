using Azure_Management_Suite_Common;
using Microsoft.Azure;
using Microsoft.Azure.Management.Storage;
using Microsoft.Azure.Management.Storage.Models;
 using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Storage.File;
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using static Azure_Management_Suite_Common.Common;

namespace Azure_Management_Suite_Collection
{
    public partial class StorageDetails : CommonClass
    {

        /// <summary>
        /// Resource Manager accounts are collected before classic ones, and the second call starts
        /// only after the first has finished.
        /// </summary>
        public async Task GetStorageFileShares(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            await GetResourceGroupFileShares(accessToken, kvpSubscriptionId);
            await GetClassicFileShares(accessToken, kvpSubscriptionId);
        }

        /// <summary>
        /// Writes one row per directory or per file of every share, for every storage account in
        /// the subscription. Any exception ends the whole subscription and is only logged.
        /// </summary>
        private async Task GetResourceGroupFileShares(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            dynamic db = null;
        	StringBuilder sbInsert = new StringBuilder();
            CancellationToken cancellationToken = default(CancellationToken);
        	string strResourceGroupName= "";
        	string strStorageAccountName = "";

            try
            {
                await DisplayStatus.AppendProgressStatus("", "Checking the database connection");
                // db stays null until this call returns, so the cleanup in finally can run with a
                // null db if this call throws.
                db = GetObjectofDatabase(DatabaseName, "GetAzureRmBlobStorage");

                await DisplayStatus.AppendProgressStatus("", "Collecting Storage Accounts for the " + kvpSubscriptionId.Value + " Subscription");
                var credential = new TokenCloudCredentials(kvpSubscriptionId.Key, accessToken);
                StorageManagementClient storageManagementClient = new StorageManagementClient(credential);
                StorageAccountListResponse storageAccountListResponse = await storageManagementClient.StorageAccounts.ListAsync(cancellationToken);

                foreach (StorageAccount account in storageAccountListResponse)
                {
                    // Cancellation is checked only between accounts, so an account already started
                    // is walked through all of its shares first.
                    if (DisplayStatus.IsCanceled)
                        return;
                    else
                    {
                        // The account Id carries the resource group, and the key listing below
                        // needs it together with the account name.
                        strResourceGroupName = GetDetailsFromID("resourceGroups", account.Id);
                        strStorageAccountName = account.Name;
						var keys = await storageManagementClient.StorageAccounts.ListKeysAsync(strResourceGroupName, strStorageAccountName, cancellationToken);
            			var key1 = keys.StorageAccountKeys.Key1;
						// The file client's endpoints come from the storage setting.
						var storageAccount = Microsoft.WindowsAzure.Storage.CloudStorageAccount.Parse(AzureSdkStandIn.Endpoints.StorageConnectionString(strStorageAccountName, key1));
						var fileClient = storageAccount.CreateCloudFileClient();
						string strGeneratedsedon = string.Empty;
						
						// For MsSql the timestamp is formatted, parsed back with the current
						// culture and then written in that culture's default form, so the stored
						// text depends on the machine's regional settings.
						if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
						{
							string dtvalue = Generatedon.ToString("yyyy-MM-dd HH:mm:ss");
							DateTime dt = Convert.ToDateTime(dtvalue, System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat);
							// Produces a fragment such as ",12,'<time>'". It is appended after the
							// subscription id in place of the closing parenthesis.
							strGeneratedsedon = "," + SessionIndex + ",'" + dt.ToString("yyyy-MM-dd'T'HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "'";
						}
						else
						{
							strGeneratedsedon = "," + SessionIndex + ",'" + Generatedon.ToString("yyyy-MM-dd HH:mm:ss")+ "'";
						}
						foreach (var share in fileClient.ListShares())
						{
							share.FetchAttributes();
							var rootDirectory = share.GetRootDirectoryReference();
								
							// Any other report name skips every share, so the account adds no
							// rows.
							if (ReportName == "File Shares and Directories")
							{
								List<FileShareDirectory> lstFileShareDirectory = new List<FileShareDirectory>(); 
								ProcessDirectoryDetails(rootDirectory, ref lstFileShareDirectory);
								
								foreach (FileShareDirectory fileshareDirectory in lstFileShareDirectory)
								{
									sbInsert.Clear();
									// The value order below has to match the column order in
									// Fields, followed by the session index and the recorded time.
									sbInsert.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");
									sbInsert.Append(ReplaceQuoteSqlite(share.Name) + ",");
									sbInsert.Append(ReplaceQuoteSqlite(fileshareDirectory.strDirectoryName) + ",");
									sbInsert.Append(ReplaceQuoteSqlite(fileshareDirectory.strDirectoryURL) + ",");
									sbInsert.Append(ReplaceQuoteSqlite(fileshareDirectory.LastModifiedDate.ToString("yyyy-MM-dd HH:mm:ss")) + ",");
									sbInsert.Append(ReplaceQuoteSqlite(strStorageAccountName) + ",");
									sbInsert.Append(ReplaceQuoteSqlite(strResourceGroupName) + ",");
									sbInsert.Append(ReplaceQuoteSqlite(kvpSubscriptionId.Value) + ",");
									sbInsert.Append(ReplaceQuoteSqlite(kvpSubscriptionId.Key));

									string sqlstmt = sbInsert.ToString();
									// The subscription id is the last value, so this removes the
									// closing parenthesis and any ")" characters at the end of
									// that value before the session fields are added.
									sqlstmt = sqlstmt.TrimEnd(')');
									sqlstmt += strGeneratedsedon +")";
										
									ExecuteQuery(sqlstmt, db, "GetResourceGroupFileShares");
								}
								lstFileShareDirectory.Clear();
							}
							else if (ReportName == "File Shares and Files")
							{
								List<FileDetails> lstFileDetails = new List<FileDetails>(); 
								ProcessFileDetails(rootDirectory, ref lstFileDetails);
								
								foreach (FileDetails fileDetails in lstFileDetails)
								{
									sbInsert.Clear();
									sbInsert.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");
									sbInsert.Append(ReplaceQuoteSqlite(share.Name) + ",");									
									sbInsert.Append(ReplaceQuoteSqlite(fileDetails.strFileName) + ",");
									sbInsert.Append(ReplaceQuoteSqlite(fileDetails.strFileURL) + ",");
									// The size is written as a bare number without quoting.
									sbInsert.Append(fileDetails.iSize + ",");
									sbInsert.Append(ReplaceQuoteSqlite(fileDetails.strContentType) + ",");
									sbInsert.Append(ReplaceQuoteSqlite(fileDetails.LastModifiedDate.ToString("yyyy-MM-dd HH:mm:ss")) + ",");
									sbInsert.Append(ReplaceQuoteSqlite(strStorageAccountName) + ",");
									sbInsert.Append(ReplaceQuoteSqlite(strResourceGroupName) + ",");
									sbInsert.Append(ReplaceQuoteSqlite(kvpSubscriptionId.Value) + ",");
									sbInsert.Append(ReplaceQuoteSqlite(kvpSubscriptionId.Key));
									
									string sqlstmt = sbInsert.ToString();
									sqlstmt = sqlstmt.TrimEnd(')');
									sqlstmt += strGeneratedsedon +")";
										
									ExecuteQuery(sqlstmt, db, "GetResourceGroupFileShares");
								}
								lstFileDetails.Clear();
							}
						}		
                    }
                }
                // The connection is disposed here after a normal run and again in finally, so
                // ExecuteDisposeQuery runs twice on success and must handle that.
                ExecuteDisposeQuery(db, "GetResourceGroupFileShares");
            }
            catch (Exception ex)
            {
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(MODULE_NAME, "GetResourceGroupFileShares", new string[] { ex.Message });
            }
            finally
            {
                ExecuteDisposeQuery(db, "GetResourceGroupFileShares");
            }
        }
    }
}
