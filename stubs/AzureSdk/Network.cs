// Stand-in for Microsoft.Azure.Management.Network (Resource Manager): virtual networks, network
// interfaces, network security groups and public IP addresses of a resource group.
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using AzureSdkStandIn;
using Microsoft.Rest;
using Microsoft.Rest.Azure;
using Microsoft.Rest.Serialization;
using Newtonsoft.Json;

namespace Microsoft.Azure.Management.Network.Models
{
    public class SubResource { public string Id { get; set; } }

    public class AddressSpace { public IList<string> AddressPrefixes { get; set; } = new List<string>(); }

    public class DhcpOptions { public IList<string> DnsServers { get; set; } = new List<string>(); }

    [JsonTransformation]
    public class Subnet
    {
        public string Id { get; set; }
        public string Name { get; set; }
        [JsonProperty("properties.addressPrefix")] public string AddressPrefix { get; set; }
        [JsonProperty("properties.networkSecurityGroup")] public NetworkSecurityGroup NetworkSecurityGroup { get; set; }
        [JsonProperty("properties.provisioningState")] public string ProvisioningState { get; set; }
    }

    [JsonTransformation]
    public class VirtualNetworkPeering
    {
        public string Id { get; set; }
        public string Name { get; set; }
        [JsonProperty("properties.allowVirtualNetworkAccess")] public bool? AllowVirtualNetworkAccess { get; set; }
        [JsonProperty("properties.allowForwardedTraffic")] public bool? AllowForwardedTraffic { get; set; }
        [JsonProperty("properties.allowGatewayTransit")] public bool? AllowGatewayTransit { get; set; }
        [JsonProperty("properties.useRemoteGateways")] public bool? UseRemoteGateways { get; set; }
        [JsonProperty("properties.remoteVirtualNetwork")] public SubResource RemoteVirtualNetwork { get; set; }
        [JsonProperty("properties.peeringState")] public string PeeringState { get; set; }
        [JsonProperty("properties.provisioningState")] public string ProvisioningState { get; set; }
    }

