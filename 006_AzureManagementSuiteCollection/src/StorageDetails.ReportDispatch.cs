/*
 * Builds one storage report across the user's subscriptions. GetStorageDetails logs the selected
 * report, records the generation time, acquires one access token and loads the subscriptions, then
 * sends each subscription to the collector that matches ReportName. GetSASlistForStorageAccounts
 * gathers SAS data for Resource Manager accounts and then for classic accounts. Failures are
 * logged and not rethrown.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Data.SQLite;
using Azure_Management_Suite_Common;
using Microsoft.Win32;
using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Management.Compute;
using Microsoft.Azure;
using Microsoft.Azure.Management.Storage.Models;
using Microsoft.WindowsAzure.Storage.Blob;
using Microsoft.WindowsAzure.Storage.Table;
using Microsoft.WindowsAzure.Storage.Queue;
using Microsoft.WindowsAzure.Storage.File;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Net.Http;
using System.Net.Http.Headers;
using Pelvera.Enterprise.Services.Logging;
using Azure_Management_Suite_Collection;


namespace Azure_Management_Suite_Collection
{
    public partial class StorageDetails:CommonClass
    {
        public async Task GetStorageDetails()
        {
            try
            {
                string accessToken = "";
                LogService.WriteToLog(MODULE_NAME, "GetStorageDetails", new string[] { "Selected Report: " + ReportName });
                Generatedon = DateTime.Now;
                GetSessionIndex();
                // The single token is reused for every subscription and every collector below.
                accessToken = await GetAccessToken(clientId, redirectClientUri, strTenantName, false);
                await DisplayStatus.AppendProgressStatus("", "Enumerating subscription details...");
                // Each pair is passed whole to the collectors, and its Value is shown as the
                // subscription name in progress messages.
                Dictionary<string, string> selectedSubscription = await GetSubscriptions(accessToken);
                foreach (KeyValuePair<string, string> strSubscriptionId in selectedSubscription)
                {
                    await DisplayStatus.AppendProgressStatus("", "Collecting storage details for the '" + strSubscriptionId.Value + "' subscription");
                    // ReportName is compared by exact, case-sensitive string equality. A name
                    // matching no branch still shows the status line above but collects nothing.
                    if (ReportName == "Account and Blobs")
                    {
                        await GetSASlistForStorageAccounts(accessToken, strSubscriptionId);
                        // Blob details are collected only after the SAS list for the same
                        // subscription has finished.
                        await GetBlobDetailsForStorageAccounts(accessToken, strSubscriptionId);

                    }
                    else if (ReportName == "Blobs SAS")
                    {
                        await GetBlobsSASdetails(accessToken, strSubscriptionId);
                    }
                    else if (ReportName == "Queues")
                    {
                        await GetQueues(accessToken, strSubscriptionId);
                    }

                    else if (ReportName == "Queues Storage Summary")
                    {
                        await GetQueueSASdetails(accessToken, strSubscriptionId);
                    }
                    else if (ReportName == "File Shares Summary")
                    {
                        await GetFileSharesSummary(accessToken, strSubscriptionId);
                    }
                    else if (ReportName == "File Shares and Directories" || ReportName == "File Shares and Files")
                    {
                        await GetStorageFileShares(accessToken, strSubscriptionId);
                    }
                }
            }
            catch (Exception Ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetStorageDetails", new string[] { Ex.Message });
            }
        }

        private async Task GetSASlistForStorageAccounts(string accessToken, KeyValuePair<string, string> strSubscriptionId)
        {
            try
            {
                await DisplayStatus.AppendProgressStatus("", "Collecting storage details for the " + strSubscriptionId.Value + " Subscription");
                await GetAzureRmBlobStorageSAS(accessToken, strSubscriptionId);
                // Classic accounts are processed after Resource Manager accounts. An exception in
                // the first call skips this one.
                await GetClassicBlobStorageSAS(accessToken, strSubscriptionId);

            }
            catch (Exception exp)
            {
                // Because this is logged and not rethrown, the caller still goes on to collect
                // blob details.
                LogService.WriteToLog(MODULE_NAME, "GetSASlistForStorageAccounts", new string[] { exp.Message });
            }

        }
    }
}
