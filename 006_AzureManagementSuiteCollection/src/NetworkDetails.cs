namespace Azure_Management_Suite_Collection
{
    /// <summary>
    /// The subscription, resource group and resource whose network rows are being collected.
    /// </summary>
    public class NetworkDetails
    {
        public string subscriptionId { get; set; }
        public string subscriptionName { get; set; }
        public string ResourceGroupName { get; set; }
        public string ResourceGroupLocation { get; set; }
        public string ResourceGroupId { get; set; }
        public string VNName { get; set; }
        public string VNLocation { get; set; }
        public string VIName { get; set; }
        public string VILocation { get; set; }
        public string NSGName { get; set; }
        public string NSGLocation { get; set; }
    }
}
