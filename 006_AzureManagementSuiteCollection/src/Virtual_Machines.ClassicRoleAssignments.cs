/*
 * Collects role assignments for classic virtual machines and stores one database row per
 * assignment. GetRoleDefinitions has to run first with the same token, because GetRoleAssignment
 * turns a role definition id into a role name only through the list it fills. GetClassicGroupVM
 * walks hosted services, their deployments and roles, and calls GetRoleAssignment for each role.
 * That call fills the shared table myDT, and every row of that table becomes an insert sent
 * through one database handle that is opened at the start and disposed at the end. Each method
 * logs its errors instead of throwing them.
 */
using Microsoft.WindowsAzure.Management.Compute;
using Microsoft.WindowsAzure.Management.Compute.Models;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite_Collection
{
    public partial class Virtual_Machines : CommonClass
    {
        public async Task GetClassicGroupVM(KeyValuePair<string, string> strSubscriptionId, string accessToken)
        {
            StringBuilder strExecuteQueryAcl = new StringBuilder();
            CloudServices objCloudService = new CloudServices();
            string strCurrentStatus = "";
            dynamic oTxns = null;
            try
            {
                string strGeneratedOn = "";
                DateTime dtGeneratedOnDateTime;
                string strStatusDate = "";

                strStatusDate = string.Empty;
                // Every insert ends with a suffix that holds the session index and the snapshot
                // time. For SQLite the time is parsed back into a DateTime and written in quotes
                // in the current culture's default text form. Other backends get the fixed
                // yyyy-MM-dd HH:mm:ss text passed through ReplaceQuoteSqlite.
                if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQLite)
                {
                    strGeneratedOn = this.Generatedon.ToString("yyyy-MM-dd HH:mm:ss");
                    dtGeneratedOnDateTime = Convert.ToDateTime(strGeneratedOn, System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat);
                    strStatusDate = "," + SessionIndex + ",'" + dtGeneratedOnDateTime + "'";
                }
                else
                {
                    strStatusDate = "," + SessionIndex + "," + ReplaceQuoteSqlite(this.Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));
                }

                // Every insert below shares this handle, and the finally block releases it even
                // when a lookup fails partway through the walk.
                oTxns = GetObjectofDatabase(DatabaseName, "GetClassicVMAcl");

                // Item1 is the name passed to the detail lookup. Item2 is lower-cased to serve as
                // the resource group in the assignment URI and is stored unchanged in each row.
                List<Tuple<string, string>> hostedServices = await objCloudService.GetHostedServices(strSubscriptionId.Key, accessToken);

                // The above code is used to get the list of services in the Subscriptions
                foreach (var service in hostedServices)
                {
                    HostedServiceGetDetailedResponse hostedService = objCloudService.GetDetailedHostedServices(strSubscriptionId, accessToken, service.Item1);
                    foreach (var deployment in hostedService.Deployments)
                    {
                        // Roles whose RoleType is null are skipped.
                        IEnumerable<Role> virtualMachines = deployment.Roles.Cast<Role>().Where(objRole => objRole.RoleType != null);
                        foreach (var role in virtualMachines)
                        {
                            // myDT is shared with GetRoleAssignment, so it is emptied before each
                            // call. Without this, assignments from earlier roles would be inserted
                            // again under this role.
                            strExecuteQueryAcl.Clear();
                            myDT.Rows.Clear();
                            // First throws when no instance carries this role name. The outer
                            // catch then ends the walk over all remaining services.
                            RoleInstance instance = deployment.RoleInstances.First(objIntance => objIntance.RoleName == role.RoleName);
                            strCurrentStatus = instance.PowerState.ToString();
                            string strRoleAssignmentURI = $"https://management.azure.com//subscriptions/{strSubscriptionId.Key}/resourceGroups/{service.Item2.ToLower()}/providers/Microsoft.ClassicCompute/virtualMachines/{role.RoleName}/providers/Microsoft.Authorization/roleassignments?api-version=2015-07-01";

                            // The returned string is ignored; the result of this call is the rows
                            // it leaves in myDT.
                            await GetRoleAssignment(strRoleAssignmentURI, accessToken);

                            if (myDT.Rows.Count > 0)
                            {
                                foreach (DataRow drDetails in myDT.Rows)
                                {
                                    strExecuteQueryAcl.Clear();
                                    // The column order of Fields has to match the value order
                                    // built below, followed by the two status columns.
                                    strExecuteQueryAcl.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");

                                    string strValue = "";
                                    // The row's cells go into the statement in table order, and
                                    // DBNull cells become empty strings before quoting.
                                    foreach (var item in drDetails.ItemArray)
                                    {
                                        string strItem = "";
                                        if (item is DBNull)
                                            strItem = "";
                                        else
                                            strItem = item.ToString();
                                        strValue += ReplaceQuoteSqlite(strItem) + ",";
                                    }
                                    strValue = strValue.TrimEnd(',');
                                    // Values in order: role name, power state, service location,
                                    // the literal Classic Model, the five assignment cells,
                                    // service Item2, subscription Value and subscription Key. The
                                    // session suffix follows them.
                                    string strAclVal = $"{ReplaceQuoteSqlite(role.RoleName)},{ReplaceQuoteSqlite(strCurrentStatus)},{ReplaceQuoteSqlite(hostedService.Properties.Location)},{ReplaceQuoteSqlite("Classic Model")},{strValue},{ReplaceQuoteSqlite(service.Item2)},{ReplaceQuoteSqlite(strSubscriptionId.Value)},{ReplaceQuoteSqlite(strSubscriptionId.Key)}";
                                    strExecuteQueryAcl.Append(strAclVal + strStatusDate + ")");

                                    ExecuteQuery(strExecuteQueryAcl.ToString(), oTxns, "GetClassicVMAcl");
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // The inner exception's message is logged when one exists, otherwise the outer
                // one.
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(MODULE_NAME, "GetClassicGroupVM", (ex.InnerException ?? ex).Message);
            }
            finally
            {
                ExecuteDisposeQuery(oTxns, "GetClassicGroupVM");
                strExecuteQueryAcl.Clear();
            }
        }

        public async Task GetRoleDefinitions(string accessToken, string subscriptionId)
        {
            try
            {
                // Each call replaces the list, so it holds only the definitions of the last
                // subscription requested. After an error it keeps the pages read before the
                // failure.
                RoleDefinitionList = new List<Microsoft.Azure.Management.Authorization.Models.RoleDefinition>();
                Microsoft.Rest.TokenCredentials objNew = new Microsoft.Rest.TokenCredentials(accessToken);
                Microsoft.Azure.Management.Authorization.AuthorizationManagementClient objRole = new Microsoft.Azure.Management.Authorization.AuthorizationManagementClient(objNew);
                objRole.SubscriptionId = subscriptionId;
                var objRoleDef = await objRole.RoleDefinitions.ListWithHttpMessagesAsync("/subscriptions/" + subscriptionId + "");
                RoleDefinitionList.AddRange(objRoleDef.Body);
                // The first call returns one page, and further pages are fetched through
                // NextPageLink until the link comes back null or empty.
                while (!string.IsNullOrEmpty(objRoleDef.Body.NextPageLink))
                {
                    objRoleDef = await objRole.RoleDefinitions.ListNextWithHttpMessagesAsync(objRoleDef.Body.NextPageLink);
                    RoleDefinitionList.AddRange(objRoleDef.Body);
                }
            }
            catch (Exception ex)
            {
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(MODULE_NAME, "GetRoleDefinitions", ex.Message);
            }
        }

        /// <summary>
        /// Appends one row to myDT per assignment in the response. Cells: 0
        /// principal name or raw id, 1 second name value or empty, 2 role name, 3 creator, 4
        /// creation time. An error stops the loop, leaving only rows added before it. The returned
        /// string is always empty.
        /// </summary>
        public async Task<string> GetRoleAssignment(string strRoleAssignmentURI, string accessToken)
        {
            string strPrincipalId = "";
            JObject jsonRoleAssignment;
            string strCreatedOn = string.Empty;
            try
            {
                jsonRoleAssignment = AzureRestApiCall(strRoleAssignmentURI, accessToken);
                // Each element of the value array is one assignment, and its fields sit under
                // properties.
                JArray jArroleAssignment = (JArray)jsonRoleAssignment["value"];
                foreach (var item in jArroleAssignment)
                {
                    JToken objProperty = item["properties"];
                    DataRow roleassingment = myDT.NewRow();

                    // The principal id is resolved to a directory name pair. When no match is
                    // found, the raw id is kept and the second cell is left empty.
                    Tuple<string, string> lstdirectoryObjectPrincipleName = await GetobjectNameFromId(clientId, redirectClientUri, strTenantName, objProperty["principalId"].ToString());
                    if (lstdirectoryObjectPrincipleName == null)
                    {
                        roleassingment[0] = objProperty["principalId"].ToString();
                        roleassingment[1] = "";
                    }
                    else
                    {
                        roleassingment[0] = lstdirectoryObjectPrincipleName.Item1;
                        roleassingment[1] = lstdirectoryObjectPrincipleName.Item2;
                    }

                    // The value taken from roleDefinitionId is compared with each definition's
                    // Name. When nothing matches, cell 2 is never assigned.
                    string strRoleDefinition = GetDetailsFromID("roleDefinitions", objProperty["roleDefinitionId"].ToString());


                    Microsoft.Azure.Management.Authorization.Models.RoleDefinition objDefition = RoleDefinitionList.FirstOrDefault(p => p.Name == strRoleDefinition);
                    if (objDefition != null)
                        roleassingment[2] = objDefition.Properties.RoleName;

                    // Only the first name of the creator's pair is used, and the raw createdBy id
                    // is the fallback.
                    Tuple<string, string> lstdirectoryObjectCretedBy = await GetobjectNameFromId(clientId, redirectClientUri, strTenantName, objProperty["createdBy"].ToString());
                    if (lstdirectoryObjectCretedBy == null)
                    {
                        roleassingment[3] = objProperty["createdBy"].ToString();
                    }
                    else
                    {
                        roleassingment[3] = lstdirectoryObjectCretedBy.Item1;
                    }

                    // The service timestamp is parsed and rewritten in the fixed yyyy-MM-dd
                    // HH:mm:ss pattern, so stored times share one text form. A value that cannot
                    // be parsed throws, which ends the loop.
                    DateTime dcreatedOn = Convert.ToDateTime(objProperty["createdOn"].ToString());
                    strCreatedOn = dcreatedOn.ToString("yyyy-MM-dd HH:mm:ss");
                    roleassingment[4] = strCreatedOn;

                    myDT.Rows.Add(roleassingment);
                }
            }
            catch (Exception ex)
            {
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(MODULE_NAME, "GetRoleAssignment", ex.Message);
            }
            finally
            {
                jsonRoleAssignment = null;
            }
            return strPrincipalId;
        }
    }
}
