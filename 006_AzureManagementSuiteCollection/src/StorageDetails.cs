/*
 * Collects an inventory of Azure storage into a SQLite database: managed disks, storage accounts,
 * and the blobs, queues and tables of the storage account behind the shared storage credential.
 * ProcessSubscriptions runs the stages in order. The blob, queue and table reports append text
 * rows to a StringBuilder, turn them into a DataTable with the report generator, stamp the
 * credential and subscription name on each row, and pass the table with an INSERT statement to
 * SQLBulkResult. Disks and storage accounts are inserted one row at a time over their own SQLite
 * connections, binding SessionIndex and Generatedon. The shared credentials _CredentialVMOne and
 * _CredentialStorageOne are re-initialized by each stage before their clients are used, and the
 * file-share helpers walk directory trees recursively into counters or lists.
 */
using Microsoft.WindowsAzure.Management;
using Microsoft.WindowsAzure.Management.Compute;
using Microsoft.WindowsAzure.Management.Compute.Models;
using Microsoft.WindowsAzure.Management.Network;
using Microsoft.WindowsAzure.Management.Sql;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Globalization;
using System.Linq;
using Microsoft.Azure.Insights;
using Microsoft.Azure.Insights.Models;
using Microsoft.Azure.Management.Authorization;
using Microsoft.Azure.Management.Authorization.Models;
using Microsoft.Azure.Management.Network;
using Microsoft.Azure.Management.Network.Models;
using Microsoft.Rest;
using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Storage.Blob;
using Microsoft.WindowsAzure.Storage.File;
using Microsoft.WindowsAzure.Storage.Queue;
using Pelvera.Enterprise.Services.Logging;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json;

#pragma warning disable 1591

namespace Azure_Management_Suite_Collection
{
    public partial class StorageDetails : CommonClass
    {
        /// <summary>
        /// Module label passed as the first argument of every LogService.WriteToLog call in this
        /// class, so all of its log entries are grouped under one name.
        /// </summary>
        public const string MODULE_NAME = "Storage - Collection";
        /// <summary>
        /// The client id goes into every StorageDetailsConfiguration built here, together with the
        /// inherited credential name, base address, tenant name and the Application Insights keys.
        /// </summary>
        public string clientId;
        public Uri redirectClientUri;
        public string WebAppURL;
        public string strBaseAddress;
        public string strTenantName;
        /// <summary>
        /// Passed with clientId to each StorageDetailsConfiguration constructor; no other code in
        /// this class reads it.
        /// </summary>
        public string clientSecret;

        /// <summary>
        /// SQLite file path. The disk and storage-account inserts open "Data Source=" plus this
        /// value, and GetSessionIndex reads the current highest session from the same database.
        /// </summary>
        public string DatabaseName;
        public string Fields;
        /// <summary>
        /// Table whose highest [Session Index] GetSessionIndex looks up. It is concatenated
        /// straight into the SQL text, so it must be a valid table name as written.
        /// </summary>
        public string TableName;
        /// <summary>
        /// Timestamp bound as [Generated On] on every disk and storage-account row, so all rows
        /// written by one run carry the same value.
        /// </summary>
        public DateTime Generatedon;
        /// <summary>
        /// Run number bound as [Session Index] on every inserted row; GetSessionIndex sets it to
        /// one past the stored maximum.
        /// </summary>
        public int SessionIndex;

        public string ReportName { get; set; }
        public string TabName { get; set; }

        /// <summary>
        /// Awaits GetStorageDetails and turns any exception into a log entry holding only the
        /// message, so a collection failure never reaches Collect's caller.
        /// </summary>
        private async Task PrepareReport()
        {
            try
            {
                await GetStorageDetails();
            }
            catch (Exception ex)
            {
                // Only ex.Message is logged, so the stack trace and any inner exception are lost.
                LogService.WriteToLog(MODULE_NAME, "PrepareReport", ex.Message);
            }
        }

        /// <summary>
        /// Public entry point. Callers can await completion but never see a collection exception,
        /// because PrepareReport logs and swallows them.
        /// </summary>
        public async Task Collect()
        {
            await PrepareReport();
        }

        /// <summary>
        /// Sets SessionIndex to the largest [Session Index] stored in TableName plus one, so a new
        /// run is numbered after every stored run. For example, a stored maximum of 7 gives
        /// SessionIndex 8.
        /// </summary>
        private void GetSessionIndex()
        {
            int iIndex = 0;
            iIndex = GetMaxSessionIndex(DatabaseName, "SELECT MAX([Session Index]) FROM " + TableName);
            iIndex += 1;
            SessionIndex = iIndex;
        }

        /// <summary>
        /// Runs the collection stages in a fixed order: blob, queue and table reports, then disks
        /// for each _WarDictionary entry, then storage accounts for each entry. The defCont
        /// counters are bumped before each stage and once at the end. Nothing here catches
        /// exceptions, so one thrown by either CloudInitializer call ends the remaining stages.
        /// </summary>
        private async Task ProcessSubscriptions()
        {
            defCont.SubscriptionWCON += 1;
            // Only the single _kvpSubscription pair is used for the blob, queue and table reports.
            // The disk and account stages below go through every _WarDictionary entry.
            await GetConnectionStrings(_AuthorityToken, _kvpSubscription);

            defCont.SubscriptionDiskV += 1;
            // The VM credential is initialized here, and again for each _WarDictionary entry in
            // GetOSDisks, so each entry's disks come from its own subscription.
            await _CredentialVMOne.CloudInitializer();
            // Each entry's Key is used as the subscription id and its Value as the subscription
            // name written into the Subscription column.
            foreach (KeyValuePair<string, string> kvpSubscriptionId in _WarDictionary)
            {
                await DisksWCON(_AuthorityToken, kvpSubscriptionId);
            }

            defCont.SubscriptionStorageV += 1;
            // The storage credential is initialized again here, before the storage-account loop,
            // and for each subscription in GetStorageAccounts, so each lists its own accounts.
            await _CredentialStorageOne.CloudInitializer();
            foreach (KeyValuePair<string, string> kvpSubscriptionId in _WarDictionary)
            {
                await StorageWCON(_AuthorityToken, kvpSubscriptionId);
            }

            defCont.SubInsightsV += 1;
        }

        /// <summary>
        /// The work is DeploymentStorageWCON's three blob reports, followed by SqlDatabaseWCON's
        /// queue and table reports. The configuration objects built first stay local to this
        /// method.
        /// </summary>
        private async Task GetConnectionStrings(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            StorageDetailsConfiguration WCONSecondary = null;
            WCONSecondary = new StorageDetailsConfiguration(_strCredentialName, _strBaseAddress, _strTenantName, clientId, clientSecret,
                                    this.AppInsightsActKey, this.AppInsightsInstKey, this.AppInsightsAPIKey);
            WCONSecondary.listProductionWCON = new List<StorageDetailsProductionServers>();
            WCONSecondary.listNonProdWCON = new List<StorageDetailsNonProductionServers>();

            StorageDetailsConfiguration liveProdWCON = new StorageDetailsConfiguration();
            liveProdWCON.listProductionWCON = new List<StorageDetailsProductionServers>();
            liveProdWCON.listNonProdWCON = new List<StorageDetailsNonProductionServers>();

            WCONSecondary.SubscriptionName = kvpSubscriptionId.Value;
            WCONSecondary.SubscriptionID = kvpSubscriptionId.Key;
            // Blob reports must finish before the queue and table reports start, because both
            // steps re-initialize the shared _CredentialStorageOne.
            await DeploymentStorageWCON(accessToken, kvpSubscriptionId);

            await SqlDatabaseWCON(accessToken, kvpSubscriptionId);
        }

        /// <summary>
        /// Runs the page, block and append blob reports one after another for the subscription.
        /// Each report catches and logs its own exceptions, so a failure in one does not stop the
        /// next.
        /// </summary>
        private async Task DeploymentStorageWCON(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            StorageDetailsConfiguration objWCON = null;
            objWCON = new StorageDetailsConfiguration(_strCredentialName, _strBaseAddress, _strTenantName, clientId, clientSecret,
                                    this.AppInsightsActKey, this.AppInsightsInstKey, this.AppInsightsAPIKey);
            objWCON.listProductionWCON = new List<StorageDetailsProductionServers>();
            objWCON.listNonProdWCON = new List<StorageDetailsNonProductionServers>();

            StorageDetailsConfiguration objProdWCON = null;
            objProdWCON = new StorageDetailsConfiguration(_strCredentialName, _strBaseAddress, _strTenantName, clientId, clientSecret,
                                    this.AppInsightsActKey, this.AppInsightsInstKey, this.AppInsightsAPIKey);
            objProdWCON.listProductionWCON = new List<StorageDetailsProductionServers>();
            objProdWCON.listNonProdWCON = new List<StorageDetailsNonProductionServers>();

            objWCON.SubscriptionName = kvpSubscriptionId.Value;
            objWCON.SubscriptionID = kvpSubscriptionId.Key;

            // The page, block and append reports each walk every container and hand only items of
            // their own blob type to GetBlobDetails, so each blob is collected by one report.
            await GenerateCloudPageBlobReport(accessToken, kvpSubscriptionId);

            await GenerateCloudBlockBlobReport(accessToken, kvpSubscriptionId);

            await GenerateCloudAppendBlobReport(accessToken, kvpSubscriptionId);
        }

