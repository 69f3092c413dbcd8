/*
 * Prepares a cost analysis report for a chosen date range by passing settings to a
 * CostAnalysisReport and awaiting its PrepareReport. ReportName chooses the table names and the
 * field list. Only the name "Cost Analysis Report" is recognised. Both the output table and the
 * main report table are handed to the collector. Query selects from the output table with no
 * session filter.
 */
#region "Imports"
using Azure_Management_Suite_Common;
using Azure_Management_Suite_Collection;
using System;
using System.Threading.Tasks;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Xml.Serialization;
using System.Security;
using System.Web;
#endregion

namespace Azure_Management_Suite_Analyzer
{
    public class AnalyzerCommon
    {
        #region "Properties"

        /// <summary>
        /// Passed unchanged to the collector as objCostAnalysisInput, so it should be set before
        /// CollectReport runs.
        /// </summary>
        public CostAnalysisInput SelectedDateRange;
        public string ClientId { get; set; }
        public Uri redirectClientUri { get; set; }
        public string WebAppURL { get; set; }
        public string strBaseAddress { get; set; }
        public string strTenantName { get; set; }
        public string ClientSecret { get; set; }
        public string ReportName { get; set; }
        public string ReportCategory { get; set; }
        public string TabName { get; set; }
        public string DatabaseName { get; set; }

        #endregion

        #region "ReadOnly Property"
        private int _SessionIndex = 0;
        public int sessionIndex { get { return _SessionIndex; } }

        private DateTime _generatedon;
        public DateTime Generatedon { get { return _generatedon; } }

        #endregion

        #region "CollectReport"

        public async Task CollectReport()
        {
            // TableName and MainTableName are read here from the current ReportName; Fields is not
            // passed to this collector.
            Azure_Management_Suite_Collection.CostAnalysisReport objCostAnalysisCollection = new Azure_Management_Suite_Collection.CostAnalysisReport()
            {

                clientId = ClientId,
                clientSecret = ClientSecret,
                TableName = TableName,
                MainTableName = MainTableName,
                ReportName = ReportName,
                TabName = TabName,
                DatabaseName = DatabaseName,
                redirectClientUri = redirectClientUri,
                strTenantName = strTenantName,
                objCostAnalysisInput = SelectedDateRange
            };
            
            // Nothing is read back from the collector afterwards, so the results are reached only
            // through Query against TableName.
            await objCostAnalysisCollection.PrepareReport();
        }
        #endregion

        #region "query"

        /// <summary>
        /// Query logic for Cost Analysis Report
        /// </summary>
        public string TableName
        {
            get
            {
                string TableName = "";
                // Any other ReportName, including null, matches no case and yields an empty
                // string.
                switch (ReportName)
                {
                    case "Cost Analysis Report":
                        TableName = "[" + DataHandler.GetTableResName() + "tblCostAnalysisOutput]";
                        break;
                }
                return TableName;
            }
        }

        public string MainTableName
        {
            get
            {
                string TableName = "";
                // Follows the same rule as TableName, but a match gives the main report table
                // instead of the output table.
                switch (ReportName)
                {
                    case "Cost Analysis Report":
                        TableName = "[" + DataHandler.GetTableResName() + "tblCostAnalysisReport]";
                        break;
                }
                return TableName;
            }
        }
        public string Query
        {
            get
            {
                // With an unrecognised ReportName, both parts are empty and the text becomes
                // "SELECT DISTINCT  From ", so ReportName must be set first.
                return "SELECT DISTINCT " + Fields + " From " + TableName;
            }
        }

        public string Fields
        {
            get
            {
                string Fields = "";
                // An unmatched ReportName yields an empty column list, matching the empty table
                // name.
                switch (ReportName)
                {
                    case "Cost Analysis Report":
                        Fields = "[Resource Name],[Bill Usage],[Bill Date Range], [Resource Type], [Resource URI],[Resource Group Name],[Subscription Name], [Subscription Id]";
                        break;
                }
                return Fields;
            }
        }

        #endregion

    }
}
