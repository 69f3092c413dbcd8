/*
 * Walks every storage account in one subscription, through the resource-manager API in
 * GetAzureRmBlobStorage or the classic service-management API in GetClassicBlobStorage, and
 * records each blob as a row in a database table. For each account it fetches an access key, opens
 * a blob client, lists the containers and collects their items with ProcessDirectoryBlobs. Each
 * non-directory item becomes an INSERT built from subscription, account and container columns plus
 * the GetBlobDetails output, followed by the session index and the generation time. Both methods
 * share one database handle from GetObjectofDatabase, check DisplayStatus.IsCanceled between
 * accounts, and log exceptions instead of rethrowing them.
 */
using Azure_Management_Suite_Common;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Azure;
using Microsoft.Azure.Management.Storage;
using Microsoft.Azure.Management.Storage.Models;
using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Storage.Blob;

namespace Azure_Management_Suite_Collection
{
	public partial class StorageDetails : CommonClass
	{
		public async Task GetAzureRmBlobStorage(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
		{
			// The handle is declared before the try so that the finally block can dispose it even
			// when opening it fails.
			dynamic obj = null;
			StringBuilder stringBuilder = new StringBuilder();
			string resourceGroupName = "";
			string storageAccountName = "";
			try
			{
				await DisplayStatus.AppendProgressStatus("", "Checking the database connection");
				obj = base.GetObjectofDatabase(DatabaseName, "GetAzureRmBlobStorage");
				await DisplayStatus.AppendProgressStatus("", "Collecting Storage Accounts for the " + kvpSubscriptionId.Value + " Subscription");
				TokenCloudCredentials tokenCloudCredentials = new TokenCloudCredentials(kvpSubscriptionId.Key, accessToken);
				StorageManagementClient storageManagementClient = new StorageManagementClient(tokenCloudCredentials);
				foreach (StorageAccount storageAccount in (await storageManagementClient.StorageAccounts.ListAsync(default(CancellationToken))))
				{
					// Cancellation is checked once per account, so a running account's containers
					// finish first; the return skips the dispose call below, but the finally block
					// still runs.
					if (DisplayStatus.IsCanceled)
					{
						return;
					}
					// Resource-manager accounts carry their resource group only inside the
					// resource ID, and the key lookup on the next line needs both names.
					resourceGroupName = base.GetDetailsFromID("resourceGroups", storageAccount.Id);
					storageAccountName = storageAccount.Name;
					// Only Key1 is used to authenticate the blob client.
					string key = (await storageManagementClient.StorageAccounts.ListKeysAsync(resourceGroupName, storageAccountName, default(CancellationToken))).StorageAccountKeys.Key1;
					foreach (CloudBlobContainer cloudBlobContainer in Microsoft.WindowsAzure.Storage.CloudStorageAccount.Parse(AzureSdkStandIn.Endpoints.StorageConnectionString(storageAccountName, key)).CreateCloudBlobClient().ListContainers(null, ContainerListingDetails.None))
					{
						List<IListBlobItem> list = new List<IListBlobItem>();
						// The list is filled through the ref parameter and may hold directory
						// entries as well as blobs; directories are filtered out below.
						ProcessDirectoryBlobs(cloudBlobContainer, ref list);
						foreach (IListBlobItem listBlobItem in list)
						{
							string sessionValues = string.Empty;
							if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
							{
								string s = Generatedon.ToString("yyyy-MM-dd HH:mm:ss");
								// The round trip through a string drops sub-second precision; the
								// value is then written in the invariant yyyy-MM-dd'T'HH:mm:ss
								// form and quoted, so the SQL literal doesn't depend on the
								// machine's culture.
								DateTime dateTime = Convert.ToDateTime(s, CultureInfo.CurrentCulture.DateTimeFormat);
								sessionValues = string.Concat(new object[]
								{
									",", SessionIndex, ",'",
									dateTime.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture), "'"
								});
							}
							else
							{
								// For the non-SQL backend the timestamp keeps the space-separated
								// form and is passed through ReplaceQuoteSqlite instead of being
								// wrapped in quotes here.
								sessionValues = string.Concat(new object[]
								{
									",", SessionIndex, ",",
									base.ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"))
								});
							}
							// One builder is reused for every item, so it must be emptied before
							// each INSERT.
							stringBuilder.Clear();
							// The comparison is on the exact runtime type, so only items that are
							// exactly CloudBlobDirectory are skipped.
							if (listBlobItem.GetType() != typeof(CloudBlobDirectory))
							{
								// Each appended value must line up with the order of the columns
								// in Fields, with the two session columns added at the end.
								stringBuilder.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");
								stringBuilder.Append(base.ReplaceQuoteSqlite(kvpSubscriptionId.Value) + ",");
								stringBuilder.Append(base.ReplaceQuoteSqlite(kvpSubscriptionId.Key) + ",");
								stringBuilder.Append(base.ReplaceQuoteSqlite(resourceGroupName) + ",");
								stringBuilder.Append(base.ReplaceQuoteSqlite(storageAccountName) + ",");
								stringBuilder.Append(base.ReplaceQuoteSqlite(storageAccount.Location) + ",");
								stringBuilder.Append(base.ReplaceQuoteSqlite(cloudBlobContainer.Name) + ",");
								stringBuilder.Append(base.ReplaceQuoteSqlite(cloudBlobContainer.Uri.AbsolutePath) + ",");
								GetBlobDetails(listBlobItem, ref stringBuilder);
								string query = stringBuilder.ToString();
								// TrimEnd strips every trailing ')' from the statement, not just
								// one. For a statement ending "...,'x')" and session index 5, the
								// result is "...,'x'" + ",5,'<time>'" + ")".
								query = query.TrimEnd(new char[] { ')' });
								query = string.Concat(query, sessionValues, ")");
								ExecuteQuery(query, obj, "GetAzureRmBlobStorage");
							}
						}
					}
				}
				ExecuteDisposeQuery(obj, "GetAzureRmBlobStorage");
			}
			catch (Exception ex)
			{
				// Only the message is logged and the exception is swallowed, so the caller's
				// awaited task completes normally even when collection stops partway.
				Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(StorageDetails.MODULE_NAME, "GetAzureRmBlobStorage", new string[] { ex.Message });
			}
			finally
			{
				// This runs on every exit path, including the cancellation return and after a
				// logged exception.
				ExecuteDisposeQuery(obj, "GetAzureRmBlobStorage");
			}
		}

