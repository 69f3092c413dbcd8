using System;
using System.Globalization;
using System.Management;

namespace HyperVCommonUtilities
{
    /// <summary>
    /// Lookups of the Hyper-V WMI objects VMSummaryInformation starts from. They work the same on
    /// root\virtualization and root\virtualization\v2, and throw a ManagementException when the
    /// object asked for does not exist.
    /// </summary>
    public static class WmiUtilities
    {
        public static ManagementObject GetVirtualMachineManagementService(ManagementScope scope)
        {
            return GetFirstInstance("Msvm_VirtualSystemManagementService", scope);
        }

        /// <summary>
        /// The Msvm_ComputerSystem whose ElementName is the given name; with several, the first.
        /// The host itself is an Msvm_ComputerSystem too, named as the host.
        /// </summary>
        public static ManagementObject GetVirtualMachine(string name, ManagementScope scope)
        {
            string query = string.Format(CultureInfo.InvariantCulture, "SELECT * FROM Msvm_ComputerSystem WHERE ElementName = '{0}'",
                                         (name ?? string.Empty).Replace("\\", "\\\\").Replace("'", "\\'"));
            using (ManagementObjectSearcher searcher = new ManagementObjectSearcher(scope, new ObjectQuery(query)))
            using (ManagementObjectCollection machines = searcher.Get())
            {
                if (machines.Count == 0)
                {
                    throw new ManagementException(string.Format(CultureInfo.CurrentCulture, "No {0} could be found with name \"{1}\"", "Msvm_ComputerSystem", name));
                }
                return GetFirstObjectFromCollection(machines);
            }
        }

        /// <summary>
        /// The current settings of a machine: the Msvm_VirtualSystemSettingData that defines its
        /// state (snapshots are settings of the machine too, but define no state).
        /// </summary>
        public static ManagementObject GetVirtualMachineSettings(ManagementObject virtualMachine)
        {
            using (ManagementObjectCollection settings = virtualMachine.GetRelated("Msvm_VirtualSystemSettingData", "Msvm_SettingsDefineState",
                                                                                  null, null, "SettingData", "ManagedElement", false, null))
            {
                return GetFirstObjectFromCollection(settings);
            }
        }

        /// <summary>
        /// The settings of the snapshot with this name: an Msvm_VirtualSystemSettingData of that
        /// ElementName that defines the state of no machine.
        /// </summary>
        public static ManagementObject GetSnapShot(string snapshotName, ManagementScope scope)
        {
            string query = string.Format(CultureInfo.InvariantCulture, "SELECT * FROM Msvm_VirtualSystemSettingData WHERE ElementName = '{0}'",
                                         (snapshotName ?? string.Empty).Replace("\\", "\\\\").Replace("'", "\\'"));
            using (ManagementObjectSearcher searcher = new ManagementObjectSearcher(scope, new ObjectQuery(query)))
            using (ManagementObjectCollection settings = searcher.Get())
            {
                foreach (ManagementObject setting in settings)
                {
                    if (setting.GetRelated("Msvm_ComputerSystem", "Msvm_SettingsDefineState", null, null, null, null, false, null).Count == 0)
                    {
                        return setting;
                    }
                }
            }
            throw new ManagementException(string.Format(CultureInfo.CurrentCulture, "No {0} could be found with name \"{1}\"", "snapshot", snapshotName));
        }

        public static ManagementObject GetFirstObjectFromCollection(ManagementObjectCollection collection)
        {
            foreach (ManagementObject managementObject in collection)
            {
                return managementObject;
            }
            throw new ArgumentException("The collection contains no objects", "collection");
        }

        /// <summary>
        /// Throws when a Hyper-V method reports failure (any ReturnValue but 0).
        /// </summary>
        public static void ValidateOutput(ManagementBaseObject outputParameters, ManagementScope scope)
        {
            uint returnValue = (uint)outputParameters["ReturnValue"];
            if (returnValue != 0)
            {
                throw new ManagementException(string.Format(CultureInfo.CurrentCulture, "The method call failed with return value {0}", returnValue));
            }
        }

        internal static ManagementObject GetFirstInstance(string className, ManagementScope scope)
        {
            ManagementClass managementClass = new ManagementClass(className);
            managementClass.Scope = scope;
            using (ManagementObjectCollection instances = managementClass.GetInstances())
            {
                return GetFirstObjectFromCollection(instances);
            }
        }
    }
}
