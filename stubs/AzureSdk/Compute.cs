// Stand-in for Microsoft.Azure.Management.Compute (Resource Manager): virtual machines (list, get
// with instance view, start, power off, deallocate, restart, delete), VM sizes and managed disks.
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

namespace Microsoft.Azure.Management.Compute.Models
{
    public class SubResource { public string Id { get; set; } }

    public class HardwareProfile { public string VmSize { get; set; } }

    public class ImageReference
    {
        public string Id { get; set; }
        public string Publisher { get; set; }
        public string Offer { get; set; }
        public string Sku { get; set; }
        public string Version { get; set; }
    }

    public class VirtualHardDisk { public string Uri { get; set; } }

    public class ManagedDiskParameters
    {
        public string Id { get; set; }
        public string StorageAccountType { get; set; }
    }

    public class KeyVaultSecretReference
    {
        public string SecretUrl { get; set; }
        public SubResource SourceVault { get; set; }
    }

    public class KeyVaultKeyReference
    {
        public string KeyUrl { get; set; }
        public SubResource SourceVault { get; set; }
    }

    public class DiskEncryptionSettings
    {
        public KeyVaultSecretReference DiskEncryptionKey { get; set; }
        public KeyVaultKeyReference KeyEncryptionKey { get; set; }
        public bool? Enabled { get; set; }
    }

    public class OSDisk
    {
        public string OsType { get; set; }
        public DiskEncryptionSettings EncryptionSettings { get; set; }
        public string Name { get; set; }
        public VirtualHardDisk Vhd { get; set; }
        public VirtualHardDisk Image { get; set; }
        public string Caching { get; set; }
        public string CreateOption { get; set; }
        public int? DiskSizeGB { get; set; }
        public ManagedDiskParameters ManagedDisk { get; set; }
    }

    public class DataDisk
    {
        public int Lun { get; set; }
        public string Name { get; set; }
        public VirtualHardDisk Vhd { get; set; }
        public VirtualHardDisk Image { get; set; }
        public string Caching { get; set; }
        public string CreateOption { get; set; }
        public int? DiskSizeGB { get; set; }
        public ManagedDiskParameters ManagedDisk { get; set; }
    }

    public class StorageProfile
    {
        public ImageReference ImageReference { get; set; }
        public OSDisk OsDisk { get; set; }
        public IList<DataDisk> DataDisks { get; set; } = new List<DataDisk>();
    }

    public class WindowsConfiguration
    {
        public bool? ProvisionVMAgent { get; set; }
        public bool? EnableAutomaticUpdates { get; set; }
        public string TimeZone { get; set; }
    }

    public class LinuxConfiguration { public bool? DisablePasswordAuthentication { get; set; } }

    public class OSProfile
    {
        public string ComputerName { get; set; }
        public string AdminUsername { get; set; }
        public string CustomData { get; set; }
        public WindowsConfiguration WindowsConfiguration { get; set; }
        public LinuxConfiguration LinuxConfiguration { get; set; }
    }

    [JsonTransformation]
    public class NetworkInterfaceReference
    {
        public string Id { get; set; }
        [JsonProperty("properties.primary")] public bool? Primary { get; set; }
    }

    public class NetworkProfile { public IList<NetworkInterfaceReference> NetworkInterfaces { get; set; } = new List<NetworkInterfaceReference>(); }

    public class BootDiagnostics
    {
        public bool? Enabled { get; set; }
        public string StorageUri { get; set; }
    }

    public class DiagnosticsProfile { public BootDiagnostics BootDiagnostics { get; set; } }

    public class InstanceViewStatus
    {
        public string Code { get; set; }
        public string Level { get; set; }
        public string DisplayStatus { get; set; }
        public string Message { get; set; }
        public DateTime? Time { get; set; }
    }

    public class VirtualMachineInstanceView
    {
        public int? PlatformUpdateDomain { get; set; }
        public int? PlatformFaultDomain { get; set; }
        public string ComputerName { get; set; }
        public string OsName { get; set; }
        public string OsVersion { get; set; }
        public IList<InstanceViewStatus> Statuses { get; set; } = new List<InstanceViewStatus>();
    }

    public class Plan
    {
        public string Name { get; set; }
        public string Publisher { get; set; }
        public string Product { get; set; }
    }

