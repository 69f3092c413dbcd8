// Stand-in for Microsoft.WindowsAzure.Management.Compute (classic Service Management API): cloud
// services with their deployments, roles and role instances, service certificates, VM and OS
// images, and the start/shutdown/restart/delete operations on classic virtual machines.
// The classic API is reached at /{subscriptionId}/services/... under the base address; the
// stand-in reads the bodies as JSON with the element names of the API.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using AzureSdkStandIn;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Microsoft.WindowsAzure.Management.Compute.Models
{
    public enum DeploymentSlot { Staging, Production }
    public enum DeploymentStatus { Running, Suspended, RunningTransitioning, SuspendedTransitioning, Starting, Suspending, Deploying, Deleting }
    public enum RoleInstancePowerState { Unknown, Starting, Started, Stopping, Stopped }
    public enum PostShutdownAction { Undefined, Stopped, StoppedDeallocated }

    public class HostedServiceProperties
    {
        public string Description { get; set; }
        public string Label { get; set; }
        public string Location { get; set; }
        public string AffinityGroup { get; set; }
        public string Status { get; set; }
        public DateTime DateCreated { get; set; }
        public DateTime DateLastModified { get; set; }
        public IDictionary<string, string> ExtendedProperties { get; set; } = new Dictionary<string, string>();
        public string ReverseDnsFqdn { get; set; }
    }

    public class InputEndpoint
    {
        public string Name { get; set; }
        public int? Port { get; set; }
        public string Protocol { get; set; }
        public int? LocalPort { get; set; }
        public string VirtualIPAddress { get; set; }
        public string LoadBalancedEndpointSetName { get; set; }
        public bool? EnableDirectServerReturn { get; set; }
    }

    public class IPConfiguration
    {
        public string SubnetName { get; set; }
        public string StaticVirtualNetworkIPAddress { get; set; }
    }

    public class NetworkInterface
    {
        public string Name { get; set; }
        public IList<IPConfiguration> IPConfigurations { get; set; } = new List<IPConfiguration>();
        public string NetworkSecurityGroup { get; set; }
        public string IPForwarding { get; set; }
    }

    public class ConfigurationSet
    {
        public string ConfigurationSetType { get; set; }
        public IList<InputEndpoint> InputEndpoints { get; set; } = new List<InputEndpoint>();
        public IList<string> SubnetNames { get; set; } = new List<string>();
        public string StaticVirtualNetworkIPAddress { get; set; }
        public IList<NetworkInterface> NetworkInterfaces { get; set; } = new List<NetworkInterface>();
        public string NetworkSecurityGroup { get; set; }
        public string IPForwarding { get; set; }
        public string ComputerName { get; set; }
        public string AdminUserName { get; set; }
        public string HostName { get; set; }
        public string UserName { get; set; }
        public string TimeZone { get; set; }
    }

    public class OSVirtualHardDisk
    {
        public string HostCaching { get; set; }
        public string Label { get; set; }
        public string Name { get; set; }
        public Uri MediaLink { get; set; }
        public string SourceImageName { get; set; }
        public string OperatingSystem { get; set; }
        public Uri RemoteSourceImageLink { get; set; }
        public string IOType { get; set; }
        public int? ResizedSizeInGB { get; set; }
    }

    public class DataVirtualHardDisk
    {
        public string HostCaching { get; set; }
        public string Label { get; set; }
        public string Name { get; set; }
        public int? LogicalUnitNumber { get; set; }
        public int LogicalDiskSizeInGB { get; set; }
        public Uri MediaLink { get; set; }
        public Uri SourceMediaLink { get; set; }
        public string IOType { get; set; }
    }

    public class Role
    {
        public string RoleName { get; set; }
        public string OSVersion { get; set; }
        public string RoleType { get; set; }
        public string Label { get; set; }
        public IList<ConfigurationSet> ConfigurationSets { get; set; } = new List<ConfigurationSet>();
        public string AvailabilitySetName { get; set; }
        public IList<DataVirtualHardDisk> DataVirtualHardDisks { get; set; } = new List<DataVirtualHardDisk>();
        public OSVirtualHardDisk OSVirtualHardDisk { get; set; }
        public string RoleSize { get; set; }
        public bool? ProvisionGuestAgent { get; set; }
        public string VMImageName { get; set; }
    }

    public class InstanceEndpoint
    {
        public string Name { get; set; }
        public string VirtualIPAddress { get; set; }
        public int Port { get; set; }
        public int LocalPort { get; set; }
        public string Protocol { get; set; }
    }

    public class RoleInstance
    {
        public string RoleName { get; set; }
        public string InstanceName { get; set; }
        public string InstanceStatus { get; set; }
        public int InstanceUpgradeDomain { get; set; }
        public int InstanceFaultDomain { get; set; }
        public string InstanceSize { get; set; }
        public string InstanceStateDetails { get; set; }
        public string InstanceErrorCode { get; set; }
        public string IPAddress { get; set; }
        public IList<InstanceEndpoint> InstanceEndpoints { get; set; } = new List<InstanceEndpoint>();
        public RoleInstancePowerState PowerState { get; set; }
        public string HostName { get; set; }
        public string RemoteAccessCertificateThumbprint { get; set; }
        public IList<PublicIP> PublicIPs { get; set; } = new List<PublicIP>();

        public class PublicIP
        {
            public string Name { get; set; }
            public string Address { get; set; }
            public int? IdleTimeoutInMinutes { get; set; }
            public string DomainNameLabel { get; set; }
        }
    }

    public class VirtualIPAddress
    {
        public string Address { get; set; }
        public string Name { get; set; }
        public bool IsDnsProgrammed { get; set; }
        public string ReservedIPName { get; set; }
    }

    [Newtonsoft.Json.JsonObject]

    public class HostedServiceListResponse : IEnumerable<HostedServiceListResponse.HostedService>
    {
        public IList<HostedService> HostedServices { get; set; } = new List<HostedService>();
        public IEnumerator<HostedService> GetEnumerator() { return HostedServices.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }

        public class HostedService
        {
            public string ServiceName { get; set; }
            public Uri Uri { get; set; }
            public HostedServiceProperties Properties { get; set; }
        }
    }

    public class DeploymentGetResponse
    {
        public string Name { get; set; }
        public DeploymentSlot DeploymentSlot { get; set; }
        public string PrivateId { get; set; }
        public DeploymentStatus Status { get; set; }
        public string Label { get; set; }
        public Uri Uri { get; set; }
        public string Configuration { get; set; }
        public IList<RoleInstance> RoleInstances { get; set; } = new List<RoleInstance>();
        public IList<Role> Roles { get; set; } = new List<Role>();
        public IList<VirtualIPAddress> VirtualIPAddresses { get; set; } = new List<VirtualIPAddress>();
        public string VirtualNetworkName { get; set; }
        public DateTime CreatedTime { get; set; }
        public DateTime LastModifiedTime { get; set; }
        public IDictionary<string, string> ExtendedProperties { get; set; } = new Dictionary<string, string>();
    }

    public class HostedServiceGetDetailedResponse
    {
        public string ServiceName { get; set; }
        public Uri Uri { get; set; }
        public HostedServiceProperties Properties { get; set; }
        public IList<Deployment> Deployments { get; set; } = new List<Deployment>();

        public class Deployment
        {
            public string Name { get; set; }
            public DeploymentSlot DeploymentSlot { get; set; }
            public string PrivateId { get; set; }
            public DeploymentStatus Status { get; set; }
            public string Label { get; set; }
            public Uri Uri { get; set; }
            public string Configuration { get; set; }
            public IList<RoleInstance> RoleInstances { get; set; } = new List<RoleInstance>();
            public IList<Role> Roles { get; set; } = new List<Role>();
            public IList<VirtualIPAddress> VirtualIPAddresses { get; set; } = new List<VirtualIPAddress>();
            public string VirtualNetworkName { get; set; }
            public DateTime CreatedTime { get; set; }
            public DateTime LastModifiedTime { get; set; }
            public IDictionary<string, string> ExtendedProperties { get; set; } = new Dictionary<string, string>();
        }
    }

    [Newtonsoft.Json.JsonObject]

    public class ServiceCertificateListResponse : IEnumerable<ServiceCertificateListResponse.Certificate>
    {
        public IList<Certificate> Certificates { get; set; } = new List<Certificate>();
        public IEnumerator<Certificate> GetEnumerator() { return Certificates.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }

        public class Certificate
        {
            public Uri CertificateUri { get; set; }
            public string Thumbprint { get; set; }
            public string ThumbprintAlgorithm { get; set; }
            public byte[] Data { get; set; }
        }
    }

    public class OSDiskConfiguration
    {
        public string Name { get; set; }
        public string HostCaching { get; set; }
        public string OSState { get; set; }
        public string OperatingSystem { get; set; }
        public Uri MediaLink { get; set; }
        public int LogicalDiskSizeInGB { get; set; }
    }

    [Newtonsoft.Json.JsonObject]

    public class VirtualMachineVMImageListResponse : IEnumerable<VirtualMachineVMImageListResponse.VirtualMachineVMImage>
    {
        public IList<VirtualMachineVMImage> Images { get; set; } = new List<VirtualMachineVMImage>();
        public IEnumerator<VirtualMachineVMImage> GetEnumerator() { return Images.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }

        public class VirtualMachineVMImage
        {
            public string Name { get; set; }
            public string Label { get; set; }
            public string Category { get; set; }
            public string Description { get; set; }
            public string PublisherName { get; set; }
            public string Location { get; set; }
            public string RoleSizes { get; set; }
            public OSDiskConfiguration OSDiskConfiguration { get; set; }
        }
    }

    [Newtonsoft.Json.JsonObject]

    public class VirtualMachineOSImageListResponse : IEnumerable<VirtualMachineOSImageListResponse.VirtualMachineOSImage>
    {
        public IList<VirtualMachineOSImage> Images { get; set; } = new List<VirtualMachineOSImage>();
        public IEnumerator<VirtualMachineOSImage> GetEnumerator() { return Images.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }

        public class VirtualMachineOSImage
        {
            public string Name { get; set; }
            public string Label { get; set; }
            public string Category { get; set; }
            public string Description { get; set; }
            public string PublisherName { get; set; }
            public string OperatingSystemType { get; set; }
            public string Location { get; set; }
            public double LogicalSizeInGB { get; set; }
            public Uri MediaLinkUri { get; set; }
        }
    }

    public class VirtualMachineShutdownParameters
    {
        public PostShutdownAction PostShutdownAction { get; set; }
    }

    public class OperationStatusResponse
    {
        public string Id { get; set; }
        public string Status { get; set; }
        public string RequestId { get; set; }
    }
}

