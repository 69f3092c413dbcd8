/*
 * Looks up the details of one named Azure virtual machine size in a region, using a token obtained
 * without prompting through ADAL with a per-tenant file cache. GetVMRoleSizeDetails normalises the
 * location, gets a token from GetAccessToken, builds a compute client for the subscription and
 * scans that region's size list for an exact name match. Failures in either method are logged and
 * not rethrown.
 */
using Azure_Management_Suite_Common;
using Microsoft.Azure;
using Microsoft.Azure.Management.Compute;
using Microsoft.Azure.Management.Compute.Models;
using Microsoft.IdentityModel.Clients.ActiveDirectory;
using Microsoft.Rest;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite_Collection
{
    public class CommonCollection
    {
        private const string MODULE_NAME = "Data Collection Common";

        /// <summary>
        /// Returns null when no size name equals RoleSize exactly (case-sensitive) or when any step
        /// throws, so callers must check for null.
        /// </summary>
        public static async System.Threading.Tasks.Task<VirtualMachineSize> GetVMRoleSizeDetails(string RoleSize, string SubscriptionId, string location, string clientId, Uri redirecURI, string tenantName)
        {
            VirtualMachineSize virtualMachineSize = null;
            try
            {
                // A display name such as "West Europe" becomes "westeurope".
                location = location.Replace(" ", "");
                location = location.ToLower();
                string accessToken = await GetAccessToken(clientId, redirecURI, tenantName);
                var crednew = new Microsoft.Rest.TokenCredentials(accessToken);

                var _computecloudNew = new ComputeManagementClient(crednew);
                _computecloudNew.SubscriptionId = SubscriptionId;

                // The list is fetched in full, and the loop keeps the first exact match.
                var roleSizeList = _computecloudNew.VirtualMachineSizes.List(location).ToList();
                foreach (var roleSize in roleSizeList)
                {
                    if (roleSize.Name == RoleSize)
                    {
                        virtualMachineSize = roleSize;
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetVMRoleSizeDetails", ex.Message);
            }
            return virtualMachineSize;
        }
        #region Common
        /// <summary>
        /// With PromptBehavior.Never no sign-in window is shown, so a token must be obtainable from
        /// the cache file. Any failure is logged and leaves the result empty.
        /// </summary>
        private static async System.Threading.Tasks.Task<string> GetAccessToken(string clientId, Uri redirectURI, string tenantName)
        {
            string _FileCachepath1 = "", Authority_URI = "";
            string accessToken = "";
            try
            {
                // Each tenant gets its own cache file named after it, so tokens for different
                // tenants stay apart.
                _FileCachepath1 = Product.CurrentPath("Token", true) + "\\" + tenantName + ".dat";
                Authority_URI = AzureSdkStandIn.Endpoints.Authority(tenantName);
                AuthenticationContext _AuthenticationContext = new AuthenticationContext(Authority_URI, false, new Azure_Management_Suite_Common.FileCache(_FileCachepath1));
                // The token is requested for the Azure Resource Manager endpoint, which the
                // compute client calls.
                AuthenticationResult userAuthnResult = await _AuthenticationContext.AcquireTokenAsync(
                       "https://management.azure.com/",
                        clientId,
                        redirectURI,new PlatformParameters(PromptBehavior.Never));
                accessToken = userAuthnResult.AccessToken.ToString();
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetAccessToken", ex.Message);
            }
            // An empty string here means the token could not be acquired.
            return accessToken;
        }
        #endregion
    }
}
