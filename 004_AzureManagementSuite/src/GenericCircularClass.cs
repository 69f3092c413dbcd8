/*
 * Plain string property bags with no behavior. NTFSSettings pairs an image with item text, and
 * StorageReportView flattens subscription, resource group, resource and deployment fields into one
 * row.
 */
using System;
using System.Drawing;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite
{
    public class NTFSSettings
    {
        public string Image { get; set; }
        public string itemText { get; set; }
    }
    /// <summary>
    /// Every field is a string, including CreatedDate and Duration, so no date or time parsing
    /// happens here.
    /// </summary>
    public class StorageReportView
    {
        public string SubscriptionName { get; set; }
        public string SubscriptionId { get; set; }

        public string ResourceGroupName { get; set; }
        public string ResourceGroupID { get; set; }
        public string ResourceGroupLocation { get; set; }

        public string Name { get; set; }
        public string Type { get; set; }
        public string Location { get; set; }

        public string DeploymentName { get; set; }
        public string CreatedDate { get; set; }
        public string Status { get; set; }
        public string Duration { get; set; }
    }

}