namespace Microsoft.WindowsAzure.Management.Compute
{
    using Microsoft.Azure;
    using Microsoft.WindowsAzure.Management.Compute.Models;

    public class ComputeManagementClient : IDisposable
    {
        internal readonly RestCaller Rest;
        public ComputeManagementClient(SubscriptionCloudCredentials credentials)
        {
            Credentials = credentials;
            Rest = Auth.Classic(credentials);
            HostedServices = new HostedServiceOperations(this);
            Deployments = new DeploymentOperations(this);
            VirtualMachines = new VirtualMachineOperations(this);
            ServiceCertificates = new ServiceCertificateOperations(this);
            VirtualMachineVMImages = new VirtualMachineVMImageOperations(this);
            VirtualMachineOSImages = new VirtualMachineOSImageOperations(this);
        }
        public SubscriptionCloudCredentials Credentials { get; private set; }
        public Uri BaseUri { get { return Endpoints.BaseUri; } }
        public HostedServiceOperations HostedServices { get; private set; }
        public DeploymentOperations Deployments { get; private set; }
        public VirtualMachineOperations VirtualMachines { get; private set; }
        public ServiceCertificateOperations ServiceCertificates { get; private set; }
        public VirtualMachineVMImageOperations VirtualMachineVMImages { get; private set; }
        public VirtualMachineOSImageOperations VirtualMachineOSImages { get; private set; }

