/*
 * Records who ran the VMAccessAgent extension on classic virtual machines in one subscription and
 * stores each occurrence as a row in a database table. GetClassicVMPassowrd walks hosted services,
 * then deployments, then roles. For each role it reads the classic VM's extensions over the REST
 * API. For each VMAccessAgent extension it pairs resource deployments with activity-log events
 * from GetEventsForResourceProvider and inserts one row per deployment. One database connection is
 * opened before any API call, shared by every insert, and closed in the finally block; Get is a
 * separate bearer-token GET helper that returns a response body as text.
 */
using Microsoft.Azure.Common.OData;
using Microsoft.WindowsAzure.Management.Compute.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite_Collection
{
    public partial class Virtual_Machines : CommonClass
    {
        //ASM -----------------------------------------------------------------------

        public async Task GetClassicVMPassowrd(string accessToken, KeyValuePair<string, string> kvpSubscription)
        {
            CloudServices ObjCloudServices = new CloudServices();
            StringBuilder strQuery = new StringBuilder();
            // The leading comma lets this generation-time value be appended as the last column
            // value after the other values.
            string strACaption = ",";
            strACaption += ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));
            dynamic objConnection = null;
            // Declared outside the loops, so each extension's TryGetValue overwrites it; a missing
            // "UserName" key leaves it null.
            string strUserName = "";
            try
            {
                try
                {
                    // Opened first so every insert in the nested loops reuses the same connection;
                    // if this throws, the finally block sees null and skips Close.
                    objConnection = GetObjectofDatabase(DatabaseName, "GetClassicVMPassowrd");
                    // Item1 is used for the detailed lookup, while Item2 serves as the resource
                    // group in the REST URI, the event query and the stored row.
                    List<Tuple<string, string>> lsthostservice = await ObjCloudServices.GetHostedServices(kvpSubscription.Key, accessToken);
                    foreach (var service in lsthostservice)
                    {
                        HostedServiceGetDetailedResponse dd = ObjCloudServices.GetDetailedHostedServices(kvpSubscription, accessToken, service.Item1);
                        foreach (var deployment in dd.Deployments)
                        {
                            IEnumerable<Microsoft.WindowsAzure.Management.Compute.Models.Role> roles = deployment.Roles.Cast<Microsoft.WindowsAzure.Management.Compute.Models.Role>();
                            // Null entries from the untyped Roles collection are dropped so
                            // RoleName can be read safely.
                            IEnumerable<Microsoft.WindowsAzure.Management.Compute.Models.Role> filteredrols = roles.Where(objRole => objRole != null);
                            foreach (var objRole in filteredrols)
                            {
                                // First throws when no instance has this role name; that exception
                                // reaches the outer catch and ends the rest of this subscription's
                                // processing.
                                RoleInstance objRoleInstance = deployment.RoleInstances.First(roleInsatnce => roleInsatnce.RoleName == objRole.RoleName);
                                strQuery.Clear();
                                string URI = string.Format("/subscriptions/{0}/resourceGroups/{1}/providers/Microsoft.ClassicCompute/virtualMachines/{2}?api-version=2016-04-01",
                                kvpSubscription.Key, service.Item2, objRole.RoleName);

                                var dclsrc = AzureRestApiCall("https://management.azure.com" + URI, accessToken);
                                // Only properties.extensions is used; a response without
                                // "properties" fails on ToString and is caught by the outer
                                // handler.
                                string strproperty = dclsrc["properties"].ToString();
                                dclsrc = JObject.Parse(strproperty);
                                string strextensions = dclsrc["extensions"].ToString();
                                List<VMClassiCExtensionValue> lstvmexpends = JsonConvert.DeserializeObject<List<VMClassiCExtensionValue>>(strextensions);
                                // Exact, case-sensitive match, so only entries named
                                // "VMAccessAgent" produce rows.
                                List<VMClassiCExtensionValue> vmexpends = lstvmexpends.Where(VMAccess => VMAccess.extension == "VMAccessAgent").ToList();
                                // A failure inside this block is logged and the loop moves on to
                                // the next role, keeping rows already inserted.
                                try
                                {
                                    foreach (var e in vmexpends)
                                    {
                                        // Each key/value pair, a deployment together with its
                                        // operation, yields exactly one inserted row.
                                        Dictionary<Microsoft.Azure.Management.Resources.Models.DeploymentExtended, Microsoft.Azure.Management.Resources.Models.DeploymentOperation> dd1 = await GetSubscriptionClassicDeployments(accessToken, kvpSubscription.Key, service.Item2, e.extension);
                                        e.parameters.Public.TryGetValue("UserName", out strUserName);
                                        foreach (var r in dd1)
                                        {
                                            strQuery.Clear();
                                            var objDeploymentExtended = r.Key;
                                            var objDeploymentOperation = r.Value;
                                            // The event window spans the hour before the
                                            // deployment timestamp, for example 09:30 to 10:30 for
                                            // a deployment stamped 10:30.
                                            var startTime = objDeploymentExtended.Properties.Timestamp.AddHours(-1);

                                            // Restricts events to that window and to the resource
                                            // the deployment operation targeted.
                                            var filter = FilterString.Generate<Microsoft.Azure.Insights.Models.EventData>(eventData =>
                                                eventData.EventTimestamp >= startTime &&
                                                eventData.EventTimestamp <= objDeploymentExtended.Properties.Timestamp &&
                                                eventData.ResourceId == objDeploymentOperation.Properties.TargetResource.Id);
                                            var Azureevents = await GetEventsForResourceProvider(filter, kvpSubscription.Key, accessToken);
                                            // With no matching event, evnt is null and the Caller
                                            // value passed on is null.
                                            var evnt = Azureevents.FirstOrDefault();
                                            // Values must follow the order of Fields, then the two
                                            // named columns; the generation time from strACaption
                                            // fills the last one.
                                            strQuery.Append("Insert Into " + TableName + "(" + Fields + ",[Deployment Name],[Status Recorded as on])"
                                            + " Values (");
                                            var strAppend = ReplaceQuoteSqlite(objRole.RoleName) + "," + ReplaceQuoteSqlite(objRoleInstance.PowerState.ToString()) + "," + ReplaceQuoteSqlite("Classic Model") + "," + ReplaceQuoteSqlite(strUserName) +
                                            "," + ReplaceQuoteSqlite(objDeploymentExtended.Properties.ProvisioningState.ToString()) +
                                            "," + ReplaceQuoteSqlite(evnt?.Caller) + "," + ReplaceQuoteSqlite(objDeploymentExtended.Properties.Timestamp.ToString("yyyy-MM-dd HH:mm:ss")) + "," + ReplaceQuoteSqlite(service.Item2) + "," + ReplaceQuoteSqlite(kvpSubscription.Value)
                                            + "," + ReplaceQuoteSqlite(kvpSubscription.Key) + "," + ReplaceQuoteSqlite(objDeploymentExtended.Name);

                                            strQuery.Append(strAppend + strACaption + ")");

                                            // Each row is executed immediately rather than
                                            // batched.
                                            ExecuteQuery(strQuery.ToString(), objConnection, "GetClassicVMPassowrd");
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    LogService.WriteToLog(MODULE_NAME, "GetClassicVMPassowrd", ex.Message.ToString());

                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Catches failures outside the per-role block, which stops processing for the
                    // remaining services of this subscription.
                    LogService.WriteToLog(MODULE_NAME, "GetClassicVMPassowrd - Main", ex.Message.ToString());
                }

            }
            finally
            {

                // Runs on success and on failure, so the connection is closed whenever it was
                // obtained.
                if (objConnection != null)
                    objConnection.Close();

            }
        }

        //ARM     -----------------------------------------------------------------------

        public async Task<List<Microsoft.Azure.Insights.Models.EventData>> GetEventsForResourceProvider(string filter,
       string subscriptionID, string accessToken)
        {
            var odataQuery = new Microsoft.Rest.Azure.OData.ODataQuery<Microsoft.Azure.Insights.Models.EventData>();

            // Returned in all cases, so callers get an empty or partial list instead of an
            // exception.
            List<Microsoft.Azure.Insights.Models.EventData> resultList = new List<Microsoft.Azure.Insights.Models.EventData>();
            try
            {
                Microsoft.Rest.TokenCredentials token = new Microsoft.Rest.TokenCredentials(accessToken);
                var client = new Microsoft.Azure.Insights.InsightsClient(token);
                client.SubscriptionId = subscriptionID;
                odataQuery.Filter = filter;

                // Fetches the first page; further pages are reached through NextPageLink.
                var eventsListResult = await client.Events.ListAsync(odataQuery);
                resultList.AddRange(eventsListResult);
                var nextPageLink = eventsListResult.NextPageLink;
                // Pages are followed until the service returns no next link; ListNext here is a
                // synchronous call.
                while (!string.IsNullOrEmpty(nextPageLink))
                {
                    try
                    {
                        var pageResult = client.Events.ListNext(nextPageLink);
                        resultList.AddRange(pageResult);
                        nextPageLink = pageResult.NextPageLink;
                    }
                    catch (Exception ex)
                    {
                        LogService.WriteToLog(MODULE_NAME, "GetEventsForResourceProvider", ex.Message.ToString());
                        // Ending paging after a failed page keeps the events gathered so far.
                        nextPageLink = null;
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetEventsForResourceProvider - Main", ex.Message.ToString());
            }
            return resultList;
        }
        /// <summary>
        /// Sends an authenticated GET with the access token as a bearer header and returns the
        /// whole body as a string.
        /// </summary>
        public async Task<string> Get(string URI, string accessToken)
        {
            // A new HttpClient is created and disposed for each call.
            using (var client = new HttpClient())
            {
                client.DefaultRequestHeaders.Authorization =
                    new AuthenticationHeaderValue("Bearer", accessToken);

                // The URI is passed through Endpoints.Resolve before the request, and
                // GetStreamAsync throws on a non-success status code.
                using (var stream = await client.GetStreamAsync(AzureSdkStandIn.Endpoints.Resolve(URI)))
                using (var reader = new StreamReader(stream))
                    return await reader.ReadToEndAsync();
            }
        }
    }
}
