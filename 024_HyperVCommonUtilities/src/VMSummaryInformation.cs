/*
 * Reads configuration and runtime details of Hyper-V virtual machines and their snapshots through
 * WMI and returns them as out parameters, mostly as display strings. Each public method takes a
 * ManagementScope, finds the VM or snapshot object through WmiUtilities or a WQL query on
 * Msvm_ComputerSystem, walks to related setting objects with GetRelated, and copies or translates
 * selected properties. Variants ending in ForV read other classes, codes or service methods to
 * give the same kind of answer. The class keeps no state, so calls can come in any order; a few
 * lookups are shared, such as GetVirtualSystemSetting, GetVMSettings, GetSnapNetwork,
 * GetSnapManagement, GetVirtualSwitchForVM and EscapeWqlString. Out parameters are first set to
 * empty or zero, which is what a caller gets when nothing matches. Many methods catch every
 * exception and log it through mGlob.WriteToLog, while the disk, mounted-media, replication and
 * several snapshot methods let exceptions reach the caller.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Management;
using System.Xml;
using HyperV.Networking;
using ARKWECommon;
using HyperV.Storage;
using HyperV.Replica;

namespace HyperVCommonUtilities
{

    /// <summary>
    /// Static helper class with no fields. Every call runs fresh WMI queries against the scope it
    /// is given, so results always reflect the host at call time and nothing is cached between
    /// calls.
    /// </summary>
    public static class VMSummaryInformation
    {
        /// <summary>
        /// Calls the management service's GetSummaryInformation for the setting objects of the
        /// named VMs, then copies the values for the requested codes into the out parameters. When
        /// several names are given, each summary with a non-empty Name overwrites the same outputs,
        /// so the values left are those of the last such summary returned.
        /// </summary>
        public static void GetSummaryInformation(String[] vmNames, ManagementScope scope, out string strUpTime, out string strCreationTime, out string strHeartbeat, out string strMemoryUsage, out string strMemoryAvailable, out string strGuestOperatingSystem, out int AvailableMemoryBuffer, out ushort NumberOfProcessors, out ushort ProcessorLoad, out string Notes)
        {

            // These defaults are what the caller receives when the service call fails, returns a
            // non-zero code, or a property is missing.
            strUpTime = string.Empty;
            strCreationTime = string.Empty;
            strHeartbeat = string.Empty;
            strMemoryUsage = string.Empty;
            strMemoryAvailable = string.Empty;
            strGuestOperatingSystem = string.Empty;
            AvailableMemoryBuffer = 0;
            NumberOfProcessors = 0;
            ProcessorLoad = 0;
            Notes = string.Empty;

            try
            {
                // Both objects are disposed by the using blocks. The input parameters must come
                // from the same service object that InvokeMethod is later called on.
                using (ManagementObject vmms = WmiUtilities.GetVirtualMachineManagementService(scope))
                using (ManagementBaseObject input = vmms.GetMethodParameters("GetSummaryInformation"))
                {

                    // One setting object per name, in the same order as vmNames. An element is
                    // null when GetVirtualSystemSetting finds no related
                    // Msvm_VirtualSystemSettingData for that VM.
                    ManagementObject[] settingData = new ManagementObject[vmNames.Length];
                    for (int loopCnt = 0; loopCnt < vmNames.Length; loopCnt++)
                    {
                        settingData[loopCnt] = GetVirtualSystemSetting(vmNames[loopCnt], scope);
                    }

                    //Prepare topic
                    UInt32[] requestedInformation = new UInt32[16];
                    // The codes placed in this array are the same values the switch below tests.
                    // For example, code 2 makes the loop read CreationTime, and code 105 makes it
                    // read Uptime.
                    requestedInformation[0] = 1;
                    requestedInformation[2] = 2;
                    requestedInformation[3] = 3;
                    requestedInformation[4] = 4;
                    requestedInformation[5] = 103;
                    requestedInformation[6] = 112;
                    requestedInformation[7] = 105;
                    requestedInformation[8] = 100;
                    requestedInformation[9] = 106;
                    requestedInformation[10] = 113;
                    requestedInformation[11] = 111;
                    requestedInformation[12] = 110;
                    requestedInformation[13] = 109;
                    requestedInformation[14] = 104;
                    requestedInformation[15] = 101;

                    // Both inputs must be set before InvokeMethod. The service returns one summary
                    // per entry of SettingData.
                    input["SettingData"] = settingData;
                    input["RequestedInformation"] = requestedInformation;
                    using (ManagementBaseObject output = vmms.InvokeMethod("GetSummaryInformation", input, null))
                    {
                        // Only a ReturnValue of 0 leads to parsing. Any other value is logged, and
                        // all outputs keep their defaults. The cast unboxes a UInt32, so the
                        // property must be boxed as exactly that type.
                        if ((UInt32)output["ReturnValue"] == 0)
                        {
                            // Parse through all of the settings in the summary information and pull out
                            // the values that match the status request.
                            //
                            foreach (ManagementBaseObject systemSummaryInformation in (ManagementBaseObject[])output["SummaryInformation"])
                            {
                                // Summaries with a null or empty Name are skipped, so they can
                                // never overwrite outputs taken from an earlier summary.
                                if ((systemSummaryInformation["Name"] != null) && (systemSummaryInformation["Name"].ToString().Length > 0))
                                {
                                    // The loop runs over the requested codes rather than over the
                                    // returned properties. A property is read only when its code
                                    // appears in the array.
                                    foreach (UInt32 requested in requestedInformation)
                                    {
                                        // This try wraps a single code. A failed read or cast for
                                        // one code is logged, and the loop moves on to the next
                                        // code, so the other outputs are still filled.
                                        try
                                        {
                                            switch (requested)
                                            {
                                                case 2:
                                                    // There is no null check here. A null CreationTime
                                                    // throws NullReferenceException, which the per-code
                                                    // catch logs, and strCreationTime stays empty.
                                                    strCreationTime = systemSummaryInformation["CreationTime"].ToString();
                                                    break;

                                                case 3:
                                                    // Notes has its own try with an empty catch. A
                                                    // failure here is swallowed without any log entry,
                                                    // unlike the other codes.
                                                    try
                                                    {
                                                        if (systemSummaryInformation["Notes"] != null)
                                                        { Notes = systemSummaryInformation["Notes"].ToString(); }
                                                    }
                                                    catch (Exception)
                                                    { }
                                                    break;

                                                case 104:
                                                    if (systemSummaryInformation["Heartbeat"] != null)
                                                    {
                                                        // Unboxing to ushort requires the property to be
                                                        // boxed as exactly UInt16, otherwise
                                                        // InvalidCastException is thrown and logged. Only 2,
                                                        // 6, 12 and 13 are mapped. For example, 12 gives "No
                                                        // Contact", and any other value leaves strHeartbeat
                                                        // as it was.
                                                        ushort heartbeat = (ushort)systemSummaryInformation["Heartbeat"];
                                                        if (heartbeat == 2)
                                                        { strHeartbeat = "OK"; }
                                                        else if (heartbeat == 6)
                                                        { strHeartbeat = "Error"; }
                                                        else if (heartbeat == 12)
                                                        { strHeartbeat = "No Contact"; }
                                                        else if (heartbeat == 13)
                                                        { strHeartbeat = "Lost Communication"; }
                                                    }
                                                    break;

                                                case 4:
                                                    // The null check skips the unboxing cast, which
                                                    // would throw on a null property. NumberOfProcessors
                                                    // then stays 0.
                                                    if (systemSummaryInformation["NumberOfProcessors"] != null)
                                                        NumberOfProcessors = (ushort)systemSummaryInformation["NumberOfProcessors"];
                                                    break;

                                                case 101:
                                                    // ProcessorLoad stays 0 when the property is null.
                                                    if (systemSummaryInformation["ProcessorLoad"] != null)
                                                        ProcessorLoad = (ushort)systemSummaryInformation["ProcessorLoad"];
                                                    break;

                                                case 103:
                                                    // The value is stored through ToString, so the
                                                    // caller receives the number as text rather than as
                                                    // a numeric type.
                                                    if (systemSummaryInformation["MemoryUsage"] != null)
                                                    { strMemoryUsage = systemSummaryInformation["MemoryUsage"].ToString(); }
                                                    break;

                                                case 106:
                                                    // The guest operating system text is copied
                                                    // unchanged. It stays empty when the property is
                                                    // null.
                                                    if (systemSummaryInformation["GuestOperatingSystem"] != null)
                                                    { strGuestOperatingSystem = systemSummaryInformation["GuestOperatingSystem"].ToString(); }
                                                    break;

                                                case 112:
                                                    try
                                                    {
                                                        // Like Notes, MemoryAvailable has its own try with
                                                        // an empty catch, so a failure here is silent and
                                                        // not logged.
                                                        if (systemSummaryInformation["MemoryAvailable"] != null)
                                                        { strMemoryAvailable = systemSummaryInformation["MemoryAvailable"].ToString(); }
                                                    }
                                                    catch (Exception)
                                                    { }
                                                    break;

                                                case 113:
                                                    if (systemSummaryInformation["AvailableMemoryBuffer"] != null)
                                                    { AvailableMemoryBuffer = (Int32)systemSummaryInformation["AvailableMemoryBuffer"]; }
                                                    break;

                                                case 105:
                                                    if (systemSummaryInformation["Uptime"] != null)
                                                    {
                                                        // Uptime is treated as milliseconds. For example,
                                                        // 90061001 becomes a TimeSpan of 1 day, 1 hour, 1
                                                        // minute, 1 second and 1 ms, formatted as
                                                        // "1d:1h:1m:1s:1ms".
                                                        UInt64 ticks = (UInt64)systemSummaryInformation["Uptime"];
                                                        TimeSpan spanTime = TimeSpan.FromMilliseconds(ticks);
                                                        strUpTime = string.Format("{0}d:{1}h:{2}m:{3}s:{4}ms", spanTime.Days, spanTime.Hours, spanTime.Minutes, spanTime.Seconds, spanTime.Milliseconds);
                                                    }
                                                    break;

                                                // These codes are either requested with nothing read
                                                // from them, or not requested at all. Their cases
                                                // exist only so that the switch names every code in
                                                // one place.
                                                case 1:
                                                    break;

                                                case 100:
                                                    break;

                                                case 102:
                                                    break;

                                                case 107:
                                                    break;

                                                case 108:
                                                    break;

                                                case 109:
                                                    break;

                                                case 110:
                                                    break;

                                                case 111:
                                                    break;
                                            }
                                        }
                                        catch (Exception)
                                        { mGlob.WriteToLog(0, "Failed to retrieve virtual system summary information", "GetSummaryInformation", "VMSummaryInformation"); }
                                    }
                                }
                            }
                        }
                        else
                        { mGlob.WriteToLog(0, "Failed to retrieve virtual system summary information", "GetSummaryInformation", "VMSummaryInformation"); }


                        input.Dispose();
                        output.Dispose();
                    }
                }
            }
            catch (Exception excp)
            {
                // The outer catch covers the service lookup, the setting lookups and the
                // invocation. Its log entry carries only the exception message, and all outputs
                // keep the values they had when the failure occurred.
                mGlob.WriteToLog(0, excp.Message, "GetSummaryInformation", "VMSummaryInformation");
            }
        }

        /// <summary>
        /// Requests only codes 1 and 107 for one VM and returns the Snapshots property of the
        /// summary. Snapshots stays null on a non-zero return code or an exception, and with
        /// several summaries the last one wins.
        /// </summary>
        public static void GetSnapshotsInformation(String vmName, ManagementScope scope, out ManagementBaseObject[] Snapshots)
        {
            Snapshots = null;

            try
            {
                using (ManagementObject vmms = WmiUtilities.GetVirtualMachineManagementService(scope))
                using (ManagementBaseObject input = vmms.GetMethodParameters("GetSummaryInformation"))
                {
                    //Prepare topic
                    ManagementObject[] settingData = new ManagementObject[1] { GetVirtualSystemSetting(vmName, scope) };
                    // A two-element array. Only code 107 is acted on by the switch below.
                    UInt32[] requestedInformation = new UInt32[2];
                    requestedInformation[0] = 1;
                    requestedInformation[1] = 107;

                    input["SettingData"] = settingData;
                    input["RequestedInformation"] = requestedInformation;
                    using (ManagementBaseObject output = vmms.InvokeMethod("GetSummaryInformation", input, null))
                    {
                        // A non-zero ReturnValue is logged, and Snapshots remains null.
                        if ((UInt32)output["ReturnValue"] == 0)
                        {
                            ManagementBaseObject[] result = (ManagementBaseObject[])output["SummaryInformation"];

                            // Parse through all of the settings in the summary information and pull out
                            // the values that match the status request.
                            //
                            foreach (ManagementBaseObject systemSummaryInformation in result)
                            {
                                // Each summary is scanned once per requested code. Only the 107
                                // case assigns anything, so code 1 passes through without effect.
                                foreach (UInt32 requested in requestedInformation)
                                {
                                    switch (requested)
                                    {
                                        case 107:
                                            // A direct cast of the Snapshots property. A null
                                            // property gives null, and an array of a different
                                            // type throws, which the method catch logs.
                                            Snapshots = (ManagementBaseObject[])systemSummaryInformation["Snapshots"];
                                            break;
                                    }
                                }
                            }
                        }
                        else
                        { mGlob.WriteToLog(0, "Failed to retrieve virtual system summary information", "GetSnapshotsInformation", "VMSummaryInformation"); }

                        input.Dispose();
                        output.Dispose();
                    }
                }
            }
            catch (Exception excp)
            {
                mGlob.WriteToLog(0, excp.Message, "GetSnapshotsInformation", "VMSummaryInformation");
            }

        }

        /// <summary>
        /// Returns the first Msvm_VirtualSystemSettingData linked to the named VM through
        /// Msvm_SettingsDefineState, or null when the association yields no object. Exceptions from
        /// the VM lookup are not caught here.
        /// </summary>
        public static ManagementObject GetVirtualSystemSetting(String vmName, ManagementScope scope)
        {
            ManagementObject virtualMachine = WmiUtilities.GetVirtualMachine(vmName, scope);


            // The arguments give the result class, the association class, the result role
            // SettingData, the source role ManagedElement, and false for classDefinitionsOnly, so
            // instances are returned rather than class definitions.
            ManagementObjectCollection settingsDataCollection = virtualMachine.GetRelated(
                "Msvm_VirtualSystemSettingData",
                "Msvm_SettingsDefineState",
                null,
                null,
                "SettingData",
                "ManagedElement",
                false,
                null);
            ManagementObject settingsData = null;
            // Takes the first object in the order WMI enumerates it and stops. Any further
            // settings objects are ignored.
            foreach (ManagementObject item in settingsDataCollection)
            {
                settingsData = item;
                break;
            }
            return settingsData;
        }

        /// <summary>
        /// Reads the first Msvm_MemorySettingData of a VM's settings and copies its limit,
        /// reservation, startup quantity, dynamic flag, buffer, weight and allocation units. Only
        /// vmNames[0] is used, so an empty array throws IndexOutOfRangeException, which is caught
        /// and logged, and the defaults are returned.
        /// </summary>
        public static void GetMemoryInformation(String[] vmNames, ManagementScope scope, out UInt64 MaxMemory, out UInt64 MinMemory, out UInt64 StartupMemory, out Boolean DynamicMemoryEnabled, out UInt32 TargetMemoryBuffer, out UInt32 MemoryWeight, out string AllocationUnits)
        {
            MaxMemory = 0;
            MinMemory = 0;
            StartupMemory = 0;
            DynamicMemoryEnabled = false;
            TargetMemoryBuffer = 0;
            MemoryWeight = 0;
            AllocationUnits = "";

            try
            {
                // Both objects are disposed by the using blocks. The settings object is found from
                // the VM through WmiUtilities.GetVirtualMachineSettings.
                using (ManagementObject virtualMachine = WmiUtilities.GetVirtualMachine(vmNames[0], scope))
                using (ManagementObject vmSettings = WmiUtilities.GetVirtualMachineSettings(virtualMachine))
                {

                    ManagementObjectCollection memorySettingDataCollection = vmSettings.GetRelated("Msvm_MemorySettingData");
                    foreach (ManagementObject dataObject in memorySettingDataCollection)
                    {
                        // Each cast unboxes the exact CIM type. A null property throws
                        // NullReferenceException, which ends the loop and is logged by the catch
                        // below. Outputs already assigned before the failure keep their new
                        // values.
                        MaxMemory = (UInt64)dataObject["Limit"];
                        MinMemory = (UInt64)dataObject["Reservation"];
                        StartupMemory = (UInt64)dataObject["VirtualQuantity"];
                        DynamicMemoryEnabled = (Boolean)dataObject["DynamicMemoryEnabled"];
                        TargetMemoryBuffer = (UInt32)dataObject["TargetMemoryBuffer"];
                        MemoryWeight = (UInt32)dataObject["Weight"];
                        AllocationUnits = (string)dataObject["AllocationUnits"];
                        // Only the first memory settings object is read.
                        break;
                    }

                    virtualMachine.Dispose();
                }
            }
            catch (Exception excp)
            {
                // On any failure the outputs not yet assigned keep their zero or empty defaults,
                // and only the message is logged.
                mGlob.WriteToLog(0, excp.Message, "GetMemoryInformation", "VMSummaryInformation");
            }

        }

        /// <summary>
        /// Reads the first Msvm_ProcessorSettingData of a VM's settings. Limit and Reservation are
        /// returned divided by 1000, while weight, socket count and the LimitProcessorFeatures flag
        /// are returned as stored.
        /// </summary>
        public static void GetProcessorInformation(String vmName, ManagementScope scope, out UInt64 Limit, out UInt64 Reservation, out UInt32 Weight, out UInt16 NumberOfSockets, out Boolean ProcessorCompatibility)
        {
            Limit = 0;
            Reservation = 0;
            Weight = 0;
            NumberOfSockets = 0;
            ProcessorCompatibility = false;

            try
            {
                using (ManagementObject virtualMachine = WmiUtilities.GetVirtualMachine(vmName, scope))
                using (ManagementObject vmSettings = WmiUtilities.GetVirtualMachineSettings(virtualMachine))
                {
                    ManagementObjectCollection procSettingDataCollection = vmSettings.GetRelated("Msvm_ProcessorSettingData");
                    foreach (ManagementObject dataObject in procSettingDataCollection)
                    {
                        // This is integer division, which truncates. A raw Limit of 100000 gives
                        // 100, and 99999 gives 99. The same applies to Reservation on the next
                        // line.
                        Limit = (UInt64)dataObject["Limit"] / 1000;
                        Reservation = (UInt64)dataObject["Reservation"] / 1000;
                        // SocketCount must be boxed as UInt16 and LimitProcessorFeatures as
                        // Boolean for these unboxing casts to succeed.
                        NumberOfSockets = (UInt16)dataObject["SocketCount"];
                        ProcessorCompatibility = (Boolean)dataObject["LimitProcessorFeatures"];
                        Weight = (UInt32)dataObject["Weight"];
                        break;
                    }

                    virtualMachine.Dispose();
                }
            }
            catch (Exception excp)
            {
                mGlob.WriteToLog(0, excp.Message, "GetProcessorInformation", "VMSummaryInformation");
            }

        }

        /// <summary>
        /// Reads MaxNumaNodesPerSocket and MaxProcessorsPerNumaNode from the VM's processor
        /// settings. The loop has no break, so with several processor settings objects the last one
        /// enumerated supplies the values.
        /// </summary>
        public static void GetNUMATopology(String vmName, ManagementScope scope, out UInt64 MaxNumaNodesPerSocket, out UInt64 MaxProcessorsPerNumaNode)
        {
            MaxNumaNodesPerSocket = 0;
            MaxProcessorsPerNumaNode = 0;

            try
            {
                using (ManagementObject virtualMachine = WmiUtilities.GetVirtualMachine(vmName, scope))
                using (ManagementObject vmSettings = WmiUtilities.GetVirtualMachineSettings(virtualMachine))
                {
                    ManagementObjectCollection procSettingDataCollection = vmSettings.GetRelated("Msvm_ProcessorSettingData");
                    foreach (ManagementObject dataObject in procSettingDataCollection)
                    {
                        MaxNumaNodesPerSocket = (UInt64)dataObject["MaxNumaNodesPerSocket"];
                        MaxProcessorsPerNumaNode = (UInt64)dataObject["MaxProcessorsPerNumaNode"];
                    }
                }
            }
            catch (Exception excp)
            {
                mGlob.WriteToLog(0, excp.Message, "GetNUMATopology", "VMSummaryInformation");
            }
        }

        /// <summary>
        /// Reads MaxMemoryBlocksPerNumaNode from the memory settings related to the VM's settings.
        /// With no break, the last object enumerated wins, and zero is returned when none are
        /// found.
        /// </summary>
        public static void GetMaxMemoyForNUMA(String vmName, ManagementScope scope, out UInt64 MaxMemoryBlocksPerNumaNode)
        {
            MaxMemoryBlocksPerNumaNode = 0;

            try
            {
                using (ManagementObject virtualMachine = WmiUtilities.GetVirtualMachine(vmName, scope))
                using (ManagementObject vmSettings = WmiUtilities.GetVirtualMachineSettings(virtualMachine))
                {
                    ManagementObjectCollection memorySettingDataCollection = vmSettings.GetRelated("Msvm_MemorySettingData ");
                    foreach (ManagementObject dataObject in memorySettingDataCollection)
                    {

                        MaxMemoryBlocksPerNumaNode = (UInt64)dataObject["MaxMemoryBlocksPerNumaNode"];

                    }
                }
            }
            catch (Exception excp)
            {
                mGlob.WriteToLog(0, excp.Message, "GetMaxMemoryForNUMA", "VMSummaryInformation");
            }
        }

        /// <summary>
        /// Returns SnapshotDataRoot from the Msvm_VirtualSystemGlobalSettingData reached through
        /// GetVMSettings. Any failure leaves the empty default and is logged.
        /// </summary>
        public static void GetVMSnapshotRoot(String VMName, ManagementScope scope, out String SnapshotRoot)
        {
            SnapshotRoot = string.Empty;

            try
            {
                // These objects are not wrapped in using, unlike most other lookups in this class.
                ManagementObject virtualMachine = WmiUtilities.GetVirtualMachine(VMName, scope);
                ManagementObject vmSettings = GetVMSettings(virtualMachine);
                SnapshotRoot = (string)vmSettings["SnapshotDataRoot"];
            }

            catch (Exception excp)
            {
                mGlob.WriteToLog(0, excp.Message, "GetVMSnapshotRoot", "VMSummaryInformation");
            }
        }

        /// <summary>
        /// Scans every Msvm_VirtualSystemSettingData in the scope and takes SnapshotDataRoot from
        /// each instance whose ElementName equals VMName. The loop never breaks, so the last
        /// matching instance wins, and snapshot settings that share the VM's ElementName can also
        /// match.
        /// </summary>
        public static void GetVMSnapshotRootForV2(String VMName, ManagementScope scope, out String SnapshotRoot)
        {
            SnapshotRoot = string.Empty;

            try
            {
                ManagementClass mclass = new ManagementClass("Msvm_VirtualSystemSettingData");
                mclass.Scope = scope;
                mclass.GetInstances();

                // String.Equals on two strings compares ordinally and is case-sensitive, so "Vm1"
                // does not match "vm1".
                foreach (ManagementObject virtualMachine in mclass.GetInstances())
                {
                    if (String.Equals(VMName, (string)virtualMachine["ElementName"]))
                    {
                        SnapshotRoot = (string)virtualMachine["SnapshotDataRoot"];
                    }
                }
            }

            catch (Exception excp)
            {
                mGlob.WriteToLog(0, excp.Message, "GetVMSnapshotRootfroV2", "VMSummaryInformation");
            }
        }

        /// <summary>
        /// Returns the first Msvm_VirtualSystemGlobalSettingData related to the given VM object.
        /// The using block disposes the collection after the first object has been taken from it.
        /// </summary>
        public static ManagementObject GetVMSettings(ManagementObject virtualMachine)
        {
            using (ManagementObjectCollection settingsDataCollection = virtualMachine.GetRelated(
                "Msvm_VirtualSystemGlobalSettingData"))
            {
                return WmiUtilities.GetFirstObjectFromCollection(settingsDataCollection);
            }
        }

        /// <summary>
        /// Finds the first Msvm_VirtualSystemSettingData whose ElementName equals vmName and
        /// translates its automatic start and stop actions, startup delay and system type into
        /// text, along with the snapshot and swap file roots.
        /// </summary>
        public static void GetManagementActions(String vmName, ManagementScope scope, out String strStartupAction, out TimeSpan strStartupDelay, out String strShutdownAction, out String SnapshotDataRoot, out String SmartPageFile, out String SystemType)
        {
            strStartupAction = string.Empty;
            strShutdownAction = string.Empty;
            SnapshotDataRoot = string.Empty;
            SmartPageFile = string.Empty;
            SystemType = string.Empty;
            // Assigned before the try, so this is the delay returned when no instance matches or
            // when a later read throws.
            strStartupDelay = System.TimeSpan.Parse("00000000000000:000000:000");


            try
            {
                // The instance list is fetched through a ManagementClass bound to the caller's
                // scope rather than through a WQL query, so every settings instance is enumerated
                // and filtered here.
                ManagementClass mclass = new ManagementClass("Msvm_VirtualSystemSettingData");
                mclass.Scope = scope;
                mclass.GetInstances();

                foreach (ManagementObject virtualMachine in mclass.GetInstances())
                {
                    // The == comparison is ordinal and case-sensitive. The break at the end of the
                    // block means only the first matching instance is used.
                    if ((string)virtualMachine["ElementName"] == vmName)
                    {
                        UInt16 startAction = (UInt16)virtualMachine["AutomaticStartupAction"];
                        // Values of 5 and above are folded into 5, so 5, 7 and 32768 all give
                        // "Reserved". The values 0 and 1 match no case and leave strStartupAction
                        // empty. For example, 3 gives "Restart if previously active".
                        if (startAction >= 5)
                            startAction = 5;

                        switch (startAction)
                        {
                            case 2:
                                strStartupAction = "Nothing";
                                break;

                            case 3:
                                strStartupAction = "Restart if previously active";
                                break;

                            case 4:
                                strStartupAction = "Always start";
                                break;

                            case 5:
                                strStartupAction = "Reserved";
                                break;
                        }

                        // The same folding applies to the shutdown action. For example, 4 gives
                        // "Shutdown", 9 gives "Reserved", and 1 leaves the text empty.
                        UInt16 shutdownAction = (UInt16)virtualMachine["AutomaticShutdownAction"];
                        if (shutdownAction >= 5)
                            shutdownAction = 5;

                        switch (shutdownAction)
                        {
                            case 2:
                                strShutdownAction = "Turn off";
                                break;

                            case 3:
                                strShutdownAction = "Save state";
                                break;

                            case 4:
                                strShutdownAction = "Shutdown";
                                break;

                            case 5:
                                strShutdownAction = "Reserved";
                                break;
                        }

                        String strDelay = (String)virtualMachine["AutomaticStartupActionDelay"];
                        // The property is a CIM interval string, and ManagementDateTimeConverter
                        // turns it into a TimeSpan. A malformed or null value throws, and the
                        // catch below logs it; outputs filled earlier in this block remain set.
                        strStartupDelay = System.Management.ManagementDateTimeConverter.ToTimeSpan(strDelay);
                        string strSystemString = (string)virtualMachine["VirtualSystemType"];

                        // Only the listed type strings are mapped, compared exactly. Any other
                        // string leaves SystemType empty, and the Replica string is passed through
                        // unchanged.
                        switch (strSystemString)
                        {
                            case "Microsoft:Hyper-V:System:Realized":
                                SystemType = "A realized virtual machine.";
                                break;
                            case "Microsoft:Hyper-V:System:Planned":
                                SystemType = "A planned virtual machine.";
                                break;
                            case "Microsoft:Hyper-V:Snapshot:Realized":
                                SystemType = "A snapshot of a realized virtual machine.";
                                break;
                            case "Microsoft:Hyper-V:Snapshot:Recovery":
                                SystemType = "A snapshot of a recovery virtual machine.";
                                break;
                            case "Microsoft:Hyper-V:Snapshot:Planned":
                                SystemType = "A snapshot of a planned virtual machine.";
                                break;
                            case "Microsoft:Hyper-V:Snapshot:Missing":
                                SystemType = "A missing snapshot.";
                                break;
                            case "Microsoft:Hyper-V:Snapshot:Replica:Standard":
                                SystemType = "A time-based replication point snapshot.";
                                break;
                            case "Microsoft:Hyper-V:Snapshot:Replica:ApplicationConsistent":
                                SystemType = "A VSS replication point snapshot.";
                                break;
                            case "Microsoft:Hyper-V:Snapshot:Replica:PlannedFailover":
                                SystemType = "A planned replication snapshot.";
                                break;
                            case "Microsoft:Hyper-V:Replica":
                                SystemType = "Microsoft:Hyper-V:Replica";
                                break;
                        }

                        // SmartPageFile receives the SwapFileDataRoot path.
                        SnapshotDataRoot = (string)virtualMachine["SnapshotDataRoot"];
                        SmartPageFile = (string)virtualMachine["SwapFileDataRoot"];
                        string SuspendData = (string)virtualMachine["SuspendDataRoot"];
                        string settingsChange = (string)virtualMachine["RecoveryFile"];
                        string logfile = (string)virtualMachine["LogDataRoot"];
                        string strConfigurationFile = (string)virtualMachine["ConfigurationFile"];
                        string strConfigurationDataRoot = (string)virtualMachine["ConfigurationDataRoot"];
                        string strAdditionalRecoveryInformation = (string)virtualMachine["AdditionalRecoveryInformation"];
                        var strBOOTOrder = virtualMachine["BootOrder"];

                       

                        // Stops after the first matching instance, so a later snapshot entry with
                        // the same ElementName cannot overwrite these values.
                        break;
                    }
                }
            }
            catch (Exception excp)
            {
                mGlob.WriteToLog(0, excp.Message, "GetManagementActions", "VMSummaryInformation");
            }
        }

        /// <summary>
        /// Reads the start and stop actions, startup delay and snapshot root from the
        /// Msvm_VirtualSystemGlobalSettingData whose SystemName equals the VM's Name. SmartPageFile
        /// and SystemType are never set and stay empty.
        /// </summary>
        public static void GetManagementActionsForV(String vmName, ManagementScope scope, out String strStartupAction, out TimeSpan strStartupDelay, out String strShutdownAction, out String SnapshotDataRoot, out String SmartPageFile, out String SystemType)
        {
            strStartupAction = string.Empty;
            strShutdownAction = string.Empty;
            SnapshotDataRoot = string.Empty;
            SmartPageFile = string.Empty;
            SystemType = string.Empty;
            strStartupDelay = System.TimeSpan.Parse("00000000000000:000000:000");

            try
            {
                // Enumerates every global settings instance in the scope. The matching happens
                // inside the loop.
                ManagementClass mclass = new ManagementClass("Msvm_VirtualSystemGlobalSettingData");
                mclass.Scope = scope;
                mclass.GetInstances();

                foreach (ManagementObject virtualMachine in mclass.GetInstances())
                {
                    // The VM lookup runs again for each enumerated instance, and its Name is
                    // compared with the instance's SystemName. If the lookup throws, the catch
                    // below logs the failure and no outputs change.
                    string strGUID = (string)WmiUtilities.GetVirtualMachine(vmName, scope)["Name"];
                    if ((string)virtualMachine["SystemName"] == strGUID)
                    {
                        // This class uses the codes 0 to 2 with no folding. For example, 1 gives
                        // "Restart if previously active", and any value above 2 leaves the text
                        // empty. Shutdown uses the same scheme, where 0 is "Turn off".
                        UInt16 startAction = (UInt16)virtualMachine["AutomaticStartupAction"];
                        switch (startAction)
                        {
                            case 0:
                                strStartupAction = "Nothing";
                                break;

                            case 1:
                                strStartupAction = "Restart if previously active";
                                break;

                            case 2:
                                strStartupAction = "Always start";
                                break;
                        }

                        UInt16 shutdownAction = (UInt16)virtualMachine["AutomaticShutdownAction"];
                        switch (shutdownAction)
                        {
                            case 0:
                                strShutdownAction = "Turn off";
                                break;

                            case 1:
                                strShutdownAction = "Save state";
                                break;

                            case 2:
                                strShutdownAction = "Shutdown";
                                break;
                        }
                        // The interval string is converted in the same way as in
                        // GetManagementActions.
                        String strDelay = (String)virtualMachine["AutomaticStartupActionDelay"];
                        strStartupDelay = System.Management.ManagementDateTimeConverter.ToTimeSpan(strDelay);
                        SnapshotDataRoot = (string)virtualMachine["SnapshotDataRoot"];
                        // Stops at the first global settings instance whose SystemName matches.
                        break;

                    }
                }
            }
            catch (Exception excp)
            {
                mGlob.WriteToLog(0, excp.Message, "GetManagementActionsForV", "VMSummaryInformation");
            }
        }

        /// <summary>
        /// Builds a display string from the MAC address of each synthetic ethernet port's settings.
        /// Every port overwrites Adapter, so only the last settings object enumerated is reported,
        /// and the string stays empty when the VM has no such port.
        /// </summary>
        public static void GetAdapterInformation(String vmName, ManagementScope scope, out String Adapter)
        {
            Adapter = string.Empty;
            try
            {
                ManagementObject virtualMachine = WmiUtilities.GetVirtualMachine(vmName, scope);
                // GetRelated without an association class returns every Msvm_SyntheticEthernetPort
                // linked to the VM by any association.
                ManagementObjectCollection adapterList = virtualMachine.GetRelated("Msvm_SyntheticEthernetPort");

                foreach (ManagementObject connection in adapterList)
                {
                    ManagementObjectCollection networkAdapterList = connection.GetRelated("Msvm_SyntheticEthernetPortSettingData");

                    foreach (ManagementObject dataObject in networkAdapterList)
                    {
                        string strMACAddress = (string)dataObject["Address"];
                        Boolean bfixed = (Boolean)dataObject["StaticMacAddress"];
                        // StaticMacAddress chooses the label. For example, a static address A
                        // gives "Network Adapter: [Static MAC:A]", and a non-static one gives
                        // "[Dynamic MAC:A]".
                        if (bfixed)
                            Adapter = "Network Adapter: [Static MAC:" + strMACAddress + "]";
                        else
                            Adapter = "Network Adapter: [Dynamic MAC:" + strMACAddress + "]";
                    }
                }
                virtualMachine.Dispose();
            }
            catch (Exception excp)
            {
                mGlob.WriteToLog(0, excp.Message, "GetAdapterInformation", "VMSummaryInformation");
            }
        }

        /// <summary>
        /// Walks every Msvm_VirtualEthernetSwitch and asks EnumerateSwitch.GetSwitchInfo whether
        /// the VM is on it. The first switch reported as available supplies the name, the
        /// connection type and the switch's Status, and the loop stops there.
        /// </summary>
        public static void GetVirtualSwitch(String vmName, ManagementScope scope, out String SwitchName, out String ConnectionType, out String Status)
        {
            SwitchName = string.Empty;
            String connecttype = "";
            ConnectionType = "";
            Status = "";
            bool available = false;
            string ElementName = string.Empty;
            try
            {

                ManagementClass mclass = new ManagementClass("Msvm_VirtualEthernetSwitch");
                mclass.Scope = scope;

                foreach (ManagementObject virtualSwitch in mclass.GetInstances())
                {
                    ElementName = (string)virtualSwitch["ElementName"];
                    // The VM name and the switch's ElementName are passed in, and the out values
                    // are reused across iterations. They are copied into the outputs only for a
                    // switch where available is true.
                    EnumerateSwitch.GetSwitchInfo(ElementName, scope, vmName, out available, out connecttype);
                    if (available)
                    {
                        SwitchName = ElementName;
                        ConnectionType = connecttype;
                        Status = (string)virtualSwitch["Status"];
                        // Only the first available switch is reported. Switches after it are not
                        // examined.
                        break;
                    }
                }
            }
            catch (Exception excp)
            {
                mGlob.WriteToLog(0, excp.Message, "GetVirtualSwitch", "VMSummaryInformation");
            }

        }

        /// <summary>
        /// For each Msvm_VirtualSwitch, compares every Connection entry of the VM's synthetic port
        /// settings with the paths of that switch's Msvm_SwitchPort objects, and sets SwitchName
        /// when a path matches. The status descriptions of every switch are appended to Status,
        /// whether that switch matched or not.
        /// </summary>
        public static void GetVirtualSwitchForV(String vmName, ManagementScope scope, out String SwitchName, out String Status)
        {
            SwitchName = string.Empty;
            Status = string.Empty;
            string[] stats ;
            string ElementName = string.Empty;

            try
            {

                // Switches are enumerated by ElementName, and each name is looked up again through
                // NetworkingUtilities.FindVirtualSwitch further down.
                ManagementClass mclass = new ManagementClass("Msvm_VirtualSwitch");
                mclass.Scope = scope;


                foreach (ManagementObject virtualSwitch in mclass.GetInstances())
                {
                    ElementName = (string)virtualSwitch["ElementName"];
                    // The VM is looked up again for every switch. A lookup failure ends the whole
                    // method through the catch.
                    ManagementObject vm = WmiUtilities.GetVirtualMachine(vmName, scope);
                    ManagementObjectCollection msvmSynthethicentherNetPort = vm.GetRelated("Msvm_SyntheticEthernetPort");
                    foreach (ManagementObject synthethicEntherPort in msvmSynthethicentherNetPort)
                    {
                        ManagementObjectCollection SynthethicEtherNetPortSettingData = synthethicEntherPort.GetRelated("Msvm_SyntheticEthernetPortSettingData");
                        foreach (ManagementObject synthethicEtherNetPortSettinting in SynthethicEtherNetPortSettingData)
                        {
                            // Connection holds port paths as strings. A null array makes the
                            // foreach throw, which the catch logs.
                            string[] allocationArray = (string[])synthethicEtherNetPortSettinting["Connection"];
                            foreach (string targetitem in allocationArray)
                            {
                                // The switch and its ports are fetched again for every Connection
                                // entry, so the cost grows with the number of switches, ports and
                                // entries.
                                ManagementObject vSwitch = NetworkingUtilities.FindVirtualSwitch(ElementName, scope);
                                ManagementObjectCollection vSwitchPorts = vSwitch.GetRelated("Msvm_SwitchPort");
                                using (vSwitchPorts)
                                {

                                    foreach (ManagementObject vSwitchPort in vSwitchPorts)
                                    {
                                        using (vSwitchPort)
                                        {
                                            // The comparison is an exact ordinal string match on
                                            // the full WMI path text. Any difference in server or
                                            // namespace formatting prevents a match.
                                            if (targetitem == vSwitchPort.Path.ToString())
                                            {
                                                SwitchName = ElementName;
                                            }
                                        }

                                    }

                                }
                            }
                            vm.Dispose();
                        }
                    }

                    // A null StatusDescriptions makes the foreach throw, which ends the method
                    // with only a log entry.
                    stats = virtualSwitch["StatusDescriptions"] as string[];

                    foreach (string status1 in stats)
                    {
                        // The duplicate check is a substring test on the whole accumulated text.
                        // For example, "OK" then "Degraded" gives "OK, Degraded", while a second
                        // "OK" is skipped.
                        if (!Status.Contains(status1))
                        {
                            if (!string.IsNullOrEmpty(Status))
                            { Status = Status + ", "; }
                            Status = Status + status1;
                        }

                    }

                }
            }
            catch (Exception excp)
            {
                mGlob.WriteToLog(0, excp.Message, "GetVirtualSwitchForV", "VMSummaryInformation");
            }

        }

        /// <summary>
        /// Sets Status to the Status of every Msvm_VirtualEthernetSwitch in turn. The value left is
        /// that of the last switch enumerated, or empty when there are none.
        /// </summary>
        public static void GetVirtualSwitchStatus(String vmName, ManagementScope scope, out String Status)
        {
            Status = string.Empty;

            try
            {

                ManagementClass mclass = new ManagementClass("Msvm_VirtualEthernetSwitch");
                mclass.Scope = scope;

                foreach (ManagementObject virtualSwitch in mclass.GetInstances())
                {
                    Status = (string)virtualSwitch["Status"];

                }
            }
            catch (Exception excp)
            {
                mGlob.WriteToLog(0, excp.Message, "GetVirtualSwitchStatus", "VMSummaryInformation");
            }

        }

        /// <summary>
        /// Escapes a value for use inside a WQL string literal. null is returned as null.
        /// </summary>
        private static string EscapeWqlString(string value)
        {
            if (value == null)
                return null;
            // Backslashes are doubled before the quotes are escaped. If the quotes were escaped
            // first, the backslash added in front of each quote would then be doubled as well. For
            // example, it's becomes it\'s, and C:\x becomes C:\\x.
            return value.Replace("\\", "\\\\").Replace("'", "\\'").Replace("\"", "\\\"");
        }

        /// <summary>
        /// Lists the host path of every virtual hard disk attached to the named VM. Nothing is
        /// caught here, so a missing or ambiguous VM, or a settings count other than one, throws to
        /// the caller.
        /// </summary>
        public static void GetvirtualHardDiskPath(String vmName, ManagementScope scope, out List<String> virtualHardDiskPath)
        {
            virtualHardDiskPath = new List<string>();
            // The name is escaped and placed inside single quotes in the WQL filter, so a quote in
            // a VM name stays part of the literal.
            SelectQuery query1 = new SelectQuery("Select * from Msvm_ComputerSystem where ElementName='" + EscapeWqlString(vmName) + "'");
            using (ManagementObjectSearcher searcher1 = new ManagementObjectSearcher(scope, query1))
            using (ManagementObjectCollection resultVM = searcher1.Get())
            {
                // Validate that the specified virtual machine exists and is unique
                if (resultVM.Count != 1)
                {
                    // Zero matches and duplicate names both end here, since exactly one VM must
                    // match.
                    throw new Exception(string.Format("VM {0} is not valid", vmName));
                }
                ManagementObject virtualMachine = resultVM.Cast<ManagementObject>().First();
                

                // Passing null roles lets GetRelated follow Msvm_SettingsDefineState in either
                // direction. The next check then requires exactly one settings object.
                ManagementObjectCollection settingsDataCollection = virtualMachine.GetRelated(
                    "Msvm_VirtualSystemSettingData",
                    "Msvm_SettingsDefineState",
                    null,
                    null,
                    null,
                    null,
                    false,
                    null);
                if (settingsDataCollection.Count != 1)
                {
                    throw new Exception("Msvm_VirtualSystemSettingData is not valid");
                }
                ManagementObject settingsData = settingsDataCollection.Cast<ManagementObject>().First();
                // Storage allocations are reached from the settings object through
                // Msvm_VirtualSystemSettingDataComponent.
                ManagementObjectCollection resourceSettings = settingsData.GetRelated(
                    "Msvm_StorageAllocationSettingData",
                    "Msvm_VirtualSystemSettingDataComponent",
                    null,
                    null,
                    null,
                    null,
                    false,
                    null);

                foreach (ManagementObject resourceSetting in resourceSettings)
                {
                    // Both conditions must hold: ResourceType 31 together with the virtual hard
                    // disk subtype string. DVD media use the same type but a different subtype, so
                    // they are excluded.
                    if (((UInt16)resourceSetting["ResourceType"] == 31) &&
                        ((string)resourceSetting["ResourceSubType"] ==
                         "Microsoft:Hyper-V:Virtual Hard Disk"))
                    {

                        String[] Resources = resourceSetting["HostResource"] as string[];
                        string AllocationUnits = (string)resourceSetting["AllocationUnits"];
                        UInt64 Reservation = (UInt64)resourceSetting["Reservation"];
                        UInt64 Limit = (UInt64)resourceSetting["Limit"];
                        UInt16 ResourceType = (UInt16)resourceSetting["ResourceType"];
                        UInt16 MappingBehavior = 0;
                        // MappingBehavior can be null, and unboxing null would throw, so the cast
                        // is done only when a value is present.
                        if (resourceSetting["MappingBehavior"] != null)
                            MappingBehavior = (UInt16)resourceSetting["MappingBehavior"];
                        string VirtualColsResourceType = (string)resourceSetting["ResourceSubType"];

                        // Only the first HostResource entry is kept. A null array adds an empty
                        // string, so the list still has one entry per disk.
                        string Target = Resources == null ? "" : Resources[0];
                        virtualHardDiskPath.Add(Target);

                    }
                }


            }
        }

        /// <summary>
        /// Does the same as GetvirtualHardDiskPath, but through Msvm_ResourceAllocationSettingData
        /// and the subtype "Microsoft Virtual Hard Disk", taking the path from Connection instead
        /// of HostResource.
        /// </summary>
        public static void GetVirtualHardDiskPathforV(String vmName, ManagementScope scope, out List<String> virtualHardDiskPath)
        {
            virtualHardDiskPath = new List<string>();

            SelectQuery query1 = new SelectQuery("Select * from Msvm_ComputerSystem where ElementName='" + EscapeWqlString(vmName) + "'");
            using (ManagementObjectSearcher searcher1 = new ManagementObjectSearcher(scope, query1))
            using (ManagementObjectCollection resultVM = searcher1.Get())
            {
                // Validate that the specified virtual machine exists and is unique
                if (resultVM.Count != 1)
                {
                    throw new Exception(string.Format("VM {0} is not valid", vmName));
                }
                ManagementObject virtualMachine = resultVM.Cast<ManagementObject>().First();


                ManagementObjectCollection settingsDataCollection = virtualMachine.GetRelated(
                    "Msvm_VirtualSystemSettingData",
                    "Msvm_SettingsDefineState",
                    null,
                    null,
                    null,
                    null,
                    false,
                    null);
                if (settingsDataCollection.Count != 1)
                {
                    throw new Exception("Msvm_VirtualSystemSettingData is not valid");
                }
                ManagementObject settingsData = settingsDataCollection.Cast<ManagementObject>().First();
                // Every resource allocation of the VM is returned here, so the subtype test below
                // is the only filter.
                ManagementObjectCollection resourceSettings = settingsData.GetRelated(
                    "Msvm_ResourceAllocationSettingData",
                    "Msvm_VirtualSystemSettingDataComponent",
                    null,
                    null,
                    null,
                    null,
                    false,
                    null);

                foreach (ManagementObject resourceSetting in resourceSettings)
                {
                    // The string must match exactly, with no ResourceType check.
                    if ((string)resourceSetting["ResourceSubType"] ==
                                 "Microsoft Virtual Hard Disk")
                    {

                        String[] connection = resourceSetting["Connection"] as string[];
                        string elementName = (string)resourceSetting["ElementName"];
                        // The first Connection entry is used, or an empty string when the array is
                        // null.
                        string VirtualHardDiskPath = connection == null ? "" : connection[0];
                        virtualHardDiskPath.Add(VirtualHardDiskPath);
                    }
                }

            }
        }

        /// <summary>
        /// Makes two calls on the image management service for a disk path:
        /// GetVirtualHardDiskSettingData for name, type, format, location, size and parent, and
        /// then GetVirtualHardDiskState for the current file size. The vmName parameter is not
        /// read, and failures propagate.
        /// </summary>
        public static void GetVirtualHardDiskSettings(String vmName, ManagementScope scope, string VirtualHardDiskPath, out string strHardDiskName, out string Format, out string strType, out string Location, out Int64 Size, out string ParentPath, out Int64 CurrentFileSize)
        {
            strHardDiskName = string.Empty;
            strType = string.Empty;
            Format = string.Empty;
            Location = string.Empty;
            Size = 0;
            ParentPath = string.Empty;
            CurrentFileSize = 0;
            // The outer using keeps one service object for both invocations.
            using (ManagementObject imageManagementService = StorageUtilities.GetImageManagementService(scope))
            {
                using (ManagementBaseObject getSettingsInputs = imageManagementService.GetMethodParameters("GetVirtualHardDiskSettingData"))
                {
                    // Path selects the disk file. Both calls use the same path.
                    getSettingsInputs["Path"] = VirtualHardDiskPath;
                    using (ManagementBaseObject getSettingsOutput = imageManagementService.InvokeMethod("GetVirtualHardDiskSettingData", getSettingsInputs, null))
                    {
                        // WmiUtilities.ValidateOutput runs before the output is read, so nothing
                        // is parsed from an output it rejects by throwing.
                        WmiUtilities.ValidateOutput(getSettingsOutput, scope);
                        // SettingData is returned as embedded instance text and is parsed by
                        // VirtualHardDiskSettingData.Parse into typed fields.
                        VirtualHardDiskSettingData virtualHardDiskSettings = VirtualHardDiskSettingData.Parse(getSettingsOutput["SettingData"].ToString());
                        strHardDiskName = virtualHardDiskSettings.HardDiskName;
                        strType = virtualHardDiskSettings.DiskType.ToString();
                        Format = virtualHardDiskSettings.DiskFormat.ToString();
                        Location = virtualHardDiskSettings.Path;                    
                        // Size is the MaxInternalSize reported by the settings, not the size of
                        // the file on disk, which comes from the state call below.
                        Size = virtualHardDiskSettings.MaxInternalSize;
                        ParentPath = virtualHardDiskSettings.ParentPath;


                    }
                }

                // Requires the same service and path as the first call. This call supplies only
                // CurrentFileSize.
                using (ManagementBaseObject getHardDiskStateInputs = imageManagementService.GetMethodParameters("GetVirtualHardDiskState"))
                {
                    getHardDiskStateInputs["Path"] = VirtualHardDiskPath;
                    using (ManagementBaseObject getHardDiskStateOutput = imageManagementService.InvokeMethod("GetVirtualHardDiskState", getHardDiskStateInputs, null))
                    {
                        WmiUtilities.ValidateOutput(getHardDiskStateOutput, scope);
                        VirtualHardDiskState virtualHardDiskState = VirtualHardDiskState.Parse(getHardDiskStateOutput["State"].ToString());
                        // FileSize is converted to Int64 with an explicit cast.
                        CurrentFileSize = (Int64)virtualHardDiskState.FileSize;
                    

                    }
                }
            }
        }

        /// <summary>
        /// Calls GetVirtualHardDiskInfo and reads the type, sizes and parent path from the returned
        /// XML, all as strings. The name is taken from the path itself, and the format is fixed to
        /// "Vhd".
        /// </summary>
        public static void GetVirtualHardDiskInfoForV(String vmName, ManagementScope scope, string VirtualHardDiskPath, out string strHardDiskName, out string Format, out string strType, out string Location, out string Size, out string ParentPath, out string CurrentFileSize)
        {
            strHardDiskName = string.Empty;
            strType = string.Empty;
            Format = string.Empty;
            Location = string.Empty;
            Size = string.Empty;
            ParentPath = string.Empty;
            CurrentFileSize = string.Empty;

            // These objects are not in using blocks and are disposed explicitly at the end. An
            // exception thrown before that point skips the disposal.
            ManagementObject imageManagementService = StorageUtilities.GetImageManagementService(scope);
            ManagementBaseObject getHardDiskinfoInputs = imageManagementService.GetMethodParameters("GetVirtualHardDiskInfo");
            getHardDiskinfoInputs["Path"] = VirtualHardDiskPath;


            ManagementBaseObject getHardDiskinfoOutput = imageManagementService.InvokeMethod("GetVirtualHardDiskInfo", getHardDiskinfoInputs, null);
            if (getHardDiskinfoOutput != null)
            {

                // Info is an XML document in which each property appears as a PROPERTY element
                // with a NAME attribute and a VALUE child, and GetProperty searches it that way.
                string info = (string)getHardDiskinfoOutput["Info"];

                XmlDocument infoXml = new XmlDocument();
                // With no resolver, loading the document does not fetch any external resources it
                // names.
                infoXml.XmlResolver = null;
                infoXml.LoadXml(info);
                // The name is the text after the last backslash. For example, C:\VMs\disk1.vhd
                // gives disk1.vhd, and a path with no backslash is returned whole.
                String[] list = VirtualHardDiskPath.Split('\\');
                strHardDiskName = list[list.Length - 1];
                // NumberStyles.None accepts digits only, so " 2" or "-2" throws FormatException. A
                // missing Type property throws from GetProperty.
                VirtualHardDiskType vhdType = (VirtualHardDiskType)int.Parse(GetProperty("Type", infoXml), NumberStyles.None, CultureInfo.InvariantCulture);

                // Only the differencing, dynamically expanding and fixed-size types are accepted.
                // Any other number, even one that casts to the enum, throws FormatException.
                if (vhdType != VirtualHardDiskType.Differencing && vhdType != VirtualHardDiskType.DynamicallyExpanding && vhdType != VirtualHardDiskType.FixedSize)

                {

                    throw new FormatException();

                }
                strType = vhdType.ToString();

                Format = "Vhd";
                Location = VirtualHardDiskPath;

                // Size and CurrentFileSize are returned as the raw text of the XML values, without
                // numeric conversion.
                Size = GetProperty("MaxInternalSize", infoXml);

                CurrentFileSize = GetProperty("FileSize", infoXml);

                // ParentPath is the only property allowed to be missing, and it comes back as an
                // empty string in that case.
                ParentPath = GetProperty("ParentPath", infoXml);



            }
            else
            {
                // A null output writes a console message, and the outputs other than the defaults
                // stay empty.
                Console.WriteLine("WMI failed");
            }
            getHardDiskinfoInputs.Dispose();
            getHardDiskinfoOutput.Dispose();
            imageManagementService.Dispose();

        }

        /// <summary>
        /// Returns the first text node under VALUE of the PROPERTY whose NAME matches. It throws
        /// when the property is missing, unless the name is ParentPath, in which case it returns an
        /// empty string.
        /// </summary>
        private static string GetProperty(string propertyname, XmlDocument targetxmldoc)
        {
            string value = string.Empty;

            // For example, for FileSize the query finds PROPERTY NAME="FileSize" anywhere in the
            // document, and a VALUE of 4096 returns "4096". The name is inserted between single
            // quotes unescaped, and callers pass only fixed names.
            string querystring = string.Format("//PROPERTY[@NAME = '{0}']/VALUE/child::text()", propertyname);
            XmlNode node = targetxmldoc.SelectSingleNode(querystring);
            if (node == null)
            {
                if (propertyname != "ParentPath")
                {

                    throw new Exception("GetVirtualHardDiskInfo returned an invalid CIM_XML instance");
                }
            }
            else
            {
                // A text node's Value is its character data. An empty VALUE element has no text
                // child, so it is treated the same as a missing property.
                value = node.Value.ToString();

            }
            return value;
        }

        /// <summary>
        /// Finds the CD/DVD storage allocation of the named VM and returns its first host resource,
        /// along with a controller and drive label built from its InstanceID. When several drives
        /// match, the last one enumerated wins. Lookup failures throw to the caller.
        /// </summary>
        public static void GetMountedMedia(String vmName, ManagementScope scope, out String MountedMedia, out String Controller, out String location)
        {
            MountedMedia = string.Empty;
            Controller = string.Empty;
            location = string.Empty;

            SelectQuery query1 = new SelectQuery("Select * from Msvm_ComputerSystem where ElementName='" + EscapeWqlString(vmName) + "'");
            using (ManagementObjectSearcher searcher1 = new ManagementObjectSearcher(scope, query1))
            using (ManagementObjectCollection resultVM = searcher1.Get())
            {
                // Validate that the specified virtual machine exists and is unique
                if (resultVM.Count != 1)
                {
                    throw new Exception(string.Format("VM {0} is not valid", vmName));
                }
                ManagementObject virtualMachine = resultVM.Cast<ManagementObject>().First();
                
                ManagementObjectCollection settingsDataCollection = virtualMachine.GetRelated(
                    "Msvm_VirtualSystemSettingData",
                    "Msvm_SettingsDefineState",
                    null,
                    null,
                    null,
                    null,
                    false,
                    null);
                if (settingsDataCollection.Count != 1)
                {
                    throw new Exception("Msvm_VirtualSystemSettingData is not valid");
                }
                ManagementObject settingsData = settingsDataCollection.Cast<ManagementObject>().First();
                ManagementObjectCollection resourceSettings = settingsData.GetRelated(
                    "Msvm_StorageAllocationSettingData",
                    "Msvm_VirtualSystemSettingDataComponent",
                    null,
                    null,
                    null,
                    null,
                    false,
                    null);

                // Storage allocations are filtered by ResourceType 31 together with the CD/DVD
                // subtype. A drive with no media still matches and gives an empty MountedMedia.
                foreach (ManagementObject resourceSetting in resourceSettings)
                {
                    if (((UInt16)resourceSetting["ResourceType"] == 31) &&
                        ((string)resourceSetting["ResourceSubType"] ==
                         "Microsoft:Hyper-V:Virtual CD/DVD Disk"))
                    {

                        string Address = (string)resourceSetting["Address"];
                        String[] Resources = resourceSetting["HostResource"] as string[];
                        string AllocationUnits = (string)resourceSetting["AllocationUnits"];
                        UInt64 Reservation = (UInt64)resourceSetting["Reservation"];
                        var AllocationWeight = resourceSetting["Connection"];
                        var Parent = resourceSetting["AddressOnParent"];
                        UInt64 Limit = (UInt64)resourceSetting["Limit"];
                        UInt16 ResourceType = (UInt16)resourceSetting["ResourceType"];
                        UInt16 MappingBehavior = 0;
                        // This null guard avoids unboxing a null MappingBehavior.
                        if (resourceSetting["MappingBehavior"] != null)
                            MappingBehavior = (UInt16)resourceSetting["MappingBehavior"];
                        string VirtualColsResourceType = (string)resourceSetting["ResourceSubType"];

                        string addressOnParent = (string)resourceSetting["AddressOnParent"];
                        UInt16 visibility = (UInt16)resourceSetting["ConsumerVisibility"];

                        string InstanceID = (string)resourceSetting["InstanceID"];//gets us the controller and port
                        // The third and fourth backslash-separated parts give the labels. For
                        // example, an InstanceID a\b\0\1 gives "IDE Controller 0" and "Drive: 1".
                        // Fewer than four parts throws IndexOutOfRangeException, which is not
                        // caught here.
                        String[] arr = InstanceID.Split('\\');
                        Controller = "IDE Controller " + arr[2];
                        location = "Drive: " + arr[3];
                        string caption = (string)resourceSetting["Caption"];
                        string description = (string)resourceSetting["Description"];
                        string Target = Resources == null ? "" : Resources[0];
                        // The first HostResource entry, or an empty string when there is none. It
                        // is overwritten by each later matching drive.
                        MountedMedia = Target;

                    }
                }
            }
        }

        /// <summary>
        /// Does the same as GetMountedMedia, but over Msvm_ResourceAllocationSettingData with the
        /// subtype "Microsoft Virtual CD/DVD Disk", reading the media path from Connection.
        /// </summary>
        public static void GetMountedMediaforV(String vmName, ManagementScope scope, out String MountedMedia, out String Controller, out String location)
        {
            MountedMedia = string.Empty;
            location = string.Empty;
            Controller = string.Empty;
            SelectQuery query1 = new SelectQuery("Select * from Msvm_ComputerSystem where ElementName='" + EscapeWqlString(vmName) + "'");
            using (ManagementObjectSearcher searcher1 = new ManagementObjectSearcher(scope, query1))
            using (ManagementObjectCollection resultVM = searcher1.Get())
            {
                // Validate that the specified virtual machine exists and is unique
                if (resultVM.Count != 1)
                {
                    throw new Exception(string.Format("VM {0} is not valid", vmName));
                }
                ManagementObject virtualMachine = resultVM.Cast<ManagementObject>().First();
                ManagementObjectCollection settingsDataCollection = virtualMachine.GetRelated(
                    "Msvm_VirtualSystemSettingData",
                    "Msvm_SettingsDefineState",
                    null,
                    null,
                    null,
                    null,
                    false,
                    null);
                if (settingsDataCollection.Count != 1)
                {
                    throw new Exception("Msvm_VirtualSystemSettingData is not valid");
                }
                ManagementObject settingsData = settingsDataCollection.Cast<ManagementObject>().First();
                ManagementObjectCollection resourceSettings = settingsData.GetRelated(
                    "Msvm_ResourceAllocationSettingData",
                    "Msvm_VirtualSystemSettingDataComponent",
                    null,
                    null,
                    null,
                    null,
                    false,
                    null);

                foreach (ManagementObject resourceSetting in resourceSettings)
                {
                    // The subtype comparison is exact and case-sensitive, and there is no
                    // ResourceType test here.
                    string resourceSubType = (string)resourceSetting["ResourceSubType"];
                    if (resourceSubType ==
                                     "Microsoft Virtual CD/DVD Disk")
                    {

                        String[] Resources = resourceSetting["Connection"] as string[];

                        string ElementName1 = (string)resourceSetting["ElementName"];
                        string OtherResourceType = (string)resourceSetting["OtherResourceType"];
                        var HostResource = resourceSetting["HostResource"];
                        string Target = Resources == null ? "" : Resources[0];
                        string Instance = (string)resourceSetting["InstanceID"];
                        // The InstanceID is split the same way as in GetMountedMedia, so it also
                        // needs at least four backslash-separated parts.
                        String[] arr = Instance.Split('\\');

                        Controller = "IDE Controller " + arr[2];
                        location = "Drive: " + arr[3];
                        MountedMedia = Target;
                    }
                }
            }
        }

        /// <summary>
        /// Finds the VM's replication relationship of the given type and lets
        /// ReplicaUtilities.PrintReplicationRelationshipObject fill all six text outputs. Nothing
        /// is caught, so lookup failures reach the caller.
        /// </summary>
        public static void GetReplicationRelationshipInfo(String name, ushort relationshipType, ManagementScope scope, out string repHealth, out string repState, out string repTime, out string repLastReplicationTime, out string repLastApplyTime, out string repType)
        {
            repHealth = string.Empty;
            repState = string.Empty;
            repTime = string.Empty;
            repLastApplyTime = string.Empty;
            repLastReplicationTime = string.Empty;
            repType = string.Empty;


            // relationshipType is unsigned, so only 0 and 1 pass this check. Anything larger is
            // rejected before any WMI call is made.
            if (relationshipType > 1)
            {
                throw (new ArgumentException("Replication relationship should be either 0 or 1"));
            }

            using (ManagementObject virtualMachine = WmiUtilities.GetVirtualMachine(name, scope))
            using (ManagementObject replicationRelationshipObject = ReplicaUtilities.GetReplicationRelationshipObject(virtualMachine, relationshipType))
            {
                // A null relationship object becomes a ManagementException that names the
                // requested type.
                if (replicationRelationshipObject == null)
                {
                    throw new ManagementException(
                        string.Format(CultureInfo.CurrentCulture, "No Msvm_ReplicationRelationship object with relationship type {0} could be found",
                            relationshipType));
                }

                // The outputs are replaced by whatever that helper writes, since they are passed
                // on as out arguments.
                ReplicaUtilities.PrintReplicationRelationshipObject(replicationRelationshipObject, out repHealth, out repState, out repTime, out repLastReplicationTime, out repLastApplyTime, out repType);
            }
        }

        /// <summary>
        /// Reads the first memory settings object related to the named snapshot, with the same
        /// fields as GetMemoryInformation. There is no catch, so a failed snapshot lookup or a null
        /// property throws to the caller.
        /// </summary>
        public static void GetSnapshotMemoryInformation(String SnapshotName, ManagementScope scope, out UInt64 MaxMemory, out UInt64 MinMemory, out UInt64 StartupMemory, out Boolean DynamicMemoryEnabled, out UInt32 TargetMemoryBuffer, out UInt32 MemoryWeight, out string AllocationUnits)
        {
            MaxMemory = 0;
            MinMemory = 0;
            StartupMemory = 0;
            DynamicMemoryEnabled = false;
            TargetMemoryBuffer = 0;
            MemoryWeight = 0;
            AllocationUnits = "";
            // The snapshot object comes from WmiUtilities.GetSnapShot and is disposed at the end
            // only when no exception occurs.
            ManagementObject snapShotObject = WmiUtilities.GetSnapShot(SnapshotName, scope);
            ManagementObjectCollection memorySettingDataCollection = snapShotObject.GetRelated("Msvm_MemorySettingData");
            // Only the first Msvm_MemorySettingData is read. With none, the zero defaults are
            // returned.
            foreach (ManagementObject dataObject in memorySettingDataCollection)
            {
                MaxMemory = (UInt64)dataObject["Limit"];
                MinMemory = (UInt64)dataObject["Reservation"];
                StartupMemory = (UInt64)dataObject["VirtualQuantity"];
                DynamicMemoryEnabled = (Boolean)dataObject["DynamicMemoryEnabled"];
                TargetMemoryBuffer = (UInt32)dataObject["TargetMemoryBuffer"];
                MemoryWeight = (UInt32)dataObject["Weight"];
                AllocationUnits = (string)dataObject["AllocationUnits"];
                break;
            }
            snapShotObject.Dispose();

        }

        /// <summary>
        /// Builds the same static or dynamic MAC display string as GetAdapterInformation, but from
        /// the synthetic port settings related directly to the snapshot. The last settings object
        /// wins.
        /// </summary>
        public static void GetSnapshotNetworkAdapter(String SnapShotName, ManagementScope scope, out String Adapter)
        {
            Adapter = string.Empty;

            ManagementObject snapShotObject = WmiUtilities.GetSnapShot(SnapShotName, scope);
            ManagementObjectCollection networkPortAllocList = snapShotObject.GetRelated("Msvm_SyntheticEthernetPortSettingData");

            foreach (ManagementObject dataObject in networkPortAllocList)
            {
                string strMACAddress = (string)dataObject["Address"];
                Boolean bfixed = (Boolean)dataObject["StaticMacAddress"];
                if (bfixed)
                    Adapter = "Network Adapter: [Static MAC:" + strMACAddress + "]";
                else
                    Adapter = "Network Adapter: [Dynamic MAC:" + strMACAddress + "]";
            }
            snapShotObject.Dispose();
        }

        /// <summary>
        /// Queries Msvm_VirtualEthernetSwitch by InstanceID and returns the first result. It throws
        /// ManagementException when none match.
        /// </summary>
        public static ManagementObject GetSnapNetwork(String GUID, ManagementScope scope)
        {
            // The value is escaped and then placed in double quotes. EscapeWqlString also escapes
            // double quotes, so a quote inside GUID does not end the literal.
            string queryFormat = string.Format(CultureInfo.InvariantCulture,
                                               "SELECT * FROM Msvm_VirtualEthernetSwitch  WHERE InstanceID =\"{0}\"", EscapeWqlString(GUID));
            SelectQuery query = new SelectQuery(queryFormat);
            using (ManagementObjectSearcher searcher = new ManagementObjectSearcher(scope, query))
            using (ManagementObjectCollection result = searcher.Get())
            {
                // Only zero results throw. With several matches, the first returned by
                // GetFirstObjectFromCollection is used.
                if (result.Count == 0)
                {
                    throw new ManagementException(
                        string.Format(CultureInfo.CurrentCulture, "No {0} could be found with name \"{1}\"",
                                      "Msvm_ComputerSystem", GUID));
                }
                return WmiUtilities.GetFirstObjectFromCollection(result);
            }
        }

        /// <summary>
        /// Reads the port security settings on the switch ports related to the snapshot and reports
        /// MAC spoofing, DHCP guard, router guard, monitor mode and teaming as text. Matching
        /// settings overwrite the outputs, so the last one wins, and none found leaves all five
        /// empty.
        /// </summary>
        public static void GetSnapShotNetworkAdvancedFeaturesV(String SnapShotName, ManagementScope scope, out String MacSpooling, out String dhcpguard, out String Routerguard, out String Monitoring, out String NICTeaming)
        {
            MacSpooling = string.Empty;
            dhcpguard = string.Empty;
            NICTeaming = string.Empty;
            Monitoring = string.Empty;
            Routerguard = string.Empty;

            ManagementObject snapShotObject = WmiUtilities.GetSnapShot(SnapShotName, scope);
            string GUID = (string)snapShotObject["SystemName"];
            // When no switch has this InstanceID, this lookup yields nothing and the ports are
            // still read. The switch name it reads is not used afterwards.
            ManagementObject snapNetworkfeature = null;
            try
            { snapNetworkfeature = GetSnapNetwork(GUID, scope); }
            catch (ManagementException)
            { }
            string ivsName = snapNetworkfeature == null ? string.Empty : (string)snapNetworkfeature["ElementName"];

            // Port security is reached in two steps: from the snapshot to Msvm_SwitchPort, and
            // from each port to Msvm_EthernetSwitchPortSecuritySettingData.
            ManagementObjectCollection vswitchPorts = snapShotObject.GetRelated("Msvm_SwitchPort");
            foreach (ManagementObject vswitchPort in vswitchPorts)
            {
                ManagementObjectCollection vswitchFeatures = vswitchPort.GetRelated("Msvm_EthernetSwitchPortSecuritySettingData");
                foreach (ManagementObject virtualswitchFeature in vswitchFeatures)
                {
                    String elementname = (string)virtualswitchFeature["ElementName"];
                    // The ElementName comparison ignores case using the invariant culture, so
                    // settings objects with any other name are skipped.
                    if (String.Equals(elementname, "Ethernet Switch Port Security Settings", StringComparison.InvariantCultureIgnoreCase))
                    {

                        // Each flag is unboxed as Boolean. A null property throws, and there is no
                        // catch in this method.
                        Boolean macSpoofing = (Boolean)virtualswitchFeature["AllowMacSpoofing"];

                        if (macSpoofing == true)
                        {
                            MacSpooling = "Enabled";
                        }
                        else
                        {
                            MacSpooling = "Disabled";
                        }

                        Boolean DHCPGuard = (Boolean)virtualswitchFeature["EnableDhcpGuard"];

                        if (DHCPGuard == true)
                        {
                            dhcpguard = "Enabled";
                        }
                        else
                        {
                            dhcpguard = "Disabled";
                        }

                        // MonitorMode is unboxed as a byte. The values 0, 1 and 2 give None,
                        // Destination and Source, and any other value leaves Monitoring unchanged.
                        byte mirrorMode = (byte)virtualswitchFeature["MonitorMode"];
                        if (mirrorMode == 0)
                        { Monitoring = "None"; }
                        else if (mirrorMode == 1)
                        { Monitoring = "Destination"; }
                        else if (mirrorMode == 2)
                        { Monitoring = "Source"; }

                        Boolean RouterGuard = (Boolean)virtualswitchFeature["EnableRouterGuard"];

                        if (RouterGuard == true)
                        {
                            Routerguard = "Enabled";
                        }
                        else
                        {
                            Routerguard = "Disabled";
                        }

                        Boolean NIC = (Boolean)virtualswitchFeature["AllowTeaming"];

                        if (NIC == true)
                        {
                            NICTeaming = "Enabled";
                        }
                        else
                        {
                            NICTeaming = "Disabled";
                        }

                    }
                }
            }
            snapShotObject.Dispose();

        }

        /// <summary>
        /// Like GetSnapShotNetworkAdvancedFeaturesV, but reaches the security settings through the
        /// snapshot's Msvm_EthernetPortAllocationSettingData and their related
        /// Msvm_FeatureSettingData.
        /// </summary>
        public static void GetSnapShotNetworkAdvancedFeatures(String SnapShotName, ManagementScope scope, out String MacSpooling, out String dhcpguard, out String Routerguard, out String Monitoring, out String NICTeaming)
        {
            MacSpooling = string.Empty;
            dhcpguard = string.Empty;
            NICTeaming = string.Empty;
            Monitoring = string.Empty;
            Routerguard = string.Empty;


            ManagementObject snapShotObject = WmiUtilities.GetSnapShot(SnapShotName, scope);

            ManagementObjectCollection networkPortAllocList = snapShotObject.GetRelated("Msvm_EthernetPortAllocationSettingData");
            foreach (ManagementObject networkPortAlloc in networkPortAllocList)
            {
                // Every feature setting of a port is returned here. Only the one named "Ethernet
                // Switch Port Security Settings", compared ignoring case, is read.
                ManagementObjectCollection networkFeatureList = networkPortAlloc.GetRelated("Msvm_FeatureSettingData");

                foreach (ManagementObject networkSetting in networkFeatureList)
                {
                    String elementname = (string)networkSetting["ElementName"];
                    if (String.Equals(elementname, "Ethernet Switch Port Security Settings", StringComparison.InvariantCultureIgnoreCase))
                    {

                        Boolean macSpoofing = (Boolean)networkSetting["AllowMacSpoofing"];
                        if (macSpoofing == true)
                        {
                            MacSpooling = "Enabled";
                        }
                        else
                        {
                            MacSpooling = "Disabled";
                        }

                        Boolean DHCPGuard = (Boolean)networkSetting["EnableDhcpGuard"];
                        if (DHCPGuard == true)
                        {
                            dhcpguard = "Enabled";
                        }
                        else
                        {
                            dhcpguard = "Disabled";
                        }

                        // The same mapping of 0, 1 and 2 as in the V variant. Other values leave
                        // Monitoring unchanged.
                        byte mirrorMode = (byte)networkSetting["MonitorMode"];
                        if (mirrorMode == 0)
                        { Monitoring = "None"; }
                        else if (mirrorMode == 1)
                        { Monitoring = "Destination"; }
                        else if (mirrorMode == 2)
                        { Monitoring = "Source"; }

                        Boolean RouterGuard = (Boolean)networkSetting["EnableRouterGuard"];
                        if (RouterGuard == true)
                        {
                            Routerguard = "Enabled";
                        }
                        else
                        {
                            Routerguard = "Disabled";
                        }

                        Boolean NIC = (Boolean)networkSetting["AllowTeaming"];
                        if (NIC == true)
                        {
                            NICTeaming = "Enabled";
                        }
                        else
                        {
                            NICTeaming = "Disabled";
                        }

                    }
                }
            }

            snapShotObject.Dispose();

        }

        /// <summary>
        /// Finds the snapshot through scope1 and reports the ElementName of the object named by the
        /// first HostResource entry of each synthetic port setting. The last port enumerated wins.
        /// The scope parameter is not read.
        /// </summary>
        public static void GetSnapVirtualSwitch(String vmName, ManagementScope scope, ManagementScope scope1, out String SwitchName, out String ConnectionType)
        {
            SwitchName = string.Empty;
            ConnectionType = "";

            // The snapshot lookup uses scope1, not scope.
            ManagementObject snapShotObject = WmiUtilities.GetSnapShot(vmName, scope1);
            string strID = (string)snapShotObject["InstanceID"];
            ManagementObjectCollection networkPortAllocList = snapShotObject.GetRelated("Msvm_SyntheticEthernetPortSettingData");
            foreach (ManagementObject networkPortAlloc in networkPortAllocList)
            {
                String[] connectionArray = (string[])networkPortAlloc["Connection"];
                // HostResource holds WMI object paths. A null array throws NullReferenceException,
                // which is not caught.
                String[] allocationArray = (string[])networkPortAlloc["HostResource"];

                // A ManagementObject built from a path string binds when its property is first
                // read. The using block disposes it right after ElementName has been taken.
                using (ManagementObject virtualEthernetSwitchPortSetting = new ManagementObject(allocationArray[0]))
                {
                    SwitchName = (string)virtualEthernetSwitchPortSetting["ElementName"];
                }

                ManagementObjectCollection networkFeatureList = networkPortAlloc.GetRelated("Msvm_SyntheticEthernetPortSettingData");

                foreach (ManagementBaseObject networkSetting1 in networkFeatureList)
                {
                    ManagementObject networkSetting = (ManagementObject)networkSetting1;
                    
                    


                }

            }

        }

        /// <summary>
        /// Runs the same summary request as GetSummaryInformation on snapshot setting objects. Only
        /// CreationTime, Notes and NumberOfProcessors are read, and the other outputs always stay
        /// at their defaults. Nothing is caught, so any failure throws to the caller.
        /// </summary>
        public static void GetSnapshotProcessInfo(String[] snapNames, ManagementScope scope, out string strUpTime, out string strCreationTime, out string strHeartbeat, out string strMemoryUsage, out string strMemoryAvailable, out string strGuestOperatingSystem, out int AvailableMemoryBuffer, out ushort NumberOfProcessors, out ushort ProcessorLoad, out string Notes)
        {

            strUpTime = string.Empty;
            strCreationTime = string.Empty;
            strHeartbeat = string.Empty;
            strMemoryUsage = string.Empty;
            strMemoryAvailable = string.Empty;
            strGuestOperatingSystem = string.Empty;
            AvailableMemoryBuffer = 0;
            NumberOfProcessors = 0;
            ProcessorLoad = 0;
            Notes = string.Empty;

            // The service object is disposed at the end, and only on the path with no exception.
            ManagementObject vmms = WmiUtilities.GetVirtualMachineManagementService(scope);
            using (ManagementBaseObject input = vmms.GetMethodParameters("GetSummaryInformation"))

            {
                ManagementObject[] settingData = new ManagementObject[snapNames.Length];
                for (int loopCnt = 0; loopCnt < snapNames.Length; loopCnt++)
                {
                    // GetSnapShotSetting returns the snapshot object itself, which is passed as
                    // SettingData in place of a VM settings object.
                    settingData[loopCnt] = GetSnapShotSetting(snapNames[loopCnt], scope);
                }

                // A 15-element array. Compared with GetSummaryInformation it lacks code 101, and
                // every code other than 2, 3 and 4 falls through without reading anything.
                UInt32[] requestedInformation = new UInt32[15];
                requestedInformation[0] = 1;
                requestedInformation[2] = 2;
                requestedInformation[3] = 3;
                requestedInformation[4] = 4;
                requestedInformation[5] = 103;
                requestedInformation[6] = 112;
                requestedInformation[7] = 105;
                requestedInformation[8] = 100;
                requestedInformation[9] = 106;
                requestedInformation[10] = 113;
                requestedInformation[11] = 111;
                requestedInformation[12] = 110;
                requestedInformation[13] = 109;
                requestedInformation[14] = 104;
                input["SettingData"] = settingData;
                input["RequestedInformation"] = requestedInformation;

                using (ManagementBaseObject output = vmms.InvokeMethod("GetSummaryInformation", input, null))
                {
                    if ((UInt32)output["ReturnValue"] == 0)
                    {
                        // Parse through all of the settings in the summary information and pull out
                        // the values that match the status request.
                        //
                        foreach (ManagementBaseObject systemSummaryInformation in (ManagementBaseObject[])output["SummaryInformation"])
                        {
                            // Summaries without a Name are skipped here too. With several
                            // snapshots, the last named summary fills the outputs.
                            if ((systemSummaryInformation["Name"] != null) && (systemSummaryInformation["Name"].ToString().Length > 0))
                            {
                                foreach (UInt32 requested in requestedInformation)
                                {
                                    switch (requested)
                                    {
                                        case 1:
                                            break;

                                        case 2:
                                            // There is no null check and no per-code try. A null
                                            // CreationTime, Notes or NumberOfProcessors throws out
                                            // of the method.
                                            strCreationTime = systemSummaryInformation["CreationTime"].ToString();
                                            break;

                                        case 3:
                                            // A null Notes throws NullReferenceException here,
                                            // unlike the guarded read in GetSummaryInformation.
                                            Notes = systemSummaryInformation["Notes"].ToString();
                                            break;

                                        case 4:
                                            NumberOfProcessors = (ushort)systemSummaryInformation["NumberOfProcessors"];
                                            break;

                                        case 100:
                                            break;

                                        case 101:
                                            break;

                                        case 102:
                                            break;

                                        case 103:
                                            break;

                                        case 104:
                                            break;

                                        case 105:
                                            break;

                                        case 106:
                                            break;

                                        case 107:
                                            break;

                                        case 108:
                                            break;

                                        case 109:
                                            break;

                                        case 110:
                                            break;

                                        case 111:
                                            break;

                                        case 112:
                                            break;

                                        case 113:
                                            break;


                                    }
                                }
                            }
                        }
                    }
                    input.Dispose();
                    output.Dispose();
                }
            }
            vmms.Dispose();
        }

        /// <summary>
        /// Thin wrapper over WmiUtilities.GetSnapShot, so that snapshot lookups in this class use
        /// one entry point.
        /// </summary>
        public static ManagementObject GetSnapShotSetting(string SnapName, ManagementScope scope)
        {
            return WmiUtilities.GetSnapShot(SnapName, scope);

        }

        /// <summary>
        /// Reads the first processor settings object related to the snapshot. Limit and Reservation
        /// are truncated by integer division by 1000, and Weight is returned as stored.
        /// </summary>
        public static void GetSnapShotProcessorInformation(String snapShotName, ManagementScope scope, out UInt64 Limit, out UInt64 Reservation, out UInt32 Weight)
        {
            Limit = 0;
            Reservation = 0;
            Weight = 0;


            ManagementObject snapShotObject = WmiUtilities.GetSnapShot(snapShotName, scope);
            ManagementObjectCollection procSettingDataCollection = snapShotObject.GetRelated("Msvm_ProcessorSettingData");
            foreach (ManagementObject dataObject in procSettingDataCollection)
            {
                // For example, a raw Limit of 25000 gives 25, and 25999 also gives 25.
                Limit = (UInt64)dataObject["Limit"] / 1000;
                Reservation = (UInt64)dataObject["Reservation"] / 1000;

                Weight = (UInt32)dataObject["Weight"];
                break;

            }
            snapShotObject.Dispose();
        }

        /// <summary>
        /// Reports five integration components of a snapshot as "Enabled" or "Disabled" by reading
        /// each related component settings object. A component type with no related object leaves
        /// its output empty.
        /// </summary>
        public static void GetSnapShotIntegration(String snapName, ManagementScope scope, out String OSshutdown, out String TimeSynchronization, out String DataExchange, out String Heartbeat, out String Backup)
        {
            OSshutdown = string.Empty;
            TimeSynchronization = string.Empty;
            Backup = string.Empty;
            Heartbeat = string.Empty;
            DataExchange = string.Empty;


            ManagementObject snapShotObject = WmiUtilities.GetSnapShot(snapName, scope);
            // Each component type is fetched with its own GetRelated call on the snapshot object,
            // so the five results are independent.
            ManagementObjectCollection result1 = snapShotObject.GetRelated("Msvm_ShutdownComponentSettingData");
            foreach (ManagementObject snapIntegration in result1)
            {

                UInt16 enablestate = (UInt16)snapIntegration["EnabledState"];
                // Only EnabledState 2 counts as enabled. Every other value, including 3, gives
                // "Disabled". With several objects of one type, the last one decides.
                if (enablestate == 2)
                {
                    OSshutdown = "Enabled";
                }
                else
                {
                    OSshutdown = "Disabled";
                }
            }

            ManagementObjectCollection result2 = snapShotObject.GetRelated("Msvm_TimeSyncComponentSettingData");
            foreach (ManagementObject timeSync in result2)
            {

                UInt16 enablestate = (UInt16)timeSync["EnabledState"];
                if (enablestate == 2)
                {
                    TimeSynchronization = "Enabled";
                }
                else
                {
                    TimeSynchronization = "Disabled";
                }
            }

            ManagementObjectCollection result3 = snapShotObject.GetRelated("Msvm_KvpExchangeComponentSettingData ");
            foreach (ManagementObject kvpExchange in result3)
            {

                UInt16 enablestate = (UInt16)kvpExchange["EnabledState"];
                if (enablestate == 2)
                {
                    DataExchange = "Enabled";
                }
                else
                {
                    DataExchange = "Disabled";
                }

            }

            ManagementObjectCollection result4 = snapShotObject.GetRelated("Msvm_VssComponentSettingData");
            foreach (ManagementObject backupIntegration in result4)
            {

                UInt16 enablestate = (UInt16)backupIntegration["EnabledState"];
                if (enablestate == 2)
                {
                    Backup = "Enabled";
                }
                else
                {
                    Backup = "Disabled";
                }

            }

            ManagementObjectCollection result5 = snapShotObject.GetRelated("Msvm_HeartbeatComponentSettingData");
            foreach (ManagementObject heartbeat in result5)
            {

                UInt16 enablestate = (UInt16)heartbeat["EnabledState"];
                if (enablestate == 2)
                {
                    Heartbeat = "Enabled";
                }
                else
                {
                    Heartbeat = "Disabled";
                }

            }

            snapShotObject.Dispose();
        }

        /// <summary>
        /// Queries Msvm_VirtualSystemGlobalSettingData by SystemName and returns the first match.
        /// It throws ManagementException when there is none.
        /// </summary>
        public static ManagementObject GetSnapManagement(String GUID, ManagementScope scope)
        {
            // The GUID is escaped and wrapped in double quotes inside the WQL filter.
            string queryFormat = string.Format(CultureInfo.InvariantCulture, "SELECT * FROM Msvm_VirtualSystemGlobalSettingData WHERE SystemName=\"{0}\"", EscapeWqlString(GUID));
            SelectQuery query = new SelectQuery(queryFormat);
            using (ManagementObjectSearcher searcher = new ManagementObjectSearcher(scope, query))
            using (ManagementObjectCollection result = searcher.Get())
            {
                if (result.Count == 0)
                {
                    throw new ManagementException(
                        string.Format(CultureInfo.CurrentCulture, "No {0} could be found with name \"{1}\"",
                                      "Msvm_VirtualSystemGlobalSettingData", GUID));
                }
                return WmiUtilities.GetFirstObjectFromCollection(result);
            }

        }

        /// <summary>
        /// Translates the start and stop actions, delay and system type stored on the snapshot
        /// object itself, using the same folding of values 5 and above as GetManagementActions. The
        /// type texts here have no trailing period, unlike those in GetManagementActions.
        /// </summary>
        public static void GetSnapshotManagementActions(String SnapShotName, ManagementScope scope, out String strStartupAction, out TimeSpan strStartupDelay, out String strShutdownAction, out String SnapshotDataRoot, out String SmartPageFile, out String SystemType)
        {
            strStartupAction = string.Empty;
            strShutdownAction = string.Empty;
            SnapshotDataRoot = string.Empty;
            SmartPageFile = string.Empty;
            SystemType = string.Empty;
            strStartupDelay = System.TimeSpan.Parse("00000000000000:000000:000");

            try
            {
                ManagementObject snapShotObject = WmiUtilities.GetSnapShot(SnapShotName, scope);

                // The startup action has its own try with an empty catch. A missing or mistyped
                // value leaves strStartupAction empty, and the method continues with the shutdown
                // action.
                try
                {
                    UInt16 startAction = (UInt16)snapShotObject["AutomaticStartupAction"];
                    if (startAction >= 5)
                        startAction = 5;

                    switch (startAction)
                    {
                        case 2:
                            strStartupAction = "Nothing";
                            break;

                        case 3:
                            strStartupAction = "Restart if previously active";
                            break;

                        case 4:
                            strStartupAction = "Always start";
                            break;

                        case 5:
                            strStartupAction = "Reserved";
                            break;
                    }
                }
                catch (Exception)
                { }


                // This read is not guarded separately. A failure here skips every later output and
                // is logged by the outer catch.
                UInt16 shutdownAction = (UInt16)snapShotObject["AutomaticShutdownAction"];
                if (shutdownAction >= 5)
                    shutdownAction = 5;

                switch (shutdownAction)
                {
                    case 2:
                        strShutdownAction = "Turn off";
                        break;

                    case 3:
                        strShutdownAction = "Save state";
                        break;

                    case 4:
                        strShutdownAction = "Shutdown";
                        break;

                    case 5:
                        strShutdownAction = "Reserved";
                        break;
                }

                String strDelay = (String)snapShotObject["AutomaticStartupActionDelay"];
                strStartupDelay = System.Management.ManagementDateTimeConverter.ToTimeSpan(strDelay);

                string strSystemString = (string)snapShotObject["VirtualSystemType"];

                // Unknown type strings leave SystemType empty. The Replica type string is passed
                // through unchanged.
                switch (strSystemString)
                {
                    case "Microsoft:Hyper-V:System:Realized":
                        SystemType = "A realized virtual machine";
                        break;
                    case "Microsoft:Hyper-V:System:Planned":
                        SystemType = "A planned virtual machine";
                        break;
                    case "Microsoft:Hyper-V:Snapshot:Realized":
                        SystemType = "A snapshot of a realized virtual machine";
                        break;
                    case "Microsoft:Hyper-V:Snapshot:Recovery":
                        SystemType = "A snapshot of a recovery virtual machine";
                        break;
                    case "Microsoft:Hyper-V:Snapshot:Planned":
                        SystemType = "A snapshot of a planned virtual machine";
                        break;
                    case "Microsoft:Hyper-V:Snapshot:Missing":
                        SystemType = "A missing snapshot";
                        break;
                    case "Microsoft:Hyper-V:Snapshot:Replica:Standard":
                        SystemType = "A time-based replication point snapshot";
                        break;
                    case "Microsoft:Hyper-V:Snapshot:Replica:ApplicationConsistent":
                        SystemType = "A VSS replication point snapshot";
                        break;
                    case "Microsoft:Hyper-V:Snapshot:Replica:PlannedFailover":
                        SystemType = "A planned replication snapshot";
                        break;
                    case "Microsoft:Hyper-V:Replica":
                        SystemType = "Microsoft:Hyper-V:Replica";
                        break;
                }
                SnapshotDataRoot = (string)snapShotObject["SnapshotDataRoot"];
                SmartPageFile = (string)snapShotObject["SwapFileDataRoot"];
                string SuspendData = (string)snapShotObject["SuspendDataRoot"];
                string settingsChange = (string)snapShotObject["RecoveryFile"];
                string logfile = (string)snapShotObject["LogDataRoot"];
                string strConfigurationFile = (string)snapShotObject["ConfigurationFile"];
                string strConfigurationDataRoot = (string)snapShotObject["ConfigurationDataRoot"];
                string strAdditionalRecoveryInformation = (string)snapShotObject["AdditionalRecoveryInformation"];
                var strBOOTOrder = snapShotObject["BootOrder"];
                
                snapShotObject.Dispose();
            }
            catch (Exception excp)
            {
                mGlob.WriteToLog(0, excp.Message, "GetSnapshotManagementActions", "VMSummaryInformation");
            }
        }

        /// <summary>
        /// Follows the snapshot's SystemName to its Msvm_VirtualSystemGlobalSettingData through
        /// GetSnapManagement and translates the start and stop actions with the 0 to 2 codes used
        /// in GetManagementActionsForV. SmartPageFile and SystemType stay empty.
        /// </summary>
        public static void GetSnapshotManagementActionsForV(String SnapShotName, ManagementScope scope, out String strStartupAction, out TimeSpan strStartupDelay, out String strShutdownAction, out String SnapshotDataRoot, out String SmartPageFile, out String SystemType)
        {
            strStartupAction = string.Empty;
            strShutdownAction = string.Empty;
            SnapshotDataRoot = string.Empty;
            SmartPageFile = string.Empty;
            SystemType = string.Empty;
            strStartupDelay = System.TimeSpan.Parse("00000000000000:000000:000");
            string GUID = string.Empty;
            try
            {
                ManagementObject SnapshotObject = WmiUtilities.GetSnapShot(SnapShotName, scope);
                // SystemName is read from the snapshot object, and GetSnapManagement throws when
                // no global settings instance has that value. The catch below logs that case.
                GUID = (string)SnapshotObject["SystemName"];
                ManagementObject GuestObject = GetSnapManagement(GUID, scope);
                UInt16 startAction = (UInt16)GuestObject["AutomaticStartupAction"];
                // The codes 0, 1 and 2 map as in GetManagementActionsForV. Any other value leaves
                // the text empty.
                switch (startAction)
                {
                    case 0:
                        strStartupAction = "Nothing";
                        break;

                    case 1:
                        strStartupAction = "Restart if previously active";
                        break;

                    case 2:
                        strStartupAction = "Always start";
                        break;
                }

                UInt16 shutdownAction = (UInt16)GuestObject["AutomaticShutdownAction"];
                switch (shutdownAction)
                {
                    case 0:
                        strShutdownAction = "Turn off";
                        break;

                    case 1:
                        strShutdownAction = "Save state";
                        break;

                    case 2:
                        strShutdownAction = "Shutdown";
                        break;
                }
                String strDelay = (String)GuestObject["AutomaticStartupActionDelay"];
                strStartupDelay = System.Management.ManagementDateTimeConverter.ToTimeSpan(strDelay);
                SnapshotDataRoot = (string)GuestObject["SnapshotDataRoot"];

            }
            catch (Exception excp)
            {
                mGlob.WriteToLog(0, excp.Message, "GetSnapshotManagementActionsForV", "VMSummaryInformation");
            }
        }

        /// <summary>
        /// Reads port security settings from the VM's switch ports, as returned by
        /// NetworkingUtilities.GetSwitchPorts, and reports them as text. The last settings object
        /// enumerated wins, and nothing is caught.
        /// </summary>
        public static void GetAdapterFeatureSettings(String virtualMachineName, ManagementScope scope, out String MACSpoofing, out String DHCPGuard, out String RouterGuard, out String MirroringMode, out String NICTeaming)
        {
            MACSpoofing = string.Empty;
            DHCPGuard = string.Empty;
            RouterGuard = string.Empty;
            MirroringMode = string.Empty;
            NICTeaming = string.Empty;

            using (ManagementObject virtualMachine = WmiUtilities.GetVirtualMachine(virtualMachineName, scope))
            using (ManagementObjectCollection networkPorts = NetworkingUtilities.GetSwitchPorts(virtualMachine, scope))

                foreach (ManagementObject networkPort in networkPorts)
                {
                    // Each port's security settings are fetched in their own using block, which is
                    // disposed after that port has been processed.
                    using (ManagementObjectCollection vSwitchSecurityFeatures = networkPort.GetRelated("Msvm_EthernetSwitchPortSecuritySettingData"))
                        foreach (ManagementObject vSwitchSecurityFeature in vSwitchSecurityFeatures)
                        {
                            // Each flag is unboxed as Boolean and mapped to "Enabled" or
                            // "Disabled". A null property throws to the caller.
                            if ((Boolean)vSwitchSecurityFeature["AllowMacSpoofing"])
                            {
                                MACSpoofing = "Enabled";
                            }
                            else
                            {
                                MACSpoofing = "Disabled";
                            }

                            if ((Boolean)vSwitchSecurityFeature["EnableDhcpGuard"])
                            {
                                DHCPGuard = "Enabled";
                            }
                            else
                            {
                                DHCPGuard = "Disabled";
                            }

                            if ((Boolean)vSwitchSecurityFeature["EnableRouterGuard"])
                            {
                                RouterGuard = "Enabled";
                            }
                            else
                            {
                                RouterGuard = "Disabled";
                            }

                            if ((Boolean)vSwitchSecurityFeature["AllowTeaming"])
                            {
                                NICTeaming = "Enabled";

                            }
                            else
                            {
                                NICTeaming = "Disabled";
                            }
                            // The values 0, 1 and 2 give None, Destination and Source. Other
                            // values leave MirroringMode unchanged.
                            byte mirrorMode = (byte)vSwitchSecurityFeature["MonitorMode"];
                            switch (mirrorMode)
                            {
                                case 0:
                                    MirroringMode = "None";
                                    break;
                                case 1:
                                    MirroringMode = "Destination";
                                    break;
                                case 2:
                                    MirroringMode = "Source";
                                    break;
                            }
                        }
                }
        }

        /// <summary>
        /// Finds the switch port path matching the VM through GetVirtualSwitchForVM, then reads
        /// AllowMacSpoofing from the Msvm_SwitchPort with that path. The other four features are
        /// reported as "Not Applicable". When no port matches, all five stay empty.
        /// </summary>
        public static void GetAdapterFeatureSettingsForV(String virtualMachineName, ManagementScope scope, out String MACSpoofing, out String DHCPGuard, out String RouterGuard, out String MirroringMode, out String NICTeaming)
        {
            MACSpoofing = string.Empty;
            DHCPGuard = string.Empty;
            RouterGuard = string.Empty;
            MirroringMode = string.Empty;
            NICTeaming = string.Empty;

            string switchPath = string.Empty;
            
            // Must run before the scan below, because switchPath is the only key used to pick the
            // port. GetVirtualSwitchForVM logs its own failures and leaves switchPath empty.
            GetVirtualSwitchForVM(virtualMachineName, scope, out switchPath);
            
            // Every switch port in the scope is enumerated. The path comparison below is the only
            // filter.
            ManagementClass mclass = new ManagementClass("Msvm_SwitchPort");
            mclass.Scope = scope;
            mclass.GetInstances();

            foreach (ManagementObject switchPort in mclass.GetInstances())
            {
                string InstanceID = (string)switchPort["SystemName"];
                string test = (string)switchPort["ElementName"];
                // The comparison is an exact ordinal match of the full path text, the same form in
                // which GetVirtualSwitchForVM produced it.
                if (switchPath == switchPort.Path.ToString())
                {
                    if ((Boolean)switchPort["AllowMacSpoofing"])
                         {
                             MACSpoofing = "Enabled";
                             }
                    else
                    {
                              MACSpoofing = "Disabled";
                     }
                              // These four outputs are set only for the matched port. They are
                              // never read from the port.
                              DHCPGuard = "Not Applicable";
                              RouterGuard = "Not Applicable";
                              NICTeaming = "Not Applicable";
                              MirroringMode = "Not Applicable";
                              
                }
            }

        }

        /// <summary>
        /// Returns the path of the Msvm_SwitchPort whose path equals one of the Connection entries
        /// of the VM's synthetic port settings. It walks every Msvm_VirtualSwitch the same way as
        /// GetVirtualSwitchForV. The last match wins, and empty means none matched.
        /// </summary>
        public static void GetVirtualSwitchForVM(String vmName, ManagementScope scope, out String SwitchPath)
        {
            SwitchPath = string.Empty;
            string ElementName = string.Empty;

            try
            {
                ManagementClass mclass = new ManagementClass("Msvm_VirtualSwitch");
                mclass.Scope = scope;

                foreach (ManagementObject virtualSwitch in mclass.GetInstances())
                {
                    ElementName = (string)virtualSwitch["ElementName"];
                    // The VM is looked up again for every switch. Any failure stops the walk and
                    // is logged by the catch below.
                    ManagementObject vm = WmiUtilities.GetVirtualMachine(vmName, scope);
                    ManagementObjectCollection msvmSynthethicentherNetPort = vm.GetRelated("Msvm_SyntheticEthernetPort");
                    foreach (ManagementObject synthethicEntherPort in msvmSynthethicentherNetPort)
                    {
                        ManagementObjectCollection SynthethicEtherNetPortSettingData = synthethicEntherPort.GetRelated("Msvm_SyntheticEthernetPortSettingData");
                        foreach (ManagementObject synthethicEtherNetPortSettinting in SynthethicEtherNetPortSettingData)
                        {
                            string[] allocationArray = (string[])synthethicEtherNetPortSettinting["Connection"];
                            foreach (string targetitem in allocationArray)
                            {
                                ManagementObject vSwitch = NetworkingUtilities.FindVirtualSwitch(ElementName, scope);
                                ManagementObjectCollection vSwitchPorts = vSwitch.GetRelated("Msvm_SwitchPort");
                                using (vSwitchPorts)
                                {

                                    foreach (ManagementObject vSwitchPort in vSwitchPorts)
                                    {
                                        using (vSwitchPort)
                                        {
                                            // The SwitchPath returned is the same text that
                                            // matched, so GetAdapterFeatureSettingsForV can
                                            // compare it directly against Path.ToString.
                                            if (targetitem == vSwitchPort.Path.ToString())
                                            {
                                                SwitchPath = vSwitchPort.Path.ToString();
                                            }
                                        }

                                    }

                                }
                            }
                            vm.Dispose();
                        }
                    }

                }
            }
            catch (Exception excp)
            {
                // Only the message is logged. SwitchPath keeps whatever value it had when the
                // failure occurred.
                mGlob.WriteToLog(0, excp.Message, "GetVirtualSwitchForVM", "VMSummaryInformation");
            }

        }
    }
}
