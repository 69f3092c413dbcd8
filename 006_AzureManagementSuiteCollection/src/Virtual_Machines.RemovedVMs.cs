/*
 * Finds virtual machines that were created through resource-group deployments but no longer exist,
 * and records them in a SQLite table. CollectVM pages through the subscription's deployments and
 * its Resource Manager machines by following NextPageLink, loads the classic roles, and passes all
 * three lists to GetListofRemovedVM. GetListofRemovedVM writes one row for each deployed machine
 * name found in neither machine list. Each row carries the SessionIndex that GetSessionIdx sets,
 * so GetSessionIdx must run first. The shared DataTable ra is created before each collection and
 * cleared and disposed after it.
 */
using Microsoft.Azure.Insights;
using Microsoft.Azure.Insights.Models;
using Microsoft.Azure.Management.Compute;
using Microsoft.Azure.Management.Compute.Models;
using Microsoft.Azure.Management.Network;
using Microsoft.Azure.Management.Network.Models;
using Microsoft.Azure.Management.Resources;
using Microsoft.Azure.Management.Storage;
using Microsoft.Rest;
using Microsoft.Rest.Azure;
using Microsoft.Rest.Serialization;
using Microsoft.WindowsAzure.Management.Compute.Models;
using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Storage.File;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Diagnostics.Eventing.Reader;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Pelvera.Enterprise.Services;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite_Collection
{
    public partial class Virtual_Machines : CommonClass
    {
        /// <summary>
        /// Pairs each start record with a later record for the same account and adds one "User" row
        /// per pair to ra.
        /// </summary>
        private void GetLatestStartEndTime(List<ResultInfo> lstActivityInfoStart, List<ResultInfo> lstActivityInfo)
        {
            ResultInfo objActivityInfoEnd = null;
            String strTimeDifference = "";

            try
            {
                foreach (var objStartTime in lstActivityInfoStart)
                {
                    // Find returns the first match in list order, which is not necessarily the
                    // nearest later time; a record with an equal time is never a match.
                    objActivityInfoEnd = lstActivityInfo.Find(x => x.Accountname == objStartTime.Accountname
                                                                    && DateTime.Parse(x.dtTime) > DateTime.Parse(objStartTime.dtTime));

                    if (objActivityInfoEnd != null)
                    {
                        TimeSpan tmTimeSpan = DateTime.Parse(objActivityInfoEnd.dtTime) - DateTime.Parse(objStartTime.dtTime);
                        // Parts are not zero-padded, so a gap of 1 day, 2 hours, 3 minutes and 4
                        // seconds gives "1:2:3:4".
                        strTimeDifference = (tmTimeSpan).Days + ":"
                                            + (tmTimeSpan).Hours + ":"
                                            + (tmTimeSpan).Minutes + ":"
                                            + (tmTimeSpan).Seconds;

                        // A start record with no later record for its account adds no row.
                        ra.Rows.Add(objStartTime.Accountname, "User", objStartTime.dtTime, objActivityInfoEnd.dtTime, strTimeDifference, objStartTime.PartitionKey, objStartTime.RowKey, objStartTime.timeStamp);
                    }
                }
            }
            catch (Exception ex)
            {
                // A time that fails to parse ends the whole loop, but rows already added stay in
                // ra.
                LogService.WriteToLog(MODULE_NAME, "GetLatestStartEndTime", new String[] { ex.Message });
            }
        }

        private async Task PrepareReport(KeyValuePair<String, String> subscriptionId, string accessToken)
        {
            try
            {
                // Any other TabName value does nothing.
                switch (TabName)
                {
                    case "Summary":
                        await GetVMDetails();
                        break;
                    case "Hardware":
                        await GetVMHardWareProfileDetails();
                        break;
                    case "Network":
                        await GetVMNetworkProfileDetails();
                        break;
                    case "Storage":
                        await GetVMStorageProfileDetails();
                        break;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "PrepareReport", new String[] { ex.Message });
            }
        }

        private async Task<List<Role>> CollectVM(KeyValuePair<String, String> subscriptionId, string accessToken)
        {
            List<Role> lstRole = null;

            IPage<Microsoft.Azure.Management.Resources.Models.DeploymentExtended> objDeployInfo = null;
            List<Microsoft.Azure.Management.Resources.Models.DeploymentExtended> objDeployExtendedInfo = new List<Microsoft.Azure.Management.Resources.Models.DeploymentExtended>();
            try
            {
                // If any page fails, the deployments gathered so far are kept and the code moves
                // on.
                objDeployInfo = getListofVMUsingHttp(subscriptionId, accessToken);
                objDeployExtendedInfo.AddRange(objDeployInfo);

                // Paging stops when the service returns an empty or null NextPageLink.
                while (!System.String.IsNullOrEmpty(objDeployInfo.NextPageLink))
                {
                    objDeployInfo = getListofVMUsingHttp(subscriptionId, accessToken, objDeployInfo.NextPageLink);
                    objDeployExtendedInfo.AddRange(objDeployInfo);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "CollectVM", new String[] { "Error in CollectVM   :" + ex.Message });
            }


            IPage<Microsoft.Azure.Management.Compute.Models.VirtualMachine> vmList1 = null;
            List<Microsoft.Azure.Management.Compute.Models.VirtualMachine> vmList2 = null;
            try
            {
                vmList1 = getVMListUsingHttp(subscriptionId, accessToken);
                // The first page is copied into vmList2, and later pages are appended to it.
                vmList2 = new List<Microsoft.Azure.Management.Compute.Models.VirtualMachine>(vmList1);

                while (!System.String.IsNullOrEmpty(vmList1.NextPageLink))
                {
                    vmList1 = getVMListUsingHttp(subscriptionId, accessToken, vmList1.NextPageLink);
                    vmList2.AddRange(vmList1);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "CollectVM", new String[] { "Error in getVMListUsingHttp   :" + ex.Message });
            }

            try
            {
                // This list is also the return value, which stays null if this call throws.
                lstRole = await GetClassicVMlist(subscriptionId, accessToken);
                ra = new DataTable();

                // vmList2 holds the machines of every page fetched. If the first listing failed,
                // vmList2 is null.
                GetListofRemovedVM(subscriptionId, accessToken, objDeployExtendedInfo, vmList2, lstRole);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "CollectVM", new String[] { "Error in getCloudServicesVMListUsingHttp   :" + ex.Message });
            }
            finally
            {
                // Runs on success and on failure, so ra is empty and disposed once CollectVM
                // returns.
                ra.Rows.Clear();
                ra.Dispose();
            }

            return lstRole;
        }

        private void GetListofRemovedVM(KeyValuePair<String, String> subscriptionId, string accessToken, List<Microsoft.Azure.Management.Resources.Models.DeploymentExtended> objDeployExtendedInfo, IEnumerable<Microsoft.Azure.Management.Compute.Models.VirtualMachine> vmList1, List<Role> lstRole)
        {
            dynamic objConnection = null;
            StringBuilder strQuery = new StringBuilder();
            // The trailing values of every insert; with SessionIndex 5 this is ",5," followed by
            // the quoted generation time.
            string spParameter = ("," + SessionIndex) + "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));

            try
            {
                // One connection serves every insert in the loop.
                objConnection = GetObjectofDatabase(DatabaseName, "GetResourceGrRemovedVMs");
                foreach (var objDeployeInfo in objDeployExtendedInfo)
                {
                    strQuery.Clear();
                    // Null parameters become an empty string, which the following check skips.
                    String strPatameter = (((Microsoft.Azure.Management.Resources.Models.DeploymentProperties)objDeployeInfo.Properties).Parameters ?? "").ToString();
                    // The deployment parameters are read as text: everything from the first
                    // "virtualMachineName" onward, then the first {...} object after it. A
                    // deployment without that name (or without parameters) is not of a machine
                    // and is skipped.
                    if (strPatameter.IndexOf("virtualMachineName") < 0) continue;
                    string sub = strPatameter.Substring(strPatameter.IndexOf("virtualMachineName")).ToString();
                    // For indented text such as "virtualMachineName": { "value": "vm01" }, this is
                    // the length from the first '{' up to, but not including, the first '}'.
                    int index = sub.IndexOf('}') - sub.IndexOf('{');
                    string subString = sub.Substring(sub.IndexOf('{'), index).ToString();

                    // Takes the text after the last colon, here : "vm01" plus any trailing line
                    // break and spaces.
                    String strVMName = subString.Substring(subString.LastIndexOf(":"));
                    // The three trims remove, in order, the colon, the whitespace and then the
                    // quotes, leaving vm01.
                    strVMName = strVMName.Trim(':');
                    strVMName = strVMName.Trim();
                    strVMName = strVMName.Trim('"');

                    // Names must match exactly, including case, in either the Resource Manager
                    // list or the classic role list.
                    Microsoft.Azure.Management.Compute.Models.VirtualMachine objVMInfo = vmList1.FirstOrDefault(VM => VM.Name == strVMName);
                    Microsoft.WindowsAzure.Management.Compute.Models.Role objRole = lstRole.FirstOrDefault(rol => rol.RoleName == strVMName);

                    // Several deployments of the same missing name each insert their own row.
                    if (objVMInfo == null && objRole == null)
                    {
                        strQuery.Clear();
                        // Fields must name four columns in the same order as strValues.
                        strQuery.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");
                        // The values are the machine name, an empty value, then the subscription
                        // value and the subscription key.
                        String strValues = String.Format("{0},{1},{2},{3}", ReplaceQuoteSqlite(strVMName), ReplaceQuoteSqlite(""), ReplaceQuoteSqlite(subscriptionId.Value), ReplaceQuoteSqlite(subscriptionId.Key));
                        strQuery.Append(strValues + spParameter + ")");

                        ExecuteQuery(strQuery.ToString(), objConnection, "GetResourceGrRemovedVMs");                      
                    }
                }

                ExecuteDisposeQuery(objConnection);               
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetRemovedVMs", new String[] { ex.Message });
            }
            finally
            {
                // Also reached after a logged error, so the connection is passed to
                // ExecuteDisposeQuery on both paths.
                ExecuteDisposeQuery(objConnection);
            }
        }

        private void GetSessionIdx()
        {
            int Idx = 0;

            // The next session number is one more than the highest stored index.
            Idx = GetMaxSessionIndex(DatabaseName, "SELECT MAX([Session Index]) FROM " + TableName);

            Idx++;
            SessionIndex = Idx;
        }

        private async Task Collect(KeyValuePair<String, String> subscriptionId, string accessToken)
        {
            try
            {                
                // PrepareReport1 replaces this table with the fetched one.
                ra = new DataTable();
                await PrepareReport1(accessToken, subscriptionId);              
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "Collect", new String[] { ex.Message });
            }
            finally
            {
                // Clears and disposes whichever table ra refers to at that point, which is the
                // fetched table if DTFetch succeeded.
                ra.Rows.Clear();
                ra.Dispose();
            }
        }

        private async Task PrepareReport1(string accessToken, KeyValuePair<String, String> strSubscriptionId)
        {
            try
            {
                // A failure here is logged under the "PrepareReport" label, and ra keeps the empty
                // table made in Collect.
                ra = DTFetch(DatabaseName, TableName);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "PrepareReport", new String[] { ex.Message });
            }
        }

    }
}
