/*
 * Collects the virtual machines of one subscription and writes one row per machine into the
 * configured back-end database, either SQLite or SQL Server. GetUsageTimeReports posts a progress
 * message, then runs the classic collection and after it the resource-group collection, one at a
 * time. GetClassicGroupVM walks hosted services, then their deployments, then their roles, and
 * inserts one statement per role. GetDeploymentResourceOperation searches a resource group's
 * deployments for an operation on a named resource and returns that deployment's first output
 * value, or null. Exceptions raised inside each method's try blocks are logged rather than
 * rethrown.
 */
namespace Azure_Management_Suite_Collection
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.SQLite;
    using System.Data.SqlClient;
    using System.Linq;
    using System.Net.Http;
    using System.Net.Http.Headers;
    using System.Text;
    using System.Threading;
    using System.Threading.Tasks;

    using Azure_Management_Suite_Common;

    using Microsoft.Azure;
    using Microsoft.Azure.Management.Compute;
    using Microsoft.Azure.Management.Network;
    using Microsoft.Azure.Management.Resources;
    using Microsoft.Azure.Management.Resources.Models;
    using Microsoft.WindowsAzure.Management.Compute.Models;

    using Newtonsoft.Json.Linq;

    using Pelvera.Enterprise.Services.Logging;

    /// <summary>
    /// This class contains information about VMs for classic and ARM vms for all subscriptions provided
    /// </summary>
    /// <what>Azure management suite vm collector class</what>
    /// <how>Using classic and ARM functions, we can call and populate all virtual machine that exists for all provided subscription</how>
    /// -----------------------------------------------------------------------------------------------------------------------------------------------------------------
    public partial class Virtual_Machines : CommonClass
    {
        /// <summary>
        /// This method inserts all information of classic VMs to database
        /// </summary>
        /// <param name="accessToken">Access Token contains classic autentication for vm collections</param>
        /// <param name="strSubscriptionId">List of Subscription ids</param>
        /// <returns>Result</returns>
        private async Task GetClassicGroupVM(string accessToken, KeyValuePair<string, string> strSubscriptionId)
        {
            // Only one of the two connections gets opened, chosen by Common.BackEndDatabase. The
            // other stays null, and the finally block closes only the matching one.
            SqlConnection sqlObject = null;
            StringBuilder objSQLScript = new StringBuilder();
            SQLiteConnection objSQLiteConnection = null;
            CloudServices objCloudServices = new CloudServices();

            List<Tuple<string, string>> lstHostedService;
            Tuple<string, string> tplHostedService;
            HostedServiceGetDetailedResponse objHostedServiceGetDetailedResponse;

            string strPowerState = "";
            string strProvisioningStatus = "";

            try
            {
                // Built once because the session index and generation time are the same for every
                // row. It supplies the values for the two extra columns named on the Insert line,
                // with the time formatted as yyyy-MM-dd HH:mm:ss.
                string strParams = "," + this.SessionIndex + "," + this.ReplaceQuoteSqlite(this.Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));

                // If BackEndDatabase is neither option, no connection is opened and both execute
                // branches below are skipped, so the loops still fetch data but write nothing.
                if (Common.BackEndDatabase.Equals(Common.DatabaseOption.SQLite))
                {
                    Common.OpenSQLiteConnection(DatabaseName, "GetResourceGroupVM", out objSQLiteConnection);
                }
                else if (Common.BackEndDatabase.Equals(Common.DatabaseOption.SQL))
                {
                    Common.OpenSQLConnection(DatabaseName, out sqlObject, "GetResourceGroupVM");
                }

                // Item1 of each tuple identifies the service for the detail lookup. Item2 is
                // passed to GetVMprovisioningState and inserted as the seventh value.
                List<Tuple<string, string>> objHostedServiceList = await objCloudServices.GetHostedServices(strSubscriptionId.Key, accessToken);

                lstHostedService = objHostedServiceList;

                foreach (Tuple<string, string> tpl in lstHostedService)
                {
                    tplHostedService = tpl;
                    // This call is synchronous and takes the whole key/value pair, whereas
                    // GetHostedServices was given only the key.
                    objHostedServiceGetDetailedResponse = objCloudServices.GetDetailedHostedServices(strSubscriptionId, accessToken, tpl.Item1);

                    foreach (HostedServiceGetDetailedResponse.Deployment objHostedServiceGetDetailedResponse1 in objHostedServiceGetDetailedResponse.Deployments)
                    {
                        // Cast followed by the null filter means null entries in Roles are skipped
                        // rather than dereferenced.
                        foreach (Role objRole in objHostedServiceGetDetailedResponse1.Roles.Cast<Role>().Where(objRole => !ReferenceEquals(objRole, null)))
                        {
                            // The break leaves only this deployment's role loop. The deployment
                            // and hosted-service loops keep running, and each next deployment
                            // stops again at its first role, so cancellation stops inserts but not
                            // the remaining fetches.
                            if (DisplayStatus.IsCanceled)
                                break;

                            // The builder is reused for every row; without clearing it, each
                            // Insert would carry all earlier statements with it.
                            objSQLScript.Clear();

                            // First throws when no instance matches the role name. The outer catch
                            // then logs the error and ends collection for the whole subscription,
                            // while rows already inserted stay.
                            strPowerState = objHostedServiceGetDetailedResponse1.RoleInstances.First(p => p.RoleName.Equals(objRole.RoleName)).PowerState.ToString();

                            // One awaited call per role, made in sequence, using the hosted
                            // service's Item2 as the group name.
                            strProvisioningStatus = await this.GetVMprovisioningState(accessToken, strSubscriptionId.Key, tplHostedService.Item2, objRole.RoleName);

                            // Fields must list nine columns in the same order as the nine
                            // formatted values below.
                            objSQLScript.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");

                            string strValues = "{0},{1},{2},{3},{4},{5},{6},{7},{8}";

                            // The values are: role name, power state, service location, creation
                            // time in local time, the literal Classic Model, provisioning status,
                            // Item2, and then the pair's Value and Key.
                            string str = string.Format(
                                strValues,
                                this.ReplaceQuoteSqlite(objRole.RoleName),
                                this.ReplaceQuoteSqlite(strPowerState),
                                this.ReplaceQuoteSqlite(objHostedServiceGetDetailedResponse.Properties.Location),
                                this.ReplaceQuoteSqlite(objHostedServiceGetDetailedResponse.Properties.DateCreated.ToLocalTime().ToString()),
                                this.ReplaceQuoteSqlite("Classic Model"),
                                this.ReplaceQuoteSqlite(strProvisioningStatus),
                                this.ReplaceQuoteSqlite(tplHostedService.Item2),
                                this.ReplaceQuoteSqlite(strSubscriptionId.Value),
                                this.ReplaceQuoteSqlite(strSubscriptionId.Key));

                            // Nine values plus strParams make eleven, matching Fields plus the two
                            // appended columns.
                            objSQLScript.Append(str + strParams + ")");
                            // Each statement is executed as soon as it is built, so there is one
                            // round trip per machine.
                            if (Common.BackEndDatabase.Equals(Common.DatabaseOption.SQLite))
                            {
                                Common.ExecuteSQLiteQuery(objSQLScript.ToString(), objSQLiteConnection, "GetListVM");
                            }
                            else if (Common.BackEndDatabase.Equals(Common.DatabaseOption.SQL))
                            {
                                Common.ExecuteSQLQuery(objSQLScript.ToString(), sqlObject, "GetListVM");
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Logs the inner exception's message when there is one, otherwise the exception's
                // own message.
                LogService.WriteToLog(MODULE_NAME, "GetClassicGroupVM", new string[] { (ex.InnerException ?? ex).Message });
            }

            finally
            {
                // The same selector as at open time, so the connection that was opened is closed
                // even after an exception.
                if (Common.BackEndDatabase.Equals(Common.DatabaseOption.SQLite))
                {
                    Common.CloseSQLiteConnection(objSQLiteConnection);
                }
                else if (Common.BackEndDatabase.Equals(Common.DatabaseOption.SQL))
                {
                    Common.CloseSQLConnection(sqlObject);
                }
                objSQLScript.Clear();
            }
        }

        /// <summary>
        /// This method returns the operating system to which virtual machines belongs to
        /// </summary>
        /// <param name="accessToken">Access Token contains ARM autentication for vm collections</param>
        /// <param name="strsubscriptionID">Subscription id</param>
        /// <param name="resourceGroupName">Resource group name</param>
        /// <param name="resourcename">VM name</param>
        /// <param name="cancellation">Task cancellation</param>
        /// <returns>Status</returns>
        private async Task<string> GetDeploymentResourceOperation(string accessToken, string strsubscriptionID, string resourceGroupName, string resourcename, CancellationToken cancellation)
        {
            try
            {
                // A new credential and client are created on every call, bound to the given
                // subscription and token.
                Microsoft.Azure.TokenCloudCredentials tokenCloudCredentials = new Microsoft.Azure.TokenCloudCredentials(strsubscriptionID, accessToken);
                ResourceManagementClient client = new ResourceManagementClient(tokenCloudCredentials);
                // Passing null parameters lists the group's deployments without a filter.
                DeploymentListResult deployments = await client.Deployments.ListAsync(resourceGroupName, null, cancellation);

                // Deployments are checked in the returned order, and the first one with a matching
                // operation wins.
                foreach (Microsoft.Azure.Management.Resources.Models.DeploymentExtended deployment in deployments.Deployments)
                {
                    // This call sits outside the inner try, so its failure reaches the outer catch
                    // and ends the whole search with null.
                    DeploymentOperationsListResult operations = await client.DeploymentOperations.ListAsync(resourceGroupName, deployment.Name, null, cancellation);
                    try
                    {
                        // An operation whose Properties or TargetResource is null throws here. The
                        // inner catch logs it and the search moves on to the next deployment.
                        DeploymentOperation tmpParentObj = operations.Operations.FirstOrDefault(p => p.Properties.TargetResource.ResourceName == resourcename);

                        if (!ReferenceEquals(tmpParentObj, null))
                        {
                            // Outputs is the deployment's JSON of its outputs, each
                            // {"type":...,"value":...}; the value of the first output is returned.
                            // Example: {"os":{"type":"String","value":"Linux"}} gives Linux. A
                            // deployment without outputs throws and is logged below.
                            string str = deployment.Properties.Outputs;
                            str = JObject.Parse(str).Properties().First().Value["value"].ToString();
                            str = str.Trim();
                            return str;
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failure inside one deployment is logged, and the loop continues with
                        // the next deployment.
                        LogService.WriteToLog(MODULE_NAME, "GetDeploymentResourceOperation - User", new[] { ex.Message });
                    }
                }

                // Reached when no deployment contains an operation targeting the resource.
                return null;
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetDeploymentResourceOperation", new[] { ex.Message });
                return null;
            }
        }

        /// <summary>
        /// This is parent method for collecting classic to ARM vm data for each subscription provided
        /// calls GetClassicGroupVM(), GetARMVirtualMachines()
        /// </summary>
        /// <param name="accessToken">Access Token contains classic autentication for vm collections</param>
        /// <param name="kvpSubscriptionId">List of Subscription ids</param>
        private async Task GetUsageTimeReports(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        { 
            try
            {
                // The progress message is shown before either collection starts.
                await
                    DisplayStatus.AppendProgressStatus(
                        "", "Collecting Virtual Machines for the " + kvpSubscriptionId.Value + " Subscription");

                // GetClassicGroupVM logs failures inside its own try, so the resource-group
                // collection still runs after a classic failure.
                await this.GetClassicGroupVM(accessToken, kvpSubscriptionId);
                await this.GetResourceGroupVM(accessToken, kvpSubscriptionId);

              }
              catch (Exception ex)
              {
                // Only failures from the progress message, or anything either collection lets
                // through, reach this catch.
                LogService.WriteToLog(MODULE_NAME, "GetUsageTimeReports", new string[] { ex.Message });
            }
        }
    }
}
