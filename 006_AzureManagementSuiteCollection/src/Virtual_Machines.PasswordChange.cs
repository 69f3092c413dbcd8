/*
 * Writes one database row for each deployment that ran a VMAccessAgent extension on a VM in one
 * subscription. GetResourceGroupVMPassowrd lists the subscription's VMs and reads each VM's
 * extensions over REST. For every VMAccessAgent extension, it looks up the deployments in the VM's
 * resource group that are named after that extension. For each deployment, it takes the user name
 * from the deployment parameters and the caller from the activity log, then inserts a row. One
 * database context is opened first, shared by every insert, and closed in the finally block.
 */
using Microsoft.Azure;
using Microsoft.Azure.Insights;
using Microsoft.Azure.Management.Compute;
using Microsoft.Azure.Management.Compute.Models;
using Microsoft.Azure.Management.Network;
using Microsoft.Azure.Management.Resources;
using Microsoft.Azure.Management.Resources.Models;
using Microsoft.IdentityModel.Clients.ActiveDirectory;
using Microsoft.Rest;
using Microsoft.Rest.Azure;
using Microsoft.Rest.Azure.OData;
using Microsoft.WindowsAzure.Management.Compute;
using Microsoft.WindowsAzure.Management.Compute.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RestSharp;
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;
using Pelvera.Enterprise.Services.Logging;
using Microsoft.CSharp.RuntimeBinder;
using System.Linq.Expressions;

namespace Azure_Management_Suite_Collection
{
    public partial class Virtual_Machines : CommonClass
    {
        #region ARM

