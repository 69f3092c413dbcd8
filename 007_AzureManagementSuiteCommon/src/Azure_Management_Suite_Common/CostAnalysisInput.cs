/*
 * Plain data holder for cost-analysis options: a range label, start and end dates, and a grouping
 * choice.
 */
using System;

namespace Azure_Management_Suite_Common
{
    public class CostAnalysisInput
    {
        public string DateRange { get; set; }

        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
        public string SummarizeBy { get; set; }
    }
}
