/*
 * Collects Azure Resource Manager virtual machine data for each subscription and writes it as rows
 * into a SQLite or SQL Server table. GetVMStorageProfileDetails opens the chosen back-end and
 * lists every VM by following the paged results. For each VM it fetches the instance view over
 * REST, lets three storage-profile helpers fill the shared myDT table, and turns each row into an
 * INSERT tagged with a new session index and timestamp. GetListVM runs the resource-model and
 * classic collectors for one subscription. GetResourceGroupVM writes one row per VM and stamps it
 * with the current SessionIndex and Generatedon fields.
 */
using System;
using System.Text;
using System.Linq;
using System.Data;
using System.Data.SQLite;
using System.Data.SqlClient;
using System.Net.Http;
using System.Windows;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Security.Cryptography;

using Newtonsoft;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Pelvera.Enterprise.Services.Logging;
using Microsoft.Azure;
using Microsoft.Azure.Management.Compute;
using Microsoft.Azure.Management.Compute.Models;
using Microsoft.Azure.Management.Network.Models;
using Microsoft.Azure.Management.Storage;
using Microsoft.Azure.Management.Storage.Models;

using Microsoft.Azure.ActiveDirectory.GraphClient.Extensions;
using Microsoft.IdentityModel.Clients.ActiveDirectory;

using Azure_Management_Suite_Common;
using static Azure_Management_Suite_Common.Common;
using RestSharp;
using Microsoft.Rest;
using System.Net.Http.Headers;
using Microsoft.Rest.Azure;
using System.Runtime.CompilerServices;
using Hyak.Common;

using Microsoft.WindowsAzure.Management;
using Microsoft.WindowsAzure.Management.Network;
using Microsoft.WindowsAzure.Management.Compute;
using Microsoft.WindowsAzure.Management.Sql;
using Microsoft.WindowsAzure.Management.Storage;
using Microsoft.WindowsAzure.Storage.Blob;
using Microsoft.WindowsAzure.Management.Compute.Models;