        internal string Services { get { return "/" + Uri.EscapeDataString(Credentials.SubscriptionId) + "/services"; } }
        internal string Service(string serviceName)
        {
            if (serviceName == null) throw new ArgumentNullException("serviceName");
            return Services + "/hostedservices/" + Uri.EscapeDataString(serviceName);
        }
        public void Dispose() { }
    }

    public class HostedServiceOperations
    {
        readonly ComputeManagementClient client;
        internal HostedServiceOperations(ComputeManagementClient client) { this.client = client; }

        /// <summary>GET /{subscriptionId}/services/hostedservices</summary>
        public Task<HostedServiceListResponse> ListAsync(CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.Rest.GetAsync<HostedServiceListResponse>(client.Services + "/hostedservices", cancellationToken);
        }
        public HostedServiceListResponse List() { return RestCaller.Sync(ListAsync()); }

        /// <summary>GET /{subscriptionId}/services/hostedservices/{name}?embed-detail=true</summary>
        public Task<HostedServiceGetDetailedResponse> GetDetailedAsync(string serviceName, CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.Rest.GetAsync<HostedServiceGetDetailedResponse>(client.Service(serviceName) + "?embed-detail=true", cancellationToken);
        }
        public HostedServiceGetDetailedResponse GetDetailed(string serviceName) { return RestCaller.Sync(GetDetailedAsync(serviceName)); }
    }

