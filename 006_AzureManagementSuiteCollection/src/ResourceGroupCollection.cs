/*
 * Collects Azure Resource Manager data for one of three report tabs and writes it as rows into a
 * database table, tagged with a new session index and one shared timestamp. Collect resets the
 * in-memory DataTable and calls GetResourceGroupDetails. That method opens the SQLite or SQL
 * Server connection, builds the tab's columns, gets one access token and walks every subscription.
 * For each subscription the table is cleared, then filled either by GetAdminPrivilegesAccount
 * (role assignments matched to resources) or by GetResourceGroupList with its resource or
 * deployment helpers, and each row is then inserted through ExecuteInsertQuery. Every method
 * catches and logs its own exceptions, so a failure in one step keeps what was already gathered
 * and lets its caller continue.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Runtime.Serialization.Json;
using System.Threading;
using System.Data.SQLite;
using System.Data;
using System.Net.Http;
using System.Net.Http.Headers;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using Azure_Management_Suite_Common;

using Microsoft.Azure;
using Microsoft.Azure.Management.Resources;
using Microsoft.Azure.Management.Resources.Models;
using Microsoft.Azure.Management.Compute.Models;
using Microsoft.Azure.Management.Compute;
using Microsoft.Azure.Management.Authorization;
using Microsoft.IdentityModel.Clients.ActiveDirectory;
using Microsoft.Azure.Management.Authorization.Models;
using Microsoft.Rest;


using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite_Collection
{
    public class ResourceGroupCollection : CommonClass
    {       
        /// <summary>
        /// Module label passed to LogService, together with a method label and the exception
        /// message, in every catch block here.
        /// </summary>
        public const string MODULE_NAME = "ResourceGroup-Collection";

        /// <summary>
        /// Client id, redirect URI and tenant name are passed together to GetAccessToken and to the
        /// account and role lookups in GetAdminPrivilegesAccount.
        /// </summary>
        public string clientId;
        public Uri redirectClientUri;
        public string WebAppURL;
        public string strBaseAddress;

        public string strTenantName;
        public string clientSecret;

        /// <summary>
        /// DatabaseName selects the database both for the session-index query and for opening the
        /// connection.
        /// </summary>
        public string DatabaseName;
        public string Fields;
        /// <summary>
        /// TableName is the target of both the MAX([Session Index]) query and the inserts, so it
        /// must have those two extra columns.
        /// </summary>
        public string TableName;
        /// <summary>
        /// ReportName picks both the column set in AddColumns and the collection path in
        /// GetResourceGroupDetails and GetResourceGroupList. AddColumns matches it case-sensitively
        /// while the path choice ignores case, so it must be one of the three names exactly as
        /// written for row values to fit the columns.
        /// </summary>
        public string ReportName { get; set; }
        public string TabName { get; set; }

        /// <summary>
        /// Set once at the start of each run and written into every inserted row, so all rows of
        /// one run share the same recorded time.
        /// </summary>
        public DateTime Generatedon;
        /// <summary>
        /// The session index used for this run's rows, one higher than the largest already stored.
        /// </summary>
        public int SessionIndex;

        /// <summary>
        /// Both lists are rebuilt for each subscription by SetRoleDefinitions and SetRoleAssignment
        /// and hold only that subscription's entries.
        /// </summary>
        private List<RoleDefinition> lstRoleDefinitions;
        private List<RoleAssignment> subscriptionRoleAssignments;

        /// <summary>
        /// Holds one subscription's rows at a time. Collect replaces it, AddColumns shapes it, and
        /// GetResourceGroupDetails clears its rows per subscription after inserting them.
        /// </summary>
        DataTable dtResourceGroups = new DataTable();

        /// <summary>
        /// This method initializes the DataTable with the related Column.
        /// </summary>
        private void AddColumns()
        {
            try
            {
                // Report-specific columns come first and the three common columns last. This
                // matches the positional order in which GetResourcesDetails and
                // GetDeploymentDetails pass values to Rows.Add, and the order in which row cells
                // are bound against Fields. For an unrecognized ReportName only the three common
                // columns are added.
                switch (this.ReportName)
                {
                    // GetAdminPrivilegesAccount fills these columns by name; Resource Name can
                    // later grow into a comma-separated list of resources.
                    case "Administrative Account Privileges":
                        dtResourceGroups.Columns.Add("Account Name", typeof(string));
                        dtResourceGroups.Columns.Add("Account Type", typeof(string));
                        dtResourceGroups.Columns.Add("Directory Role", typeof(string));
                        dtResourceGroups.Columns.Add("Resource Name", typeof(string));
                        break;

                    // GetResourcesDetails supplies values positionally: name, type, id, location,
                    // then the three common columns.
                    case "Resources List":
                        dtResourceGroups.Columns.Add("Resource Name", typeof(string));
                        dtResourceGroups.Columns.Add("Type", typeof(string));
                        dtResourceGroups.Columns.Add("Resource URI", typeof(string));
                        dtResourceGroups.Columns.Add("Location", typeof(string));
                        break;

                    // GetDeploymentDetails supplies values positionally: name, timestamp text,
                    // provisioning state, duration text, then the three common columns.
                    case "Deployments List":
                        dtResourceGroups.Columns.Add("Deployment Name", typeof(string));
                        dtResourceGroups.Columns.Add("Deployment Date", typeof(string));
                        dtResourceGroups.Columns.Add("Status", typeof(string));
                        dtResourceGroups.Columns.Add("Duration", typeof(string));
                        break;
                }

                //Common Columns for the all Tabs
                dtResourceGroups.Columns.Add("Resource Group Name", typeof(string));
                dtResourceGroups.Columns.Add("Subscription Name", typeof(string));
                dtResourceGroups.Columns.Add("Subscription Id", typeof(string));
            }
            catch (Exception ex)
            {
                // Adding a column name that already exists throws and lands here, so the columns
                // must be added to a freshly created table.
                LogService.WriteToLog(MODULE_NAME, "AddColumns", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// This async task method is used to enumerate Subscriptions
        /// and to process the generic data to be stored into the database.
        /// </summary>
        /// <returns></returns>
        public async Task Collect()
        {                          
            // A fresh table drops the columns of any earlier run; without it AddColumns would try
            // to add the same names again.
            dtResourceGroups = new DataTable();           
            await GetResourceGroupDetails();            
        }    

        /// <summary>
        /// This async task method is used to enumerate Subscriptions, the
        /// resource groups within them and to process the function call
        /// based on the report name of the tab and stores its data into
        /// the database. 
        /// </summary>
        /// <returns></returns>
        public async Task GetResourceGroupDetails()
        {
            SQLiteConnection sqliteCon = null;
            SqlConnection sqlCon = null;

            StringBuilder sbSQLQuery = new StringBuilder();

            bool bContinue = false;
            ResourceManagementClient objResourceManageClient = null;
            int nSessionIndex = 0;

            try
            {
                // Captured before anything else, so the timestamp marks the start of the run
                // rather than the moment of each insert.
                Generatedon = DateTime.Now;                

                #region Session Identifier generation

                // Example: if the query yields 4, this run's rows get session index 5, which keeps
                // each run distinguishable in the same table.
                nSessionIndex = this.GetMaxSessionIndex(this.DatabaseName, "SELECT MAX([Session Index]) FROM " + this.TableName);
                nSessionIndex = nSessionIndex + 1;
                this.SessionIndex = nSessionIndex;

                #endregion Session Identifier generation

                await DisplayStatus.AppendProgressStatus("", "Checking the database connection");
                // If neither backend is selected or opening fails, bContinue stays false. The
                // method then ends without adding columns or collecting anything, and the finally
                // block still runs.
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    bContinue = Common.OpenSQLiteConnection(this.DatabaseName, "GetResourceGroupDetails", out sqliteCon);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    bContinue = Common.OpenSQLConnection(this.DatabaseName, out sqlCon, "GetResourceGroupDetails");
                }

                if (bContinue)
                {
                    await DisplayStatus.AppendProgressStatus("", "Enumerating Subscription Details...");                 
                    // Columns are added only after the connection is open, on the table that
                    // Collect just created.
                    this.AddColumns();
                    
                    // One token is fetched per run and reused for every subscription, for both the
                    // resource client and the authorization clients.
                    string strAccessToken = await GetAccessToken(this.clientId, this.redirectClientUri, this.strTenantName, false);
                    string accessToken = strAccessToken;
                    // Keys are subscription ids and values are display names. They feed the client
                    // credentials and the Subscription Id and Subscription Name columns.
                    Dictionary<string, string> dicSubscriptions = await GetSubscriptions(accessToken);

                    foreach (var subscription in dicSubscriptions)
                    {
                        await DisplayStatus.AppendProgressStatus("", "Collecting resource groups for the " + subscription.Value + " Subscription");

                        // A new client per subscription binds its calls to that subscription id.
                        TokenCloudCredentials aadTokenCredentials = new TokenCloudCredentials(subscription.Key, accessToken);
                        objResourceManageClient = new ResourceManagementClient(aadTokenCredentials);

                        //Clear DataTable
                        dtResourceGroups.Rows.Clear();

                        // The previous subscription's rows have already been written by the loop
                        // below, so clearing first stops them from being inserted twice. It also
                        // limits the account-name merge in GetAdminPrivilegesAccount to this
                        // subscription. The report name is compared ignoring case here.
                        if (string.Equals(this.ReportName, "Administrative Account Privileges", StringComparison.InvariantCultureIgnoreCase))
                        {
                            await GetAdminPrivilegesAccount(accessToken, subscription, objResourceManageClient);
                        }
                        else
                        {
                            await GetResourceGroupList(objResourceManageClient, subscription);
                        }

                        //Storing of DataTable items into the Database.
                        foreach (DataRow objDR in dtResourceGroups.Rows)
                        {                         
                            // The query text is rebuilt for each row; the parameter names are the
                            // same for every row, but the bound values differ.
                            sbSQLQuery.Clear();
                           
                            // Example for the Resources List tab with seven columns: the statement
                            // becomes Insert Into T(fields,[Session Index],[Status Recorded as
                            // on]) Values (@p0,@p1,@p2,@p3,@p4,@p5,@p6,@SessionIndex,@RecordedOn).
                            sbSQLQuery.Append("Insert Into " + this.TableName + "(" + this.Fields + ",[Session Index],[Status Recorded as on]) Values (");

                            List<string> lstFieldValues = new List<string>();
                            string strSQLInsert = "";
                            foreach (var objField in objDR.ItemArray)
                            {                               
                                string strFieldValue = "";
                                // Null cells become empty strings, so every row parameter is bound
                                // as a string.
                                if (objField is DBNull)
                                {
                                    strFieldValue = "";
                                }
                                else
                                {
                                    strFieldValue = objField.ToString();
                                }

                                // The name comes from the list count before the value is added.
                                // Names therefore run @p0, @p1 and so on, in step with
                                // lstFieldValues, which ExecuteInsertQuery binds by the same
                                // index.
                                strSQLInsert += "@p" + lstFieldValues.Count + ",";
                                lstFieldValues.Add(strFieldValue);
                            }

                            // Removes the trailing comma left after the last @pN so the session
                            // and timestamp parameters can follow.
                            strSQLInsert = strSQLInsert.TrimEnd(new char[] { ',' });
                            sbSQLQuery.Append(strSQLInsert + ",@SessionIndex,@RecordedOn)");

                            // Each row is executed as its own statement. A failed insert is logged
                            // inside ExecuteInsertQuery, and the loop moves on to the next row.
                            this.ExecuteInsertQuery(sbSQLQuery.ToString(), lstFieldValues, nSessionIndex, sqliteCon, sqlCon);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception reaching here stops the remaining subscriptions; rows inserted
                // before it stay in the database.
                LogService.WriteToLog(MODULE_NAME, "GetResourceGroupDetails", new string[] { ex.Message });
            }
            finally
            {                 
                // The connection is closed according to the same backend setting that opened it,
                // whether or not collection succeeded.
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    Common.CloseSQLiteConnection(sqliteCon);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    Common.CloseSQLConnection(sqlCon);
                }
            }
        }

        /// <summary>
        /// Executes the given insert statement with its row values, session index
        /// and timestamp bound as parameters on the open backend connection.
        /// </summary>
        private void ExecuteInsertQuery(string strQuery, List<string> lstValues, int nSessionIndex, SQLiteConnection sqliteCon, SqlConnection sqlCon)
        {
            try
            {
                // Built from Generatedon rather than the current time, so every row of a run gets
                // the same text, in the same format as the deployment timestamps.
                string strRecordedOn = this.Generatedon.ToString("yyyy-MM-dd HH:mm:ss");
                // Both branches bind identical parameter names; only the command and connection
                // types differ.
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    using (SQLiteCommand cmd = new SQLiteCommand(strQuery, sqliteCon))
                    {
                        for (int i = 0; i < lstValues.Count; i++)
                        {
                            // Index i must match the @pi name generated in GetResourceGroupDetails
                            // for the same cell.
                            cmd.Parameters.AddWithValue("@p" + i, lstValues[i]);
                        }
                        cmd.Parameters.AddWithValue("@SessionIndex", nSessionIndex);
                        cmd.Parameters.AddWithValue("@RecordedOn", strRecordedOn);
                        cmd.ExecuteNonQuery();
                    }
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    using (SqlCommand cmd = new SqlCommand(strQuery, sqlCon))
                    {
                        for (int i = 0; i < lstValues.Count; i++)
                        {
                            cmd.Parameters.AddWithValue("@p" + i, lstValues[i]);
                        }
                        cmd.Parameters.AddWithValue("@SessionIndex", nSessionIndex);
                        cmd.Parameters.AddWithValue("@RecordedOn", strRecordedOn);
                        cmd.ExecuteNonQuery();
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures are logged under the GetResourceGroupDetails label, so insert errors
                // appear under the caller's name in the log.
                LogService.WriteToLog(MODULE_NAME, "GetResourceGroupDetails", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// This async task method is used to process the report tab's details
        /// "Administrative Account Privileges" for each resource in the resource group
        /// and sets the DataRow item to the DataTable. 
        /// </summary>
        /// <param name="accessToken">string data type Object</param>
        /// <param name="subscription">Key Value Pair Object, contains subcription id and name.</param>
        /// <param name="objResourceMangClient">Resource Managemnet Client Object</param>
        /// <returns></returns>
        private async Task GetAdminPrivilegesAccount(string accessToken, KeyValuePair<string, string> subscription, ResourceManagementClient objResourceMangClient)
        {
            try
            {
               // Role assignments must be loaded before the resources are walked, because each
               // resource is matched against subscriptionRoleAssignments. SetRoleAssignment creates a
               // new list first, so after a failure subscriptionRoleAssignments holds at most this
               // subscription's partial data.
               await SetRoleAssignment(subscription.Key, accessToken);
               // Definitions are loaded into lstRoleDefinitions for the same subscription. The
               // Directory Role text written below comes from GetDirectoryRolesName instead.
               await SetRoleDefinitions(subscription.Key, accessToken);

               // An empty link means the first page is requested. The loop then follows NextLink
               // until it is null or empty.
               string strNextPageLink = "";

               do
               {
                   ResourceListResult objResourceListRes;

                   if (strNextPageLink != "")
                   {
                       objResourceListRes = await objResourceMangClient.Resources.ListNextAsync(strNextPageLink);
                   }
                   else
                   {
                       // Passing null sets no resource-group filter, unlike GetResourcesDetails,
                       // which sets ResourceGroupName.
                       objResourceListRes = await objResourceMangClient.Resources.ListAsync(null);
                   }

                   foreach (var objResources in objResourceListRes.Resources)
                   {
                       List<RoleAssignment> lstRoleAssignment = new List<RoleAssignment>();
                       // An assignment applies when its scope equals the resource id or is a path
                       // prefix of it. Example: scope /subscriptions/S/resourceGroups/rg1 matches
                       // /subscriptions/S/resourceGroups/rg1/providers/X/y but not an id under
                       // rg10, because the prefix must end with a slash. A subscription-scope
                       // assignment matches every resource listed under it.
                       lstRoleAssignment = subscriptionRoleAssignments.FindAll(p => objResources.Id.Equals(p.Properties.Scope, StringComparison.OrdinalIgnoreCase) || objResources.Id.StartsWith(p.Properties.Scope.TrimEnd('/') + "/", StringComparison.OrdinalIgnoreCase));

                       foreach (var objRA in lstRoleAssignment)
                       {
                           // Item1 is used as the account name and Item2 as its type. Only the
                           // type "User" goes on to a role lookup, so other principal types
                           // produce no rows.
                           Tuple<string, string> UserOrGroup = await GetobjectNameFromId(this.clientId, this.redirectClientUri, this.strTenantName, objRA.Properties.PrincipalId);
                           if (UserOrGroup.Item2 == "User")
                           {
                               string strRoleDefinition = await GetDirectoryRolesName(this.clientId, this.redirectClientUri, this.strTenantName, objRA.Properties.PrincipalId);

                               // Users for whom no role name comes back are skipped.
                               if (!string.IsNullOrEmpty(strRoleDefinition))
                               {
                                   // Single quotes are doubled for the DataTable.Select
                                   // expression, so a'b becomes [Account Name] = 'a''b'. A null
                                   // name becomes an empty string.
                                   string strFilterCriteria = "[Account Name] = '" + (UserOrGroup.Item1 ?? "").Replace("'", "''") + "'";
                                   DataRow dRow = null;
                                   try
                                   {
                                       // The lookup is skipped on an empty table. A Select failure
                                       // is logged and treated as no match, so a new row is added.
                                       if (dtResourceGroups.Rows.Count > 0)
                                       {
                                           var data = dtResourceGroups.Select(strFilterCriteria);
                                           dRow = data.FirstOrDefault(); 
                                       }                                      
                                   }
                                   catch (Exception ex)
                                   {
                                       LogService.WriteToLog(MODULE_NAME, "GetAdminPrivilegesAccount-InnerTrycatch", new string[] { ex.Message });
                                   }

                                   // Keeps one row per account name per subscription. A later
                                   // resource for the same account is appended to Resource Name,
                                   // giving text such as vm1,disk1, while Directory Role and
                                   // Resource Group Name keep the values from the first resource.
                                   if (dRow != null)
                                   {
                                       string strResName = dRow["Resource Name"].ToString();
                                       dRow["Resource Name"] = strResName + "," + objResources.Name;
                                   }
                                   else
                                   {
                                       DataRow objDR = dtResourceGroups.NewRow();
                                       objDR["Account Name"] = UserOrGroup.Item1;
                                       objDR["Account Type"] = UserOrGroup.Item2;
                                       objDR["Directory Role"] = strRoleDefinition;
                                       objDR["Resource Name"] = objResources.Name;
                                       string strResProperty = "";
                                       // GetDetailsFromID is given the "resourceGroups" segment
                                       // name and the resource id; its result fills the Resource
                                       // Group Name column.
                                       strResProperty = this.GetDetailsFromID("resourceGroups", objResources.Id);
                                       objDR["Resource Group Name"] = strResProperty;
                                       objDR["Subscription Name"] = subscription.Value;
                                       objDR["Subscription Id"] = subscription.Key;

                                       dtResourceGroups.Rows.Add(objDR);
                                   }
                               }
                           }
                       }
                   }

                   // A null or empty NextLink ends the loop after this page.
                   strNextPageLink = objResourceListRes.NextLink;
               }
               while (!string.IsNullOrEmpty(strNextPageLink));
            }
            catch (Exception ex)
            {
                // Any failure, including one in the account or role lookups, ends collection for
                // this subscription. Rows added so far are still inserted by the caller.
                LogService.WriteToLog(MODULE_NAME, "GetAdminPrivilegesAccount", new string[] { ex.Message });
            }
        }



        /// <summary>
        /// This async task method is used to enumerate retrieve the resource group list
        /// for the given Subscription, and to process the method calls based on the report
        /// name of the tab to fetch the related data.
        /// </summary>
        /// <param name="objResourceManageClient">Resource Management Client Object</param>
        /// <param name="subscription">Key Value Pair Object, contains subcription id and name.</param>
        /// <returns></returns>
        private async Task GetResourceGroupList(ResourceManagementClient objResourceManageClient, KeyValuePair<string, string> subscription)
        {
            try
            {
                // This is a synchronous call inside an async method. Later pages of resource
                // groups are followed through NextLink.
                ResourceGroupListResult objResourceGroupListRes = objResourceManageClient.ResourceGroups.List(null);
                // All pages are gathered into one list before any group is processed.
                var lstResourceGroups = objResourceGroupListRes.ResourceGroups.ToList();
                while (!string.IsNullOrEmpty(objResourceGroupListRes.NextLink))
                {
                    objResourceGroupListRes = await objResourceManageClient.ResourceGroups.ListNextAsync(objResourceGroupListRes.NextLink);
                    lstResourceGroups.AddRange(objResourceGroupListRes.ResourceGroups);
                }
                foreach (var objResourceGroup in lstResourceGroups)
                {
                    // Cancellation is checked here, between resource groups. Breaking leaves
                    // earlier groups' rows in the table, and the caller still inserts them before
                    // moving on to the next subscription.
                    if (DisplayStatus.IsCanceled)
                    {
                        break;
                    }

                    string strRGName = objResourceGroup.Name;
                    string strRGLocation = objResourceGroup.Location;
                    string strRGId = objResourceGroup.Id;

                    //Adding resourcegroup information to the object
                    VMClassicDetails objClassicDetails = new VMClassicDetails();
                    // The object only carries the group and subscription values to the detail
                    // methods, which copy them into each row.
                    objClassicDetails.ResourceGroupName = strRGName;
                    objClassicDetails.subscriptionId = subscription.Key;
                    objClassicDetails.subscriptionName = subscription.Value;
                    objClassicDetails.ResourceGroupLocation = strRGLocation;
                    objClassicDetails.ResourceGroupId = strRGId;

                    // Any other report name lists the groups but adds no rows.
                    if (string.Equals(this.ReportName, "Resources List", StringComparison.InvariantCultureIgnoreCase))
                    {
                        await DisplayStatus.AppendProgressStatus("", "Collecting resources details from the " + strRGName + " resource group");

                        // A failure inside a detail method is logged there, so this loop carries
                        // on with the next group.
                        await GetResourcesDetails(objResourceManageClient, objClassicDetails);
                    }
                    else if (string.Equals(this.ReportName, "Deployments List", StringComparison.InvariantCultureIgnoreCase))
                    {
                        await DisplayStatus.AppendProgressStatus("", "Collecting deployments details from the " + strRGName + " resource group");

                        await GetDeploymentDetails(objResourceManageClient, objClassicDetails);
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetResourceGroupList", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// This async task method is used to process the report tab's details
        /// "Resources List" for each resource in the resource group and sets the
        /// DataRow item to the DataTable. 
        /// </summary>
        /// <param name="objResourceManageClient">Resource Management Client Object</param>
        /// <param name="objClassicDetails">VM Classic Details Object</param>
        /// <returns></returns>
        private async Task GetResourcesDetails(ResourceManagementClient objResourceManageClient, VMClassicDetails objClassicDetails)
        {
            try
            {
                string strResName = "";
                string strLocation = "";
                string strResType = "";
                string strNextPageLink = "";

                // Setting ResourceGroupName limits the listing to this group; later pages come
                // from NextLink.
                ResourceListParameters objResParameters = new ResourceListParameters();
                objResParameters.ResourceGroupName = objClassicDetails.ResourceGroupName;
                do
                {
                    ResourceListResult objResourceListRes;
                    if (strNextPageLink != "")
                    {
                        objResourceListRes = await objResourceManageClient.Resources.ListNextAsync(strNextPageLink);
                    }
                    else
                    {
                        objResourceListRes = await objResourceManageClient.Resources.ListAsync(objResParameters);
                    }                    

                    foreach (GenericResourceExtended objResource in objResourceListRes.Resources)
                    {
                        strLocation = objResource.Location;
                        strResName = objResource.Name;
                        strResType = objResource.Type;

                        // Values are positional and must stay in the Resources List column order
                        // set in AddColumns: name, type, id, location, then the three common
                        // columns.
                        dtResourceGroups.Rows.Add(

                            strResName,
                            strResType,
                            objResource.Id,
                            strLocation,
                            objClassicDetails.ResourceGroupName,
                            objClassicDetails.subscriptionName,
                            objClassicDetails.subscriptionId);
                    }

                    strNextPageLink = objResourceListRes.NextLink;
                }
                while (!string.IsNullOrEmpty(strNextPageLink));
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetResourcesDetails", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// This async task method is used to process the report tab's details
        /// "Deployment List" for each resource in the resource group and sets the
        /// DataRow item to the DataTable. 
        /// </summary>
        /// <param name="objResourceManageClient">Resource Management Client Object</param>
        /// <param name="objClassicDetails">VM Classic Details Object</param>
        /// <returns></returns>
        private async Task GetDeploymentDetails(ResourceManagementClient objResourceManageClient, VMClassicDetails objClassicDetails)
        {
            try
            {
                string strDeploymentName = "";
                string strTimeStamp = "";
                string strStatus = "";
                string strDuration = "";
                string strNextPageLink = "";                

                do
                {
                    DeploymentListResult objDeploymentListRes=null;

                    if(strNextPageLink!="")
                    { 
                        objDeploymentListRes= await objResourceManageClient.Deployments.ListNextAsync(strNextPageLink);
                    }
                    else
                    { 
                        // Only the first request names the resource group; later pages are fetched
                        // by link.
                        objDeploymentListRes = await objResourceManageClient.Deployments.ListAsync(objClassicDetails.ResourceGroupName, null, CancellationToken.None);
                    }

                    foreach (DeploymentExtended objDeployment in objDeploymentListRes.Deployments)
                    {
                        // Duration and Timestamp are turned into text because every column is a
                        // string. The timestamp uses the same format as the recorded-on value.
                        strDuration = objDeployment.Properties.Duration.ToString();
                        strTimeStamp = objDeployment.Properties.Timestamp.ToString("yyyy-MM-dd HH:mm:ss");
                        strDeploymentName = objDeployment.Name;
                        strStatus = objDeployment.Properties.ProvisioningState;

                        // The order matches the Deployments List columns: name, date, status,
                        // duration, then the three common columns.
                        dtResourceGroups.Rows.Add(
                                strDeploymentName,
                                strTimeStamp,
                                strStatus,
                                strDuration,
                                objClassicDetails.ResourceGroupName,
                                objClassicDetails.subscriptionName,
                                objClassicDetails.subscriptionId);
                    }

                    strNextPageLink = objDeploymentListRes.NextLink;
                }
                while (!string.IsNullOrEmpty(strNextPageLink));
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GetDeploymentDetails", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// This async task method is used to fetch the role assignment
        /// for the given subscription.
        /// </summary>
        /// <param name="subscriptionId">string data type object</param>
        /// <param name="accessToken">string data type object</param>
        /// <returns></returns>
        private async Task SetRoleAssignment(string subscriptionId, string accessToken)
        {          
            try
            {
                subscriptionRoleAssignments = new List<RoleAssignment>();

                // The token is wrapped as a bearer credential, and setting SubscriptionId binds
                // the list call to that subscription.
                TokenCredentials credential = new TokenCredentials(accessToken);
                AuthorizationManagementClient authClient = new AuthorizationManagementClient(credential);
                authClient.SubscriptionId = subscriptionId;

                var response = await authClient.RoleAssignments.ListWithHttpMessagesAsync();
                subscriptionRoleAssignments.AddRange(response.Body);

                // Follows NextPageLink until it is empty, so subscriptionRoleAssignments holds every
                // page of assignments.
                while (!string.IsNullOrEmpty(response.Body.NextPageLink))
                {
                    response = await authClient.RoleAssignments.ListNextWithHttpMessagesAsync(response.Body.NextPageLink);
                    subscriptionRoleAssignments.AddRange(response.Body);
                }
            }
            catch (Exception ex)
            {
                // Logged under the GetRoleAssignment label. GetAdminPrivilegesAccount continues
                // after this, matching resources against whatever was read.
                LogService.WriteToLog(MODULE_NAME, "GetRoleAssignment", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// This async task method is used to fetch the role definitions
        /// for the given subscription.
        /// </summary>
        /// <param name="subscriptionId">string data type object</param>
        /// <param name="accessToken">string data type object</param>
        /// <returns></returns>
        private async Task SetRoleDefinitions(string subscriptionId, string accessToken)
        {
            try
            {
                // Replaced on each call, like the assignment list, so a failure leaves only this
                // subscription's entries read so far.
                lstRoleDefinitions = new List<RoleDefinition>();

                TokenCredentials credential = new TokenCredentials(accessToken);
                AuthorizationManagementClient authClient = new AuthorizationManagementClient(credential);
                authClient.SubscriptionId = subscriptionId;

                // Definitions are listed at the subscription scope, built as /subscriptions/ plus
                // the id.
                var response = await authClient.RoleDefinitions.ListWithHttpMessagesAsync("/subscriptions/" + subscriptionId);
                lstRoleDefinitions.AddRange(response.Body);

                // Later pages are read until NextPageLink is empty, each appended to the same
                // list.
                while (!string.IsNullOrEmpty(response.Body.NextPageLink))
                {
                    response = await authClient.RoleDefinitions.ListNextWithHttpMessagesAsync(response.Body.NextPageLink);
                    lstRoleDefinitions.AddRange(response.Body);
                }
            }
            catch (Exception ex)
            {
                // Because the failure is caught here, GetAdminPrivilegesAccount still goes on to
                // walk the resources.
                LogService.WriteToLog(MODULE_NAME, "GetRoleDefinitions", new string[] { ex.Message });
            }
        }
    }
}