namespace Azure_Management_Suite_Collection
{
    public partial class Virtual_Machines : CommonClass
    {
        /// <summary>
        /// Builds storage-profile rows for every VM in every subscription the token can see, one
        /// INSERT per row in myDT, all under one new session index.
        /// </summary>
        private async Task GetVMStorageProfileDetails()
        {
            // Stays false when BackEndDatabase is neither SQLite nor SQL, so the whole collection
            // block is skipped.
            bool IsDatabaseConnectionOpened = false;
            // Only the connection matching BackEndDatabase is opened; the finally block closes
            // that same one.
            SQLiteConnection conn = null;
            SqlConnection SQLconn = null;
            try
            {
                LogService.WriteToLog(MODULE_NAME, "GetVMStorageProfileDetails", new string[] { "Selected Report: " + ReportName });
                // Captured once so every row written in this run shares the same "Status Recorded
                // as on" value.
                Generatedon = DateTime.Now;

                // The new session is one above the highest stored one, so a table whose max is 7
                // gets rows with session 8.
                int maxSessionID = GetMaxSessionIndex(DatabaseName, "SELECT MAX([Session Index]) FROM " + TableName);
                maxSessionID = maxSessionID + 1;
                // Stored in the field as well, so other collectors such as GetResourceGroupVM
                // stamp rows with the same session.
                SessionIndex = maxSessionID;

                await DisplayStatus.AppendProgressStatus("", "Checking the database connection");

                if (BackEndDatabase == DatabaseOption.SQLite)
                {
                    IsDatabaseConnectionOpened = OpenSQLiteConnection(DatabaseName, "GetVMStorageProfileDetails", out conn);
                }
                else if (BackEndDatabase == DatabaseOption.SQL)
                {
                    IsDatabaseConnectionOpened = OpenSQLConnection(DatabaseName, out SQLconn, "GetVMStorageProfileDetails");
                }

                if (IsDatabaseConnectionOpened == true)
                {
                    await DisplayStatus.AppendProgressStatus("", "Enumerating Subscription Details...");

                    AddColumns();

                    string sAccessToken = await GetAccessToken(clientId, redirectClientUri, strTenantName, false);
                    string accessToken = sAccessToken;

                    // One credential object serves every subscription's compute client below.
                    Microsoft.Rest.TokenCredentials tokenCredentials = new Microsoft.Rest.TokenCredentials(accessToken);

                    Dictionary<string, string> DictSubscription = await GetSubscriptions(accessToken);

                    // Suffix appended after each row's own values, supplying the session index and
                    // timestamp for the two extra columns named in the INSERT.
                    string CommonValues = "," + maxSessionID + "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss")) + "";
                    foreach (var SubscriptionDetail in DictSubscription)
                    {
                        await DisplayStatus.AppendProgressStatus("", "Collecting Virtual Machines for the " + SubscriptionDetail.Value + " Subscription");

                        // A fresh client per subscription, because the subscription is a property
                        // of the client rather than a call argument.
                        var client = new Microsoft.Azure.Management.Compute.ComputeManagementClient(tokenCredentials);
                        client.SubscriptionId = SubscriptionDetail.Key;

                        // ListAll returns only the first page; the loop follows NextPageLink until
                        // it is empty, gathering every VM.
                        IPage<Microsoft.Azure.Management.Compute.Models.VirtualMachine> virtualMachines = client.VirtualMachines.ListAll();
                        List<Microsoft.Azure.Management.Compute.Models.VirtualMachine> allVirtualMachines = new List<Microsoft.Azure.Management.Compute.Models.VirtualMachine>(virtualMachines);
                        while (!string.IsNullOrEmpty(virtualMachines.NextPageLink))
                        {
                            virtualMachines = client.VirtualMachines.ListAllNext(virtualMachines.NextPageLink);
                            allVirtualMachines.AddRange(virtualMachines);
                        }

                        sbLog = new StringBuilder();
                        foreach (var VM in allVirtualMachines)
                        {
                            // Cancelling returns from the whole method; the finally block still
                            // closes the connection.
                            if (DisplayStatus.IsCanceled) return;

                            // Cleared per VM so the previous VM's rows are not inserted again.
                            myDT.Rows.Clear();
                            int returnValue = 0;

                            // Resource Group collection
                            string VMId = VM.Id;
                            // The resource group is taken from the VM's resource Id, which the
                            // instance-view URL below needs.
                            string ResourceGroupName = GetDetailsFromID("resourceGroups", VMId);
                            string Location = VM.Location;
                            string VMName = VM.Name;
                            StorageProfile storageProfile = VM.StorageProfile;

                            string RequestURI = "";
                            JObject getVM = null;
                            string VMStatus = "";

                            RequestURI = string.Format("https://management.azure.com//subscriptions/{0}/resourceGroups/{1}/providers/Microsoft.Compute/virtualMachines/{2}/InstanceView?api-version=2016-03-30", SubscriptionDetail.Key, ResourceGroupName.ToLower(), VMName);
                            getVM = AzureRestApiCall(RequestURI, sAccessToken);
                            // The instance view's "statuses" entry is reduced to a single string
                            // for the status column.
                            VMStatus = ConvertJsonToString(getVM, "statuses");

                            VMClassicDetails lstvm = new VMClassicDetails();
                            lstvm.subscriptionName = SubscriptionDetail.Value;
                            lstvm.subscriptionId = SubscriptionDetail.Key;
                            lstvm.ResourceGroupName = ResourceGroupName;
                            lstvm.VMName = VMName;
                            lstvm.VMStatus = VMStatus;

                            // The rows inserted below are whatever these three calls leave in
                            // myDT; they share returnValue by reference.
                            GetImageReferenceInformation(ref returnValue, lstvm, storageProfile);
                            GetOSDiskInformation(ref returnValue, lstvm, storageProfile);
                            GetDataDiskInformation(ref returnValue, lstvm, storageProfile);

                            foreach (DataRow dr in myDT.Rows)
                            {
                                sbLog.Clear();
                                // Values must follow Fields order, then session index and
                                // timestamp, matching this column list.
                                sbLog.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");
                                string iField = "";
                                foreach (object item in dr.ItemArray)
                                {
                                    string sItem = "";
                                    // Null cells become empty strings, so each column still gets a
                                    // value.
                                    if (item is System.DBNull)
                                        sItem = "";
                                    else
                                        sItem = item.ToString();

                                    iField = iField + ReplaceQuoteSqlite(sItem) + ",";
                                }

                                // Drops the last separator, because CommonValues brings its own
                                // leading comma.
                                iField = iField.TrimEnd(',');
                                sbLog.Append(iField + CommonValues + ")");

                                // Uses the same back-end choice that opened the connection, so
                                // only the open connection is used.
                                if (BackEndDatabase == DatabaseOption.SQLite)
                                {
                                    ExecuteSQLiteQuery(sbLog.ToString(), conn, "GetVMStorageProfileDetails");
                                }
                                else if (BackEndDatabase == DatabaseOption.SQL)
                                {
                                    ExecuteSQLQuery(sbLog.ToString(), SQLconn, "GetVMStorageProfileDetails");
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed. Any subscriptions not yet processed are
                // skipped, and rows already inserted stay.
                LogService.WriteToLog(MODULE_NAME, "GetVMStorageProfileDetails", new string[] { ex.Message });

            }
            finally
            {
                // Runs even after an early cancel return or an exception.
                if (BackEndDatabase == DatabaseOption.SQLite)
                {
                    CloseSQLiteConnection(conn);
                }
                else if (BackEndDatabase == DatabaseOption.SQL)
                {
                    CloseSQLConnection(SQLconn);
                }

            }
        }

        /// <summary>
        /// Collects both resource-model and classic VMs for one subscription, whose Key is the
        /// subscription Id and whose Value is its display name.
        /// </summary>
        async Task GetListVM(string accessToken, KeyValuePair<string, string> kvpSubscriptionId)
        {
            try
            {
                await DisplayStatus.AppendProgressStatus("", "Collecting Virtual Machines for the " + kvpSubscriptionId.Value + " Subscription");
                // GetResourceGroupVM logs its own errors, so a failure there still lets the
                // classic pass run.
                await GetResourceGroupVM(accessToken, kvpSubscriptionId);
                await GetClassicGroupVM(accessToken, kvpSubscriptionId);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetListVM", new string[] { ex.Message });

            }
            finally
            {
            }
        }
        /// <summary>
        /// Writes one row per resource-model VM, using the session index and timestamp already held
        /// in SessionIndex and Generatedon.
        /// </summary>
        async Task GetResourceGroupVM(string accessToken, KeyValuePair<string, string> strSubscriptionId)
        {
            StringBuilder InsertQuery = new StringBuilder();
            string ResourceGroupName = "";
            string vmStatus = "";
            dynamic DatabaseObject = null;
            string Adminuser = "";
            try
            {
                // Same trailing session and timestamp values as CommonValues in
                // GetVMStorageProfileDetails, read from the shared fields.
                string SubscriptionInfo = "," + SessionIndex + "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));

                // The database handle is typed dynamic so one code path serves either back-end; it
                // is released in the finally block.
                DatabaseObject = GetObjectofDatabase(DatabaseName, "GetResourceGroupVM");

                IPage<Microsoft.Azure.Management.Compute.Models.VirtualMachine> virtualMachines = await GetVMs(accessToken, strSubscriptionId.Key);
                foreach (var VM in virtualMachines)
                {
                    // Break rather than return, so the finally block still disposes the handle.
                    if (DisplayStatus.IsCanceled) break;

                    InsertQuery.Clear();
                    ResourceGroupName = GetDetailsFromID("resourceGroups", VM.Id);

                    vmStatus = GetVMstatus(strSubscriptionId.Key, ResourceGroupName, VM.Name, accessToken);

                    OSProfile objOSProfile = VM.OsProfile;
                    // VMs without an OS profile get an empty admin user instead of failing on
                    // null.
                    if (objOSProfile != null)
                    {
                        Adminuser = objOSProfile.AdminUsername;
                    }
                    else
                    {
                        Adminuser = "";
                    }

                    InsertQuery.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on])" + " Values (");
                    // Nine values in the table's Fields order. The fourth is always empty, and the
                    // fifth marks the row as a resource-model VM, unlike the classic collector's
                    // rows.
                    string vlTier = String.Format("{0},{1},{2},{3},{4},{5},{6},{7},{8}",
                        ReplaceQuoteSqlite(VM.Name),
                        ReplaceQuoteSqlite(vmStatus),
                        ReplaceQuoteSqlite(VM.Location),
                        ReplaceQuoteSqlite(""),
                        ReplaceQuoteSqlite("Resource Model"),
                        ReplaceQuoteSqlite(Adminuser),
                        ReplaceQuoteSqlite(ResourceGroupName),
                        ReplaceQuoteSqlite(strSubscriptionId.Value),
                        ReplaceQuoteSqlite(strSubscriptionId.Key));
                    InsertQuery.Append(vlTier + SubscriptionInfo + ")");
                    ExecuteQuery(InsertQuery.ToString(), DatabaseObject, "GetResourceGroupVM");
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetResourceGroupVM", new string[] { ex.Message });
            }
            finally
            {
                // Runs whether the loop finished, was cancelled or threw, so the handle is
                // released once per call.
                ExecuteDisposeQuery(DatabaseObject, "GetResourceGroupVM");
                InsertQuery.Clear();
            }
        }
    }
}
