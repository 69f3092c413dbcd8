/*
 * Collects classic Azure virtual network or network security group details for each subscription
 * returned by GetSubscriptions, and writes them as rows to a SQLite or SQL Server table. Collect
 * creates a fresh dtTempNetwork and then calls GetNetworkClassicDetails. That method picks the
 * next session index, builds the columns for TabName, opens the database, and for each
 * subscription has one of two gatherers fill dtNetworkDetails before turning every row into an
 * INSERT. The gatherers build one network or group at a time in dtTempNetwork, where helpers share
 * a ref row counter to lay several lists side by side, then merge that table into
 * dtNetworkDetails.
 */
using Microsoft.Azure;
using Microsoft.WindowsAzure.Management.Network;
using Microsoft.WindowsAzure.Management.Network.Models;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Data.SqlClient;
using System.Threading.Tasks;
using System.Text;
using Azure_Management_Suite_Common;
using Pelvera.Enterprise.Services;
using Pelvera.Enterprise.Services.Logging;
namespace Azure_Management_Suite_Collection
{
    /// <summary>
    /// Two DataTables carry state between the methods here. dtTempNetwork holds the rows for one
    /// network or security group, and dtNetworkDetails holds the rows for one subscription until
    /// they are inserted.
    /// </summary>
    public class NetworkCollectionClassic : CommonClass
    {

        public const string MODULE_NAME = "NetworkCollectionClassic";
        /// <summary>
        /// clientId, redirectClientUri and strTenantName are passed to GetAccessToken before any
        /// subscription is read.
        /// </summary>
        public string clientId;
        public Uri redirectClientUri;
        public string WebAppURL;
        public string strBaseAddress;
        public string strTenantName;
        public string clientSecret;
        /// <summary>
        /// TableName is used both for the session-index lookup and as the INSERT target. Fields
        /// must list the target columns in the same order as the columns AddColumns creates,
        /// because values are written in DataRow.ItemArray order.
        /// </summary>
        public string DatabaseName,Fields,TableName;
        /// <summary>
        /// Created once with the instance and never replaced; only its rows are cleared. It has no
        /// columns of its own, so it takes them from dtTempNetwork on the first Merge and keeps
        /// them for the instance's lifetime.
        /// </summary>
        private DataTable dtNetworkDetails = new DataTable();
        /// <summary>
        /// Left null until Collect creates it; AddColumns and every filler method write into it.
        /// </summary>
        private DataTable dtTempNetwork;
        public string ReportName { get; set; }
        /// <summary>
        /// Must be exactly "Virtual Networks" or "Network Security Groups". Any other value adds
        /// only the two subscription columns and collects no network data.
        /// </summary>
        public string TabName { get; set; }
        /// <summary>
        /// Set once per run, so every row inserted in that run carries the same "Status Recorded as
        /// on" value.
        /// </summary>
        public DateTime Generatedon;
        /// <summary>
        /// One more than the highest session index already stored; it is shared by every row
        /// written in the run.
        /// </summary>
        public int SessionIndex;

