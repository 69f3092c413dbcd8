using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Data.SqlClient;
using System.Data.SQLite;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using Azure_Management_Suite_Common;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite_Collection
{
    /// <summary>
    /// Collects the daily usage of every subscription in the selected date range, prices it with
    /// the subscription's rate card, stores one row per usage in MainTableName and one row per
    /// resource (its usage summed) in TableName. Both tables hold only the last collection.
    /// </summary>
    public class CostAnalysisReport : CommonClass
    {
        public const string MODULE_NAME = "Cost Analysis - Collection";

        public string clientId;
        public string clientSecret;
        public Uri redirectClientUri;
        public string strTenantName;
        public string DatabaseName;
        public string TableName;
        public string MainTableName;
        public string ReportName { get; set; }
        public string TabName { get; set; }
        public CostAnalysisInput objCostAnalysisInput;

        public async Task PrepareReport()
        {
            object connection = null;
            try
            {
                ZapQuery(MainTableName, DatabaseName, "CostAnalysisReport");
                ZapQuery(TableName, DatabaseName, "CostAnalysisReport");
                string accessToken = await GetAccessToken(clientId, redirectClientUri, strTenantName, false);
                await DisplayStatus.AppendProgressStatus("", "Enumerating Subscription Details...");
                Dictionary<string, string> subscriptions = await GetSubscriptions(accessToken);
                connection = GetObjectofDatabase(DatabaseName, "CostAnalysisReport");
                string dateRange = objCostAnalysisInput.StartDate.ToString("yyyy-MM-dd") + " - " + objCostAnalysisInput.EndDate.ToString("yyyy-MM-dd");
                foreach (KeyValuePair<string, string> subscription in subscriptions)
                {
                    await DisplayStatus.AppendProgressStatus("", "Collecting the usage details for the " + subscription.Value + " Subscription");
                    List<CostAnalysisFields> usages = await GetUsageDetails(subscription, accessToken);
                    foreach (CostAnalysisFields usage in usages)
                    {
                        Insert(MainTableName, "[Resource Name],[Resource Type],[Resource URI],[Resource Group Name],[Meter Name],[Meter Id],[Meter Rates],[Quantity],[Bill Usage],[Bill Date],[Unit],[Subscription Name],[Subscription Id]", connection,
                            usage.strResourceName, usage.strResourceType, usage.strResourceURI, usage.strResourceGroup, usage.MeterName, usage.strMeterId, usage.MeterRates, usage.UsageQuantiy,
                            usage.UsageValue, usage.dtTime, usage.Units, usage.strSubscriptionName, usage.strSubscriptionId);
                    }
                    foreach (IGrouping<string, CostAnalysisFields> resource in usages.GroupBy(u => u.strResourceURI))
                    {
                        CostAnalysisFields first = resource.First();
                        Insert(TableName, "[Resource Name],[Resource Type],[Resource URI],[Resource Group Name],[Meter Name's],[Meter Id's],[Bill Usage],[Bill Date Range],[Subscription Name],[Subscription Id]", connection,
                            first.strResourceName, first.strResourceType, first.strResourceURI, first.strResourceGroup,
                            string.Join(",", resource.Select(u => u.MeterName).Distinct()), string.Join(",", resource.Select(u => u.strMeterId).Distinct()),
                            Math.Round(resource.Sum(u => u.UsageValue), 2), dateRange, first.strSubscriptionName, first.strSubscriptionId);
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "PrepareReport", ex.Message);
            }
            finally
            {
                ExecuteDisposeQuery(connection, "CostAnalysisReport");
            }
        }

        /// <summary>Stores one row in the table, its values as parameters (null as empty text); a failure is logged.</summary>
        private void Insert(string table, string columns, object connection, params object[] values)
        {
            try
            {
                string query = "Insert Into " + table + "(" + columns + ") Values (" + string.Join(",", values.Select((v, i) => "@p" + i)) + ")";
                using (DbCommand command = Common.BackEndDatabase == Common.DatabaseOption.SQLite
                    ? (DbCommand)new SQLiteCommand(query, (SQLiteConnection)connection)
                    : new SqlCommand(query, (SqlConnection)connection))
                {
                    for (int i = 0; i < values.Length; i++)
                    {
                        DbParameter parameter = command.CreateParameter();
                        parameter.ParameterName = "@p" + i;
                        parameter.Value = values[i] ?? "";
                        command.Parameters.Add(parameter);
                    }
                    command.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "Insert", ex.Message);
            }
        }

        /// <summary>
        /// The daily usage aggregates of the subscription between the start and end date, each
        /// priced with the first rate of its meter in the rate card.
        /// </summary>
        private async Task<List<CostAnalysisFields>> GetUsageDetails(KeyValuePair<string, string> subscription, string accessToken)
        {
            List<CostAnalysisFields> usages = new List<CostAnalysisFields>();
            Virtual_Machines rest = new Virtual_Machines();
            try
            {
                JObject rateCard = JObject.Parse(await rest.Get(string.Format("https://management.azure.com/subscriptions/{0}/providers/Microsoft.Commerce/RateCard?api-version=2015-06-01-preview&$filter=OfferDurableId eq 'MS-AZR-0003P' and Currency eq 'USD' and Locale eq 'en-US' and RegionInfo eq 'US'", subscription.Key), accessToken));
                Dictionary<string, double> rates = rateCard["Meters"].ToDictionary(m => (string)m["MeterId"], m => m["MeterRates"].Children<JProperty>().Select(r => (double)r.Value).FirstOrDefault());
                string url = string.Format("https://management.azure.com/subscriptions/{0}/providers/Microsoft.Commerce/UsageAggregates?api-version=2015-06-01-preview&reportedStartTime={1}&reportedEndTime={2}&aggregationGranularity=Daily&showDetails=true",
                    subscription.Key, Uri.EscapeDataString(objCostAnalysisInput.StartDate.ToString("yyyy-MM-ddT00:00:00+00:00")), Uri.EscapeDataString(objCostAnalysisInput.EndDate.ToString("yyyy-MM-ddT00:00:00+00:00")));
                while (!string.IsNullOrEmpty(url))
                {
                    JObject page = JObject.Parse(await rest.Get(url, accessToken));
                    UsagePayload payload = page.ToObject<UsagePayload>();
                    foreach (UsageAggregate usage in payload.value)
                    {
                        InstanceDataType instance = JsonConvert.DeserializeObject<InstanceDataType>(usage.properties.instanceData ?? "{}");
                        string resourceUri = instance != null && instance.MicrosoftResources != null ? instance.MicrosoftResources.resourceUri : "";
                        double rate;
                        rates.TryGetValue(usage.properties.meterId, out rate);
                        usages.Add(new CostAnalysisFields
                        {
                            strSubscriptionName = subscription.Value,
                            strSubscriptionId = subscription.Key,
                            strResourceGroup = GetDetailsFromID("resourceGroups", resourceUri),
                            strResourceName = resourceUri.Substring(resourceUri.LastIndexOf('/') + 1),
                            strResourceType = usage.properties.meterCategory,
                            strResourceURI = resourceUri,
                            MeterName = usage.properties.meterName,
                            strMeterId = usage.properties.meterId,
                            UsageQuantiy = usage.properties.quantity,
                            MeterRates = rate,
                            UsageValue = usage.properties.quantity * rate,
                            dtTime = DateTime.Parse(usage.properties.usageStartTime, CultureInfo.InvariantCulture).ToString("yyyy-MM-dd HH:mm:ss"),
                            Units = usage.properties.unit
                        });
                    }
                    url = (string)page["nextLink"];
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetUsageDetails", ex.Message);
            }
            return usages;
        }
    }
}
