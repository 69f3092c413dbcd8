// Stand-in for Microsoft.WindowsAzure.Management.Network (classic Service Management API):
// virtual network sites and network security groups with their rules.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using AzureSdkStandIn;

namespace Microsoft.WindowsAzure.Management.Network.Models
{
    [Newtonsoft.Json.JsonObject]
    public class NetworkListResponse : IEnumerable<NetworkListResponse.VirtualNetworkSite>
    {
        public IList<VirtualNetworkSite> VirtualNetworkSites { get; set; } = new List<VirtualNetworkSite>();
        public IEnumerator<VirtualNetworkSite> GetEnumerator() { return VirtualNetworkSites.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }

        public class AddressSpace { public IList<string> AddressPrefixes { get; set; } = new List<string>(); }

        public class DnsServer
        {
            public string Name { get; set; }
            public string Address { get; set; }
        }

        public class Subnet
        {
            public string Name { get; set; }
            public string AddressPrefix { get; set; }
            public string NetworkSecurityGroup { get; set; }
        }

        public class VirtualNetworkSite
        {
            public string Name { get; set; }
            public string Label { get; set; }
            public string Id { get; set; }
            public string AffinityGroup { get; set; }
            public string Location { get; set; }
            public string State { get; set; }
            public AddressSpace AddressSpace { get; set; }
            public IList<Subnet> Subnets { get; set; } = new List<Subnet>();
            public IList<DnsServer> DnsServers { get; set; } = new List<DnsServer>();
        }
    }

    public class NetworkSecurityGroup
    {
        public string Name { get; set; }
        public string Label { get; set; }
        public string Location { get; set; }
    }

    [Newtonsoft.Json.JsonObject]

    public class NetworkSecurityGroupListResponse : IEnumerable<NetworkSecurityGroup>
    {
        public IList<NetworkSecurityGroup> NetworkSecurityGroups { get; set; } = new List<NetworkSecurityGroup>();
        public IEnumerator<NetworkSecurityGroup> GetEnumerator() { return NetworkSecurityGroups.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class NetworkSecurityRule
    {
        public string Name { get; set; }
        public string Type { get; set; }
        public int Priority { get; set; }
        public string Action { get; set; }
        public string SourceAddressPrefix { get; set; }
        public string SourcePortRange { get; set; }
        public string DestinationAddressPrefix { get; set; }
        public string DestinationPortRange { get; set; }
        public string Protocol { get; set; }
        public string State { get; set; }
        public bool IsDefault { get; set; }
    }

    public class NetworkSecurityGroupGetResponse
    {
        public string Name { get; set; }
        public string Label { get; set; }
        public string Location { get; set; }
        public IList<NetworkSecurityRule> Rules { get; set; } = new List<NetworkSecurityRule>();
    }
}

namespace Microsoft.WindowsAzure.Management.Network
{
    using Microsoft.Azure;
    using Microsoft.WindowsAzure.Management.Network.Models;

    public class NetworkManagementClient : IDisposable
    {
        internal readonly RestCaller Rest;
        public NetworkManagementClient(SubscriptionCloudCredentials credentials)
        {
            Credentials = credentials; Rest = Auth.Classic(credentials);
            Networks = new NetworkOperations(this);
            NetworkSecurityGroups = new NetworkSecurityGroupOperations(this);
        }
        public SubscriptionCloudCredentials Credentials { get; private set; }
        public Uri BaseUri { get { return Endpoints.BaseUri; } }
        public NetworkOperations Networks { get; private set; }
        public NetworkSecurityGroupOperations NetworkSecurityGroups { get; private set; }
        internal string Services { get { return "/" + Uri.EscapeDataString(Credentials.SubscriptionId) + "/services"; } }
        public void Dispose() { }
    }

    public class NetworkOperations
    {
        readonly NetworkManagementClient client;
        internal NetworkOperations(NetworkManagementClient client) { this.client = client; }

        /// <summary>GET /{subscriptionId}/services/networking/virtualnetwork</summary>
        public Task<NetworkListResponse> ListAsync(CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.Rest.GetAsync<NetworkListResponse>(client.Services + "/networking/virtualnetwork", cancellationToken);
        }
        public NetworkListResponse List() { return RestCaller.Sync(ListAsync()); }
    }

    public class NetworkSecurityGroupOperations
    {
        readonly NetworkManagementClient client;
        internal NetworkSecurityGroupOperations(NetworkManagementClient client) { this.client = client; }

        /// <summary>GET /{subscriptionId}/services/networking/networksecuritygroups</summary>
        public Task<NetworkSecurityGroupListResponse> ListAsync(CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.Rest.GetAsync<NetworkSecurityGroupListResponse>(client.Services + "/networking/networksecuritygroups", cancellationToken);
        }
        public NetworkSecurityGroupListResponse List() { return RestCaller.Sync(ListAsync()); }

        /// <summary>GET /{subscriptionId}/services/networking/networksecuritygroups/{name}?detaillevel={detailLevel}</summary>
        public Task<NetworkSecurityGroupGetResponse> GetAsync(string networkSecurityGroupName, string detailLevel, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (networkSecurityGroupName == null) throw new ArgumentNullException("networkSecurityGroupName");
            string path = RestCaller.Query(client.Services + "/networking/networksecuritygroups/" + Uri.EscapeDataString(networkSecurityGroupName), "detaillevel", detailLevel);
            return client.Rest.GetAsync<NetworkSecurityGroupGetResponse>(path, cancellationToken);
        }
        public NetworkSecurityGroupGetResponse Get(string networkSecurityGroupName, string detailLevel) { return RestCaller.Sync(GetAsync(networkSecurityGroupName, detailLevel)); }
    }
}
