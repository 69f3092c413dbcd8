/*
 * Builds Azure access-control reports and the tenant resource tree used to choose what to report
 * on. CollectReport dispatches on strControlListCollectionReportName: "Subscriptions" nests
 * subscriptions, resource groups and resources under one tenant root node, "AccessControlList"
 * reports on the selected node, and "AccessControlListSchedule" reports on each saved ACL entry.
 * Both report paths load roleDefinitions first; GetRoleAssignment then turns REST role assignments
 * into dtTable rows, and InsertAclRow writes those rows to the SQLite or SQL Server backend. The
 * isScheduledCollection and isColumnsAdded flags let one dtTable gather rows across several
 * resources. Errors are logged and swallowed at every level.
 */
using Microsoft.Azure.Management.Authorization;
using Microsoft.Azure.Management.Resources;
using Microsoft.Rest;
using Microsoft.Rest.Azure.OData;
using Microsoft.WindowsAzure.Subscriptions;
using Microsoft.WindowsAzure.Subscriptions.Models;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Pelvera.Enterprise.Services.Logging;
using System.Collections.ObjectModel;
using System.Data.SqlClient;
using Azure_Management_Suite_Common;

namespace Azure_Management_Suite_Collection
{
    /// <summary>
    /// Callers set the public configuration fields and then await CollectReport. Those fields are
    /// client ID, redirect URI, tenant name, database and table names, insert column list, report
    /// name and, where needed, the selected node or task settings. Results are read back from the
    /// public collections and tables. An instance keeps state between runs: the tenant root node,
    /// the shared subscription property list and the two flags are never reset here, so later runs
    /// on one instance build on earlier ones.
    /// </summary>
    public class AccessControlListCollection : CommonClass
    {
        #region Variables
        /// <summary>
        /// Tag passed as the first argument of every LogService.WriteToLog call in this class,
        /// paired with a method-like label, so log lines can be traced back here.
        /// </summary>
        private const string MODULE_NAME = "AccessControlListCollection";
        /// <summary>
        /// These three values go unchanged to GetAccessToken before each report and to
        /// GetobjectNameFromId for every principal lookup, so they must be set before CollectReport
        /// is awaited.
        /// </summary>
        public string clientId = null;
        public Uri redirectClientUri = null;
        public string strTenantName = null;
        /// <summary>
        /// Database name handed to the connection openers and to ZapQuery; the backend type itself
        /// comes from Common.BackEndDatabase, not from this field.
        /// </summary>
        public string DatabaseName = null;
        /// <summary>
        /// Inserted verbatim as the column list of the INSERT statement. Its count and order must
        /// match the dtTable columns, because InsertAclRow binds one parameter per row item in
        /// column order. Rows from GetRoleAssignment have nine items, Resource Name through Scope.
        /// </summary>
        public string Fields = null;
        /// <summary>
        /// Target table, passed to ZapQuery before each ACL report and concatenated into the text
        /// of every INSERT.
        /// </summary>
        public string TableName = null;
        /// <summary>
        /// Selects the CollectReport branch: "AccessControlList", "AccessControlListSchedule" or
        /// "Subscriptions". The match is exact and case-sensitive, and any other value, including
        /// null, does nothing.
        /// </summary>
        public string strControlListCollectionReportName = null;

        /// <summary>
        /// Filled by GetRoleDefinitions and read by GetRoleAssignment, GetRole and SaveRole, which
        /// match an assignment's role definition identifier against RoleDefinition.Name. It must
        /// hold the right subscription's definitions before assignments are processed, so both
        /// report paths call GetRoleDefinitions first.
        /// </summary>
        private List<Microsoft.Azure.Management.Authorization.Models.RoleDefinition> roleDefinitions = null;
        /// <summary>
        /// Rows collected for the database insert. In the single-node report GetRoleAssignment
        /// replaces this table on each call; in the schedule report it is kept and grows across
        /// resources. GetRole and SaveRole also replace it, each with its own column layout.
        /// </summary>
        public DataTable dtTable = new DataTable();
        /// <summary>
        /// Written only by SaveRole, and only when that call produced more than one row; otherwise
        /// the previous table stays.
        /// </summary>
        public DataTable dtTableCollection = new DataTable();
        #endregion

        #region Properties

        /// <summary>
        /// Tenant root node, created once per instance. Each Subscriptions run adds its
        /// subscription nodes to this same root's lstCategory, so a second run on one instance adds
        /// them again beside the first set.
        /// </summary>
        private SubscriptionsCollection objSubscriptionsCollection = new SubscriptionsCollection();
        /// <summary>
        /// Replaced at the start of each Subscriptions run by a new collection that holds only the
        /// root node. It is null until the first run and stays empty if listing subscriptions
        /// fails.
        /// </summary>
        private ObservableCollection<SubscriptionsCollection> subscriptionCollection = null;
        /// <summary>
        /// Read-only view for binding: callers can read the tree but cannot swap the collection.
        /// </summary>
        public ObservableCollection<SubscriptionsCollection> observableSubscriptionCollection
        {
            get { return subscriptionCollection; }
        }
        /// <summary>
        /// The node picked for the single-node report. Its ContentCategory.Key must be a full ARM
        /// ID such as "/subscriptions/{id}/resourceGroups/{name}", and its ContentName becomes the
        /// Resource Name of every row.
        /// </summary>
        public SubscriptionsCollection objTreeViewItemCollection = null;
        /// <summary>
        /// One list shared by the whole tree. Each subscription appends its name and then its ID,
        /// and every node created afterwards stores a reference to this same list in
        /// ContentCategory.Value. With subscriptions A (ID 1) and B (ID 2), every node ends up
        /// seeing [A, 1, B, 2], not just its own pair.
        /// </summary>
        public List<string> lstSupscriptionProps = new List<string>();
        /// <summary>
        /// Replaced with a new collection at the start of each GetRoleAssignment, GetRole and
        /// SaveRole call. After a schedule run it therefore holds only the last resource's entries,
        /// while dtTable holds all of them.
        /// </summary>
        private ObservableCollection<ListEntriesReports> lstEntries = new ObservableCollection<ListEntriesReports>();
        public ObservableCollection<ListEntriesReports> lstEntriesReports
        {
            get { return lstEntries; }
            set { lstEntries = value; }
        }
        /// <summary>
        /// Its ACLDetails array lists the resources the schedule report walks; each entry supplies
        /// the resource ID, name and subscription ID used to build that entry's requests.
        /// </summary>
        public AzureTaskSettings TaskSettingsCollection = new AzureTaskSettings();
        /// <summary>
        /// Read only in schedule-edit mode. Tree nodes whose ID equals an ACLDetails ResourceID are
        /// checked and copied into objAccessControlListPropertiesCollection.
        /// </summary>
        public AzureTaskSettings objAzureTaskSettingsCollection = new AzureTaskSettings();
        /// <summary>
        /// Only ever appended to here. It gathers the saved ACL entries matched while the tree is
        /// built, one item per matching setting per node.
        /// </summary>
        public ObservableCollection<AccessControlListProperties> objAccessControlListPropertiesCollection = new ObservableCollection<AccessControlListProperties>();
        /// <summary>
        /// When true, tree building compares every node against
        /// objAzureTaskSettingsCollection.ACLDetails; when false, no node is pre-checked and
        /// objAccessControlListPropertiesCollection is left alone.
        /// </summary>
        public bool IsEditScheduleCollection = false;
        /// <summary>
        /// Set by the schedule report and never reset in this class. Once true, GetRoleAssignment
        /// keeps appending to the existing dtTable instead of creating a new one, even on later
        /// single-node runs with the same instance.
        /// </summary>
        bool isScheduledCollection = false;
        /// <summary>
        /// Set after the first schedule entry so later GetRoleAssignment calls skip adding the nine
        /// columns again; DataTable throws a DuplicateNameException when a column name is added
        /// twice.
        /// </summary>
        bool isColumnsAdded = false;
        #endregion

