// Stand-in for Microsoft.Azure.Management.Storage (Resource Manager storage accounts: list,
// properties, keys, name check) and Microsoft.WindowsAzure.Management.Storage (classic storage
// services and their keys).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using AzureSdkStandIn;
using Microsoft.Rest;
using Microsoft.Rest.Serialization;
using Newtonsoft.Json;

namespace Microsoft.Azure.Management.Storage.Models
{
    public class Endpoints
    {
        public Uri Blob { get; set; }
        public Uri Queue { get; set; }
        public Uri Table { get; set; }
        public Uri File { get; set; }
    }

    public class CustomDomain { public string Name { get; set; } }

    public class Sku
    {
        public string Name { get; set; }
        public string Tier { get; set; }
    }

    public class StorageAccountProperties
    {
        public string AccountType { get; set; }
        public DateTime? CreationTime { get; set; }
        public CustomDomain CustomDomain { get; set; }
        public DateTime? LastGeoFailoverTime { get; set; }
        public Endpoints PrimaryEndpoints { get; set; }
        public string PrimaryLocation { get; set; }
        public string ProvisioningState { get; set; }
        public Endpoints SecondaryEndpoints { get; set; }
        public string SecondaryLocation { get; set; }
        public string StatusOfPrimary { get; set; }
        public string StatusOfSecondary { get; set; }
        public string AccessTier { get; set; }
        public bool? SupportsHttpsTrafficOnly { get; set; }
    }

