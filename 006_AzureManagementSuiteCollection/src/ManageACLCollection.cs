/*
 * Builds and edits Azure role-based access control for one tenant. It walks subscriptions,
 * resource groups and resources into a tree, reads the role assignments visible on a chosen node,
 * and adds, removes or replaces assignments. CollectReport is the only public entry point: the
 * caller sets strACLCollectionReportName and whatever inputs that operation reads
 * (objTreeViewItemCollection, selected accounts, chosen role, modify properties, AccountID), then
 * awaits it. Each tree node's ContentCategory holds its resource ID as key and a [token,
 * subscription ID] list as value, and every later operation takes its scope and credentials from
 * the selected node. Results are left in public fields such as observableSubCollection,
 * lstEntries, lstRoles and lstUsersandGroups rather than returned. Most steps log errors and carry
 * on; only the modify path rethrows, so that it can undo a delete.
 */
using System;
using System.Collections.ObjectModel;
using System.Collections.Generic;
using Azure_Management_Suite_Common;
using Microsoft.WindowsAzure.Subscriptions;
using Microsoft.WindowsAzure.Subscriptions.Models;
using Microsoft.WindowsAzure;
using Microsoft.Azure.Management.Resources;
using Microsoft.Azure.Management.Resources.Models;
using System.Threading;
using Pelvera.Enterprise.Services.Logging;
using System.Data;
using System.Threading.Tasks;
using Microsoft.Azure.Management.Authorization;
using Microsoft.Azure.Management.Authorization.Models;
using Microsoft.Rest.Azure;
using RestSharp;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Net;
using System.IO;
using System.Text;
using System.Linq;

namespace Azure_Management_Suite_Collection
{
    /// <summary>
    /// Uses members of CommonClass: GetAccessToken, GetobjectNameFromId, GetUsers, GetGroups,
    /// GetServicePrincipals, GetDetailsFromID and DisplayStatus. All per-run state lives in
    /// instance fields, so two operations on one instance should not run at the same time.
    /// </summary>
    public class ManageACLCollection : CommonClass
    {
        /// <summary>
        /// Passed as the module name on every log entry written by this class.
        /// </summary>
        private const string MODULE_NAME = "ManageACLCollection";

        #region MEMBERS DECLARATION

        /// <summary>
        /// Replaced with a new, empty collection at the start of each subscription run. It gets the
        /// tenant root only after the whole walk finishes without a cancel or an error inside
        /// GetSubscriptionReportDetails itself.
        /// </summary>
        private ObservableCollection<SubscriptionsCollection> observableSubscriptionsCollection = null;
        public ObservableCollection<SubscriptionsCollection> observableSubCollection { get { return this.observableSubscriptionsCollection; } }

        /// <summary>
        /// Each subscription gets its own list, shared by that subscription's tree nodes. Readers
        /// take index 0 as the access token and index 1 as the subscription ID.
        /// </summary>
        public List<String> lstSupscriptionProps = new List<string>();

        /// <summary>
        /// The tenant root node. It is created once per instance, and each subscription run sets
        /// its name and adds subscription nodes to its lstCategory, so repeated runs on the same
        /// instance add to the nodes already there.
        /// </summary>
        SubscriptionsCollection objSubscriptionsCollection = new SubscriptionsCollection();
        /// <summary>
        /// Filled by GetRoles. Nothing in this class clears it, so each call appends the whole role
        /// list again.
        /// </summary>
        public ObservableCollection<ListOfRoles> lstRoles = new ObservableCollection<ListOfRoles>();
        /// <summary>
        /// Filled by GetUsersAndGroups. Each entry's AccountID is the directory object ID, which
        /// becomes the PrincipalId when an assignment is added.
        /// </summary>
        public ObservableCollection<ListOfUsersandGroups> lstUsersandGroups = new ObservableCollection<ListOfUsersandGroups>();
        /// <summary>
        /// Input for AddRoleAssignmentsFunction. Each SelectedAccountID becomes the principal of
        /// one new assignment, and all of them get the role in objListOfRoles.
        /// </summary>
        public ObservableCollection<ListSelectedUsersandGroups> strSelectedUsersandGroups = new ObservableCollection<ListSelectedUsersandGroups>();
        /// <summary>
        /// The chosen role. Only RoleID.Value is sent as RoleDefinitionId on create; GetRoles sets
        /// that value to the role definition's full Id.
        /// </summary>
        public ListOfRoles objListOfRoles = new ListOfRoles();
        /// <summary>
        /// Input for the ModifyEntry path. AccountID names the assignment to delete, and
        /// PrincipalID names the principal that receives the new assignment.
        /// </summary>
        public ModifyRulesProperties objModifyRulesPropertiesCollection = new ModifyRulesProperties();
        /// <summary>
        /// Backing field for lstEntries. GetRoleAssignment replaces it on every call, with one
        /// entry for each row kept in dt.
        /// </summary>
        public ObservableCollection<ListEntries> _lstEntries = null;
        public ObservableCollection<ListEntries> lstEntries
        {
            get { return _lstEntries; }
            set { _lstEntries = value; }
        }

