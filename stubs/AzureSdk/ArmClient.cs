// Stand-in plumbing shared by the AutoRest-era clients (Compute, Network, Storage, Authorization,
// Insights): credentials, subscription, paging.
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Rest;
using Microsoft.Rest.Azure;
using Newtonsoft.Json.Linq;

namespace AzureSdkStandIn
{
    public abstract class ArmServiceClient : IDisposable
    {
        internal readonly RestCaller Rest;

        protected ArmServiceClient(ServiceClientCredentials credentials)
        {
            Credentials = credentials;
            Rest = Auth.For(credentials);
        }

        public ServiceClientCredentials Credentials { get; private set; }
        public string SubscriptionId { get; set; }
        public Uri BaseUri { get { return Endpoints.BaseUri; } }
        public abstract string ApiVersion { get; }

        internal string Subscription
        {
            get
            {
                if (string.IsNullOrEmpty(SubscriptionId)) throw new ValidationException(ValidationRules.CannotBeNull, "this.Client.SubscriptionId");
                return "/subscriptions/" + Uri.EscapeDataString(SubscriptionId);
            }
        }

        internal string Versioned(string path) { return RestCaller.Query(path, "api-version", ApiVersion); }

        internal Task<JToken> SendAsync(HttpMethod method, string pathOrUrl, object body, CancellationToken cancellationToken)
        {
            return Rest.SendAsync(method, pathOrUrl, body, cancellationToken);
        }

        internal async Task<T> GetAsync<T>(string pathOrUrl, CancellationToken cancellationToken)
        {
            return (await Rest.SendAsync(HttpMethod.Get, pathOrUrl, null, cancellationToken).ConfigureAwait(false)).ToObject<T>(RestCaller.Serializer);
        }

        internal async Task<AzureOperationResponse<T>> ResponseAsync<T>(HttpMethod method, string pathOrUrl, object body, CancellationToken cancellationToken)
        {
            JToken json = await Rest.SendAsync(method, pathOrUrl, body, cancellationToken).ConfigureAwait(false);
            return new AzureOperationResponse<T> { Body = json.ToObject<T>(RestCaller.Serializer) };
        }

        internal Task<Page<T>> PageAsync<T>(string pathOrUrl, CancellationToken cancellationToken) { return GetAsync<Page<T>>(pathOrUrl, cancellationToken); }

        /// <summary>Every item of a list that answers in pages.</summary>
        internal async Task<IList<T>> AllAsync<T>(string pathOrUrl, CancellationToken cancellationToken)
        {
            var all = new List<T>();
            while (!string.IsNullOrEmpty(pathOrUrl))
            {
                Page<T> page = await PageAsync<T>(pathOrUrl, cancellationToken).ConfigureAwait(false);
                all.AddRange(page);
                pathOrUrl = page.NextPageLink;
            }
            return all;
        }

        internal static string Filter<T>(string path, Microsoft.Rest.Azure.OData.ODataQuery<T> query) where T : class
        {
            if (query == null) return path;
            string q = query.ToString();
            return string.IsNullOrEmpty(q) ? path : path + (path.Contains("?") ? "&" : "?") + q;
        }

        public void Dispose() { }
    }
}

namespace AzureSdkStandIn
{
    /// <summary>One page of a Resource Manager list: {"value": [...], "nextLink": ".."}.</summary>
    [Newtonsoft.Json.JsonObject]
    internal class Page<T> : IPage<T>
    {
        [Newtonsoft.Json.JsonProperty("nextLink")] public string NextPageLink { get; set; }
        [Newtonsoft.Json.JsonProperty("value")] public IList<T> Items { get; set; } = new List<T>();
        public IEnumerator<T> GetEnumerator() { return Items.GetEnumerator(); }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }
}
