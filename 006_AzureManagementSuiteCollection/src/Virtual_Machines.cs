/*
 * Gathers Azure virtual machine details into DataTables for a report, with TabName choosing which
 * details. Collect hands CollectVM to ExecuteCollection. CollectVM first rebuilds the shared base
 * table myDT, with the columns AddColumns picks for the tab, whenever the stored base table is
 * empty or stale, and saves it through InsertDT. It then handles each tab the same way: it reloads
 * myDT from the database, clones its schema into dtVMDetails and calls that tab's detail method,
 * or only reports progress when the tab's table is already stored. The network, image, OS disk and
 * data disk helpers add rows to myDT and then fill named columns by row index, so AddColumns must
 * have run on myDT first.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.Azure.Management.Authorization;
using Microsoft.Azure.Management.Authorization.Models;
using Microsoft.Azure.Management.Compute;
using Microsoft.Azure.Management.Compute.Models;
using Microsoft.Azure.Management.Network;
using Microsoft.Azure.Management.Network.Models;
using Microsoft.Rest.Azure;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite_Collection
{
    public partial class Virtual_Machines :CommonClass
    {
        /// <summary>
        /// Module tag passed to every LogService.WriteToLog call in this class.
        /// </summary>
        public const string MODULE_NAME = "Virutal Machine - Collection";

        /// <summary>
        /// clientId, clientSecret and strTenantName are the three values handed to Login to get a
        /// bearer token.
        /// </summary>
        public string clientId;
        public Uri redirectClientUri;
        public string WebAppURL;
        public string strBaseAddress;
        public string strTenantName;
        public string clientSecret;
        /// <summary>
        /// DatabaseName and TableName name the store and base table that DTCount and DTFetch read.
        /// TableName also becomes myDT's name before InsertDT saves it.
        /// </summary>
        public string DatabaseName;
        public string Fields;
        public string ReportName { get; set; }
        public string TableName;
        
        /// <summary>
        /// Chooses the extra columns in AddColumns and the branch in CollectVM, and becomes
        /// dtVMDetails' table name.
        /// </summary>
        public string TabName { get; set; }
        public string ReportCategory { get; set; }
        /// <summary>
        /// Base table shared by every helper below. Helpers append rows to it and then write cells
        /// into it by row index.
        /// </summary>
        private DataTable myDT = new DataTable();
        /// <summary>
        /// Starts at construction time and is reset after each rebuild. CollectVM compares its age
        /// in seconds with CollectionDuration.
        /// </summary>
        public DateTime Generatedon = DateTime.UtcNow;
        public int SessionIndex = 0;
        /// <summary>
        /// Receives only myDT's columns, through Clone, before each tab's detail method runs.
        /// </summary>
        private DataTable dtVMDetails = new DataTable();
        private List<RoleDefinition> RoleDefinitionList = null;
        /// <summary>
        /// Every tab gets five leading columns, matching the five values each helper passes to
        /// Rows.Add. "Network" adds seven more columns and "Storage" adds sixteen. Any other
        /// TabName, including null, matches no case and keeps only the five.
        /// </summary>
        private void AddColumns()
        {
            try
            {
                myDT.Columns.Add("Subscription Name");
                myDT.Columns.Add("Subscription Id");
                myDT.Columns.Add("Resource Group Name");
                myDT.Columns.Add("VM Name");
                myDT.Columns.Add("Status");
                switch (TabName)
                {
                    case "Network":
                        myDT.Columns.Add("Network Interface Name");
                        myDT.Columns.Add("Private IP Address");
                        myDT.Columns.Add("Public IP Address");
                        myDT.Columns.Add("Network Security Group");
                        myDT.Columns.Add("Subnet Name");
                        myDT.Columns.Add("IP Forwarding");
                        myDT.Columns.Add("Mac Address");
                        break;
                    case "Storage":
                        myDT.Columns.Add("Publisher");
                        myDT.Columns.Add("Offer");
                        myDT.Columns.Add("sku");
                        myDT.Columns.Add("Version");

                        myDT.Columns.Add("OS Disk Name");
                        myDT.Columns.Add("OS Creation Option");
                        myDT.Columns.Add("OS Type");
                        myDT.Columns.Add("OS Disk Size (GB)");
                        myDT.Columns.Add("OS Caching");
                        myDT.Columns.Add("OS Vhd URI");
                        myDT.Columns.Add("Encryption Settings");

                        myDT.Columns.Add("Disk Name");
                        myDT.Columns.Add("Creation Option");
                        myDT.Columns.Add("Vhd URI");
                        myDT.Columns.Add("Caching");
                        myDT.Columns.Add("Disk Size (GB)");
                        break;
                }


            }
            catch (Exception ex)
            {
                // Calling this a second time on the same myDT throws on the first duplicate column
                // name. The exception lands here, and the columns already present stay as they
                // are.
                LogService.WriteToLog(MODULE_NAME, "AddColumns", ex.Message);
            }
        }

        /// <summary>
        /// Gets a token for the tenant name and queries the organization endpoint of the directory
        /// service. It then stores the id of the first returned organization in TenantId. If the
        /// value array is empty, TenantId keeps whatever it held.
        /// </summary>
        private async Task GetTenantID()
        {
            try
            {
                string accessToken = Login(strTenantName, clientSecret, clientId);
                var client = new RestSharp.RestClient(AzureSdkStandIn.Endpoints.BaseUri + "v1.0/myorganization/organization/");
                var request = new RestSharp.RestRequest();
                request.AddParameter("Content-Type", "application/json");
                request.AddParameter("Authorization", "Bearer " + accessToken);
                request.AddHeader("Accept", "application/json");
                RestSharp.IRestResponse<RootObject> response = client.Execute<RootObject>(request);
                string result = response.Content;
                dynamic d1 = JsonTable<dynamic>.Deserialize(result);
                string strTenantID = "";
                // A reply that does not deserialize leaves d1 null, and TenantId is then not
                // touched.
                if (d1 != null)
                {
                    int RecCnt = d1.value.Length;
                    if (RecCnt > 0)
                    {
                        strTenantID = d1.value[0].id;
                        TenantId = strTenantID;
                    }
                }
            }
    catch (Exception ex)
    {
      // Failures here are logged with an empty method name.
      LogService.WriteToLog(MODULE_NAME, "", ex.Message);
    }
        }

        public async Task Collect()
        {
            // ExecuteCollection receives CollectVM as a delegate and decides when to run it.
            await ExecuteCollection(CollectVM);
        }

        /// <summary>
        /// Posts a form body carrying the client id and secret to the device code endpoint of the
        /// tenant's authority. It reads the reply's message field into strUserCode, a local
        /// variable of this method.
        /// </summary>
        private async Task LaunchBrowser()
        {
            string strUserCode = "";
            try
            {
                using (var client = new System.Net.Http.HttpClient())
                {
                    // This token is requested with TenantId, the value GetTenantID sets, and not
                    // with strTenantName as the other sign-ins do.
                    client.DefaultRequestHeaders.Add("Authorization", "Bearer " + Login(TenantId, clientSecret, clientId));

                    client.DefaultRequestHeaders.Add("User-Agent", " Mozilla / 5.0(Windows NT 6.3; WOW64; Trident / 7.0; rv: 11.0) like Gecko");

                    var response = await client.PostAsync(AzureSdkStandIn.Endpoints.Authority(TenantId) + "/oauth2/devicecode?api-version=1.0", new System.Net.Http.StringContent("client_id=" + clientId + "&amp;resource=https://graph.microsoft.com/.default&amp;grant_type=client_credentials&amp;client_secret=" + clientSecret + "&amp;" + "redirect_uri" + "&amp;" + "https%3A%2F%2Flocalhost"));
                    var responseString = await response.Content.ReadAsStringAsync();
                    dynamic d1 = JsonTable<dynamic>.Deserialize(responseString);
                    strUserCode = d1.message.ToString();
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "LaunchBrowser", ex.Message);
            }
        }
        public async Task CollectVM()
        {
            try
            {
                // The base table is rebuilt when any one of three tests holds. Example: with
                // CollectionDuration 3600 and Generatedon set two hours ago, the elapsed 7200
                // seconds exceed 3600, so it rebuilds. A new instance starts its clock at
                // construction, so a stored table with a positive duration is reused until that
                // many seconds pass.
                if (DTCount(DatabaseName, TableName) <= 0 || CollectionDuration <= 0 || DateTime.UtcNow.Subtract(Generatedon).TotalSeconds > CollectionDuration)
                {
                    // Rows.Clear empties the rows but keeps the columns, so a reused myDT keeps
                    // its schema.
                    AddColumns();
                    myDT.TableName = TableName;
                    myDT.Rows.Clear();
                    // The token is taken for the tenant by its name, the authority the sign-in
                    // of the other collectors uses too.
                    string accessToken = Login(strTenantName, clientSecret, clientId);
                    // GetSubscriptions is awaited before Generatedon is reset, so the time marks
                    // the end of the rebuild and not its start.
                    await GetSubscriptions(accessToken);
                    Generatedon = DateTime.UtcNow;
                    // Clone copies the columns without rows. dtVMDetails is renamed to the tab so
                    // it is not mistaken for the base table.
                    dtVMDetails = myDT.Clone();
                    dtVMDetails.TableName = TabName;
                    dtVMDetails.Rows.Clear();
                    // InsertDT saves myDT only after all three steps above, under the TableName
                    // set earlier.
                    await InsertDT(myDT);
                }
                // The four named tabs share one pattern. If the tab's own table is empty, myDT is
                // reloaded from the stored base table, so it matches the database even when no
                // rebuild happened. A fresh schema-only dtVMDetails is then made and the tab's
                // detail method fills it. Otherwise only progress at 100 is reported.
                switch (TabName)
                {
                    case "Summary":
                        if (DTCount(DatabaseName, TabName) <= 0)
                        {
                            myDT = DTFetch(DatabaseName, TableName);
                            dtVMDetails = myDT.Clone();
                            dtVMDetails.TableName = TabName;
                            dtVMDetails.Rows.Clear();
                            await GetVMDetails();
                        }
                        else
                        {
                            await SetProgress(100, 0, "Retrieving collected data from " + DatabaseName + "...", true, 1, 1);
                        }
                        break;
                    case "Hardware":
                        if (DTCount(DatabaseName, TabName) <= 0)
                        {
                            myDT = DTFetch(DatabaseName, TableName);
                            dtVMDetails = myDT.Clone();
                            dtVMDetails.TableName = TabName;
                            dtVMDetails.Rows.Clear();
                            await GetVMHardWareProfileDetails();
                        }
                        else
                        {
                            await SetProgress(100, 0, "Retrieving collected data from " + DatabaseName + "...", true, 1, 1);
                        }
                        break;
                    case "Network":
                        if (DTCount(DatabaseName, TabName) <= 0)
                        {
                            myDT = DTFetch(DatabaseName, TableName);
                            dtVMDetails = myDT.Clone();
                            dtVMDetails.TableName = TabName;
                            dtVMDetails.Rows.Clear();
                            await GetVMNetworkProfileDetails();
                        }
                        else
                        {
                            await SetProgress(100, 0, "Retrieving collected data from " + DatabaseName + "...", true, 1, 1);
                        }
                        break;
                    case "Storage":
                        if (DTCount(DatabaseName, TabName) <= 0)
                        {
                            myDT = DTFetch(DatabaseName, TableName);
                            dtVMDetails = myDT.Clone();
                            dtVMDetails.TableName = TabName;
                            dtVMDetails.Rows.Clear();
                            await GetVMStorageProfileDetails();
                        }
                        else
                        {
                            await SetProgress(100, 0, "Retrieving collected data from " + DatabaseName + "...", true, 1, 1);
                        }
                        break;
                    default:
                        // Reports without tabs (List of VMs, Removed VMs, ...) are collected by name.
                        await GetVMReports();
                        break;
                }

            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "CollectVM", ex.Message);
            }
        }







        /// <summary>
        /// Fetches one network interface by name, using the subscription id (the pair's key) and
        /// the resource group. It then adds one myDT row per IP configuration, with the
        /// subscription name taken from the pair's value. Rows.Add fills the first six columns, and
        /// the remaining cells are written through Rows[count]. count starts at 0 on each call, so
        /// an interface with two configurations writes cells in rows 0 and 1.
        /// </summary>
        private void GetVMNetworkInterfaceDetails(string accessToken, string networkInterfaceName, KeyValuePair<string, string> kvpSubscriptionId, string resourceGroupName, string resourcename, string VMStatus)
        {
            NetworkManagementClient networkClient = null;
            string strMACaddress; bool? isIPForwardingEnabled; bool? isAcceleratedNetworkingEnabled; string nsgNetworkSecurityGroupName;
            int count = 0;
            try
            {
                // The client is built from this call's token each time, and SubscriptionId must be
                // set before any Get.
                var creds = new Microsoft.Rest.TokenCredentials(accessToken);
                networkClient = new NetworkManagementClient(creds);
                networkClient.SubscriptionId = kvpSubscriptionId.Key;
                var networkInterface = networkClient.NetworkInterfaces.Get(resourceGroupName, networkInterfaceName);
                strMACaddress = networkInterface.MacAddress;
                isIPForwardingEnabled = networkInterface.EnableIPForwarding;
                isAcceleratedNetworkingEnabled = networkInterface.EnableAcceleratedNetworking;
                // The security group name is taken from its resource id; an interface with no
                // security group gets an empty name.
                nsgNetworkSecurityGroupName = GetDetailsFromID("networkSecurityGroups", networkInterface.NetworkSecurityGroup?.Id);
                foreach (NetworkInterfaceIPConfiguration ip in networkInterface.IpConfigurations.ToList())
                {
                    string privateIPAddress = ip.PrivateIPAddress;
                    var privateIPAddressVersion = ip.PrivateIPAddressVersion;
                    var publicIPAddress = ip.PublicIPAddress;
                    string pipResName = "";
                    // pipResName is computed even when publicIPAddress is null, since the id is
                    // passed through the null-conditional.
                    pipResName = GetDetailsFromID("publicIPAddresses", publicIPAddress?.Id);
                    // The public address is looked up by name in the VM's resource group. This
                    // assumes the address lives in that same group. A configuration with no
                    // public address gets an empty one.
                    if (publicIPAddress != null) publicIPAddress = networkClient.PublicIPAddresses.Get(resourceGroupName, pipResName);
                    // Despite their names, publicIPAllocationMethod holds the address version and
                    // publicIPAddressVersion holds the address text from IpAddress. The text is
                    // what reaches the Public IP Address column.
                    var publicIPAllocationMethod = publicIPAddress?.PublicIPAddressVersion;
                    var publicIPAddressVersion = publicIPAddress?.IpAddress;

                    var subnet = ip.Subnet;
                    // privateIPAllocationMethod holds the subnet's address prefix and is not
                    // written to the table.
                    var privateIPAllocationMethod = subnet.AddressPrefix;
                    string subnetName = GetDetailsFromID("subnets", subnet.Id);
                    myDT.Rows.Add(kvpSubscriptionId.Value, kvpSubscriptionId.Key, resourceGroupName, resourcename, VMStatus, networkInterfaceName);
                    myDT.Rows[count]["Private IP Address"] = privateIPAddress;
                    // The status must equal "VM deallocated" exactly to get the placeholder, both
                    // here and for the MAC address.
                    if (VMStatus == "VM deallocated")
                    {
                        myDT.Rows[count]["Public IP Address"] = "[VM is not running currently]";
                    }
                    else
                    {
                        myDT.Rows[count]["Public IP Address"] = publicIPAddressVersion;
                    }
                    myDT.Rows[count]["Network Security Group"] = nsgNetworkSecurityGroupName;
                    myDT.Rows[count]["Subnet Name"] = subnetName;
                    // A nullable bool prints as "True" or "False", or as an empty string when the
                    // value is null.
                    myDT.Rows[count]["IP Forwarding"] = isIPForwardingEnabled.ToString();
                    if (VMStatus == "VM deallocated")
                    {
                        myDT.Rows[count]["Mac Address"] = "[VM is not running currently]";
                    }
                    else
                    {
                        myDT.Rows[count]["Mac Address"] = strMACaddress;
                    }
                    count++;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetVMNetworkInterfaceDetails", ex.Message);
            }
        }


        /// <summary>
        /// Adds one row with the five leading values and writes the four image columns at
        /// Rows[count]. It then increments count, which the caller sees through ref. If
        /// ImageReference is null, reading Version throws before Rows.Add. The error is logged, no
        /// row is added and count is unchanged.
        /// </summary>
        private void GetImageReferenceInformation(ref int count, VMClassicDetails v, StorageProfile storageProfile)
        {
            ImageReference imgref = null;
            try
            {
                imgref = storageProfile.ImageReference;
                var vers = imgref.Version;
                var pub = imgref.Publisher;
                var off = imgref.Offer;
                var skus = imgref.Sku;
                myDT.Rows.Add(v.subscriptionName, v.subscriptionId, v.ResourceGroupName, v.VMName, v.VMStatus);
                myDT.Rows[count]["Offer"] = off;
                myDT.Rows[count]["Publisher"] = pub;
                myDT.Rows[count]["sku"] = skus;
                myDT.Rows[count]["Version"] = vers;
                count = count + 1;
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetImageReferenceInformation", ex.Message);
            }

        }

        /// <summary>
        /// Reads the admin user name and computer name into locals only. Nothing is written to myDT
        /// and count stays the same. Any exception is dropped without a log entry.
        /// </summary>
        private void GetOSProfileInformation(ref int count, VMClassicDetails v, OSProfile osProfile)
        {
            try
            {
                var adminUsername = osProfile.AdminUsername;
                var computerName = osProfile.ComputerName;

            }
            catch (Exception)
            {

            }

        }

        /// <summary>
        /// osCount starts at 0. When count is also 0 (no image row), a row is appended, filled in
        /// and count becomes 1. When count is not 0, no row is added and row 0 is filled in.
        /// </summary>
        private void GetOSDiskInformation(ref int count, VMClassicDetails v, StorageProfile storageProfile)
        {
            OSDisk osDisk = null;
            string encryptionSettings = "";
            int osCount = 0;
            try
            {
                // A null OsDisk throws on the next line. The error is logged and neither count nor
                // the table changes.
                osDisk = storageProfile.OsDisk;
                var caching = osDisk.Caching;
                var createOption = osDisk.CreateOption;
                var osDiskSizeGB = osDisk.DiskSizeGB;
                Microsoft.Azure.Management.Compute.Models.DiskEncryptionSettings diskEncryption = osDisk.EncryptionSettings;
                var osDiskName = osDisk.Name;
                var osType = osDisk.OsType;
                var vhdUri = "";
                // vhdUri stays empty when the disk has no Vhd.
                if (osDisk.Vhd != null)
                {
                    vhdUri = osDisk.Vhd.Uri;
                }
                if (count == osCount)
                {
                    myDT.Rows.Add(v.subscriptionName, v.subscriptionId, v.ResourceGroupName, v.VMName, v.VMStatus);
                    count = count + 1;
                    myDT.Rows[osCount]["OS Disk Name"] = osDiskName;
                    myDT.Rows[osCount]["OS Creation Option"] = createOption.ToString();
                    // "Os Type" still reaches the "OS Type" column, because DataTable name lookup
                    // falls back to a case-insensitive match when there is no exact one.
                    myDT.Rows[osCount]["Os Type"] = osType.ToString();
                    myDT.Rows[osCount]["OS Disk Size (GB)"] = osDiskSizeGB.ToString();
                    myDT.Rows[osCount]["OS Caching"] = caching.ToString();
                    myDT.Rows[osCount]["OS Vhd URI"] = vhdUri;
                    // Without encryption settings, the Encryption Settings cell keeps its DBNull
                    // value.
                    if (diskEncryption != null)
                    {
                        myDT.Rows[osCount]["Encryption Settings"] = diskEncryption.DiskEncryptionKey.SourceVault.Id;

                    }
                    osCount++;
                }
                else
                {
                    myDT.Rows[osCount]["OS Disk Name"] = osDiskName;
                    myDT.Rows[osCount]["OS Creation Option"] = createOption.ToString();
                    myDT.Rows[osCount]["Os Type"] = osType.ToString();
                    myDT.Rows[osCount]["OS Disk Size (GB)"] = osDiskSizeGB.ToString();
                    myDT.Rows[osCount]["OS Caching"] = caching.ToString();
                    myDT.Rows[osCount]["OS Vhd URI"] = vhdUri;
                    if (diskEncryption != null)
                    {
                        myDT.Rows[osCount]["Encryption Settings"] = diskEncryption.DiskEncryptionKey.SourceVault.Id;

                    }
                    osCount++;
                }

            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetOSDiskInformation", ex.Message);
            }

        }

        /// <summary>
        /// index follows the same pattern as the OS disk. A disk whose index reaches count gets a
        /// row appended; the others fill in the rows already there, in the order of the data
        /// disks.
        /// </summary>
        private void GetDataDiskInformation(ref int count, VMClassicDetails p, StorageProfile storageProfile)
        {
            IList<DataDisk> vhds = null;
            var diskName = "";
            var vhdUri = "";
            var createOption = "";
            int? diskSizeGB;
            int index = 0;

            try
            {
                // A null DataDisks list makes the foreach throw, which is logged. An empty list
                // changes nothing, and count is returned as it came in.
                vhds = storageProfile.DataDisks;

                foreach (var disk in vhds)
                {
                    // vhdUri is reset for each disk, so a disk without a Vhd does not inherit the
                    // previous disk's URI.
                    vhdUri = string.Empty;
                    diskName = disk.Name;
                    var caching = disk.Caching;
                    createOption = disk.CreateOption.ToString();
                    diskSizeGB = disk.DiskSizeGB;
                    if (disk.Vhd != null)
                    {
                        vhdUri = disk.Vhd.Uri;
                    }
                    // Example: count comes in as 1 after the image row, and there are three data
                    // disks. Index 0 is not 1, so the first disk fills row 0. Index 1 equals count
                    // 1, so a row is added and count becomes 2. Index 2 equals 2, so another row
                    // is added and count ends at 3.
                    if (index == count)
                    {
                        myDT.Rows.Add(p.subscriptionName, p.subscriptionId, p.ResourceGroupName, p.VMName, p.VMStatus);
                        count = count + 1;
                        myDT.Rows[index]["Disk Name"] = diskName;
                        myDT.Rows[index]["Creation Option"] = createOption;
                        // "VHD Uri" resolves to the "Vhd URI" column through the same
                        // case-insensitive lookup. A null diskSizeGB prints as an empty string.
                        myDT.Rows[index]["VHD Uri"] = vhdUri;
                        myDT.Rows[index]["Disk Size (GB)"] = diskSizeGB.ToString();
                        myDT.Rows[index]["Caching"] = caching.ToString();
                        index++;
                    }
                    else
                    {
                        // Disks with an index below count write into rows that an earlier helper
                        // already added, without adding a row.
                        myDT.Rows[index]["Disk Name"] = diskName;
                        myDT.Rows[index]["Creation Option"] = createOption;
                        myDT.Rows[index]["VHD Uri"] = vhdUri;
                        myDT.Rows[index]["Disk Size (GB)"] = diskSizeGB.ToString();
                        myDT.Rows[index]["Caching"] = caching.ToString();

                        index++;
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception partway through leaves the rows and count changes of earlier disks
                // in place, because count is passed by ref.
                LogService.WriteToLog(MODULE_NAME, "GetDataDiskInformation", ex.Message);
            }
        }
    }
}