        /// <summary>
        /// Role definitions of the selected subscription. GetRoleDefinitions fills it, and
        /// GetRoleAssignment uses it to turn a roleDefinitionId into a role name. The add methods
        /// reset it to an empty list.
        /// </summary>
        List<RoleDefinition> lstRoleDefinition = null;
        /// <summary>
        /// Set from the DeleteByIdAsync result on the ModifyEntry path and read by
        /// RestoreRoleAssignment. It keeps its value after the operation ends.
        /// </summary>
        private RoleAssignment removedRoleAssignment = null;
        /// <summary>
        /// Replaced on each GetRoleAssignment call by an eight-column table. The column order
        /// matches the drNew[0] to drNew[7] indexes used there.
        /// </summary>
        DataTable dt = new DataTable();

        #endregion

        #region MEMBERS

        /// <summary>
        /// Passed, with redirectClientUri and strTenantName, to GetAccessToken and to the directory
        /// lookups in CommonClass.
        /// </summary>
        public string clientId;
        public Uri redirectClientUri;
        public string strTenantName;

        /// <summary>
        /// Selects the case in CollectReport. A name that matches no case makes CollectReport do
        /// nothing.
        /// </summary>
        public String strACLCollectionReportName;
        /// <summary>
        /// Full role assignment ID removed by the RemoveEntry operation. DeleteByIdAsync expects
        /// the assignment's full ID, not a principal ID.
        /// </summary>
        public string AccountID;

        /// <summary>
        /// The selected tree node. Every operation except Subscriptions reads its scope from
        /// ContentCategory.Key and its token and subscription ID from ContentCategory.Value. It
        /// must therefore be a subscription, group or resource node built by
        /// GetSubscriptionReportDetails, not the tenant root.
        /// </summary>
        public SubscriptionsCollection objTreeViewItemCollection;

        #endregion

        #region Function/ Method for Report

        /// <summary>
        /// Runs the operation named by strACLCollectionReportName. Any exception that reaches this
        /// method is logged and swallowed, so the awaiting caller always sees normal completion and
        /// has to look at the result fields to learn what happened.
        /// </summary>
        public async Task CollectReport()
        {
            try
            {
                switch (strACLCollectionReportName)
                {
                    case "AccessControlList":

                        await GetResourceACL();

                        break;
                    // Role definitions are loaded first and directory accounts second, in
                    // sequence. A failure in one does not stop the other, because each method
                    // catches its own errors.
                    case "RolesAndUsers":

                        await GetRoles();

                        await GetUsersAndGroups();

                        break;
                    case "AddAccessEntry":

                        await AddRoleAssignments();
                        break;
                    case "RemoveEntry":

                        await DeleteRoleAssignments();
                        break;
                    case "RolesforModifyOption":

                        await GetRoles();
                        break;
                    // A change is done as a delete followed by a create. The old assignment is
                    // removed first because the new one reuses the principal ID as its assignment
                    // name. If the delete fails, the create does not run; if the create fails, the
                    // old assignment is put back.
                    case "ModifyEntry":

                        await DeleteRoleAssignments1();

                        try
                        {
                            await AddRoleAssignments1();
                        }
                        catch (Exception)
                        {
                            // If the restore itself throws, that exception replaces the original
                            // one and is the error the outer catch logs.
                            await RestoreRoleAssignment();
                            throw;
                        }
                        break;
                    case "Subscriptions":
                        await GetSubscriptionReportDetails();
                        break;
                }
            }

            catch (Exception e)
            {
                LogService.WriteToLog(MODULE_NAME, "CollectReport", e.Message);
            }
        }

        /// <summary>
        /// Builds the whole tree: the tenant root, one node per subscription, that subscription's
        /// resource groups, and their resources, with each node keyed by its resource ID. One token
        /// is fetched up front and reused for every subscription. Callers read the tree from
        /// observableSubCollection.
        /// </summary>
        private async Task<List<string>> GetSubscriptionReportDetails()
        {
            StringBuilder accessToken = null;

            List<string> lstSubscription = new List<string>();

            String strToken = "";

            SubscriptionClient objSubscriptionClient = null;

            SubscriptionListOperationResponse objSubscriptionListOperationResponse = null;

            observableSubscriptionsCollection = new ObservableCollection<SubscriptionsCollection>();

            try
            {
                strToken = await GetAccessToken(clientId, redirectClientUri, strTenantName, false);

                accessToken = new StringBuilder(strToken);

                var creds = new Microsoft.Azure.TokenCloudCredentials(accessToken.ToString());

                objSubscriptionClient = new SubscriptionClient(creds);

                objSubscriptionListOperationResponse = await objSubscriptionClient.Subscriptions.ListAsync();

                objSubscriptionsCollection.ContentName = strTenantName;

                // The root's value list is null. Any operation run on the root node fails when it
                // indexes ContentCategory.Value, and the error is only logged.
                objSubscriptionsCollection.ContentCategory = new KeyValuePair<string, List<string>>(strTenantName, null);

                objSubscriptionsCollection.ImgResources = "/Images/tenant.png";

                foreach (SubscriptionListOperationResponse.Subscription objSubscription in objSubscriptionListOperationResponse)
                {
                    // Cancellation is checked between subscriptions. Returning here skips adding
                    // the root, so observableSubCollection stays empty after a cancel.
                    if (DisplayStatus.IsCanceled)
                    {
                        return lstSubscription;
                    }

                    SubscriptionsCollection objSubCollection = new SubscriptionsCollection();

                    // A fresh list is assigned to the field for each subscription before
                    // GetResourceGroupList runs, because the group and resource nodes pick up
                    // this.lstSupscriptionProps. If one list were reused, every node would carry
                    // the last subscription's ID.
                    lstSupscriptionProps = new List<string>();

                    lstSupscriptionProps.Add(accessToken.ToString());

                    lstSupscriptionProps.Add(objSubscription.SubscriptionId);

                    objSubCollection.ContentName = objSubscription.SubscriptionName;
                    
                    // Example: subscription ID s1 gives the key '/subscriptions/s1'. That key is
                    // the scope later used in REST URIs and assignment IDs.
                    objSubCollection.ContentCategory = new KeyValuePair<string, List<string>>("/subscriptions/" + objSubscription.SubscriptionId, lstSupscriptionProps);

                    objSubCollection.ImgResources = "/Images/Key.png";

                    // Groups and resources are loaded before the subscription node is attached to
                    // the root, one subscription at a time.
                    await GetResourceGroupList(accessToken.ToString(), objSubscription, objSubCollection);

                    objSubscriptionsCollection.lstCategory.Add(objSubCollection);
                }

                observableSubscriptionsCollection.Add(objSubscriptionsCollection);

            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetSubscriptionReportDetails", ex.Message);
            }
            finally
            {
                // The client is disposed and the token buffer cleared even on failure. Lists
                // already handed to nodes keep their own token strings, because
                // StringBuilder.ToString returns a new string.
                if (objSubscriptionClient != null)
                {
                    objSubscriptionClient.Dispose();
                }

                objSubscriptionListOperationResponse = null;

                if (accessToken != null)
                {
                    accessToken.Clear();
                }
            }

            return lstSubscription;
        }

