// Stand-in for Microsoft.Azure.Common (Hyak-era credentials) and the classic subscription list.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;
using AzureSdkStandIn;
using Microsoft.Rest;

namespace Microsoft.Azure
{
    public abstract class CloudCredentials
    {
        public virtual Task ProcessHttpRequestAsync(HttpRequestMessage request, CancellationToken cancellationToken) { return Task.FromResult(0); }
    }

    public abstract class SubscriptionCloudCredentials : CloudCredentials
    {
        public abstract string SubscriptionId { get; }
    }

    /// <summary>Bearer token credentials, optionally bound to one subscription.</summary>
    public class TokenCloudCredentials : SubscriptionCloudCredentials
    {
        readonly string subscriptionId;
        public string Token { get; set; }
        public TokenCloudCredentials(string token) : this(null, token) { }
        public TokenCloudCredentials(string subscriptionId, string token)
        {
            if (token == null) throw new ArgumentNullException("token");
            this.subscriptionId = subscriptionId; Token = token;
        }
        public override string SubscriptionId { get { return subscriptionId; } }
        public override Task ProcessHttpRequestAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", Token);
            return Task.FromResult(0);
        }
    }

    /// <summary>Names one resource for ResourceOperations.GetAsync.</summary>
    public class ResourceIdentity
    {
        public ResourceIdentity() { }
        public ResourceIdentity(string resourceName, string resourceType, string resourceProviderApiVersion)
        {
            ResourceName = resourceName; ResourceType = resourceType; ResourceProviderApiVersion = resourceProviderApiVersion;
        }
        public string ResourceName { get; set; }
        public string ResourceType { get; set; }
        public string ResourceProviderNamespace { get; set; }
        public string ParentResourcePath { get; set; }
        public string ResourceProviderApiVersion { get; set; }
    }
}

namespace AzureSdkStandIn
{
    internal static class Auth
    {
        internal static RestCaller For(Microsoft.Azure.CloudCredentials credentials)
        {
            if (credentials == null) throw new ArgumentNullException("credentials");
            return new RestCaller(credentials.ProcessHttpRequestAsync);
        }
        internal static RestCaller For(ServiceClientCredentials credentials)
        {
            if (credentials == null) throw new ArgumentNullException("credentials");
            return new RestCaller(credentials.ProcessHttpRequestAsync);
        }
        /// <summary>The classic Service Management API: a version header on every call.</summary>
        internal static RestCaller Classic(Microsoft.Azure.CloudCredentials credentials)
        {
            if (credentials == null) throw new ArgumentNullException("credentials");
            return new RestCaller(async (request, ct) =>
            {
                request.Headers.Add("x-ms-version", "2015-04-01");
                await credentials.ProcessHttpRequestAsync(request, ct).ConfigureAwait(false);
            });
        }
    }
}
