/*
 * Holds one disk's details as strings, including caching, I/O type, source image, storage name and
 * sizes. Nothing here parses or validates a value.
 */
using System;

namespace Azure_Management_Suite_Collection
{
    public class VMDiskDetails
    {
        public string Name { get; set; }
        public string HostCaching { get; set; }
        public string IOType { get; set; }
        public string OperatingSystem { get; set; }
        public string SourceImageName { get; set; }
        /// <summary>
        /// Sizes are text, not numbers, so a caller must parse them before comparing or adding.
        /// </summary>
        public string ResizedSizeGB { get; set; }
        public string StorageName { get; set; }
        public string LogicalDiskSizeInGB { get; set; }
        public string LogicalUnitNumber { get; set; }
    }
}