        /// <summary>
        /// Adds one child node under objSubCollection for each resource group in the subscription,
        /// with that group's resources below it. The credentials pair the subscription ID with the
        /// token. Errors are logged and not rethrown, so a failing subscription keeps whatever
        /// groups were added before the failure and the walk moves on to the next subscription.
        /// </summary>
        public async Task GetResourceGroupList(string accessToken, SubscriptionListOperationResponse.Subscription objSubscription, SubscriptionsCollection objSubCollection)
        {
            var managementClient = new ResourceManagementClient();

            Microsoft.Azure.TokenCloudCredentials objCloudCredentials = null;

            try
            {
                objCloudCredentials = new Microsoft.Azure.TokenCloudCredentials(objSubscription.SubscriptionId, accessToken);
                
                managementClient = new ResourceManagementClient(objCloudCredentials);

                // Later pages of resource groups are followed through NextLink.
                ResourceGroupListResult objResourceGroupListResult = await managementClient.ResourceGroups.ListAsync(null, CancellationToken.None);
                var lstResourceGroups = objResourceGroupListResult.ResourceGroups.ToList();
                while (!string.IsNullOrEmpty(objResourceGroupListResult.NextLink))
                {
                    objResourceGroupListResult = await managementClient.ResourceGroups.ListNextAsync(objResourceGroupListResult.NextLink, CancellationToken.None);
                    lstResourceGroups.AddRange(objResourceGroupListResult.ResourceGroups);
                }

                foreach (ResourceGroupExtended objResourceGroupExtended in lstResourceGroups)
                {
                    SubscriptionsCollection objResourceGroupCollection = new SubscriptionsCollection();

                    objResourceGroupCollection.ContentName = objResourceGroupExtended.Name;

                    // Takes the current subscription's property list from the field rather than
                    // from a parameter, so it relies on the caller having set
                    // this.lstSupscriptionProps first.
                    objResourceGroupCollection.ContentCategory = new KeyValuePair<string, List<string>>(objResourceGroupExtended.Id, this.lstSupscriptionProps);

                    objResourceGroupCollection.ImgResources = "/Images/Resource Group.png";

                    // GetResourcesDetails catches its own errors. One group's failure leaves that
                    // group with fewer or no children, and the loop continues.
                    await GetResourcesDetails(managementClient, objResourceGroupExtended, objResourceGroupCollection, accessToken);

                    objSubCollection.lstCategory.Add(objResourceGroupCollection);
                }
            }
            catch (Exception e)
            {
                LogService.WriteToLog(MODULE_NAME, "GetResourceGroupList", e.Message);
            }
        }

        /// <summary>
        /// Lists the resources filtered by the group's name and adds one leaf node per resource
        /// under objResourceCollection. The first pass calls ListAsync because nextLink starts
        /// empty. Later passes follow NextLink until it comes back null or empty.
        /// </summary>
        private async Task GetResourcesDetails(ResourceManagementClient objResourceManageClient, ResourceGroupExtended objResourceGroupExtended, SubscriptionsCollection objResourceCollection, string accessToken)
        {
            ResourceListResult result = null;

            ResourceListParameters resourceListParam = null;

            String nextLink = "";

            try
            {
                resourceListParam = new ResourceListParameters();
                   
                resourceListParam.ResourceGroupName = objResourceGroupExtended.Name;

                do
                {
                    if (!string.IsNullOrEmpty(nextLink))
                    {
                        result = await objResourceManageClient.Resources.ListNextAsync(nextLink);
                    }
                    else
                    {
                        result = await objResourceManageClient.Resources.ListAsync(resourceListParam);
                    }

                    foreach (GenericResourceExtended objGenResourceExtended in result.Resources)
                    {
                        objResourceCollection.lstCategory.Add(new SubscriptionsCollection
                        {
                            ContentName = objGenResourceExtended.Name,

                            ContentCategory = new KeyValuePair<string, List<string>>(objGenResourceExtended.Id, this.lstSupscriptionProps),

                            ImgResources = "/Images/Resource.png"

                        });
                    }

                    nextLink = result.NextLink;

                }
                while (!string.IsNullOrEmpty(nextLink));
            }
            catch (Exception e)
            {
                LogService.WriteToLog(MODULE_NAME, "GetResourcesDetails", e.Message);
            }
        }

