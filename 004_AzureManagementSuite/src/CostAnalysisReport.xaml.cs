using System.Windows.Controls;
using Azure_Management_Suite_Common;

namespace Azure_Management_Suite
{
    /// <summary>
    /// Tab of the Cost Analysis report: the report view of the "CostAnalysisReport" category for
    /// the date range chosen in the cost analysis window.
    /// </summary>
    public partial class CostAnalysisReport : UserControl
    {
        private readonly CostAnalysisInput selectedDateRange;
        private readonly string reportCategory;
        private readonly string reportName;

        public CostAnalysisReport(CostAnalysisInput SelectedCostDateRange, string strReportCategory, string strReportName)
        {
            InitializeComponent();
            selectedDateRange = SelectedCostDateRange;
            reportCategory = strReportCategory;
            reportName = strReportName;
        }

        /// <summary>
        /// Places the report view in the tab; it collects the usage of the date range when it is
        /// loaded, and offers filter, columns, sort, export and e-mail as the other reports.
        /// </summary>
        public void RunReport()
        {
            ReportsWindow reportsWindow = new ReportsWindow(reportCategory, reportName);
            reportsWindow.SelectedDateRange = selectedDateRange;
            reportHost.Content = reportsWindow;
        }
    }
}