    [JsonTransformation]
    public class VirtualMachineExtension
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Type { get; set; }
        public string Location { get; set; }
        [JsonProperty("properties.publisher")] public string Publisher { get; set; }
        [JsonProperty("properties.type")] public string VirtualMachineExtensionType { get; set; }
        [JsonProperty("properties.typeHandlerVersion")] public string TypeHandlerVersion { get; set; }
        [JsonProperty("properties.provisioningState")] public string ProvisioningState { get; set; }
    }

    [JsonTransformation]
    public class VirtualMachine
    {
        public IList<VirtualMachineExtension> Resources { get; set; }
        public string Id { get; set; }
        public string Name { get; set; }
        public string Type { get; set; }
        public string Location { get; set; }
        public IDictionary<string, string> Tags { get; set; }
        public Plan Plan { get; set; }
        [JsonProperty("properties.hardwareProfile")] public HardwareProfile HardwareProfile { get; set; }
        [JsonProperty("properties.storageProfile")] public StorageProfile StorageProfile { get; set; }
        [JsonProperty("properties.osProfile")] public OSProfile OsProfile { get; set; }
        [JsonProperty("properties.networkProfile")] public NetworkProfile NetworkProfile { get; set; }
        [JsonProperty("properties.diagnosticsProfile")] public DiagnosticsProfile DiagnosticsProfile { get; set; }
        [JsonProperty("properties.availabilitySet")] public SubResource AvailabilitySet { get; set; }
        [JsonProperty("properties.provisioningState")] public string ProvisioningState { get; set; }
        [JsonProperty("properties.instanceView")] public VirtualMachineInstanceView InstanceView { get; set; }
        [JsonProperty("properties.licenseType")] public string LicenseType { get; set; }
        [JsonProperty("properties.vmId")] public string VmId { get; set; }
    }

    public enum InstanceViewTypes { InstanceView }

    public class VirtualMachineSize
    {
        public string Name { get; set; }
        public int? NumberOfCores { get; set; }
        public int? OsDiskSizeInMB { get; set; }
        public int? ResourceDiskSizeInMB { get; set; }
        public int? MemoryInMB { get; set; }
        public int? MaxDataDiskCount { get; set; }
    }

    public class DiskSku { public string Name { get; set; } public string Tier { get; set; } }

    public class CreationData
    {
        public string CreateOption { get; set; }
        public string SourceUri { get; set; }
        public string SourceResourceId { get; set; }
    }

    [JsonTransformation]
    public class Disk
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Type { get; set; }
        public string Location { get; set; }
        public IDictionary<string, string> Tags { get; set; }
        public string ManagedBy { get; set; }
        public DiskSku Sku { get; set; }
        [JsonProperty("properties.timeCreated")] public DateTime? TimeCreated { get; set; }
        [JsonProperty("properties.osType")] public string OsType { get; set; }
        [JsonProperty("properties.creationData")] public CreationData CreationData { get; set; }
        [JsonProperty("properties.diskSizeGB")] public int? DiskSizeGB { get; set; }
        [JsonProperty("properties.diskIOPSReadWrite")] public long? DiskIOPSReadWrite { get; set; }
        [JsonProperty("properties.diskIOPSReadOnly")] public long? DiskIOPSReadOnly { get; set; }
        [JsonProperty("properties.encryptionSettings")] public EncryptionSettings EncryptionSettings { get; set; }
        [JsonProperty("properties.provisioningState")] public string ProvisioningState { get; set; }
    }

    public class EncryptionSettings { public bool? Enabled { get; set; } }

    public class OperationStatusResponse
    {
        public string Name { get; set; }
        public string Status { get; set; }
        public DateTime? StartTime { get; set; }
        public DateTime? EndTime { get; set; }
    }
}

namespace Microsoft.Azure.Management.Compute
{
    using Microsoft.Azure.Management.Compute.Models;

    public class ComputeManagementClient : ArmServiceClient
    {
        public ComputeManagementClient(ServiceClientCredentials credentials, params DelegatingHandler[] handlers) : base(credentials)
        {
            VirtualMachines = new VirtualMachinesOperations(this);
            VirtualMachineSizes = new VirtualMachineSizesOperations(this);
            Disks = new DisksOperations(this);
        }
        public override string ApiVersion { get { return "2017-03-30"; } }
        public VirtualMachinesOperations VirtualMachines { get; private set; }
        public VirtualMachineSizesOperations VirtualMachineSizes { get; private set; }
        public DisksOperations Disks { get; private set; }
    }

    public class VirtualMachinesOperations
    {
        readonly ComputeManagementClient client;
        internal VirtualMachinesOperations(ComputeManagementClient client) { this.client = client; }

