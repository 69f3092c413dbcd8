// Stand-in for Microsoft.Azure.Management.Resources (Hyak era): resource groups, resources,
// deployments, deployment operations and providers of one subscription, over Resource Manager REST.
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using AzureSdkStandIn;
using Microsoft.Rest.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Microsoft.Azure.Management.Resources.Models
{
    [JsonTransformation]
    public class ResourceGroupExtended
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Location { get; set; }
        [JsonProperty("properties.provisioningState")] public string ProvisioningState { get; set; }
        public IDictionary<string, string> Tags { get; set; }
    }

    public class ResourceGroupListParameters
    {
        public string TagName { get; set; }
        public string TagValue { get; set; }
        public int? Top { get; set; }
    }

    public class ResourceGroupListResult
    {
        [JsonProperty("value")] public IList<ResourceGroupExtended> ResourceGroups { get; set; } = new List<ResourceGroupExtended>();
        public string NextLink { get; set; }
    }

    public class ResourceListParameters
    {
        public string ResourceGroupName { get; set; }
        public string ResourceType { get; set; }
        public string TagName { get; set; }
        public string TagValue { get; set; }
        public int? Top { get; set; }
    }

    public class GenericResourceExtended
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Type { get; set; }
        public string Location { get; set; }
        public IDictionary<string, string> Tags { get; set; }
        [JsonConverter(typeof(RawJsonStringConverter))] public string Properties { get; set; }
    }

    public class ResourceListResult
    {
        [JsonProperty("value")] public IList<GenericResourceExtended> Resources { get; set; } = new List<GenericResourceExtended>();
        public string NextLink { get; set; }
    }

    public class ResourceGetResult
    {
        public GenericResourceExtended Resource { get; set; }
    }

    public class DeploymentProperties
    {
        public string Mode { get; set; }
        [JsonConverter(typeof(RawJsonStringConverter))] public string Parameters { get; set; }
        [JsonConverter(typeof(RawJsonStringConverter))] public string Template { get; set; }
    }

    public class DeploymentPropertiesExtended : DeploymentProperties
    {
        public string ProvisioningState { get; set; }
        public string CorrelationId { get; set; }
        public DateTime Timestamp { get; set; }
        [JsonConverter(typeof(Iso8601TimeSpanConverter))] public TimeSpan Duration { get; set; }
        [JsonConverter(typeof(RawJsonStringConverter))] public string Outputs { get; set; }
    }

    public class DeploymentExtended
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public DeploymentPropertiesExtended Properties { get; set; }
    }

    public class DeploymentListParameters
    {
        public string ProvisioningState { get; set; }
        public int? Top { get; set; }
    }

    public class DeploymentListResult
    {
        [JsonProperty("value")] public IList<DeploymentExtended> Deployments { get; set; } = new List<DeploymentExtended>();
        public string NextLink { get; set; }
    }

    public class TargetResource
    {
        public string Id { get; set; }
        public string ResourceName { get; set; }
        public string ResourceType { get; set; }
    }

    public class DeploymentOperationProperties
    {
        public string ProvisioningState { get; set; }
        public DateTime Timestamp { get; set; }
        public string StatusCode { get; set; }
        [JsonConverter(typeof(RawJsonStringConverter))] public string StatusMessage { get; set; }
        public TargetResource TargetResource { get; set; }
    }

    public class DeploymentOperation
    {
        public string Id { get; set; }
        public string OperationId { get; set; }
        public DeploymentOperationProperties Properties { get; set; }
    }

    public class DeploymentOperationsListParameters
    {
        public int? Top { get; set; }
    }

    public class DeploymentOperationsListResult
    {
        [JsonProperty("value")] public IList<DeploymentOperation> Operations { get; set; } = new List<DeploymentOperation>();
        public string NextLink { get; set; }
    }

    public class ProviderResourceType
    {
        [JsonProperty("resourceType")] public string Name { get; set; }
        public IList<string> Locations { get; set; } = new List<string>();
        public IList<string> ApiVersions { get; set; } = new List<string>();
    }

    public class Provider
    {
        public string Id { get; set; }
        public string Namespace { get; set; }
        public string RegistrationState { get; set; }
        public IList<ProviderResourceType> ResourceTypes { get; set; } = new List<ProviderResourceType>();
    }

    public class ProviderGetResult
    {
        public Provider Provider { get; set; }
    }

    public class ProviderListParameters
    {
        public int? Top { get; set; }
    }

    public class ProviderListResult
    {
        [JsonProperty("value")] public IList<Provider> Providers { get; set; } = new List<Provider>();
        public string NextLink { get; set; }
    }
}

namespace Microsoft.Azure.Management.Resources
{
    using Microsoft.Azure.Management.Resources.Models;

