namespace Azure_Management_Suite_Collection
{
    /// <summary>
    /// The subscription and classic network resource whose rows are being collected.
    /// </summary>
    public class NetworkClassicDetails
    {
        public string subscriptionId { get; set; }
        public string subscriptionName { get; set; }
        public string VNName { get; set; }
        public string VNLocation { get; set; }
        public string NSGName { get; set; }
        public string NSGLocation { get; set; }
    }
}