    public class DeploymentOperations
    {
        readonly ComputeManagementClient client;
        internal DeploymentOperations(ComputeManagementClient client) { this.client = client; }

        /// <summary>GET /{subscriptionId}/services/hostedservices/{service}/deployments/{deployment}</summary>
        public Task<DeploymentGetResponse> GetByNameAsync(string serviceName, string deploymentName, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (deploymentName == null) throw new ArgumentNullException("deploymentName");
            return client.Rest.GetAsync<DeploymentGetResponse>(client.Service(serviceName) + "/deployments/" + Uri.EscapeDataString(deploymentName), cancellationToken);
        }
        public DeploymentGetResponse GetByName(string serviceName, string deploymentName) { return RestCaller.Sync(GetByNameAsync(serviceName, deploymentName)); }
    }

    public class VirtualMachineOperations
    {
        readonly ComputeManagementClient client;
        internal VirtualMachineOperations(ComputeManagementClient client) { this.client = client; }

        string Deployment(string serviceName, string deploymentName)
        {
            if (deploymentName == null) throw new ArgumentNullException("deploymentName");
            return client.Service(serviceName) + "/deployments/" + Uri.EscapeDataString(deploymentName);
        }

        /// <summary>POST .../roleinstances/{vm}/Operations with the role operation.</summary>
        async Task<OperationStatusResponse> Operation(string serviceName, string deploymentName, string virtualMachineName, JObject operation, CancellationToken cancellationToken)
        {
            if (virtualMachineName == null) throw new ArgumentNullException("virtualMachineName");
            JToken json = await client.Rest.SendAsync(HttpMethod.Post, Deployment(serviceName, deploymentName) + "/roleinstances/" + Uri.EscapeDataString(virtualMachineName) + "/Operations", operation, cancellationToken).ConfigureAwait(false);
            return json.ToObject<OperationStatusResponse>(RestCaller.Serializer);
        }

        public Task<OperationStatusResponse> StartAsync(string serviceName, string deploymentName, string virtualMachineName, CancellationToken cancellationToken = default(CancellationToken))
        {
            return Operation(serviceName, deploymentName, virtualMachineName, new JObject { ["OperationType"] = "StartRoleOperation" }, cancellationToken);
        }
        public Task<OperationStatusResponse> BeginStartingAsync(string serviceName, string deploymentName, string virtualMachineName, CancellationToken cancellationToken = default(CancellationToken))
        {
            return StartAsync(serviceName, deploymentName, virtualMachineName, cancellationToken);
        }