    public class ResourceManagementClient : IDisposable
    {
        internal const string ApiVersion = "2014-04-01-preview";
        internal RestCaller Rest;

        public ResourceManagementClient() { Init(); }
        public ResourceManagementClient(SubscriptionCloudCredentials credentials) { Credentials = credentials; Rest = Auth.For(credentials); Init(); }

        void Init()
        {
            ResourceGroups = new ResourceGroupOperations(this);
            Resources = new ResourceOperations(this);
            Deployments = new DeploymentOperations(this);
            DeploymentOperations = new DeploymentOperationOperations(this);
            Providers = new ProviderOperations(this);
        }

        public SubscriptionCloudCredentials Credentials { get; private set; }
        public Uri BaseUri { get { return Endpoints.BaseUri; } }
        public ResourceGroupOperations ResourceGroups { get; private set; }
        public ResourceOperations Resources { get; private set; }
        public DeploymentOperations Deployments { get; private set; }
        public DeploymentOperationOperations DeploymentOperations { get; private set; }
        public ProviderOperations Providers { get; private set; }

        internal string Subscription
        {
            get
            {
                if (Credentials == null) throw new InvalidOperationException("The client has no credentials.");
                return "/subscriptions/" + Uri.EscapeDataString(Credentials.SubscriptionId);
            }
        }

        internal Task<T> GetAsync<T>(string pathOrUrl, CancellationToken cancellationToken)
        {
            if (Rest == null) throw new InvalidOperationException("The client has no credentials.");
            return Rest.GetAsync<T>(pathOrUrl, cancellationToken);
        }

        internal static string Top(string path, int? top) { return top.HasValue ? RestCaller.Query(path, "$top", top.Value.ToString()) : path; }

        public void Dispose() { }
    }

    public class ResourceGroupOperations
    {
        readonly ResourceManagementClient client;
        internal ResourceGroupOperations(ResourceManagementClient client) { this.client = client; }

        /// <summary>GET /subscriptions/{id}/resourcegroups</summary>
        public Task<ResourceGroupListResult> ListAsync(ResourceGroupListParameters parameters, CancellationToken cancellationToken = default(CancellationToken))
        {
            string path = client.Subscription + "/resourcegroups?api-version=" + ResourceManagementClient.ApiVersion;
            if (parameters != null)
            {
                if (parameters.TagName != null)
                    path = RestCaller.Query(path, "$filter", "tagname eq '" + parameters.TagName + "'" + (parameters.TagValue != null ? " and tagvalue eq '" + parameters.TagValue + "'" : ""));
                path = ResourceManagementClient.Top(path, parameters.Top);
            }
            return client.GetAsync<ResourceGroupListResult>(path, cancellationToken);
        }

        public ResourceGroupListResult List(ResourceGroupListParameters parameters) { return RestCaller.Sync(ListAsync(parameters)); }

        public Task<ResourceGroupListResult> ListNextAsync(string nextLink, CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.GetAsync<ResourceGroupListResult>(nextLink, cancellationToken);
        }
    }

    public class ResourceOperations
    {
        readonly ResourceManagementClient client;
        internal ResourceOperations(ResourceManagementClient client) { this.client = client; }

        /// <summary>GET /subscriptions/{id}[/resourceGroups/{rg}]/resources</summary>
        public Task<ResourceListResult> ListAsync(ResourceListParameters parameters, CancellationToken cancellationToken = default(CancellationToken))
        {
            string path = client.Subscription;
            if (parameters != null && !string.IsNullOrEmpty(parameters.ResourceGroupName)) path += "/resourceGroups/" + Uri.EscapeDataString(parameters.ResourceGroupName);
            path += "/resources?api-version=" + ResourceManagementClient.ApiVersion;
            if (parameters != null)
            {
                var filter = new List<string>();
                if (parameters.ResourceType != null) filter.Add("resourceType eq '" + parameters.ResourceType + "'");
                if (parameters.TagName != null) filter.Add("tagname eq '" + parameters.TagName + "'");
                if (parameters.TagValue != null) filter.Add("tagvalue eq '" + parameters.TagValue + "'");
                if (filter.Count > 0) path = RestCaller.Query(path, "$filter", string.Join(" and ", filter));
                path = ResourceManagementClient.Top(path, parameters.Top);
            }
            return client.GetAsync<ResourceListResult>(path, cancellationToken);
        }

        public ResourceListResult List(ResourceListParameters parameters) { return RestCaller.Sync(ListAsync(parameters)); }

        public Task<ResourceListResult> ListNextAsync(string nextLink, CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.GetAsync<ResourceListResult>(nextLink, cancellationToken);
        }

