/*
 * Plain data shapes for a usage-aggregate JSON payload. UsagePayload holds a list of
 * UsageAggregate records, and each record carries a Properties object with meter, time-range and
 * quantity data plus an InfoFields block. Property names mirror the JSON keys so that
 * Newtonsoft.Json can map them by name.
 */
using System.Collections.Generic;

namespace Azure_Management_Suite_Collection
{
    public class UsagePayload
    {
        public List<UsageAggregate> value { get; set; }
    }

    public class UsageAggregate
    {
        public string id { get; set; }
        public string name { get; set; }
        public string type { get; set; }
        public Properties properties { get; set; }
    }
    public class Properties
    {
        public string subscriptionId { get; set; }
        public string usageStartTime { get; set; }
        public string usageEndTime { get; set; }
        public string meterName { get; set; }
        public string meterCategory { get; set; }
        public string unit { get; set; }
        /// <summary>
        /// Kept as raw text, so reading a UsagePayload never fills an InstanceDataType; this string
        /// has to be parsed on its own to reach that shape.
        /// </summary>
        public string instanceData { get; set; }
        public string meterId { get; set; }
        public InfoFields infoFields { get; set; }
        /// <summary>
        /// Held as a double, so fractional usage amounts keep their decimals.
        /// </summary>
        public double quantity { get; set; }
    }
    public class InstanceDataType
    {
        /// <summary>
        /// The JSON key contains a dot, which a C# property name cannot, so the attribute supplies
        /// the key explicitly.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("Microsoft.Resources")]
        public MicrosoftResourcesDataType MicrosoftResources { get; set; }
    }
    public class MicrosoftResourcesDataType
    {
        public string resourceUri { get; set; }
        /// <summary>
        /// Tags and additional info are open-ended key/value maps, so any keys in the JSON object
        /// are kept.
        /// </summary>
        public IDictionary<string, string> tags { get; set; }
        public IDictionary<string, string> additionalInfo { get; set; }
        public string location { get; set; }
        public string partNumber { get; set; }
        public string orderNumber { get; set; }
    }
    public class InfoFields
    {
        public string meteredRegion { get; set; }
        public string meteredService { get; set; }
        public string project { get; set; }
        public string meteredServiceType { get; set; }
        public string serviceInfo1 { get; set; }
    }
}