        #region Public Methods

        /// <summary>
        /// Acl Report
        /// </summary>
        public async Task CollectReport()
        {
            // Each branch method logs its own errors inside its own try block, so this catch is a
            // last guard around the dispatch.
            try
            {
                // A null or unknown report name falls to default, and the call completes without
                // fetching or writing anything.
                switch (strControlListCollectionReportName)
                {
                    // Single-node report, driven by objTreeViewItemCollection.
                    case "AccessControlList":
                        await AccessControlListInsertData();
                        break;
                    // Schedule report, driven by TaskSettingsCollection.ACLDetails.
                    case "AccessControlListSchedule":
                        await AccessControlListData();
                        break;
                    // Builds the selection tree only and writes no database rows.
                    case "Subscriptions":
                        await SubScriptionListCollection();
                        break;
                    default:
                        break;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "CollectReport", ex.Message);
            }
        }

        /// <summary>
        /// Lists the tenant's subscriptions with the subscription client and loads each one's
        /// resource groups and resources in sequence, awaiting every step. The whole tree is
        /// therefore complete only when this call returns, after one chain of requests per
        /// subscription and per group.
        /// </summary>
        private async Task SubScriptionListCollection()
        {
            List<string> lstCatproperties = new List<string>();
            string azureAccessToken = "";
            SubscriptionClient client = null;
            SubscriptionListOperationResponse subListResponse = new SubscriptionListOperationResponse();
            // Assigned before the try, so observableSubscriptionCollection is a fresh, empty
            // collection even when the token or the listing fails.
            subscriptionCollection = new ObservableCollection<SubscriptionsCollection>();
            try
            {
                azureAccessToken = await GetAccessToken(clientId, redirectClientUri, strTenantName, false);
                // The one-argument credential carries no subscription ID, which the tenant-wide
                // subscription listing does not need; GetResourceGroupList builds its own
                // per-subscription credential.
                var credential = new Microsoft.Azure.TokenCloudCredentials(azureAccessToken);
                client = new SubscriptionClient(credential);
                // A default CancellationToken can never be cancelled, so the request runs until it
                // completes or fails.
                subListResponse = await client.Subscriptions.ListAsync(new CancellationToken());
                // The root is keyed by tenant name with a null value list, unlike child nodes,
                // which reference lstSupscriptionProps.
                objSubscriptionsCollection.ContentName = strTenantName;
                objSubscriptionsCollection.ContentCategory = new KeyValuePair<string, List<string>>(strTenantName, null);
                objSubscriptionsCollection.ImgResources = "/Images/tenant.png";
                foreach (var objSubscription in subListResponse)
                {
                    SubscriptionsCollection objSubCollection2 = new SubscriptionsCollection();
                    // Appends to the shared list rather than a per-subscription one, so this
                    // subscription's pair lands after those of earlier subscriptions.
                    lstSupscriptionProps.Add(objSubscription.SubscriptionName);
                    lstSupscriptionProps.Add(objSubscription.SubscriptionId);
                    objSubCollection2.ContentName = objSubscription.SubscriptionName;
                    // The key "/subscriptions/{id}" is the ARM scope form: it is compared with
                    // saved ACL ResourceIDs below and can later become the path of a
                    // role-assignment URI.
                    objSubCollection2.ContentCategory = new KeyValuePair<string, List<string>>("/subscriptions/" + objSubscription.SubscriptionId, lstSupscriptionProps);
                    objSubCollection2.ImgResources = "/Images/Key.png";
                    // A failure while matching saved settings, for example a null ACLDetails, is
                    // logged here so that the subscription node is still built and added.
                    try
                    {
                        if (IsEditScheduleCollection)
                        {
                            // Exact, case-sensitive string match, so a saved ID that differs only
                            // in letter case leaves the node unchecked. Each matching setting adds
                            // one entry, so two identical settings add two.
                            var filterSub = objAzureTaskSettingsCollection.ACLDetails.Where(x => x.ResourceID == "/subscriptions/" + objSubscription.SubscriptionId);
                            foreach (var objAccessControl in filterSub)
                            {
                                objSubCollection2.IsCheckedResource = true;
                                objAccessControlListPropertiesCollection.Add(new AccessControlListProperties
                                {
                                    ResourceName = objAccessControl.ResourceName,
                                    ResourceID = objAccessControl.ResourceID,
                                    SubscriptionName = objAccessControl.SubscriptionName,
                                    SubscriptionID = objSubscription.SubscriptionId,
                                });
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        LogService.WriteToLog(MODULE_NAME, "IsEditScheduleCollection - Subscription", ex.Message);
                    }
                    // Awaited before the node is attached, so a subscription appears in
                    // lstCategory already holding its groups. GetResourceGroupList logs its own
                    // errors and leaves the node without children if listing groups fails.
                    await GetResourceGroupList(azureAccessToken, objSubscription, objSubCollection2);
                    objSubscriptionsCollection.lstCategory.Add(objSubCollection2);
                }
                // Added only after every subscription is processed. If the token or subscription
                // listing throws, the root is never added and the collection stays empty.
                subscriptionCollection.Add(objSubscriptionsCollection);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetSubscriptionReportDetails", ex.Message);
            }
            finally
            {
                // Disposed whether listing succeeded or not; the client stays null, and nothing is
                // disposed, if GetAccessToken threw first.
                if (client != null)
                {
                    client.Dispose();
                    subListResponse = null;
                }
            }
        }

        /// <summary>
        /// Lists every resource group of one subscription, following paging. For each group it
        /// loads that group's resources and then attaches the group node to objSubCollection,
        /// pre-checking it in edit mode when a saved setting matches.
        /// </summary>
        public async Task GetResourceGroupList(string accessToken, Microsoft.WindowsAzure.Subscriptions.Models.SubscriptionListOperationResponse.Subscription objSubscription, SubscriptionsCollection objSubCollection)
        {
            Microsoft.Azure.Management.Resources.ResourceManagementClient objResourceManageClient = null;
            CancellationToken cancellationToken = new CancellationToken();
            Microsoft.Azure.TokenCloudCredentials tokenCloudCredential = null;
            Microsoft.Azure.Management.Resources.Models.ResourceGroupListResult listResults = null;
            try
            {
                objResourceManageClient = new Microsoft.Azure.Management.Resources.ResourceManagementClient();
                // This credential form binds the subscription ID, which the resource management
                // client uses to scope its requests to that subscription.
                tokenCloudCredential = new Microsoft.Azure.TokenCloudCredentials(objSubscription.SubscriptionId, accessToken);
                objResourceManageClient = new Microsoft.Azure.Management.Resources.ResourceManagementClient(tokenCloudCredential);
                // Passing null parameters lists every group, with no filter or top limit.
                listResults = await objResourceManageClient.ResourceGroups.ListAsync(null, cancellationToken);
                var lstResourceGroups = listResults.ResourceGroups.ToList();
                // While a response carries a NextLink, the next page is fetched and appended;
                // three pages mean the first ListAsync plus two ListNextAsync calls. An empty or
                // null link ends the loop.
                while (!string.IsNullOrEmpty(listResults.NextLink))
                {
                    listResults = await objResourceManageClient.ResourceGroups.ListNextAsync(listResults.NextLink, cancellationToken);
                    lstResourceGroups.AddRange(listResults.ResourceGroups);
                }
                foreach (var objResourceGroupExtended in lstResourceGroups)
                {

                    SubscriptionsCollection objResourceGroupCollection = new SubscriptionsCollection();
                    objResourceGroupCollection.ContentName = objResourceGroupExtended.Name;
                    // Group nodes are keyed by the full group ID returned by the service, the same
                    // form stored in saved ACL settings and used as a role-assignment scope.
                    objResourceGroupCollection.ContentCategory = new KeyValuePair<string, List<string>>(objResourceGroupExtended.Id, lstSupscriptionProps);
                    objResourceGroupCollection.ImgResources = "/Images/Resource Group.png";
                    // Matching errors are logged per group so that the group and its resources are
                    // still added.
                    try
                    {
                        if (IsEditScheduleCollection)
                        {
                            var ACLSettingMatch = objAzureTaskSettingsCollection.ACLDetails.Where(x => x.ResourceID == objResourceGroupExtended.Id);
                            foreach (var objAccessControl in ACLSettingMatch)
                            {
                                objResourceGroupCollection.IsCheckedResource = true;
                                objAccessControlListPropertiesCollection.Add(new AccessControlListProperties
                                {
                                    ResourceName = objAccessControl.ResourceName,
                                    ResourceID = objAccessControl.ResourceID,
                                    SubscriptionName = objAccessControl.SubscriptionName,
                                    SubscriptionID = objAccessControl.SubscriptionID,
                                });
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        LogService.WriteToLog(MODULE_NAME, "IsEditScheduleCollection - ResourceGroup", ex.Message);
                    }
                    // Reuses this subscription's client. Resources are attached to the group node
                    // before the group joins its subscription.
                    await GetResourcesDetails(objResourceManageClient, objResourceGroupExtended, objResourceGroupCollection, accessToken);
                    objSubCollection.lstCategory.Add(objResourceGroupCollection);
                }
            }
            catch (Exception ex)
            {
                // A failure here leaves the subscription node with whatever groups were already
                // attached, and the caller still adds that node.
                LogService.WriteToLog(MODULE_NAME, "GetResourceGroupList", ex.Message);
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Lists one group's resources page by page and adds a leaf node per resource. An empty url
        /// marks the first pass, which calls ListAsync filtered by group name; later passes follow
        /// NextLink.
        /// </summary>
        private async Task GetResourcesList(Microsoft.Azure.Management.Resources.ResourceManagementClient objResourceManageClient, Microsoft.Azure.Management.Resources.Models.ResourceGroupExtended objResourceGroupExtended, SubscriptionsCollection objResourceCollection, string accessToken)
        {
            Microsoft.Azure.Management.Resources.Models.ResourceListResult result = null;
            Microsoft.Azure.Management.Resources.Models.ResourceListParameters parameters = null;
            string url = "";
            try
            {
                parameters = new Microsoft.Azure.Management.Resources.Models.ResourceListParameters();
                parameters.ResourceGroupName = objResourceGroupExtended.Name;
                // A do-while, so at least one request is made; it repeats until NextLink equals
                // the empty string.
                do
                {
                    if (url != "")
                    {
                        result = await objResourceManageClient.Resources.ListNextAsync(url);
                    }
                    else
                    {
                        result = await objResourceManageClient.Resources.ListAsync(parameters);
                    }
                    foreach (var objResources in result.Resources)
                    {
                        objResourceCollection.lstCategory.Add(new SubscriptionsCollection
                        {
                            ContentName = objResources.Name,
                            ContentCategory = new KeyValuePair<string, List<string>>(objResources.Id, lstSupscriptionProps),
                            ImgResources = "/Images/Resource.png"
                        });
                        // The matching here has no try block of its own, so a failure ends the
                        // listing for the whole group and is logged by the outer catch.
                        if (IsEditScheduleCollection)
                        {
                            var ACLSettingMatch = objAzureTaskSettingsCollection.ACLDetails.Where(x => x.ResourceID == objResources.Id);
                            foreach (var objAccessControl in ACLSettingMatch)
                            {
                                objResourceCollection.IsCheckedResource = true;
                                objAccessControlListPropertiesCollection.Add(new AccessControlListProperties
                                {
                                    ResourceName = objAccessControl.ResourceName,
                                    ResourceID = objAccessControl.ResourceID,
                                    SubscriptionName = objAccessControl.SubscriptionName,
                                    SubscriptionID = objAccessControl.SubscriptionID,
                                });
                            }
                        }
                    }
                    // Read after the page is processed; the next pass hands it to ListNextAsync.
                    url = result.NextLink;
                } while (url != "");
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetResourcesDetails", ex.Message);
            }
        }

        /// <summary>
        /// Used by GetResourceGroupList for each group. It pages through the group's resources,
        /// adds one leaf node per resource to objResourceCollection, and in edit mode pre-checks
        /// leaves that match saved ACL settings.
        /// </summary>
        private async Task GetResourcesDetails(Microsoft.Azure.Management.Resources.ResourceManagementClient objResourceManageClient, Microsoft.Azure.Management.Resources.Models.ResourceGroupExtended objResourceGroupExtended, SubscriptionsCollection objResourceCollection, string accessToken)
        {
            Microsoft.Azure.Management.Resources.Models.ResourceListResult result = null;
            Microsoft.Azure.Management.Resources.Models.ResourceListParameters parameters = null;
            string url = "";
            try
            {
                do
                {
                    // Parameters are rebuilt on each pass, but only the first pass, with url still
                    // empty, sends them; later passes use only the NextLink.
                    parameters = new Microsoft.Azure.Management.Resources.Models.ResourceListParameters();
                    parameters.ResourceGroupName = objResourceGroupExtended.Name;
                 // url is empty only on the first pass, so ListAsync runs once and ListNextAsync
                 // serves all later pages.
                 if (url != "")
                    {
                   
                         result = await objResourceManageClient.Resources.ListNextAsync(url);
                   
                    }
                    else
                    {

                        result = await objResourceManageClient.Resources.ListAsync(parameters);
                    }
                  
                    // Captured before the resources are iterated, so the loop condition already
                    // knows whether another page exists; the loop stops only when NextLink equals
                    // the empty string.
                    url = result.NextLink;
                    foreach (var objResources in result.Resources)
                    {
                        SubscriptionsCollection objResourceSubCollection = new SubscriptionsCollection();
                        objResourceSubCollection.ContentName = objResources.Name;
                        // Leaf nodes are keyed by the resource's full ARM ID. That ID contains
                        // "providers", so GetRoleAssignment treats it as a Resource.
                        objResourceSubCollection.ContentCategory = new KeyValuePair<string, List<string>>(objResources.Id, lstSupscriptionProps);
                        objResourceSubCollection.ImgResources = "/Images/Resource.png";
                        // A matching failure for one resource is logged and the leaf is still
                        // added, so the listing continues.
                        try
                        {
                            if (IsEditScheduleCollection)
                            {
                                var ACLSettingMatch = objAzureTaskSettingsCollection.ACLDetails.Where(x => x.ResourceID == objResources.Id);

                                foreach (var objAccessControl in ACLSettingMatch)

                                {
                                    // The check is set on this resource's own leaf node.
                                    objResourceSubCollection.IsCheckedResource = true;
                                    objAccessControlListPropertiesCollection.Add(new AccessControlListProperties
                                    {
                                        ResourceName = objAccessControl.ResourceName,
                                        ResourceID = objAccessControl.ResourceID,
                                        SubscriptionName = objAccessControl.SubscriptionName,
                                        SubscriptionID = objAccessControl.SubscriptionID,
                                    });
                                }

                            }
                        }
                        catch (Exception ex)
                        {
                            LogService.WriteToLog(MODULE_NAME, "IsEditScheduleCollection - Resource", ex.Message);
                        }
                        // Leaves are attached in the order the service returns them, page after
                        // page.
                        objResourceCollection.lstCategory.Add(objResourceSubCollection);

                    }
                } while (url != "");
            }
            catch (Exception ex)
            {
                // A failed listing call ends this group's resource list; leaves already added
                // stay.
                LogService.WriteToLog(MODULE_NAME, "GetResourcesDetails", ex.Message);
            }
        }

        /// <summary>
        /// Single-node report. It opens the backend connection, passes TableName to ZapQuery and
        /// gets a token. It then loads role definitions for the node's subscription, collects role
        /// assignments for the node's scope into dtTable, and inserts each row. ZapQuery runs
        /// before any data is fetched, so its effect on the table holds even if the fetch later
        /// fails.
        /// </summary>
        private async Task AccessControlListInsertData()
        {
            SQLiteConnection cn_SQLite = null;
            SqlConnection cn_SQLExpress = null;
            StringBuilder sb_SQLiteQuery = null;
            string URI = "";
            try
            {
                // Only one of the two connections is opened, chosen by Common.BackEndDatabase;
                // InsertAclRow uses the same setting to pick which one to write through. With any
                // other option both stay null.
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    Common.OpenSQLiteConnection(DatabaseName, "GetResourceACL", out cn_SQLite);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    Common.OpenSQLConnection(DatabaseName, out cn_SQLExpress, "GetResourceACL");
                }
                // Runs before the token is fetched and before any assignment is read.
                ZapQuery(TableName, DatabaseName, "GetResourceACL");

                string azureAccessToken = await GetAccessToken(clientId, redirectClientUri, strTenantName, false);
                // objTreeViewItemCollection must be set before the call; if it is null, the next
                // line throws, the catch logs it and nothing is inserted.
                SubscriptionsCollection objSubCollection = objTreeViewItemCollection;
                KeyValuePair<string, List<string>> c = objSubCollection.ContentCategory;
                // The key is the ARM scope, e.g. "/subscriptions/abc/resourceGroups/rg1"; it is
                // used both to find the subscription and to build the request URI.
                string resourceGroupID = c.Key;
                c = objSubCollection.ContentCategory;
                List<string> lstSupscription = c.Value;
                // The node's display name becomes the Resource Name column of every row.
                string selectedResourceName = objSubCollection.ContentName; 

                // The value list is the shared lstSupscriptionProps, which grows in name, id
                // pairs, so the subscription ID is taken from the selected item's path,
                // "/subscriptions/{id}/...". If the path is shorter than that, this throws and the
                // catch below logs it.
                await GetRoleDefinitions(resourceGroupID.Split('/')[2], azureAccessToken, resourceGroupID);
                URI = string.Format("https://management.azure.com{0}/providers/Microsoft.Authorization/roleassignments?api-version=2015-07-01", resourceGroupID);
                // Fills dtTable and lstEntriesReports. dtTable is recreated by this call unless an
                // earlier schedule run on this instance set isScheduledCollection.
                await GetRoleAssignment(URI, azureAccessToken, resourceGroupID, selectedResourceName);

                //==================Perform Database Insert Operation==========================

                foreach (System.Data.DataRow dr in dtTable.Rows)
                {
                    // Each row is inserted with its own command; a failed row is logged inside
                    // InsertAclRow and the loop moves on to the next.
                    InsertAclRow(dr, cn_SQLite, cn_SQLExpress);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetResourceACL", ex.Message);
            }
        }

        /// <summary>
        /// Loads every role definition at subscription scope into roleDefinitions, following
        /// NextPageLink until it is empty. The list is replaced at the start, so an earlier
        /// subscription's definitions never remain. On failure it holds whatever pages arrived
        /// before the error.
        /// </summary>
        private async Task GetRoleDefinitions(string subscriptionId, string accessToken, string resourceId = "")
        {
            AuthorizationManagementClient authorizationClient = null;
            Microsoft.Rest.TokenCredentials credentials = null;
            Microsoft.Rest.Azure.AzureOperationResponse<Microsoft.Rest.Azure.IPage<Microsoft.Azure.Management.Authorization.Models.RoleDefinition>> response = null;
            try
            {
                roleDefinitions = new List<Microsoft.Azure.Management.Authorization.Models.RoleDefinition>();
                credentials = new Microsoft.Rest.TokenCredentials(accessToken);
                // An empty handler array adds no custom handlers to the HTTP pipeline.
                authorizationClient = new AuthorizationManagementClient(credentials, new DelegatingHandler[0]);
                // Set on the client as well as being part of the scope string passed to the list
                // call.
                authorizationClient.SubscriptionId = subscriptionId;
                // The scope argument is "/subscriptions/{id}", and the null filter returns the
                // definitions without filtering.
                response = await authorizationClient.RoleDefinitions.ListWithHttpMessagesAsync("/subscriptions/" + subscriptionId, (ODataQuery<Microsoft.Azure.Management.Authorization.Models.RoleDefinitionFilter>)null, null, default(CancellationToken));
                roleDefinitions.AddRange(response.Body);
                // A non-empty NextPageLink means more definitions follow; two pages mean one list
                // call and one ListNext call.
                while (!string.IsNullOrEmpty(response.Body.NextPageLink))
                {
                    response = await authorizationClient.RoleDefinitions.ListNextWithHttpMessagesAsync(response.Body.NextPageLink, null, default(CancellationToken));
                    roleDefinitions.AddRange(response.Body);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetRoleDefinitions", ex.Message);
            }
        }

        /// <summary>
        /// Schedule report. For each saved ACL entry in TaskSettingsCollection.ACLDetails, it
        /// reloads role definitions for the entry's subscription and collects that entry's role
        /// assignments into one shared dtTable. All rows are inserted at the end, so an exception
        /// thrown in this method before the insert loop writes nothing.
        /// </summary>
        private async Task AccessControlListData()
        {
            SQLiteConnection cn_SQLite = null;
            SqlConnection cn_SQLExpress = null;
            StringBuilder sb_SQLiteQuery = null;

            try
            {
                // Set first so that every GetRoleAssignment call in this run appends to the same
                // dtTable instead of replacing it.
                isScheduledCollection = true;
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    Common.OpenSQLiteConnection(DatabaseName, "GetResourceACL", out cn_SQLite);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    Common.OpenSQLConnection(DatabaseName, out cn_SQLExpress, "GetResourceACL");
                }
                // Runs before any entry is processed, so even a run whose entries all fail has
                // already passed the table through ZapQuery.
                ZapQuery(TableName, DatabaseName, "GetResourceACL");

                string azureAccessToken = await GetAccessToken(clientId, redirectClientUri, strTenantName, false);

                // A null array makes the Length check throw; the catch logs it and no rows are
                // inserted.
                AccessControlListProperties[] objStrACL = TaskSettingsCollection.ACLDetails;
                for (int objACLCount = 0; objACLCount < objStrACL.Length; ++objACLCount)
                {
                    AccessControlListProperties objStr = objStrACL[objACLCount];
                    string strResourceName = objStr.ResourceName;
                    string strResourceID = objStr.ResourceID;
                    string strSubscriptionName = objStr.SubscriptionName;
                    string strSubscriptionID = objStr.SubscriptionID;
                    // Definitions are reloaded for every entry, even when consecutive entries
                    // share a subscription, because roleDefinitions holds only one subscription's
                    // set at a time.
                    await GetRoleDefinitions(strSubscriptionID, azureAccessToken, strResourceID);
                    // Same URI form as the single-node report, with the saved ResourceID as the
                    // scope.
                    string strRoleAssignmentURI = string.Format("https://management.azure.com{0}/providers/Microsoft.Authorization/roleassignments?api-version=2015-07-01", strResourceID);
                    await GetRoleAssignment(strRoleAssignmentURI, azureAccessToken, strResourceID, strResourceName);
                    // After the first entry the nine columns exist, so later entries skip adding
                    // them. With entries A and B, A's call adds the columns and its rows; B's call
                    // only adds rows.
                    isColumnsAdded = true;
                }

                //==================Perform Database Insert Operation==========================

                foreach (System.Data.DataRow dr in dtTable.Rows)
                {
                    // Uses the connection opened above and writes the rows of all entries in
                    // collection order.
                    InsertAclRow(dr, cn_SQLite, cn_SQLExpress);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetResourceACL", ex.Message);
            }
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="strRoleAssignmentURI"></param>
        /// <param name="accessToken"></param>
        /// <param name="strResourceID"></param>
        /// <param name="strResourceName"></param>
        /// <returns></returns>
        private async Task GetRoleAssignment(string strRoleAssignmentURI, string accessToken, string strResourceID, string strResourceName)
        {
            JObject objRoleAssignments = null;
            lstEntriesReports = new ObservableCollection<ListEntriesReports>();
            try
            {
                // The scope kind is read from substrings, checked in this order.
                // "/subscriptions/abc/resourceGroups/rg/providers/Microsoft.Web/sites/app" is a
                // Resource, "/subscriptions/abc/resourceGroups/rg" a Resource Group, and
                // "/subscriptions/abc" a Subscription. The checks are case-sensitive; an ID
                // matching none leaves the type empty, and then no rows are kept.
                string strResourceType = string.Empty;
                if (strResourceID.Contains("providers"))
                {
                    strResourceType = "Resource";
                }
                else if (strResourceID.Contains("resourceGroups") && !strResourceID.Contains("providers"))
                {
                    strResourceType = "Resource Group";
                }
                else if (strResourceID.Contains("subscriptions") && !strResourceID.Contains("resourceGroups") && !strResourceID.Contains("providers"))
                {
                    strResourceType = "Subscription";
                }
                // Outside a schedule run each call starts a fresh table, discarding earlier rows.
                if (!isScheduledCollection)
                {
                    dtTable = new System.Data.DataTable();
                    dtTable.Columns.Clear();
                }
                // This column order fixes the positional indexes 0 to 8 used below and the order
                // of the values InsertAclRow binds.
                if (!isColumnsAdded)
                {

                    dtTable.Columns.Add("Resource Name", typeof(string));
                    dtTable.Columns.Add("Resource ID", typeof(string));
                    dtTable.Columns.Add("Account Name", typeof(string));
                    dtTable.Columns.Add("Account Type", typeof(string));
                    dtTable.Columns.Add("Role Assignment Name", typeof(string));
                    dtTable.Columns.Add("Actions", typeof(string));
                    dtTable.Columns.Add("Created by", typeof(string));
                    // Typed as DateTime although a string is stored into it below; DataRow
                    // converts the text on assignment. Text that cannot be converted throws, which
                    // ends this call through the outer catch.
                    dtTable.Columns.Add("Created on", typeof(DateTime));
                    dtTable.Columns.Add("Scope", typeof(string));
                }
                // The result is null when the request or the parsing fails; indexing it then
                // throws and the catch below logs it, leaving no rows for this scope.
                objRoleAssignments = AzureRestApiCall(strRoleAssignmentURI, accessToken);
                // The assignments arrive in the "value" array of the response object.
                var filterRoleAssignment = (JArray)objRoleAssignments["value"];
                foreach (var objRoleAssignment in filterRoleAssignment)
                {
                    string Role;
                    string strCreatedOn;
                    var objProperties = objRoleAssignment["properties"];
                    // NewRow creates a detached row with this table's schema; it joins the table
                    // only through Rows.Add below, so assignments dropped by the scope filters
                    // leave no trace.
                    DataRow drRoleAssignment = dtTable.NewRow();
                    StringBuilder sbActionValue = new StringBuilder();
                    drRoleAssignment[0] = strResourceName;
                    drRoleAssignment[1] = strResourceID;
                    // Fills the Account Name and Account Type columns; when the lookup returns
                    // nothing, the raw principal ID is shown with an empty type.
                    var accountDetails = await GetobjectNameFromId(clientId, redirectClientUri, strTenantName, objProperties["principalId"].ToString());
                    if (accountDetails == null)
                    {
                        drRoleAssignment[2] = objProperties["principalId"].ToString();
                        drRoleAssignment[3] = "";
                    }
                    else
                    {
                        drRoleAssignment[2] = accountDetails.Item1;
                        drRoleAssignment[3] = accountDetails.Item2;
                    }
                    // The extracted identifier is compared with RoleDefinition.Name, so both must
                    // use the same form. When no definition matches, columns 4 and 5 stay DBNull,
                    // which ToString and InsertAclRow both turn into an empty string.
                    Role = GetDetailsFromID("roleDefinitions", objProperties["roleDefinitionId"].ToString());
                    var roleDef = roleDefinitions.FirstOrDefault(x => x.Name == Role);
                    if (roleDef != null)
                    {
                        drRoleAssignment[4] = roleDef.Properties.RoleName;
                    }
                    if (roleDef != null)
                    {
                        foreach (var p in roleDef.Properties.Permissions)
                        {
                            foreach (var action in p.Actions)
                            {
                                sbActionValue.Append(action).Append(Environment.NewLine);
                                drRoleAssignment[5] = sbActionValue.ToString();
                            }
                        }
                    }
                    // The creator is resolved the same way as the principal; when the lookup
                    // returns nothing, the raw createdBy value is kept.
                    var accountDisplayName = await GetobjectNameFromId(clientId, redirectClientUri, strTenantName, objProperties["createdBy"].ToString());
                    if (accountDisplayName == null)
                    {
                        drRoleAssignment[6] = objProperties["createdBy"].ToString();
                    }
                    else
                    {
                        drRoleAssignment[6] = accountDisplayName.Item1;

                    }
                    // Stored as text, and the DateTime column converts it on assignment.
                    strCreatedOn = Convert.ToString(objProperties["createdOn"]);
                    drRoleAssignment[7] = strCreatedOn;
                    var strScope = Convert.ToString(objProperties["scope"]);
                    // Exact, case-sensitive comparison. Only an assignment made on this very scope
                    // string counts as Assigned; every other scope string counts as Inherited.
                    if (strResourceID == strScope)
                    {
                        drRoleAssignment[8] = "Assigned";
                    }
                    else
                    {
                        drRoleAssignment[8] = "Inherited";
                    }
                    // Every assignment returned for a Resource scope is kept.
                    if (strResourceType == "Resource")
                    {
                        dtTable.Rows.Add(drRoleAssignment);
                        lstEntriesReports.Add(
                            new ListEntriesReports
                            {
                                ResourceName = drRoleAssignment[0].ToString(),
                                ResourceID = drRoleAssignment[1].ToString(),
                                AccountName = drRoleAssignment[2].ToString(),
                                AccountType = drRoleAssignment[3].ToString(),
                                Role = drRoleAssignment[4].ToString(),
                                Action = drRoleAssignment[5].ToString(),
                                CreatedBy = drRoleAssignment[6].ToString(),
                                CreatedOn = drRoleAssignment[7].ToString(),
                                Scope = drRoleAssignment[8].ToString(),
                            }
                       );
                    }
                    else if (strResourceType == "Resource Group")
                    {
                        // For a resource group, only subscription-level and group-level scopes are
                        // kept. "/subscriptions/abc" and "/subscriptions/abc/resourceGroups/rg"
                        // pass, while a scope on a child resource, or any other scope containing
                        // "providers", is dropped.
                        if (strScope.Contains("subscriptions") && !strScope.Contains("resourceGroups") && !strScope.Contains("providers"))
                        {
                            dtTable.Rows.Add(drRoleAssignment);
                            lstEntriesReports.Add(
                            new ListEntriesReports
                            {
                                ResourceName = drRoleAssignment[0].ToString(),
                                ResourceID = drRoleAssignment[1].ToString(),
                                AccountName = drRoleAssignment[2].ToString(),
                                AccountType = drRoleAssignment[3].ToString(),
                                Role = drRoleAssignment[4].ToString(),
                                Action = drRoleAssignment[5].ToString(),
                                CreatedBy = drRoleAssignment[6].ToString(),
                                CreatedOn = drRoleAssignment[7].ToString(),
                                Scope = drRoleAssignment[8].ToString(),
                            }
                       );
                        }
                        else if (strScope.Contains("resourceGroups") && !strScope.Contains("providers"))
                        {
                            dtTable.Rows.Add(drRoleAssignment);
                            lstEntriesReports.Add(
                            new ListEntriesReports
                            {
                                ResourceName = drRoleAssignment[0].ToString(),
                                ResourceID = drRoleAssignment[1].ToString(),
                                AccountName = drRoleAssignment[2].ToString(),
                                AccountType = drRoleAssignment[3].ToString(),
                                Role = drRoleAssignment[4].ToString(),
                                Action = drRoleAssignment[5].ToString(),
                                CreatedBy = drRoleAssignment[6].ToString(),
                                CreatedOn = drRoleAssignment[7].ToString(),
                                Scope = drRoleAssignment[8].ToString(),
                            }
                       );
                        }
                    }
                    else if (strResourceType == "Subscription")
                    {
                        // For a subscription, only subscription-level scopes are kept, which drops
                        // assignments on its groups and resources and any scope containing
                        // "providers".
                        if (strScope.Contains("subscriptions") && !strScope.Contains("resourceGroups") && !strScope.Contains("providers"))
                        {
                            dtTable.Rows.Add(drRoleAssignment);
                            lstEntriesReports.Add(
                            new ListEntriesReports
                            {
                                ResourceName = drRoleAssignment[0].ToString(),
                                ResourceID = drRoleAssignment[1].ToString(),
                                AccountName = drRoleAssignment[2].ToString(),
                                AccountType = drRoleAssignment[3].ToString(),
                                Role = drRoleAssignment[4].ToString(),
                                Action = drRoleAssignment[5].ToString(),
                                CreatedBy = drRoleAssignment[6].ToString(),
                                CreatedOn = drRoleAssignment[7].ToString(),
                                Scope = drRoleAssignment[8].ToString(),
                            }
                      );
                        }

                    }
                }
            }
            catch (Exception ex)
            {
                // Rows added before the failure stay in dtTable and lstEntriesReports.
                LogService.WriteToLog(MODULE_NAME, "GetRoleAssignment", ex.Message);

            }
            finally
            {
                objRoleAssignments = null;
            }
        }

        /// <summary>
        /// Fetches the role assignments for a scope into a fresh eight-column dtTable. Each action
        /// of a role gets its own row, and the other fields are written at the current row cursor;
        /// the ID column holds the assignment's "id". Results are delivered through dtTable; the
        /// returned string is finalScope, which keeps its empty initial value.
        /// </summary>
        async Task<string> GetRole(string URI, string access, string RID)
        {
            string finalScope = "";
            JObject objRoleAssignments = null;
            try
            {
                // Replaced here and not filled by this method.
                lstEntriesReports = new ObservableCollection<ListEntriesReports>();
                string strScope = "";
                // rowscount counts the rows added to dtTable, and rows is the index being written.
                // The action loop keeps the two in step by adding a row whenever the cursor
                // reaches the end.
                int rowscount = 0;
                int rows = 0;
                dtTable = new DataTable();
                dtTable.Columns.Clear();
                dtTable.Columns.Add("Account Name", typeof(string));
                dtTable.Columns.Add("Account Type", typeof(string));
                dtTable.Columns.Add("Role Assignment Name", typeof(string));
                dtTable.Columns.Add("Actions", typeof(string));
                dtTable.Columns.Add("Created by", typeof(string));
                dtTable.Columns.Add("Created on", typeof(DateTime));
                dtTable.Columns.Add("Scope", typeof(string));
                dtTable.Columns.Add("ID", typeof(string));
                objRoleAssignments = AzureRestApiCall(URI, access);
                var filterRoleAssignment = (JArray)objRoleAssignments["value"];

                foreach (var objRoleAssignment in filterRoleAssignment)
                {
                    string Role;
                    string strCreatedOn;
                    // One blank row is added per assignment before its fields are filled.
                    dtTable.Rows.Add();
                    rowscount++;
                    var objPrincipalid = objRoleAssignment["properties"];

                    var roleAssignment = await GetobjectNameFromId(clientId, redirectClientUri, strTenantName, objPrincipalid["principalId"].ToString());

                    if (roleAssignment == null)
                    {
                        dtTable.Rows[rows]["Account Name"] = objPrincipalid["principalId"].ToString();
                        dtTable.Rows[rows]["Account Type"] = "";
                    }
                    else
                    {
                        dtTable.Rows[rows]["Account Name"] = roleAssignment.Item1;
                        dtTable.Rows[rows]["Account Type"] = roleAssignment.Item2;
                    }
                    Role = GetDetailsFromID("roleDefinitions", objPrincipalid["roleDefinitionId"].ToString());
                    var roleDef = roleDefinitions.FirstOrDefault(x => x.Name == Role);
                    if (roleDef != null)
                    {
                        dtTable.Rows[rows]["Role Assignment Name"] = roleDef.Properties.RoleName;
                    }
                    if (roleDef != null)
                    {
                        foreach (var actions in roleDef.Properties.Permissions)
                        {
                            foreach (var action in actions.Actions)
                            {

                                // For a role with actions A and B, starting with rows 0 and
                                // rowscount 1: A is written into the existing row and rows becomes
                                // 1. B then finds rows equal to rowscount, so a new row is added
                                // and both counters become 2.
                                if (rows == rowscount)
                                {
                                    dtTable.Rows.Add();
                                    dtTable.Rows[rows]["Actions"] = action;
                                    rowscount++;
                                    rows++;
                                }
                                else
                                {
                                    dtTable.Rows[rows]["Actions"] = action;
                                    rows++;
                                }
                            }
                            // The break limits the output to the actions of the first permission
                            // block.
                            break;
                        }
                    }

                    var roleAssignmentName = await GetobjectNameFromId(clientId, redirectClientUri, strTenantName, objPrincipalid["createdBy"].ToString());
                    if (roleAssignmentName == null)
                    {
                        dtTable.Rows[rows]["Created by"] = objPrincipalid["createdBy"].ToString();
                    }
                    else
                    {
                        dtTable.Rows[rows]["Created by"] = roleAssignmentName.Item1;
                    }
                    // Creation time is stored as text into the DateTime column, which converts it.
                    strCreatedOn = Convert.ToString(objPrincipalid["createdOn"]);
                    dtTable.Rows[rows]["Created on"] = strCreatedOn;
                    strScope = Convert.ToString(objPrincipalid["scope"]);

                    // Same rule as in GetRoleAssignment: an exact scope match is Assigned,
                    // anything else is Inherited.
                    if (RID == strScope)
                    {
                        dtTable.Rows[rows]["Scope"] = "Assigned";
                    }
                    else
                    {
                        dtTable.Rows[rows]["Scope"] = "Inherited";
                    }
                    // Taken from the assignment's top-level "id", not from its properties.
                    dtTable.Rows[rows]["ID"] = objRoleAssignment["id"].ToString();
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetRole", ex.Message);
            }
            finally
            {
                objRoleAssignments = null;
            }
            return finalScope;
        }

        /// <summary>
        /// Fetches the role assignments for a scope and builds a block of rows in dtTable for each
        /// one. Each block has one row per action of the role's first permission block, with
        /// account, type, role name, creator, time and scope on its first row. Each block is copied
        /// into dtTableA, which becomes dtTableCollection only with more than one row in total.
        /// Returns finalScope, which keeps its empty initial value.
        /// </summary>
        async Task<string> SaveRole(string strRoleAssignmentURI, string accessToken, string strResourceID)
        {
            string finalScope = "";
            JObject objRoleAssignments = null;
            try
            {
                lstEntriesReports = new ObservableCollection<ListEntriesReports>();
                string strScope = "";
                // Reset to 0 for every assignment and never changed afterwards, so every field
                // write below targets row 0 of the block.
                int intDTCount = 0, intDtBCount = 0, intDOCount = 0, isDTACount = 0, isDTAcount = 0, intDtRACount = 0;
                DataTable dtTableA = new DataTable();

                dtTable = new DataTable();
                dtTable.Columns.Clear();
                dtTable.Columns.Add("Account Name", typeof(string));
                dtTable.Columns.Add("Account Type", typeof(string));
                dtTable.Columns.Add("Role Assignment Name", typeof(string));
                dtTable.Columns.Add("Actions", typeof(string));
                dtTable.Columns.Add("Created by", typeof(string));
                dtTable.Columns.Add("Created on", typeof(DateTime));
                dtTable.Columns.Add("Scope", typeof(string));

                // Clone copies the seven-column schema without rows, so dtTableA can take each
                // block's ItemArray values.
                dtTableA = dtTable.Clone();
                objRoleAssignments = AzureRestApiCall(strRoleAssignmentURI, accessToken);
                var filterRoleAssignment = (JArray)objRoleAssignments["value"];

                foreach (var objRoleAssignment in filterRoleAssignment)
                {
                    string Role;
                    var objProperties = objRoleAssignment["properties"];
                    // dtTable holds only the current assignment's block; earlier blocks survive
                    // only in dtTableA.
                    dtTable.Rows.Clear();
                    intDTCount = 0;
                    intDtBCount = 0;
                    intDOCount = 0;
                    isDTAcount = 0;
                    isDTACount = 0;
                    intDtRACount = 0;
                    Role = GetDetailsFromID("roleDefinitions", objProperties["roleDefinitionId"].ToString());
                    var roleDef = roleDefinitions.FirstOrDefault(x => x.Name == Role);
                    if (roleDef != null)
                    {
                        foreach (var p in roleDef.Properties.Permissions)
                        {
                            foreach (var action in p.Actions)
                            {
                                // Rows.Add with four values fills the first four columns and
                                // leaves the rest at their defaults. Actions A and B give two rows
                                // with empty text in columns 0 to 2 and A or B under Actions.
                                dtTable.Rows.Add("", "", "", action);
                            }
                            break;
                        }
                    }
                    var roleAssignment = await GetobjectNameFromId(clientId, redirectClientUri, strTenantName, objProperties["principalId"].ToString());
                    // When the role produced no action rows, the account name starts a new row;
                    // otherwise it goes into row 0 beside the first action. After this step the
                    // block always has a row, so the later Rows.Count == 0 branches add nothing
                    // and each later field goes into row 0.
                    if (dtTable.Rows.Count == 0)
                    {
                        if (roleAssignment == null)
                        {
                            dtTable.Rows.Add(objProperties["principalId"].ToString());
                        }
                        else
                        {
                            dtTable.Rows.Add(roleAssignment.Item1);
                        }
                    }
                    else
                    {
                        if (roleAssignment == null)
                        {
                            dtTable.Rows[intDTCount]["Account Name"] = objProperties["principalId"].ToString();
                        }
                        else
                        {
                            dtTable.Rows[intDTCount]["Account Name"] = roleAssignment.Item1;
                        }
                    }

                    if (dtTable.Rows.Count == 0)
                    {
                        if (roleAssignment == null)
                        {
                            dtTable.Rows.Add("", "");
                        }
                        else
                        {
                            dtTable.Rows.Add("", roleAssignment.Item2);
                        }
                    }
                    else
                    {
                        if (roleAssignment == null)
                        {
                            dtTable.Rows[intDtBCount]["Account Type"] = "";
                        }
                        else
                        {
                            dtTable.Rows[intDtBCount]["Account Type"] = roleAssignment.Item2;
                        }
                    }

                    if (dtTable.Rows.Count == 0)
                    {
                        if (roleDef != null)
                        {
                            dtTable.Rows.Add("", "", roleDef.Properties.RoleName);
                        }
                    }
                    else
                    {
                        if (roleDef != null)
                        {
                            dtTable.Rows[intDOCount]["Role Assignment Name"] = roleDef.Properties.RoleName;
                        }
                    }

                    var roleAssignmentName = await GetobjectNameFromId(clientId, redirectClientUri, strTenantName, objProperties["createdBy"].ToString());

                    if (dtTable.Rows.Count == 0)
                    {
                        if (roleAssignmentName == null)
                        {
                            dtTable.Rows.Add("", "", "", "", objProperties["createdBy"].ToString());
                        }
                        else
                        {
                            dtTable.Rows.Add("", "", "", "", roleAssignmentName.Item1);
                        }
                    }
                    else
                    {
                        if (roleAssignmentName == null)
                        {
                            dtTable.Rows[isDTACount]["Created by"] = objProperties["createdBy"].ToString();
                        }
                        else
                        {
                            dtTable.Rows[intDtBCount]["Created by"] = roleAssignmentName.Item1;
                        }
                    }
                    Role = Convert.ToString(objProperties["createdOn"]);

                    if (dtTable.Rows.Count == 0)
                    {
                        if (roleDef != null)
                        {
                            dtTable.Rows.Add("", "", "", "", "", Role);
                        }
                    }
                    else
                    {
                        // The creation time is written only when a role definition matched.
                        if (roleDef != null)
                        {
                            dtTable.Rows[isDTAcount]["Created on"] = Role;
                        }
                    }
                    // An exact match with the requested scope string is Assigned; anything else is
                    // Inherited.
                    strScope = Convert.ToString(objProperties["scope"]);
                    if (dtTable.Rows.Count == 0)
                    {
                        if (strResourceID == strScope)
                        {
                            dtTable.Rows.Add("", "", "", "", "", "", "Assigned");
                        }
                        else
                        {
                            dtTable.Rows.Add("", "", "", "", "", "", "Inherited");
                        }
                    }
                    else
                    {
                        if (strResourceID == strScope)
                        {
                            dtTable.Rows[intDtRACount]["Scope"] = "Assigned";
                        }
                        else
                        {
                            dtTable.Rows[intDtRACount]["Scope"] = "Inherited";
                        }
                    }

                    // ItemArray copies the values in column order, and the block's rows are
                    // appended after those of earlier assignments.
                    foreach (DataRow dr in dtTable.Rows)
                    {
                        dtTableA.Rows.Add(dr.ItemArray);
                    }
                }
                // When the combined table has only one row, dtTableCollection keeps its previous
                // value.
                if (dtTableA.Rows.Count > 1)
                {
                    dtTableCollection = dtTableA;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetRoleAssignment1", ex.Message);
            }
            finally
            {
                objRoleAssignments = null;
            }
            return finalScope;
        }

        private void InsertAclRow(DataRow dr, SQLiteConnection cn_SQLite, SqlConnection cn_SQLExpress)
        {
            object[] items = dr.ItemArray;
            string[] names = new string[items.Length];
            string[] values = new string[items.Length];
            for (int i = 0; i < items.Length; i++)
            {
                names[i] = "@p" + i;
                // DBNull becomes an empty string and everything else its ToString text, so every
                // value is sent as a string; a DateTime is written in the current culture's
                // format.
                values[i] = items[i] is System.DBNull ? "" : items[i].ToString();
            }
            string query = "Insert Into " + TableName + "(" + Fields + ") Values (" + string.Join(",", names) + ")";
            try
            {
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    using (SQLiteCommand cmd = new SQLiteCommand(query, cn_SQLite))
                    {
                        for (int i = 0; i < names.Length; i++)
                        {
                            // AddWithValue infers each parameter's type from its string value.
                            cmd.Parameters.AddWithValue(names[i], values[i]);
                        }
                        // A failure here, such as a column count mismatch or a closed connection,
                        // is logged by the catch below, and only this row is lost.
                        cmd.ExecuteNonQuery();
                    }
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    using (SqlCommand cmd = new SqlCommand(query, cn_SQLExpress))
                    {
                        for (int i = 0; i < names.Length; i++)
                        {
                            cmd.Parameters.AddWithValue(names[i], values[i]);
                        }
                        cmd.ExecuteNonQuery();
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetResourceACL", ex.Message);
            }
        }

        /// <summary>
        /// Issues a synchronous GET with the bearer token and parses the body as a JSON object. It
        /// blocks the calling thread even when reached from the async methods above. Any failure is
        /// logged, and the method then returns null.
        /// </summary>
        private JObject AzureRestApiCall(string strURI, string accessToken)
        {
            string strResponse = "";
            JObject objResult = null;
            try
            {
                // The request URI is resolved through Endpoints.Resolve before the request is
                // created.
                Uri requestUri = AzureSdkStandIn.Endpoints.Resolve(string.Format(strURI));
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(requestUri);
                // The access token goes in the Authorization header as "Bearer " followed by the
                // token.
                request.Headers.Add(HttpRequestHeader.Authorization, "Bearer " + accessToken);
                request.Headers.Add("x-ms-version", "2013-08-01");
                request.ContentType = "application/xml";
                request.Method = "GET";
                HttpWebResponse response = null;
                try
                {
                    // GetResponse throws a WebException for error status codes as well as for
                    // network failures. The inner catch logs the URI and message and leaves
                    // response null; reading the stream then throws, and the outer catch logs a
                    // second line.
                    response = (HttpWebResponse)request.GetResponse();
                }
                catch (Exception ex)
                {
                    LogService.WriteToLog(MODULE_NAME, "AzureRestApiCall-HttpWebResponse", "Error from : " + requestUri + ": " + ex.Message);
                }
                using (StreamReader reader = new StreamReader(response.GetResponseStream()))
                {
                    strResponse = reader.ReadToEnd();
                    // JObject.Parse requires a JSON object at the top level; an array or a
                    // non-JSON body throws and is logged below.
                    objResult = JObject.Parse(strResponse);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "AzureRestApiCall", "Error from : " + strURI + ": " + ex.Message);
            }
            // Null after any failure; callers index the result inside their own try blocks.
            return objResult;
        }

        #endregion
}
}