    [JsonTransformation]
    public class VirtualNetwork
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Type { get; set; }
        public string Location { get; set; }
        public IDictionary<string, string> Tags { get; set; }
        [JsonProperty("properties.addressSpace")] public AddressSpace AddressSpace { get; set; }
        [JsonProperty("properties.dhcpOptions")] public DhcpOptions DhcpOptions { get; set; }
        [JsonProperty("properties.subnets")] public IList<Subnet> Subnets { get; set; } = new List<Subnet>();
        [JsonProperty("properties.virtualNetworkPeerings")] public IList<VirtualNetworkPeering> VirtualNetworkPeerings { get; set; } = new List<VirtualNetworkPeering>();
        [JsonProperty("properties.provisioningState")] public string ProvisioningState { get; set; }
    }

    public class NetworkInterfaceDnsSettings
    {
        public IList<string> DnsServers { get; set; } = new List<string>();
        public IList<string> AppliedDnsServers { get; set; } = new List<string>();
        public string InternalDnsNameLabel { get; set; }
    }

    [JsonTransformation]
    public class NetworkInterfaceIPConfiguration
    {
        public string Id { get; set; }
        public string Name { get; set; }
        [JsonProperty("properties.privateIPAddress")] public string PrivateIPAddress { get; set; }
        [JsonProperty("properties.privateIPAllocationMethod")] public string PrivateIPAllocationMethod { get; set; }
        [JsonProperty("properties.privateIPAddressVersion")] public string PrivateIPAddressVersion { get; set; }
        [JsonProperty("properties.subnet")] public Subnet Subnet { get; set; }
        [JsonProperty("properties.publicIPAddress")] public PublicIPAddress PublicIPAddress { get; set; }
        [JsonProperty("properties.primary")] public bool? Primary { get; set; }
        [JsonProperty("properties.provisioningState")] public string ProvisioningState { get; set; }
    }

    [JsonTransformation]
    public class NetworkInterface
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Type { get; set; }
        public string Location { get; set; }
        public IDictionary<string, string> Tags { get; set; }
        [JsonProperty("properties.virtualMachine")] public SubResource VirtualMachine { get; set; }
        [JsonProperty("properties.networkSecurityGroup")] public NetworkSecurityGroup NetworkSecurityGroup { get; set; }
        [JsonProperty("properties.ipConfigurations")] public IList<NetworkInterfaceIPConfiguration> IpConfigurations { get; set; } = new List<NetworkInterfaceIPConfiguration>();
        [JsonProperty("properties.dnsSettings")] public NetworkInterfaceDnsSettings DnsSettings { get; set; }
        [JsonProperty("properties.macAddress")] public string MacAddress { get; set; }
        [JsonProperty("properties.primary")] public bool? Primary { get; set; }
        [JsonProperty("properties.enableAcceleratedNetworking")] public bool? EnableAcceleratedNetworking { get; set; }
        [JsonProperty("properties.enableIPForwarding")] public bool? EnableIPForwarding { get; set; }
        [JsonProperty("properties.provisioningState")] public string ProvisioningState { get; set; }
    }

    [JsonTransformation]
    public class SecurityRule
    {
        public string Id { get; set; }
        public string Name { get; set; }
        [JsonProperty("properties.description")] public string Description { get; set; }
        [JsonProperty("properties.protocol")] public string Protocol { get; set; }
        [JsonProperty("properties.sourcePortRange")] public string SourcePortRange { get; set; }
        [JsonProperty("properties.destinationPortRange")] public string DestinationPortRange { get; set; }
        [JsonProperty("properties.sourceAddressPrefix")] public string SourceAddressPrefix { get; set; }
        [JsonProperty("properties.destinationAddressPrefix")] public string DestinationAddressPrefix { get; set; }
        [JsonProperty("properties.access")] public string Access { get; set; }
        [JsonProperty("properties.priority")] public int? Priority { get; set; }
        [JsonProperty("properties.direction")] public string Direction { get; set; }
        [JsonProperty("properties.provisioningState")] public string ProvisioningState { get; set; }
    }

    [JsonTransformation]
    public class NetworkSecurityGroup
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Type { get; set; }
        public string Location { get; set; }
        public IDictionary<string, string> Tags { get; set; }
        [JsonProperty("properties.securityRules")] public IList<SecurityRule> SecurityRules { get; set; } = new List<SecurityRule>();
        [JsonProperty("properties.defaultSecurityRules")] public IList<SecurityRule> DefaultSecurityRules { get; set; } = new List<SecurityRule>();
        [JsonProperty("properties.networkInterfaces")] public IList<NetworkInterface> NetworkInterfaces { get; set; } = new List<NetworkInterface>();
        [JsonProperty("properties.subnets")] public IList<Subnet> Subnets { get; set; } = new List<Subnet>();
        [JsonProperty("properties.provisioningState")] public string ProvisioningState { get; set; }
    }

    public class PublicIPAddressDnsSettings
    {
        public string DomainNameLabel { get; set; }
        public string Fqdn { get; set; }
    }

    [JsonTransformation]
    public class PublicIPAddress
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Type { get; set; }
        public string Location { get; set; }
        public IDictionary<string, string> Tags { get; set; }
        [JsonProperty("properties.publicIPAllocationMethod")] public string PublicIPAllocationMethod { get; set; }
        [JsonProperty("properties.publicIPAddressVersion")] public string PublicIPAddressVersion { get; set; }
        [JsonProperty("properties.ipAddress")] public string IpAddress { get; set; }
        [JsonProperty("properties.dnsSettings")] public PublicIPAddressDnsSettings DnsSettings { get; set; }
        [JsonProperty("properties.idleTimeoutInMinutes")] public int? IdleTimeoutInMinutes { get; set; }
        [JsonProperty("properties.provisioningState")] public string ProvisioningState { get; set; }
    }
}

