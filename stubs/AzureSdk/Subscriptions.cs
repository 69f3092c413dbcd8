// Stand-in for Microsoft.Azure.Subscriptions (Resource Manager) and
// Microsoft.WindowsAzure.Subscriptions (classic): the subscription list of the signed-in tenant.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using AzureSdkStandIn;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Microsoft.Azure.Subscriptions.Models
{
    public class Subscription
    {
        public string Id { get; set; }
        public string SubscriptionId { get; set; }
        public string DisplayName { get; set; }
        public string State { get; set; }
    }

    public class SubscriptionListResult
    {
        public IList<Subscription> Subscriptions { get; set; } = new List<Subscription>();
        public string NextLink { get; set; }
    }
}

namespace Microsoft.Azure.Subscriptions
{
    using Microsoft.Azure.Subscriptions.Models;

    public class SubscriptionClient : IDisposable
    {
        internal readonly RestCaller Rest;
        public SubscriptionClient(CloudCredentials credentials) { Rest = Auth.For(credentials); Subscriptions = new SubscriptionOperations(this); }
        public SubscriptionOperations Subscriptions { get; private set; }
        public void Dispose() { }
    }

    public class SubscriptionOperations
    {
        readonly SubscriptionClient client;
        internal SubscriptionOperations(SubscriptionClient client) { this.client = client; }

        /// <summary>GET /subscriptions (every page).</summary>
        public async Task<SubscriptionListResult> ListAsync(CancellationToken cancellationToken)
        {
            var result = new SubscriptionListResult();
            string link = "/subscriptions?api-version=2014-04-01-preview";
            while (!string.IsNullOrEmpty(link))
            {
                JToken page = await client.Rest.SendAsync(System.Net.Http.HttpMethod.Get, link, null, cancellationToken).ConfigureAwait(false);
                foreach (JToken s in (JArray)page["value"] ?? new JArray()) result.Subscriptions.Add(s.ToObject<Subscription>(RestCaller.Serializer));
                link = (string)page["nextLink"];
            }
            return result;
        }
    }
}

namespace Microsoft.WindowsAzure.Subscriptions.Models
{
    public enum SubscriptionStatus { Active, Disabled, Deleted, Warned }

    /// <summary>The classic subscription list (Service Management API "List Subscriptions").</summary>
    [Newtonsoft.Json.JsonObject]
    public class SubscriptionListOperationResponse : IEnumerable<SubscriptionListOperationResponse.Subscription>
    {
        public string RequestId { get; set; }
        public IList<Subscription> Subscriptions { get; set; } = new List<Subscription>();
        public IEnumerator<Subscription> GetEnumerator() { return Subscriptions.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }

        public class Subscription
        {
            public string SubscriptionId { get; set; }
            public string SubscriptionName { get; set; }
            public SubscriptionStatus SubscriptionStatus { get; set; }
            public string AccountAdminLiveEmailId { get; set; }
            public string ServiceAdminLiveEmailId { get; set; }
            public string ActiveDirectoryTenantId { get; set; }
            public DateTime Created { get; set; }
            public int MaximumCoreCount { get; set; }
            public int CurrentCoreCount { get; set; }
            public int MaximumStorageAccounts { get; set; }
            public int CurrentStorageAccounts { get; set; }
            public int MaximumHostedServices { get; set; }
            public int CurrentHostedServices { get; set; }
            public int MaximumVirtualNetworkSites { get; set; }
            public int MaximumLocalNetworkSites { get; set; }
            public int MaximumDnsServers { get; set; }
        }
    }
}

namespace Microsoft.WindowsAzure.Subscriptions
{
    using Microsoft.Azure;
    using Microsoft.WindowsAzure.Subscriptions.Models;

    public class SubscriptionClient : IDisposable
    {
        internal readonly RestCaller Rest;
        public SubscriptionClient(CloudCredentials credentials) { Rest = Auth.Classic(credentials); Subscriptions = new SubscriptionOperations(this); }
        public SubscriptionOperations Subscriptions { get; private set; }
        public void Dispose() { }
    }

    public class SubscriptionOperations
    {
        readonly SubscriptionClient client;
        internal SubscriptionOperations(SubscriptionClient client) { this.client = client; }

        /// <summary>GET /subscriptions with the classic version header.</summary>
        public async Task<SubscriptionListOperationResponse> ListAsync(CancellationToken cancellationToken = default(CancellationToken))
        {
            return await client.Rest.GetAsync<SubscriptionListOperationResponse>("/subscriptions", cancellationToken).ConfigureAwait(false);
        }
    }
}
