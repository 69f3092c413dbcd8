/*
 * Runs Azure virtual machine reports for this partial Virtual_Machines class. GetVMReports gets
 * one Azure Resource Manager token, enumerates the subscriptions and, for each one, dispatches on
 * ReportName to a report-specific collector. GetVMDetails instead writes one SQL insert per VM
 * into TableName under a new session index, built from the subscription, resource group, VM name,
 * status, location and license type. Both methods set Generatedon at the start and log exceptions
 * instead of rethrowing them, so callers never see a failure.
 */
using Microsoft.Azure.Management.Compute;
using Microsoft.Azure.Management.Compute.Models;
using Microsoft.Azure.Management.ResourceManager;
using Microsoft.Azure.Management.ResourceManager.Models;
using Microsoft.Rest.Azure;
using Microsoft.WindowsAzure;
using Microsoft.WindowsAzure.Management.Compute;
using Microsoft.WindowsAzure.Management.Compute.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RestSharp;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Text;
using System.Threading.Tasks;

namespace Azure_Management_Suite_Collection
{
    public partial class Virtual_Machines : CommonClass
    {
        public async Task GetVMReports()
        {
            try
            {
                Generatedon = DateTime.Now;
                // Three report names skip GetSessionIdx; every other name, including one that
                // matches no case below, calls it first.
                if (ReportName != "User Log on/off History" && ReportName != "Usage Timeline History" && ReportName != "Password Change Report")
                {
                    GetSessionIdx();
                }
                // The token is fetched once and reused for every subscription and report call
                // below.
                var accessToken = await GetAccessToken(clientId, redirectClientUri, strTenantName, false);//for connecting to Azure RM
                string AzureToken = accessToken;
                await Azure_Management_Suite_Common.DisplayStatus.AppendProgressStatus("", "Enumerating Subscription Details...");
                var subscriptions = await GetSubscriptions(AzureToken);
                foreach (var subscription in subscriptions)
                {
                    // A ReportName matching no case does nothing per subscription, though the
                    // token and subscription list are still fetched. "Removed VMs" takes its
                    // arguments in the reverse order (subscription, token).
                    switch (ReportName)
                    {
                        case "List of VMs":
                            await GetListVM(AzureToken, subscription);
                            break;
                        case "List Categories of VM":
                            await GetCategoriesVM(AzureToken, subscription);
                            break;
                        case "User Log on/off History":
                            await GetResourceVMLogon(AzureToken, subscription);
                            break;
                        case "Usage Timeline History":
                            await GetUPTimeReports(AzureToken, subscription);
                            break;
                        case "Access Control Lists":
                            await GetVMAcl(AzureToken, subscription);
                            break;
                        case "Password Change Report":
                            await GetResourceGroupVMPassowrd(AzureToken, subscription);
                            break;
                        case "Removed VMs":
                            await CollectVM(subscription, AzureToken);
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception from any subscription ends the loop for all remaining
                // subscriptions; only the message is logged.
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(MODULE_NAME, "GetVMReports", new string[] { ex.Message });
            }
        }

        public async Task GetVMDetails()
        {
            string AzureToken = "";
            dynamic obj = null;
            try
            {
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(MODULE_NAME, "GetVMDetails", new string[] { "Selected Report: " + ReportName });
                Generatedon = DateTime.Now;
                // The new session index is one above the current maximum; for example, a maximum
                // of 7 gives 8 to every row written in this run.
                int index = GetMaxSessionIndex(DatabaseName, "SELECT MAX([Session Index]) FROM " + TableName + "");
                index++;
                SessionIndex = index;
                await Azure_Management_Suite_Common.DisplayStatus.AppendProgressStatus("", "Checking the database connection");
                // obj is the database handle shared by all inserts and released in the finally
                // block.
                obj = GetObjectofDatabase(DatabaseName, "GetVMDetails");
                if (true) //collecting Azure VMs only
                {
                    var accessToken = await GetAccessToken(clientId, redirectClientUri, strTenantName, false);//for connecting to Azure RM
                    AzureToken = accessToken;
                    await Azure_Management_Suite_Common.DisplayStatus.AppendProgressStatus("", "Enumerating Subscription Details...");
                    var subscriptions = await GetSubscriptions(AzureToken);
                    var StringBuilder1 = new StringBuilder();
                    foreach (var subscription in subscriptions)
                    {
                        string _Data = null, _Data1 = null, _Data2 = null;
                        await Azure_Management_Suite_Common.DisplayStatus.AppendProgressStatus("", "Collecting Virtual Machines for the " + subscription.Value + " Subscription");
                        var vms = await GetVMs(AzureToken, subscription.Key);
                        // The session index and timestamp suffix is built once per subscription
                        // and appended to every row; it starts with a comma because the license
                        // type before it has none.
                        string value = $",{index},{ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"))}";
                        foreach (var vm in vms)
                        {
                            // Cancelling breaks only this VM loop, so the outer loop still fetches
                            // the VMs of each remaining subscription before breaking again.
                            if (Azure_Management_Suite_Common.DisplayStatus.IsCanceled)
                            {
                                break;
                            }
                            // The builder is reused across VMs, so it is cleared so that each pass
                            // holds one statement.
                            StringBuilder1.Clear();
                            // Fields must name columns in the order of the five values appended
                            // here plus the two before them: subscription name, subscription id,
                            // resource group, VM name, status, location, license type.
                            StringBuilder1.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");
                            StringBuilder1.Append(ReplaceQuoteSqlite(subscription.Value) + ",");
                            StringBuilder1.Append(ReplaceQuoteSqlite(subscription.Key) + ",");
                            // Collect common properties
                            _Data = vm.Id;
                            var _Data5 = vm.LicenseType;
                            _Data1 = vm.Location;
                            _Data2 = vm.Name;
                            string resourceGroupName = "";
                            // The resource group is read from the VM's resource ID before _Data is
                            // overwritten with the status on the next line.
                            resourceGroupName = GetDetailsFromID("resourceGroups", _Data);
                            _Data = GetVMstatus(subscription.Key, resourceGroupName, _Data2, AzureToken);

                            StringBuilder1.Append(ReplaceQuoteSqlite(resourceGroupName) + ",");
                            StringBuilder1.Append(ReplaceQuoteSqlite(_Data2) + ",");
                            StringBuilder1.Append(ReplaceQuoteSqlite(_Data) + ",");
                            StringBuilder1.Append(ReplaceQuoteSqlite(_Data1) + ",");
                            // No trailing comma here, since the suffix in value supplies the
                            // separator.
                            StringBuilder1.Append(ReplaceQuoteSqlite(_Data5));
                            StringBuilder1.Append(value);
                            StringBuilder1.Append(")");

                            // Each row is executed at once; a failing insert jumps to the catch
                            // and stops all remaining VMs and subscriptions.
                            ExecuteQuery(StringBuilder1.ToString(), obj, "GetVMDetails");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog(MODULE_NAME, "GetVMDetails", new string[] { ex.Message });
            }
            finally
            {
                // Runs after success, failure or cancellation; obj is still null if an exception
                // occurred before it was assigned.
                ExecuteDisposeQuery(obj, "GetVMDetails");
            }
        }
    }
}
