/*
 * Lists the virtual machines of every subscription, or of one chosen subscription, and runs start,
 * stop, restart and delete commands on a chosen machine. Listing covers both Resource Manager
 * machines and classic cloud-service roles, and puts each one as a VMProperties row into one
 * observable collection. The row's DeploymentModel text later decides which management client a
 * command goes through. While a command runs, a polling loop keeps writing the machine's live
 * status into the row's Remarks. The two share the accessToken, blnVMClick and
 * objVMPropertiesFromCommand fields, and the command's end is what stops the poll.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Threading;
using Microsoft.Rest;
using Microsoft.Rest.Azure;
using Microsoft.Azure.Management.Compute;
using Microsoft.Azure.Management.Compute.Models;
using Microsoft.WindowsAzure.Management.Compute;
using Microsoft.WindowsAzure.Management.Compute.Models;
using Pelvera.Enterprise.Services.Logging;
using Azure_Management_Suite_Common;

namespace Azure_Management_Suite_Collection
{
    public class ManageVM : CommonClass, IDisposable
    {
        #region Variables
         /// <summary>
         /// Sign-in settings passed to every GetAccessToken call, so they must be set before any
         /// collection or command method runs.
         /// </summary>
         public string clientId { get; set; }
        public Uri redirectClientUri { get; set;}
        public string strTenantName { get; set; }
        /// <summary>
        /// Token from the last sign-in, kept as a field so the polling loop can reuse the token of
        /// the command running beside it.
        /// </summary>
        string accessToken = "";
        DispatcherTimer dispatchertimer = new DispatcherTimer();
        /// <summary>
        /// Replaced by a new instance at each collection, so a binding that holds the old
        /// collection sees none of the new rows until it reads observableVMProperties again.
        /// </summary>
        private ObservableCollection<VMProperties> lstVMProperties;
        public ObservableCollection<VMProperties> observableVMProperties { get { return lstVMProperties; } }
        /// <summary>
        /// True while a command is running; the polling loop repeats until a command method sets it
        /// to false, on success or on failure.
        /// </summary>
        bool blnVMClick = true;
        /// <summary>
        /// Row of the machine the current command targets, read by the polling loop to know which
        /// status to fetch.
        /// </summary>
        VMProperties objVMPropertiesFromCommand;
        private const string strClass = "ManageVM";
        #endregion

        public async Task CollectReport()
        {
            await GetVMForManage();
        }

        /// <summary>
        /// Signs in once, starts a fresh collection, then fills it subscription by subscription.
        /// Each subscription's two listing methods catch their own errors, so a failure in one
        /// subscription doesn't stop the others. This catch only sees sign-in or
        /// subscription-lookup failures, and then the collection stays empty.
        /// </summary>
        async Task GetVMForManage()
        {
            try
            {
                accessToken = await GetAccessToken(clientId, redirectClientUri, strTenantName, false);

                lstVMProperties = new ObservableCollection<VMProperties>();
                // Keys are subscription IDs and values are display names, as used in the progress
                // message and the row fields below.
                Dictionary<string, string> kvpSubscription = await GetSubscriptions(accessToken);

                foreach (KeyValuePair<string, string> objSubscriptionh in kvpSubscription)
                {
                    await DisplayStatus.AppendProgressStatus("", "Collecting all the virtual machines under subscription of '" + objSubscriptionh.Value + "'");
                    //Get Resource Group Virtual Machines
                    await GetResourceGroupVMs(accessToken, objSubscriptionh);
                    //Get Non Resource Group Virtual Machines
                    await GetClassicGroupVM(accessToken, objSubscriptionh);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(strClass, "GetVMForManage", ex.Message);
            }
        }

        /// <summary>
        /// Same as GetVMForManage but for one (ID, name) pair, and it also replaces the collection,
        /// so rows from earlier subscriptions are dropped.
        /// </summary>
        public async Task GetVMForSpecificSubscr(KeyValuePair<string, string> kvpSubscription)
        {
            try
            {
                accessToken = await GetAccessToken(clientId, redirectClientUri, strTenantName, false);

                lstVMProperties = new ObservableCollection<VMProperties>();

                await GetResourceGroupVMs(accessToken, kvpSubscription);
                await GetClassicGroupVM(accessToken, kvpSubscription);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(strClass, "GetVMForSpecificSubscr", ex.Message);
            }
        }

        /// <summary>
        /// Adds one row per Resource Manager VM returned for the subscription. Each row's status is
        /// fetched with a separate call per machine.
        /// </summary>
        async Task GetResourceGroupVMs(string accessToken, KeyValuePair<string, string> kvpSubscription)
        {
            string returnStatus;
            Virtual_Machines objVirtualMachines = null;
            string rg; string strTag;
            try
            {
                objVirtualMachines = new Virtual_Machines();
                IPage<VirtualMachine> lstLoginMetricsResourceGroup = await objVirtualMachines.GetVMs(accessToken, kvpSubscription.Key);
                foreach (VirtualMachine objRGroup in lstLoginMetricsResourceGroup)
                {
                    // Passes the "resourceGroups" key and the VM Id to the inherited helper; its
                    // result is the resource group used for the status call and the row.
                    rg = GetDetailsFromID("resourceGroups", objRGroup.Id);
                    //Tag
                    strTag = "";
                    // Only tag values are kept, joined by commas: tags {env: prod, owner: ops}
                    // build "prod,ops," and the trim below gives "prod,ops"; with no tags the row
                    // gets "".
                    if (objRGroup.Tags != null)
                    {
                        foreach (KeyValuePair<string, string> tag in objRGroup.Tags)
                            strTag += tag.Value + ",";
                    }

                    returnStatus = objVirtualMachines.GetVMstatus(kvpSubscription.Key, rg, objRGroup.Name, accessToken);
                    observableVMProperties.Add(new VMProperties
                    {
                        VMName = objRGroup.Name,
                        ResourceGroup = rg,
                        VMLocation = objRGroup.Location,
                        Status = returnStatus,
                        DeploymentModel = "Resource Group Model",
                        TagValue = strTag.TrimEnd(','),
                        SubscriptionName = kvpSubscription.Value,
                        SubscriptionID = kvpSubscription.Key
                    });
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(strClass, "GetResourceGroupVMs", ex.Message);
            }
            finally
            {
                objVirtualMachines = null;
            }
        }

        /// <summary>
        /// Adds one row per role in every deployment of every hosted service in the subscription.
        /// The classic rows carry CloudService and DeploymentName because classic commands and
        /// status lookups address a machine by those, not by resource group.
        /// </summary>
        async Task GetClassicGroupVM(string accessToken, KeyValuePair<string, string> kvpSubscription)
        {
            string returnStatus = "";
            CloudServices objCloudServices; List<Tuple<string, string>> lstCloud;
            try
            {
                objCloudServices = new CloudServices();
                //Get Cloud Service Names
                lstCloud = await objCloudServices.GetHostedServices(kvpSubscription.Key, accessToken);
                foreach (Tuple<string, string> objLstCloud in lstCloud)
                {
                    // Item1 of each tuple is the cloud service name used for the lookup; Item2
                    // goes into the row's ResourceGroup column.
                    HostedServiceGetDetailedResponse objHostedCloud = objCloudServices.GetDetailedHostedServices(kvpSubscription, accessToken, objLstCloud.Item1);

                    foreach (HostedServiceGetDetailedResponse.Deployment objDeloye in objHostedCloud.Deployments)
                    {
                        IEnumerable<Microsoft.WindowsAzure.Management.Compute.Models.Role> lstRole = objDeloye.Roles.Cast<Microsoft.WindowsAzure.Management.Compute.Models.Role>().Where(objRole => objRole != null);
                        foreach (Microsoft.WindowsAzure.Management.Compute.Models.Role ObjRole in lstRole)
                        {
                            // First throws when no instance has the role's name; the catch below
                            // then logs it, and the remaining classic machines of this
                            // subscription are not listed.
                            RoleInstance objRoleIns = objDeloye.RoleInstances.First(P => P.RoleName == ObjRole.RoleName);
                            returnStatus = objRoleIns.PowerState.ToString();
                            observableVMProperties.Add(new VMProperties
                            {
                                VMName = ObjRole.RoleName,
                                ResourceGroup = objLstCloud.Item2,
                                VMLocation = objHostedCloud.Properties.Location,
                                Status = returnStatus,
                                DeploymentModel = "Classic Model",
                                SubscriptionName = kvpSubscription.Value,
                                SubscriptionID = kvpSubscription.Key,
                                CloudService = objLstCloud.Item1,
                                DeploymentName = objDeloye.Name
                            });
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(strClass, "GetClassicGroupVM", ex.Message);
            }
        }

        /// <summary>
        /// Records the target row and raises blnVMClick before starting anything, so the polling
        /// loop sees the right machine and doesn't exit early. It then runs the command and the
        /// poll together and waits for both.
        /// </summary>
        public async Task CommandActions(VMProperties objVMProperties, string command)
        {
            
            try
            {
                objVMPropertiesFromCommand = objVMProperties;
                blnVMClick = true;
                //If Selected Model Name is Resource Group Model
                if (objVMProperties.DeploymentModel == "Resource Group Model")
                {
                    //Wait for Display To Returns
                    await Task.WhenAll(CommandResourceActions(objVMProperties, command), objDispatcherTimer());

                }
                else
                {
                    //Wait for Display To Returns
                    await Task.WhenAll(CommandClassicActions(objVMProperties, command), objDispatcherTimer());
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(strClass, "CommandActions", ex.Message);
            }
        }

        /// <summary>
        /// Sends the command through the Resource Manager compute client, using the row's
        /// SubscriptionID, ResourceGroup and VMName. Only Start, Begin Start, Stop and Begin Stop
        /// set a new Status; Restart and Delete only mark the row. A command text matching no case
        /// calls nothing, but it still ends the poll.
        /// </summary>
        public async Task CommandResourceActions(VMProperties objVMProperties, string command)
        {
            string accesstoken;
            try
            {
                accesstoken = await GetAccessToken(clientId, redirectClientUri, strTenantName, false);
                // Copied into the field so the polling loop reads the same fresh token.
                accessToken = accesstoken;
                var tokenCredentials = new TokenCredentials(accessToken);
                var compute = new Microsoft.Azure.Management.Compute.ComputeManagementClient(tokenCredentials) { SubscriptionId = objVMProperties.SubscriptionID };

                switch (command)
                {
                    case "Start":
                        await compute.VirtualMachines.StartAsync(objVMProperties.ResourceGroup, objVMProperties.VMName);
                        objVMProperties.IsChecked = true;
                        objVMProperties.IsVisibile = "Collapsed";
                        objVMProperties.Status = "Running";
                        break;
                    case "Begin Start":
                        // The Begin variants return once the request is accepted, without waiting
                        // for the operation to finish, so the Status set here may come before the
                        // machine has really changed state.
                        await compute.VirtualMachines.BeginStartAsync(objVMProperties.ResourceGroup, objVMProperties.VMName);
                        objVMProperties.IsChecked = true;
                        objVMProperties.IsVisibile = "Collapsed";
                        objVMProperties.Status = "Running";
                        break;
                    case "Stop":
                        // Deallocate, not power-off, is used for Stop, so the machine's compute is
                        // released.
                        await compute.VirtualMachines.DeallocateAsync(objVMProperties.ResourceGroup, objVMProperties.VMName);
                        objVMProperties.IsChecked = true;
                        objVMProperties.IsVisibile = "Collapsed";
                        objVMProperties.Status = "Stopped";
                        break;
                    case "Begin Stop":
                        await compute.VirtualMachines.BeginDeallocateAsync(objVMProperties.ResourceGroup, objVMProperties.VMName);
                        objVMProperties.IsChecked = true;
                        objVMProperties.IsVisibile = "Collapsed";
                        objVMProperties.Status = "Stopped";
                        break;
                    case "Restart":
                        await compute.VirtualMachines.RestartAsync(objVMProperties.ResourceGroup, objVMProperties.VMName);
                        objVMProperties.IsChecked = true;
                        objVMProperties.IsVisibile = "Collapsed";
                        break;
                    case "Delete":
                        await compute.VirtualMachines.DeleteAsync(objVMProperties.ResourceGroup, objVMProperties.VMName);
                        objVMProperties.IsChecked = true;
                        objVMProperties.IsVisibile = "Collapsed";
                        break;


                }
                // Ends the polling loop; it is cleared again in the catch so a failed command
                // doesn't leave the loop running.
                blnVMClick = false;
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(strClass, "CommandResourceActions", ex.Message + "-" + command);
                blnVMClick = false;
                // On failure the row is still marked as done, but its Status keeps its old value;
                // only the log records the error and the command.
                objVMProperties.IsChecked = true;
                objVMProperties.IsVisibile = "Collapsed";
            }
        }

        /// <summary>
        /// Task.Run's task completes when StartDispatcher returns to its caller. For Resource
        /// Manager rows the poll is synchronous, so that is after the loop ends. For classic rows
        /// it is at the first awaited status call that is still pending, and the rest of the loop
        /// then runs without being awaited here.
        /// </summary>
        async Task objDispatcherTimer()
        {
            await Task.Run(() => { StartDispatcher(); });
        }

        /// <summary>
        /// Each pass writes the target machine's current status into its Remarks, picking the
        /// status source by the row's deployment model.
        /// </summary>
        private async void StartDispatcher()
        {
            // do/while runs at least one poll even if blnVMClick is already false; CommandActions
            // sets blnVMClick back to true before each command.
            do
            {
                Virtual_Machines objVirtualMachines = null;
                try
                {
                    if (objVMPropertiesFromCommand != null)
                    {
                        if (objVMPropertiesFromCommand.DeploymentModel == "Resource Group Model")
                        {
                            objVirtualMachines = new Virtual_Machines();
                            // Skips the status call until a token has been stored.
                            if (!string.IsNullOrEmpty(accessToken))
                                objVMPropertiesFromCommand.Remarks = objVirtualMachines.GetVMstatus(objVMPropertiesFromCommand.SubscriptionID, objVMPropertiesFromCommand.ResourceGroup, objVMPropertiesFromCommand.VMName, accessToken);
                            objVirtualMachines = null;
                        }
                        else
                        {
                            VMProperties objVMProperties = objVMPropertiesFromCommand;
                            // For classic rows the status is that of the whole deployment, not of
                            // the single role.
                            objVMProperties.Remarks = await GetClassicVMStatus(objVMPropertiesFromCommand.CloudService, objVMPropertiesFromCommand.DeploymentName, objVMPropertiesFromCommand.SubscriptionID, accessToken);
                        }
                    }

                }
                catch (Exception ex)
                {
                    LogService.WriteToLog(strClass, "StartDispatcher", ex.Message);
                }
            } while (blnVMClick);
        }

        /// <summary>
        /// Classic counterpart of CommandResourceActions: the same command texts and the same row
        /// updates, but the client is built from subscription and token credentials, and it
        /// addresses the machine by cloud service, deployment and role name.
        /// </summary>
        public async Task CommandClassicActions(VMProperties objVMProperties, string command)
        {
            try
            {
                accessToken = await GetAccessToken(clientId, redirectClientUri, strTenantName, false);

                Microsoft.Azure.TokenCloudCredentials tokenCloudCredentials = new Microsoft.Azure.TokenCloudCredentials(objVMProperties.SubscriptionID, accessToken);
                var compute = new Microsoft.WindowsAzure.Management.Compute.ComputeManagementClient(tokenCloudCredentials);
                switch (command)
                {
                    case "Start":
                        await compute.VirtualMachines.StartAsync(objVMProperties.CloudService, objVMProperties.DeploymentName, objVMProperties.VMName);
                        objVMProperties.IsChecked = true;
                        objVMProperties.IsVisibile = "Collapsed";
                        objVMProperties.Status = "Running";
                        break;
                    case "Begin Start":
                        await compute.VirtualMachines.BeginStartingAsync(objVMProperties.CloudService, objVMProperties.DeploymentName, objVMProperties.VMName);
                        objVMProperties.IsChecked = true;
                        objVMProperties.IsVisibile = "Collapsed";
                        objVMProperties.Status = "Running";
                        break;
                    case "Stop":
                        VirtualMachineShutdownParameters objStaticParams = new VirtualMachineShutdownParameters();
                        // StoppedDeallocated makes the shutdown release the machine's compute,
                        // matching the Resource Manager Stop, which deallocates.
                        objStaticParams.PostShutdownAction = PostShutdownAction.StoppedDeallocated;
                        await compute.VirtualMachines.ShutdownAsync(objVMProperties.CloudService, objVMProperties.DeploymentName, objVMProperties.VMName, objStaticParams);
                        objVMProperties.IsChecked = true;
                        objVMProperties.IsVisibile = "Collapsed";
                        objVMProperties.Status = "Stopped";
                        break;
                    case "Begin Stop":
                        VirtualMachineShutdownParameters objBeginStaticParams = new VirtualMachineShutdownParameters();
                        objBeginStaticParams.PostShutdownAction = PostShutdownAction.StoppedDeallocated;
                        await compute.VirtualMachines.BeginShutdownAsync(objVMProperties.CloudService, objVMProperties.DeploymentName, objVMProperties.VMName, objBeginStaticParams);
                        objVMProperties.IsChecked = true;
                        objVMProperties.IsVisibile = "Collapsed";
                        objVMProperties.Status = "Stopped";
                        break;
                    case "Restart":
                        await compute.VirtualMachines.RestartAsync(objVMProperties.CloudService, objVMProperties.DeploymentName, objVMProperties.VMName);
                        objVMProperties.IsChecked = true;
                        objVMProperties.IsVisibile = "Collapsed";
                        break;
                    case "Delete":
                        // The false argument is the SDK's flag for also deleting the machine's
                        // storage, so only the role is removed.
                        await compute.VirtualMachines.DeleteAsync(objVMProperties.CloudService, objVMProperties.DeploymentName, objVMProperties.VMName, false);
                        objVMProperties.IsChecked = true;
                        objVMProperties.IsVisibile = "Collapsed";
                        break;
                }
                blnVMClick = false;
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(strClass, "CommandClassicActions", ex.Message + "-" + command);
                blnVMClick = false;
                objVMProperties.IsChecked = true;
                objVMProperties.IsVisibile = "Collapsed";
            }
        }

        /// <summary>
        /// Reads the named deployment and returns its status as text. The client is disposed after
        /// each call. On any error the message is logged and null is returned, so the caller's
        /// Remarks becomes null.
        /// </summary>
        async Task<string> GetClassicVMStatus(string cloudServiceName, string deploymentName, string subscriptionId, string accessToken)
        {
            try
            {
                Microsoft.Azure.TokenCloudCredentials tokenCloudCredentials = new Microsoft.Azure.TokenCloudCredentials(subscriptionId, accessToken);
                using (var compute = new Microsoft.WindowsAzure.Management.Compute.ComputeManagementClient(tokenCloudCredentials))
                {
                    Microsoft.WindowsAzure.Management.Compute.Models.DeploymentGetResponse objDeal = await compute.Deployments.GetByNameAsync(cloudServiceName, deploymentName);
                    return objDeal.Status.ToString();
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(strClass, "GetClassicVMStatus", ex.Message);
            }
            return null;
        }

        /// <summary>
        /// The class holds no disposable field; the management clients are created inside the
        /// command and status methods.
        /// </summary>
        public void Dispose()
        {
        }
    }
}
