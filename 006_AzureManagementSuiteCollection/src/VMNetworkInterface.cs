/*
 * Holds one network interface's name, forwarding setting, static address, subnet and security
 * group as strings.
 */
namespace Azure_Management_Suite_Collection
{
    public class VMNetworkInterface
    {
        public string InterfaceName { get; set; }
        /// <summary>
        /// Forwarding is text rather than a bool, so any value is kept as given.
        /// </summary>
        public string IPForwarding { get; set; }
        public string staticVNIPAddress { get; set; }
        public string strSubNetName { get; set; }
        public string NetworkSecurityGroup { get; set; } 
    }
}