        #region GetResourceACL

        /// <summary>
        /// Reads the selected node's scope and credentials. It loads role definitions first, so
        /// that GetRoleAssignment can resolve role names, and then requests through the REST API
        /// all role assignments visible at that scope.
        /// </summary>
        private async Task GetResourceACL()
        {
            var strResourceID = string.Empty;

            SubscriptionsCollection objSelectedCollection = new SubscriptionsCollection();

            List<string> lstProps = new List<string>();

            try
            {
                objSelectedCollection = objTreeViewItemCollection;

                var category = objSelectedCollection.ContentCategory;

                strResourceID = category.Key;

                var Prop = objSelectedCollection.ContentCategory;

                lstProps = Prop.Value;

                // If GetRoleDefinitions fails, it logs the error and leaves an empty list. Rows
                // are still built, but their role column reads as an empty string.
                await GetRoleDefinitions(lstProps[1], lstProps[0], strResourceID);

                string strRoleAssignmentURI = string.Format("https://management.azure.com{0}/providers/Microsoft.Authorization/roleassignments?api-version=2015-07-01", strResourceID);

                await GetRoleAssignment(strRoleAssignmentURI, lstProps[0], strResourceID);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetResourceACL", ex.Message);
            }
        }

        /// <summary>
        /// Turns the REST response into rows of dt and entries of lstEntries, one per kept
        /// assignment, and resolves principal and creator IDs to names. The returned string is left
        /// empty; callers read lstEntries.
        /// </summary>
        private async Task<string> GetRoleAssignment(string strRoleAssignmentURI, string accessToken, string strResourceID)
        {
            string typeofResource;

            string strStatus = "";

            JObject objResponse = null;

            lstEntries = new ObservableCollection<ListEntries>();

            string scope = "";

            typeofResource = string.Empty;

            try
            {
                // The kind of the selected ID decides which inherited assignments are shown. The
                // checks go from most to least specific:
                // '/subscriptions/s1/resourceGroups/rg1/providers/...' is a Resource,
                // '/subscriptions/s1/resourceGroups/rg1' a Resource Group, and '/subscriptions/s1'
                // a Subscription. An ID that matches none of them leaves typeofResource empty, and
                // no rows are kept.
                if (strResourceID.Contains("providers"))
                {
                    typeofResource = "Resource";
                }
                else if (strResourceID.Contains("resourceGroups") && !(strResourceID.Contains("providers")))
                {
                    typeofResource = "Resource Group";
                }
                else if(strResourceID.Contains("subscriptions") && !(strResourceID.Contains("resourceGroups")) && !(strResourceID.Contains("providers")) )
                {
                    typeofResource = "Subscription";
                }

                dt = new DataTable();

                dt.Columns.Clear();
                dt.Columns.Add("Account Name", typeof(string));
                dt.Columns.Add("Account Type", typeof(string));
                dt.Columns.Add("Role Assignment Name", typeof(string));
                dt.Columns.Add("Created by", typeof(string));
                dt.Columns.Add("Created on", typeof(DateTime));
                dt.Columns.Add("Scope", typeof(string));
                dt.Columns.Add("ID", typeof(string));
                dt.Columns.Add("PrincipalID", typeof(string));

                // AzureRestApiCall returns null on any failure. In that case the table and
                // lstEntries stay empty.
                objResponse = this.AzureRestApiCall(strRoleAssignmentURI, accessToken);

                if (objResponse != null)
                {
                    JArray objValueAry = new JArray();
                    // Each element of the response's 'value' array is one assignment with an 'id'
                    // and a 'properties' object. If any field read below is absent, the indexer
                    // yields null and ToString throws. That ends the loop at the outer catch, and
                    // the rows added so far are kept.
                    objValueAry = (JArray)objResponse["value"];
                    foreach (var item in objValueAry)
                    {
                        JToken jsonItem = item;
                        JToken jsonProps = jsonItem["properties"];
                        DataRow drNew;

                        drNew = dt.NewRow();

                        // A null result from the directory lookup means the principal could not be
                        // resolved. The raw object ID is shown instead, and the account type is
                        // left blank.
                        var objTupleForPrinID = await GetobjectNameFromId(clientId, redirectClientUri, strTenantName, ((jsonProps)["principalId"]).ToString());
                        if (objTupleForPrinID == null)
                        {
                            drNew[0] = ((jsonProps)["principalId"]).ToString();
                            drNew[1] = "";
                        }
                        else
                        {
                            drNew[0] = objTupleForPrinID.Item1;
                            drNew[1] = objTupleForPrinID.Item2;
                        }

                        // Assignments carry the full role definition ID. The part GetDetailsFromID
                        // extracts for 'roleDefinitions' is matched against each definition's
                        // Name. With no match the role cell stays unset and later reads as an
                        // empty string.
                        var roleDefinition = GetDetailsFromID("roleDefinitions", ((jsonProps)["roleDefinitionId"]).ToString());
                        RoleDefinition objRoleDefinition = lstRoleDefinition.FirstOrDefault(p => p.Name == roleDefinition);
                        if (objRoleDefinition != null)
                        {
                            drNew[2] = objRoleDefinition.Properties.RoleName;
                        }

                        // The creator's ID is resolved the same way. Only the name is used, and
                        // the raw ID is the fallback.
                        var objTuple = await GetobjectNameFromId(clientId, redirectClientUri, strTenantName, ((jsonProps)["createdBy"]).ToString());
                        if (objTuple == null)
                        {
                            drNew[3] = ((jsonProps)["createdBy"]).ToString();
                        }
                        else
                        {
                            drNew[3] = objTuple.Item1;
                        }

                        var created = ((jsonProps)["createdOn"]).ToString();
                        drNew[4] = created;

                        scope = ((jsonProps)["scope"]).ToString();

                        // The scope reads 'Assigned' only when the assignment's scope string
                        // equals the selected ID exactly, compared ordinally and with case. Any
                        // other scope, such as a parent subscription, reads 'Inherited'.
                        if (strResourceID == scope)
                        {
                            drNew[5] = "Assigned";
                        }
                        else
                        {
                            drNew[5] = "Inherited";
                        }

                        drNew[6] = ((jsonItem)["id"]).ToString();

                        drNew[7] = ((jsonProps)["principalId"]).ToString();

                        // Filtering by kind: a Resource keeps every returned assignment. A
                        // Resource Group keeps subscription-level and group-level scopes and drops
                        // any scope containing 'providers'. A Subscription keeps only
                        // subscription-level scopes, so at '/subscriptions/s1' an assignment
                        // scoped to '/subscriptions/s1/resourceGroups/rg1' is dropped.
                        if (typeofResource == "Resource")
                        {
                            dt.Rows.Add(drNew);

                            lstEntries.Add(new ListEntries { AccountName = drNew[0].ToString(), AccountType = drNew[1].ToString(), Role = drNew[2].ToString(), CreatedBy = drNew[3].ToString(), CreatedOn = drNew[4].ToString(), Scope = drNew[5].ToString(), ID = drNew[6].ToString(), PrincipalID = drNew[7].ToString() });
                        }
                        else if (typeofResource == "Resource Group")
                        {
                            if (scope.Contains("subscriptions") && !(scope.Contains("resourceGroups")) && !(scope.Contains("providers")))
                            {
                                dt.Rows.Add(drNew);

                                lstEntries.Add(new ListEntries { AccountName = drNew[0].ToString(), AccountType = drNew[1].ToString(), Role = drNew[2].ToString(), CreatedBy = drNew[3].ToString(), CreatedOn = drNew[4].ToString(), Scope = drNew[5].ToString(), ID = drNew[6].ToString(), PrincipalID = drNew[7].ToString() });
                            }
                            else if (scope.Contains("resourceGroups") && !(scope.Contains("providers")))
                            {
                                dt.Rows.Add(drNew);

                                lstEntries.Add(new ListEntries { AccountName = drNew[0].ToString(), AccountType = drNew[1].ToString(), Role = drNew[2].ToString(), CreatedBy = drNew[3].ToString(), CreatedOn = drNew[4].ToString(), Scope = drNew[5].ToString(), ID = drNew[6].ToString(), PrincipalID = drNew[7].ToString() });
                            }
                        }
                        else if (typeofResource == "Subscription")
                        {
                            if (scope.Contains("subscriptions") && !(scope.Contains("resourceGroups")) && !(scope.Contains("providers")))
                            {
                                dt.Rows.Add(drNew);

                                lstEntries.Add(new ListEntries { AccountName = drNew[0].ToString(), AccountType = drNew[1].ToString(), Role = drNew[2].ToString(), CreatedBy = drNew[3].ToString(), CreatedOn = drNew[4].ToString(), Scope = drNew[5].ToString(), ID = drNew[6].ToString(), PrincipalID = drNew[7].ToString() });
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetRoleAssignment", ex.Message);
            }

            finally
            {
                objResponse = null;
            }

            return strStatus;
        }

        #endregion

        #region GetRoles

        /// <summary>
        /// Loads the subscription's role definitions and appends one ListOfRoles per definition.
        /// Each pairs the display name with the definition's (Name, Id); the Id half is what the
        /// add methods send as RoleDefinitionId.
        /// </summary>
        private async Task GetRoles()
        {
            var strResourceID = string.Empty;

            SubscriptionsCollection objSelectedCollection = new SubscriptionsCollection();

            List<string> lstProps = new List<string>();

            try
            {
                var selectedSubscriptionId = string.Empty;

                objSelectedCollection = objTreeViewItemCollection;

                var category = objSelectedCollection.ContentCategory;

                strResourceID = category.Key;

                var Prop = objSelectedCollection.ContentCategory;

                lstProps = Prop.Value;
                
                selectedSubscriptionId = lstProps[1];
              
                await this.GetRoleDefinitions(selectedSubscriptionId, lstProps[0], strResourceID);

                foreach (RoleDefinition objRoleDefinition in lstRoleDefinition)
                {
                    lstRoles.Add(new ListOfRoles { strRoles = objRoleDefinition.Properties.RoleName, RoleID = new KeyValuePair<string, string>(objRoleDefinition.Name, objRoleDefinition.Id) });
                }
            }

            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetRoles", ex.Message);
            }
        }

        #endregion

        #region GetUsersAndGroups

        /// <summary>
        /// Fetches users, groups and service principals one after another and appends them only
        /// after all three lookups return, so a failure in any lookup adds nothing. Each pair's key
        /// becomes AccountID and its value the display text. The icon marks the kind, and every
        /// entry starts unchecked.
        /// </summary>
        private async Task GetUsersAndGroups()
        {
            try
            {

                var objUsers = await GetUsers(clientId, redirectClientUri, strTenantName);

                var objGroups = await GetGroups(clientId, redirectClientUri, strTenantName);

                var objApps = await GetServicePrincipals(clientId, redirectClientUri, strTenantName);

                foreach (KeyValuePair<string, string> objUser in objUsers)
                {
                    lstUsersandGroups.Add(new ListOfUsersandGroups { AccountID = objUser.Key, strUsersandGroups = objUser.Value, IconUri = "/Images/user.png", IsCheckedAccount = false });
                }

                foreach (KeyValuePair<string, string> objGroup in objGroups)
                {
                    lstUsersandGroups.Add(new ListOfUsersandGroups { AccountID = objGroup.Key, strUsersandGroups = objGroup.Value, IconUri = "/Images/group.png", IsCheckedAccount = false });
                }

                foreach (KeyValuePair<string, string> objApp in objApps)
                {
                    lstUsersandGroups.Add(new ListOfUsersandGroups { AccountID = objApp.Key, strUsersandGroups = objApp.Value, IconUri = "/Images/application.png", IsCheckedAccount = false });
                }

            }

            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetUsersAndGroups", ex.Message);
            }
        }

        #endregion

        #region AddRoleAssignments

        /// <summary>
        /// Takes the subscription ID and token from the selected node and passes the node on, so
        /// its key becomes the scope of the new assignments.
        /// </summary>
        private async Task AddRoleAssignments()
        {
            SubscriptionsCollection objSelectedCollection = new SubscriptionsCollection();

            List<string> lstProps = new List<string>();

            try
            {
                objSelectedCollection = objTreeViewItemCollection;

                var Prop = objSelectedCollection.ContentCategory;

                lstProps = Prop.Value;

                await AddRoleAssignmentsFunction(lstProps[1], lstProps[0], objSelectedCollection);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "AddRoleAssignments", ex.Message);
            }

        }

        /// <summary>
        /// Creates one assignment per selected account, all with the same role at the selected
        /// node's scope. The assignment name is the principal's object ID. Errors are logged and
        /// not rethrown; assignments created before a failure stay in place, and the remaining
        /// accounts are skipped.
        /// </summary>
        private async Task AddRoleAssignmentsFunction(string subscriptionId, string accessToken, SubscriptionsCollection objSubscriptionsCollection)
        {
            RoleAssignmentProperties objRoleAssignmentProperties = null;

            string strRoleAssignmentID = "";

            try
            {
                // Clears the cached role definitions. GetRoleAssignment sees definitions again
                // only after GetRoleDefinitions runs.
                lstRoleDefinition = new List<RoleDefinition>();

                var creds = new Microsoft.Rest.TokenCredentials(accessToken);

                // The empty handler array adds no extra HTTP handlers to the client's pipeline.
                var _authorizationManagementClient = new AuthorizationManagementClient(creds, new System.Net.Http.DelegatingHandler[0]);

                _authorizationManagementClient.SubscriptionId = subscriptionId;

                foreach (ListSelectedUsersandGroups objSelectedUserandGroup in strSelectedUsersandGroups)
                {
                    objRoleAssignmentProperties = new RoleAssignmentProperties();

                    objRoleAssignmentProperties.PrincipalId = objSelectedUserandGroup.SelectedAccountID;

                    objRoleAssignmentProperties.RoleDefinitionId = objListOfRoles.RoleID.Value;

                    var category = objSubscriptionsCollection.ContentCategory;
                    
                    strRoleAssignmentID = category.Key;

                    // Example: scope '/subscriptions/s1/resourceGroups/rg1' and account a1 give
                    // 'subscriptions/s1/resourceGroups/rg1/providers/Microsoft.Authorization/roleAssignments/a1',
                    // with the leading slash trimmed.
                    strRoleAssignmentID = strRoleAssignmentID.TrimStart('/') + "/providers/Microsoft.Authorization/roleAssignments/" + objSelectedUserandGroup.SelectedAccountID;

                    await _authorizationManagementClient.RoleAssignments.CreateByIdAsync(strRoleAssignmentID, objRoleAssignmentProperties);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "AddRoleAssignmentsFunction", ex.Message);
            }
        }

        #endregion

        #region DeleteRoleAssignments

        /// <summary>
        /// Takes the token and subscription ID from the selected node. The assignment to remove
        /// comes from AccountID, not from the node.
        /// </summary>
        private async Task DeleteRoleAssignments()
        {
            SubscriptionsCollection objSelectedCollection = new SubscriptionsCollection();

            List<string> lstProps = new List<string>();

            try
            {
                objSelectedCollection = objTreeViewItemCollection;

                var Prop = objSelectedCollection.ContentCategory;

                lstProps = Prop.Value;

                await DeleteRoleAssignmentsFunction(lstProps[1], lstProps[0]);

            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "DeleteRoleAssignments", ex.Message);
            }

        }

