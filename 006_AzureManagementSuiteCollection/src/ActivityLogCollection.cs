/*
 * Collects Azure activity-log events for one subscription and time window and appends them to a
 * SQLite or SQL Server table. Collect creates a fresh in-memory DataTable and runs
 * GetActivityLogsDetails. That method picks the next session index, opens the connection, gives
 * the table its columns and gets an access token. It then fills the table from the REST events
 * endpoint, following each nextLink page, and writes one INSERT per row. Errors in each step are
 * logged and not rethrown, so a failed step leaves fewer rows instead of stopping the run.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Data.SqlClient;
using System.Threading.Tasks;
using Microsoft.Azure.Insights.Models;
using Microsoft.Azure.Insights;
using Microsoft.Azure.Common.OData;
using Microsoft.Rest;
using Microsoft.Rest.Azure;
using System.Linq.Expressions;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Azure_Management_Suite_Common;
using Azure_Management_Suite_Collection;
using System.Net;
using Pelvera.Enterprise.Services.Logging;
namespace Azure_Management_Suite_Collection
{
    public class ActivityLogCollection : CommonClass
    {
        public const string MODULE_NAME = "ActivityLogs - Collection";
        public string clientId;
        public Uri redirectClientUri;
        public string WebAppURL;
        public string strBaseAddress;
        public string strTenantName;
        public string clientSecret;
        public string DatabaseName;
        public string Fields;
        public string TableName;
        private System.Data.DataTable insightsTable;
        /// <summary>
        /// Going by its use below, Item1 is the subscription id and Item2 its display name. Item3
        /// is the time-range label read by GetStartandEndDateTime, and Item4/Item5 are the bounds
        /// used only when that label is "Custom".
        /// </summary>
        public Tuple<string, string, string, DateTime, DateTime> SubscriptionID;
        /// <summary>
        /// Query window bounds set by GetStartandEndDateTime and read by the OData filter lambdas.
        /// If the label matches no case, they keep their earlier values, which is DateTime.MinValue
        /// before any assignment.
        /// </summary>
        private DateTime startdTime;
        private DateTime endDateTime;
        public DateTime Generatedon;
        /// <summary>
        /// The session index given to every row inserted by this run. It is exposed so callers can
        /// find the rows this run wrote.
        /// </summary>
        public int SessionIndex;

        public string ReportName
        {
            get;
            set;
        }

        public string TabName
        {
            get;
            set;
        }

        /// <summary>
        /// The column order here is the order of the object arrays added in both Save methods, so
        /// the three must change together. Fields must list the database columns in this same
        /// order, because the INSERT pairs values by position.
        /// </summary>
        private void defineDataTableSchema()
        {
            insightsTable.Columns.Add("Subscription Name", typeof(string));
            insightsTable.Columns.Add("Subscription Id", typeof(string));
            insightsTable.Columns.Add("Resource Group Name", typeof(string));
            insightsTable.Columns.Add("Operation Name", typeof(string));
            insightsTable.Columns.Add("Status", typeof(string));
            insightsTable.Columns.Add("User Id", typeof(string));
            insightsTable.Columns.Add("Event Name", typeof(string));
            insightsTable.Columns.Add("Event Level", typeof(string));
            insightsTable.Columns.Add("Event TimeStamp", typeof(string));
            insightsTable.Columns.Add("Resources Name", typeof(string));
            insightsTable.Columns.Add("Resources Provider Name", typeof(string));
        }

        //--------------------------------------------------------------------------

        public async Task Collect()
        {
            // A new table per run, so the schema added later in GetActivityLogsDetails is added
            // once to an empty column set.
            insightsTable = new DataTable();
            await GetActivityLogsDetails();
        }

        private async Task GetActivityLogsDetails()
        {
            SQLiteConnection sqliteConnection = null;
            SqlConnection sqlConnection = null;
            string accessTokens = "";
            bool bRes = false;
            StringBuilder bldrInSert = null;
            int iSessionID = 0;
            try
            {
                Generatedon = DateTime.Now;
                // The new session index is the current maximum plus one. For example, if the
                // table's highest [Session Index] is 4, every row from this run is stored with 5.
                iSessionID = GetMaxSessionIndex(DatabaseName, "SELECT MAX([Session Index]) FROM " + TableName);
                iSessionID++;
                SessionIndex = iSessionID;
                //This function opens SQL Database Connection
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                    bRes = Common.OpenSQLiteConnection(DatabaseName, "GetActivityLogsDetails", out sqliteConnection);
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                    bRes = Common.OpenSQLConnection(DatabaseName, out sqlConnection, "GetActivityLogsDetails");

                // If the connection could not be opened, nothing is collected. The finally block
                // still runs and closes whichever connection variable matches the backend, even
                // though it may be null.
                if (!bRes)
                    return;
                //This function defines datatable schema
                defineDataTableSchema();
                bldrInSert = new StringBuilder();

                //Gets the Azure access token using Azure AD Authentication
                accessTokens = await GetAccessToken(clientId, redirectClientUri, strTenantName, false);
                //Creates specific token credential
                TokenCredentials tokenCredential = new TokenCredentials(accessTokens);
                InsightsClient inshtsClient = new InsightsClient(tokenCredential, new DelegatingHandler[0]);

                // The collection path goes through the REST endpoint. Inside it, the HTTP call
                // uses the blocking GetResponse and each await meets a task that has already
                // finished. As a result, every nextLink page has been added to insightsTable by
                // the time this call returns.
                GetInsightDetailsUsingURI(accessTokens);

                //This function formats datatble fields into query string and inserts. 
                foreach (DataRow row in insightsTable.Rows)
                {
                    bldrInSert.Clear();
                    // The statement is built by concatenation. The eleven row values come first,
                    // then the session index and the generation time, matching the column list
                    // Fields,[Session Index],[Status Recorded as on]. An eleven-value row yields
                    // "Insert Into T(F,[Session Index],[Status Recorded as on]) Values
                    // (v1,...,v11,5,t)".
                    bldrInSert.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");
                    // Generatedon is formatted once per row but is fixed for the whole run, so all
                    // rows of one session share the same recorded time.
                    string strValue = "," + iSessionID + "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));
                    string strAllValues = "";
                    foreach (object val in row.ItemArray)
                    {
                        string strColumnValue = "";
                        // DBNull cells are written as an empty string value, not as SQL NULL.
                        if (val is System.DBNull)
                        {
                            strColumnValue = "";
                        }
                        else
                            strColumnValue = val.ToString();

                        strAllValues = strAllValues + ReplaceQuoteSqlite(strColumnValue) + ",";
                    }
                    // Removes the separator appended after the last value so the session-index
                    // suffix can follow directly.
                    strAllValues = strAllValues.TrimEnd(',');
                    bldrInSert.Append(strAllValues + strValue + ")");
                    // Each row is executed as its own statement on the single open connection. An
                    // exception from one insert ends the loop, and the remaining rows are not
                    // written.
                    if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                        Common.ExecuteSQLiteQuery(bldrInSert.ToString(), sqliteConnection, "GetActivityLogsDetails");
                    else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                        Common.ExecuteSQLQuery(bldrInSert.ToString(), sqlConnection, "GetActivityLogsDetails");
                }
            }

            catch (Exception e)
            {
                // Only the message is logged. The method returns normally, so Collect's caller
                // cannot tell that collection failed.
                LogService.WriteToLog(MODULE_NAME, "GetActivityLogsDetails", new String[] { e.Message });
            }
            finally
            {
                //This function closes sql connection
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                    Common.CloseSQLiteConnection(sqliteConnection);
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                    Common.CloseSQLConnection(sqlConnection);
                   
            }
        }

        /// <summary>
        /// Collects events through the Insights SDK client instead of raw REST. It applies the same
        /// time filter and stops early when DisplayStatus reports cancellation. Rows are added by
        /// SaveInsightsDetailsToDataTable.
        /// </summary>
        private void GetInsightsDetails(InsightsClient insightsClient)
        {
            string filter = "";
            Microsoft.Rest.Azure.OData.ODataQuery<EventData> odataQuery = new Microsoft.Rest.Azure.OData.ODataQuery<EventData>();
            IPage<EventData> page = null;
            try
            {
                DisplayStatus.AppendProgressStatusnonAsync("", "Collecting Activity logs for the " + SubscriptionID.Item2 + " Subscription");
                GetStartandEndDateTime();
                // FilterString.Generate turns the lambda into an OData $filter text over
                // eventTimestamp. The window fields must therefore be set by
                // GetStartandEndDateTime first.
                filter = FilterString.Generate<EventData>(eventData => eventData.EventTimestamp >= this.startdTime
                    && eventData.EventTimestamp <= this.endDateTime);
                odataQuery.Filter = filter;
                insightsClient.SubscriptionId = SubscriptionID.Item1;
                page = insightsClient.Events.List(odataQuery, null);
                // The loop enumerates only the first page returned by List. Checking for
                // cancellation before each event lets a cancelled run keep the rows already added.
                foreach (EventData eventData in page)
                {
                    if (DisplayStatus.IsCanceled)
                        return;
                    SaveInsightsDetailsToDataTable(eventData);
                }
            }
            catch (Exception exception)
            {
                LogService.WriteToLog(MODULE_NAME, "GetInsightsDetails", new String[] { exception.Message });
            }           
        }
        //--------------------------------------------------------------------------

        private void GetStartandEndDateTime()
        {
            try
            {
                // Relative ranges are measured back from the local time now. For example, "Last 6
                // hours" at 14:00 gives 08:00 to 14:00, and "Last month" at 31 March gives 28 or
                // 29 February, because AddMonths clamps to the month's last day.
                switch (SubscriptionID.Item3)
                {
                    case ("Last 1 hour"):
                        this.endDateTime = DateTime.Now;
                        this.startdTime = this.endDateTime.AddHours(-1);
                        break;
                    case ("Last 6 hours"):
                        this.endDateTime = DateTime.Now;
                        this.startdTime = this.endDateTime.AddHours(-6);
                        break;
                    case ("Last 12 hours"):
                        this.endDateTime = DateTime.Now;
                        this.startdTime = this.endDateTime.AddHours(-12);
                        break;
                    case ("Last 24 hours"):
                        this.endDateTime = DateTime.Now;
                        this.startdTime = this.endDateTime.AddHours(-24);
                        break;
                    case ("Last week"):
                        this.endDateTime = DateTime.Now;
                        this.startdTime = this.endDateTime.AddDays(-7);
                        break;
                    case ("Last 2 weeks"):
                        this.endDateTime = DateTime.Now;
                        this.startdTime = this.endDateTime.AddDays(-14);
                        break;
                    case ("Last month"):
                        this.endDateTime = DateTime.Now;
                        this.startdTime = this.endDateTime.AddMonths(-1);
                        break;
                    case ("Custom"):
                        this.startdTime = SubscriptionID.Item4;
                        this.endDateTime = SubscriptionID.Item5;
                        break;
                    // An unknown label leaves both bounds unchanged from the previous call.
                    default:
                        break;
                }
            }
            catch(Exception e)
            {
                LogService.WriteToLog(MODULE_NAME, "GetStartandEndDateTime",new String[] { e.Message });
            }           
        }

        //---------------------------------
        private void SaveInsightsDetailsToDataTable(EventData eventData)
        {
            string strOperationName = "";
            string strResourceGroupName = "";
            string strResourceProviderName = "";
            string strResourceType = "";
            string strStatus = "";
            string strUserId = "";
            string strEventName = "";
            string strEventLevel = "";
            string strEventTimeStamp = "";
            string strResourceId = "";
            try
            {
                // Each .Value reads a localizable name object. If the event lacks one of them, a
                // NullReferenceException is caught below, and that event is logged and skipped,
                // not stored.
                strOperationName = eventData.OperationName.Value;
                strResourceGroupName = eventData.ResourceGroupName;
                strResourceProviderName = eventData.ResourceProviderName.Value;
                strResourceType = eventData.ResourceType.Value;
                strStatus = eventData.Status.Value;
                strUserId = eventData.Caller;
                strEventName = eventData.EventName.Value;
                strEventLevel = eventData.Level.ToString();
                // The timestamp is converted to local time and formatted with the current culture.
                // The REST path, by contrast, stores the raw JSON text.
                strEventTimeStamp = eventData.EventTimestamp.ToLocalTime().ToString();
                strResourceId = eventData.ResourceId;
                // Values are added in schema order. ResourceId goes into the "Resources Name"
                // column and the provider name into the last column.
                insightsTable.Rows.Add(new Object[]
                 {
                    SubscriptionID.Item2,
                    SubscriptionID.Item1,
                    strResourceGroupName,
                    strOperationName,
                    strStatus,
                    strUserId,
                    strEventName,
                    strEventLevel,
                    strEventTimeStamp,
                    strResourceId,
                    strResourceProviderName
                 });
            }           
            catch(Exception e)
            {
                LogService.WriteToLog(MODULE_NAME, "SaveInsightDetails", new String[] { e.Message });
            }
        }

        // Get Insight Details using URI method
        private async Task GetInsightDetailsUsingURI(string accessToken)
        {
            string strSubscriptionID = "";
            string insightDetailsURI = "";
            string filter = "";
            try
            {
                strSubscriptionID = SubscriptionID.Item1;
                GetStartandEndDateTime();
                filter = FilterString.Generate<EventData>(eventData => eventData.EventTimestamp >= this.startdTime
                    && eventData.EventTimestamp <= this.endDateTime);
                // The filter text is placed into the query string as generated. The api-version
                // here matches the x-ms-version header sent in GetAzureArmResource.
                insightDetailsURI = string.Format("https://management.azure.com/subscriptions/{0}/providers/microsoft.insights/eventtypes/management/values?$filter={1}&api-version=2015-04-01", strSubscriptionID, filter);
                await GetInsightsDetailsusingRestURI(insightDetailsURI, accessToken);
                LogService.WriteToLog(MODULE_NAME, "GetInsightDetailsUsingURI", new String[] { "Rows - " + insightsTable.Rows.Count });
            }
            catch (Exception e)
            {
                LogService.WriteToLog(MODULE_NAME, "GetInsightDetailsUsingURI", new String[] { e.Message });
            }
        }
        //--------------------------------------------------------
        //Get Insight details using Azure REST API responseType-JSON
        private async Task GetInsightsDetailsusingRestURI(string strRoleAssignmentURI, string accessToken)
        {
            JObject jsonResponse=null;
            string strNextPage = "";
            try
            {
                jsonResponse = GetAzureArmResource(strRoleAssignmentURI, accessToken);
                // If GetAzureArmResource failed and returned null, this indexing throws. The catch
                // below logs it and ends the page walk with whatever rows were already added.
                JArray roleAssignments = (JArray)jsonResponse["value"];

                //Values expression
                foreach (JToken roleAssignment in roleAssignments)
                {
                    AzureResourcesActivityLog azureResourcesActivityLog = new AzureResourcesActivityLog();

                    // A missing property becomes an empty string. The null checks use the indexer,
                    // which returns null for absent keys on a JObject.
                    if (roleAssignment["resourceGroupName"] == null)
                        azureResourcesActivityLog.strResourceGroupName = "";
                    else
                        azureResourcesActivityLog.strResourceGroupName = roleAssignment["resourceGroupName"].ToString();

                    if (roleAssignment["operationName"] == null)
                        azureResourcesActivityLog.strOperationName = "";
                    else
                    {
                        // operationName, status, eventName and resourceProviderName are objects,
                        // and their "value" member holds the text. If the object exists but has no
                        // "value", this throws, and the rest of the page plus all later pages are
                        // skipped.
                        JToken arrayoperationName = roleAssignment["operationName"];
                        azureResourcesActivityLog.strOperationName = arrayoperationName["value"].ToString();
                    }

                    if (roleAssignment["status"] == null)
                        azureResourcesActivityLog.strStatus = "";
                    else
                    {
                        JToken arraystatus = roleAssignment["status"];
                        azureResourcesActivityLog.strStatus = arraystatus["value"].ToString();
                    }

                    if (roleAssignment["caller"] == null)
                        azureResourcesActivityLog.strUserId = "";
                    else
                        azureResourcesActivityLog.strUserId = roleAssignment["caller"].ToString();

                    if (roleAssignment["eventName"] == null)
                        azureResourcesActivityLog.strEventName = "";
                    else
                    {
                        JToken arrayEventName = roleAssignment["eventName"];
                        azureResourcesActivityLog.strEventName = arrayEventName["value"].ToString();
                    }

                    if (roleAssignment["level"] == null)
                        azureResourcesActivityLog.strEventLevel = "";
                    else
                        azureResourcesActivityLog.strEventLevel = roleAssignment["level"].ToString();

                    if (roleAssignment["eventTimestamp"] == null)
                        azureResourcesActivityLog.strEventTimeStamp = "";
                    else
                        azureResourcesActivityLog.strEventTimeStamp = roleAssignment["eventTimestamp"].ToString();

                    if (roleAssignment["resourceId"] == null)
                        azureResourcesActivityLog.strResourceId = "";
                    else
                        azureResourcesActivityLog.strResourceId = roleAssignment["resourceId"].ToString();

                    if (roleAssignment["resourceProviderName"] == null)
                        azureResourcesActivityLog.strResourceProviderName = "";
                    else
                    {
                        JToken arrayName = roleAssignment["resourceProviderName"];
                        azureResourcesActivityLog.strResourceProviderName = arrayName["value"].ToString();
                    }

                    
                    SaveInsightDetailsintoDataTable(azureResourcesActivityLog);
                    
                }

                // The nextLink URL already carries the continuation state, so it is fetched as is,
                // with the same token.
                if (jsonResponse["nextLink"] != null)
                {
                    strNextPage = jsonResponse["nextLink"].ToString();
                    await GetInsightsDetailsusingRestURI(strNextPage, accessToken);
                }
            }
            catch (Exception e)
            {
                // The log label differs from the method name, so search logs for
                // "GetRoleAssignment" to find errors from this method.
                LogService.WriteToLog(MODULE_NAME, "GetRoleAssignment", new string[] { e.Message });
            }
            finally
            {
                jsonResponse = null;
            }
        }

        //**********************************************************
        private JObject GetAzureArmResource(string strURI, string accessToken)
        {

            string response = null;
            response = "";
            JObject jsonResponse = null;
            try
            {
                // string.Format with an empty argument array leaves the URI unchanged unless it
                // contains braces, in which case it throws. The resolved endpoint, not the raw
                // URI, is what the request targets.
                var httpRequest = AzureSdkStandIn.Endpoints.Resolve(string.Format(strURI, new object[0]));
                var webRequest = (HttpWebRequest)WebRequest.Create(httpRequest);
                webRequest.Headers.Add(HttpRequestHeader.Authorization, "Bearer " + accessToken);
                webRequest.Headers.Add("x-ms-version", "2015-04-01");
                webRequest.ContentType = "application/xml";
                webRequest.Method = "GET";

                HttpWebResponse httpResponse = null;
                try
                {
                    // A non-success status makes GetResponse throw. httpResponse then stays null,
                    // so reading its stream below throws into the outer catch and the method
                    // returns null.
                    httpResponse = (HttpWebResponse)webRequest.GetResponse();
                }
                catch (Exception Ex)
                {
                    LogService.WriteToLog(MODULE_NAME, "AzureRestApiCall-HttpWebResponse", new String[] { "Error from : " + httpRequest + ": " + Ex.Message });
                }
                using (var reader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    response = reader.ReadToEnd();
                    // JObject.Parse requires the body to be a JSON object. A non-object body
                    // throws and yields null.
                    jsonResponse = JObject.Parse(response);
                }
            }
            catch (Exception exception)
            {
                LogService.WriteToLog(MODULE_NAME, "AzureRestApiCall", new String[] { "Error from : " + strURI + ": " + exception.Message });
            }
            return jsonResponse;
        }
        //************************************************************
        private void SaveInsightDetailsintoDataTable(AzureResourcesActivityLog azureResourcesActivityLog)
        {
            string strOperationName = "";
            string strResourceGroupName = "";
            string strResourceProviderName = "";
            string strResourceType = "";
            string strStatus = "";
            string strUserId = "";
            string strEventName = "";
            string strEventLevel = "";
            string strEventTimeStamp = "";
            string strResourceId = "";
            try
            {
                strOperationName = azureResourcesActivityLog.strOperationName;
                strResourceGroupName = azureResourcesActivityLog.strResourceGroupName;
                strResourceProviderName = azureResourcesActivityLog.strResourceProviderName;
                strResourceType = azureResourcesActivityLog.strResourceType;
                strStatus = azureResourcesActivityLog.strStatus;
                strUserId = azureResourcesActivityLog.strUserId;
                strEventName = azureResourcesActivityLog.strEventName;
                strEventLevel = azureResourcesActivityLog.strEventLevel;
                strEventTimeStamp = azureResourcesActivityLog.strEventTimeStamp;
                strResourceId = azureResourcesActivityLog.strResourceId;
                // A row of eleven values matches the eleven schema columns. A mismatch in count or
                // order would throw here and be logged, and that record would be dropped.
                insightsTable.Rows.Add(new Object[]
                 {
                  SubscriptionID.Item2,
                  SubscriptionID.Item1,
                  strResourceGroupName,
                  strOperationName,
                  strStatus,
                  strUserId,
                  strEventName,
                  strEventLevel,
                  strEventTimeStamp,
                  strResourceId,
                  strResourceProviderName
                 });
            }
            catch (Exception e)
            {
                LogService.WriteToLog(MODULE_NAME, "SaveInsightDetailsintoDataTable", new String[] { e.Message });
            }
        }
    }
}