        /// <summary>
        /// Flattens a container's listing into listLocation. Every item is added, and each
        /// directory is immediately followed by its contents, so the list is depth-first with each
        /// directory ahead of its children. This top level has no catch of its own.
        /// </summary>
        private void ProcessDirectoryBlobs(CloudBlobContainer currentLocation, ref List<IListBlobItem> listLocation)
        {
            CloudBlobDirectory directory;
            // ListBlobs with no arguments lists one level hierarchically, so virtual directories
            // come back as CloudBlobDirectory items and have to be walked by hand.
            foreach (IListBlobItem item in currentLocation.ListBlobs())
            {
                listLocation.Add(item);

                // GetType() equality matches only the exact CloudBlobDirectory type; a subclass
                // would be added but not descended into.
                if (item.GetType() == typeof(CloudBlobDirectory))
                {
                    directory = item as CloudBlobDirectory;
                    ProcessDirectoryBlobContainerDirs(directory, ref listLocation);
                }
            }
        }

        /// <summary>
        /// Recursive step for one virtual directory. A listing failure at any depth is logged under
        /// "ProcessDirectoryBlobs" and ends only that directory's walk. Items already added stay,
        /// and the caller's loop carries on with its next item.
        /// </summary>
        private void ProcessDirectoryBlobContainerDirs(CloudBlobDirectory currentLocation, ref List<IListBlobItem> listLocation)
        {
            try
            {
                CloudBlobDirectory directory;
                foreach (IListBlobItem item in currentLocation.ListBlobs(false))
                {
                    listLocation.Add(item);

                    if (item.GetType() == typeof(CloudBlobDirectory))
                    {
                        directory = item as CloudBlobDirectory;
                        ProcessDirectoryBlobContainerDirs(directory, ref listLocation);
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "ProcessDirectoryBlobs", ex.Message);
            }
        }

        /// <summary>
        /// Builds page-blob rows for one subscription. It runs only when the subscription id is
        /// found in _listAuthorizedSubscriptions under StorageSubscriptionComparer, using 3 as the
        /// third constructor argument. Matching blobs become text rows, then a DataTable stamped
        /// with credential and subscription, then a bulk insert into CloudStorage_Tab_StorageBlobs.
        /// Any exception is logged and ends this report only.
        /// </summary>
        private async Task GenerateCloudPageBlobReport(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            StringBuilder BlobPageSB = new StringBuilder();
            prilevel.Components.Report.Generator reportGenerator = new prilevel.Components.Report.Generator();
            System.Data.DataTable blobReportTable = new System.Data.DataTable();
            string strSQL = "";

            try
            {
                if (_listAuthorizedSubscriptions.Contains(new StorageSubscriptionVariables(kvpSubscriptionId.Key, "", 3, ""), new StorageSubscriptionComparer()))
                {
                    // The shared storage credential is re-initialized before each report. The
                    // second constructor argument, true, makes the account use HTTPS endpoints.
                    await _CredentialStorageOne.CloudInitializer();
                    CloudStorageAccount storageAccount = new CloudStorageAccount(_CredentialStorageOne.storageCre, true);
                    CloudBlobClient blobClient = storageAccount.CreateCloudBlobClient();
                    // The token stays at its default null and is not reassigned anywhere in the
                    // loop, so the do-while body runs once. That pass lists containers from a
                    // single ListContainersSegmentedAsync call started with a null token.
                    BlobContinuationToken blobContinuationToken = default(BlobContinuationToken);
                    string connectionInformation = "";
                    string strContainerName = "";
                    BlobProperties blobProperties;
                    BlobContainerPermissions permissions;
                    string publicAccess = "";

                    do
                    {
                        // Only the first segment of the container listing is read. When it is
                        // empty, nothing is appended and the generated table is built from an
                        // empty string.
                        IEnumerable<CloudBlobContainer> blobResponse = (await blobClient.ListContainersSegmentedAsync(null)).Results;
                        if (blobResponse.Count<CloudBlobContainer>() > 0)
                        {
                            List<CloudStorageBlobItem> listStorageBlobItems = new List<CloudStorageBlobItem>();

                            foreach (CloudBlobContainer blobContainer in blobResponse)
                            {
                                // publicAccess starts as "private" for each container. It changes
                                // to "blob" or "container" when the lowercased PublicAccess enum
                                // name matches; any other name keeps "private".
                                publicAccess = "private";

                                // One permissions request is made per container, before its blobs
                                // are listed.
                                permissions = await blobContainer.GetPermissionsAsync();
                                if (permissions.PublicAccess.ToString().ToLower().Equals("blob"))
                                {
                                    publicAccess = "blob";
                                }
                                else if (permissions.PublicAccess.ToString().ToLower().Equals("container"))
                                {
                                    publicAccess = "container";
                                }

                                // Lists one level of the container (flat listing off, no extra
                                // details), so blobs inside virtual directories are not reached by
                                // this loop.
                                foreach (IListBlobItem item in blobContainer.ListBlobs(null, false, BlobListingDetails.None, null, null))
                                {
                                    if (item.GetType() == typeof(CloudPageBlob))
                                    {
                                        // The shared StringBuilder gets one row per matching blob.
                                        // A blob whose writer throws adds nothing, because each
                                        // writer reads every property before its first Append.
                                        GetBlobDetails(item, ref BlobPageSB);
                                    }
                                }
                            }
                        }
                    } while (blobContinuationToken != null);

                    // The rows, each ending in ")" instead of a comma, are parsed into a DataTable
                    // by the report generator.
                    blobReportTable = await reportGenerator.GenerateDataTableFromCSV(BlobPageSB.ToString());
                    string strFieldCredential = this._strCredentialName;
                    string strFieldSub = kvpSubscriptionId.Value;

                    // An empty table means no insert. Otherwise every row gets the credential name
                    // in "C.Name" and the subscription display name (the pair's Value) in
                    // "Subscription", so the generated table must have those columns.
                    if (blobReportTable.Rows.Count > 0)
                    {
                        foreach (DataRow itemRow in blobReportTable.Rows)
                        {
                            itemRow["C.Name"] = strFieldCredential;
                            itemRow["Subscription"] = strFieldSub;
                        }

                        // SQLBulkResult receives the table and this statement, which has one
                        // colon-prefixed placeholder for each listed column.
                        strSQL = "INSERT INTO CloudStorage_Tab_StorageBlobs "
                            + "([Credential],[Subscription],[Container],[Name],[Type],[Size],[Created Date],[Session Index],[Generated On]) VALUES (:Credential,:Subscription,:Container,:Name,:Type,:Size,:CreatedDate,:SessionIndex,:GeneratedOn)";
                        await SQLBulkResult(blobReportTable, strSQL);
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GenerateCloudPageBlobReport", ex.Message);
            }
        }

        /// <summary>
        /// Same flow as the page-blob report, but keeps only exact CloudBlockBlob items. Rows go to
        /// the same CloudStorage_Tab_StorageBlobs table, and failures are logged under this
        /// method's name.
        /// </summary>
        private async Task GenerateCloudBlockBlobReport(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            StringBuilder BlobBlockSB = new StringBuilder();
            prilevel.Components.Report.Generator reportGenerator = new prilevel.Components.Report.Generator();
            System.Data.DataTable blobReportTable = new System.Data.DataTable();
            string strSQL = "";

            try
            {
                // Same authorization check as the page report, again with 3 as the third argument.
                if (_listAuthorizedSubscriptions.Contains(new StorageSubscriptionVariables(kvpSubscriptionId.Key, "", 3, ""), new StorageSubscriptionComparer()))
                {
                    await _CredentialStorageOne.CloudInitializer();
                    CloudStorageAccount storageAccount = new CloudStorageAccount(_CredentialStorageOne.storageCre, true);
                    CloudBlobClient blobClient = storageAccount.CreateCloudBlobClient();
                    BlobContinuationToken blobContinuationToken = default(BlobContinuationToken);
                    string connectionInformation = "";
                    string strContainerName = "";
                    BlobProperties blobProperties;
                    BlobContainerPermissions permissions;
                    string publicAccess = "";

                    do
                    {
                        // As in the page report, the loop makes one pass over a single segment of
                        // containers.
                        IEnumerable<CloudBlobContainer> blobResponse = (await blobClient.ListContainersSegmentedAsync(null)).Results;
                        if (blobResponse.Count<CloudBlobContainer>() > 0)
                        {
                            List<CloudStorageBlobItem> listStorageBlobItems = new List<CloudStorageBlobItem>();

                            foreach (CloudBlobContainer blobContainer in blobResponse)
                            {
                                publicAccess = "private";

                                permissions = await blobContainer.GetPermissionsAsync();
                                if (permissions.PublicAccess.ToString().ToLower().Equals("blob"))
                                {
                                    publicAccess = "blob";
                                }
                                else if (permissions.PublicAccess.ToString().ToLower().Equals("container"))
                                {
                                    publicAccess = "container";
                                }

                                foreach (IListBlobItem item in blobContainer.ListBlobs(null, false, BlobListingDetails.None, null, null))
                                {
                                    // Because of the exact type match, page and append blobs in
                                    // the same listing are left to their own reports, and no blob
                                    // is written twice across the three.
                                    if (item.GetType() == typeof(CloudBlockBlob))
                                    {
                                        GetBlobDetails(item, ref BlobBlockSB);
                                    }
                                }
                            }
                        }
                    } while (blobContinuationToken != null);

                    blobReportTable = await reportGenerator.GenerateDataTableFromCSV(BlobBlockSB.ToString());
                    string strFieldCredential = this._strCredentialName;
                    string strFieldSub = kvpSubscriptionId.Value;
                    
                    if (blobReportTable.Rows.Count > 0)
                    {
                        foreach (DataRow itemRow in blobReportTable.Rows)
                        {
                            itemRow["C.Name"] = strFieldCredential;
                            itemRow["Subscription"] = strFieldSub;
                        }

                        strSQL = "INSERT INTO CloudStorage_Tab_StorageBlobs "
                            + "([Credential],[Subscription],[Container],[Name],[Type],[Size],[Created Date],[Session Index],[Generated On]) VALUES (:Credential,:Subscription,:Container,:Name,:Type,:Size,:CreatedDate,:SessionIndex,:GeneratedOn)";
                        await SQLBulkResult(blobReportTable, strSQL);
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GenerateCloudBlockBlobReport", ex.Message);
            }
        }

        /// <summary>
        /// Same flow as the page and block reports, keeping only exact CloudAppendBlob items and
        /// inserting into CloudStorage_Tab_StorageBlobs.
        /// </summary>
        private async Task GenerateCloudAppendBlobReport(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            StringBuilder BlobAppendSB = new StringBuilder();
            prilevel.Components.Report.Generator reportGenerator = new prilevel.Components.Report.Generator();
            System.Data.DataTable blobReportTable = new System.Data.DataTable();
            string strSQL = "";

            try
            {
                if (_listAuthorizedSubscriptions.Contains(new StorageSubscriptionVariables(kvpSubscriptionId.Key, "", 3, ""), new StorageSubscriptionComparer()))
                {
                    await _CredentialStorageOne.CloudInitializer();
                    CloudStorageAccount storageAccount = new CloudStorageAccount(_CredentialStorageOne.storageCre, true);
                    CloudBlobClient blobClient = storageAccount.CreateCloudBlobClient();
                    BlobContinuationToken blobContinuationToken = default(BlobContinuationToken);
                    string connectionInformation = "";
                    string strContainerName = "";
                    BlobProperties blobProperties;
                    BlobContainerPermissions permissions;
                    string publicAccess = "";

                    do
                    {
                        IEnumerable<CloudBlobContainer> blobResponse = (await blobClient.ListContainersSegmentedAsync(null)).Results;
                        if (blobResponse.Count<CloudBlobContainer>() > 0)
                        {
                            List<CloudStorageBlobItem> listStorageBlobItems = new List<CloudStorageBlobItem>();

                            foreach (CloudBlobContainer blobContainer in blobResponse)
                            {
                                publicAccess = "private";

                                permissions = await blobContainer.GetPermissionsAsync();
                                if (permissions.PublicAccess.ToString().ToLower().Equals("blob"))
                                {
                                    publicAccess = "blob";
                                }
                                else if (permissions.PublicAccess.ToString().ToLower().Equals("container"))
                                {
                                    publicAccess = "container";
                                }

                                foreach (IListBlobItem item in blobContainer.ListBlobs(null, false, BlobListingDetails.None, null, null))
                                {
                                    // Only CloudAppendBlob instances reach GetBlobDetails from
                                    // this report.
                                    if (item.GetType() == typeof(CloudAppendBlob))
                                    {
                                        GetBlobDetails(item, ref BlobAppendSB);
                                    }

                                }
                            }
                        }
                    } while (blobContinuationToken != null);

                    // As with the other blob reports, an empty StringBuilder still goes through
                    // the generator, and the insert depends on the row count that comes back.
                    blobReportTable = await reportGenerator.GenerateDataTableFromCSV(BlobAppendSB.ToString());
                    string strFieldCredential = this._strCredentialName;
                    string strFieldSub = kvpSubscriptionId.Value;

                    if (blobReportTable.Rows.Count > 0)
                    {
                        foreach (DataRow itemRow in blobReportTable.Rows)
                        {
                            itemRow["C.Name"] = strFieldCredential;
                            itemRow["Subscription"] = strFieldSub;
                        }

                        strSQL = "INSERT INTO CloudStorage_Tab_StorageBlobs "
                            + "([Credential],[Subscription],[Container],[Name],[Type],[Size],[Created Date],[Session Index],[Generated On]) VALUES (:Credential,:Subscription,:Container,:Name,:Type,:Size,:CreatedDate,:SessionIndex,:GeneratedOn)";
                        await SQLBulkResult(blobReportTable, strSQL);
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GenerateCloudAppendBlobReport", ex.Message);
            }
        }

        /// <summary>
        /// Dispatches on the exact runtime type to the matching row writer. A CloudBlobDirectory,
        /// or any other type, appends nothing. The writers catch their own exceptions, so this
        /// catch sees only failures in the dispatch itself, such as a null item.
        /// </summary>
        private void GetBlobDetails(IListBlobItem itemBlob, ref StringBuilder sbBlob)
        {
            try
            {
                if (itemBlob.GetType() == typeof(CloudPageBlob))
                {
                    CloudPageBlob pageBlob = (itemBlob as CloudPageBlob);
                    GetPageBlobDetails(pageBlob, ref sbBlob);
                }
                else if (itemBlob.GetType() == typeof(CloudBlockBlob))
                {
                    CloudBlockBlob blockBlob = (itemBlob as CloudBlockBlob);
                    GetBlockBlobDetails(blockBlob, ref sbBlob);
                }
                else if (itemBlob.GetType() == typeof(CloudAppendBlob))
                {
                    CloudAppendBlob appendBlob = (itemBlob as CloudAppendBlob);
                    GetAppendBlobDetails(appendBlob, ref sbBlob);
                }
                else if (itemBlob.GetType() == typeof(CloudBlobDirectory))
                {
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetBlobDetails", ex.Message);
            }
        }

        /// <summary>
        /// Appends one row for a page blob: the name, the BlobType enum name, the size as the byte
        /// count followed by "(Bytes)", and the last-modified time as "yyyy-MM-dd HH:mm:ss". The
        /// row ends with ")" rather than a comma. For example, a 4096-byte blob gives the size
        /// field "4096(Bytes)" before ReplaceQuoteSqlite runs on it.
        /// </summary>
        private void GetPageBlobDetails(CloudPageBlob blobPage, ref StringBuilder sbBlob)
        {
            BlobProperties _properties = default(BlobProperties);
            String BlobType = "";
            try
            {
                _properties = blobPage.Properties;
                BlobType = _properties.BlobType.ToString();

                string ETag = _properties.ETag;
                // LastModified.Value throws when the property is unset. This read comes before any
                // Append, so a blob that fails here is logged and leaves no partial row.
                string date = _properties.LastModified.Value.ToString("yyyy-MM-dd HH:mm:ss");
                long Size = _properties.Length;
                long? SequenceNumber = _properties.PageBlobSequenceNumber;
                string leaseState = _properties.LeaseState.ToString();
                string leaseStatus = _properties.LeaseStatus.ToString();
                bool serverEncriptationStatus = _properties.IsServerEncrypted;
                string contentMD5 = _properties.ContentMD5;

                sbBlob.Append(ReplaceQuoteSqlite(blobPage.Name) + ",");
                sbBlob.Append(ReplaceQuoteSqlite(BlobType) + ",");
                sbBlob.Append(ReplaceQuoteSqlite(Size.ToString() + "(Bytes)") + ",");
                // The closing ")" marks the end of one record in the text handed to the report
                // generator.
                sbBlob.Append(ReplaceQuoteSqlite(date) + ")");
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetPageBlobDetails", ex.Message);
            }
        }

        /// <summary>
        /// Writes the same four-field row as the page-blob writer, this time for a block blob; the
        /// BlobType field carries the block type's enum name.
        /// </summary>
        private void GetBlockBlobDetails(CloudBlockBlob blockBlob, ref StringBuilder sbBlob)
        {
            BlobProperties _properties = default(BlobProperties);
            String BlobType = "";
            try
            {
                _properties = blockBlob.Properties;
                BlobType = _properties.BlobType.ToString();

                string ETag = _properties.ETag;
                // As in the page writer, all reads happen before the first Append, so a failure
                // leaves the StringBuilder untouched.
                string date = _properties.LastModified.Value.ToString("yyyy-MM-dd HH:mm:ss");
                long Size = _properties.Length;
                long? SequenceNumber = _properties.PageBlobSequenceNumber;
                string leaseState = _properties.LeaseState.ToString();
                string leaseStatus = _properties.LeaseStatus.ToString();
                bool serverEncriptationStatus = _properties.IsServerEncrypted;
                string contentMD5 = _properties.ContentMD5;

                sbBlob.Append(ReplaceQuoteSqlite(blockBlob.Name) + ",");
                sbBlob.Append(ReplaceQuoteSqlite(BlobType) + ",");
                sbBlob.Append(ReplaceQuoteSqlite(Size.ToString() + "(Bytes)") + ",");
                sbBlob.Append(ReplaceQuoteSqlite(date) + ")");
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetBlockBlobDetails", ex.Message);
            }
        }

        /// <summary>
        /// Writes the same four-field row for an append blob; the type field is taken from the
        /// blob's own properties.
        /// </summary>
        private void GetAppendBlobDetails(CloudAppendBlob appendBlob, ref StringBuilder sbBlob)
        {
            BlobProperties _properties = default(BlobProperties);
            String BlobType = "";
            try
            {
                _properties = appendBlob.Properties;
                BlobType = _properties.BlobType.ToString();

                string ETag = _properties.ETag;
                // A missing LastModified throws here, before anything is appended, and the blob is
                // logged and skipped.
                string date = _properties.LastModified.Value.ToString("yyyy-MM-dd HH:mm:ss");
                long Size = _properties.Length;
                long? SequenceNumber = _properties.PageBlobSequenceNumber;
                string leaseState = _properties.LeaseState.ToString();
                string leaseStatus = _properties.LeaseStatus.ToString();
                bool serverEncriptationStatus = _properties.IsServerEncrypted;
                string contentMD5 = _properties.ContentMD5;

                sbBlob.Append(ReplaceQuoteSqlite(appendBlob.Name) + ",");
                sbBlob.Append(ReplaceQuoteSqlite(BlobType) + ",");
                sbBlob.Append(ReplaceQuoteSqlite(Size.ToString() + "(Bytes)") + ",");
                sbBlob.Append(ReplaceQuoteSqlite(date) + ")");
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetAppendBlobDetails", ex.Message);
            }
        }

        /// <summary>
        /// Writes a row in the blob row layout for a directory, using the container's name as the
        /// first field. Any exception is logged under GetCloudDirectoryDetails, and no row is
        /// appended because every property read comes before the first Append.
        /// </summary>
        private void GetCloudDirectoryDetails(CloudBlobDirectory blobPage, ref StringBuilder sbBlob)
        {
            BlobProperties _properties = default(BlobProperties);
            String BlobType = "";
            try
            {
                BlobType = _properties.BlobType.ToString();

                string ETag = _properties.ETag;
                string date = _properties.LastModified.Value.ToString("yyyy-MM-dd HH:mm:ss");
                long Size = _properties.Length;
                long? SequenceNumber = _properties.PageBlobSequenceNumber;
                string leaseState = _properties.LeaseState.ToString();
                string leaseStatus = _properties.LeaseStatus.ToString();
                bool serverEncriptationStatus = _properties.IsServerEncrypted;
                string contentMD5 = _properties.ContentMD5;

                sbBlob.Append(ReplaceQuoteSqlite(blobPage.Container.Name) + ",");
                sbBlob.Append(ReplaceQuoteSqlite(BlobType) + ",");
                sbBlob.Append(ReplaceQuoteSqlite(Size.ToString() + "(Bytes)") + ",");
                sbBlob.Append(ReplaceQuoteSqlite(date) + ")");
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetCloudDirectoryDetails", ex.Message);
            }
        }

        /// <summary>
        /// Runs the queue report and then the table report for one subscription. The inner try lets
        /// the table report run even if the queue report throws. Neither catch here logs, but each
        /// report already logs its own failures.
        /// </summary>
        private async Task SqlDatabaseWCON(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            try
            {
                try
                {
                    await GenerateCloudQueueReport(accessToken, kvpSubscriptionId);
                }
                catch (Exception ex)
                {

                }

                await GenerateCloudTableReport(accessToken, kvpSubscriptionId);
            }
            catch (Exception ex)
            {
                
            }
        }

        /// <summary>
        /// Builds queue rows for one authorized subscription. For each queue in one listed segment,
        /// it fetches attributes to read the approximate message count and derives a creation date
        /// from the queue URI. It then appends a row of name, count and date, stamps credential and
        /// subscription, and bulk-inserts into CloudStorage_Tab_StorageQueue.
        /// </summary>
        private async Task GenerateCloudQueueReport(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            System.Data.DataTable queueReportTable = new System.Data.DataTable();
            string strSQL = "";

            try
            {
                if (_listAuthorizedSubscriptions.Contains(new StorageSubscriptionVariables(kvpSubscriptionId.Key, "", 3, ""), new StorageSubscriptionComparer()))
                {
                    await _CredentialStorageOne.CloudInitializer();
                    CloudStorageAccount storageAccount = new CloudStorageAccount(_CredentialStorageOne.storageCre, true);
                    CloudQueueClient queueClient = storageAccount.CreateCloudQueueClient();
                    StringBuilder sbCloudQueues = new StringBuilder();

                    QueueContinuationToken queueContinuationToken = default(QueueContinuationToken);
                    string connectionInformation = "";
                    string queueName = "";
                    int? sizeInfo;
                    DateTimeOffset? queueCreatedDate;
                    Azure_Management_Suite_Collection.RecentLog log = new RecentLog();

                    // The queue token also stays null, so this loop makes one pass over a single
                    // segment of queues.
                    do
                    {
                        IEnumerable<CloudQueue> queueResponse = (await queueClient.ListQueuesSegmentedAsync(null)).Results;
                        if (queueResponse.Count<CloudQueue>() > 0)
                        {
                            List<CloudStorageQueueItem> listStorageQueueItems = new List<CloudStorageQueueItem>();

                            foreach (CloudQueue itemQueue in queueResponse)
                            {
                                // ApproximateMessageCount is only filled in after
                                // FetchAttributesAsync, which costs one request per queue.
                                await itemQueue.FetchAttributesAsync();
                                queueName = itemQueue.Name;
                                sizeInfo = itemQueue.ApproximateMessageCount;
                                queueCreatedDate = itemQueue.StorageUri.PrimaryUri.ToString().Trim().Length > 0 ? log.GetDate(itemQueue.StorageUri.PrimaryUri.ToString().Replace("https://", "ACT:").Replace(_CredentialStorageOne.StorageAccount + ".queue.core.windows.net/", "LUN:").Replace("?comp=metadata", "").Trim()) : (DateTimeOffset?)null;

                                int MessageCount = 0;

                                // A missing message count is written as 0.
                                if (sizeInfo != null)
                                {
                                    MessageCount = (sizeInfo.Value);
                                }

                                // Row layout: queue name, message count, then created date, with
                                // the row ending in ")".
                                sbCloudQueues.Append(ReplaceQuoteSqlite(queueName) + ",");
                                sbCloudQueues.Append(ReplaceQuoteSqlite(MessageCount.ToString()) + ",");

                                // The date is rebuilt in UTC as "MM-dd-yyyy" followed by the long
                                // time string. The day goes through an invariant long date string
                                // and back through an invariant-culture parse so it can be
                                // re-emitted in that fixed order.
                                var metadataDay = queueCreatedDate.Value.UtcDateTime.ToString("D", CultureInfo.InvariantCulture);
                                var metadataCreateDay = DateTime.Parse(metadataDay, CultureInfo.InvariantCulture);
                                // ToLongTimeString follows the current culture, so the time part
                                // can come out as 24-hour or with an AM/PM suffix depending on the
                                // machine.
                                var metadataCreatedTime = queueCreatedDate.Value.UtcDateTime.ToLongTimeString();
                                var createdQueueDate = metadataCreateDay.ToString("MM-dd-yyyy") + " " + metadataCreatedTime;
                                string strServerCreatedDate = createdQueueDate.ToString();

                                sbCloudQueues.Append(ReplaceQuoteSqlite(strServerCreatedDate.ToString()) + ")");
                            }
                        }
                    } while (queueContinuationToken != null);

                    prilevel.Components.Report.Generator reportGenerator = new prilevel.Components.Report.Generator();
                    // The generator is created only after the listing, and the rows are parsed in
                    // one call after every queue has been appended.
                    queueReportTable = await reportGenerator.GenerateDataTableFromCSV(sbCloudQueues.ToString());
                    string strFieldCredential = this._strCredentialName;
                    string strFieldSubscription = kvpSubscriptionId.Value;

                    if (queueReportTable.Rows.Count > 0)
                    {
                        foreach (System.Data.DataRow itemRow in queueReportTable.Rows)
                        {
                            // Same stamping as the blob reports: the credential name goes into
                            // "C.Name" and the subscription display name into "Subscription".
                            itemRow["C.Name"] = strFieldCredential;
                            itemRow["Subscription"] = strFieldSubscription;
                        }

                        strSQL = "INSERT INTO CloudStorage_Tab_StorageQueue "
                            + "([Credential],[Subscription],[Name],[Size],[Messages],[Created Date],[Session Index],[Generated On]) VALUES (:Credential,:Subscription,:QueueName,:Size,:MessageCount,:CreatedDate,:SessionIndex,:GeneratedOn)";
                        await SQLBulkResult(queueReportTable, strSQL);
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GenerateCloudQueueReport", ex.Message);
            }
        }

        /// <summary>
        /// Builds table rows for one subscription, authorized here with 2 as the third
        /// StorageSubscriptionVariables argument rather than 3. Each table's creation date comes
        /// from RecentLog.GetDate on a key cut from its URI. The row holds name, created date and
        /// an empty modified date, and the rows are bulk-inserted into
        /// CloudStorage_Tab_StorageTables.
        /// </summary>
        private async Task GenerateCloudTableReport(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            StringBuilder returnStringBuilder = new StringBuilder();
            prilevel.Components.Report.Generator reportGenerator = new prilevel.Components.Report.Generator();
            System.Data.DataTable storageTableDT = new System.Data.DataTable();
            string strSQL = "";

            try
            {
                if (_listAuthorizedSubscriptions.Contains(new StorageSubscriptionVariables(kvpSubscriptionId.Key, "", 2, ""), new StorageSubscriptionComparer()))
                {
                    await _CredentialStorageOne.CloudInitializer();
                    CloudStorageAccount storageAccount = new CloudStorageAccount(_CredentialStorageOne.storageCre, true);
                    Microsoft.WindowsAzure.Storage.Table.CloudTableClient tableClient = storageAccount.CreateCloudTableClient();

                    Microsoft.WindowsAzure.Storage.Table.TableContinuationToken cloudTableContinuationToken = default(Microsoft.WindowsAzure.Storage.Table.TableContinuationToken);
                    string connectionString = _CredentialStorageOne.ProductionConnectionString;
                    string tableName = "";
                    string date = "";

                    // The table token is never reassigned either, so this loop also makes one pass
                    // over one segment.
                    do
                    {
                        IEnumerable<Microsoft.WindowsAzure.Storage.Table.CloudTable> tableData = (await tableClient.ListTablesSegmentedAsync(null)).Results;

                        // Every table in the segment produces a row; no name filter applies.
                        foreach (Microsoft.WindowsAzure.Storage.Table.CloudTable item in tableData)
                        {
                            List<CloudStorageTableItem> CloudStorageTableItem = new List<CloudStorageTableItem>();

                            string strPartitionKey = "";
                            string strRowKey = "";
                            string cTableName = "";
                            string sUri = item.StorageUri.PrimaryUri.AbsoluteUri;
                            string accCred = _CredentialStorageOne.StorageAccount;
                            string sCreationDateTime = "";
                            string strServerCreatedDate = "";
                            string strServerModifiedDate = "";
                            DateTimeOffset? createddate;

                            // String.Replace never returns null, so this branch runs for every
                            // listed table.
                            if (sUri.Replace("https://", "ACT:!").Replace(accCred + ".table.core.windows.net/", "!TBL:!") != null)
                            {
                                sCreationDateTime = sUri.Replace("https://", "ACT:!").Replace(accCred + ".table.core.windows.net/", "!TBL:!");

                                String[] arrSplit = sCreationDateTime.Split('!');
                                strPartitionKey = arrSplit[1].ToString();
                                strRowKey = arrSplit[3].ToString();

                                // createddate.Value is read below without a null check, so a null
                                // from GetDate throws and also ends the report.
                                createddate = new RecentLog().GetDate(strRowKey);

                                cTableName = item.Name;

                                // Same day/time rebuild as the queue report: "MM-dd-yyyy" followed
                                // by the current culture's long time string.
                                var metadataCreatedDay = createddate.Value.UtcDateTime.ToString("D", CultureInfo.InvariantCulture);
                                var metadataCreateDay = DateTime.Parse(metadataCreatedDay, CultureInfo.InvariantCulture);
                                var metadataCreatedTime = createddate.Value.UtcDateTime.ToLongTimeString();
                                var createdTableDate = metadataCreateDay.ToString("MM-dd-yyyy") + " " + metadataCreatedTime;
                                strServerCreatedDate = createdTableDate.ToString();

                                returnStringBuilder.Append(ReplaceQuoteSqlite(cTableName) + ",");
                                returnStringBuilder.Append(ReplaceQuoteSqlite(strServerCreatedDate) + ",");
                                // The modified-date field is always the empty string, keeping
                                // three fields per row.
                                returnStringBuilder.Append(ReplaceQuoteSqlite(strServerModifiedDate) + ")");
                            }
                        }
                    } while (cloudTableContinuationToken != null);

                    // The rows are parsed once, after every table in the segment has been
                    // appended.
                    storageTableDT = await reportGenerator.GenerateDataTableFromCSV(returnStringBuilder.ToString());
                    string strFieldCredential = this._strCredentialName;
                    string strFieldSubscription = kvpSubscriptionId.Value;

                    if (storageTableDT.Rows.Count > 0)
                    {
                        foreach (DataRow itemRow in storageTableDT.Rows)
                        {
                            // Same stamping as the other reports, so the generated table must
                            // carry the "C.Name" and "Subscription" columns.
                            itemRow["C.Name"] = strFieldCredential;
                            itemRow["Subscription"] = strFieldSubscription;
                        }

                        strSQL = "INSERT INTO CloudStorage_Tab_StorageTables "
                            + "([Credential],[Subscription],[Name],[Created Date],[Session Index],[Generated On]) VALUES (:Credential,:Subscription,:Name,:CreatedDate,:SessionIndex,:GeneratedOn)";
                        await SQLBulkResult(storageTableDT, strSQL);
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GenerateCloudTableReport", ex.Message);
            }
        }

        /// <summary>
        /// The disk work, including the database inserts, happens in GetOSDisks. The configuration
        /// objects built around that call stay local to this method.
        /// </summary>
        private async Task DisksWCON(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            StorageDetailsConfiguration WCONSecondary = null;
            WCONSecondary = new StorageDetailsConfiguration(_strCredentialName, _strBaseAddress, _strTenantName, clientId, clientSecret,
                                    this.AppInsightsActKey, this.AppInsightsInstKey, this.AppInsightsAPIKey);
            WCONSecondary.listProductionWCON = new List<StorageDetailsProductionServers>();
            WCONSecondary.listNonProdWCON = new List<StorageDetailsNonProductionServers>();

            StorageDetailsConfiguration liveProdWCON = new StorageDetailsConfiguration();
            liveProdWCON.listProductionWCON = new List<StorageDetailsProductionServers>();
            liveProdWCON.listNonProdWCON = new List<StorageDetailsNonProductionServers>();

            StorageDetailsConfiguration PrdWCONStandard = new StorageDetailsConfiguration();
            PrdWCONStandard.listProductionWCON = new List<StorageDetailsProductionServers>();
            PrdWCONStandard.listNonProdWCON = new List<StorageDetailsNonProductionServers>();

            WCONSecondary.SubscriptionName = kvpSubscriptionId.Value;
            WCONSecondary.SubscriptionID = kvpSubscriptionId.Key;

            await GetOSDisks(accessToken, kvpSubscriptionId);

            liveProdWCON.SubscriptionName = WCONSecondary.SubscriptionName;
            liveProdWCON.strCredentialName = _strCredentialName;
            liveProdWCON.listNonProdWCON = WCONSecondary.listNonProdWCON;
            liveProdWCON.listProductionWCON = PrdWCONStandard.listProductionWCON;
            liveProdWCON.SubscriptionID = kvpSubscriptionId.Key;
            WCONSecondary.SubscriptionID = kvpSubscriptionId.Key;

            liveProdWCON.FinalReportName = _CredentialVMOne.ReportVMName;
        }

        /// <summary>
        /// Lists managed disks for one subscription through the VM credential and inserts one
        /// CloudStorage_Tab_Disk row per disk, each over a new SQLite connection. Any failure,
        /// whether in listing or in a single insert, is logged and skips the remaining disks for
        /// that subscription. Rows already inserted stay in the database.
        /// </summary>
        private async Task GetOSDisks(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            string strSQL = "";
            String encryptedFlag = "";
            StorageDetailsConfiguration objWCON = null;
            objWCON = new StorageDetailsConfiguration(_strCredentialName, _strBaseAddress, _strTenantName, clientId, clientSecret,
                                    this.AppInsightsActKey, this.AppInsightsInstKey, this.AppInsightsAPIKey);
            objWCON.listProductionWCON = new List<StorageDetailsProductionServers>();
            objWCON.listNonProdWCON = new List<StorageDetailsNonProductionServers>();

            StorageDetailsConfiguration objProdWCON = null;
            objProdWCON = new StorageDetailsConfiguration(_strCredentialName, _strBaseAddress, _strTenantName, clientId, clientSecret,
                                    this.AppInsightsActKey, this.AppInsightsInstKey, this.AppInsightsAPIKey);
            objProdWCON.listProductionWCON = new List<StorageDetailsProductionServers>();
            objProdWCON.listNonProdWCON = new List<StorageDetailsNonProductionServers>();

            try
            {
                // The list comes from the VM credential's compute client, set up for this
                // subscription, whose name each row carries.
                _CredentialVMOne.SubscriptionId = kvpSubscriptionId.Key;
                await _CredentialVMOne.CloudInitializer();
                IEnumerable<Microsoft.Azure.Management.Compute.Models.Disk> coll = await _CredentialVMOne.computeManagementClient.Disks.ListAsync();
                // coll is enumerated twice, once by Count and once by the foreach.
                if (coll.Count<Microsoft.Azure.Management.Compute.Models.Disk>() > 0)
                {
                    foreach (Microsoft.Azure.Management.Compute.Models.Disk itemColl in coll)
                    {
                        StorageDetailsProductionServers subobjWCON = null;
                        subobjWCON = new StorageDetailsProductionServers();

                        // The IOPS values are stored as the ToString text of nullable numbers, so
                        // a missing value becomes an empty string.
                        subobjWCON.DiskIops = itemColl.DiskIOPSReadWrite.ToString();
                        subobjWCON.DiskReadIops = itemColl.DiskIOPSReadOnly.ToString();

                        subobjWCON.VMStorageType = itemColl.Sku.Name.ToString();
                        encryptedFlag = (itemColl.EncryptionSettings != null && itemColl.EncryptionSettings.Enabled == true).ToString();

                        if (encryptedFlag == "false")
                        {
                            objWCON.nonEncyryptedDiskCount += 1;
                        }
                        else if (encryptedFlag == "true")
                        {
                            objProdWCON.nonEncyryptedDiskCount += 1;
                        }

                        subobjWCON.DiskSize = itemColl.DiskSizeGB;
                        subobjWCON.ResourceName = itemColl.Name;
                        subobjWCON.Location = itemColl.Location;
                        // IsEncrypted is "True" only when encryption settings exist and Enabled is
                        // true. Null settings or a null Enabled give "False".
                        subobjWCON.IsEncrypted = Convert.ToString(itemColl.EncryptionSettings != null && itemColl.EncryptionSettings.Enabled == true);
                        subobjWCON.DiskState = itemColl.ProvisioningState;
                        objWCON.listProductionWCON.Add(subobjWCON);
                        objProdWCON.listProductionWCON.Add(subobjWCON);

                        #region Assign and Insert into CloudSQL Here

                        strSQL = "INSERT INTO CloudStorage_Tab_Disk "
                            + "([Credential],[Subscription],[Disk Name],[Size],[Location],[State],[Disk IOps],[Disk Read Iops],[Encrypted],[Session Index],[Generated On]) VALUES ("
                            + ":strCredential,:strSubscription,:DiskName,:Size,:Location,:State,:DiskIOps,:DiskReadIOps,:Encrypted,:SessionIndex,:GeneratedOn)";

                        // Each disk gets its own connection and command; the using blocks dispose
                        // both even when the insert throws.
                        using (SQLiteConnection myConnection = new SQLiteConnection("Data Source=" + DatabaseName))
                        using (SQLiteCommand myCommand = new SQLiteCommand(strSQL, myConnection))
                        {
                            // Each parameter name matches a colon-prefixed placeholder in strSQL.
                            // The subscription column takes the pair's Value (the display name),
                            // not the id.
                            myCommand.Parameters.Add(new SQLiteParameter("strCredential", this._strCredentialName));
                            myCommand.Parameters.Add(new SQLiteParameter("strSubscription", kvpSubscriptionId.Value));
                            myCommand.Parameters.Add(new SQLiteParameter("DiskName", subobjWCON.ResourceName));
                            // DiskSizeGB is nullable, so an unset size is stored as an empty
                            // string.
                            myCommand.Parameters.Add(new SQLiteParameter("Size", subobjWCON.DiskSize.ToString()));
                            myCommand.Parameters.Add(new SQLiteParameter("Location", subobjWCON.Location));
                            myCommand.Parameters.Add(new SQLiteParameter("State", subobjWCON.DiskState.ToString()));
                            myCommand.Parameters.Add(new SQLiteParameter("DiskIOps", subobjWCON.DiskIops));
                            myCommand.Parameters.Add(new SQLiteParameter("DiskReadIOps", subobjWCON.DiskReadIops));
                            myCommand.Parameters.Add(new SQLiteParameter("Encrypted", subobjWCON.IsEncrypted));
                            // All rows of this run share SessionIndex and
                            // Generatedon, so a report can select one collection by
                            // either value.
                            myCommand.Parameters.Add(new SQLiteParameter("SessionIndex", SessionIndex));
                            myCommand.Parameters.Add(new SQLiteParameter("GeneratedOn", Generatedon));

                            if (myConnection.State != System.Data.ConnectionState.Open)
                                await myConnection.OpenAsync();

                            // A failed insert throws out of the loop into the method's catch, so
                            // later disks in the subscription are not written.
                            await myCommand.ExecuteNonQueryAsync();

                            myCommand.Dispose();
                            myConnection.Close();

                        }

                        #endregion
                    }
                }
            }
            catch(Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetOSDisks", ex.Message);
            }
        }

        /// <summary>
        /// Wraps GetStorageAccounts for one subscription and logs any exception under StorageWCON.
        /// This lets ProcessSubscriptions move on to the next _WarDictionary entry when one
        /// subscription fails.
        /// </summary>
        private async Task StorageWCON(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            try
            {
                StorageDetailsConfiguration WCONSecondary = null;
                WCONSecondary = new StorageDetailsConfiguration(_strCredentialName, _strBaseAddress, _strTenantName, clientId, clientSecret,
                                        this.AppInsightsActKey, this.AppInsightsInstKey, this.AppInsightsAPIKey);
                WCONSecondary.listProductionWCON = new List<StorageDetailsProductionServers>();
                WCONSecondary.listNonProdWCON = new List<StorageDetailsNonProductionServers>();

                StorageDetailsConfiguration liveProdWCON = new StorageDetailsConfiguration();
                liveProdWCON.listProductionWCON = new List<StorageDetailsProductionServers>();
                liveProdWCON.listNonProdWCON = new List<StorageDetailsNonProductionServers>();

                WCONSecondary.SubscriptionName = kvpSubscriptionId.Value;
                WCONSecondary.SubscriptionID = kvpSubscriptionId.Key;
                await GetStorageAccounts(accessToken, kvpSubscriptionId);
            }
            catch(Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "StorageWCON", ex.Message);
            }
        }

        /// <summary>
        /// Lists every storage account in the subscription and fetches each one's properties. Each
        /// account is classified by its Environment tag, feeds the diagnostics, encryption and
        /// geo-replication counters on objWCON, and gets one CloudStorage_Tab_Storage row over its
        /// own connection. There is no catch here, so the first exception ends the remaining
        /// accounts and is logged by StorageWCON.
        /// </summary>
        private async Task GetStorageAccounts(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            StorageDetailsConfiguration objWCON = null;
            Microsoft.Azure.Management.Storage.Models.StorageAccount getDetails = null;
            string DiagnosticsStatusFlag = "";
            string strSQL = "";

            objWCON = new StorageDetailsConfiguration(_strCredentialName, _strBaseAddress, _strTenantName, clientId, clientSecret,
                                    this.AppInsightsActKey, this.AppInsightsInstKey, this.AppInsightsAPIKey);
            objWCON.listProductionWCON = new List<StorageDetailsProductionServers>();
            objWCON.listNonProdWCON = new List<StorageDetailsNonProductionServers>();

            StorageDetailsConfiguration objProdWCON = null;
            objProdWCON = new StorageDetailsConfiguration(_strCredentialName, _strBaseAddress, _strTenantName, clientId, clientSecret,
                                    this.AppInsightsActKey, this.AppInsightsInstKey, this.AppInsightsAPIKey);
            objProdWCON.listProductionWCON = new List<StorageDetailsProductionServers>();
            objProdWCON.listNonProdWCON = new List<StorageDetailsNonProductionServers>();

            // The SubscriptionId change stays on the shared credential after this method returns,
            // so later users of _CredentialStorageOne see the last subscription set here.
            _CredentialStorageOne.SubscriptionId = kvpSubscriptionId.Key;
            await _CredentialStorageOne.CloudInitializer();
            IEnumerable<Microsoft.Azure.Management.Storage.Models.StorageAccount> storageCollection = await _CredentialStorageOne.storageManagementClient.StorageAccounts.ListAsync();
            if ((storageCollection.Count<Microsoft.Azure.Management.Storage.Models.StorageAccount>()) > 0)
            {
                foreach (Microsoft.Azure.Management.Storage.Models.StorageAccount item in storageCollection)
                {
                    string DateNotSpecified = "NotSpecified";
                    // Segment 4 of the resource id is the resource group. For example,
                    // "/subscriptions/s1/resourceGroups/rg1/providers/..." splits on '/' into "",
                    // "subscriptions", "s1", "resourceGroups", "rg1", so the result is "rg1".
                    string strResourceGroup = item.Id.ToString().Split('/')[4];
                    // One extra request per account. getDetails is read only for its primary
                    // endpoints in the diagnostics checks below.
                    getDetails = await _CredentialStorageOne.storageManagementClient.StorageAccounts.GetPropertiesAsync(strResourceGroup, item.Name);

                    StorageDetailsProductionServers subobjWCON = null;
                    StorageDetailsNonProductionServers subobjNonProductionServer = null;
                    string checkTag = "";

                    // checkTag is the value stored under the "Environment" key, or empty when the
                    // account has no tags or no such key.
                    checkTag = item.Tags != null && item.Tags.ContainsKey("Environment") ? item.Tags["Environment"] : "";
                    subobjWCON = new StorageDetailsProductionServers();
                    subobjNonProductionServer = new StorageDetailsNonProductionServers();
                    subobjWCON.Location = item.Location;
                    subobjWCON.StorageName = item.Name;
                    subobjWCON.StorageType = item.Sku.Name.ToString();
                    subobjWCON.StorageKind = item.Kind.ToString();
                    // A null LastGeoFailoverTime prints as an empty string and is stored as
                    // "NotSpecified". Otherwise the DateTime's default ToString text is kept, and
                    // that text depends on the current culture.
                    subobjWCON.LastAccessedDate = string.IsNullOrEmpty(item.Properties.LastGeoFailoverTime.ToString()) ? DateNotSpecified : item.Properties.LastGeoFailoverTime.ToString();
                    DiagnosticsStatusFlag = "";
                    subobjWCON.ProvisioningState = item.Properties.ProvisioningState.ToString();
                    subobjWCON.AccountStatus = item.Properties.StatusOfPrimary.ToString();
                    subobjWCON.GEORepStatus = item.Properties.StatusOfSecondary.ToString();
                    // Geo-replication counts as enabled whenever a secondary location is reported,
                    // whatever StatusOfSecondary says.
                    subobjWCON.GEORepEnabled = (item.Properties.SecondaryLocation == null) ? "Disabled" : "Enabled";
                    string strencryptionStatus = item.ToString();
                    // Encryption is read from the last five characters of the account's ToString
                    // text. Only exactly "false" gives "Disabled"; anything else gives "Enabled".
                    // Substring throws if that text is shorter than five characters.
                    string encryptionStatus = strencryptionStatus.Substring(strencryptionStatus.Length - 5);
                    subobjWCON.EncryptionStatus = (encryptionStatus == "false") ? ("Disabled") : ("Enabled");

                    // Only an Environment value equal to "Non-Prod", ignoring case, takes this
                    // branch. Accounts with no tag or any other value go to the production branch,
                    // which stores their tag in ProductionEnvironmentTag.
                    if (string.Compare(checkTag, "Non-Prod", true) == 0)
                    {
                        // Diagnostics count as enabled when the account has a table endpoint, where
                        // diagnostics logs are written.
                        if ((getDetails.Properties.PrimaryEndpoints?.Table != null))
                        {
                            DiagnosticsStatusFlag = "Enabled";
                            objWCON.diagnosticStatusCount += 1;
                        }
                        else
                        {
                            DiagnosticsStatusFlag = "Disabled";
                        }

                        // Only the first tag whose key is "monitor", in any case, is examined
                        // before the loop breaks. "yes" adds to nonDiagnosticStatusCount and to
                        // the class-wide NonDiagnosticStatusCount, "no" adds to
                        // diagnosticStatusCount, and any other value changes nothing. So an
                        // account with a table endpoint and monitor=no adds 2 to
                        // diagnosticStatusCount.
                        if(item.Tags != null && item.Tags.Count > 0)
                        {
                            foreach(KeyValuePair<string, string> itemTag in item.Tags)
                            {
                                if (itemTag.Key.ToLower().Equals("monitor", StringComparison.InvariantCultureIgnoreCase))
                                {
                                    if (itemTag.Value.ToLower().Equals("yes", StringComparison.InvariantCultureIgnoreCase))
                                    {
                                        objWCON.nonDiagnosticStatusCount += 1;
                                        NonDiagnosticStatusCount += 1;
                                    }
                                    else if (itemTag.Value.ToLower().Equals("no", StringComparison.InvariantCultureIgnoreCase))
                                    {
                                        objWCON.diagnosticStatusCount += 1;
                                    }
                                    break;
                                }
                            }
                        }

                        subobjWCON.DiagnosticsStatus = DiagnosticsStatusFlag;
                        // The encryption and geo-replication counters go up by one only for
                        // "Enabled"; the "+ 0" arm leaves them unchanged.
                        objWCON.storageEncryptionCount = (subobjWCON.EncryptionStatus == "Enabled") ? objWCON.storageEncryptionCount + 1 : objWCON.storageEncryptionCount + 0;
                        objWCON.GEORepCount = (subobjWCON.GEORepEnabled == "Enabled") ? objWCON.GEORepCount + 1 : objWCON.GEORepCount + 0;
                        // Non-prod accounts are collected in objWCON's list.
                        objWCON.listProductionWCON.Add(subobjWCON);
                    }
                    else
                    {
                        // Production accounts count as diagnostics-enabled only with endpoints and
                        // a table endpoint among them.
                        if ((getDetails.Properties.PrimaryEndpoints != null && getDetails.Properties.PrimaryEndpoints.Table != null))
                        {
                            DiagnosticsStatusFlag = "Enabled";
                            objWCON.diagnosticStatusCount += 1;
                        }
                        else
                        {
                            DiagnosticsStatusFlag = "Disabled";
                        }
                        // ProductionEnvironmentTag is assigned only for production accounts; the
                        // non-prod branch leaves the object's initial value in place for the
                        // insert.
                        subobjWCON.ProductionEnvironmentTag = checkTag;

                        if (item.Tags != null && item.Tags.Count > 0)
                        {
                            foreach (KeyValuePair<string, string> itemTag in item.Tags)
                            {
                                if (itemTag.Key.ToLower().Equals("monitor", StringComparison.InvariantCultureIgnoreCase))
                                {
                                    if (itemTag.Value.ToLower().Equals("yes", StringComparison.InvariantCultureIgnoreCase))
                                    {
                                        objWCON.nonDiagnosticStatusCount += 1;
                                        NonDiagnosticStatusCount += 1;
                                    }
                                    else if (itemTag.Value.ToLower().Equals("no", StringComparison.InvariantCultureIgnoreCase))
                                    {
                                        objWCON.diagnosticStatusCount += 1;
                                    }
                                    break;
                                }
                            }
                        }

                        subobjWCON.DiagnosticsStatus = DiagnosticsStatusFlag;
                        objWCON.storageEncryptionCount = (subobjWCON.EncryptionStatus == "Enabled") ? objWCON.storageEncryptionCount + 1 : objWCON.storageEncryptionCount + 0;
                        objWCON.GEORepCount = (subobjWCON.GEORepEnabled == "Enabled") ? objWCON.GEORepCount + 1 : objWCON.GEORepCount + 0;
                        // Production accounts go into objProdWCON's list, while their counters
                        // still go to objWCON like the non-prod ones.
                        objProdWCON.listProductionWCON.Add(subobjWCON);
                    }

                    #region Assign and Insert into CloudSQL Here

                    // The statement is rebuilt for every account. Its sixteen columns pair in
                    // order with the sixteen placeholders, ending with :SessionIndex and
                    // :GeneratedOn.
                    strSQL = "INSERT INTO CloudStorage_Tab_Storage (";
                    strSQL += "[Credential],[Subscription],[Location],[Storage Name],[Storage Type],[Kind],[Last Accessed Date],[Diagnostics],";
                    strSQL += "[Provisioning State],[Status],[GEO Replication Status],[GEO Replication],[Encryption],[Production Environment Tag],";
                    strSQL += "[Session Index],[Generated On])";
                    strSQL += " VALUES (";
                    strSQL += ":strCredential,:strSubscription,:Location,:StorageName,:StorageType,:Kind,:LastAccessedDate,:DiagnosticsStatus,";
                    strSQL += ":ProvisioningState,:AccountStatus,:GEORepStatus,:GEORepEnabled,:EncryptionStatus,:ProductionEnvironmentTag,";
                    strSQL += ":SessionIndex,:GeneratedOn";
                    strSQL += ")";

                    // Same per-row connection pattern as the disk insert. A failed insert throws
                    // out of the account loop to StorageWCON.
                    using (SQLiteConnection myConnection = new SQLiteConnection("Data Source=" + DatabaseName))
                    using (SQLiteCommand myCommand = new SQLiteCommand(strSQL, myConnection))
                    {
                        myCommand.Parameters.Add(new SQLiteParameter("strCredential", this._strCredentialName));
                        myCommand.Parameters.Add(new SQLiteParameter("strSubscription", kvpSubscriptionId.Value));
                        myCommand.Parameters.Add(new SQLiteParameter("Location", subobjWCON.Location));
                        myCommand.Parameters.Add(new SQLiteParameter("StorageName", subobjWCON.StorageName));
                        myCommand.Parameters.Add(new SQLiteParameter("StorageType", subobjWCON.StorageType));
                        myCommand.Parameters.Add(new SQLiteParameter("Kind", subobjWCON.StorageKind));
                        myCommand.Parameters.Add(new SQLiteParameter("LastAccessedDate", subobjWCON.LastAccessedDate));
                        myCommand.Parameters.Add(new SQLiteParameter("DiagnosticsStatus", subobjWCON.DiagnosticsStatus));
                        myCommand.Parameters.Add(new SQLiteParameter("ProvisioningState", subobjWCON.ProvisioningState));
                        myCommand.Parameters.Add(new SQLiteParameter("AccountStatus", subobjWCON.AccountStatus));
                        myCommand.Parameters.Add(new SQLiteParameter("GEORepStatus", subobjWCON.GEORepStatus));
                        myCommand.Parameters.Add(new SQLiteParameter("GEORepEnabled", subobjWCON.GEORepEnabled));
                        myCommand.Parameters.Add(new SQLiteParameter("EncryptionStatus", subobjWCON.EncryptionStatus));
                        myCommand.Parameters.Add(new SQLiteParameter("ProductionEnvironmentTag", subobjWCON.ProductionEnvironmentTag));
                        myCommand.Parameters.Add(new SQLiteParameter("SessionIndex", SessionIndex));
                        myCommand.Parameters.Add(new SQLiteParameter("GeneratedOn", Generatedon));

                        // A new connection starts closed, so it is opened here before each
                        // account's insert.
                        if (myConnection.State != System.Data.ConnectionState.Open)
                            await myConnection.OpenAsync();

                        await myCommand.ExecuteNonQueryAsync();

                        myCommand.Dispose();
                        myConnection.Close();
                    }

                    #endregion
                }
            }
        }

        /// <summary>
        /// Counts the files and subdirectories under a file-share directory, depth-first, into the
        /// ref counters, which the caller must initialize. A tree with 2 files at the top and one
        /// subdirectory holding 3 files adds 1 to directoryCount and 5 to fileCount. A listing
        /// failure is logged and ends only that directory's walk, so the counts gathered so far
        /// remain.
        /// </summary>
        private void ProcessDirectory(CloudFileDirectory currentDirectory, ref int directoryCount, ref int fileCount)
        {
            try
            {
                IEnumerable<IListFileItem> fileItems = currentDirectory.ListFilesAndDirectories();
                CloudFileDirectory subDirectory;
                foreach (IListFileItem item in fileItems)
                {
                    // Exact type checks: items of any other type are neither counted nor followed.
                    if (item.GetType() == typeof(CloudFile))
                    {
                        fileCount = fileCount + 1;
                    }
                    else if (item.GetType() == typeof(CloudFileDirectory))
                    {
                        directoryCount = directoryCount + 1;
                        subDirectory = item as CloudFileDirectory;
                        // The recursion has no depth limit, so a very deep share tree deepens the
                        // call stack by one frame per level.
                        ProcessDirectory(subDirectory, ref directoryCount, ref fileCount);
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "ProcessDirectory", ex.Message);
            }
        }

        /// <summary>
        /// Adds an entry for every subdirectory under the given directory, each parent ahead of its
        /// children, with name, absolute URL and last-modified time; the starting directory itself
        /// is not added. FetchAttributes makes one request per directory before its properties are
        /// read.
        /// </summary>
        private void ProcessDirectoryDetails(CloudFileDirectory currentDirectory, ref List<FileShareDirectory> listDirectories)
        {
            try
            {
                IEnumerable<IListFileItem> fileItems = currentDirectory.ListFilesAndDirectories();
                CloudFileDirectory subDirectory;
                DateTime lastModifiedDate;
                string strLastModified;
                foreach (IListFileItem item in fileItems)
                {
                    if (item.GetType() == typeof(CloudFileDirectory))
                    {
                        subDirectory = item as CloudFileDirectory;
                        subDirectory.FetchAttributes();
                        lastModifiedDate = default(DateTime);
                        if (subDirectory.Properties.LastModified.HasValue)
                        {
                            // The timestamp is formatted as "yyyy-MM-dd HH:mm:ss" and parsed back
                            // with the current culture, which drops fractions of a second and the
                            // offset. A missing value leaves default(DateTime).
                            strLastModified = subDirectory.Properties.LastModified.Value.ToString("yyyy-MM-dd HH:mm:ss");
                            lastModifiedDate = Convert.ToDateTime(strLastModified, CultureInfo.CurrentCulture);
                        }
                        listDirectories.Add(new FileShareDirectory()
                        {
                            strDirectoryName = subDirectory.Name,
                            strDirectoryURL = subDirectory.Uri.AbsoluteUri,
                            LastModifiedDate = lastModifiedDate
                        });
                        // The recursive call comes after the Add, which is what puts each parent
                        // ahead of its children in the list.
                        ProcessDirectoryDetails(subDirectory, ref listDirectories);
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "ProcessDirectoryDetails", ex.Message);
            }
        }

        /// <summary>
        /// Adds an entry for every file anywhere under the given directory, recursing into
        /// subdirectories, with name, absolute URL, last-modified time, content type and size in
        /// megabytes. Failures are logged under the label "ProcessDirectoryDetails", the same one
        /// the directory walker uses.
        /// </summary>
        private void ProcessFileDetails(CloudFileDirectory currentDirectory, ref List<FileDetails> listFiles)
        {
            try
            {
                IEnumerable<IListFileItem> fileItems = currentDirectory.ListFilesAndDirectories();
                CloudFile file;
                DateTime lastModifiedDate;
                string strLastModified;
                float sizeInMB, fileSize;
                CloudFileDirectory subDirectory;
                foreach (IListFileItem item in fileItems)
                {
                    if (item.GetType() == typeof(CloudFile))
                    {
                        file = item as CloudFile;
                        // FetchAttributes, one request per file, fills Properties before the
                        // length and dates are read.
                        file.FetchAttributes();
                        lastModifiedDate = default(DateTime);
                        if (file.Properties.LastModified.HasValue)
                        {
                            strLastModified = file.Properties.LastModified.Value.ToString("yyyy-MM-dd HH:mm:ss");
                            lastModifiedDate = Convert.ToDateTime(strLastModified, CultureInfo.CurrentCulture);
                        }
                        // Size in megabytes as a float: 5,242,880 bytes / 1024 / 1024 = 5.0, and
                        // 1,572,864 bytes gives 1.5.
                        sizeInMB = file.Properties.Length / 1024f / 1024f;
                        fileSize = sizeInMB;
                        listFiles.Add(new FileDetails()
                        {
                            strFileName = file.Name,
                            strFileURL = file.Uri.AbsoluteUri,
                            LastModifiedDate = lastModifiedDate,
                            strContentType = file.Properties.ContentType,
                            iSize = fileSize
                        });
                    }
                    else if (item.GetType() == typeof(CloudFileDirectory))
                    {
                        subDirectory = item as CloudFileDirectory;
                        // Subdirectories add no entry of their own here; only the files inside
                        // them are collected.
                        ProcessFileDetails(subDirectory, ref listFiles);
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "ProcessDirectoryDetails", ex.Message);
            }
        }
    }
}
#pragma warning restore 1591