        /// <summary>
        /// Every layout starts with Subscription Name and Subscription Id. The fillers' four-value
        /// Rows.Add calls rely on the third and fourth columns being the network or group name and
        /// its location.
        /// </summary>
        private void AddColumns(string tabName)
        {
            try
            {
                dtTempNetwork.Columns.Add("Subscription Name", typeof(string));
                dtTempNetwork.Columns.Add("Subscription Id", typeof(string));

                // Columns are only ever added. If this runs twice on the same table, Add throws on
                // the duplicate name and the exception is only logged, which is why Collect builds
                // a new table first.
                if (tabName == "Virtual Networks")
                {
                    dtTempNetwork.Columns.Add("Virtual Network Name", typeof(string));
                    dtTempNetwork.Columns.Add("Virtual Network Location", typeof(string));
                    dtTempNetwork.Columns.Add("Address Space", typeof(string));
                    dtTempNetwork.Columns.Add("DNS Server Name", typeof(string));
                    dtTempNetwork.Columns.Add("DNS Server Address", typeof(string));
                    dtTempNetwork.Columns.Add("Subnet Name", typeof(string));
                    dtTempNetwork.Columns.Add("Address range", typeof(string));
                    dtTempNetwork.Columns.Add("Network Group", typeof(string));
                }
                else
                    if (tabName == "Network Security Groups")
                {
                    dtTempNetwork.Columns.Add("Network Security Group Name", typeof(string));
                    dtTempNetwork.Columns.Add("Network Security Group location", typeof(string));
                    dtTempNetwork.Columns.Add("Inbound security rule", typeof(string));
                    dtTempNetwork.Columns.Add("Inbound security rule priority", typeof(string));
                    dtTempNetwork.Columns.Add("Inbound security rule Source", typeof(string));
                    dtTempNetwork.Columns.Add("Inbound security rule Source port range", typeof(string));
                    dtTempNetwork.Columns.Add("Inbound security rule Destination", typeof(string));
                    dtTempNetwork.Columns.Add("Inbound security rule Destination port range", typeof(string));
                    dtTempNetwork.Columns.Add("Inbound security rule Protocol", typeof(string));
                    dtTempNetwork.Columns.Add("Inbound security rule action", typeof(string));
                    dtTempNetwork.Columns.Add("Outbound security rule", typeof(string));
                    dtTempNetwork.Columns.Add("Outbound security rule priority", typeof(string));
                    dtTempNetwork.Columns.Add("Outbound security rule Source", typeof(string));
                    dtTempNetwork.Columns.Add("Outbound security rule Source port range", typeof(string));
                    dtTempNetwork.Columns.Add("Outbound security rule Destination", typeof(string));
                    dtTempNetwork.Columns.Add("Outbound security rule Destination port range", typeof(string));
                    dtTempNetwork.Columns.Add("Outbound security rule Protocol", typeof(string));
                    dtTempNetwork.Columns.Add("Outbound security rule action", typeof(string));
                }
            }
            catch (Exception s)
            {
                LogService.WriteToLog(MODULE_NAME, "AddColumns", new string[] { s.Message });
            }
        }

        /// <summary>
        /// Entry point for a run. Replacing dtTempNetwork gives AddColumns an empty schema, so
        /// GetNetworkClassicDetails should be reached through here rather than called again
        /// directly.
        /// </summary>
        public async Task Collect()
        {
            dtTempNetwork = new DataTable();
            await GetNetworkClassicDetails();
            
        }

