/*
 * Holds one input endpoint's name, port, protocol and virtual IP as plain settable strings.
 */
namespace Azure_Management_Suite_Collection
{
    public class VMInputEndpoints
    {
        public string EndpointName { get; set; }
        /// <summary>
        /// The port is text, so no range check applies here.
        /// </summary>
        public string Port { get; set; }
        public string Protocol { get; set; }
        public string VirtualIPAddress { get; set; }
        public string VirtualIPName { get; set; }
    }
}
