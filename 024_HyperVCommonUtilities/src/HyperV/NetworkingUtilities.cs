using System;
using System.Globalization;
using System.Management;

namespace HyperV.Networking
{
    /// <summary>
    /// Virtual switches and the connections of a machine's network adapters.
    /// </summary>
    public static class NetworkingUtilities
    {
        /// <summary>
        /// The switch with this name: an Msvm_VirtualEthernetSwitch on root\virtualization\v2, an
        /// Msvm_VirtualSwitch on root\virtualization.
        /// </summary>
        public static ManagementObject FindVirtualSwitch(string switchName, ManagementScope scope)
        {
            string className = scope.Path.Path.TrimEnd('\\').EndsWith(@"\v2", StringComparison.OrdinalIgnoreCase) ? "Msvm_VirtualEthernetSwitch" : "Msvm_VirtualSwitch";
            string query = string.Format(CultureInfo.InvariantCulture, "SELECT * FROM {0} WHERE ElementName = '{1}'", className,
                                         (switchName ?? string.Empty).Replace("\\", "\\\\").Replace("'", "\\'"));
            using (ManagementObjectSearcher searcher = new ManagementObjectSearcher(scope, new ObjectQuery(query)))
            using (ManagementObjectCollection switches = searcher.Get())
            {
                if (switches.Count == 0)
                {
                    throw new ManagementException(string.Format(CultureInfo.CurrentCulture, "No {0} could be found with name \"{1}\"", className, switchName));
                }
                return HyperVCommonUtilities.WmiUtilities.GetFirstObjectFromCollection(switches);
            }
        }

        /// <summary>
        /// The switch connections of a machine's adapters: the Msvm_EthernetPortAllocationSettingData
        /// of its current settings, which carry the port features (security settings and others).
        /// </summary>
        public static ManagementObjectCollection GetSwitchPorts(ManagementObject virtualMachine, ManagementScope scope)
        {
            using (ManagementObject settings = HyperVCommonUtilities.WmiUtilities.GetVirtualMachineSettings(virtualMachine))
            {
                return settings.GetRelated("Msvm_EthernetPortAllocationSettingData");
            }
        }
    }

    /// <summary>
    /// What a virtual switch is to a machine.
    /// </summary>
    public static class EnumerateSwitch
    {
        /// <summary>
        /// available: one of the machine's adapters is connected to the switch. connectionType:
        /// "External" when a port of the switch reaches a physical adapter, "Internal" when it
        /// reaches only the host's internal adapter, else "Private".
        /// </summary>
        public static void GetSwitchInfo(string switchName, ManagementScope scope, string vmName, out bool available, out string connectionType)
        {
            available = false;
            bool external = false;
            bool internalPort = false;

            using (ManagementObject virtualSwitch = NetworkingUtilities.FindVirtualSwitch(switchName, scope))
            {
                string switchPath = virtualSwitch.Path.ToString();
                foreach (ManagementObject switchPort in virtualSwitch.GetRelated("Msvm_EthernetSwitchPort"))
                {
                    foreach (ManagementObject endpoint in switchPort.GetRelated("Msvm_LANEndpoint"))
                    {
                        external |= endpoint.GetRelated("Msvm_ExternalEthernetPort").Count > 0;
                        internalPort |= endpoint.GetRelated("Msvm_InternalEthernetPort").Count > 0;
                    }
                }

                using (ManagementObject virtualMachine = HyperVCommonUtilities.WmiUtilities.GetVirtualMachine(vmName, scope))
                {
                    foreach (ManagementObject connection in NetworkingUtilities.GetSwitchPorts(virtualMachine, scope))
                    {
                        foreach (string hostResource in (string[])connection["HostResource"] ?? new string[0])
                        {
                            available |= string.Equals(hostResource, switchPath, StringComparison.OrdinalIgnoreCase);
                        }
                    }
                }
            }
            connectionType = external ? "External" : internalPort ? "Internal" : "Private";
        }
    }
}