        /// <summary>
        /// Deletes the single assignment whose full ID is in AccountID. Failures are logged and not
        /// rethrown, so the RemoveEntry caller cannot tell whether the delete succeeded.
        /// </summary>
        private async Task DeleteRoleAssignmentsFunction(string subscriptionId, string accessToken)
        {
            try
            {
                var creds = new Microsoft.Rest.TokenCredentials(accessToken);

                var _authorizationManagementClient = new AuthorizationManagementClient(creds, new System.Net.Http.DelegatingHandler[0]);

                _authorizationManagementClient.SubscriptionId = subscriptionId;

                await _authorizationManagementClient.RoleAssignments.DeleteByIdAsync(AccountID);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "DeleteRoleAssignmentsFunction", ex.Message);
            }
        }

        #endregion

        #region AddRoleAssignments1

        /// <summary>
        /// Does the same lookup as AddRoleAssignments but rethrows errors, so the ModifyEntry path
        /// in CollectReport can restore the deleted assignment.
        /// </summary>
        private async Task AddRoleAssignments1()
        {
            SubscriptionsCollection objSelectedCollection = new SubscriptionsCollection();

            List<string> lstProps = new List<string>();

            try
            {
                objSelectedCollection = objTreeViewItemCollection;

                var Prop = objSelectedCollection.ContentCategory;

                lstProps = Prop.Value;

                await AddRoleAssignmentsFunction1(lstProps[1], lstProps[0], objSelectedCollection);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "AddRoleAssignments1", ex.Message);
                throw;
            }

        }

        /// <summary>
        /// Creates one assignment for objModifyRulesPropertiesCollection.PrincipalID with the
        /// chosen role at the selected scope. Example: scope '/subscriptions/s1' and principal p1
        /// give '/subscriptions/s1/providers/Microsoft.Authorization/roleAssignments/p1', with the
        /// leading slash kept. Because the principal ID is the assignment name, the old assignment
        /// for that principal has to be deleted first.
        /// </summary>
        private async Task AddRoleAssignmentsFunction1(string subscriptionId, string accessToken, SubscriptionsCollection objSubscriptionsCollection)
        {
            RoleAssignmentProperties objRoleAssignmentProperties = new RoleAssignmentProperties();

            string strRoleAssignmentID = "";

            try
            {
                lstRoleDefinition = new List<RoleDefinition>();

                var creds = new Microsoft.Rest.TokenCredentials(accessToken);

                var _authorizationManagementClient = new AuthorizationManagementClient(creds, new System.Net.Http.DelegatingHandler[0]);

                _authorizationManagementClient.SubscriptionId = subscriptionId;

                objRoleAssignmentProperties.PrincipalId = objModifyRulesPropertiesCollection.PrincipalID;

                objRoleAssignmentProperties.RoleDefinitionId = objListOfRoles.RoleID.Value;

                var category = objSubscriptionsCollection.ContentCategory;

                strRoleAssignmentID = category.Key;

                strRoleAssignmentID = strRoleAssignmentID + "/providers/Microsoft.Authorization/roleAssignments/" + objModifyRulesPropertiesCollection.PrincipalID;

                await _authorizationManagementClient.RoleAssignments.CreateByIdAsync(strRoleAssignmentID, objRoleAssignmentProperties);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "AddRoleAssignmentsFunction1", ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Recreates the assignment captured by DeleteRoleAssignmentsFunction1, under its original
        /// ID and with the same principal and role definition. It does nothing when no assignment
        /// was captured. It has no catch, so a failure propagates to the caller.
        /// </summary>
        private async Task RestoreRoleAssignment()
        {
            if (removedRoleAssignment == null || removedRoleAssignment.Properties == null)
            {
                return;
            }

            // Credentials come from the selected node again, so the node must still be the one
            // used for the delete.
            List<string> lstProps = objTreeViewItemCollection.ContentCategory.Value;

            var creds = new Microsoft.Rest.TokenCredentials(lstProps[0]);

            var _authorizationManagementClient = new AuthorizationManagementClient(creds, new System.Net.Http.DelegatingHandler[0]);

            _authorizationManagementClient.SubscriptionId = lstProps[1];

            RoleAssignmentProperties objRoleAssignmentProperties = new RoleAssignmentProperties();

            objRoleAssignmentProperties.PrincipalId = removedRoleAssignment.Properties.PrincipalId;

            objRoleAssignmentProperties.RoleDefinitionId = removedRoleAssignment.Properties.RoleDefinitionId;

            await _authorizationManagementClient.RoleAssignments.CreateByIdAsync(removedRoleAssignment.Id, objRoleAssignmentProperties);
        }

        #endregion

        #region DeleteRoleAssignments1

        /// <summary>
        /// Rethrows after logging so that CollectReport skips the create when the delete fails.
        /// </summary>
        private async Task DeleteRoleAssignments1()
        {
            SubscriptionsCollection objSelectedCollection = new SubscriptionsCollection();

            List<string> lstProps = new List<string>();

            try
            {
                objSelectedCollection = objTreeViewItemCollection;

                var Prop = objSelectedCollection.ContentCategory;

                lstProps = Prop.Value;

                await DeleteRoleAssignmentsFunction1(lstProps[1], lstProps[0]);

            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "DeleteRoleAssignments", ex.Message);
                throw;
            }

        }

        /// <summary>
        /// Deletes the assignment named by objModifyRulesPropertiesCollection.AccountID. The
        /// returned assignment is kept in removedRoleAssignment so that RestoreRoleAssignment can
        /// put it back. Errors are rethrown to stop the ModifyEntry sequence.
        /// </summary>
        private async Task DeleteRoleAssignmentsFunction1(string subscriptionId, string accessToken)
        {
            try
            {
                var creds = new Microsoft.Rest.TokenCredentials(accessToken);

                var _authorizationManagementClient = new AuthorizationManagementClient(creds, new System.Net.Http.DelegatingHandler[0]);

                _authorizationManagementClient.SubscriptionId = subscriptionId;

                removedRoleAssignment = await _authorizationManagementClient.RoleAssignments.DeleteByIdAsync(objModifyRulesPropertiesCollection.AccountID);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "DeleteRoleAssignmentsFunction", ex.Message);
                throw;
            }
        }
        #endregion

        #region Common Member Functions

        /// <summary>
        /// Replaces lstRoleDefinition with every role definition at the subscription scope built
        /// from subscriptionId, following NextPageLink until it is empty. The list is reset before
        /// the try, so on failure callers see either an empty list or the pages loaded so far.
        /// </summary>
        private async Task GetRoleDefinitions(string subscriptionId, string accessToken, string strResourceID = "")
        {
            lstRoleDefinition = new List<RoleDefinition>();

            try
            {
                var creds = new Microsoft.Rest.TokenCredentials(accessToken);

                var _authorizationManagementClient = new AuthorizationManagementClient(creds, new System.Net.Http.DelegatingHandler[0]);

                _authorizationManagementClient.SubscriptionId = subscriptionId;

                AzureOperationResponse<IPage<RoleDefinition>> objRoleDefinitions = await _authorizationManagementClient.RoleDefinitions.ListWithHttpMessagesAsync("/subscriptions/" + subscriptionId);

                lstRoleDefinition.AddRange(objRoleDefinitions.Body);

                while (!string.IsNullOrEmpty(objRoleDefinitions.Body.NextPageLink))
                {
                    objRoleDefinitions = await _authorizationManagementClient.RoleDefinitions.ListNextWithHttpMessagesAsync(objRoleDefinitions.Body.NextPageLink);

                    lstRoleDefinition.AddRange(objRoleDefinitions.Body);
                }

            }

            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetRoleDefinitions", ex.Message);
            }
        }

        #endregion

        #endregion

        #region Helper Function

        /// <summary>
        /// Sends a synchronous GET with the bearer token and parses the body as one JSON object.
        /// Any failure while sending, reading or parsing is logged, and the method returns null,
        /// which callers treat as no data.
        /// </summary>
        private JObject AzureRestApiCall(string strURI, string accessToken)
        {
            string text = "";

            JObject objResponse = null;

            try
            {
                Uri targetUri = AzureSdkStandIn.Endpoints.Resolve(string.Format(strURI));
                // The request is synchronous and blocks the calling thread, even though it is
                // called from async methods.
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(targetUri);
                request.Headers.Add(HttpRequestHeader.Authorization, "Bearer " + accessToken);
                request.Headers.Add("x-ms-version", "2013-08-01");
                request.ContentType = "application/xml";
                request.Method = "GET";
                HttpWebResponse response = null;
                try
                {
                    response = (HttpWebResponse)request.GetResponse();
                }
                catch (Exception ex)
                {
                    LogService.WriteToLog(MODULE_NAME, "AzureRestApiCall-HttpWebResponse", "Error from : " + targetUri + ": " + ex.Message);
                }

                using (var streamReader = new StreamReader(response.GetResponseStream()))
                {
                    text = streamReader.ReadToEnd();

                    objResponse = JObject.Parse(text);
                }
            }
            catch (Exception exWeb)
            {
                LogService.WriteToLog(MODULE_NAME, "AzureRestApiCall", "Error from : " + strURI + ": " + exWeb.Message);
            }

            return objResponse;
        }

        /// <summary>
        /// Builds a list URI for one resource type under a resource group. It starts from the base
        /// URL with the subscription ID from objSubscription.Value and the group's name, then adds
        /// the provider namespace, the resource type, and the first API version the provider lists
        /// for that exact type. Example: namespace 'Microsoft.Compute' and type 'virtualMachines'
        /// in group rg1 give
        /// '.../resourceGroups/rg1/providers/Microsoft.Compute/virtualMachines?api-version='
        /// followed by that version.
        /// </summary>
        private string BuildURIforRestAPI(ResourceManagementClient objResourceManageClient, string strProviderNamespace, string strResourceType, KeyValuePair<string, string> objSubscription, ResourceGroupExtended objResourceGroupExtended)
        {
            ProviderGetResult objProviderGetResult = null;

            string strURI = "";

            string strAPIVersion = "";

            List<ProviderResourceType> lstResourceTypes;

            try
            {
                strURI = "https://management.azure.com/subscriptions/" + objSubscription.Value + "/resourceGroups/" + objResourceGroupExtended.Name + "/providers/";

                objProviderGetResult = objResourceManageClient.Providers.Get(strProviderNamespace);

                objResourceManageClient.Providers.List(null);

                strURI = strURI + strProviderNamespace + "/";

                lstResourceTypes = objProviderGetResult.Provider.ResourceTypes.Where(p => p.Name == strResourceType).ToList();

                if (!strResourceType.Contains("/"))
                {
                    strURI = strURI + strResourceType + "?";
                }

                // If no resource type matches, indexing [0] throws. The catch logs it, and the
                // partial URI built so far is returned.
                strAPIVersion = lstResourceTypes[0].ApiVersions[0];

                strURI = strURI + "api-version=" + strAPIVersion;
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "BuildURIforRestAPI", ex.Message);
            }

            return strURI;
        }

        #endregion

    }
}