        public Task<OperationStatusResponse> ShutdownAsync(string serviceName, string deploymentName, string virtualMachineName, VirtualMachineShutdownParameters parameters, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (parameters == null) throw new ArgumentNullException("parameters");
            return Operation(serviceName, deploymentName, virtualMachineName, new JObject { ["OperationType"] = "ShutdownRoleOperation", ["PostShutdownAction"] = parameters.PostShutdownAction.ToString() }, cancellationToken);
        }
        public Task<OperationStatusResponse> BeginShutdownAsync(string serviceName, string deploymentName, string virtualMachineName, VirtualMachineShutdownParameters parameters, CancellationToken cancellationToken = default(CancellationToken))
        {
            return ShutdownAsync(serviceName, deploymentName, virtualMachineName, parameters, cancellationToken);
        }

        public Task<OperationStatusResponse> RestartAsync(string serviceName, string deploymentName, string virtualMachineName, CancellationToken cancellationToken = default(CancellationToken))
        {
            return Operation(serviceName, deploymentName, virtualMachineName, new JObject { ["OperationType"] = "RestartRoleOperation" }, cancellationToken);
        }
        public Task<OperationStatusResponse> BeginRestartingAsync(string serviceName, string deploymentName, string virtualMachineName, CancellationToken cancellationToken = default(CancellationToken))
        {
            return RestartAsync(serviceName, deploymentName, virtualMachineName, cancellationToken);
        }

        /// <summary>DELETE .../deployments/{deployment}/roles/{vm}[?comp=media]</summary>
        public async Task<OperationStatusResponse> DeleteAsync(string serviceName, string deploymentName, string virtualMachineName, bool deleteFromStorage, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (virtualMachineName == null) throw new ArgumentNullException("virtualMachineName");
            string path = Deployment(serviceName, deploymentName) + "/roles/" + Uri.EscapeDataString(virtualMachineName) + (deleteFromStorage ? "?comp=media" : "");
            return (await client.Rest.SendAsync(HttpMethod.Delete, path, null, cancellationToken).ConfigureAwait(false)).ToObject<OperationStatusResponse>(RestCaller.Serializer);
        }
    }

    public class ServiceCertificateOperations
    {
        readonly ComputeManagementClient client;
        internal ServiceCertificateOperations(ComputeManagementClient client) { this.client = client; }

        /// <summary>GET /{subscriptionId}/services/hostedservices/{service}/certificates</summary>
        public Task<ServiceCertificateListResponse> ListAsync(string serviceName, CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.Rest.GetAsync<ServiceCertificateListResponse>(client.Service(serviceName) + "/certificates", cancellationToken);
        }
        public ServiceCertificateListResponse List(string serviceName) { return RestCaller.Sync(ListAsync(serviceName)); }
    }

    public class VirtualMachineVMImageOperations
    {
        readonly ComputeManagementClient client;
        internal VirtualMachineVMImageOperations(ComputeManagementClient client) { this.client = client; }

        /// <summary>GET /{subscriptionId}/services/vmimages</summary>
        public Task<VirtualMachineVMImageListResponse> ListAsync(CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.Rest.GetAsync<VirtualMachineVMImageListResponse>(client.Services + "/vmimages", cancellationToken);
        }
    }

    public class VirtualMachineOSImageOperations
    {
        readonly ComputeManagementClient client;
        internal VirtualMachineOSImageOperations(ComputeManagementClient client) { this.client = client; }

        /// <summary>GET /{subscriptionId}/services/images</summary>
        public Task<VirtualMachineOSImageListResponse> ListAsync(CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.Rest.GetAsync<VirtualMachineOSImageListResponse>(client.Services + "/images", cancellationToken);
        }
    }
}