        string Vm(string resourceGroupName, string vmName)
        {
            if (resourceGroupName == null) throw new ValidationException(ValidationRules.CannotBeNull, "resourceGroupName");
            if (vmName == null) throw new ValidationException(ValidationRules.CannotBeNull, "vmName");
            return client.Subscription + "/resourceGroups/" + Uri.EscapeDataString(resourceGroupName) + "/providers/Microsoft.Compute/virtualMachines/" + Uri.EscapeDataString(vmName);
        }

        /// <summary>GET /subscriptions/{id}/providers/Microsoft.Compute/virtualMachines (first page)</summary>
        public async Task<IPage<VirtualMachine>> ListAllAsync(CancellationToken cancellationToken = default(CancellationToken))
        {
            return await client.PageAsync<VirtualMachine>(client.Versioned(client.Subscription + "/providers/Microsoft.Compute/virtualMachines"), cancellationToken).ConfigureAwait(false);
        }
        public IPage<VirtualMachine> ListAll() { return RestCaller.Sync(ListAllAsync()); }

        public async Task<IPage<VirtualMachine>> ListAllNextAsync(string nextPageLink, CancellationToken cancellationToken = default(CancellationToken))
        {
            return await client.PageAsync<VirtualMachine>(nextPageLink, cancellationToken).ConfigureAwait(false);
        }
        public IPage<VirtualMachine> ListAllNext(string nextPageLink) { return RestCaller.Sync(ListAllNextAsync(nextPageLink)); }

        /// <summary>GET /subscriptions/{id}/resourceGroups/{rg}/providers/Microsoft.Compute/virtualMachines (first page)</summary>
        public async Task<IPage<VirtualMachine>> ListAsync(string resourceGroupName, CancellationToken cancellationToken = default(CancellationToken))
        {
            return await client.PageAsync<VirtualMachine>(client.Versioned(client.Subscription + "/resourceGroups/" + Uri.EscapeDataString(resourceGroupName) + "/providers/Microsoft.Compute/virtualMachines"), cancellationToken).ConfigureAwait(false);
        }
        public IPage<VirtualMachine> List(string resourceGroupName) { return RestCaller.Sync(ListAsync(resourceGroupName)); }

        /// <summary>GET the machine; with InstanceViewTypes.InstanceView also its power state ($expand=instanceView).</summary>
        public Task<VirtualMachine> GetAsync(string resourceGroupName, string vmName, InstanceViewTypes? expand = default(InstanceViewTypes?), CancellationToken cancellationToken = default(CancellationToken))
        {
            string path = client.Versioned(Vm(resourceGroupName, vmName));
            if (expand.HasValue) path = RestCaller.Query(path, "$expand", "instanceView");
            return client.GetAsync<VirtualMachine>(path, cancellationToken);
        }
        public VirtualMachine Get(string resourceGroupName, string vmName, InstanceViewTypes? expand = default(InstanceViewTypes?)) { return RestCaller.Sync(GetAsync(resourceGroupName, vmName, expand)); }

        /// <summary>GET .../virtualMachines/{vm}/instanceView</summary>
        public Task<VirtualMachineInstanceView> InstanceViewAsync(string resourceGroupName, string vmName, CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.GetAsync<VirtualMachineInstanceView>(client.Versioned(Vm(resourceGroupName, vmName) + "/instanceView"), cancellationToken);
        }

        Task<OperationStatusResponse> Action(string resourceGroupName, string vmName, string action, CancellationToken cancellationToken)
        {
            return ActionAsync(HttpMethod.Post, client.Versioned(Vm(resourceGroupName, vmName) + "/" + action), cancellationToken);
        }

        async Task<OperationStatusResponse> ActionAsync(HttpMethod method, string path, CancellationToken cancellationToken)
        {
            return (await client.SendAsync(method, path, null, cancellationToken).ConfigureAwait(false)).ToObject<OperationStatusResponse>(RestCaller.Serializer);
        }

        /// <summary>POST .../virtualMachines/{vm}/start</summary>
        public Task<OperationStatusResponse> StartAsync(string resourceGroupName, string vmName, CancellationToken cancellationToken = default(CancellationToken)) { return Action(resourceGroupName, vmName, "start", cancellationToken); }
        public Task<OperationStatusResponse> BeginStartAsync(string resourceGroupName, string vmName, CancellationToken cancellationToken = default(CancellationToken)) { return Action(resourceGroupName, vmName, "start", cancellationToken); }
        public OperationStatusResponse Start(string resourceGroupName, string vmName) { return RestCaller.Sync(StartAsync(resourceGroupName, vmName)); }