        /// <summary>
        /// Nothing is written unless a connection opens. Any failure outside the per-subscription
        /// loop is logged, and the finally block still closes the connection for the configured
        /// backend.
        /// </summary>
        public async Task GetNetworkClassicDetails()
        {
            StringBuilder query = new StringBuilder();
            StringBuilder exquery = new StringBuilder();
            bool isConnectionOpen = false;
            SQLiteConnection conn = null;
            SqlConnection conn1 = null;
            Dictionary<string, string> xsub = null;
            NetworkClassicDetails objNetworkClassicDetails = null;
            string strAccessToken = "";
            int Index = 0;
            try
            {
                Generatedon = DateTime.Now;
                // GetMaxSessionIndex returns the current highest value, and adding 1 gives this
                // run its own index. For example, a stored maximum of 4 makes every row of this
                // run use 5.
                Index = GetMaxSessionIndex(DatabaseName, "SELECT MAX([Session Index]) FROM " + TableName);
                Index += 1;
                SessionIndex = Index;

                // Columns are added before any data is gathered, because the fillers index cells
                // by column name.
                AddColumns(TabName);

                // If BackEndDatabase matches neither option, isConnectionOpen stays false and the
                // run ends without collecting anything.
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                    isConnectionOpen = Common.OpenSQLiteConnection(DatabaseName, "GetNetworkClassicDetails", out conn);
                else
                    if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                    isConnectionOpen = Common.OpenSQLConnection(DatabaseName, out conn1, "GetNetworkClassicDetails");

                if (isConnectionOpen)
                {


                    // Only this token is used for both the subscription lookup and the management
                    // clients.
                    strAccessToken = await GetAccessToken(clientId, redirectClientUri, strTenantName, false);
                    // Each entry's Key is treated as the subscription id and its Value as the
                    // display name.
                    xsub = await GetSubscriptions(strAccessToken);

                    // Each subscription is handled inside its own try, so a failure (for example
                    // in an INSERT) is logged and the loop moves on to the next subscription.
                    foreach (KeyValuePair<string, string> name in xsub)
                    {
                        try
                        {
                            // A new details object per subscription. The gatherers overwrite its
                            // network or group fields for each item they visit.
                            objNetworkClassicDetails = new NetworkClassicDetails();
                            objNetworkClassicDetails.subscriptionId = name.Key;
                            objNetworkClassicDetails.subscriptionName = name.Value;

                            // Each gatherer clears dtNetworkDetails and refills it, so the rows
                            // inserted below always belong to the current subscription only.
                            if (TabName == "Virtual Networks")
                                await GetVirtualNetworks(name.Key, strAccessToken, objNetworkClassicDetails);
                            else
                                if (TabName == "Network Security Groups")
                                await GetNetworkSecGroupsClassicList(name.Key, strAccessToken, objNetworkClassicDetails);

                            // Builds one INSERT per row, and runs it right away on the open
                            // connection.
                            foreach (DataRow dr in dtNetworkDetails.Rows)
                            {
                                query.Clear();
                                // The session index is appended as a bare number and the timestamp
                                // goes through ReplaceQuoteSqlite, so the two extra columns named
                                // below get their values in the same order.
                                string endvalue = "," + Index + "," + ReplaceQuoteSqlite(Generatedon.ToString("yyyy-MM-dd HH:mm:ss"));
                                // For example, with Fields "A,B" this begins "Insert Into
                                // T(A,B,[Session Index],[Status Recorded as on]) Values (".
                                query.Append("Insert Into " + TableName + "(" + Fields + ",[Session Index],[Status Recorded as on]) Values (");
                                string value = "";
                                foreach (var item in dr.ItemArray)
                                {
                                    string col1 = "";
                                    // Cells a filler never set are DBNull; they become empty
                                    // strings, so a zipped row with a shorter list still inserts.
                                    if (item is System.DBNull)
                                        col1 = "";
                                    else
                                        col1 = item.ToString();

                                    // Every cell, whatever its position, passes through
                                    // ReplaceQuoteSqlite and is joined with commas.
                                    value = value + ReplaceQuoteSqlite(col1) + ",";
                                }
                                // Strips only the trailing comma left by the loop, so the value
                                // list lines up with the Fields columns before endvalue is
                                // appended.
                                value = value.TrimEnd(',');
                                query.Append(value + endvalue + ")");
                                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                                {
                                    Common.ExecuteSQLiteQuery(query.ToString(), conn, "GetNetworkClassicDetails");
                                }
                                else
                                    if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                                {
                                    Common.ExecuteSQLQuery(query.ToString(), conn1, "GetNetworkClassicDetails");
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            LogService.WriteToLog(MODULE_NAME, "GetNetworkClassicDetails-1", new string[] { ex.Message });
                        }
                    }
                }
            }
            catch (Exception s)
            {
                // Reached on failures outside the loop, such as the token, subscription or
                // connection steps; rows already inserted stay.
                LogService.WriteToLog(MODULE_NAME, "GetNetworkClassicDetails", new string[] { s.Message });
            }
            finally
            {
                // Runs whether or not the connection was opened, with the same backend choice used
                // to open it.
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                    Common.CloseSQLiteConnection(conn);
                else
                    if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                    Common.CloseSQLConnection(conn1);
            }
        }
        /// <summary>
        /// Fills dtNetworkDetails with one block of rows per virtual network in the subscription,
        /// built through the Networks list of the classic NetworkManagementClient.
        /// </summary>
        private async Task GetVirtualNetworks(string subscriptionId, string accessToken, NetworkClassicDetails objNetworkClassicDetails)
        {
            try
            {                 
                // Cleared first so that rows from the previous subscription are not inserted
                // again.
                dtNetworkDetails.Rows.Clear();
                DisplayStatus.AppendProgressStatusnonAsync("", "Collecting Virtual Networks (Classic) for the '" + objNetworkClassicDetails.subscriptionName + "' subscription");
                TokenCloudCredentials objCredentials = new TokenCloudCredentials(subscriptionId, accessToken);
                NetworkManagementClient objNWClient = new NetworkManagementClient(objCredentials);
                // The client is created per subscription from that subscription id and the shared
                // token.
                NetworkListResponse objNetworkList = await objNWClient.Networks.ListAsync();
                foreach (NetworkListResponse.VirtualNetworkSite objNetwork in objNetworkList)
                {
                    // Checked before each network. Rows already merged are still inserted by the
                    // caller, and later subscriptions break here on their first network, so they
                    // add no rows.
                    if (DisplayStatus.IsCanceled)
                        break;
                    // dtTempNetwork holds one network at a time, so its row positions start at 0
                    // and the shared Index can serve directly as a row number.
                    dtTempNetwork.Rows.Clear();
                    // Index counts the rows created for this network. Each helper reads and raises
                    // it through ref, so the next helper knows which rows already exist.
                    int Index = 0;
                    DisplayStatus.AppendProgressStatusnonAsync("", "Collecting details for the '" + objNetwork.Name + "' virtual network");
                    objNetworkClassicDetails.VNName = objNetwork.Name;
                    objNetworkClassicDetails.VNLocation = objNetwork.Location;
                    // The order matters. Address spaces create the first rows, then DNS servers
                    // and subnets fill those rows from the top and append only when their list is
                    // longer. For example, 2 prefixes, 3 DNS servers and 1 subnet give 3 rows,
                    // with row 2 holding only a DNS server and row 0 holding the subnet.
                    GetVirNetAddressSpaces(objNetwork, objNetworkClassicDetails, ref Index);
                    GetVirNetClassicDNSServers(objNetwork, objNetworkClassicDetails, ref Index);
                    GetVirNetSubnets(objNetwork, objNetworkClassicDetails, ref Index);

                    // dtTempNetwork has no primary key, so Merge appends its rows and does not
                    // match them against the ones already there.
                    dtNetworkDetails.Merge(dtTempNetwork);
                }
            }
            catch (Exception s)
            {
                // One failure, such as the list call, ends this subscription's networks. Rows
                // merged before it are still inserted by the caller.
                LogService.WriteToLog(MODULE_NAME, "GetNetworkServices", new string[] { s.Message });
            }
        }
        /// <summary>
        /// Adds one row per address prefix, with the subscription and network in the first four
        /// columns and the prefix in Address Space, and advances iindex by the number of prefixes.
        /// </summary>
        private void GetVirNetAddressSpaces(NetworkListResponse.VirtualNetworkSite objNetwork, NetworkClassicDetails objNetworkClassicDetails, ref int iindex)
        {
            string strAddressSpace = "";
            try
            {
                if (objNetworkClassicDetails.VNName == objNetwork.Name)
                {
                    // When there are no prefixes, no rows are added and iindex stays 0, so the DNS
                    // and subnet helpers create every row themselves.
                    if (objNetwork.AddressSpace.AddressPrefixes.Count != 0)
                    {
                        foreach (string addSpac in objNetwork.AddressSpace.AddressPrefixes)
                        {
                            dtTempNetwork.Rows.Add(new object[] {
										objNetworkClassicDetails.subscriptionName,
										objNetworkClassicDetails.subscriptionId,
										objNetworkClassicDetails.VNName,
										objNetworkClassicDetails.VNLocation
									});
                            strAddressSpace = addSpac;
                            // Since dtTempNetwork was cleared and iindex counts the rows added so
                            // far, Rows[iindex] is the row that was just added.
                            dtTempNetwork.Rows[iindex]["Address Space"] = strAddressSpace;
                            iindex++;
                        }
                    }
                }
            }
            catch (Exception s)
            {
                // Each helper catches its own exceptions, so the DNS and subnet helpers still run
                // from whatever iindex reached.
                LogService.WriteToLog(MODULE_NAME, "GetVirNetAddressSpaces", new string[] { s.Message });
            }
        }
        /// <summary>
        /// Writes the j-th DNS server into row j. It reuses existing rows while j is below iindex
        /// and appends a new row, raising iindex, once j reaches it. The row count ends as the
        /// larger of the two lists.
        /// </summary>
        private void GetVirNetClassicDNSServers(NetworkListResponse.VirtualNetworkSite objNetwork, NetworkClassicDetails objNetworkClassicDetails, ref int iindex)
        {
            string strDnsName = "";
            string strDnsAddress = "";
            int j = 0;
            try
            {
                if (objNetworkClassicDetails.VNName == objNetwork.Name)
                {
                    // With no DNS servers, every row keeps DBNull in the two DNS columns, which
                    // the insert writes as empty strings.
                    if (objNetwork.DnsServers.Count != 0)
                    {
                        foreach (NetworkListResponse.DnsServer dnsServer in objNetwork.DnsServers)
                        {
                            // A null Name or Address leaves the variable as it was, so such a cell
                            // gets the value from the previous server (or "" for the first).
                            if (dnsServer.Name != null)
                                strDnsName = dnsServer.Name;
                            if (dnsServer.Address != null)
                                strDnsAddress = dnsServer.Address;

                            // j == iindex means there is no row yet at this position. For example,
                            // with 1 address-space row, the second server (j=1) appends row 1 and
                            // iindex becomes 2.
                            if (j == iindex)
                            {
                                dtTempNetwork.Rows.Add(new object[] {
										objNetworkClassicDetails.subscriptionName,
										objNetworkClassicDetails.subscriptionId,
										objNetworkClassicDetails.VNName,
										objNetworkClassicDetails.VNLocation
									});
                                dtTempNetwork.Rows[j]["DNS Server Name"] = strDnsName;
                                dtTempNetwork.Rows[j]["DNS Server Address"] = strDnsAddress;
                                iindex++;
                                j++;
                            }
                            else
                            {
                                // A row already exists at j, so only the two DNS cells are set.
                                dtTempNetwork.Rows[j]["DNS Server Name"] = strDnsName;
                                dtTempNetwork.Rows[j]["DNS Server Address"] = strDnsAddress;
                                j++;
                            }
                        }
                    }
                }
            }
            catch (Exception s)
            {
                LogService.WriteToLog(MODULE_NAME, "GetVirNetClassicDNSServers", new string[] { s.Message });
            }
        }
        /// <summary>
        /// Uses the same zipping as the DNS helper for subnet name, address prefix and security
        /// group, so after it runs the row count is the longest of the three lists.
        /// </summary>
        private void GetVirNetSubnets(NetworkListResponse.VirtualNetworkSite objNetwork, NetworkClassicDetails objNetworkClassicDetails, ref int iindex)
        {
            string strSubnetName = "";
            string strAddressRange = "";
            string strNetworkGroup = "";
            int j = 0;
            try
            {
                if (objNetworkClassicDetails.VNName == objNetwork.Name)
                {
                    if (objNetwork.Subnets.Count != 0)
                    {
                        foreach (NetworkListResponse.Subnet subnet in objNetwork.Subnets)
                        {
                            if (subnet.Name != null)
                                strSubnetName = subnet.Name;
                            if (subnet.AddressPrefix != null)
                                strAddressRange = subnet.AddressPrefix;
                            // Unlike name and prefix, the group is reset to "" when missing, so a
                            // subnet without one never shows the previous subnet's group.
                            if (subnet.NetworkSecurityGroup != null)
                                strNetworkGroup = subnet.NetworkSecurityGroup.ToString();
                            else
                                strNetworkGroup = "";

                            // Appends a row only when the subnet list runs past the rows that the
                            // address-space and DNS steps made. For example, 3 existing rows and 4
                            // subnets add one row, with the fourth subnet at row 3.
                            if (j == iindex)
                            {
                                dtTempNetwork.Rows.Add(new object[] {
										objNetworkClassicDetails.subscriptionName,
										objNetworkClassicDetails.subscriptionId,
										objNetworkClassicDetails.VNName,
										objNetworkClassicDetails.VNLocation
									});
                                dtTempNetwork.Rows[j]["Subnet Name"] = strSubnetName;
                                dtTempNetwork.Rows[j]["Address range"] = strAddressRange;
                                dtTempNetwork.Rows[j]["Network Group"] = strNetworkGroup;
                                iindex++;
                                j++;
                            }
                            else
                            {
                                dtTempNetwork.Rows[j]["Subnet Name"] = strSubnetName;
                                dtTempNetwork.Rows[j]["Address range"] = strAddressRange;
                                dtTempNetwork.Rows[j]["Network Group"] = strNetworkGroup;
                                j++;
                            }
                        }
                    }
                }
            }
            catch (Exception s)
            {
                LogService.WriteToLog(MODULE_NAME, "GetVirNetSubnets", new string[] { s.Message });
            }
        }

        /// <summary>
        /// Fills dtNetworkDetails with one block of rows per network security group in the
        /// subscription. Inbound rules come first and outbound rules are zipped beside them, in the
        /// same way as the virtual-network helpers.
        /// </summary>
        private async Task GetNetworkSecGroupsClassicList(string subscriptionId, string accessToken, NetworkClassicDetails objNetworkClassicDetails)
        {
            try
            {                
                // Cleared first so that the previous subscription's rows are not inserted again.
                dtNetworkDetails.Rows.Clear();
                DisplayStatus.AppendProgressStatusnonAsync("", "Collecting Network Security groups (Classic) for the '" + objNetworkClassicDetails.subscriptionName + "' subscription");
                TokenCloudCredentials objCredentials = new TokenCloudCredentials(subscriptionId, accessToken);
                NetworkManagementClient objNWClient = new NetworkManagementClient(objCredentials);
                // Awaited here, while each rule helper calls the synchronous List and Get on the
                // same client. Every group therefore costs two more list calls and two detail
                // calls.
                NetworkSecurityGroupListResponse objNSGList = await objNWClient.NetworkSecurityGroups.ListAsync();
                foreach (NetworkSecurityGroup objNSG in objNSGList)
                {
                    if (DisplayStatus.IsCanceled)
                        break;
                    // Per-group reset: Index starts at 0 and dtTempNetwork is empty, so row
                    // numbers match Index.
                    dtTempNetwork.Rows.Clear();
                    int Index = 0;
                    DisplayStatus.AppendProgressStatusnonAsync("", "Collecting details for the '" + objNSG.Name + "' security groups");

                    objNetworkClassicDetails.NSGName = objNSG.Name;
                    objNetworkClassicDetails.NSGLocation = objNSG.Location;
                    
                    // Inbound has to run first. It creates one row per inbound rule and leaves
                    // Index at that count, which the outbound helper uses to decide when to add
                    // rows.
                    GetNetSecGroupInboundRuleDetails(objNWClient, objNetworkClassicDetails, ref Index);
                    GetNetSecGroupOutboundRuleDetails(objNWClient, objNetworkClassicDetails, ref Index);

                    dtNetworkDetails.Merge(dtTempNetwork);
                }
            }
            catch (Exception s)
            {
                LogService.WriteToLog(MODULE_NAME, "GetNetworkSecGroupsClassicList", new string[] { s.Message });
            }
        }
        /// <summary>
        /// Adds a row for each non-default rule whose Type is "Inbound" in the group named by
        /// NSGName, and fills its inbound columns at iindex.
        /// </summary>
        private void GetNetSecGroupInboundRuleDetails(NetworkManagementClient objNWClient, NetworkClassicDetails objNetworkClassicDetails, ref int iindex)
        {
            string strRuleName = "";
            string strPriority = "";
            string strAction = "";
            string strSource = "";
            string strSourcePort = "";
            string strDestination = "";
            string strDestinationPort = "";
            string strProtocol = "";
            try
            {
                // The group is found again by name in a fresh list, rather than taken from the
                // caller's loop.
                NetworkSecurityGroupListResponse objNSGList = objNWClient.NetworkSecurityGroups.List();
                foreach (NetworkSecurityGroup m in objNSGList)
                {
                    if (objNetworkClassicDetails.NSGName == m.Name)
                    {
                        // Asks for the group by name with the "Full" detail level; the rules are
                        // read from that response.
                        NetworkSecurityGroupGetResponse objNSGDetails = objNWClient.NetworkSecurityGroups.Get(objNetworkClassicDetails.NSGName, "Full");
                        foreach (NetworkSecurityRule objRule in objNSGDetails.Rules)
                        {
                            // Default rules are skipped, so a group that has only default rules
                            // gets no inbound rows, and iindex stays 0.
                            if ((objRule.Type == "Inbound") && !(objRule.IsDefault))
                            {
                                // The four leading values fill the subscription columns and the
                                // two group columns; everything else is set just below.
                                dtTempNetwork.Rows.Add(new object[] {
										objNetworkClassicDetails.subscriptionName,
										objNetworkClassicDetails.subscriptionId,
										objNetworkClassicDetails.NSGName,
										objNetworkClassicDetails.NSGLocation
									});
                                strRuleName = objRule.Name;
                                strPriority = objRule.Priority.ToString();
                                // A "*" address prefix is shown as "Any"; other prefixes are
                                // copied as text.
                                if (objRule.SourceAddressPrefix.ToString() == "*")
                                {
                                    strSource = "Any";
                                }
                                else
                                {
                                    strSource = objRule.SourceAddressPrefix.ToString();
                                }
                                strSourcePort = objRule.SourcePortRange.ToString();
                                if (objRule.DestinationAddressPrefix.ToString() == "*")
                                {
                                    strDestination = "Any";
                                }
                                else
                                {
                                    strDestination = objRule.DestinationAddressPrefix.ToString();
                                }
                                strDestinationPort = objRule.DestinationPortRange.ToString();
                                strProtocol = objRule.Protocol.ToString();
                                strAction = objRule.Action;
                                // The new row is at iindex because the rows were cleared and
                                // iindex has counted every row added since.
                                dtTempNetwork.Rows[iindex]["Inbound security rule"] = strRuleName;
                                dtTempNetwork.Rows[iindex]["Inbound security rule priority"] = strPriority;
                                dtTempNetwork.Rows[iindex]["Inbound security rule Source"] = strSource;
                                dtTempNetwork.Rows[iindex]["Inbound security rule Source port range"] = strSourcePort;
                                dtTempNetwork.Rows[iindex]["Inbound security rule Destination"] = strDestination;
                                dtTempNetwork.Rows[iindex]["Inbound security rule Destination port range"] = strDestinationPort;
                                dtTempNetwork.Rows[iindex]["Inbound security rule Protocol"] = strProtocol;
                                dtTempNetwork.Rows[iindex]["Inbound security rule action"] = strAction;
                                // On return, iindex equals the number of inbound rules written,
                                // which tells the outbound helper how many rows already exist.
                                iindex++;
                            }
                        }
                    }
                }
            }
            catch (Exception s)
            {
                LogService.WriteToLog(MODULE_NAME, "GetNetSecGroupInboundRuleDetails", new string[] { s.Message });
            }
        }
        /// <summary>
        /// Writes the j-th non-default outbound rule into row j. It fills rows that inbound rules
        /// made and appends rows once j reaches iindex, so the group takes as many rows as its
        /// longer rule list.
        /// </summary>
        private void GetNetSecGroupOutboundRuleDetails(NetworkManagementClient objNWClient, NetworkClassicDetails objNetworkClassicDetails, ref int iindex)
        {
            string strRuleName = "";
            string strPriority = "";
            string strAction = "";
            string strSource = "";
            string strSourcePort = "";
            string strDestination = "";
            string strDestinationPort = "";
            string strProtocol = "";
            // j counts only outbound rules that match; it is never reset, so each one takes the
            // next row.
            int j = 0;
            try
            {
                NetworkSecurityGroupListResponse objNSGList = objNWClient.NetworkSecurityGroups.List();
                foreach (NetworkSecurityGroup nSG in objNSGList)
                {
                    if (objNetworkClassicDetails.NSGName == nSG.Name)
                    {
                        NetworkSecurityGroupGetResponse objNSGDetails = objNWClient.NetworkSecurityGroups.Get(objNetworkClassicDetails.NSGName, "Full");
                        foreach (NetworkSecurityRule objRule in objNSGDetails.Rules)
                        {
                            // Rules that are not outbound, and default rules, are skipped without
                            // moving j.
                            if ((objRule.Type == "Outbound") && !(objRule.IsDefault))
                            {
                                strRuleName = objRule.Name;
                                strPriority = objRule.Priority.ToString();
                                if (objRule.SourceAddressPrefix.ToString() == "*")
                                {
                                    strSource = "Any";
                                }
                                else
                                {
                                    strSource = objRule.SourceAddressPrefix.ToString();
                                }
                                strSourcePort = objRule.SourcePortRange.ToString();
                                if (objRule.DestinationAddressPrefix.ToString() == "*")
                                {
                                    strDestination = "Any";
                                }
                                else
                                {
                                    strDestination = objRule.DestinationAddressPrefix.ToString();
                                }
                                strDestinationPort = objRule.DestinationPortRange.ToString();
                                strProtocol = objRule.Protocol.ToString();
                                strAction = objRule.Action;

                                // For example, with 1 inbound row and 3 outbound rules: the first
                                // fills row 0, the second (j=1 == iindex=1) appends row 1, and the
                                // third appends row 2, leaving iindex at 3.
                                if (j == iindex)
                                {
                                    dtTempNetwork.Rows.Add(new object[] {
										    objNetworkClassicDetails.subscriptionName,
										    objNetworkClassicDetails.subscriptionId,
										    objNetworkClassicDetails.NSGName,
										    objNetworkClassicDetails.NSGLocation
									    });
                                    dtTempNetwork.Rows[j]["Outbound security rule"] = strRuleName;
                                    dtTempNetwork.Rows[j]["Outbound security rule priority"] = strPriority;
                                    dtTempNetwork.Rows[j]["Outbound security rule Source"] = strSource;
                                    dtTempNetwork.Rows[j]["Outbound security rule Source port range"] = strSourcePort;
                                    dtTempNetwork.Rows[j]["Outbound security rule Destination"] = strDestination;
                                    dtTempNetwork.Rows[j]["Outbound security rule Destination port range"] = strDestinationPort;
                                    dtTempNetwork.Rows[j]["Outbound security rule Protocol"] = strProtocol;
                                    dtTempNetwork.Rows[j]["Outbound security rule action"] = strAction;
                                    iindex++;
                                    j++;
                                }
                                else
                                {
                                    dtTempNetwork.Rows[j]["Outbound security rule"] = strRuleName;
                                    dtTempNetwork.Rows[j]["Outbound security rule priority"] = strPriority;
                                    dtTempNetwork.Rows[j]["Outbound security rule Source"] = strSource;
                                    dtTempNetwork.Rows[j]["Outbound security rule Source port range"] = strSourcePort;
                                    dtTempNetwork.Rows[j]["Outbound security rule Destination"] = strDestination;
                                    dtTempNetwork.Rows[j]["Outbound security rule Destination port range"] = strDestinationPort;
                                    dtTempNetwork.Rows[j]["Outbound security rule Protocol"] = strProtocol;
                                    dtTempNetwork.Rows[j]["Outbound security rule action"] = strAction;
                                    j++;
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception s)
            {
                // A failure partway through keeps the outbound cells already written; the caller
                // still merges the group's rows.
                LogService.WriteToLog(MODULE_NAME, "GetNetSecGroupOutboundRuleDetails", new string[] { s.Message });
            }
        }       
    }
}
