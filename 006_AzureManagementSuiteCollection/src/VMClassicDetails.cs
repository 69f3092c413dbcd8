/*
 * Holds one virtual machine's summary as plain settable strings: its subscription, resource group,
 * status and virtual network. No property checks or converts what callers assign.
 */
namespace Azure_Management_Suite_Collection
{
    public class VMClassicDetails
    {
        public string subscriptionId { get; set; }
        public string subscriptionName { get; set; }
        public string VMName { get; set; }
        public string ResourceGroupName { get; set; }
        public string ResourceGroupLocation { get; set; }
        public string ResourceGroupId { get; set; }
        public string VMStatus { get; set; }
        public string VirtualNetworkName { get; set; }
    }
}
