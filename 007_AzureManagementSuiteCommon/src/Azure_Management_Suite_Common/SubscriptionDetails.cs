/*
 * Lists the Azure subscriptions reachable with an access token from
 * AzureConnectionManager.GetAccessToken, which uses the static client ID, redirect URI and tenant
 * name. These must be set before GetSubscriptionId runs. The result maps each subscription ID to
 * its display name.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

using Pelvera.Enterprise.Services.Logging;

using Microsoft.Azure;
using Microsoft.Azure.Subscriptions;
using Microsoft.Azure.Subscriptions.Models;

namespace Azure_Management_Suite_Common
{
    public static class SubscriptionDetails
    {
        public static string strClientId;

        public static string strClientSecret;

        public static string strTenantName;

        public static Uri strReDirectURI;

        #region RetrieveSubscriptionDetails

        /// <summary>
        /// To collect the Subscription details
        /// </summary>
        /// <returns>Return the Subcription ID;s and Name's</returns>

        public static async Task<Dictionary<string, string>> GetSubscriptionId()
        {
            Dictionary<string, string> dctSubscriptions = new Dictionary<string, string>();
            try
            {
                string strAccessToken = await AzureConnectionManager.GetAccessToken(SubscriptionDetails.strClientId, SubscriptionDetails.strReDirectURI, SubscriptionDetails.strTenantName);

                // A null or empty token skips the listing and returns an empty dictionary.
                if (!string.IsNullOrEmpty(strAccessToken))
                {
                    TokenCloudCredentials token = new TokenCloudCredentials(strAccessToken);
                    SubscriptionClient subClient = new SubscriptionClient(token);
                    Task<SubscriptionListResult> results = subClient.Subscriptions.ListAsync(new CancellationToken());
                    // Reading Result blocks until the listing finishes. A failure there surfaces
                    // as an exception that is logged, and the dictionary is returned with whatever
                    // it holds.
                    foreach (Subscription sub in results.Result.Subscriptions)
                    {
                        // A repeated subscription ID keeps the first display name instead of
                        // throwing on Add.
                        if (!dctSubscriptions.ContainsKey(sub.SubscriptionId))
                        {
                            dctSubscriptions.Add(sub.SubscriptionId, sub.DisplayName);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("SubscriptionSelection", "GetSubscriptionID", ex.Message);
            }
            return dctSubscriptions;
        }

        #endregion RetrieveSubscriptionDetails

    }
}
