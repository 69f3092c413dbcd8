namespace Azure_Management_Suite_Collection
{
    /// <summary>
    /// The subscription, resource group and SQL server whose rows are being collected.
    /// </summary>
    public class SQLDetails
    {
        public string subscriptionId { get; set; }
        public string subscriptionName { get; set; }
        public string ResourceId { get; set; }
        public string ResourceGroupName { get; set; }
        public string SQLServerName { get; set; }
        public string SQLServerLocation { get; set; }
    }
}
