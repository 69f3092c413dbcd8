/*
 * Runs an activity-log collection for one subscription and remembers which session it wrote, so
 * the query reads just that run. CollectReport passes credentials, tenant, database, report, tab,
 * table and field names to an ActivityLogCollection and awaits it. It then copies back the
 * collector's generation time and session index. Query reads Fields from the activity-log table,
 * filtered on that session index, so it should be read after CollectReport finishes.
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
    public class ActivityLogsAnalyzer
    {
        #region "Properties"

        public string ClientId { get; set; }
        public Uri redirectClientUri { get; set; }
        public string WebAppURL { get; set; }
        public string strBaseAddress { get; set; }
        public string strTenantName { get; set; }
        public string ClientSecret { get; set; }
        public string ReportName { get; set; }
        public string TabName { get; set; }
        public string DatabaseName { get; set; }
        public Tuple<string, string, string, DateTime, DateTime> Subscription { get; set; }

        #endregion

        #region "ReadOnly Properties"
        /// <summary>
        /// Stays 0 until CollectReport finishes, so a Query read earlier filters on session 0.
        /// </summary>
        private int _SessionIndex = 0;
        public int sessionIndex { get { return _SessionIndex; } }

        private DateTime _generatedon;
        public DateTime Generatedon { get { return _generatedon; } }

        #endregion

        #region "CollectReport"

        public async Task CollectReport()
        {
            // TableName and Fields are evaluated here, so the collector receives the same names
            // that Query uses later.
            Azure_Management_Suite_Collection.ActivityLogCollection objActivityCollection = new Azure_Management_Suite_Collection.ActivityLogCollection()
            {

                clientId = ClientId,
                clientSecret = ClientSecret,
                TableName = TableName,
                ReportName = ReportName,
                Fields = Fields,
                redirectClientUri = redirectClientUri,
                SubscriptionID = Subscription,
                TabName = TabName,
                DatabaseName = DatabaseName,
                strTenantName = strTenantName
            };
            await objActivityCollection.Collect();

            // Both values are copied only after Collect completes; if Collect throws, they keep
            // their earlier values.
            _generatedon = objActivityCollection.Generatedon;
            _SessionIndex = objActivityCollection.SessionIndex;
        }
        #endregion

        #region "query"

        /// <summary>
        /// Query logic for Activity Log Analyzer
        /// </summary>
        public string Query
        {
            get
            {
                return "SELECT DISTINCT " + Fields + " From " + TableName + SessionFilter;
            }
        }

        private string SessionFilter
        {
            get
            {
                // There is no space after "=", and the integer is concatenated directly; session
                // 12 gives " Where [Session Index] =12".
                return " Where [Session Index] =" + sessionIndex;
            }
        }

        public string Fields
        {
            get
            {
                return "[Subscription Name],[Subscription Id],[Resource Group Name],[Operation Name],[Status],[User Id],[Event Name],[Event Level],[Event TimeStamp],[Resources Name],[Resources Provider Name]";
            }
        }


        public string TableName
        {
            get
            {
                return "[" + DataHandler.GetTableResName() + "tblAzureActivityLogs]";
            }
        }

        #endregion
    }
}