        /// <summary>GET /subscriptions/{id}/resourcegroups/{rg}/providers/{ns}/{parent}/{type}/{name}</summary>
        public async Task<ResourceGetResult> GetAsync(string resourceGroupName, ResourceIdentity identity, CancellationToken cancellationToken = default(CancellationToken))
        {
            string type = identity.ResourceType ?? "";
            string ns = identity.ResourceProviderNamespace;
            if (ns == null && type.Contains("/")) { ns = type.Substring(0, type.IndexOf('/')); type = type.Substring(ns.Length + 1); }
            string path = client.Subscription + "/resourcegroups/" + Uri.EscapeDataString(resourceGroupName) + "/providers/" + ns + "/"
                + (string.IsNullOrEmpty(identity.ParentResourcePath) ? "" : identity.ParentResourcePath + "/") + type + "/" + Uri.EscapeDataString(identity.ResourceName)
                + "?api-version=" + identity.ResourceProviderApiVersion;
            return new ResourceGetResult { Resource = await client.GetAsync<GenericResourceExtended>(path, cancellationToken).ConfigureAwait(false) };
        }
    }

    public class DeploymentOperations
    {
        readonly ResourceManagementClient client;
        internal DeploymentOperations(ResourceManagementClient client) { this.client = client; }

        /// <summary>GET /subscriptions/{id}/resourcegroups/{rg}/deployments</summary>
        public Task<DeploymentListResult> ListAsync(string resourceGroupName, DeploymentListParameters parameters, CancellationToken cancellationToken = default(CancellationToken))
        {
            string path = client.Subscription + "/resourcegroups/" + Uri.EscapeDataString(resourceGroupName) + "/deployments?api-version=" + ResourceManagementClient.ApiVersion;
            if (parameters != null)
            {
                if (parameters.ProvisioningState != null) path = RestCaller.Query(path, "$filter", "provisioningState eq '" + parameters.ProvisioningState + "'");
                path = ResourceManagementClient.Top(path, parameters.Top);
            }
            return client.GetAsync<DeploymentListResult>(path, cancellationToken);
        }

        public DeploymentListResult List(string resourceGroupName, DeploymentListParameters parameters) { return RestCaller.Sync(ListAsync(resourceGroupName, parameters)); }

        public Task<DeploymentListResult> ListNextAsync(string nextLink, CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.GetAsync<DeploymentListResult>(nextLink, cancellationToken);
        }
    }

    public class DeploymentOperationOperations
    {
        readonly ResourceManagementClient client;
        internal DeploymentOperationOperations(ResourceManagementClient client) { this.client = client; }

        /// <summary>GET /subscriptions/{id}/resourcegroups/{rg}/deployments/{name}/operations</summary>
        public Task<DeploymentOperationsListResult> ListAsync(string resourceGroupName, string deploymentName, DeploymentOperationsListParameters parameters, CancellationToken cancellationToken = default(CancellationToken))
        {
            string path = client.Subscription + "/resourcegroups/" + Uri.EscapeDataString(resourceGroupName) + "/deployments/" + Uri.EscapeDataString(deploymentName)
                + "/operations?api-version=" + ResourceManagementClient.ApiVersion;
            if (parameters != null) path = ResourceManagementClient.Top(path, parameters.Top);
            return client.GetAsync<DeploymentOperationsListResult>(path, cancellationToken);
        }

        public Task<DeploymentOperationsListResult> ListNextAsync(string nextLink, CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.GetAsync<DeploymentOperationsListResult>(nextLink, cancellationToken);
        }
    }

    public class ProviderOperations
    {
        readonly ResourceManagementClient client;
        internal ProviderOperations(ResourceManagementClient client) { this.client = client; }

        /// <summary>GET /subscriptions/{id}/providers/{namespace}</summary>
        public async Task<ProviderGetResult> GetAsync(string resourceProviderNamespace, CancellationToken cancellationToken = default(CancellationToken))
        {
            string path = client.Subscription + "/providers/" + Uri.EscapeDataString(resourceProviderNamespace) + "?api-version=" + ResourceManagementClient.ApiVersion;
            return new ProviderGetResult { Provider = await client.GetAsync<Provider>(path, cancellationToken).ConfigureAwait(false) };
        }

        public ProviderGetResult Get(string resourceProviderNamespace) { return RestCaller.Sync(GetAsync(resourceProviderNamespace)); }

        /// <summary>GET /subscriptions/{id}/providers</summary>
        public Task<ProviderListResult> ListAsync(ProviderListParameters parameters, CancellationToken cancellationToken = default(CancellationToken))
        {
            string path = client.Subscription + "/providers?api-version=" + ResourceManagementClient.ApiVersion;
            if (parameters != null) path = ResourceManagementClient.Top(path, parameters.Top);
            return client.GetAsync<ProviderListResult>(path, cancellationToken);
        }

        public ProviderListResult List(ProviderListParameters parameters) { return RestCaller.Sync(ListAsync(parameters)); }
    }
}
