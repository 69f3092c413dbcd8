using System;
using System.Globalization;
using System.Management;
using System.Xml;

namespace HyperV.Storage
{
    public static class StorageUtilities
    {
        public static ManagementObject GetImageManagementService(ManagementScope scope)
        {
            return HyperVCommonUtilities.WmiUtilities.GetFirstInstance("Msvm_ImageManagementService", scope);
        }

        /// <summary>
        /// The VALUE text of each PROPERTY of an embedded instance in CIM-XML; null for a property
        /// without a value.
        /// </summary>
        internal static string GetCimXmlProperty(XmlDocument instance, string name)
        {
            XmlNode value = instance.SelectSingleNode(string.Format(CultureInfo.InvariantCulture, "/INSTANCE/PROPERTY[@NAME = '{0}']/VALUE", name));
            return value == null ? null : value.InnerText;
        }

        internal static XmlDocument LoadCimXml(string embeddedInstance)
        {
            XmlDocument document = new XmlDocument();
            document.XmlResolver = null;
            document.LoadXml(embeddedInstance);
            return document;
        }
    }

    /// <summary>Msvm_VirtualHardDiskSettingData.Type values.</summary>
    public enum VirtualHardDiskType
    {
        Unknown = 0,
        FixedSize = 2,
        DynamicallyExpanding = 3,
        Differencing = 4
    }

    /// <summary>Msvm_VirtualHardDiskSettingData.Format values.</summary>
    public enum VirtualHardDiskFormat
    {
        Unknown = 0,
        Vhd = 2,
        Vhdx = 3
    }

    /// <summary>
    /// A virtual hard disk's settings as GetVirtualHardDiskSettingData returns them (an embedded
    /// Msvm_VirtualHardDiskSettingData).
    /// </summary>
    public class VirtualHardDiskSettingData
    {
        public string Path { get; private set; }
        public string ParentPath { get; private set; }
        public VirtualHardDiskType DiskType { get; private set; }
        public VirtualHardDiskFormat DiskFormat { get; private set; }
        public long MaxInternalSize { get; private set; }

        /// <summary>The file name: the last backslash-separated part of Path.</summary>
        public string HardDiskName
        {
            get
            {
                string[] parts = Path.Split('\\');
                return parts[parts.Length - 1];
            }
        }

        public static VirtualHardDiskSettingData Parse(string embeddedInstance)
        {
            XmlDocument document = StorageUtilities.LoadCimXml(embeddedInstance);
            VirtualHardDiskSettingData settings = new VirtualHardDiskSettingData();
            settings.Path = StorageUtilities.GetCimXmlProperty(document, "Path");
            settings.ParentPath = StorageUtilities.GetCimXmlProperty(document, "ParentPath");
            settings.DiskType = (VirtualHardDiskType)int.Parse(StorageUtilities.GetCimXmlProperty(document, "Type"), NumberStyles.None, CultureInfo.InvariantCulture);
            settings.DiskFormat = (VirtualHardDiskFormat)int.Parse(StorageUtilities.GetCimXmlProperty(document, "Format"), NumberStyles.None, CultureInfo.InvariantCulture);
            settings.MaxInternalSize = long.Parse(StorageUtilities.GetCimXmlProperty(document, "MaxInternalSize"), NumberStyles.None, CultureInfo.InvariantCulture);
            return settings;
        }
    }

    /// <summary>
    /// A virtual hard disk's state as GetVirtualHardDiskState returns it (an embedded
    /// Msvm_VirtualHardDiskState).
    /// </summary>
    public class VirtualHardDiskState
    {
        public ulong FileSize { get; private set; }

        public static VirtualHardDiskState Parse(string embeddedInstance)
        {
            XmlDocument document = StorageUtilities.LoadCimXml(embeddedInstance);
            VirtualHardDiskState state = new VirtualHardDiskState();
            state.FileSize = ulong.Parse(StorageUtilities.GetCimXmlProperty(document, "FileSize"), NumberStyles.None, CultureInfo.InvariantCulture);
            return state;
        }
    }
}
