using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Data.SQLite;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Microsoft.Azure.Insights;
using Microsoft.Azure.Insights.Models;
using Microsoft.IdentityModel.Clients.ActiveDirectory;
using Microsoft.Rest.Azure;
using Microsoft.Rest.Azure.OData;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Pelvera.Enterprise.Services.Logging;
using Azure_Management_Suite_Common;

namespace Azure_Management_Suite_Collection
{
    /// <summary>
    /// The collector's own store of collected tables, its sign-in with the application's secret,
    /// and the lookups the report pieces share.
    /// </summary>
    public partial class Virtual_Machines : CommonClass
    {
        /// <summary>Log on/off rows of one machine (columns from AddMachineAccountColumns).</summary>
        private DataTable ra = new DataTable();
        /// <summary>Start/stop pairs of one machine for the up time reports.</summary>
        private DataTable dtdata = new DataTable();
        private StringBuilder sbLog;

        public string TenantId { get; set; }

        /// <summary>Seconds a stored collection is reused; zero or less collects every time.</summary>
        public int CollectionDuration { get; set; }

        private async Task ExecuteCollection(Func<Task> collection)
        {
            try
            {
                await collection();
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "ExecuteCollection", ex.Message);
            }
        }

        /// <summary>Signs in as the application (client id and secret) and returns the management token, or "".</summary>
        private string Login(string tenant, string secret, string client)
        {
            string accessToken = "";
            try
            {
                AuthenticationContext context = new AuthenticationContext(AzureSdkStandIn.Endpoints.Authority(tenant), false);
                accessToken = context.AcquireTokenAsync("https://management.azure.com/", new ClientCredential(client, secret)).GetAwaiter().GetResult().AccessToken;
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "Login", ex.Message);
            }
            return accessToken;
        }

        private Task SetProgress(int percent, int step, string message, bool isDone, int current, int total)
        {
            return DisplayStatus.AppendProgressStatus("", message);
        }

        /// <summary>Number of rows in a stored table; 0 when the table is empty or not there.</summary>
        private int DTCount(string databaseName, string tableName)
        {
            object connection = null;
            int count = 0;
            try
            {
                connection = GetObjectofDatabase(databaseName, "DTCount");
                DataTable result = ExecuteReader("SELECT COUNT(*) FROM " + tableName, connection, "DTCount");
                if (result != null && result.Rows.Count > 0)
                {
                    count = Convert.ToInt32(result.Rows[0][0]);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "DTCount", ex.Message);
            }
            finally
            {
                ExecuteDisposeQuery(connection, "DTCount");
            }
            return count;
        }

        /// <summary>The rows of a stored table, without the session index and recorded time columns.</summary>
        private DataTable DTFetch(string databaseName, string tableName)
        {
            object connection = null;
            DataTable result = null;
            try
            {
                connection = GetObjectofDatabase(databaseName, "DTFetch");
                result = ExecuteReader("SELECT * FROM " + tableName, connection, "DTFetch");
                foreach (string column in sIndexNRecordedTime.Split(','))
                {
                    string name = column.Trim('[', ']');
                    if (result != null && result.Columns.Contains(name))
                    {
                        result.Columns.Remove(name);
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "DTFetch", ex.Message);
            }
            finally
            {
                ExecuteDisposeQuery(connection, "DTFetch");
            }
            if (result == null)
            {
                result = new DataTable();
            }
            result.TableName = tableName;
            return result;
        }

        /// <summary>Stores every row of the table in the database table of its name, under this session.</summary>
        private async Task InsertDT(DataTable table)
        {
            object connection = null;
            try
            {
                if (table.Rows.Count == 0)
                {
                    return;
                }
                await DisplayStatus.AppendProgressStatus("", "Storing the collected data");
                connection = GetObjectofDatabase(DatabaseName, "InsertDT");
                string columns = string.Join(",", table.Columns.Cast<DataColumn>().Select(c => "[" + c.ColumnName + "]"));
                string values = string.Join(",", table.Columns.Cast<DataColumn>().Select(c => "@p" + c.Ordinal));
                string query = "Insert Into " + table.TableName + "(" + columns + "," + sIndexNRecordedTime + ") Values (" + values + ",@SessionIndex,@RecordedOn)";
                foreach (DataRow row in table.Rows)
                {
                    using (System.Data.Common.DbCommand command = Common.BackEndDatabase == Common.DatabaseOption.SQLite
                        ? (System.Data.Common.DbCommand)new SQLiteCommand(query, (SQLiteConnection)connection)
                        : new SqlCommand(query, (SqlConnection)connection))
                    {
                        foreach (DataColumn column in table.Columns)
                        {
                            System.Data.Common.DbParameter parameter = command.CreateParameter();
                            parameter.ParameterName = "@p" + column.Ordinal;
                            parameter.Value = row[column] is DBNull ? "" : row[column].ToString();
                            command.Parameters.Add(parameter);
                        }
                        System.Data.Common.DbParameter session = command.CreateParameter();
                        session.ParameterName = "@SessionIndex";
                        session.Value = SessionIndex;
                        command.Parameters.Add(session);
                        System.Data.Common.DbParameter recorded = command.CreateParameter();
                        recorded.ParameterName = "@RecordedOn";
                        recorded.Value = Generatedon.ToString("yyyy-MM-dd HH:mm:ss");
                        command.Parameters.Add(recorded);
                        command.ExecuteNonQuery();
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "InsertDT", ex.Message);
            }
            finally
            {
                ExecuteDisposeQuery(connection, "InsertDT");
            }
        }

        /// <summary>The deployments of every resource group of the subscription, or the page a next link names.</summary>
        private IPage<Microsoft.Azure.Management.Resources.Models.DeploymentExtended> getListofVMUsingHttp(KeyValuePair<string, string> subscriptionId, string accessToken, string nextPageLink = null)
        {
            JObject page;
            if (!string.IsNullOrEmpty(nextPageLink))
            {
                page = AzureRestApiCall(nextPageLink, accessToken);
            }
            else
            {
                JArray deployments = new JArray();
                foreach (JToken group in EveryPage(string.Format("https://management.azure.com/subscriptions/{0}/resourcegroups?api-version=2016-09-01", subscriptionId.Key), accessToken))
                {
                    foreach (JToken deployment in EveryPage(string.Format("https://management.azure.com/subscriptions/{0}/resourcegroups/{1}/providers/Microsoft.Resources/deployments?api-version=2016-09-01", subscriptionId.Key, group["name"]), accessToken))
                    {
                        deployments.Add(deployment);
                    }
                }
                page = new JObject(new JProperty("value", deployments));
            }
            return page.ToObject<JsonPage<Microsoft.Azure.Management.Resources.Models.DeploymentExtended>>();
        }

        /// <summary>The values of a list and of every page its next links name.</summary>
        private IEnumerable<JToken> EveryPage(string url, string accessToken)
        {
            for (JObject page = AzureRestApiCall(url, accessToken); page != null; page = string.IsNullOrEmpty((string)page["nextLink"]) ? null : AzureRestApiCall((string)page["nextLink"], accessToken))
            {
                foreach (JToken value in (JArray)page["value"])
                {
                    yield return value;
                }
            }
        }

        /// <summary>The resource manager VMs of the subscription, or the page a next link names.</summary>
        private IPage<Microsoft.Azure.Management.Compute.Models.VirtualMachine> getVMListUsingHttp(KeyValuePair<string, string> subscriptionId, string accessToken, string nextPageLink = null)
        {
            string url = string.IsNullOrEmpty(nextPageLink) ? string.Format("https://management.azure.com/subscriptions/{0}/providers/Microsoft.Compute/virtualMachines?api-version=2016-04-30-preview", subscriptionId.Key) : nextPageLink;
            return AzureRestApiCall(url, accessToken).ToObject<JsonPage<Microsoft.Azure.Management.Compute.Models.VirtualMachine>>();
        }

        /// <summary>The provisioning state of a classic VM, read through Resource Manager.</summary>
        private async Task<string> GetVMprovisioningState(string accessToken, string subscriptionId, string resourceGroup, string vmName)
        {
            string state = "";
            try
            {
                string url = string.Format("https://management.azure.com/subscriptions/{0}/resourceGroups/{1}/providers/Microsoft.ClassicCompute/virtualMachines/{2}?api-version=2016-04-01", subscriptionId, resourceGroup, vmName);
                JObject vm = JObject.Parse(await Get(url, accessToken));
                state = (string)vm["properties"]["provisioningState"];
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetVMprovisioningState", ex.Message);
            }
            return state;
        }

        /// <summary>
        /// Pairs each start of the VM in the last 90 days with the stop or deallocation that
        /// follows it and adds a row (start, end, duration, both correlation ids) to dtdata.
        /// </summary>
        private void GetActivityLogs(InsightsClient client, string subscriptionId, string resourceId)
        {
            try
            {
                DateTime endTime = DateTime.Now;
                DateTime startTime = endTime.AddDays(-90);
                ODataQuery<EventData> query = new ODataQuery<EventData>();
                query.Filter = Microsoft.Azure.Common.OData.FilterString.Generate<EventData>(eventData => eventData.EventTimestamp >= startTime && eventData.EventTimestamp <= endTime && eventData.ResourceId == resourceId);
                client.SubscriptionId = subscriptionId;
                EventData start = null;
                foreach (EventData eventData in Virtual_MachinesDeAllocate(client.Events.List(query)).OrderBy(e => e.EventTimestamp))
                {
                    if (eventData.OperationName.Value.Contains("start"))
                    {
                        if (start == null)
                        {
                            start = eventData;
                        }
                    }
                    else if (start != null)
                    {
                        TimeSpan duration = eventData.EventTimestamp - start.EventTimestamp;
                        dtdata.Rows.Add(start.EventTimestamp.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss"), eventData.EventTimestamp.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss"), duration.Days + ":" + duration.Hours + ":" + duration.Minutes + ":" + duration.Seconds, start.CorrelationId, eventData.CorrelationId);
                        start = null;
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetActivityLogs", ex.Message);
            }
        }
    }

    /// <summary>One page of a Resource Manager list answer: its values and the link to the next page.</summary>
    [JsonObject]
    public class JsonPage<T> : IPage<T>
    {
        [JsonProperty("value")]
        public List<T> Items { get; set; } = new List<T>();
        [JsonProperty("nextLink")]
        public string NextPageLink { get; set; }
        public IEnumerator<T> GetEnumerator() { return Items.GetEnumerator(); }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    /// <summary>Deserializes a JSON text to T (dynamic gives a JSON object).</summary>
    public static class JsonTable<T>
    {
        public static T Deserialize(string json)
        {
            return JsonConvert.DeserializeObject<T>(json);
        }
    }

    /// <summary>The organizations Graph returns for the signed-in tenant.</summary>
    public class RootObject
    {
        public List<Organization> value { get; set; }
    }

    public class Organization
    {
        public string id { get; set; }
        public string displayName { get; set; }
    }

    /// <summary>The extensions of a resource manager VM.</summary>
    public class VMExtension
    {
        public List<ExtensionValue> value { get; set; }
    }

    public class ExtensionValue
    {
        public string id { get; set; }
        public string name { get; set; }
        public ExtensionProperties properties { get; set; }
    }

    public class ExtensionProperties
    {
        public string type { get; set; }
    }

    /// <summary>The parameters of a password reset deployment.</summary>
    public class Paramaters
    {
        public Dictionary<string, string> userName { get; set; }
    }

    /// <summary>One extension of a classic VM.</summary>
    public class VMClassiCExtensionValue
    {
        public string extension { get; set; }
        public VMClassicExtensionParameters parameters { get; set; }
    }

    public class VMClassicExtensionParameters
    {
        public Dictionary<string, string> Public { get; set; }
    }
}
