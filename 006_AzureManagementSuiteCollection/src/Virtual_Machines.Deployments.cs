/*
 * Reads virtual machines and resource-group deployments from Azure Resource Manager with a
 * caller-supplied access token. Each method builds its own management client from that token,
 * makes its calls, and shares no state with the others beyond the MODULE_NAME label used when
 * logging. Exceptions are never rethrown: they are logged, and the caller gets null (or, for the
 * VM list, possibly a partial page), so every result must be null-checked. A deployment returned
 * by the two deployment queries can be passed to GetSubscriptionDeploymentsOperation to fetch all
 * of its operations.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Resources;
using System.Security.Cryptography;
using System.Net.Http;
using System.Threading.Tasks;
using Microsoft.Rest;
using Microsoft.Rest.Azure;
using Microsoft.Azure;
using Microsoft.Azure.Management.Compute;
using Microsoft.Azure.Management.Compute.Models;
using Microsoft.Azure.Management.Authorization;
using Microsoft.Azure.Management.Network;
using Microsoft.Azure.Management.Network.Models;
using Microsoft.Azure.Management.Resources;
using Microsoft.Azure.Management.Resources.Models;
using Microsoft.Azure.Management.Storage;
using Microsoft.Azure.Management.Storage.Models;
using Microsoft.IdentityModel.Clients.ActiveDirectory;
using Microsoft.Azure.Management;
using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Storage.Auth;
using Microsoft.WindowsAzure.Storage.Blob;
using Microsoft.WindowsAzure.Storage.Table;
using Microsoft.Azure.Insights;
using System.Data.SQLite;
using LogService = Pelvera.Enterprise.Services.Logging.LogService;

namespace Azure_Management_Suite_Collection
{
	public partial class Virtual_Machines : CommonClass
	{
        /// <summary>
        /// Returns every VM in the subscription by following NextPageLink until it is empty and
        /// gathering each page into one JsonPage. If the first call fails the result is null. If a
        /// later page fails, the result is the last page fetched, not the pages gathered so far.
        /// </summary>
        public async Task<IPage<Microsoft.Azure.Management.Compute.Models.VirtualMachine>> GetVMs(string accessToken, string subscriptionId)
        {
            ComputeManagementClient computeManagementClient = null;
            IPage<Microsoft.Azure.Management.Compute.Models.VirtualMachine> Vms = null;

            try
            {
                var tokenCredentials = new Microsoft.Rest.TokenCredentials(accessToken);
                computeManagementClient = new ComputeManagementClient(tokenCredentials);
                computeManagementClient.SubscriptionId = subscriptionId;

                Vms = await computeManagementClient.VirtualMachines.ListAllAsync();
                JsonPage<Microsoft.Azure.Management.Compute.Models.VirtualMachine> allVms = new JsonPage<Microsoft.Azure.Management.Compute.Models.VirtualMachine>();
                allVms.Items.AddRange(Vms);
                while (!string.IsNullOrEmpty(Vms.NextPageLink))
                {
                    Vms = await computeManagementClient.VirtualMachines.ListAllNextAsync(Vms.NextPageLink);
                    allVms.Items.AddRange(Vms);
                }
                // The merged page replaces the last fetched page, so callers see one page with no
                // next link to follow.
                Vms = allVms;
            }
            catch (Exception ex) { LogService.WriteToLog(MODULE_NAME, "GetVMs", ex.Message); }

            return Vms;
        }
		/// <summary>
		/// Pages through all deployments in the resource group, then keeps only those whose
		/// Parameters contain vmExtension; deployments with no parameters are dropped. Returns null
		/// if the first listing or the filter throws.
		/// </summary>
		public async Task<List<DeploymentExtended>> GetSubscriptionDeployments(string accessToken, string subscriptionID, string resourceGroup, string vmExtension)
		{
			ResourceManagementClient resourceManagementClient = null;
			DeploymentListResult dlResult = null;
			List<DeploymentExtended> resources = new List<DeploymentExtended>();
			string nextLink = "";

			try
			{
				var azureCreds = new Microsoft.Azure.TokenCloudCredentials(subscriptionID, accessToken);
				resourceManagementClient = new ResourceManagementClient(azureCreds);
				dlResult = await resourceManagementClient.Deployments.ListAsync(resourceGroup, null);
				resources.AddRange(dlResult.Deployments);

				nextLink = dlResult.NextLink;

				// A page that fails is logged and its link is cleared, so paging stops; the loop
				// ends when a page comes back with an empty next link or a page fails.
				while (!string.IsNullOrEmpty(nextLink))
				{
					try
					{
						dlResult = await resourceManagementClient.Deployments.ListNextAsync(nextLink);
						resources.AddRange(dlResult.Deployments);

						nextLink = dlResult.NextLink;
					}
					catch (Exception ex) { LogService.WriteToLog(MODULE_NAME, "GetSubscriptionDeployments-nextlink", ex.Message); nextLink = null; }
				}

				// ToList builds a new list before the finally block clears resources, so that
				// clearing does not empty the returned result.
				return resources.Where(objDeploy => objDeploy.Properties.Parameters != null
												&& objDeploy.Properties.Parameters.Contains(vmExtension)).ToList();
			}
			catch (Exception ex) { LogService.WriteToLog(MODULE_NAME, "GetSubscriptionDeployments", ex.Message); }
			finally
			{
				if (resourceManagementClient != null)
				{
					resourceManagementClient.Dispose();
				}
				dlResult = null;
				resources.Clear();
			}

			return null;
		}
		/// <summary>
		/// Maps each deployment to its first operation whose target resource Id contains
		/// vmExtension. Only the first page of deployments is read, and each deployment costs one
		/// more call to list its operations. For example, three deployments where only the second
		/// has a matching operation give a one-entry dictionary. Any failure inside the loop
		/// discards the whole result and returns null.
		/// </summary>
		public async Task<Dictionary<DeploymentExtended, DeploymentOperation>> GetSubscriptionClassicDeployments(string accessToken, string subscriptionID, string resourceGroup, string vmExtension)
		{
			ResourceManagementClient resourceManagementClient = null;
			DeploymentListResult dlResult = null;
			Dictionary<DeploymentExtended, DeploymentOperation> deployOperation = new Dictionary<DeploymentExtended, DeploymentOperation>();
			
			try
			{
				var azureCreds = new Microsoft.Azure.TokenCloudCredentials(subscriptionID, accessToken);
				resourceManagementClient = new ResourceManagementClient(azureCreds);
				dlResult = await resourceManagementClient.Deployments.ListAsync(resourceGroup, null);

				foreach (DeploymentExtended deploymentName in dlResult.Deployments)
				{
					DeploymentOperationsListResult operationsList = await resourceManagementClient.DeploymentOperations.ListAsync(resourceGroup, deploymentName.Name, null);

					// Operations with no target resource are skipped rather than dereferenced.
					DeploymentOperation operation = operationsList.Operations.FirstOrDefault(dop => dop.Properties.TargetResource != null
																								 && dop.Properties.TargetResource.Id.Contains(vmExtension));
					if (operation != null)
						deployOperation.Add(deploymentName, operation);
				}

				return deployOperation;
			}
			catch (Exception ex) { LogService.WriteToLog(MODULE_NAME, "GetSubscriptionClassicDeployments", ex.Message); }
			finally
			{
				if (resourceManagementClient != null)
				{
					resourceManagementClient.Dispose();
				}
				dlResult = null;
			}

			return null;
		}
		/// <summary>
		/// Lists the operations of one deployment, using only its Name. A null deployment or a
		/// failed call is logged and yields null.
		/// </summary>
		public async Task<DeploymentOperationsListResult> GetSubscriptionDeploymentsOperation(string accessToken, string subscriptionID, string resourceGroup, DeploymentExtended deploymentName)
		{
			ResourceManagementClient resourceManagementClient = null;

			try
			{
				var azureCreds = new Microsoft.Azure.TokenCloudCredentials(subscriptionID, accessToken);
				resourceManagementClient = new ResourceManagementClient(azureCreds);
				return await resourceManagementClient.DeploymentOperations.ListAsync(resourceGroup, deploymentName.Name, null);
			}
			catch (Exception ex) { LogService.WriteToLog(MODULE_NAME, "GetSubscriptionDeploymentsOperation", ex.Message); }
			finally
			{
				if (resourceManagementClient != null)
					resourceManagementClient.Dispose();
			}

			return null;
		}
	}
}
