/*
 * Collects virtual machine uptime periods for one subscription and writes them as rows into a
 * database table. GetUPTimeReports lists Resource Manager VMs, refills the shared dtdata table for
 * each VM through GetActivityLogs, and inserts each row not already stored for that subscription,
 * VM name and pair of correlation IDs. GetClassicUPTimeReports walks the classic hosted services
 * through CloudServices and inserts each value list it returns as a row. Both open a connection
 * first, stamp every row with one Generatedon time, return early on DisplayStatus cancellation,
 * log exceptions instead of rethrowing, and dispose the connection in finally.
 */
using Azure_Management_Suite_Common;

using System;
using System.Data;
using System.Data.SQLite;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Microsoft.Azure.Management.Compute;
using Microsoft.Azure.Management.Compute.Models;
using Microsoft.Rest.Azure.OData;

using Microsoft.Rest.Azure;
using Microsoft.WindowsAzure.Management;
using Microsoft.WindowsAzure.Management.Compute;
using Microsoft.WindowsAzure.Management.Compute.Models;

using Microsoft.WindowsAzure;
using System.Threading.Tasks;
using System.Net.Http;
using Microsoft.Azure.Management.Network;
using System.Windows;
using Microsoft.Azure.Insights;
using Microsoft.Azure.Insights.Models;
using Microsoft.Rest;
using Newtonsoft.Json;
using Pelvera.Enterprise.Services.Logging;
using System.Globalization;
namespace Azure_Management_Suite_Collection
{
    public partial class Virtual_Machines : CommonClass
    {
        #region Get UPTime Reports
        public async Task GetUPTimeReports(string accessToken, KeyValuePair<string, string> strsubscriptionID)
        {
            StringBuilder strquery = new StringBuilder();
            dynamic objConnection = null;
            try
            {
                // Set once per call, so every row inserted in this run carries the same "Status
                // Recorded as on" value.
                Generatedon = DateTime.Now;
                objConnection = GetObjectofDatabase(DatabaseName, "GetUPTimeReports");
                // Column order matters: columns 3 and 4 are read by position below as the start
                // and end correlation IDs, and ItemArray is appended in this order.
                dtdata.Columns.Clear();
                dtdata.Columns.Add("Start Time");
                dtdata.Columns.Add("End Time");
                dtdata.Columns.Add("Duration");
                dtdata.Columns.Add("Start Correlation ID");
                dtdata.Columns.Add("End Correlation ID");
                string strgeneratedOn = string.Empty;

                // The SQL backend gets a single-quoted invariant timestamp with a literal T, made
                // by formatting, reparsing with the current culture and formatting again. Other
                // backends pass "yyyy-MM-dd HH:mm:ss" through ReplaceQuoteSqlite. The leading
                // comma lets the value follow the last data value directly.
                if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    var zz = Generatedon.ToString("yyyy-MM-dd HH:mm:ss");
                    var TT = Convert.ToDateTime(zz, CultureInfo.CurrentCulture.DateTimeFormat);
                    strgeneratedOn = ",'" + TT.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                }
                else
                    strgeneratedOn = "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));
                var credentials = new Microsoft.Rest.TokenCredentials(accessToken);
                var computedata = await GetVMs(accessToken, strsubscriptionID.Key);
                foreach (var re in computedata)
                {
                    // Returning here still runs the finally block, so the connection is disposed
                    // on cancellation.
                    if (DisplayStatus.IsCanceled)
                        return;
                    string strresourceGroup = GetDetailsFromID("resourceGroups", re.Id);
                    // dtdata is shared across VMs and is cleared first, so one VM's rows are never
                    // inserted under the next VM's name.
                    dtdata.Rows.Clear();
                    var client = new InsightsClient(credentials);
                    GetActivityLogs(client, strsubscriptionID.Key, re.Id);

                    string vmStatus = "";
                    // Fetched once per VM and written into every row inserted for it.
                    vmStatus = GetVMstatus(strsubscriptionID.Key, strresourceGroup, re.Name, accessToken);


                    foreach (DataRow dr in dtdata.Rows)
                    {
                        // The subscription, VM name and both correlation IDs together identify a
                        // stored period, so rerunning the collection skips periods already saved.
                        string strsqldup = string.Format("Where [Subscription Id]={0} And [VM Name]={1} And [Start Correlation ID]={2} And [End Correlation ID]={3}", ReplaceQuoteSqlite(strsubscriptionID.Key), ReplaceQuoteSqlite(re.Name), ReplaceQuoteSqlite(dr[3].ToString()), ReplaceQuoteSqlite(dr[4].ToString()));
                        if (!IsExist(@"SELECT [Start Correlation ID],[End Correlation ID] FROM " + TableName + strsqldup, objConnection))
                        {
                            strquery.Clear();
                            // Values are six VM fields, the five dtdata values, then the
                            // timestamp: twelve in all. With three columns named here, Fields must
                            // list nine columns, covering the six VM fields plus Start Time, End
                            // Time and Duration, in that order.
                            strquery.Append(@"Insert Into " + TableName + "(" + Fields + ",[Start Correlation ID],[End Correlation ID],[Status Recorded as on]) Values (");
                            strquery.Append(ReplaceQuoteSqlite(strsubscriptionID.Key) + "," + ReplaceQuoteSqlite(strsubscriptionID.Value) + ",");
                            strquery.Append(ReplaceQuoteSqlite(strresourceGroup) + ",");
                            strquery.Append(ReplaceQuoteSqlite(re.Name) + "," + ReplaceQuoteSqlite(vmStatus) + ",");
                            strquery.Append(ReplaceQuoteSqlite(re.Location) + ",");

                            string strdata = "";
                            foreach (var s in dr.ItemArray)
                            {
                                string ss = "";
                                // DBNull becomes an empty string so ReplaceQuoteSqlite always
                                // receives text.
                                if (s is DBNull)
                                    ss = "";
                                else
                                    ss = s.ToString();
                                strdata += ReplaceQuoteSqlite(ss) + ",";
                            }
                            // The trailing comma is dropped because strgeneratedOn brings its own
                            // leading comma.
                            strdata = strdata.TrimEnd(',');
                            strquery.Append(strdata + strgeneratedOn + ")");
                            ExecuteQuery(strquery.ToString(), objConnection, "GetUPTimeReports");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Only the message is logged, and the exception leaves the loop, so the remaining
                // VMs are not processed in this call.
                LogService.WriteToLog(MODULE_NAME, "GetUPTimeReports", ex.Message);
            }
            finally
            {
                ExecuteDisposeQuery(objConnection, "GetUPTimeReports");
            }
        }
        #endregion

        #region Get Classic UPTime Reports
        public async Task GetClassicUPTimeReports(string accessToken, KeyValuePair<string, string> strSubscriptionId)
        {
            StringBuilder strQuery = new StringBuilder();
            dynamic objConnection = null;
            CloudServices csHS = new CloudServices();

            try
            {
                Generatedon = DateTime.Now;
                await DisplayStatus.AppendProgressStatus("", "Checking the database connection");
                objConnection = GetObjectofDatabase(DatabaseName, "GetClassicUPTimeReports");
                // The inner catch handles failures after the connection is open, while the outer
                // catch handles failures from the progress update and opening the connection. Both
                // log under the same label.
                try
                {
                    await DisplayStatus.AppendProgressStatus("", "Collecting Classic Virtual Machines for the " + strSubscriptionId.Value + " Subscription");

                    // Item1 identifies the hosted service for the detailed lookup, and Item2 is
                    // stored as the resource group column.
                    List<Tuple<string, string>> czlstHostedService = await csHS.GetHostedServices(strSubscriptionId.Key, accessToken);
                    foreach (var aid in czlstHostedService)
                    {
                        if (DisplayStatus.IsCanceled)
                            return;
                        var ObjDetailedHostedService = csHS.GetDetailedHostedServices(strSubscriptionId, accessToken, aid.Item1);
                        List<string> strdisplaydata = new List<string>();
                        // Each string is a ready-made comma-separated value fragment, inserted
                        // verbatim between the resource group and the timestamp.
                        strdisplaydata = csHS.GetVMRoleUptimeDetails(ObjDetailedHostedService, aid.Item2, strSubscriptionId.Key, accessToken, objConnection);
                        foreach (var rv in strdisplaydata)
                        {

                            String strResourceGroup = aid.Item2;
                            // Here the timestamp always uses the ReplaceQuoteSqlite form, whatever
                            // the backend, unlike the SQL branch in GetUPTimeReports.
                            String strStatusRecordedon = ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));



                            strQuery.Clear();
                            strQuery.Append(@"Insert Into " + TableName + "(" + Fields + ",[Start Correlation ID],[End Correlation ID],[Status Recorded as on]) Values (" + ReplaceQuoteSqlite(strSubscriptionId.Key) + ",");
                            strQuery.Append(ReplaceQuoteSqlite(strSubscriptionId.Value) + "," + ReplaceQuoteSqlite(strResourceGroup) + ",");

                            strQuery.Append(rv);

                            strQuery.Append("," + strStatusRecordedon + ")");
                            ExecuteQuery(strQuery.ToString(), objConnection, "GetClassicUPTimeReports");

                        }
                    }
                }
                catch (Exception ex)
                {
                    LogService.WriteToLog(MODULE_NAME, "GetClassicVMDetails", ex.Message);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetClassicVMDetails", ex.Message);
            }
            finally
            {
                // Runs after a cancellation return as well as after a logged exception.
                ExecuteDisposeQuery(objConnection, "GetClassicVMDetails");
            }
        }
        #endregion
    }
}