namespace Microsoft.Azure.Management.Network
{
    using Microsoft.Azure.Management.Network.Models;

    public class NetworkManagementClient : ArmServiceClient
    {
        public NetworkManagementClient(ServiceClientCredentials credentials, params DelegatingHandler[] handlers) : base(credentials)
        {
            VirtualNetworks = new NetworkResourceOperations<VirtualNetwork>(this, "virtualNetworks");
            NetworkInterfaces = new NetworkResourceOperations<NetworkInterface>(this, "networkInterfaces");
            NetworkSecurityGroups = new NetworkResourceOperations<NetworkSecurityGroup>(this, "networkSecurityGroups");
            PublicIPAddresses = new NetworkResourceOperations<PublicIPAddress>(this, "publicIPAddresses");
        }
        public override string ApiVersion { get { return "2017-03-01"; } }
        public NetworkResourceOperations<VirtualNetwork> VirtualNetworks { get; private set; }
        public NetworkResourceOperations<NetworkInterface> NetworkInterfaces { get; private set; }
        public NetworkResourceOperations<NetworkSecurityGroup> NetworkSecurityGroups { get; private set; }
        public NetworkResourceOperations<PublicIPAddress> PublicIPAddresses { get; private set; }
    }

    /// <summary>List and get of one Microsoft.Network resource type.</summary>
    public class NetworkResourceOperations<T>
    {
        readonly NetworkManagementClient client;
        readonly string type;
        internal NetworkResourceOperations(NetworkManagementClient client, string type) { this.client = client; this.type = type; }

        string Group(string resourceGroupName)
        {
            if (resourceGroupName == null) throw new ValidationException(ValidationRules.CannotBeNull, "resourceGroupName");
            return client.Subscription + "/resourceGroups/" + Uri.EscapeDataString(resourceGroupName) + "/providers/Microsoft.Network/" + type;
        }

        /// <summary>GET .../resourceGroups/{rg}/providers/Microsoft.Network/{type} (first page)</summary>
        public async Task<IPage<T>> ListAsync(string resourceGroupName, CancellationToken cancellationToken = default(CancellationToken))
        {
            return await client.PageAsync<T>(client.Versioned(Group(resourceGroupName)), cancellationToken).ConfigureAwait(false);
        }
        public IPage<T> List(string resourceGroupName) { return RestCaller.Sync(ListAsync(resourceGroupName)); }

        /// <summary>GET /subscriptions/{id}/providers/Microsoft.Network/{type} (first page)</summary>
        public async Task<IPage<T>> ListAllAsync(CancellationToken cancellationToken = default(CancellationToken))
        {
            return await client.PageAsync<T>(client.Versioned(client.Subscription + "/providers/Microsoft.Network/" + type), cancellationToken).ConfigureAwait(false);
        }
        public IPage<T> ListAll() { return RestCaller.Sync(ListAllAsync()); }

        public async Task<IPage<T>> ListNextAsync(string nextPageLink, CancellationToken cancellationToken = default(CancellationToken))
        {
            return await client.PageAsync<T>(nextPageLink, cancellationToken).ConfigureAwait(false);
        }
        public IPage<T> ListNext(string nextPageLink) { return RestCaller.Sync(ListNextAsync(nextPageLink)); }

        /// <summary>GET .../resourceGroups/{rg}/providers/Microsoft.Network/{type}/{name}</summary>
        public Task<T> GetAsync(string resourceGroupName, string name, string expand = null, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (name == null) throw new ValidationException(ValidationRules.CannotBeNull, "name");
            string path = client.Versioned(Group(resourceGroupName) + "/" + Uri.EscapeDataString(name));
            return client.GetAsync<T>(RestCaller.Query(path, "$expand", expand), cancellationToken);
        }
        public T Get(string resourceGroupName, string name, string expand = null) { return RestCaller.Sync(GetAsync(resourceGroupName, name, expand)); }
    }
}
