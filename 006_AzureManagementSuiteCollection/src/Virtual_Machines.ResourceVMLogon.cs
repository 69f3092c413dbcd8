/*
 * For each virtual machine in a subscription, reads logon event rows from the storage account
 * matched to that VM and writes one database row per entry that GetStartAndEndLogonEvents leaves
 * in the shared DataTable ra. GetResourceVMLogon opens the connection, calls ZapQuery on the
 * target table, then handles the VMs one after another. For each VM it resolves the resource
 * group, status and storage account and fetches events, then builds one INSERT per row of ra. The
 * connection is disposed in finally on success or failure.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Data;
using System.Threading;
using Microsoft.Azure;
using Microsoft.Azure.Insights;
using Microsoft.Azure.Insights.Models;
using Microsoft.Rest;
using Microsoft.Rest.Azure;
using Microsoft.Azure.Management.Compute.Models;
using Microsoft.Azure.Management.Network;
using Microsoft.WindowsAzure.Management.Compute;
using Microsoft.WindowsAzure.Management.Compute.Models;
using Microsoft.WindowsAzure.Storage.Table;
using Pelvera.Enterprise.Services.Logging;
using Microsoft.WindowsAzure.Management.Storage;
using Microsoft.WindowsAzure.Management.Storage.Models;
using Azure_Management_Suite_Common;

namespace Azure_Management_Suite_Collection
{
    public partial class Virtual_Machines : CommonClass
    {
        public async Task GetResourceVMLogon(string accessToken, KeyValuePair<string, string> strSubscriptionId)
        {
            IPage<Microsoft.Azure.Management.Compute.Models.VirtualMachine> _VirtualMachine = null;
            dynamic tableConnection = null;
            CancellationToken cancellationToken = new CancellationToken();
            ra = new DataTable();
            StringBuilder sbInsertQuery = new StringBuilder();
            // Fourteen columns: the values taken from each ra row fill the eight columns from
            // Account Name to Time Stamp, so ra must hold exactly eight columns in this order.
            String strColumntoInsert = "[VM Name],[Status],[Location],[Account Name],[Account Type],[Log on Time],[Log off Time],[Duration],[Partition Key],[Row Key],[Time Stamp],[Resource Group Name],[Subscription Name],[Subscription Id]";
            try
            {
                AddMachineAccountColumns(ra);
                tableConnection = GetObjectofDatabase(DatabaseName, "GetResourceVMLogon");
                ZapQuery(TableName, DatabaseName, "GetResourceVMLogon");
                _VirtualMachine = await GetVMs(accessToken, strSubscriptionId.Key);
                foreach (var oVirtualMachine in _VirtualMachine)
                {
                    // Cancellation is checked once per VM, so a VM already being processed runs to
                    // the end.
                    if (Azure_Management_Suite_Common.DisplayStatus.IsCanceled)
                        break;
                    // ra is reused for every VM; clearing it stops the previous VM's rows from
                    // being inserted again.
                    ra.Rows.Clear();
                    string Resourcegroup = GetDetailsFromID("resourceGroups", oVirtualMachine.Id);
                    string DisplayStatus = GetVMstatus(strSubscriptionId.Key, Resourcegroup, oVirtualMachine.Name, accessToken);
                    string strorageName = GetStorageName(oVirtualMachine);
                    var credentials = new TokenCloudCredentials(strSubscriptionId.Key, accessToken);
                    var storageClient = new Microsoft.Azure.Management.Storage.StorageManagementClient(credentials);
                    // The storage account list is fetched again for every VM.
                    var storageAccount = await storageClient.StorageAccounts.ListAsync(cancellationToken);
                    // Picks the first account whose name is a substring of the VM's storage name,
                    // so "store" can match before "mystore" if it is listed first; a null storage
                    // name matches nothing and the VM is skipped.
                    var ObjStorage = storageAccount.FirstOrDefault(p => strorageName != null && strorageName.Contains(p.Name));
                    if (ObjStorage == null)
                        continue;
                    // The account's resource group comes from its own Id, which can differ from
                    // the VM's group.
                    var keyResponse = await storageClient.StorageAccounts.ListKeysAsync(GetDetailsFromID("resourceGroups", ObjStorage.Id), ObjStorage.Name, cancellationToken);
                    var key = keyResponse.StorageAccountKeys.Key1;
                    List<DynamicTableEntity> rows = await EventsReports.GetEventsReport(ObjStorage.Name, key, oVirtualMachine.Name);
                    GetStartAndEndLogonEvents(rows, oVirtualMachine.Name);

                    foreach (DataRow dr in ra.Rows)
                    {
                        sbInsertQuery.Clear();
                        sbInsertQuery.Append("Insert Into " + TableName + "(" + strColumntoInsert + ") Values (");
                        sbInsertQuery.Append(ReplaceQuoteSqlite(oVirtualMachine.Name) + "," + ReplaceQuoteSqlite(DisplayStatus) + "," + ReplaceQuoteSqlite(oVirtualMachine.Location) + ",");
                        string str = "";
                        foreach (object item in dr.ItemArray)
                        {
                            string value = "";
                            // DBNull cells become empty strings before quoting.
                            if (item is DBNull)
                                value = "";
                            else
                                value = Convert.ToString(item);
                            // Each value carries a trailing comma that separates it from the
                            // resource group appended next.
                            str += ReplaceQuoteSqlite(value) + ",";
                        }
                        sbInsertQuery.Append(str);
                        sbInsertQuery.Append(ReplaceQuoteSqlite(Resourcegroup) + "," + ReplaceQuoteSqlite(strSubscriptionId.Value) + "," + ReplaceQuoteSqlite(strSubscriptionId.Key) + ")");
                        ExecuteQuery(sbInsertQuery.ToString(), tableConnection, "GetResourceVMLogon");
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception ends the whole run after logging only its message; rows already
                // inserted stay in the table.
                LogService.WriteToLog(MODULE_NAME, "GetResourceVMLogon", new string[] { ex.Message });
            }
            finally
            {
                ExecuteDisposeQuery(tableConnection, "GetResourceVMLogon");
            }
        }
    }
}
