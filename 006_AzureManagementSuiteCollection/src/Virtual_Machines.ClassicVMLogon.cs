/*
 * Collects logon and logoff records for classic Azure virtual machines into a local database
 * table, and gathers the inputs for finding removed Resource Manager virtual machines.
 * GetClassicVMLogon walks each hosted service, deployment and role in a subscription. For each
 * role with an OS disk, it finds the storage account that holds the disk and reads an events
 * report with that account's primary key. It then turns each resulting row of the shared `ra`
 * table into an insert command. GetAccountGroupVMLogon pages through resource groups, their
 * deployments, all ARM virtual machines and all classic roles, then passes every list to
 * GetListofRemovedVM.
 */
using Microsoft.Azure;
using Microsoft.Azure.Insights;
using Microsoft.Azure.Insights.Models;
using Microsoft.Azure.Management.Compute;
using Microsoft.Azure.Management.Compute.Models;
using Microsoft.Azure.Management.Resources;
using Microsoft.Azure.Management.Resources.Models;
using Microsoft.Azure.Management.Storage;
using Microsoft.Azure.Management.Storage.Models;
using Microsoft.Rest.Azure;
using Microsoft.WindowsAzure.Management.Compute;
using Microsoft.WindowsAzure.Management.Compute.Models;
using Microsoft.WindowsAzure.Management.Storage.Models;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite_Collection
{
    public partial class Virtual_Machines : CommonClass
    {
        #region Get Classic VM

        /// <summary>
        /// The subscription pair is read with Key as the subscription id and Value as its display
        /// name. Any exception is logged by message and ends the whole walk, and the database
        /// object is disposed in the finally block on every exit.
        /// </summary>
        public async Task GetClassicVMLogon(string accessToken, KeyValuePair<string, string> strSubscriptionId)
        {
            CloudServices listcloudService = new CloudServices();
            var sbCommand = new StringBuilder();
            dynamic objService = null;

            ra = new DataTable();
            // The table has 14 columns. The command fills 3 from the role and 3 from the service
            // and subscription, so each `ra` row must give exactly 8 values in this order, Account
            // Name through Time Stamp.
            String rowString = @"[VM Name],[Status],[Location],[Account Name],[Account Type],[Log on Time],[Log off Time],[Duration],[Partition Key],[Row Key],[Time Stamp],[Resource Group Name],[Subscription Name],[Subscription Id]";

            try
            {
                AddMachineAccountColumns(ra);
                objService = GetObjectofDatabase(DatabaseName, "GetClassicVMLogon");
                var listHostedServices = await listcloudService.GetHostedServices(strSubscriptionId.Key, accessToken);

                foreach (var objHostedService in listHostedServices)
                {
                    var objDetailedHostedService = listcloudService.GetDetailedHostedServices(strSubscriptionId, accessToken, objHostedService.Item1);
                    foreach (var objDeployment in objDetailedHostedService.Deployments)
                    {


                        IEnumerable<Role> listRoles = objDeployment.Roles.Cast<Role>().Where(objRole => objRole.RoleType != null);

                        foreach (var objRole in listRoles)
                        {
                            // This check runs before each role, so a cancel stops after the
                            // current role's inserts. The finally block still disposes the
                            // database object.
                            if (Azure_Management_Suite_Common.DisplayStatus.IsCanceled)
                                return;
                            // `ra` is cleared before each role, so the loop below inserts only the
                            // rows present after GetStartAndEndLogonForEvents runs for this role.
                            ra.Rows.Clear();
                            // First throws when no instance has this role's name, and the catch
                            // below then ends processing of every remaining service.
                            var roleInstance = objDeployment.RoleInstances.First(i => i.RoleName == objRole.RoleName);

                            if (objRole.OSVirtualHardDisk != null)//virtual machine 
                            {

                                #region Real Azure Events

                                string strorageName = objRole.OSVirtualHardDisk.MediaLink.AbsoluteUri;
                                SubscriptionCloudCredentials credentials = new TokenCloudCredentials(strSubscriptionId.Key, accessToken);
                                var storageMgmtClient = new Microsoft.WindowsAzure.Management.Storage.StorageManagementClient(credentials);
                                var list = await storageMgmtClient.StorageAccounts.ListAsync(new CancellationToken());
                                // The trailing dot in the prefix keeps an account named acct from
                                // matching a disk stored under acct1.
                                var storageAccount = list.FirstOrDefault(i => strorageName.StartsWith("https://" + i.Name + "."));

                                var objStorageKey = await storageMgmtClient.StorageAccounts.GetKeysAsync(storageAccount.Name, new CancellationToken());

                                var objReportdetails = await EventsReports.GetEventsReport(storageAccount.Name, objStorageKey.PrimaryKey, "");

                                GetStartAndEndLogonForEvents(objReportdetails, objRole.RoleName);

                                foreach (DataRow dataRow in ra.Rows)
                                {
                                    sbCommand.Clear();
                                    sbCommand.Append("Insert Into " + TableName + "(" + rowString + ") Values (");
                                    // The first three values are role name, instance power state
                                    // and hosted service location, matching VM Name, Status and
                                    // Location.
                                    sbCommand.Append(ReplaceQuoteSqlite(objRole.RoleName) + "," + ReplaceQuoteSqlite(Convert.ToString(roleInstance.PowerState)) + "," + ReplaceQuoteSqlite(objDetailedHostedService.Properties.Location) + ",");
                                    #endregion

                                    #region Data Values

                                    string strData = "";

                                    foreach (var item in dataRow.ItemArray)
                                    {
                                        // Each cell becomes a string. DBNull becomes empty, and
                                        // DateTime gets a sortable text form: 2:05 PM on the 3rd
                                        // of March becomes `...-03-03T14:05:00`. Anything else
                                        // uses ToString.
                                        string strValues = "";


                                        if (item is DBNull)
                                            strValues = "";
                                        else if (item is DateTime)
                                        {
                                            DateTime dtTime = System.Convert.ToDateTime(item);
                                            strValues = dtTime.ToString("yyyy-MM-ddTHH:mm:ss");
                                        }
                                        else
                                            strValues = item.ToString();

                                        // Every value is followed by a comma, so the comma after
                                        // the last row value separates it from the Resource Group
                                        // Name value appended next.
                                        strData += ReplaceQuoteSqlite(strValues) + ",";

                                    }
                                    sbCommand.Append(strData);
                                    #endregion

                                    // The hosted service tuple's second item fills Resource Group
                                    // Name. The subscription display name and id fill the last two
                                    // columns before the closing parenthesis.
                                    sbCommand.Append(ReplaceQuoteSqlite(objHostedService.Item2) + "," + ReplaceQuoteSqlite(strSubscriptionId.Value) + "," + ReplaceQuoteSqlite(strSubscriptionId.Key) + ")");
                                    // One insert runs per row. All of them go through the database
                                    // object opened once before the loops.
                                    this.ExecuteQuery(sbCommand.ToString(), objService, "GetClassicVMLogon");
                                }

                            }

                        }
                    }

                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetClassicVMLogon", ex.Message);
            }
            finally
            {
                ExecuteDisposeQuery(objService, "GetClassicVMLogon");
            }

        }
        #endregion

        #region Get ARM VMs
        /// <summary>
        /// Gathers deployments across every resource group, plus all ARM virtual machines and
        /// classic roles, then hands them together to GetListofRemovedVM. Failures are logged by
        /// message only.
        /// </summary>
        public async Task GetAccountGroupVMLogon(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            try
            {
                List<DeploymentExtended> deployments = new List<DeploymentExtended>();
                ResourceManagementClient resourceClient = null;

                await Azure_Management_Suite_Common.DisplayStatus.AppendProgressStatus("", "Collecting Virtual Machines for the " + kvpSubscriptionId.Value + " Subscription");
                var credentials = new TokenCloudCredentials(kvpSubscriptionId.Key, accessToken);
                resourceClient = new ResourceManagementClient(credentials);
                // The first page is fetched synchronously. Following pages are fetched while
                // NextLink is non-empty, so lstResourceGroups ends up holding every group.
                var listResult = resourceClient.ResourceGroups.List(null);
                var lstResourceGroups = listResult.ResourceGroups.ToList();
                while (!string.IsNullOrEmpty(listResult.NextLink))
                {
                    listResult = await resourceClient.ResourceGroups.ListNextAsync(listResult.NextLink);
                    lstResourceGroups.AddRange(listResult.ResourceGroups);
                }
                List<DeploymentExtended> lstDeployments;
                foreach (var resourceGroup in lstResourceGroups)
                {

                    // Each group's deployments are collected with the "virtualMachineName"
                    // argument and appended to one list spanning the whole subscription.
                    lstDeployments = await GetSubscriptionDeployments(accessToken, kvpSubscriptionId.Key, resourceGroup.Name, "virtualMachineName");
                    deployments.AddRange(lstDeployments);
                }
                var lstVmDetails = await CreateVMListResponse(accessToken, kvpSubscriptionId.Key);
                var lstRoles = await GetCloudService(kvpSubscriptionId, accessToken);

                GetListofRemovedVM(kvpSubscriptionId, accessToken, deployments, lstVmDetails, lstRoles);

            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetAccountGroupVMLogon", ex.Message);
            }
            finally
            {

            }
        }

        /// <summary>
        /// Returns every virtual machine in the subscription as a single page object. Each further
        /// page is requested while NextPageLink is non-empty, and its items are appended to the
        /// combined list.
        /// </summary>
        private async Task<IPage<Microsoft.Azure.Management.Compute.Models.VirtualMachine>> CreateVMListResponse(String accessToken, string subscriptionId)
        {

            // Create Virtual Machine List Result
            var credentials = new Microsoft.Rest.TokenCredentials(accessToken);
            // This uses the Resource Manager compute client with REST token credentials, unlike
            // the classic clients elsewhere, which take TokenCloudCredentials.
            Microsoft.Azure.Management.Compute.ComputeManagementClient _ComputeManagementClient = new Microsoft.Azure.Management.Compute.ComputeManagementClient(credentials) { SubscriptionId = subscriptionId };
            var vmlistResponse = await _ComputeManagementClient.VirtualMachines.ListAllAsync(new CancellationToken());
            JsonPage<Microsoft.Azure.Management.Compute.Models.VirtualMachine> allVms = new JsonPage<Microsoft.Azure.Management.Compute.Models.VirtualMachine>();
            allVms.Items.AddRange(vmlistResponse);
            while (!string.IsNullOrEmpty(vmlistResponse.NextPageLink))
            {
                vmlistResponse = await _ComputeManagementClient.VirtualMachines.ListAllNextAsync(vmlistResponse.NextPageLink, new CancellationToken());
                allVms.Items.AddRange(vmlistResponse);
            }

            return allVms;

        }
        /// <summary>
        /// Walks the same hosted service, deployment and role path as GetClassicVMLogon but only
        /// collects roles. As there, roles whose RoleType is null are dropped.
        /// </summary>
        private async Task<List<Role>> GetClassicRoles(KeyValuePair<string, string> kvpSubscriptionId, String accessToken)
        {
            var lstRoles = new List<Role>();
            CloudServices _cloudService = new CloudServices();
            var hosteddeservices = await _cloudService.GetHostedServices(kvpSubscriptionId.Key, accessToken);
            foreach (var hostedservice in hosteddeservices)
            {
                var cloud = new CloudServices();
                // GetDetailedHostedServices is called synchronously, so this method awaits only
                // the hosted service listing.
                var detailedHostedServices = cloud.GetDetailedHostedServices(kvpSubscriptionId, accessToken, hostedservice.Item1);
                foreach (var objdeploymentName in detailedHostedServices.Deployments)
                {
                    lstRoles.AddRange(objdeploymentName.Roles.Cast<Role>().Where(objRole => objRole.RoleType != null).ToList());
                }
            }
            return lstRoles;
        }
        /// <summary>
        /// Returns the classic role list from GetClassicRoles unchanged. GetAccountGroupVMLogon
        /// uses it as its lstRoles argument.
        /// </summary>
        private async Task<List<Role>> GetCloudService(KeyValuePair<string, string> kvpSubscriptionId, String accessToken)
        {
            // Create Role List
            return await GetClassicRoles(kvpSubscriptionId, accessToken);

        }

        #endregion

    }
}