        /// <summary>
        /// Nothing is returned; results reach only the table named by TableName.
        /// kvpSubscription.Key is the subscription id passed to every API call, while Value is only
        /// written into each row.
        /// </summary>
        public async Task GetResourceGroupVMPassowrd(string accessToken, KeyValuePair<string, string> kvpSubscription)
        {
            IPage<Microsoft.Azure.Management.Compute.Models.VirtualMachine> VMs = null;
            StringBuilder sb = new StringBuilder();
            dynamic Context = null;

            string responseString = "";
            string strResourceGroup = "";
            // Captured once, so every row from this run carries the same Status Recorded as on
            // value; the leading comma places it after the eleven mapped values.
            string ExecuteTime = "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));
            try
            {
                Context = GetObjectofDatabase(DatabaseName, "GetResourceGroupVMPassowrd");
                VMs = await GetVMs(accessToken, kvpSubscription.Key);
                foreach (Microsoft.Azure.Management.Compute.Models.VirtualMachine vmobj in VMs)
                {
                    // An ARM resource id begins with "/subscriptions/", so appending it to the
                    // management host gives this VM's extensions endpoint.
                    string extensionURL = string.Format("{0}{1}/Extensions?api-version=2016-03-30", "https://management.azure.com", vmobj.Id);
                    // The resource group is parsed from the VM id, then reused for the status
                    // lookup, the deployment lookup and the row.
                    strResourceGroup = GetDetailsFromID("resourceGroups", vmobj.Id);
                    string vmStatus = GetVMstatus(kvpSubscription.Key, strResourceGroup, vmobj.Name, accessToken);


                    responseString = await Get(extensionURL, accessToken);
                    VMExtension vMExtension = JsonConvert.DeserializeObject<VMExtension>(responseString);

                    List<ExtensionValue> lstextensionValues;
                    // Only VMAccessAgent extensions are kept, so a VM without one adds no rows.
                    lstextensionValues = vMExtension.value.Where(p => p.properties.type == "VMAccessAgent").ToList();
                    foreach (ExtensionValue ser in lstextensionValues)
                    {

                        // Deployments are matched by the extension's name, and each one returned
                        // produces one inserted row.
                        List<Microsoft.Azure.Management.Resources.Models.DeploymentExtended> lstDepExtendedVM = await GetSubscriptionDeployments(accessToken, kvpSubscription.Key, strResourceGroup, ser.name);
                        foreach (Microsoft.Azure.Management.Resources.Models.DeploymentExtended deploy in lstDepExtendedVM)
                        {
                            sb.Clear();
                            sb.Append("Insert Into " + TableName + "(" + Fields + ",[Deployment Name],[Status Recorded as on]) Values (");
                            // The first ten placeholders must line up with the columns in Fields,
                            // {10} fills Deployment Name and ExecuteTime supplies the final
                            // column.
                            string SQLMapping = "{0},{1},{2},{3},{4},{5},{6},{7},{8},{9},{10}";
                            DeploymentOperationsListResult deploymentOperationsList = await GetSubscriptionDeploymentsOperation(accessToken, kvpSubscription.Key, strResourceGroup, deploy);
                            Microsoft.Azure.Management.Resources.Models.DeploymentOperation objDeploymentOperation = deploymentOperationsList.Operations.FirstOrDefault(p => p.Properties.TargetResource.Id == ser.id);



                            Paramaters param_userName = JsonConvert.DeserializeObject<Paramaters>(deploy.Properties.Parameters);
                            // Hereafter, we get username
                            string userName;
                            // When the parameters hold no "value" entry, TryGetValue leaves
                            // userName null.
                            param_userName.userName.TryGetValue("value", out userName);

                            DateTime startTime = deploy.Properties.Timestamp.AddHours(-1);
                            Expression<Func<Microsoft.Azure.Insights.Models.EventData, bool>> filter =
                            eventData => eventData.EventTimestamp >= startTime && eventData.EventTimestamp <= deploy.Properties.Timestamp && eventData.ResourceId == ser.id;
                            // The expression is turned into an OData filter string, so the
                            // activity log service applies the filter instead of this code
                            // filtering locally.
                            string strFilterString = Microsoft.Azure.Common.OData.FilterString.Generate(filter);

                            // following code Filter the Logs with ResourceID, so that the Logs Query gets limted
                            // Hereafter, we get Logs:
                            List<Microsoft.Azure.Insights.Models.EventData> lstActivityLogs = await GetEventsForResourceProvider(strFilterString, kvpSubscription.Key, accessToken);
                            // The log query is limited to this extension's resource id and the
                            // hour ending at the deployment timestamp; with no event found the
                            // row is still written, its caller left empty.
                            Microsoft.Azure.Insights.Models.EventData dt = lstActivityLogs.FirstOrDefault();

                            string whereClause1 = string.Format(SQLMapping,
                             ReplaceQuoteSqlite(vmobj.Name),
                             ReplaceQuoteSqlite(vmStatus),
                             ReplaceQuoteSqlite("Resource Model"),
                             ReplaceQuoteSqlite(userName),
                             ReplaceQuoteSqlite(deploy.Properties.ProvisioningState),
                             ReplaceQuoteSqlite(dt?.Caller),
                             ReplaceQuoteSqlite(deploy.Properties.Timestamp.ToString("yyyy-MM-dd HH:mm:ss")),
                             ReplaceQuoteSqlite(strResourceGroup),
                             ReplaceQuoteSqlite(kvpSubscription.Value),
                             ReplaceQuoteSqlite(kvpSubscription.Key),
                             ReplaceQuoteSqlite(deploy.Name)
                             );
                            sb.Append(whereClause1 + ExecuteTime + ")");
                            // Each deployment is inserted by its own call through the shared
                            // context.
                            ExecuteQuery(sb.ToString(), Context, "GetResourceGroupVMPassowrd");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Only the message is logged; rows inserted before the failure remain, and every
                // later VM, extension and deployment is skipped.
                LogService.WriteToLog(MODULE_NAME, "GetResourceGroupVMPassowrd", new string[]{
                    ex.Message
                });
            }
            finally
            {
                // Context stays null if GetObjectofDatabase threw, and because it is dynamic,
                // calling Close on null would throw a runtime binder exception from the finally
                // block.
                if (Context != null)
                {
                    Context.Close();
                }
            }
        }

        #endregion ARM
    }
}
