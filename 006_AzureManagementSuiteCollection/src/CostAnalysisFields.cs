namespace Azure_Management_Suite_Collection
{
    //This class stores all the attributes which will be fetched based on the usage details attached to the corresponding subscriptions
    #region Class CostAnalysisFields
    /// <summary>
    /// Description: This class contains properties for consumption fields
    /// </summary>
    public class CostAnalysisFields
    {
        public string strSubscriptionName { get; set; }
        public string strSubscriptionId { get; set; }
        public string strResourceGroup { get; set; }
        public string strResourceName { get; set; }
        public string strResourceType { get; set; }
        public string strResourceURI { get; set; }
        public string MeterName { get; set; }
        public string strMeterId { get; set; }
        /// <summary>
        /// Quantity and rate are doubles, so totals computed from them can carry small rounding
        /// errors.
        /// </summary>
        public double UsageQuantiy { get; set; }
        public double MeterRates { get; set; }
        public double UsageValue { get; set; }
        /// <summary>
        /// The usage date is held as a string, so comparing or sorting dates needs parsing first.
        /// </summary>
        public string dtTime { get; set; }
        public string Units { get; set; }
    }
    #endregion
}
