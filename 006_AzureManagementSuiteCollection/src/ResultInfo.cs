using System;

namespace Azure_Management_Suite_Collection
{
    /// <summary>
    /// One log on or log off event of an account, read from a VM's event log table.
    /// </summary>
    public class ResultInfo
    {
        public string PartitionKey { get; set; }
        public string RowKey { get; set; }
        public DateTimeOffset timeStamp { get; set; }
        public string Accountname { get; set; }
        public string dtTime { get; set; }
    }
}
