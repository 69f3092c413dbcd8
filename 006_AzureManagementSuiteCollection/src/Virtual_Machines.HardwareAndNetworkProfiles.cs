/*
 * Collects virtual machine hardware and network details for each subscription returned by
 * GetSubscriptions and writes them as insert statements into this.TableName. Both methods follow
 * the same path. They compute the next session index, open a SQLite or SQL Server connection
 * depending on Common.BackEndDatabase, get an access token, page through every VM with a
 * ComputeManagementClient, and fetch each machine's instance view over REST for its status. The
 * hardware path adds size figures from the VirtualMachineSizes list. The network path fills the
 * shared myDT table through GetVMNetworkInterfaceDetails and inserts each of its rows. Errors are
 * logged, and the connection is closed in finally.
 */
using Microsoft.Rest.Azure;
using Microsoft.Rest;
using Microsoft.Azure.Management.Compute;
using Microsoft.Azure.Management.Compute.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Net.Http;
using System.Data;
using System.Data.SQLite;
using Pelvera.Enterprise.Services.Logging;
using System.Data.SqlClient;
using Azure_Management_Suite_Common;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;

namespace Azure_Management_Suite_Collection
{
    public partial class Virtual_Machines : CommonClass
    {
        /// <summary>
        /// Writes one row per virtual machine: subscription name and ID, resource group, machine
        /// name, instance-view status, size name, and the five figures of the matching size entry.
        /// SessionIndex and Generatedon are set once per call, so every row of one run shares the
        /// same two trailing values.
        /// </summary>
        public async Task GetVMHardWareProfileDetails()
        {
            string jsonResponse;
            SQLiteConnection conLite = null;
            SqlConnection con = null;
            bool retVal = false;

            try
            {
                LogService.WriteToLog(MODULE_NAME, "GetVMHardWareProfileDetails", new string[] { "Selected Report: " + this.ReportName });

                this.Generatedon = DateTime.Now;

                //Get the maximum session index and use 'current index +1' as the session index for the current session.
                SessionIndex = GetMaxSessionIndex(DatabaseName, "SELECT MAX([Session Index]) FROM " + this.TableName) + 1;
                // The session index from the line above is the table's current maximum plus one.
                // For example, a MAX of 4 gives session 5. If the query yields null,
                // GetMaxSessionIndex returns 0, so the first session is 1.
                await DisplayStatus.AppendProgressStatus("", "Checking the database connection");
                // If BackEndDatabase matches neither option, no connection is opened, retVal stays
                // false, and the method returns at the next check.
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    retVal = Common.OpenSQLiteConnection(this.DatabaseName, "GetVMHardWareProfileDetails", out conLite);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    retVal = Common.OpenSQLConnection(this.DatabaseName, out con, "GetVMHardWareProfileDetails");
                }

                if (retVal == false)
                {
                    // Returning inside the try still runs the finally block, so the close call for
                    // the selected backend is made even here.
                    return;
                }

                await DisplayStatus.AppendProgressStatus("", "Enumerating Subscription Details...");

                // The same token string is used three ways: it is wrapped for the SDK client,
                // passed to GetSubscriptions, and passed raw to AzureRestApiCall for the
                // instance-view request.
                jsonResponse = await (this.GetAccessToken(this.clientId, this.redirectClientUri, this.strTenantName, false));

                var token2 = new TokenCredentials(jsonResponse);

                var providerCredentials = token2;
                // TokenCredentials derives from ServiceClientCredentials, so this cast yields the
                // same object rather than null.
                ServiceClientCredentials providerUcp = providerCredentials as ServiceClientCredentials;

                // Each entry's Key is the subscription ID and is set on the compute client. Its
                // Value is shown in progress messages and stored as the first column.
                var ProviderSubscriptions = await (this.GetSubscriptions(jsonResponse));

                foreach (var Subscription in ProviderSubscriptions)
                {
                    await (DisplayStatus.AppendProgressStatus("", "Collecting Virtual Machines for the " + Subscription.Value + " Subscription"));

                    // A new client is built per subscription because SubscriptionId is a property
                    // of the client, and every list call below is scoped by it.
                    ComputeManagementClient comp_client = new ComputeManagementClient(providerUcp); //Compute MGMT PORTAL
                    comp_client.SubscriptionId = Subscription.Key;
                    // ListAll returns only the first page. The loop follows NextPageLink until it
                    // is null or empty. For example, three pages means the first page is copied
                    // here, then two ListAllNext calls follow.
                    var vms = comp_client.VirtualMachines.ListAll();
                    List<VirtualMachine> allVms = new List<VirtualMachine>(vms);
                    while (!string.IsNullOrEmpty(vms.NextPageLink))
                    {
                        vms = comp_client.VirtualMachines.ListAllNext(vms.NextPageLink);
                        allVms.AddRange(vms);
                    }


                    string finalResult;

                    string Id = "";
                    string location = "";
                    string name = "";
                    IList<VirtualMachineExtension> extensions = null;
                    string vmSize = "";
                    string vmStatus = "";
                    string url1 = "";
                    int? MemoryInMB;
                    int? NumberOfCores;
                    int? OsDiskSizeInMB;
                    int? ResourceDiskSizeInMB;
                    int? MaxDataDiskCount;
                    StringBuilder sbQuery = new StringBuilder();

                    // Built once per subscription and appended last to every insert. It starts
                    // with a comma because it follows the final value in the list.
                    finalResult = "," + SessionIndex + "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));
                    foreach (VirtualMachine m in allVms)
                    {
                        // Cancellation is checked before each machine. Rows already inserted stay
                        // in the table, and finally still closes the connection.
                        if (DisplayStatus.IsCanceled)
                        {
                            return;
                        }

                        string Id1 = "";
                        JObject jsonObj = null;
                        string asID1;

                        sbQuery.Clear();
                        // The value order below has to match this.Fields: subscription name,
                        // subscription ID, resource group, name, status, size, memory, cores, OS
                        // disk, resource disk, max data disks, then the two columns named here.
                        sbQuery.Append("Insert Into " + this.TableName + "(" + this.Fields + ",[Session Index],[Status Recorded as on]) Values (");
                        sbQuery.Append(ReplaceQuoteSqlite(Subscription.Value) + ",");
                        sbQuery.Append(ReplaceQuoteSqlite(Subscription.Key) + ",");

                        
                        Id = m.Id;
                        location = m.Location;
                        name = m.Name;
                        // A null Resources list is replaced with an empty one, so the extension
                        // loop is skipped instead of throwing.
                        extensions = m.Resources ?? new List<VirtualMachineExtension>();
                        vmSize = m.HardwareProfile.VmSize;


                        // Starts with the value GetDetailsFromID takes from the machine's own ID
                        // under the resourceGroups key, followed by a comma.
                        string output1 = GetDetailsFromID("resourceGroups", Id) + ",";

                        // Each pass replaces output1, so after the loop it holds only the last
                        // extension's value. A machine without extensions keeps its own resource group.
                        foreach(VirtualMachineExtension vme in extensions){
                            Id1 = vme.Name;
                            asID1 = vme.Id;
                            
                            Id1 = GetDetailsFromID("resourceGroups", asID1);
                            
                            output1 = Id1 + ",";

                        }

                        // Strips the single trailing comma added above or inside the loop.
                        output1 = output1.TrimEnd(',');



                        url1 = "https://management.azure.com//subscriptions/{0}/resourceGroups/{1}/providers/Microsoft.Compute/virtualMachines/{2}/InstanceView?api-version=2016-03-30";
                        // The lowercased group and the machine name fill the path, and the
                        // subscription ID fills the first slot. The API version is fixed in the
                        // template.
                        url1 = string.Format(url1, Subscription.Key, output1.ToLower(), name);
                        jsonObj = AzureRestApiCall(url1, jsonResponse);
                        // The "statuses" part of the instance-view response is flattened by
                        // ConvertJsonToString into the single status column.
                        vmStatus = ConvertJsonToString(jsonObj, "statuses");

                        // The same lowercased group used in the URL is stored, so the table
                        // matches the request that was made.
                        sbQuery.Append(ReplaceQuoteSqlite(output1.ToLower()) + ",");
                        sbQuery.Append(ReplaceQuoteSqlite(name) + ",");
                        sbQuery.Append(ReplaceQuoteSqlite(vmStatus) + ",");
                        sbQuery.Append(ReplaceQuoteSqlite(vmSize) + ",");

                        try
                        {
                            // The size list is requested per machine for that machine's location.
                            // Only the first entry whose Name equals vmSize contributes figures,
                            // and break stops the scan there.
                            var sizes = comp_client.VirtualMachineSizes.List(location).ToList();
                            foreach (var size in sizes)
                            {
                                if (size.Name == vmSize)
                                {
                                    MemoryInMB = size.MemoryInMB;
                                    // A null int? prints as an empty string, so a missing figure
                                    // still adds its slot followed by a comma.
                                    sbQuery.Append(ReplaceQuoteSqlite(MemoryInMB.ToString()) + ",");

                                    NumberOfCores = size.NumberOfCores;
                                    sbQuery.Append(ReplaceQuoteSqlite(NumberOfCores.ToString()) + ",");

                                    OsDiskSizeInMB = size.OsDiskSizeInMB;
                                    sbQuery.Append(ReplaceQuoteSqlite(OsDiskSizeInMB.ToString()) + ",");

                                    ResourceDiskSizeInMB = size.ResourceDiskSizeInMB;
                                    sbQuery.Append(ReplaceQuoteSqlite(ResourceDiskSizeInMB.ToString()) + ",");

                                    MaxDataDiskCount = size.MaxDataDiskCount;
                                    // The last figure gets no comma of its own because finalResult
                                    // begins with one.
                                    sbQuery.Append(ReplaceQuoteSqlite(MaxDataDiskCount.ToString()));

                                    break;
                                }

                            }

                        }
                        catch (Exception e)
                        {
                            // A failure while listing sizes is logged, and the insert below still
                            // runs with the values gathered so far.
                            LogService.WriteToLog(MODULE_NAME, "GetVMHardWareProfileDetails", new string[] { e.Message });
                        }

                        // Closes the values list with the session index and timestamp.
                        sbQuery.Append(finalResult + ")");

                        // The statement goes to whichever connection the backend check opened at
                        // the start.
                        if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                        {
                            Common.ExecuteSQLiteQuery(sbQuery.ToString(), conLite, "GetVMHardWareProfileDetails");
                        }
                        else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                        {
                            Common.ExecuteSQLQuery(sbQuery.ToString(), con, "GetVMHardWareProfileDetails");
                        }


                    }

                }

            }
            catch (Exception e)
            {
                // Any other exception ends the whole run, including the remaining subscriptions.
                // Only the message is logged.
                LogService.WriteToLog(MODULE_NAME, "GetVMHardWareProfileDetails", new string[] { e.Message });
                return;
            }
            finally
            {
                // The close matches the backend chosen at the start, whether the run finished,
                // returned early, or failed.
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    Common.CloseSQLiteConnection(conLite);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    Common.CloseSQLConnection(con);
                }
            }

        } // end of GetVMHardWareProfileDetails


        /// <summary>
        /// Writes one or more rows per network interface of each virtual machine. The row contents
        /// come from myDT as filled by GetVMNetworkInterfaceDetails, so the column set is whatever
        /// that table defines rather than a fixed list here.
        /// </summary>
        public async Task GetVMNetworkProfileDetails()
        {
            string jsonResponse;
            bool retVal = false;
            SQLiteConnection conLite = null;
            SqlConnection con = null;

            try
            {
                LogService.WriteToLog(MODULE_NAME, "GetVMNetworkProfileDetails", new string[] { "Selected Report: " + this.ReportName });

                this.Generatedon = DateTime.Now;
            
                //Get the maximum session index and use 'current index +1' as the session index for the current session.
                SessionIndex = GetMaxSessionIndex(DatabaseName, "SELECT MAX([Session Index]) FROM " + this.TableName) + 1;
                await DisplayStatus.AppendProgressStatus("", "Checking the database connection");
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    retVal = Common.OpenSQLiteConnection(this.DatabaseName, "GetVMNetworkProfileDetails", out conLite);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    retVal = Common.OpenSQLConnection(this.DatabaseName, out con, "GetVMNetworkProfileDetails");
                }

                if (retVal == false)
                {
                    return;
                }

                await DisplayStatus.AppendProgressStatus("", "Enumerating Subscription Details...");

                // Called before the token is requested, so any state it sets is in place before myDT
                // is filled below.
                this.AddColumns();

                // As in the hardware path, this token both backs the SDK client and is passed raw
                // to the REST and interface lookups.
                jsonResponse = await (this.GetAccessToken(this.clientId, this.redirectClientUri, this.strTenantName, false));

                var token2 = new TokenCredentials(jsonResponse);

                var providerCredentials = token2;
                ServiceClientCredentials providerUcp = providerCredentials as ServiceClientCredentials;

                var ProviderSubscriptions = await (this.GetSubscriptions(jsonResponse));
                foreach (var Subscription in ProviderSubscriptions)
                {
                    await (DisplayStatus.AppendProgressStatus("", "Collecting Virtual Machines for the " + Subscription.Value + " Subscription"));

                    // One client per subscription, since SubscriptionId is set on the client and
                    // scopes the paged VM listing.
                    ComputeManagementClient comp_client = new ComputeManagementClient(providerUcp); //Compute MGMT PORTAL
                    comp_client.SubscriptionId = Subscription.Key;
                    var vms = comp_client.VirtualMachines.ListAll();
                    List<VirtualMachine> allVms = new List<VirtualMachine>(vms);
                    while (!string.IsNullOrEmpty(vms.NextPageLink))
                    {
                        vms = comp_client.VirtualMachines.ListAllNext(vms.NextPageLink);
                        allVms.AddRange(vms);
                    }

                    string Id = "";
                    string location = "";
                    string name = "";
                    NetworkProfile networkprofile = null;
                    string resourceGroup = "";
                    string finalResult;
                    StringBuilder sbQuery = new StringBuilder();

                    // Per machine, the status is fetched once. Then each attached interface is
                    // processed in turn.
                    foreach (VirtualMachine m in allVms)
                    {

                        // Cancellation is checked before each machine. Inserts already made
                        // remain, and finally closes the connection.
                        if (DisplayStatus.IsCanceled)
                        {
                            return;
                        }

                        Id = m.Id;
                        // Here the resource group always comes from the machine's own ID. The
                        // hardware path may take it from an extension instead.
                        resourceGroup = GetDetailsFromID("resourceGroups", Id);
                        location = m.Location;
                        name = m.Name;
                       
                        networkprofile = m.NetworkProfile;

                        string id2 = "";
                        string url2 = "";
                        string networkInterfaceName = "";
                        string vmStatus = "";
                        JObject jsonObj = null;
                        jsonObj = null;
                        networkInterfaceName = "";
                        vmStatus = "";
                        url2 = "https://management.azure.com//subscriptions/{0}/resourceGroups/{1}/providers/Microsoft.Compute/virtualMachines/{2}/InstanceView?api-version=2016-03-30";
                        url2 = string.Format(url2, Subscription.Key, resourceGroup.ToLower(), name);
                        // One instance-view call per machine. The resulting status string is
                        // passed to every interface of that machine.
                        jsonObj = AzureRestApiCall(url2, jsonResponse);
                        vmStatus = ConvertJsonToString(jsonObj, "statuses");


                        foreach (NetworkInterfaceReference nir in networkprofile.NetworkInterfaces)
                        {
                            // Cleared before each interface so that rows from the previous
                            // interface are not inserted a second time.
                            myDT.Rows.Clear();

                            id2 = nir.Id;
                            // The interface name is taken from the reference ID under the
                            // networkInterfaces key and handed to the detail lookup.
                            networkInterfaceName = GetDetailsFromID("networkInterfaces", id2);
                            
                            // The rows inserted below are whatever myDT holds after this call.
                            GetVMNetworkInterfaceDetails(jsonResponse, networkInterfaceName, Subscription, resourceGroup, name, vmStatus);


                            // The session index and timestamp are the same for every row of this
                            // run.
                            finalResult = "," + SessionIndex + "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));


                            foreach (DataRow rw in myDT.Rows)
                            {
                                // Each row of myDT becomes its own insert statement.
                                sbQuery.Clear();
                                sbQuery.Append("Insert Into " + this.TableName + "(" + this.Fields + ",[Session Index],[Status Recorded as on]) Values (");

                                //For each field execute the insert query. The fields are taken from the columns
                                string vls = "";
                                // Values are written in the column order of myDT. That order has to
                                // match this.Fields for the insert to line up.
                                foreach (var item in rw.ItemArray)
                                {
                                    string k1 = "";
                                    // DBNull cells become empty strings before being passed to
                                    // ReplaceQuoteSqlite, so a missing value still occupies its
                                    // position.
                                    if (item is System.DBNull)
                                    {
                                        k1 = "";
                                    }
                                    else
                                    {
                                        k1 = item.ToString();
                                    }

                                    // Each value gets a trailing comma. For a two-cell row this
                                    // gives "X,Y,", where X and Y are the ReplaceQuoteSqlite
                                    // results, and the trim below turns it into "X,Y".
                                    vls = vls + ReplaceQuoteSqlite(k1) + ",";

                                }

                                vls = vls.TrimEnd(',');
                                // The trimmed values are followed by finalResult, which supplies
                                // its own leading comma before the session index.
                                sbQuery.Append(vls + finalResult + ")");


                                // The insert runs on the connection opened for the selected
                                // backend.
                                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                                {
                                    Common.ExecuteSQLiteQuery(sbQuery.ToString(), conLite, "GetVMNetworkProfileDetails");
                                }
                                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                                {
                                    Common.ExecuteSQLQuery(sbQuery.ToString(), con, "GetVMNetworkProfileDetails");
                                }


                            }

                        }



                    }

                }


            }
            catch (Exception e)
            {
                // Any exception, including one from GetVMNetworkInterfaceDetails, stops processing
                // of all remaining machines and subscriptions.
                LogService.WriteToLog(MODULE_NAME, "GetVMNetworkProfileDetails", new string[] { e.Message });
                return;
            }
            finally
            {
                // The connection for the selected backend is closed however the method ends.
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    Common.CloseSQLiteConnection(conLite);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    Common.CloseSQLConnection(con);
                }
            }


        } //end GetVMNetworkProfileDetails

    }
}