		public async Task GetClassicBlobStorage(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
		{
			StringBuilder stringBuilder = new StringBuilder();
			dynamic obj = null;
			try
			{
				await DisplayStatus.AppendProgressStatus("", "Checking the database connection");
				obj = base.GetObjectofDatabase(DatabaseName, "GetClassicBlobStorage");
				await DisplayStatus.AppendProgressStatus("", "Collecting Storage Accounts for the " + kvpSubscriptionId.Value + " Subscription");
				// The inner try catches failures in the account, key and blob calls, so the outer
				// catch sees only the status and database-setup errors.
				try
				{
					SubscriptionCloudCredentials subscriptionCloudCredentials = new TokenCloudCredentials(kvpSubscriptionId.Key, accessToken);
					Microsoft.WindowsAzure.Management.Storage.StorageManagementClient storageManagementClient = new Microsoft.WindowsAzure.Management.Storage.StorageManagementClient(subscriptionCloudCredentials);
					foreach (Microsoft.WindowsAzure.Management.Storage.Models.StorageAccount storageAccount in Microsoft.WindowsAzure.Management.Storage.StorageAccountOperationsExtensions.List(storageManagementClient.StorageAccounts))
					{
						if (DisplayStatus.IsCanceled)
						{
							return;
						}
						// Classic accounts are looked up by name alone, with no resource group,
						// and only the primary key is used.
						Microsoft.WindowsAzure.Management.Storage.Models.StorageAccountGetKeysResponse storageAccountGetKeysResponse = Microsoft.WindowsAzure.Management.Storage.StorageAccountOperationsExtensions.GetKeys(storageManagementClient.StorageAccounts, storageAccount.Name);
						string storageAccountName = storageAccount.Name;
						string primaryKey = storageAccountGetKeysResponse.PrimaryKey;
						CloudStorageAccount cloudStorageAccount = CloudStorageAccount.Parse(AzureSdkStandIn.Endpoints.StorageConnectionString(storageAccountName, primaryKey));
						Microsoft.WindowsAzure.Storage.Blob.CloudBlobClient cloudBlobClient = cloudStorageAccount.CreateCloudBlobClient();
						foreach (CloudBlobContainer cloudBlobContainer in cloudBlobClient.ListContainers(null, ContainerListingDetails.None))
						{
							List<IListBlobItem> list = new List<IListBlobItem>();
							ProcessDirectoryBlobs(cloudBlobContainer, ref list);
							foreach (IListBlobItem listBlobItem in list)
							{
								string sessionValues = string.Empty;
								if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
								{
									string s = Generatedon.ToString("yyyy-MM-dd HH:mm:ss");
									DateTime dateTime = Convert.ToDateTime(s, CultureInfo.CurrentCulture.DateTimeFormat);
									sessionValues = string.Concat(new object[]
									{
										",", SessionIndex, ",'",
										dateTime.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture), "'"
									});
								}
								else
								{
									// This differs from the resource-manager method: the timestamp
									// is wrapped in literal quotes rather than passed through
									// ReplaceQuoteSqlite.
									sessionValues = string.Concat(new object[]
									{
										",", SessionIndex, ",'",
										Generatedon.ToString("yyyy-MM-dd HH:mm:ss"), "'"
									});
								}
								if (listBlobItem.GetType() != typeof(CloudBlobDirectory))
								{
									stringBuilder.Clear();
									stringBuilder.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");
									stringBuilder.Append(base.ReplaceQuoteSqlite(kvpSubscriptionId.Value) + ",");
									stringBuilder.Append(base.ReplaceQuoteSqlite(kvpSubscriptionId.Key) + ",");
									// Classic accounts have no resource group, so a single space
									// fills that column to keep the values in the same position as
									// in Fields.
									stringBuilder.Append(base.ReplaceQuoteSqlite(" ") + ",");
									stringBuilder.Append(base.ReplaceQuoteSqlite(storageAccountName) + ",");
									// The classic model exposes the location under Properties
									// instead of on the account itself.
									stringBuilder.Append(base.ReplaceQuoteSqlite(storageAccount.Properties.Location) + ",");
									stringBuilder.Append(base.ReplaceQuoteSqlite(cloudBlobContainer.Name) + ",");
									stringBuilder.Append(base.ReplaceQuoteSqlite(cloudBlobContainer.Uri.AbsolutePath) + ",");
									GetBlobDetails(listBlobItem, ref stringBuilder);
									string query = stringBuilder.ToString();
									query = query.TrimEnd(new char[] { ')' });
									query = string.Concat(query, sessionValues, ")");
									ExecuteQuery(query, obj, "GetClassicBlobStorage");
								}
							}
						}
					}
					ExecuteDisposeQuery(obj, "GetClassicBlobStorage");
				}
				catch (Exception ex)
				{
					Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(StorageDetails.MODULE_NAME, "GetClassicBlobStorage", new string[] { ex.Message });
				}
			}
			catch (Exception ex2)
			{
				// Errors raised before the inner try, such as failures in the status update or in
				// opening the database, end up here.
				Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(StorageDetails.MODULE_NAME, "GetClassicBlobStorage", new string[] { ex2.Message });
			}
			finally
			{
				ExecuteDisposeQuery(obj, "GetClassicBlobStorage");
			}
		}
	}
}
