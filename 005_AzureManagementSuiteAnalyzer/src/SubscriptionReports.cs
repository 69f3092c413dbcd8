/*
 * Builds the subscription report. CollectReport passes credentials, redirect URI, tenant and a
 * fixed table and column list to a SubscriptionsReport, awaits Collect, and keeps the generation
 * time and session index it reports. Query then selects the distinct rows for that session. Unlike
 * the other analyzers, table and columns do not depend on ReportName. Query should be read after
 * CollectReport, since the session index is 0 before then.
 */
using Azure_Management_Suite_Collection;
using System;
using System.Threading.Tasks;
using Azure_Management_Suite_Common;

namespace Azure_Management_Suite_Analyzer
{
    public class SubscriptionReports
    {
        public string ClientId { get; set; }
        public Uri redirectClientUri { get; set; }
        public string WebAppURL { get; set; }
        public string strBaseAddress { get; set; }
        public string strTenantName { get; set; }
        public string ClientSecret { get; set; }
        public string ReportName { get; set; }
        public string TabName { get; set; }
        public string DatabaseName { get; set; }
        private int mSessionIndex;
        public int sessionIndex
        {
            get
            {
                return mSessionIndex;
            }
        }

        private DateTime GeneratedTime;
        public DateTime Generatedon
        {
            get
            {
                return GeneratedTime;
            }
        }
        /// <summary>
        /// The session index and time are copied only after the await returns, so a failing Collect
        /// leaves the earlier values in place.
        /// </summary>
        public async Task CollectReport()
        {
            SubscriptionsReport subReport = new SubscriptionsReport();

            subReport.clientId = ClientId;

            subReport.clientSecret = ClientSecret;

            subReport.redirectClientUri = redirectClientUri;

            subReport.TableName = TableName;

            subReport.ReportName = ReportName;

            subReport.Fields = Fields;

            subReport.TabName = TabName;

            subReport.DatabaseName = DatabaseName;

            subReport.strTenantName = strTenantName;

            await subReport.Collect();

            GeneratedTime = subReport.Generatedon;

            mSessionIndex = subReport.SessionIndex;
        }

        /// <summary>
        /// Example: with session index 4, this gives SELECT DISTINCT [Subscription ID] ,...,[Hosted
        /// Services Count (Min/Max)] From [...tblAzureSubscriptions] Where [Session Index] =4.
        /// </summary>
        public string Query
        {
            get
            {
                return string.Concat(new string[]
                {
                    "SELECT DISTINCT ",
                    Fields,
                    " From ",
                    TableName,
                    SessionFilter
                });
            }
        }

        string SessionFilter
        {
            get
            {
                return " Where [Session Index] =" + sessionIndex;
            }
        }
        public string Fields
        {
            get
            {
                // The same ten columns are returned whatever ReportName is set to.
                return "[Subscription ID] ,[Subscription Name],[Subscription Status],[Tenant ID],[Created Time],[Account Admin Email ID],[Service Admin Email ID],[Core Count(Min/Max)],[Storage Accounts Count (Min/Max)],[Hosted Services Count (Min/Max)]";
            }
        }
        public string TableName
        {
            get
            {
                // The bracketed table name is the GetTableResName result followed by
                // tblAzureSubscriptions. It is rebuilt on each read.
                return @"[" + DataHandler.GetTableResName() + "tblAzureSubscriptions]";
            }


        }

    }
}
