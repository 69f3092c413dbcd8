/*
 * Collects Azure network inventory for each subscription the signed-in account can see and stores
 * it as rows in a database table. Collect creates a fresh scratch table, then GetNetworkDetails
 * gets a token, lists subscriptions and pages through their resource groups, and hands each
 * subscription to one of three fetchers chosen by TabName. Each fetcher walks the resource groups
 * and, for every network, security group or interface, calls a chain of helpers that fill the
 * shared scratch table through a shared row counter passed by ref. Each finished item's rows are
 * merged into collectedData. GetNetworkDetails then turns every collected row into an INSERT
 * stamped with one session index and timestamp for the whole run.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Azure_Management_Suite_Common;
using Microsoft.IdentityModel.Clients.ActiveDirectory;
using Microsoft.Azure;
using Microsoft.Azure.Management.Resources;
using Microsoft.Azure.ActiveDirectory.GraphClient;
using Microsoft.Azure.Management.Resources.Models;
using Pelvera.Enterprise.Services.Logging;
using Microsoft.Azure.Management.Network;
using Microsoft.Azure.Management.Network.Models;
using Microsoft.Rest;
using Microsoft.Rest.Azure;

namespace Azure_Management_Suite_Collection
{
    /// <summary>
    /// Token, subscription, database, quoting and ID helpers called here without qualification
    /// (GetAccessToken, GetSubscriptions, GetMaxSessionIndex, GetObjectofDatabase, ExecuteQuery,
    /// ExecuteDisposeQuery, ReplaceQuoteSqlite, GetDetailsFromID) come from CommonClass.
    /// </summary>
    public class NetworkCollection : CommonClass
    {
        #region - Variables -

        /// <summary>
        /// Passed as the module argument to every LogService.WriteToLog call in this class, so log
        /// entries from here can be told apart.
        /// </summary>
        public const string MODULE_NAME = "NetworkCollection";

        /// <summary>
        /// Set by the caller before Collect; passed with redirectClientUri and strTenantName to
        /// GetAccessToken to obtain the bearer token that every management client in this class
        /// uses.
        /// </summary>
        public string clientId;
        public Uri redirectClientUri;
        public string WebAppURL;
        public string strBaseAddress;
        public string strTenantName;
        public string clientSecret;
        /// <summary>
        /// Names the database used both for the MAX([Session Index]) lookup and for the handle
        /// returned by GetObjectofDatabase that receives the INSERTs.
        /// </summary>
        public string DatabaseName;
        /// <summary>
        /// Comma-separated column list placed inside the INSERT. Values are emitted in the scratch
        /// table's column order, so this list must name the same columns, in the same order, as
        /// AddColumns builds for the current TabName.
        /// </summary>
        public string Fields;
        /// <summary>
        /// Target table for both the session-index lookup and the INSERTs; it must have [Session
        /// Index] and [Status Recorded as on] columns, because every INSERT appends those two.
        /// </summary>
        public string TableName;
        /// <summary>
        /// Scratch table that holds the rows of one network item at a time; it is cleared before
        /// each item and its rows are then merged into collectedData.
        /// </summary>
        private DataTable table;
        /// <summary>
        /// Set once per GetNetworkDetails run, so every row inserted in that run carries the same
        /// timestamp.
        /// </summary>
        public DateTime Generatedon;
        /// <summary>
        /// Mirrors the session index computed in GetNetworkDetails; all rows of one run share it.
        /// </summary>
        public int SessionIndex;
        /// <summary>
        /// Accumulates the rows for the current subscription only. Each fetcher clears it on entry,
        /// so the insert loop in GetNetworkDetails never writes another subscription's rows a
        /// second time. It starts with no columns and takes its schema from the first Merge.
        /// </summary>
        private DataTable collectedData = new DataTable();
        #endregion

        #region - Properties -

        public string ReportName { get; set; }
        /// <summary>
        /// Selects both the column set built by AddColumns and the fetcher GetNetworkDetails runs.
        /// Only "Virtual Networks", "Network Interfaces" and "Network Security Groups" are
        /// recognised; any other value produces no rows and therefore no INSERTs.
        /// </summary>
        public string TabName { get; set; }

        #endregion

        #region - Members -
        /// <summary>
        /// Builds the scratch table's schema. The first five columns are shared by all tabs, and
        /// the sixth and seventh are always the item's name and location. That order is required
        /// because every fetcher adds rows from a seven-value array that fills exactly these
        /// positions, leaving later columns as DBNull until set by name.
        /// </summary>
        private void AddColumns(string tabName)
        {
            try
            {
                // A second call on the same table would throw a duplicate-column error, which the
                // catch below only logs. This is why Collect creates a new table before each run.
                table.Columns.Add("Subscription Name", typeof(string));
                table.Columns.Add("Subscription Id", typeof(string));
                table.Columns.Add("Resource Group Name", typeof(string));
                table.Columns.Add("Resource Group Location", typeof(string));
                table.Columns.Add("Resource Group ID", typeof(string));
              
                // The comparison is exact and case-sensitive, so the string must match the one
                // tested in GetNetworkDetails for the columns and the fetcher to agree.
                if (tabName == "Virtual Networks")
                {
                    table.Columns.Add("Virtual Network Name", typeof(string));
                    table.Columns.Add("Virtual Network Location", typeof(string));
                    table.Columns.Add("Address Space", typeof(string));
                    table.Columns.Add("DNS Server", typeof(string));
                    table.Columns.Add("Peer Name", typeof(string));
                    table.Columns.Add("Peer status", typeof(string));
                    table.Columns.Add("Gateway transit", typeof(string));
                    table.Columns.Add("Subnet Name", typeof(string));
                    table.Columns.Add("Address range", typeof(string));
                    table.Columns.Add("Network Group", typeof(string));
                }
                else if (tabName == "Network Interfaces")
                {
                    table.Columns.Add("Network Interface Name", typeof(string));
                    table.Columns.Add("Network Interface Location", typeof(string));
                    table.Columns.Add("IP Configuration name", typeof(string));
                    table.Columns.Add("Public IP Address", typeof(string));
                    table.Columns.Add("Private IP Address", typeof(string));
                    table.Columns.Add("Assignment", typeof(string));
                    table.Columns.Add("Subnet Name", typeof(string));
                    table.Columns.Add("DNS Server", typeof(string));
                    table.Columns.Add("Network Security Group Name", typeof(string));
                }
                else if (tabName == "Network Security Groups")
                {
                    table.Columns.Add("Network Security Group Name", typeof(string));
                    table.Columns.Add("Network Security Group Location", typeof(string));
                    table.Columns.Add("Inbound security rule", typeof(string));
                    table.Columns.Add("Inbound security rule priority", typeof(string));
                    table.Columns.Add("Inbound security rule Source", typeof(string));
                    table.Columns.Add("Inbound security rule Source port range", typeof(string));
                    table.Columns.Add("Inbound security rule Destination", typeof(string));
                    table.Columns.Add("Inbound security rule Destination port range", typeof(string));
                    table.Columns.Add("Inbound security rule Protocol", typeof(string));
                    table.Columns.Add("Inbound security rule action", typeof(string));
                    table.Columns.Add("Outbound security rule", typeof(string));
                    table.Columns.Add("Outbound security rule priority", typeof(string));
                    table.Columns.Add("Outbound security rule Source", typeof(string));
                    table.Columns.Add("Outbound security rule Source port range", typeof(string));
                    table.Columns.Add("Outbound security rule Destination", typeof(string));
                    table.Columns.Add("Outbound security rule Destination port range", typeof(string));
                    table.Columns.Add("Outbound security Protocol", typeof(string));
                    table.Columns.Add("Outbound security rule action", typeof(string));
                    table.Columns.Add("Network Interface Name", typeof(string));
                }
            }
            catch (Exception ex)
            {
                // Failures are logged and swallowed, so GetNetworkDetails carries on with whatever
                // columns were added before the failure.
                LogService.WriteToLog(MODULE_NAME, "AddColumns", new[] { ex.Message });
            }
        }

        /// <summary>
        /// Entry point for a run: a new scratch table is needed because AddColumns adds columns to
        /// it and cannot be repeated on the same instance.
        /// </summary>
        public async Task Collect()
        {
            table = new DataTable();
            await GetNetworkDetails();
        }

        /// <summary>
        /// Drives the whole run. It computes the session index, opens the database, gets a token,
        /// and then for each subscription lists its resource groups, runs the fetcher for TabName,
        /// and inserts that subscription's collected rows before moving on to the next.
        /// </summary>
        public async Task GetNetworkDetails()
        {
            dynamic databaseObject = null;
            StringBuilder sbQuery = new StringBuilder();

            ResourceManagementClient resourceManagementClient = null;

            Microsoft.Azure.Management.Network.NetworkManagementClient networkClient = null;
            string authResult = "";
            try
            {
                Generatedon = DateTime.Now;
                // The new session is one above the largest stored index; for example, if the
                // table's highest [Session Index] is 4, every row from this run is written with 5.
                int maxSessionIndex = GetMaxSessionIndex(DatabaseName, "SELECT MAX([Session Index]) FROM " + TableName);
                maxSessionIndex++;
                SessionIndex = maxSessionIndex;

                await DisplayStatus.AppendProgressStatus("", "Checking the database connection");
                databaseObject = GetObjectofDatabase(DatabaseName, "GetNetworkDetails");

                await DisplayStatus.AppendProgressStatus("", "Enumerating Subscription Details...");

                // Columns are added once per run, before any subscription is processed, so all
                // subscriptions share one schema.
                AddColumns(TabName);
                authResult = await GetAccessToken(clientId, redirectClientUri, strTenantName, false);
                // The dictionary is keyed by subscription ID with the display name as value; the
                // key feeds the credentials and client, and the value feeds the Subscription Name
                // column.
                Dictionary<string, string> SubscriptionDetails = await GetSubscriptions(authResult);
                foreach (KeyValuePair<string, string> subdetails in SubscriptionDetails)
                {
                    // The same token string backs two client types: TokenCloudCredentials for the
                    // resource-group client, which needs the subscription ID, and TokenCredentials
                    // for the network client, which gets the subscription through its
                    // SubscriptionId property.
                    TokenCloudCredentials tokCloudCrden = new TokenCloudCredentials(subdetails.Key, authResult);

                    resourceManagementClient = new ResourceManagementClient(tokCloudCrden);
                    // The first call returns one page. The loop follows NextLink until it is
                    // empty, appending each page's groups, so the fetchers see every resource
                    // group of the subscription.
                    ResourceGroupListResult resResponse = resourceManagementClient.ResourceGroups.List(null);
                    var lstResourceGroups = resResponse.ResourceGroups.ToList();
                    while (!string.IsNullOrEmpty(resResponse.NextLink))
                    {
                        resResponse = await resourceManagementClient.ResourceGroups.ListNextAsync(resResponse.NextLink);
                        lstResourceGroups.AddRange(resResponse.ResourceGroups);
                    }
                    // Writing the combined list back onto the last response object lets the
                    // fetchers receive all groups through the single result object they take as a
                    // parameter.
                    resResponse.ResourceGroups = lstResourceGroups;

                    // One details object per subscription. The fetchers overwrite its
                    // resource-group and item fields for each item, so the values on it always
                    // describe the item currently being processed.
                    NetworkDetails nwDetails = null;
                    nwDetails = new NetworkDetails();
                    nwDetails.subscriptionId = subdetails.Key;
                    nwDetails.subscriptionName = subdetails.Value;

                    TokenCredentials tokenCredentials = new TokenCredentials(authResult);

                    networkClient = new Microsoft.Azure.Management.Network.NetworkManagementClient(tokenCredentials);

                    // The network client must carry the subscription ID before any list call,
                    // because its list operations are scoped by it.
                    networkClient.SubscriptionId = subdetails.Key;
                    // Only one fetcher runs per subscription; each one clears collectedData and
                    // refills it with that subscription's rows.
                    if (TabName == "Virtual Networks")
                    {
                        table.Rows.Clear();
                        GetVirtualNetworkList(networkClient, subdetails, resResponse, nwDetails);
                    }
                    else if (TabName == "Network Interfaces")
                    {
                        table.Rows.Clear();
                        GetNetworkInterfaceList(networkClient, subdetails, resResponse, nwDetails);
                    }
                    else if (TabName == "Network Security Groups")
                    {
                        table.Rows.Clear();
                        GetNetworkSecGroupsList(networkClient, subdetails, resResponse, nwDetails);
                    }

                    // Runs once per subscription, after the fetcher returns. It also runs after a
                    // cancellation or a caught fetcher error, inserting whatever rows were merged
                    // up to that point.
                    foreach (DataRow myField in collectedData.Rows)
                    {
                        sbQuery.Clear();
                        // The session index and timestamp are appended after the row values,
                        // matching the [Session Index],[Status Recorded as on] columns that follow
                        // Fields in the column list.
                        string sessionIndex = ("," + maxSessionIndex + "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss")));
                        sbQuery.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");

                        string valuesQuery = "";
                        // ItemArray follows the scratch table's column order, which is why Fields
                        // must list the same columns in that order.
                        foreach (var field in myField.ItemArray)
                        {
                            string fieldValue = "";
                            // Columns a helper never set for a row hold DBNull. They are written
                            // as an empty value rather than the DBNull text.
                            if (field is DBNull)
                            {
                                fieldValue = "";
                            }
                            else
                            {
                                fieldValue = field.ToString();
                            }
                            valuesQuery += ReplaceQuoteSqlite(fieldValue) + ",";
                        }
                        // Every value is followed by a comma, so the last one is removed; the
                        // session part then adds its own leading comma.
                        valuesQuery = valuesQuery.TrimEnd(new char[] { ',' });
                        sbQuery.Append(valuesQuery + sessionIndex+")");
                        // Each row is executed as its own statement through the database object
                        // opened above.
                        ExecuteQuery(sbQuery.ToString(), databaseObject, "GetVirtualNetworkDetails");
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetVirtualNetworkDetails", new[]
                                                   {
                                                       ex.Message
                                                   });
            }
            finally
            {
                // Runs on success and on failure, so the database object obtained at the start is
                // always handed to ExecuteDisposeQuery.
                ExecuteDisposeQuery(databaseObject);                
            }
        }

        // List Virtual Networks
        private void GetVirtualNetworkList(NetworkManagementClient networkClient, KeyValuePair<string, string> subdetails, ResourceGroupListResult resResponse, NetworkDetails nwDetails)
        {
            IPage<VirtualNetwork> vsNetworkList = null;
            try
            {
                // Clearing here limits collectedData to this subscription, since GetNetworkDetails
                // inserts everything collectedData holds after this method returns.
                collectedData.Rows.Clear();


                foreach (ResourceGroupExtended resGroup in resResponse.ResourceGroups)
                {
                    DisplayStatus.AppendProgressStatusnonAsync("", "Collecting Virtual Networks for the '" + resGroup.Name + "' resource group");
                    // Lists the virtual networks of one resource group. The helpers below receive
                    // this same list and find the current network in it by name.
                    vsNetworkList = networkClient.VirtualNetworks.List(resGroup.Name);
                    foreach (var vNets in vsNetworkList)
                    {
                        // Checked before each network. Returning keeps the rows already merged,
                        // which GetNetworkDetails still inserts, and leaves the remaining networks
                        // and groups of this subscription uncollected.
                        if (DisplayStatus.IsCanceled)
                        {
                            return;
                        }

                        // Each network starts with an empty scratch table and the row counter at
                        // 0, so the helpers index rows from 0 for this network alone.
                        table.Rows.Clear();
                        int i = 0;
                        DisplayStatus.AppendProgressStatusnonAsync("", "Collecting Virtual Network details for the '" + vNets.Name + "'");

                        nwDetails.ResourceGroupName = resGroup.Name;
                        nwDetails.ResourceGroupLocation = resGroup.Location;
                        nwDetails.ResourceGroupId = resGroup.Id;
                        nwDetails.VNName = vNets.Name;
                        nwDetails.VNLocation = vNets.Location;
                        // The helpers lay their lists side by side. Address spaces run first and
                        // add one row per prefix, setting i to the row count; each later helper
                        // fills existing rows from index 0 and adds rows only past i. The table
                        // ends up with as many rows as the longest of the four lists.
                        GetVirNetAddressSpaces(vsNetworkList, nwDetails, ref i);
                        GetVirNetDNSDetails(vsNetworkList, nwDetails, ref i);
                        GetVirNetPeerDetails(vsNetworkList, nwDetails, ref i);
                        GetVirNetSubnets(vsNetworkList, nwDetails, ref i);

                        // Appends this network's rows to collectedData; on the first merge
                        // collectedData also takes on the scratch table's columns.
                        collectedData.Merge(table);
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetVirtualNetworkList", new[]
                                                   {
                                                       ex.Message
                                                   });
            }
        }

        #region "Virtual Networks"

        // List Virtual Network Address Spaces
        private void GetVirNetAddressSpaces(IPage<VirtualNetwork> vsNetworkList, NetworkDetails nwDetails, ref int i)
        {
            string data = "";

            try
            {
                // Scans the whole list and acts only on the entry whose name matches the current
                // network.
                foreach (var vNets in vsNetworkList)
                {
                    // A network with no address prefixes adds no rows here, leaving i at 0, so the
                    // next helper starts adding rows itself.
                    if (nwDetails.VNName == vNets.Name && vNets.AddressSpace.AddressPrefixes.Count != 0)
                    {
                        foreach (var item in vNets.AddressSpace.AddressPrefixes)
                        {
                            // The seven values fill the five shared columns plus network name and
                            // location; the remaining columns stay DBNull until set by name.
                            table.Rows.Add(new[] { nwDetails.subscriptionName,
                                                                nwDetails.subscriptionId, nwDetails.ResourceGroupName, nwDetails.ResourceGroupLocation, nwDetails.ResourceGroupId, nwDetails.VNName, nwDetails.VNLocation });
                            data = item.ToString();
                           
                            // i equals the index of the row just added, because the table was
                            // empty on entry and every addition advances i by one.
                            table.Rows[i]["Address Space"] = data;
                            i = i + 1;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetVirNetAddressSpaces", new[]
                                                   {
                                                       ex.Message
                                                   });
            }
        }

        // List Virtual Network DNS Details

        private void GetVirNetDNSDetails(IPage<VirtualNetwork> vsNetworkList, NetworkDetails nwDetails, ref int i)
        {
            string data = "";
            // j walks the rows from 0. While j is below i, it points at an existing row; when j
            // equals i, all existing rows are used and a new row is added.
            int j = 0;

            try
            {
                foreach (var vNets in vsNetworkList)
                {
                    // A network without DHCP options contributes nothing, leaving the rows built
                    // so far untouched.
                    if (nwDetails.VNName == vNets.Name && vNets.DhcpOptions != null)
                    {
                        foreach (var item in vNets.DhcpOptions.DnsServers)
                        {
                            data = item.ToString();
                            // Worked case: 2 address prefixes give rows 0 and 1 and i=2. Three DNS
                            // servers then fill row 0 (j=0), row 1 (j=1), and at j=2, which equals
                            // i, a new row 2 is added and i becomes 3.
                            if (j == i)
                            {
                                table.Rows.Add(new[] { nwDetails.subscriptionName,
                                                                nwDetails.subscriptionId, nwDetails.ResourceGroupName, nwDetails.ResourceGroupLocation, nwDetails.ResourceGroupId, nwDetails.VNName, nwDetails.VNLocation });
                                table.Rows[j]["DNS Server"] = data;
                                i = i + 1;
                                j++;
                            }
                            else
                            {
                                table.Rows[j]["DNS Server"] = data;
                                j++;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetVirNetPeerDetails", new[]
                                                   {
                                                       ex.Message
                                                   });
            }
        }



        // List Virtual Network Peering Details
        private void GetVirNetPeerDetails(IPage<VirtualNetwork> vsNetworkList, NetworkDetails nwDetails, ref int i)
        {
            string peeringName = "";
            string peeringStatus = "";
            string peeringVNetId = "";
            bool? peeringGateway;
            int j = 0;

            try
            {
                foreach (var vNets in vsNetworkList)
                {
                    // Peerings use the same side-by-side layout as DNS servers: the k-th peering
                    // lands on row k, and a row is added only once j reaches i.
                    if (nwDetails.VNName == vNets.Name && vNets.VirtualNetworkPeerings != null)
                    {
                        foreach (var item in vNets.VirtualNetworkPeerings)
                        {
                            if (item.Name != null)
                            {
                                peeringName = item.Name;
                            }
                            if (item.PeeringState != null)
                            {
                                peeringStatus = item.PeeringState;
                            }
                            if (item.RemoteVirtualNetwork.Id != null)
                            {
                                peeringVNetId = item.RemoteVirtualNetwork.Id;
                            }
                            // The Gateway transit column holds the text "Enabled" or "Disabled"
                            // taken from this flag, not the flag itself.
                            peeringGateway = item.AllowGatewayTransit;

                            // In this branch a row is added because every existing row already has
                            // a peering or there were none; the else branch fills an existing row
                            // at index j.
                            if (j == i)
                            {
                                table.Rows.Add(new[] { nwDetails.subscriptionName,
                                                              nwDetails.subscriptionId, nwDetails.ResourceGroupName, nwDetails.ResourceGroupLocation, nwDetails.ResourceGroupId, nwDetails.VNName, nwDetails.VNLocation });
                                table.Rows[j]["Peer Name"] = peeringName;
                                table.Rows[j]["Peer status"] = peeringStatus;
                                if (peeringGateway.Value)
                                {
                                    table.Rows[j]["Gateway transit"] = "Enabled";
                                }
                                else
                                {
                                    table.Rows[j]["Gateway transit"] = "Disabled";
                                }
                                i = i + 1;
                                j++;
                            }
                            else
                            {
                                table.Rows[j]["Peer Name"] = peeringName;
                                table.Rows[j]["Peer status"] = peeringStatus;
                                if (peeringGateway.Value)
                                {
                                    table.Rows[j]["Gateway transit"] = "Enabled";
                                }
                                else
                                {
                                    table.Rows[j]["Gateway transit"] = "Disabled";
                                }
                                j++;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetVirNetPeerDetails", new[]
                                                   {
                                                       ex.Message
                                                   });
            }
        }

        // List Virtual Network Subnet Details
        private void GetVirNetSubnets(IPage<VirtualNetwork> vsNetworkList, NetworkDetails nwDetails, ref int i)
        {
            string subName = "";
            string addRange = "";
            string netGroup = "";
            int j = 0;

            try
            {
                foreach (var vNets in vsNetworkList)
                {
                    // The k-th subnet goes on row k, beside the k-th prefix, DNS server and
                    // peering, adding rows past i as needed.
                    if (nwDetails.VNName == vNets.Name && vNets.Subnets.Count != 0)
                    {
                        foreach (var item in vNets.Subnets)
                        {
                            if (item.Name != null)
                            {
                                subName = item.Name;
                            }
                            if (item.AddressPrefix != null)
                            {
                                addRange = item.AddressPrefix;
                            }
                            // The Network Group column holds the subnet's security-group name, or
                            // an empty string when the subnet has none.
                            netGroup = item.NetworkSecurityGroup != null ? item.NetworkSecurityGroup.Name : "";

                            if (j == i)
                            {
                                table.Rows.Add(new[] { nwDetails.subscriptionName,
                                                               nwDetails.subscriptionId, nwDetails.ResourceGroupName, nwDetails.ResourceGroupLocation, nwDetails.ResourceGroupId, nwDetails.VNName, nwDetails.VNLocation });
                                table.Rows[j]["Subnet Name"] = subName;
                                table.Rows[j]["Address range"] = addRange;
                                table.Rows[j]["Network Group"] = netGroup;
                                i = i + 1;
                                j++;
                            }
                            else
                            {
                                table.Rows[j]["Subnet Name"] = subName;
                                table.Rows[j]["Address range"] = addRange;
                                table.Rows[j]["Network Group"] = netGroup;
                                j++;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetVirNetSubnets", new[]
                                                   {
                                                       ex.Message
                                                   });
            }
        }
        #endregion
        #region "Network Interfaces"
        // List Network Interfaces
        private void GetNetworkInterfaceList(NetworkManagementClient networkClient, KeyValuePair<string, string> subdetails, ResourceGroupListResult resResponse, NetworkDetails nwDetails)
        {
            IPage<NetworkInterface> netInterfaceList = null;

            try
            {
                // Clears the previous subscription's rows, so the insert loop in GetNetworkDetails
                // writes only this subscription's interfaces.
                collectedData.Rows.Clear();

                foreach (ResourceGroupExtended resGroup in resResponse.ResourceGroups)
                {
                    DisplayStatus.AppendProgressStatusnonAsync("", "Collecting Network interfaces for the '" + resGroup.Name + "' resource group");
                    // Lists the network interfaces of one resource group; the helpers below
                    // receive this list and find the current interface in it by name.
                    netInterfaceList = networkClient.NetworkInterfaces.List(resGroup.Name);
                    foreach (var NInter in netInterfaceList)
                    {
                        // Checked before each interface; rows merged so far stay in collectedData
                        // and are inserted after return.
                        if (DisplayStatus.IsCanceled)
                        {
                            return;
                        }
                        // Each interface starts with an empty scratch table and i at 0.
                        table.Rows.Clear();
                        int i = 0;
                        DisplayStatus.AppendProgressStatusnonAsync("", "Collecting Network interface details for the '" + NInter.Name + "'");
                        nwDetails.ResourceGroupName = resGroup.Name;
                        nwDetails.ResourceGroupLocation = resGroup.Location;
                        nwDetails.ResourceGroupId = resGroup.Id;
                        nwDetails.VIName = NInter.Name;
                        nwDetails.VILocation = NInter.Location;
                        // The IP-configuration helper runs first and adds one row per
                        // configuration; the DNS and security-group helpers then fill those rows
                        // from index 0 and add rows only past i.
                        GetNetworkInterfaceIPConfig(netInterfaceList, nwDetails, ref i);
                        GetNetworkInterfaceDNServer(netInterfaceList, nwDetails, ref i);
                        GetNetworkInterfaceSecurityGroup(netInterfaceList, nwDetails, ref i);

                        collectedData.Merge(table);
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetNetworkInterfacesList", new[]
                                                   {
                                                       ex.Message
                                                   });
            }
        }

        // List Network Interface IP Configuration Details
        private void GetNetworkInterfaceIPConfig(IPage<NetworkInterface> netInterfaceList, NetworkDetails nwDetails, ref int i)
        {
            string ipConfigName = "";
            string privateIP = "";
            string privateIPAllocationMethod = "";
            string networkInterfacePublicIPId = "";
            string networkInterfaceSubnetId = "";

            try
            {
                foreach (var NInter in netInterfaceList)
                {
                    // An interface with no IP configurations adds no rows here, so the DNS helper
                    // starts by adding rows itself.
                    if (nwDetails.VIName == NInter.Name && NInter.IpConfigurations.Count != 0)
                    {
                        foreach (var item in NInter.IpConfigurations)
                        {
                            // The seven values fill the shared columns plus interface name and
                            // location; the IP columns are set by name below.
                            table.Rows.Add(new[] { nwDetails.subscriptionName,
                                                        nwDetails.subscriptionId, nwDetails.ResourceGroupName, nwDetails.ResourceGroupLocation, nwDetails.ResourceGroupId, nwDetails.VIName, nwDetails.VILocation });

                            if (item.Name != null)
                            {
                                ipConfigName = item.Name;
                            }
                            if (item.PrivateIPAddress != null)
                            {
                                privateIP = item.PrivateIPAddress;
                            }
                            if (item.PrivateIPAllocationMethod != null)
                            {
                                privateIPAllocationMethod = item.PrivateIPAllocationMethod;
                            }
                            // Reset for every configuration, so one without a public IP writes an
                            // empty Public IP Address instead of a value from an earlier
                            // configuration.
                            networkInterfacePublicIPId = "";
                            if (item.PublicIPAddress != null && item.PublicIPAddress.Id != null)
                            {
                                // GetDetailsFromID is given the "publicIPAddresses" segment and
                                // the full resource ID; its result, not the raw ID, is written to
                                // the column.
                                networkInterfacePublicIPId = GetDetailsFromID("publicIPAddresses", item.PublicIPAddress.Id);
                            }
                            if (item.Subnet.Id != null)
                            {
                                // GetDetailsFromID is given the "subnets" segment and the subnet's
                                // resource ID, and its result is written to Subnet Name.
                                networkInterfaceSubnetId = GetDetailsFromID("subnets", item.Subnet.Id);
                            }

                            // i is the index of the row just added, because the table was cleared
                            // for this interface and every addition advances i.
                            table.Rows[i]["IP Configuration name"] = ipConfigName;
                            table.Rows[i]["Public IP Address"] = networkInterfacePublicIPId;
                            table.Rows[i]["Private IP Address"] = privateIP;
                            table.Rows[i]["Assignment"] = privateIPAllocationMethod;
                            table.Rows[i]["Subnet Name"] = networkInterfaceSubnetId;
                            i = i + 1;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetNetworkInterfaceIPConfig", new[]
                                                   {
                                                       ex.Message
                                                   });
            }
        }
        // List Network Interface DNS Server Details

        private void GetNetworkInterfaceDNServer(IPage<NetworkInterface> netInterfaceList, NetworkDetails nwDetails, ref int i)
        {
            string dnsServer = "";
            int j = 0;

            try
            {
                foreach (var NInter in netInterfaceList)
                {
                    // Requires DNS settings with at least one server; otherwise the rows built so
                    // far keep an empty DNS Server.
                    if (nwDetails.VIName == NInter.Name && NInter.DnsSettings != null && NInter.DnsSettings.DnsServers.Count != 0)
                    {
                        foreach (var item in NInter.DnsSettings.DnsServers)
                        {
                            dnsServer = item;

                            // Same side-by-side layout: the k-th DNS server goes on row k, and a
                            // row is added only when j reaches i. For example, with one IP
                            // configuration (i=1) and two servers, row 0 gets the first server and
                            // row 1 is added for the second.
                            if (j == i)
                            {
                                table.Rows.Add(new[] { nwDetails.subscriptionName,
                                                               nwDetails.subscriptionId, nwDetails.ResourceGroupName, nwDetails.ResourceGroupLocation, nwDetails.ResourceGroupId, nwDetails.VIName, nwDetails.VILocation });
                                table.Rows[j]["DNS Server"] = dnsServer;
                                i = i + 1;
                                j++;
                            }
                            else
                            {
                                table.Rows[j]["DNS Server"] = dnsServer;
                                j++;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetNetworkInterfaceDNServer", new[]
                                                   {
                                                       ex.Message
                                                   });
            }
        }

        // List Network Interface Security Groups
        private void GetNetworkInterfaceSecurityGroup(IPage<NetworkInterface> netInterfaceList, NetworkDetails nwDetails, ref int i)
        {
            string resourceSecurityGroup = "";
            int j = 0;

            try
            {
                foreach (var NInter in netInterfaceList)
                {
                    // An interface has at most one security group, so this writes at most one
                    // value: onto row 0 if rows exist, or onto a newly added row 0 if not.
                    if (nwDetails.VIName == NInter.Name && NInter.NetworkSecurityGroup != null && NInter.NetworkSecurityGroup.Id != null)
                    {
                        // GetDetailsFromID is given the "networkSecurityGroups" segment and the
                        // group's resource ID; its result is written to Network Security Group
                        // Name.
                        resourceSecurityGroup = GetDetailsFromID("networkSecurityGroups", NInter.NetworkSecurityGroup.Id.ToString());

                        if (j == i)
                        {
                            table.Rows.Add(new[] { nwDetails.subscriptionName,
                                                           nwDetails.subscriptionId, nwDetails.ResourceGroupName, nwDetails.ResourceGroupLocation, nwDetails.ResourceGroupId, nwDetails.NSGName, nwDetails.NSGLocation });
                            table.Rows[j]["Network Security Group Name"] = resourceSecurityGroup;
                            i = i + 1;
                            j++;
                        }
                        else
                        {
                            table.Rows[j]["Network Security Group Name"] = resourceSecurityGroup;
                            j++;
                        }
                    }
                }
            }

            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetNetworkInterfaceSecurityGroup", new[]
                                                   {
                                                       ex.Message
                                                   });
            }
        }

        /// <summary>
        /// Same result as GetNetworkInterfaceSecurityGroup, written with the condition inverted:
        /// when j is not yet at i it fills row j and continues; otherwise it falls through to add a
        /// row.
        /// </summary>
        private void GetNetworkInterfaceSecurityGroupList(IPage<NetworkInterface> netInterfaceList, NetworkDetails nwDetails, ref int i)
        {
            string securityGroupName = "";
            int j = 0;

            try
            {
                foreach (var NInter in netInterfaceList)
                {
                    if (nwDetails.VIName == NInter.Name && NInter.NetworkSecurityGroup != null && NInter.NetworkSecurityGroup.Id != null)
                    {
                        securityGroupName = GetDetailsFromID("networkSecurityGroups", NInter.NetworkSecurityGroup.Id.ToString());

                        // While j is below i, a row for this index already exists, so only the
                        // column is set.
                        if (j != i)
                        {
                            table.Rows[j]["Network Security Group Name"] = securityGroupName;
                            j++;
                            continue;
                        }

                        // Reached only when j equals i, meaning every existing row is already in
                        // use, so a new row is added at index j and i advances.
                        table.Rows.Add(new[] { nwDetails.subscriptionName,
                                                       nwDetails.subscriptionId, nwDetails.ResourceGroupName, nwDetails.ResourceGroupLocation, nwDetails.ResourceGroupId, nwDetails.NSGName, nwDetails.NSGLocation });
                        table.Rows[j]["Network Security Group Name"] = securityGroupName;
                        i = i + 1;
                        j++;
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetNetworkInterfaceSecurityGroup", new[]
                                                   {
                                                       ex.Message
                                                   });
            }
        }
        #endregion
        #region "Network Security Groups"
        // List Network Security Groups
        private void GetNetworkSecGroupsList(NetworkManagementClient networkClient, KeyValuePair<string, string> subdetails, ResourceGroupListResult resResponse, NetworkDetails nwDetails)
        {
            IPage<NetworkSecurityGroup> netSecGroupList = null;

            try
            {
                int i;
                // Clears the previous subscription's rows before collecting this one's security
                // groups.
                collectedData.Rows.Clear();

                foreach (ResourceGroupExtended resGroup in resResponse.ResourceGroups)
                {
                    DisplayStatus.AppendProgressStatusnonAsync("", "Collecting Network Security groups for the '" + resGroup.Name + "' resource group");
                    // Lists the security groups of one resource group; the helpers below receive
                    // this list and find the current group in it by name.
                    netSecGroupList = networkClient.NetworkSecurityGroups.List(resGroup.Name);
                    foreach (var secGroups in netSecGroupList)
                    {
                        // Checked before each group; rows merged so far remain and are inserted by
                        // GetNetworkDetails.
                        if (DisplayStatus.IsCanceled)
                        {
                            return;
                        }
                        table.Rows.Clear();

                        // Each security group starts with an empty scratch table and the counter
                        // at 0.
                        i = 0;
                        DisplayStatus.AppendProgressStatusnonAsync("", "Collecting Network Security group details for the '" + secGroups.Name + "'");
                        nwDetails.ResourceGroupName = resGroup.Name;
                        nwDetails.ResourceGroupLocation = resGroup.Location;
                        nwDetails.ResourceGroupId = resGroup.Id;
                        nwDetails.NSGName = secGroups.Name;
                        nwDetails.NSGLocation = secGroups.Location;
                        // Inbound rules run first and add one row per inbound rule. Outbound rules
                        // and attached interfaces then fill rows from index 0 and add rows only
                        // past i, so row k holds the k-th inbound rule, the k-th outbound rule and
                        // the k-th interface.
                        GetNetSecGroupInboundRuleDetails(netSecGroupList, nwDetails, ref i);
                        GetNetSecGroupOutboundRuleDetails(netSecGroupList, nwDetails, ref i);
                        GetNetSecGroupInterface(netSecGroupList, nwDetails, ref i);
                        collectedData.Merge(table);
                    }
                }


            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetNetworkSecGroupsList", new[] { ex.Message });
            }
        }

        #region " Network Security Groups Inbound Rules"

        // Get Network Security Groups Inbound rule - Get Details
        private void GetNetSecGroupInboundRuleDetails(IPage<NetworkSecurityGroup> netSecGroupList, NetworkDetails nwDetails, ref int i)
        {
            string rulename = "";
            string priority = "";
            string sourceAddressPrefix = "";
            string sourcePortRange = "";
            string destinationAddressPrefix = "";
            string destinationPortRange = "";
            string protocol = "";
            string access = "";
            try
            {
                foreach (var nSecGroup in netSecGroupList)
                {
                    // Scans the list and uses only the entry whose name matches the current group.
                    if (nwDetails.NSGName == nSecGroup.Name)
                    {
                        foreach (var item in nSecGroup.SecurityRules)
                        {
                            // Only inbound rules add rows here; outbound rules in the same
                            // collection are skipped and handled by the outbound helper.
                            if (item.Direction == "Inbound")
                            {
                                table.Rows.Add(new[] { nwDetails.subscriptionName,
                                                                nwDetails.subscriptionId, nwDetails.ResourceGroupName, nwDetails.ResourceGroupLocation, nwDetails.ResourceGroupId, nwDetails.NSGName, nwDetails.NSGLocation});
                                rulename = item.Name;
                                priority = item.Priority.ToString();
                                // A "*" prefix is shown as "Any"; a null prefix becomes an empty
                                // string; any other value is copied unchanged.
                                if (item.SourceAddressPrefix == "*")
                                {
                                    sourceAddressPrefix = "Any";
                                }
                                else
                                {
                                    sourceAddressPrefix = item.SourceAddressPrefix ?? "";
                                }
                                // Port ranges, priority and protocol are stored as text, because
                                // every scratch column is typed as string.
                                sourcePortRange = item.SourcePortRange.ToString();
                                if (item.DestinationAddressPrefix == "*")
                                {
                                    destinationAddressPrefix = "Any";
                                }
                                else
                                {
                                    destinationAddressPrefix = item.DestinationAddressPrefix ?? "";
                                }
                                destinationPortRange = item.DestinationPortRange.ToString();
                                protocol = item.Protocol.ToString();
                                access = item.Access;

                                // i is the index of the row just added, because the table was
                                // cleared for this group and each inbound rule adds exactly one
                                // row.
                                table.Rows[i]["Inbound security rule"] = rulename;
                                table.Rows[i]["Inbound security rule priority"] = priority;
                                table.Rows[i]["Inbound security rule Source"] = sourceAddressPrefix;
                                table.Rows[i]["Inbound security rule Source port range"] = sourcePortRange;
                                table.Rows[i]["Inbound security rule Destination"] = destinationAddressPrefix;
                                table.Rows[i]["Inbound security rule Destination port range"] = destinationPortRange;
                                table.Rows[i]["Inbound security rule Protocol"] = protocol;
                                table.Rows[i]["Inbound security rule action"] = access;

                                i = i + 1;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetNetSecGroupInboundRuleDetails", new[]
                                                   {
                                                       ex.Message
                                                   });
            }
        }
        #endregion
        #region "Network Security Groups Outbound Rules"
        // Get Network Security Groups Outbound rule - Get Details
        private void GetNetSecGroupOutboundRuleDetails(IPage<NetworkSecurityGroup> netSecGroupList, NetworkDetails nwDetails, ref int i)
        {
            string rulename = "";
            string priority = "";
            string sourceAddressPrefix = "";
            string sourcePortRange = "";
            string destinationAddressPrefix = "";
            string destinationPortRange = "";
            string protocol = "";
            string access = "";
            // j counts outbound rules and picks their row, so the first outbound rule goes on row
            // 0 beside the first inbound rule.
            int j = 0;
            try
            {

                foreach (var nSecGroup in netSecGroupList)
                {
                    if (nwDetails.NSGName == nSecGroup.Name)
                    {
                        foreach (var item in nSecGroup.SecurityRules)
                        {
                            // Only outbound rules are written here; inbound rules were already
                            // placed by the inbound helper.
                            if (item.Direction == "Outbound")
                            {
                                rulename = item.Name;
                                priority = item.Priority.ToString();
                                // Same mapping as for inbound rules: "*" becomes "Any" and a null
                                // prefix becomes an empty string.
                                if (item.SourceAddressPrefix == "*")
                                {
                                    sourceAddressPrefix = "Any";
                                }
                                else
                                {
                                    sourceAddressPrefix = item.SourceAddressPrefix ?? "";
                                }
                                sourcePortRange = item.SourcePortRange.ToString();
                                if (item.DestinationAddressPrefix == "*")
                                {
                                    destinationAddressPrefix = "Any";
                                }
                                else
                                {
                                    destinationAddressPrefix = item.DestinationAddressPrefix ?? "";
                                }
                                destinationPortRange = item.DestinationPortRange.ToString();
                                protocol = item.Protocol.ToString();
                                access = item.Access;

                                // Worked case: 1 inbound rule gives i=1. With 3 outbound rules,
                                // the first fills row 0 (j=0), then at j=1, which equals i, row 1
                                // is added and i becomes 2, and at j=2 row 2 is added and i
                                // becomes 3. Indexing with i or j is the same here, since they are
                                // equal.
                                if (j == i)
                                {
                                    table.Rows.Add(new[] { nwDetails.subscriptionName,
                                                                nwDetails.subscriptionId, nwDetails.ResourceGroupName, nwDetails.ResourceGroupLocation, nwDetails.ResourceGroupId, nwDetails.NSGName, nwDetails.NSGLocation});
                                    table.Rows[i]["Outbound security rule"] = rulename;
                                    table.Rows[i]["Outbound security rule priority"] = priority;
                                    table.Rows[i]["Outbound security rule Source"] = sourceAddressPrefix;
                                    table.Rows[i]["Outbound security rule Source port range"] = sourcePortRange;
                                    table.Rows[i]["Outbound security rule Destination"] = destinationAddressPrefix;
                                    table.Rows[i]["Outbound security rule Destination port range"] = destinationPortRange;
                                    table.Rows[i]["Outbound security Protocol"] = protocol;
                                    table.Rows[i]["Outbound security rule action"] = access;
                                    i = i + 1;
                                    j++;
                                }
                                else
                                {
                                    // While j is below i, the row already holds an inbound rule,
                                    // so the outbound columns are filled on it.
                                    table.Rows[j]["Outbound security rule"] = rulename;
                                    table.Rows[j]["Outbound security rule priority"] = priority;
                                    table.Rows[j]["Outbound security rule Source"] = sourceAddressPrefix;
                                    table.Rows[j]["Outbound security rule Source port range"] = sourcePortRange;
                                    table.Rows[j]["Outbound security rule Destination"] = destinationAddressPrefix;
                                    table.Rows[j]["Outbound security rule Destination port range"] = destinationPortRange;
                                    table.Rows[j]["Outbound security Protocol"] = protocol;
                                    table.Rows[j]["Outbound security rule action"] = access;
                                    j++;
                                }

                            }

                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetNetSecGroupOutboundRuleDetails", new[]
                                                   {
                                                       ex.Message
                                                   });
            }
        }
        #endregion
        #region "Network Security Groups Interface"

        private void GetNetSecGroupInterface(IPage<NetworkSecurityGroup> netSecGroupList, NetworkDetails nwDetails, ref int i)
        {
            string resourceNetworkId = "";
            // j counts attached interfaces; the k-th interface is written on row k beside the k-th
            // inbound and outbound rules.
            int j = 0;

            try
            {
                foreach (var nSecGroup in netSecGroupList)
                {
                    if (nwDetails.NSGName == nSecGroup.Name)
                    {
                        // Iterates the interfaces attached to this security group; a group with
                        // none leaves Network Interface Name empty on every row.
                        foreach (var item in nSecGroup.NetworkInterfaces)
                        {

                            // GetDetailsFromID is given the "networkInterfaces" segment and the
                            // interface's resource ID; its result is written to Network Interface
                            // Name.
                            resourceNetworkId = GetDetailsFromID("networkInterfaces", item.Id.ToString());
                            // When every row built by the rule helpers is already used, a new row
                            // is added and i advances; otherwise the value goes on existing row j.
                            if (j == i)
                            {
                                table.Rows.Add(new[] { nwDetails.subscriptionName,
                                                                nwDetails.subscriptionId, nwDetails.ResourceGroupName, nwDetails.ResourceGroupLocation, nwDetails.ResourceGroupId, nwDetails.NSGName, nwDetails.NSGLocation});
                                table.Rows[j]["Network Interface Name"] = resourceNetworkId;
                                i = i + 1;
                                j++;
                            }
                            else
                            {
                                table.Rows[j]["Network Interface Name"] = resourceNetworkId;
                                j++;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetNetSecGroupInterface", new[]
                                                   {
                                                       ex.Message
                                                   });
            }
        }
        #endregion
        #endregion

        #endregion
    }
}
