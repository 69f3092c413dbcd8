/*
 * Collects role-assignment access data for the virtual machines in one subscription and writes
 * each assignment to the back-end database as its own INSERT. GetVMAcl resets the shared myDT
 * table to five columns, reports progress, then runs the resource-model pass (GetResourceVMAcl)
 * followed by GetClassicGroupVM. For each VM, GetResourceVMAcl clears myDT, lets GetRoleAssignment
 * refill it from a VM-scoped role-assignments URL, and builds one INSERT per row. The row carries
 * the VM's name, status and location, the assignment fields, the resource group, the subscription,
 * a session index and a timestamp. Two lazy iterator helpers filter paged activity-log events by
 * operation name.
 */
using Azure_Management_Suite_Common;
using Microsoft.Azure.Management.Authorization;
using Microsoft.Azure.Management.Compute;
using Microsoft.Azure.Management.Compute.Models;
using Microsoft.Azure.Management.Network;
using Microsoft.Azure.Management.Network.Models;
using Microsoft.Azure.Management.Storage.Models;
using Microsoft.Rest.Azure;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Globalization;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite_Collection
{
    /// <summary>
    ///   The Virtual_Machines CommonClass Class
    /// </summary>
    public partial class Virtual_Machines : CommonClass
    {   
        /// <summary>
        ///    Virtual_Machinesstartstop Function
        /// </summary>
        /// <param name = "objIPage">Paged response from the VM Stop/Start Events from store back end.</param>
        /// <returns>Returns EventData.</returns>
        private IEnumerable <Microsoft.Azure.Insights.Models.EventData> Virtual_Machinesstartstop(IPage <Microsoft.Azure.Insights.Models.EventData> objIPage)
        {
            // The enumerator is walked by hand so the finally block disposes it even if the caller
            // stops early; as an iterator, none of this runs until the result is enumerated.
            var enumerator = objIPage.GetEnumerator();

            try
            {
                while (enumerator.MoveNext())
                {
                    var objEventData = enumerator.Current;
                    var status       = objEventData.OperationName;

                    // Keeps an event when its operation name contains "start", "stop" or
                    // "shutdown" as a case-sensitive substring, so a name such as
                    // "virtualMachines/start/action" matches; events whose name value is null are
                    // skipped.
                    if (((status.Value != null)) && ((status.Value.Contains("start") || status.Value.Contains("stop") || status.Value.Contains("shutdown"))))
                    {
                        yield return objEventData;
                    }
                }
            }
            finally
            {
                enumerator.Dispose();
            }
        }

        /// <summary>
        ///    Virtual_MachinesDeallocate Function
        /// </summary>
        /// <param name = "objIPage">Paged repsonse from the VM Deallocate/Start Operations from store back end.</param>
        /// <returns>Returns EventData.</returns>
        private IEnumerable <Microsoft.Azure.Insights.Models.EventData> Virtual_MachinesDeAllocate(IPage <Microsoft.Azure.Insights.Models.EventData> objIPage)
        {
            var enumerator = objIPage.GetEnumerator();

            try
            {
                while (enumerator.MoveNext())
                {
                    var objEventData = enumerator.Current;
                    var status       = objEventData.OperationName;

                    // Same filter as the start/stop helper, with "deallocate" in place of
                    // "shutdown".
                    if (((status.Value != null)) && ((status.Value.Contains("start") || status.Value.Contains("stop") || status.Value.Contains("deallocate"))))
                    {
                        yield return objEventData;
                    }
                }
            }
            finally
            {
                enumerator.Dispose();
            }
        }

        /// <summary>
        ///    GetVMAcl Function
        /// </summary>
        /// <param name = "accessToken">Represents the secret token used to access the Azure management portal.</param>
        /// <param name = "kvpSubscription">Represents the Azure Subscription ID.</param>
        /// <returns>Returns Task.</returns>
        private async Task GetVMAcl(string accessToken, KeyValuePair <string, string> kvpSubscription)
        {
            try
            {
                // myDT is state shared with GetRoleAssignment: its columns are redefined here so
                // the rows filled later have this five-column shape, and this column order is the
                // order the values appear in each INSERT.
                myDT.Columns.Clear();

                myDT.Columns.Add("Account Name", typeof(string));
                myDT.Columns.Add("Account Type", typeof(string));
                myDT.Columns.Add("Role Assignment Name", typeof(string));
                myDT.Columns.Add("Created by", typeof(string));
                myDT.Columns.Add("Created on", typeof(string));

                await DisplayStatus.AppendProgressStatus("", "Collecting Virtual Machines for the " + kvpSubscription.Value + " Subscription");

                // The resource-model pass runs before GetClassicGroupVM inside one try, so an
                // exception in the first skips the second and is only logged.
                await GetResourceVMAcl(accessToken, kvpSubscription);

                await GetClassicGroupVM(kvpSubscription, accessToken);
            }
            catch (Exception ex)
            {
                // Failures are logged under the name "GetAccessControlList" and not rethrown, so
                // the caller carries on.
                LogService.WriteToLog(MODULE_NAME, "GetAccessControlList", new[] { ex.Message });
            }
        }

        /// <summary>
        ///    GetClassicVMAcl Function
        /// </summary>
        /// <param name = "subscriptionID">Represents the Azure Subscription ID.</param>
        /// <param name = "accessToken">Represents the secret token used to access the Azure management portal.</param>
        /// <returns>Returns Task.</returns>
        private async Task GetClassicVMAcl(string subscriptionID, string accessToken)
        {
            try
            {
                // Builds an authorization client from the bearer token and scopes it to the
                // subscription before listing classic administrators with api-version
                // "2015-06-01".
                var cloudCredentials                 = new Microsoft.Rest.TokenCredentials(accessToken);
                var objAuthorizationManagementClient = new AuthorizationManagementClient(cloudCredentials);

                objAuthorizationManagementClient.SubscriptionId = subscriptionID;

                var objRoleAssignment = await objAuthorizationManagementClient.ClassicAdministrators.ListWithHttpMessagesAsync("2015-06-01");

                foreach (var objClassAdmin in objRoleAssignment.Body)
                {
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        ///    GetResourceVMAcl Function
        /// </summary>
        /// <param name = "accessToken">Represents the secret token used to access the Azure management portal.</param>
        /// <param name = "strSubscriptionId">Represents the Azure Subscription ID.</param>
        /// <returns>Returns Task.</returns>
        private async Task GetResourceVMAcl(string accessToken, KeyValuePair <string, string> strSubscriptionId)
        {
            var sbQuery          = new StringBuilder();
            dynamic getResource  = null;
            var strResourceGroup = "";
            var strVmStatus      = "";

            try
            {
                // getResource is a database object fetched by name; the finally block passes it to
                // ExecuteDisposeQuery whether or not later steps fail.
                getResource = GetObjectofDatabase(DatabaseName, "GetResourceVMACL");

                // Role definitions are fetched once per subscription, before the per-VM loop
                // begins.
                await GetRoleDefinitions(accessToken, strSubscriptionId.Key);

                var sessionIndex = string.Empty;

                // Builds the suffix appended to every INSERT. The SQL branch round-trips
                // Generatedon through a current-culture string and emits it in single quotes as
                // invariant "yyyy-MM-ddTHH:mm:ss". The SQLite branch passes the "yyyy-MM-dd
                // HH:mm:ss" text through ReplaceQuoteSqlite.
                if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    var recorded = Generatedon.ToString("yyyy-MM-dd HH:mm:ss");
                    var date     = Convert.ToDateTime(recorded, CultureInfo.CurrentCulture.DateTimeFormat);

                    sessionIndex = "," + SessionIndex + ",'" + date.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                }
                else
                {
                    sessionIndex = "," + SessionIndex + "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));
                }

                new Microsoft.Rest.TokenCredentials(accessToken);

                var objIpagevms = await GetVMs(accessToken, strSubscriptionId.Key);

                foreach (var objvm in objIpagevms)
                {
                    {
                        // The resource group is parsed from the VM's resource ID, and the VM
                        // status comes from a separate call made once per VM.
                        strResourceGroup = GetDetailsFromID("resourceGroups", objvm.Id);
                        strVmStatus      = GetVMstatus(strSubscriptionId.Key, strResourceGroup, objvm.Name, accessToken);

                        // Rows are cleared per VM so that only this VM's assignments, refilled by
                        // GetRoleAssignment, are written in the loop below.
                        myDT.Rows.Clear();

                        // The role-assignment query is scoped to the single VM resource, with the
                        // resource group lowercased and api-version 2015-07-01.
                        string url = string.Format("https://management.azure.com//subscriptions/{0}/resourceGroups/{1}/providers/Microsoft.Compute/virtualMachines/{2}/providers/Microsoft.Authorization/roleassignments?api-version=2015-07-01", strSubscriptionId.Key, strResourceGroup.ToLower(), objvm.Name);

                        var strReqData = string.Empty;

                        await GetRoleAssignment(url, accessToken);

                        foreach (DataRow dr in myDT.Rows)
                        {
                            sbQuery.Clear();
                            sbQuery.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");

                            var strField = "";

                            // Each cell of the row becomes a quoted value: DBNull is turned into
                            // an empty string, values are comma-joined, and the trailing comma is
                            // trimmed afterwards.
                            foreach (var findField in dr.ItemArray)
                            {
                                var dataFeild = "";

                                if (findField is DBNull)
                                {
                                    dataFeild = "";
                                }
                                else
                                {
                                    dataFeild = findField.ToString();
                                }

                                strField = strField + ReplaceQuoteSqlite(dataFeild) + ",";
                            }

                            strField  = strField.TrimEnd(',');
                            // Value order is VM name, status, location, the literal "Resource
                            // Model", the five role fields, resource group, then the subscription
                            // pair's Value and Key. This order has to line up with the column list
                            // in Fields.
                            strReqData = string.Format("{0},{1},{2},{3},{4},{5},{6},{7}", ReplaceQuoteSqlite(objvm.Name), ReplaceQuoteSqlite(strVmStatus), ReplaceQuoteSqlite(objvm.Location), ReplaceQuoteSqlite("Resource Model"), strField, ReplaceQuoteSqlite(strResourceGroup), ReplaceQuoteSqlite(strSubscriptionId.Value), ReplaceQuoteSqlite(strSubscriptionId.Key));

                            sbQuery.Append(strReqData + sessionIndex + ")");
                            // One INSERT is executed per role-assignment row, so a VM with no
                            // assignments writes nothing.
                            ExecuteQuery(sbQuery.ToString(), getResource, "GetResourceGroupVM");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetResourceVMAcl", new[] { ex.Message });
            }
            finally
            {
                // The database object is released here on both the success and the failure path.
                ExecuteDisposeQuery(getResource, "GetResourceVMAcl");
            }
        }
    }
}