    public class StorageAccount
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Type { get; set; }
        public string Location { get; set; }
        public IDictionary<string, string> Tags { get; set; }
        public Sku Sku { get; set; }
        public string Kind { get; set; }
        public StorageAccountProperties Properties { get; set; }
    }

    /// <summary>A list of storage accounts; enumerable as the accounts themselves.</summary>
    [Newtonsoft.Json.JsonObject]
    public class StorageAccountListResponse : IEnumerable<StorageAccount>
    {
        [JsonProperty("value")] public IList<StorageAccount> StorageAccounts { get; set; } = new List<StorageAccount>();
        public string NextLink { get; set; }
        public IEnumerator<StorageAccount> GetEnumerator() { return StorageAccounts.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class StorageAccountKeys
    {
        public string Key1 { get; set; }
        public string Key2 { get; set; }
    }

    public class StorageAccountListKeysResponse
    {
        public StorageAccountKeys StorageAccountKeys { get; set; }
        public string PrimaryKey { get { return StorageAccountKeys == null ? null : StorageAccountKeys.Key1; } }
        public string SecondaryKey { get { return StorageAccountKeys == null ? null : StorageAccountKeys.Key2; } }
    }

    public class CheckNameAvailabilityResponse
    {
        public bool? NameAvailable { get; set; }
        public string Reason { get; set; }
        public string Message { get; set; }
    }
}

namespace Microsoft.Azure.Management.Storage
{
    using Microsoft.Azure.Management.Storage.Models;

    public class StorageManagementClient : IDisposable
    {
        internal const string ApiVersion = "2015-06-15";
        internal readonly RestCaller Rest;
        public StorageManagementClient(SubscriptionCloudCredentials credentials)
        {
            Credentials = credentials; Rest = Auth.For(credentials); StorageAccounts = new StorageAccountOperations(this);
        }
        public SubscriptionCloudCredentials Credentials { get; private set; }
        public Uri BaseUri { get { return AzureSdkStandIn.Endpoints.BaseUri; } }
        public StorageAccountOperations StorageAccounts { get; private set; }
        internal string Subscription { get { return "/subscriptions/" + Uri.EscapeDataString(Credentials.SubscriptionId); } }
        public void Dispose() { }
    }

    public class StorageAccountOperations
    {
        readonly StorageManagementClient client;
        internal StorageAccountOperations(StorageManagementClient client) { this.client = client; }

        string Account(string resourceGroupName, string accountName)
        {
            if (resourceGroupName == null) throw new ValidationException(ValidationRules.CannotBeNull, "resourceGroupName");
            if (accountName == null) throw new ValidationException(ValidationRules.CannotBeNull, "accountName");
            return client.Subscription + "/resourceGroups/" + Uri.EscapeDataString(resourceGroupName) + "/providers/Microsoft.Storage/storageAccounts/" + Uri.EscapeDataString(accountName);
        }

        async Task<StorageAccountListResponse> AllAsync(string path, CancellationToken cancellationToken)
        {
            var all = new StorageAccountListResponse();
            while (!string.IsNullOrEmpty(path))
            {
                StorageAccountListResponse page = await client.Rest.GetAsync<StorageAccountListResponse>(path, cancellationToken).ConfigureAwait(false);
                foreach (StorageAccount a in page.StorageAccounts) all.StorageAccounts.Add(a);
                path = page.NextLink;
            }
            return all;
        }

        /// <summary>GET /subscriptions/{id}/providers/Microsoft.Storage/storageAccounts</summary>
        public Task<StorageAccountListResponse> ListAsync(CancellationToken cancellationToken = default(CancellationToken))
        {
            return AllAsync(client.Subscription + "/providers/Microsoft.Storage/storageAccounts?api-version=" + StorageManagementClient.ApiVersion, cancellationToken);
        }
        public StorageAccountListResponse List() { return RestCaller.Sync(ListAsync()); }

        /// <summary>GET /subscriptions/{id}/resourceGroups/{rg}/providers/Microsoft.Storage/storageAccounts</summary>
        public Task<StorageAccountListResponse> ListByResourceGroupAsync(string resourceGroupName, CancellationToken cancellationToken = default(CancellationToken))
        {
            return AllAsync(client.Subscription + "/resourceGroups/" + Uri.EscapeDataString(resourceGroupName) + "/providers/Microsoft.Storage/storageAccounts?api-version=" + StorageManagementClient.ApiVersion, cancellationToken);
        }
        public StorageAccountListResponse ListByResourceGroup(string resourceGroupName) { return RestCaller.Sync(ListByResourceGroupAsync(resourceGroupName)); }

        /// <summary>GET .../storageAccounts/{name}</summary>
        public Task<StorageAccount> GetPropertiesAsync(string resourceGroupName, string accountName, CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.Rest.GetAsync<StorageAccount>(Account(resourceGroupName, accountName) + "?api-version=" + StorageManagementClient.ApiVersion, cancellationToken);
        }
        public StorageAccount GetProperties(string resourceGroupName, string accountName) { return RestCaller.Sync(GetPropertiesAsync(resourceGroupName, accountName)); }

        /// <summary>POST .../storageAccounts/{name}/listKeys</summary>
        public async Task<StorageAccountListKeysResponse> ListKeysAsync(string resourceGroupName, string accountName, CancellationToken cancellationToken = default(CancellationToken))
        {
            var json = await client.Rest.SendAsync(HttpMethod.Post, Account(resourceGroupName, accountName) + "/listKeys?api-version=" + StorageManagementClient.ApiVersion, null, cancellationToken).ConfigureAwait(false);
            return new StorageAccountListKeysResponse { StorageAccountKeys = json.ToObject<StorageAccountKeys>(RestCaller.Serializer) };
        }
        public StorageAccountListKeysResponse ListKeys(string resourceGroupName, string accountName) { return RestCaller.Sync(ListKeysAsync(resourceGroupName, accountName)); }

        /// <summary>The keys of an account named without its group: the group is read from the account's id.</summary>
        public async Task<StorageAccountListKeysResponse> ListKeysAsync(string accountName, CancellationToken cancellationToken = default(CancellationToken))
        {
            StorageAccount account = (await ListAsync(cancellationToken).ConfigureAwait(false)).FirstOrDefault(a => string.Equals(a.Name, accountName, StringComparison.OrdinalIgnoreCase));
            if (account == null) throw new Microsoft.Rest.Azure.CloudException("The storage account '" + accountName + "' was not found.");
            string[] id = account.Id.Split('/');
            int rg = Array.FindIndex(id, s => string.Equals(s, "resourceGroups", StringComparison.OrdinalIgnoreCase));
            return await ListKeysAsync(id[rg + 1], account.Name, cancellationToken).ConfigureAwait(false);
        }
        public StorageAccountListKeysResponse ListKeys(string accountName) { return RestCaller.Sync(ListKeysAsync(accountName)); }

        /// <summary>POST /subscriptions/{id}/providers/Microsoft.Storage/checkNameAvailability</summary>
        public async Task<CheckNameAvailabilityResponse> CheckNameAvailabilityAsync(string accountName, CancellationToken cancellationToken = default(CancellationToken))
        {
            var json = await client.Rest.SendAsync(HttpMethod.Post, client.Subscription + "/providers/Microsoft.Storage/checkNameAvailability?api-version=" + StorageManagementClient.ApiVersion,
                new { name = accountName, type = "Microsoft.Storage/storageAccounts" }, cancellationToken).ConfigureAwait(false);
            return json.ToObject<CheckNameAvailabilityResponse>(RestCaller.Serializer);
        }
        public CheckNameAvailabilityResponse CheckNameAvailability(string accountName) { return RestCaller.Sync(CheckNameAvailabilityAsync(accountName)); }
    }
}

namespace Microsoft.WindowsAzure.Management.Storage.Models
{
    public class StorageAccountProperties
    {
        public string Description { get; set; }
        public string Label { get; set; }
        public string Location { get; set; }
        public string AffinityGroup { get; set; }
        public string Status { get; set; }
        public IList<Uri> Endpoints { get; set; } = new List<Uri>();
        public string GeoPrimaryRegion { get; set; }
        public string GeoSecondaryRegion { get; set; }
        public string StatusOfGeoPrimaryRegion { get; set; }
        public string StatusOfGeoSecondaryRegion { get; set; }
        public string AccountType { get; set; }
        public DateTime CreationTime { get; set; }
        public DateTime LastGeoFailoverTime { get; set; }
    }

    public class StorageAccount
    {
        public string Name { get; set; }
        public Uri Uri { get; set; }
        public StorageAccountProperties Properties { get; set; }
        public IDictionary<string, string> ExtendedProperties { get; set; } = new Dictionary<string, string>();
    }

    /// <summary>The classic storage services of a subscription; enumerable as the accounts.</summary>
    [Newtonsoft.Json.JsonObject]
    public class StorageAccountListResponse : IEnumerable<StorageAccount>
    {
        public IList<StorageAccount> StorageAccounts { get; set; } = new List<StorageAccount>();
        public IEnumerator<StorageAccount> GetEnumerator() { return StorageAccounts.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class StorageAccountGetKeysResponse
    {
        public Uri Uri { get; set; }
        public string PrimaryKey { get; set; }
        public string SecondaryKey { get; set; }
    }
}

namespace Microsoft.WindowsAzure.Management.Storage
{
    using Microsoft.Azure;
    using Microsoft.WindowsAzure.Management.Storage.Models;

    public class StorageManagementClient : IDisposable
    {
        internal readonly RestCaller Rest;
        public StorageManagementClient(SubscriptionCloudCredentials credentials)
        {
            Credentials = credentials; Rest = Auth.Classic(credentials); StorageAccounts = new StorageAccountOperations(this);
        }
        public SubscriptionCloudCredentials Credentials { get; private set; }
        public Uri BaseUri { get { return AzureSdkStandIn.Endpoints.BaseUri; } }
        public IStorageAccountOperations StorageAccounts { get; private set; }
        internal string Services { get { return "/" + Uri.EscapeDataString(Credentials.SubscriptionId) + "/services/storageservices"; } }
        public void Dispose() { }
    }

    public interface IStorageAccountOperations
    {
        Task<StorageAccountListResponse> ListAsync(CancellationToken cancellationToken = default(CancellationToken));
        StorageAccountListResponse List();
        Task<StorageAccountGetKeysResponse> GetKeysAsync(string accountName, CancellationToken cancellationToken = default(CancellationToken));
        StorageAccountGetKeysResponse GetKeys(string accountName);
    }

    public class StorageAccountOperations : IStorageAccountOperations
    {
        readonly StorageManagementClient client;
        internal StorageAccountOperations(StorageManagementClient client) { this.client = client; }

        /// <summary>GET /{subscriptionId}/services/storageservices</summary>
        public Task<StorageAccountListResponse> ListAsync(CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.Rest.GetAsync<StorageAccountListResponse>(client.Services, cancellationToken);
        }
        public StorageAccountListResponse List() { return RestCaller.Sync(ListAsync()); }

        /// <summary>GET /{subscriptionId}/services/storageservices/{name}/keys</summary>
        public Task<StorageAccountGetKeysResponse> GetKeysAsync(string accountName, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (accountName == null) throw new ArgumentNullException("accountName");
            return client.Rest.GetAsync<StorageAccountGetKeysResponse>(client.Services + "/" + Uri.EscapeDataString(accountName) + "/keys", cancellationToken);
        }
        public StorageAccountGetKeysResponse GetKeys(string accountName) { return RestCaller.Sync(GetKeysAsync(accountName)); }
    }

    public static class StorageAccountOperationsExtensions
    {
        public static StorageAccountListResponse List(this IStorageAccountOperations operations) { return operations.List(); }
        public static StorageAccountGetKeysResponse GetKeys(this IStorageAccountOperations operations, string accountName) { return operations.GetKeys(accountName); }
    }
}
