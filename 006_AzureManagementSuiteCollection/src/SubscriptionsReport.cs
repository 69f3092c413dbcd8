/*
 * Runs one subscription-report collection pass. Collect works out the next session index from the
 * table's current maximum and opens a connection to whichever backend Common selects, SQLite or
 * SQL. It then gets an access token, builds one comma-separated value list per subscription and
 * inserts each list as a row tagged with the session index and the run time. Before Collect runs,
 * the caller must set DatabaseName, TableName, Fields, clientId, redirectClientUri and
 * strTenantName. GetSubscriptionDetails is a separate static path that returns only the name, id
 * and creation date of each subscription. Failures in either path are logged and not rethrown.
 */
using System;
using System.Collections.Generic;
using Pelvera.Enterprise.Services.Logging;
using Azure_Management_Suite_Common;
using Microsoft.WindowsAzure.Subscriptions;
using System.Threading;
using Microsoft.WindowsAzure.Subscriptions.Models;
using System.Threading.Tasks;
using System.Windows;
using System.Runtime;
using Microsoft.IdentityModel.Clients.ActiveDirectory;
using Microsoft.Azure;
using Hyak.Common;
using System.Text;
using System.Data.SQLite;
using System.Data.SqlClient;

namespace Azure_Management_Suite_Collection
{
    public class SubscriptionsReport : CommonClass
    {

        #region Variable

        /// <summary>
        /// Used as the source name in every log call in this class.
        /// </summary>
        public const string MODULE_NAME = "Subscription Reports - Collection";       
        public string clientId;
        public string clientSecret;
        public Uri redirectClientUri;
        public string WebAppURL;
        public string strBaseAddress;
        public string strTenantName;
        public string ReportName { get; set; }
        public string TabName { get; set; }
        /// <summary>
        /// Column list for the insert. It must name the ten values built in
        /// GetSubscriptionReportDetails in that same order, because Session Index and Status
        /// Recorded as on are appended after it.
        /// </summary>
        public string Fields;
        public string TableName;
        public string DatabaseName;
        /// <summary>
        /// Set once per run, so every row from one pass carries the same timestamp.
        /// </summary>
        public DateTime Generatedon;
        /// <summary>
        /// One past the largest stored index. For example, if the table's maximum is 4, every row
        /// of this run is written with 5.
        /// </summary>
        public int SessionIndex = 0;
        #endregion

        #region Constructor

        public SubscriptionsReport()
        {

        }

        #endregion

        #region Collection Methods

