// Methods of the stand-in hosts' classes that the callers invoke, worked out on the data of the
// host: Hyper-V summary information and virtual hard disk details, the registry (StdRegProv) and
// the owner of a process.
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace System.Management
{
    internal sealed class WmiMethodCall
    {
        public WmiNamespace Namespace;
        public WmiInstance Target;      // null for a static method called on the class
        public ManagementBaseObject In;
        public ManagementBaseObject Out;
    }

    internal sealed class WmiMethod
    {
        public string Class;
        public string Name;
        public CimProperty[] In;
        public CimProperty[] Out;
        public Func<WmiMethodCall, uint> Run;
    }

    internal static class WmiMethods
    {
        const uint FileNotFound = 32779;    // Hyper-V method result for a missing file

        static readonly List<WmiMethod> all = new List<WmiMethod>
        {
            Method("Msvm_VirtualSystemManagementService", "GetSummaryInformation", GetSummaryInformation,
                   new[] { P("SettingData", "object[]"), P("RequestedInformation", "uint32[]") }, new[] { P("SummaryInformation", "object[]") }),
            Method("Msvm_ImageManagementService", "GetVirtualHardDiskSettingData", c => Embedded(c, "Msvm_VirtualHardDiskSettingData", "SettingData"),
                   new[] { P("Path", "string") }, new[] { P("SettingData", "string"), P("Job", "ref") }),
            Method("Msvm_ImageManagementService", "GetVirtualHardDiskState", c => Embedded(c, "Msvm_VirtualHardDiskState", "State"),
                   new[] { P("Path", "string") }, new[] { P("State", "string"), P("Job", "ref") }),
            Method("Msvm_ImageManagementService", "GetVirtualHardDiskInfo", c => Embedded(c, "Msvm_VirtualHardDiskInfo", "Info"),
                   new[] { P("Path", "string") }, new[] { P("Info", "string"), P("Job", "ref") }),
            Method("StdRegProv", "EnumKey", EnumKey,
                   new[] { P("hDefKey", "uint32"), P("sSubKeyName", "string") }, new[] { P("sNames", "string[]") }),
            Method("StdRegProv", "GetStringValue", GetStringValue,
                   new[] { P("hDefKey", "uint32"), P("sSubKeyName", "string"), P("sValueName", "string") }, new[] { P("sValue", "string") }),
            Method("Win32_Process", "GetOwner", GetOwner,
                   new CimProperty[0], new[] { P("Domain", "string"), P("User", "string") })
        };

        static CimProperty P(string name, string type)
        {
            bool arr = type.EndsWith("[]");
            return new CimProperty { Name = name, Type = arr ? type.Substring(0, type.Length - 2) : type, IsArray = arr };
        }

        static WmiMethod Method(string cls, string name, Func<WmiMethodCall, uint> run, CimProperty[] inParams, CimProperty[] outParams)
        {
            return new WmiMethod { Class = cls, Name = name, Run = run, In = inParams, Out = new[] { P("ReturnValue", "uint32") }.Concat(outParams).ToArray() };
        }

        // Method names are matched without regard to case, as WMI does.
        internal static WmiMethod Find(CimClass c, string name)
        {
            WmiMethod m = all.FirstOrDefault(x => c.IsA(x.Class) && string.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase));
            if (m == null) throw new ManagementException(ManagementStatus.NotFound, "Not found ");
            return m;
        }

        // ---- Msvm_VirtualSystemManagementService.GetSummaryInformation ----

        // RequestedInformation codes answered from the running machine's summary record.
        static readonly Dictionary<uint, string> liveValues = new Dictionary<uint, string>
        {
            { 101, "ProcessorLoad" }, { 103, "MemoryUsage" }, { 104, "Heartbeat" }, { 105, "Uptime" },
            { 106, "GuestOperatingSystem" }, { 112, "MemoryAvailable" }, { 113, "AvailableMemoryBuffer" }
        };

        // One Msvm_SummaryInformation per setting data given (a machine's settings or a snapshot),
        // holding Name and the requested values only.
        static uint GetSummaryInformation(WmiMethodCall call)
        {
            var settings = call.In["SettingData"] as Array ?? new object[0];
            var requested = call.In["RequestedInformation"] as uint[] ?? new uint[0];
            CimClass summaryClass = WmiStore.Class("Msvm_SummaryInformation");
            var result = new List<ManagementBaseObject>();
            foreach (object o in settings)
            {
                WmiInstance vssd = o is ManagementBaseObject ? ((ManagementBaseObject)o).Instance : null;
                if (vssd == null) continue;
                // The machine whose current settings these are; a snapshot's settings define no machine.
                WmiInstance vm = WmiStore.Associators(vssd, "Msvm_SettingsDefineState", "Msvm_ComputerSystem", null, null).FirstOrDefault();
                WmiInstance live = vm == null ? null : call.Namespace.Instances.FirstOrDefault(i => i.Class.IsA("Msvm_SummaryInformation") &&
                                                                                                  Equals(Value(i, "Name"), Value(vm, "Name")));
                var s = new ManagementBaseObject(summaryClass.Name, summaryClass.Properties);
                s["Name"] = vm != null ? Value(vm, "Name") : Value(vssd, "InstanceID");
                foreach (uint code in requested)
                {
                    switch (code)
                    {
                        case 1: s["ElementName"] = Value(vssd, "ElementName"); break;
                        case 2: s["CreationTime"] = Value(vssd, "CreationTime"); break;
                        case 3:
                            var notes = Value(vssd, "Notes") as string[];
                            s["Notes"] = notes == null ? null : string.Join(Environment.NewLine, notes);
                            break;
                        case 4:
                            WmiInstance proc = WmiStore.Associators(vssd, null, "Msvm_ProcessorSettingData", null, null).FirstOrDefault();
                            if (proc != null) s["NumberOfProcessors"] = Convert.ToUInt16(Value(proc, "VirtualQuantity"), CultureInfo.InvariantCulture);
                            break;
                        case 100: if (vm != null) s["EnabledState"] = Value(vm, "EnabledState"); break;
                        case 107:
                            if (vm != null)
                                s["Snapshots"] = WmiStore.Associators(vm, "Msvm_SnapshotOfVirtualSystem", "Msvm_VirtualSystemSettingData", null, null)
                                    .Select(i => (ManagementBaseObject)ManagementObject.Of(i, null, null)).ToArray();
                            break;
                        case 109: if (vm != null) s["HealthState"] = Value(vm, "HealthState"); break;
                        case 110: if (vm != null) s["OperationalStatus"] = Value(vm, "OperationalStatus"); break;
                        case 111: if (vm != null) s["StatusDescriptions"] = Value(vm, "StatusDescriptions"); break;
                        default:
                            string name;
                            if (live != null && liveValues.TryGetValue(code, out name)) s[name] = Value(live, name);
                            break;
                    }
                }
                result.Add(s);
            }
            call.Out["SummaryInformation"] = result.ToArray();
            return 0;
        }

        static object Value(WmiInstance i, string name)
        {
            CimProperty p = i.Class.Find(name);
            return p == null ? null : i.Get(p);
        }

        // ---- Msvm_ImageManagementService: a virtual hard disk's data as an embedded instance ----

        static uint Embedded(WmiMethodCall call, string className, string outName)
        {
            string path = (string)call.In["Path"];
            // The disk file a state belongs to is the data's _path (the class has no Path).
            WmiInstance disk = call.Namespace.Instances.FirstOrDefault(i => i.Class.IsA(className) &&
                string.Equals((string)Value(i, "Path") ?? (i.Private.ContainsKey("path") ? i.Private["path"] : null), path, StringComparison.OrdinalIgnoreCase));
            if (disk == null) return FileNotFound;
            call.Out[outName] = WmiStore.ToCimXml(disk.Class.Name, disk.Class.Properties.Select(p => new PropertyData(p.Name, p.Type, p.IsArray, disk.Get(p))));
            return 0;
        }

        // ---- StdRegProv: the host's registry; results are Win32 error codes ----

        const uint ErrorFileNotFound = 2;

        static readonly Dictionary<uint, string> hives = new Dictionary<uint, string>
        {
            { 0x80000000, "HKEY_CLASSES_ROOT" }, { 0x80000001, "HKEY_CURRENT_USER" }, { 0x80000002, "HKEY_LOCAL_MACHINE" },
            { 0x80000003, "HKEY_USERS" }, { 0x80000005, "HKEY_CURRENT_CONFIG" }
        };

        static string KeyPath(WmiMethodCall call)
        {
            object hive = call.In["hDefKey"];
            // HKEY_LOCAL_MACHINE when not given; a VB Integer constant such as &H80000002 arrives negative.
            uint h = hive == null ? 0x80000002 : unchecked((uint)Convert.ToInt64(hive, CultureInfo.InvariantCulture));
            return (hives[h] + @"\" + ((string)call.In["sSubKeyName"] ?? "")).TrimEnd('\\');
        }

        static uint EnumKey(WmiMethodCall call)
        {
            string key = KeyPath(call);
            var registry = call.Namespace.Host.Registry;
            var below = registry.Keys.Where(k => k.StartsWith(key + @"\", StringComparison.OrdinalIgnoreCase)).ToList();
            if (below.Count == 0 && !registry.ContainsKey(key)) return ErrorFileNotFound;
            call.Out["sNames"] = below.Select(k => k.Substring(key.Length + 1).Split('\\')[0]).Distinct(StringComparer.OrdinalIgnoreCase).ToArray();
            return 0;
        }

        static uint GetStringValue(WmiMethodCall call)
        {
            Dictionary<string, string> values;
            string value;
            if (!call.Namespace.Host.Registry.TryGetValue(KeyPath(call), out values) || !values.TryGetValue((string)call.In["sValueName"] ?? "", out value))
                return ErrorFileNotFound;
            call.Out["sValue"] = value;
            return 0;
        }

        // ---- Win32_Process.GetOwner: "DOMAIN\user" the data gives the process (_owner) ----

        static uint GetOwner(WmiMethodCall call)
        {
            string owner;
            if (!call.Target.Private.TryGetValue("owner", out owner)) return 2;    // access denied
            int slash = owner.IndexOf('\\');
            call.Out["Domain"] = slash < 0 ? null : owner.Substring(0, slash);
            call.Out["User"] = owner.Substring(slash + 1);
            return 0;
        }
    }
}
