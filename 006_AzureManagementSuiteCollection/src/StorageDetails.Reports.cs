using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Azure_Management_Suite_Collection
{
    public partial class StorageDetails : CommonClass
    {
        /// <summary>Blobs of the containers of resource manager and classic accounts.</summary>
        private async Task GetBlobDetailsForStorageAccounts(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            await GetAzureRmBlobStorage(accessToken, kvpSubscriptionId);
            await GetClassicBlobStorage(accessToken, kvpSubscriptionId);
        }

        /// <summary>Shared access policies of the blob containers of resource manager and classic accounts.</summary>
        private async Task GetBlobsSASdetails(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            await GetAzureRmBlobStorageSAS(accessToken, kvpSubscriptionId);
            await GetClassicBlobStorageSAS(accessToken, kvpSubscriptionId);
        }

        /// <summary>Queues of classic and resource manager accounts.</summary>
        private async Task GetQueueSASdetails(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            await GetClassicStorageAccountsQueuesDetails(accessToken, kvpSubscriptionId);
            await GetAzureResourceManagerStorageAccountsQueuesDetails(accessToken, kvpSubscriptionId);
        }

        /// <summary>File shares of resource manager and classic accounts, one row each.</summary>
        private async Task GetFileSharesSummary(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            await GetAzureRmFileSharesSummary(accessToken, kvpSubscriptionId);
            await GetClassicFileSharesSummary(accessToken, kvpSubscriptionId);
        }
    }
}