        //when collection is started this method will triggered
        public async Task Collect()
        {
            await GetSubscriptionID();
        }
        //This method will collect the subscription details and store them in the database
        private async Task GetSubscriptionID()
        {
            bool isConnectionOpen = false;
            SQLiteConnection SqliteConnection = null;
            SqlConnection SqlConnection = null;
            string GetAuthToken = "";

            string module = "GetSubscriptionId";
            try
            {                
                var List = new List<string>();
                Generatedon = DateTime.Now;
                // The query is built by concatenation, so TableName must hold a valid table name
                // before Collect is called.
                SessionIndex = GetMaxSessionIndex(DatabaseName, "SELECT MAX([Session Index]) FROM " + TableName);
                SessionIndex++;
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    isConnectionOpen = Common.OpenSQLiteConnection(DatabaseName, module, out SqliteConnection);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    isConnectionOpen = Common.OpenSQLConnection(DatabaseName, out SqlConnection, module);
                }


                // If no backend matches or the open fails, the method does nothing and returns
                // without any error.
                if (isConnectionOpen)
                {
                    GetAuthToken = await GetAccessToken(clientId, redirectClientUri, strTenantName, false);
                    // An empty token skips collection entirely, so no rows are written.
                    if (!string.IsNullOrEmpty(GetAuthToken))
                    {
                        List = await GetSubscriptionReportDetails(GetAuthToken);
                        string strColumns;
                        string strSQL;
                        foreach (var item in List)
                        {                           
                            // For session 5 this yields ",5," followed by the run time, formatted
                            // yyyy-MM-dd HH:mm:ss and passed through ReplaceQuoteSqlite. The
                            // leading comma joins it to the row's last value.
                            strColumns = "," + SessionIndex + "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));
                            strSQL = "Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values ({0})";
                            // The row values go in as the format argument. TableName and Fields
                            // are part of the format string itself, so they must not contain
                            // braces.
                            strSQL = string.Format(strSQL, item + strColumns);
                            if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                            {
                                Common.ExecuteSQLiteQuery(strSQL, SqliteConnection, "GetSubscriptionReports");
                            }
                            else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                            {
                                Common.ExecuteSQLQuery(strSQL, SqlConnection, "GetSubscriptionReports");
                            }
                        }


                    }
                }
            }
            catch (Exception ex)
            {
                // Only the message is logged, and Collect completes normally. Rows inserted before
                // the failure stay in the table.
                LogService.WriteToLog(MODULE_NAME, "GetSubscriptionID", ex.Message);
            }
            finally
            {
                // This mirrors the open branch, so the connection for the active backend is closed
                // after both success and failure.
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    Common.CloseSQLiteConnection(SqliteConnection);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    Common.CloseSQLConnection(SqlConnection);
                }
            }
        }
        #endregion

        /// <summary>
        /// Returns one string per subscription with ten values separated by commas. On cancellation
        /// or on an exception, it returns the rows built so far, and the caller still inserts them.
        /// </summary>
        async Task<List<string>> GetSubscriptionReportDetails(string accessToken)
        {
            List<string> newList = new List<string>();
            SubscriptionClient subscriptionClient = null;
            SubscriptionListOperationResponse subscriptionListOperationResponse = null;
            string strUsage = "";
            StringBuilder strBuild = null;
            CloudCredentials cloudCredentials = null;
            try
            {
                cloudCredentials = new TokenCloudCredentials(accessToken);
                subscriptionClient = new SubscriptionClient(cloudCredentials);
                subscriptionListOperationResponse = await subscriptionClient.Subscriptions.ListAsync(new CancellationToken());
                foreach (SubscriptionListOperationResponse.Subscription subscriptionObj in subscriptionListOperationResponse)
                {
                    // Checked before each subscription, so a cancel stops partway through the
                    // list.
                    if(DisplayStatus.IsCanceled)
                    {
                        return newList;
                    }
                    strBuild = new StringBuilder();

                    strBuild.Append(ReplaceQuoteSqlite(subscriptionObj.SubscriptionId) + ",");
                    strBuild.Append(ReplaceQuoteSqlite(subscriptionObj.SubscriptionName) + ",");
                    strBuild.Append(ReplaceQuoteSqlite(subscriptionObj.SubscriptionStatus.ToString()) + ",");
                    strBuild.Append(ReplaceQuoteSqlite(subscriptionObj.ActiveDirectoryTenantId) + ",");
                    // ToShortDateString follows the current culture, so the stored date format
                    // depends on the machine's settings.
                    strBuild.Append(ReplaceQuoteSqlite(subscriptionObj.Created.ToShortDateString()) + ",");
                    strBuild.Append(ReplaceQuoteSqlite(subscriptionObj.AccountAdminLiveEmailId) + ",");
                    strBuild.Append(ReplaceQuoteSqlite(subscriptionObj.ServiceAdminLiveEmailId) + ",");

                    // Usage is written as current over maximum. For example, 4 cores in use with a
                    // limit of 20 gives "4/20".
                    strUsage = String.Format("{0}/{1}", subscriptionObj.CurrentCoreCount.ToString(), subscriptionObj.MaximumCoreCount.ToString());
                    strBuild.Append(ReplaceQuoteSqlite(strUsage) + ",");

                    strUsage = String.Format("{0}/{1}", subscriptionObj.CurrentStorageAccounts.ToString(), subscriptionObj.MaximumStorageAccounts.ToString());
                    strBuild.Append(ReplaceQuoteSqlite(strUsage) + ",");

                    strUsage = String.Format("{0}/{1}", subscriptionObj.CurrentHostedServices.ToString(), subscriptionObj.MaximumHostedServices.ToString());
                    // No trailing comma here, because the caller's appended columns begin with
                    // one.
                    strBuild.Append(ReplaceQuoteSqlite(strUsage));

                    newList.Add(strBuild.ToString());
                    strBuild.Clear();
                }
            }
            catch (Exception e)
            {
                LogService.WriteToLog(MODULE_NAME, "GetSubscriptionReportDetails", e.Message);
            }
            finally
            {
                // Disposed in finally so the client is released even when listing throws.
                if (subscriptionClient != null)
                {
                    subscriptionClient.Dispose();
                }
                subscriptionListOperationResponse = null;
                if (strBuild != null)
                {
                    strBuild.Clear();
                }
            }
            return newList;
        }

        // This method will fetch the available subscriptions details
        public static async Task<SubscriptionClass> GetSubscriptionDetails(string accessToken)
        {
            // The list is created before the try, so on failure the caller gets an empty list, not
            // null.
            SubscriptionClass lstSubscriptionInfo = new SubscriptionClass();
            SubscriptionClient subscriptionClient = null;
            SubscriptionListOperationResponse subscriptionListOperationResponse = null;
            CloudCredentials cloudCredentials = null;
            lstSubscriptionInfo.lstSubscription = new List<SubscriptionDetails>();
            try
            {
                cloudCredentials = new TokenCloudCredentials(accessToken);
                subscriptionClient = new SubscriptionClient(cloudCredentials);
                subscriptionListOperationResponse = await subscriptionClient.Subscriptions.ListAsync(new CancellationToken());
                foreach (SubscriptionListOperationResponse.Subscription subscriptionObj in subscriptionListOperationResponse)
                {
                    // Only the name, id and creation date are copied. Status, admins and quota
                    // counts are not carried into this result.
                    lstSubscriptionInfo.lstSubscription.Add(new SubscriptionDetails()
                    {
                        subscriptionName = subscriptionObj.SubscriptionName,
                        subscriptionId = subscriptionObj.SubscriptionId,
                        CreationDate = subscriptionObj.Created,
                    });

                }
            }
            catch (Exception e)
            {
                LogService.WriteToLog(MODULE_NAME, "GetSubscriptionDetails", e.Message);
            }
            return lstSubscriptionInfo;
        }



    }
}
