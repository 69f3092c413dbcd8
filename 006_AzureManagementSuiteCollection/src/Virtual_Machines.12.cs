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
            dt = new DataTable();
            StringBuilder sbInsertQuery = new StringBuilder();
            String strColumntoInsert = "[VM Name],[Status],[Location],[Account Name],[Account Type],[Log on Time],[Log off Time],[Duration],[Partition Key],[Row Key],[Time Stamp],[Resource Group Name],[Subscription Name],[Subscription Id]";
            try
            {
                CreateDataTablecolumns(dt);
                tableConnection = GetObjectofDatabase(base.DatabaseName, "GetResourceVMLogon");
                CreateMetaDataOfTable(base.TableName, base.DatabaseName, "GetResourceVMLogon");
                _VirtualMachine = await GetResourceVM(accessToken, strSubscriptionId.Key);
                foreach (var oVirtualMachine in _VirtualMachine)
                {
                    if (Azure_Management_Suite_Common.DisplayStatus.IsCanceled)
                        break;
                    dt.Rows.Clear();
                    string Resourcegroup = GetRegexMatch("resourceGroups", oVirtualMachine.Id);
                    string DisplayStatus = GetVirtualmachinePowerStatus(strSubscriptionId.Key, Resourcegroup, oVirtualMachine.Name, accessToken);
                    string strorageName = AccountName(oVirtualMachine);
                    var credentials = new TokenCloudCredentials(strSubscriptionId.Key, accessToken);
                    var storageClient = new Microsoft.Azure.Management.Storage.StorageManagementClient(credentials);
                    var storageAccount = await storageClient.StorageAccounts.ListByResourceGroupAsync(Resourcegroup, cancellationToken);
                    var ObjStorage = storageAccount.First(p => strorageName.Contains(p.Name));
                    var keyResponse = await storageClient.StorageAccounts.ListKeysAsync(Resourcegroup, ObjStorage.Name, cancellationToken);
                    var key = keyResponse.StorageAccountKeys.Key1;
                    List<DynamicTableEntity> rows = await EventLogReader.Instance.GetEventsReport(ObjStorage.Name, key, oVirtualMachine.Name);
                    CreateResult(rows, oVirtualMachine.Name);

                    foreach (DataRow dr in dt.Rows)
                    {
                        sbInsertQuery.Clear();
                        sbInsertQuery.Append("Insert Into " + base.TableName + "(" + strColumntoInsert + ") Values (");
                        sbInsertQuery.Append(ReplaceQuoteSqlite(oVirtualMachine.Name) + "," + ReplaceQuoteSqlite(DisplayStatus) + "," + ReplaceQuoteSqlite(oVirtualMachine.Location) + ",");
                        string str = "";
                        foreach (object item in dr.ItemArray)
                        {
                            string value = "";
                            if (item is DBNull)
                                value = "";
                            else
                                value = Convert.ToString(item);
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
                LogService.WriteToLog(MODULE_NAME, "GetResourceVMLogon", new string[] { ex.Message });
            }
            finally
            {
                ExecuteDisposeQuery(tableConnection, "GetResourceVMLogon");
            }
        }
    }
}