        /// <summary>POST .../virtualMachines/{vm}/powerOff</summary>
        public Task<OperationStatusResponse> PowerOffAsync(string resourceGroupName, string vmName, CancellationToken cancellationToken = default(CancellationToken)) { return Action(resourceGroupName, vmName, "powerOff", cancellationToken); }
        public Task<OperationStatusResponse> BeginPowerOffAsync(string resourceGroupName, string vmName, CancellationToken cancellationToken = default(CancellationToken)) { return Action(resourceGroupName, vmName, "powerOff", cancellationToken); }
        public OperationStatusResponse PowerOff(string resourceGroupName, string vmName) { return RestCaller.Sync(PowerOffAsync(resourceGroupName, vmName)); }

        /// <summary>POST .../virtualMachines/{vm}/deallocate</summary>
        public Task<OperationStatusResponse> DeallocateAsync(string resourceGroupName, string vmName, CancellationToken cancellationToken = default(CancellationToken)) { return Action(resourceGroupName, vmName, "deallocate", cancellationToken); }
        public Task<OperationStatusResponse> BeginDeallocateAsync(string resourceGroupName, string vmName, CancellationToken cancellationToken = default(CancellationToken)) { return Action(resourceGroupName, vmName, "deallocate", cancellationToken); }
        public OperationStatusResponse Deallocate(string resourceGroupName, string vmName) { return RestCaller.Sync(DeallocateAsync(resourceGroupName, vmName)); }

        /// <summary>POST .../virtualMachines/{vm}/restart</summary>
        public Task<OperationStatusResponse> RestartAsync(string resourceGroupName, string vmName, CancellationToken cancellationToken = default(CancellationToken)) { return Action(resourceGroupName, vmName, "restart", cancellationToken); }
        public Task<OperationStatusResponse> BeginRestartAsync(string resourceGroupName, string vmName, CancellationToken cancellationToken = default(CancellationToken)) { return Action(resourceGroupName, vmName, "restart", cancellationToken); }
        public OperationStatusResponse Restart(string resourceGroupName, string vmName) { return RestCaller.Sync(RestartAsync(resourceGroupName, vmName)); }

        /// <summary>DELETE .../virtualMachines/{vm}</summary>
        public Task<OperationStatusResponse> DeleteAsync(string resourceGroupName, string vmName, CancellationToken cancellationToken = default(CancellationToken)) { return ActionAsync(HttpMethod.Delete, client.Versioned(Vm(resourceGroupName, vmName)), cancellationToken); }
        public Task<OperationStatusResponse> BeginDeleteAsync(string resourceGroupName, string vmName, CancellationToken cancellationToken = default(CancellationToken)) { return DeleteAsync(resourceGroupName, vmName, cancellationToken); }
        public OperationStatusResponse Delete(string resourceGroupName, string vmName) { return RestCaller.Sync(DeleteAsync(resourceGroupName, vmName)); }
    }

    public class VirtualMachineSizesOperations
    {
        readonly ComputeManagementClient client;
        internal VirtualMachineSizesOperations(ComputeManagementClient client) { this.client = client; }

        /// <summary>GET /subscriptions/{id}/providers/Microsoft.Compute/locations/{location}/vmSizes</summary>
        public async Task<IEnumerable<VirtualMachineSize>> ListAsync(string location, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (location == null) throw new ValidationException(ValidationRules.CannotBeNull, "location");
            return await client.PageAsync<VirtualMachineSize>(client.Versioned(client.Subscription + "/providers/Microsoft.Compute/locations/" + Uri.EscapeDataString(location) + "/vmSizes"), cancellationToken).ConfigureAwait(false);
        }
        public IEnumerable<VirtualMachineSize> List(string location) { return RestCaller.Sync(ListAsync(location)); }
    }

    public class DisksOperations
    {
        readonly ComputeManagementClient client;
        internal DisksOperations(ComputeManagementClient client) { this.client = client; }

        /// <summary>GET /subscriptions/{id}/providers/Microsoft.Compute/disks (first page)</summary>
        public async Task<IPage<Disk>> ListAsync(CancellationToken cancellationToken = default(CancellationToken))
        {
            return await client.PageAsync<Disk>(client.Versioned(client.Subscription + "/providers/Microsoft.Compute/disks"), cancellationToken).ConfigureAwait(false);
        }
        public IPage<Disk> List() { return RestCaller.Sync(ListAsync()); }
    }
}
