/*
 * Provides derived classes with shared helpers for two jobs: reading Azure and directory data, and
 * writing it to a local store. On the Azure side, a bearer token is taken from a per-tenant file
 * cache without prompting. That token is then used to list subscriptions or to page through the
 * Graph directory for users, groups, service principals and role memberships. On the database
 * side, each helper switches on the configured back end, SQLite or SQL Server, and passes
 * connections around as plain objects. Callers open a connection with GetObjectofDatabase, run
 * queries or reads on it, and close it with ExecuteDisposeQuery, in the order ZapQuery follows.
 * Most methods catch their own exceptions, log the message and return an empty, false, zero or
 * null result instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.Azure;
using Microsoft.IdentityModel.Clients.ActiveDirectory;
using Microsoft.WindowsAzure.Management;
using Microsoft.Azure.Management.Compute;
using Microsoft.WindowsAzure.Management.Compute;
using Microsoft.Azure.Management.Network;
using Microsoft.WindowsAzure.Management.Compute.Models;
using Microsoft.Azure.Management.Resources;
using System.Net.Http;
using Microsoft.Azure.Management.Resources.Models;
using Newtonsoft.Json;
using Microsoft.Rest;
using System.Net.Http.Headers;
using System.IO;
using System.Threading;
using Microsoft.Azure.Insights;
using Microsoft.Azure.Management.Compute.Models;
using Microsoft.Azure.Management.Network.Models;
using Microsoft.Azure.Management.Storage;
using Microsoft.Azure.Management.Storage.Models;
using Microsoft.WindowsAzure.Management.Storage;
using Microsoft.WindowsAzure.Management.Network;
using Microsoft.WindowsAzure.Management.Sql;
using Microsoft.WindowsAzure.Management.Storage.Models;
using System.Data.SqlClient;
using Pelvera.Enterprise.Services.Logging;
using System.Data.SQLite;
using WAM = Microsoft.Azure.Management;
using Microsoft.Azure.Management.Authorization;
using Microsoft.Azure.Subscriptions;
using Microsoft.Azure.Subscriptions.Models;
using RestSharp.Serializers;
using Microsoft.Azure.ActiveDirectory.GraphClient;
using RestSharp;
using System.Data.Sql;
using System.Data;
using Microsoft.Azure.ActiveDirectory.GraphClient.Extensions;



namespace Azure_Management_Suite_Collection
{
    /// <summary>
    /// Abstract, so these helpers are reached only through derived classes; apart from constants it
    /// holds no instance state, and its database helpers depend on the shared back-end setting read
    /// from the common settings class.
    /// </summary>
    public abstract class CommonClass
    {
        /// <summary>
        /// Natural Delimiter internally used by Stored Procedure
        /// </summary>
        protected const string NaturalDelimiter = ",";

        /// <summary>
        /// Column list of the session index and the recorded time
        /// </summary>
        internal const string sIndexNRecordedTime = "[Session Index],[Status Recorded as on]";

        #region Commonclass


        #region button_ClickMethods

        /// <summary>
        /// This function escapes single quotes and wraps the value in quotes for database insertion
        /// </summary>
        /// <param name="sParam"></param>
        /// <returns></returns>
        internal string ReplaceQuoteSqlite(string sParam)
        {
            // Doubling each single quote is the SQL escape for a quote inside a literal, so
            // O'Brien comes out as 'O''Brien' once wrapped below.
            if (sParam != null && sParam.Contains('\'') == true)
            {
                sParam = sParam.Replace("'", "''");
            }
            // A null input skips the check and concatenates as empty, giving the literal ''; the
            // result already carries its quotes, so callers must not add their own around it.
            return "'" + sParam + "'";
        }


        /// <summary>
        /// This function Retrive the Access Token Key
        /// </summary>
        /// <param name="ClientId"></param>
        /// <param name="RedirectURI"></param>
        /// <param name="Tenantname"></param>
        /// <param name="IsGraph"></param>
        /// <returns></returns>
        internal async Task<string> GetAccessToken(string ClientId, Uri redirectURI, string Tenantname, bool IsGraph = false)
        {
            string sAccesskey = "";
            string tokenpath = "";
            // The token is valid only for the resource it was requested for, so this default suits
            // the classic management APIs and Graph calls must set IsGraph.
            string resourceURI = "https://management.core.windows.net/";
            try
            {
                // Switching the resource here is what lets the Graph helpers below reuse this
                // method through their token delegate.
                if (IsGraph) { resourceURI = "https://graph.windows.net"; }


                // Each tenant gets its own cache file named after the tenant under the product's
                // Token folder, so cached tokens from different tenants stay apart.
                tokenpath = Azure_Management_Suite_Common.Product.CurrentPath("Token", true) + "\\" + Tenantname + ".dat";

                string authority = AzureSdkStandIn.Endpoints.Authority(Tenantname);
                // The file cache passed in is where earlier sign-ins were stored; without a cached
                // entry for this tenant the silent request below has nothing to use.
                var authContext = new AuthenticationContext(authority, false, new Azure_Management_Suite_Common.FileCache(tokenpath));

                // PromptBehavior.Never shows no sign-in window, so the token must come from the
                // cache or a silent refresh; otherwise the call throws and the method returns the
                // empty string.
                AuthenticationResult token = await authContext.AcquireTokenAsync(resourceURI, ClientId, redirectURI, new PlatformParameters(PromptBehavior.Never));
                sAccesskey = token.AccessToken;
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("CommonClass", "GetAccessToken", ex.Message);
            }
            // Callers must treat "" as no token, because every failure path ends here with the
            // initial empty value.
            return sAccesskey;
        }

        /// <summary>
        /// Lists subscriptions visible to a management token as subscription id mapped to display
        /// name.
        /// </summary>
        internal async Task<Dictionary<string, string>> GetSubscriptions(string accessToken)
        {

            Dictionary<string, string> Subscriptions = new Dictionary<string, string>();
            TokenCloudCredentials tokenCredential = null; SubscriptionClient subscriptionClient = null;
            SubscriptionListResult subscriptionListResult = null;
            try
            {
                // A default token never signals cancellation; it only fills the ListAsync
                // parameter.
                var cancellationToken = new System.Threading.CancellationToken();

                tokenCredential = new TokenCloudCredentials(accessToken);
                // The subscription client authenticates every request with the bearer token
                // wrapped on the line above.
                subscriptionClient = new SubscriptionClient(tokenCredential);
                subscriptionListResult = await subscriptionClient.Subscriptions.ListAsync(cancellationToken);
                foreach (Subscription Sub in subscriptionListResult.Subscriptions)
                {
                    // The count test admits only the first listed subscription: after one entry
                    // every later one is skipped, so the result holds at most one pair and Add
                    // never meets a duplicate key.
                    if (Subscriptions.Count != 1) { Subscriptions.Add(Sub.SubscriptionId, Sub.DisplayName); }
                }
            }
            catch (Exception ex) { LogService.WriteToLog("Common_Class", "GetSubscriptions", ex.Message); }
            // A failure before the loop returns the dictionary empty, which callers cannot tell
            // apart from a token with no subscriptions.
            return Subscriptions;

        }

        /// <summary>
        /// This function returns the path segment that follows the given key in a resource id
        /// </summary>
        /// <param name="key"></param>
        /// <param name="resourceId"></param>
        /// <returns></returns>
        internal string GetDetailsFromID(string key, string resourceId)
        {
            string value = "";
            string idPart = "";
            try
            {
                // Example: key "resourceGroups" on
                // "/subscriptions/s1/resourceGroups/rg1/providers/x" is cut to
                // "resourceGroups/rg1/providers/x", loses "resourceGroups/" to leave
                // "rg1/providers/x", and yields "rg1".
                idPart = resourceId;
                // IndexOf is case-sensitive and finds the first match; when the key is absent it
                // returns -1, Substring throws, and the catch leaves the result as "".
                idPart = idPart.Substring(idPart.IndexOf(key));
                idPart = idPart.Replace(key + "/", "");
                string[] parts = idPart.Split(new char[] { '/' });
                if (parts != null)
                {
                    // Split always returns at least one element, so parts[0] exists even when
                    // nothing follows the key.
                    value = parts[0].ToString();
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("CommonClass", "GetDetailsFromID", ex.Message);
            }
            return value;
        }

        /// <summary>
        /// Resolves a directory object id to its display name and kind by trying it as a user, then
        /// a group, then a service principal.
        /// </summary>
        internal async Task<Tuple<string, string>> GetobjectNameFromId(string clientId, Uri redirectURI, string strTenantName, string objectId)
        {
            // Resolving the tenant name against the Graph root gives the root followed by
            // /tenantname, the tenant-scoped base address the directory client expects.
            Uri graphURI = new Uri("https://graph.windows.net"); Uri tenantURI = new Uri(graphURI, strTenantName);
            // The client calls this delegate whenever it needs a token, and each call goes through
            // GetAccessToken with IsGraph set so the token is issued for Graph.
            ActiveDirectoryClient activeDirectoryClient = new ActiveDirectoryClient(tenantURI, async () => await GetAccessToken(clientId, redirectURI, strTenantName, true));
            try
            {
                // A lookup of the wrong kind throws; the exception is logged and control falls
                // through to the next kind, so the first kind that resolves wins.
                IUserFetcher userFetcher = activeDirectoryClient.Users.GetByObjectId(objectId);
                IUser user = await userFetcher.ExecuteAsync();
                // The second item labels the kind found: "User", "Group" or "Service Principal".
                return Tuple.Create(user.DisplayName, "User");
            }
            catch (Exception ex) { LogService.WriteToLog("CommonClass", "GetobjectNameFromId", ex.Message); }
            try
            {
                IGroupFetcher groupFetcher = activeDirectoryClient.Groups.GetByObjectId(objectId);
                IGroup group = await groupFetcher.ExecuteAsync();
                return Tuple.Create(group.DisplayName, "Group");
            }
            catch (Exception ex) { LogService.WriteToLog("CommonClass", "GetobjectNameFromId", ex.Message); }
            try
            {
                IServicePrincipalFetcher spFetcher = activeDirectoryClient.ServicePrincipals.GetByObjectId(objectId);
                IServicePrincipal spObject = await spFetcher.ExecuteAsync();
                return Tuple.Create(spObject.DisplayName, "Service Principal");
            }
            catch (Exception ex) { LogService.WriteToLog("CommonClass", "GetobjectNameFromId", ex.Message); }
            // Null means none of the three lookups succeeded, so callers must check for it before
            // reading the tuple.
            return null;
        }

        /// <summary>
        /// Returns the names of directory roles the object belongs to whose names contain "Admin",
        /// joined with commas.
        /// </summary>
        internal async Task<string> GetDirectoryRolesName(string clientId, Uri redirectURI, string strTenantName, string objectId)
        {
            string roles = "";
            try
            {
                Uri graphURI = new Uri("https://graph.windows.net"); Uri tenantURI = new Uri(graphURI, strTenantName);
                ActiveDirectoryClient activeDirectoryClient = new ActiveDirectoryClient(tenantURI, async () => await GetAccessToken(clientId, redirectURI, strTenantName, true));
                // MemberOf mixes groups and directory roles; only the current page is read below,
                // so memberships beyond the first page are not included.
                IPagedCollection<IDirectoryObject> groups = await activeDirectoryClient.DirectoryObjects.GetByObjectId(objectId).MemberOf.ExecuteAsync();

                foreach (IDirectoryObject group in groups.CurrentPage)
                {
                    // The exact type test keeps directory roles and skips groups and any other
                    // object kind.
                    if (group.GetType() == typeof(DirectoryRole))
                    {
                        DirectoryRole role = group as DirectoryRole;
                        // The match is case-sensitive; for roles "Global Administrator" and
                        // "Directory Readers" only the first passes, building "Global
                        // Administrator,".
                        if (role.DisplayName.Contains("Admin")) { roles = roles + role.DisplayName + ","; }
                    }
                }
            }
            catch (Exception ex) { LogService.WriteToLog("CommonClass", "GetDirectoryRolesName", ex.Message); }
            // Trimming the trailing comma turns that example into "Global Administrator"; with no
            // match, or on failure, the result is "".
            return roles.TrimEnd(',');
        }

        /// <summary>
        /// Returns each user in the tenant as an object id and display name pair, reading every
        /// page.
        /// </summary>
        internal async Task<List<KeyValuePair<string, string>>> GetUsers(string clientId, Uri redirectURI, string strTenantName)
        {
            Uri graphURI = new Uri("https://graph.windows.net"); Uri tenantURI = new Uri(graphURI, strTenantName);
            ActiveDirectoryClient activeDirectoryClient = new ActiveDirectoryClient(tenantURI, async () => await GetAccessToken(clientId, redirectURI, strTenantName, true));

            List<KeyValuePair<string, string>> users = new List<KeyValuePair<string, string>>();
            try
            {
                IPagedCollection<IUser> pagedUsers = await activeDirectoryClient.Users.ExecuteAsync();

                bool morePages;
                // The do-while processes the page already fetched before MorePagesAvailable is
                // checked, then requests the next page only when one exists.
                do
                {
                    foreach (IUser user in pagedUsers.CurrentPage) { users.Add(new KeyValuePair<string, string>(user.ObjectId, user.DisplayName)); }
                    morePages = pagedUsers.MorePagesAvailable;
                    if (morePages) { pagedUsers = await pagedUsers.GetNextPageAsync(); }
                }
                while (morePages);
            }
            catch (Exception ex) { LogService.WriteToLog("CommonClass", "GetUsers", ex.Message); }
            // If a page request fails, pairs from earlier pages are still returned, so a short
            // list does not prove the directory is small.
            return users;
        }

        /// <summary>
        /// Pages through the tenant's groups in the same way as GetUsers, pairing object id with
        /// display name.
        /// </summary>
        internal async Task<List<KeyValuePair<string, string>>> GetGroups(string clientId, Uri redirectURI, string strTenantName)
        {
            Uri graphURI = new Uri("https://graph.windows.net"); Uri tenantURI = new Uri(graphURI, strTenantName);
            ActiveDirectoryClient activeDirectoryClient = new ActiveDirectoryClient(tenantURI, async () => await GetAccessToken(clientId, redirectURI, strTenantName, true));

            List<KeyValuePair<string, string>> groups = new List<KeyValuePair<string, string>>();
            try
            {
                IPagedCollection<IGroup> pagedGroups = await activeDirectoryClient.Groups.ExecuteAsync();

                bool morePages;
                do
                {
                    foreach (IGroup group in pagedGroups.CurrentPage)
                    { groups.Add(new KeyValuePair<string, string>(group.ObjectId, group.DisplayName)); }
                    morePages = pagedGroups.MorePagesAvailable;
                    if (morePages) { pagedGroups = await pagedGroups.GetNextPageAsync(); }
                }
                while (morePages);
            }
            catch (Exception ex) { LogService.WriteToLog("CommonClass", "GetGroups", ex.Message); }
            // As with GetUsers, a failure partway through returns the groups gathered up to that
            // point.
            return groups;
        }

        /// <summary>
        /// Uses the same paging pattern as GetUsers and GetGroups, applied to service principals.
        /// </summary>
        internal async Task<List<KeyValuePair<string, string>>> GetServicePrincipals(string clientId, Uri redirectURI, string strTenantName)
        {
            Uri graphURI = new Uri("https://graph.windows.net"); Uri tenantURI = new Uri(graphURI, strTenantName);
            ActiveDirectoryClient activeDirectoryClient = new ActiveDirectoryClient(tenantURI, async () => await GetAccessToken(clientId, redirectURI, strTenantName, true));

            List<KeyValuePair<string, string>> sps = new List<KeyValuePair<string, string>>();
            try
            {
                // Pages through the directory's service principals and returns their object ids,
                // the principal ids role assignments take, and display names.
                IPagedCollection<IServicePrincipal> pagedApplications = await activeDirectoryClient.ServicePrincipals.ExecuteAsync();

                bool morePages;
                do
                {
                    foreach (IServicePrincipal application in pagedApplications.CurrentPage)
                    { sps.Add(new KeyValuePair<string, string>(application.ObjectId, application.DisplayName)); }
                    morePages = pagedApplications.MorePagesAvailable;
                    if (morePages) { pagedApplications = await pagedApplications.GetNextPageAsync(); }
                }
                while (morePages);
            }
            catch (Exception ex) { LogService.WriteToLog("CommonClass", "GetGroups", ex.Message); }
            // Partial results are returned on failure, as in the other paging helpers.
            return sps;
        }

        /// <summary>
        /// Gets a Graph token with an application's own client credential, for a fixed tenant,
        /// instead of a user's cached sign-in.
        /// </summary>
        public async Task<string> GetAccessToken()
        {
            string sAccesskey = "";

            try
            {
                ClientCredential clientCred = new ClientCredential("<application-id>", "<application-key>");
                HttpClient httpClient = new HttpClient();
                var authContext = new AuthenticationContext(AzureSdkStandIn.Endpoints.Authority("PELVERA.onmicrosoft.com"), false);

                // The client-credential flow needs no user and no cache file; the token is issued
                // for Graph, so it will not work against the management endpoint.
                AuthenticationResult token = await authContext.AcquireTokenAsync("https://graph.windows.net/", clientCred);
                httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", token.AccessToken);
                sAccesskey = token.AccessToken.ToString();

            }
            catch (Exception ex)
            {
                LogService.WriteToLog("", "", ex.Message);
            }
            // Returns the empty string on failure, like the user-based overload.
            return sAccesskey;
        }

        #endregion




        #region ExecuteQueries




        /// <summary>
        /// This function return the Max Session Index of the the table
        /// </summary>
        /// <param name="databaseName"></param>
        /// <param name="strQuery"></param>
        /// <returns></returns>
        internal int GetMaxSessionIndex(string databaseName, string strQuery)
        {
            // Stays 0 when the query returns no rows, only nulls, or fails, so 0 stands for no
            // session recorded yet.
            int maxIndex = 0; DataSet objDataSet = null; SqlConnection objSQLConnection = null; SQLiteConnection objSQLiteConnection = null;

            SqlDataAdapter objSQLDataAdapter = null; SQLiteDataAdapter objSQliteAdapter = null;


            try
            {
                // When neither back-end option is set, no data set is built, the Rows access below
                // throws, and the catch returns 0.
                if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQLite)
                {
                    Azure_Management_Suite_Common.Common.OpenSQLiteConnection(databaseName, "GetMaxSessionIndex", out objSQLiteConnection);
                    objSQliteAdapter = new SQLiteDataAdapter(strQuery, objSQLiteConnection);
                    objDataSet = new DataSet();
                    objSQliteAdapter.Fill(objDataSet, "ResultTable"); // Fill data into dataset
                }
                else if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQL)
                {
                    Azure_Management_Suite_Common.Common.OpenSQLConnection(databaseName, out objSQLConnection, "GetMaxSessionIndex");
                    objSQLDataAdapter = new SqlDataAdapter(strQuery, objSQLConnection);
                    objDataSet = new DataSet();
                    objSQLDataAdapter.Fill(objDataSet, "ResultTable"); // Fill data into dataset
                }

                // Every cell of every row is visited and each non-null value overwrites maxIndex,
                // so the result is the last non-null cell read; a query such as SELECT MAX(...)
                // yields one cell, and that cell becomes the result.
                if (objDataSet.Tables["ResultTable"].Rows.Count > 0)
                {
                    foreach (DataRow item in objDataSet.Tables["ResultTable"].Rows)
                    {
                        foreach (object data in item.ItemArray)
                        {
                            if (!(data is System.DBNull))
                            {
                                // int.Parse throws on a value that is not a whole number, such as
                                // 3.5; the catch then returns whatever was parsed before it, or 0.
                                maxIndex = int.Parse(data.ToString());
                            }
                        }
                    }
                }

            }

            catch (Exception ex)
            {
                LogService.WriteToLog("CommonClass", "GetMaxSessionIndex", ex.Message);

            }
            return maxIndex;
        }


        /// <summary>
        /// This function checks whether a record previously exists
        /// </summary>
        /// <param name="strQuery"></param>
        /// <param name="sqlConnection"></param>
        /// <param name="sqliteConnection"></param>
        /// <returns></returns>
        internal bool IsExist(string strQuery, SqlConnection sqlConnection, SQLiteConnection sqliteConnection)
        {
            SQLiteCommand objSqliteCommand = null;
            SqlCommand objSqlCommand = null;
            SqlDataReader objSQLReader = null;
            SQLiteDataReader objSQliteReader = null;
            // True only when the query yields at least one row; no row, an unknown back end or a
            // failed query all give false.
            bool bIsExist = false;
            try
            {
                if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQLite)
                {
                    // The caller owns the connection, which must already be open; this overload
                    // neither opens nor closes it.
                    objSqliteCommand = new SQLiteCommand(strQuery, sqliteConnection);
                    objSQliteReader = objSqliteCommand.ExecuteReader();
                    if (objSQliteReader.HasRows) { bIsExist = true; }
                }

                else if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQL)
                {
                    // Only the connection matching the back end is used, so the other argument may
                    // be null.
                    objSqlCommand = new SqlCommand(strQuery, sqlConnection);
                    objSQLReader = objSqlCommand.ExecuteReader();
                    if (objSQLReader.HasRows)
                    {
                        bIsExist = true;
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("CommonClass", "IsExist", ex.Message);
            }
            return bIsExist;
        }


        /// <summary>
        /// This function checks whether a record previously exists using the given database connection
        /// </summary>
        /// <param name="strQuery"></param>
        /// <param name="objDatabaseConnection"></param>
        /// <returns></returns>
        public bool IsExist(string strQuery, object objDatabaseConnection)
        {
            SQLiteCommand objSqliteCommand = null;
            SqlCommand objSqlCommand = null;
            SqlDataReader objSQLReader = null;
            SQLiteDataReader objSQliteReader = null;
            // Gives the same answer as the overload above, but takes the connection as the object
            // returned by GetObjectofDatabase.
            bool bIsExist = false;
            try
            {
                if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQLite)
                {
                    // The dynamic cast lets the runtime pick the constructor for the connection's
                    // real type, so a connection of the wrong kind fails at run time and is
                    // logged, giving false.
                    objSqliteCommand = new SQLiteCommand(strQuery, (dynamic)objDatabaseConnection);
                    objSQliteReader = objSqliteCommand.ExecuteReader();
                    if (objSQliteReader.HasRows) { bIsExist = true; }
                }
                else if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQL)
                {
                    objSqlCommand = new SqlCommand(strQuery, (dynamic)objDatabaseConnection);
                    objSQLReader = objSqlCommand.ExecuteReader();
                    if (objSQLReader.HasRows)
                    {
                        bIsExist = true;
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("CommonClass", "IsExist", ex.Message);
            }
            finally
            {
                // Readers are disposed in finally even when the check throws, so the caller's
                // connection is not left holding an open reader; the connection itself stays open.
                if (objSQliteReader != null) { objSQliteReader.Dispose(); }
                if (objSQLReader != null) { objSQLReader.Dispose(); }
            }
            return bIsExist;
        }




        // To get a resource
        internal void ListResources()
        {
            CancellationToken token = new CancellationToken();
            ResourceManagementClient Rmc = null;
            Rmc.Resources.GetAsync("vyapintestresourcegroup", new Microsoft.Azure.ResourceIdentity("VMCLT02", "Microsoft.Compute", "2015-01-03"), token);
        }



        /// <summary>
        /// This function Excute the Delete and Insert Queries
        /// </summary>
        /// <param name="query"></param>
        /// <param name="objSQLConnection"></param>
        /// <param name="objSQliteConnection"></param>
        /// <param name="callingFunction"></param>
        /// <returns></returns>
        public bool ExecuteQuery(string query, SqlConnection objSQLConnection, SQLiteConnection objSQliteConnection, string callingFunction = "")
        {
            // Returns what the common helper reports for the configured back end; both an unknown
            // back end and an exception leave it false, so false does not say which occurred.
            bool status = false;
            try
            {
                if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQLite)
                {
                    // Only the connection for the active back end is passed on; the other may be
                    // null.
                    status = Azure_Management_Suite_Common.Common.ExecuteSQLiteQuery(query, objSQliteConnection, callingFunction);
                }
                else if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQL)
                {
                    status = Azure_Management_Suite_Common.Common.ExecuteSQLQuery(query, objSQLConnection, callingFunction);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("CommonClass", "ExecuteQuery", ex.Message);
            }
            return status;
        }


        /// <summary>
        /// This function retrive the Database Connection
        /// </summary>
        /// <param name="databaseName"></param>
        /// <returns></returns>
        public object GetObjectofDatabase(string databaseName, string callingfunction = "")
        {
            // Returned as object so callers can hold either connection type and hand it back to
            // the dynamically dispatched helpers here; null when no back end matches.
            object databaseObject = null;
            SqlConnection objSQLConnection = null;
            SQLiteConnection objSQLiteConnection = null;

            if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQLite)
            {

                // Unlike most methods here this one has no catch, so any exception raised while
                // opening reaches the caller.
                Azure_Management_Suite_Common.Common.OpenSQLiteConnection(databaseName, callingfunction, out objSQLiteConnection);
                databaseObject = objSQLiteConnection;
            }
            else if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQL)
            {
                Azure_Management_Suite_Common.Common.OpenSQLConnection(databaseName,
                      out objSQLConnection, callingfunction);
                databaseObject = objSQLConnection;
            }

            // The caller owns the returned connection and must close it through
            // ExecuteDisposeQuery.
            return databaseObject;
        }
        /// <summary>
        /// This function select records
        /// </summary>
        /// <param name="query"></param>
        /// <param name="objConnection"></param>
        /// <param name="callingFunction"></param>
        /// <returns></returns>
        /// 
        internal DataTable ExecuteReader(string query, object objConnection, string callingFunction = "")
        {
            // Stays null, not an empty table, on failure or an unknown back end, so callers must
            // check before reading Rows.
            DataTable dataTable = null;
            try
            {
                if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQLite)
                {
                    // Dynamic binding picks the helper overload for the connection's actual type;
                    // if the cast back to DataTable fails, that exception is also caught and the
                    // result stays null.
                    dataTable = (System.Data.DataTable)Azure_Management_Suite_Common.Common.ExecuteSQliteReader(query, (dynamic)objConnection, callingFunction);
                }
                else if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQL)
                {
                    dataTable = (System.Data.DataTable)Azure_Management_Suite_Common.Common.ExecuteSQLReader(query, (dynamic)objConnection, callingFunction);
                }
            }
            catch (Exception ex)
            {
                // The caller name is appended to the logged method name so a failed read can be
                // traced to where the query came from.
                LogService.WriteToLog("CommonClass", "ExecuteReader -" + callingFunction, ex.Message);
            }
            return dataTable;
        }
        /// <summary>
        /// This function Excute the Query based on the database
        /// </summary>
        /// <param name="query"></param>
        /// <param name="objSQLConnection"></param>
        /// <param name="callingFunction"></param>
        /// <returns></returns>
        public bool ExecuteQuery(string query, object objSQLConnection, string callingFunction = "")
        {
            // Works like the ExecuteQuery overload above, but takes a single connection typed as
            // object, such as one from GetObjectofDatabase.
            bool status = false;
            try
            {
                if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQLite)
                {
                    // Dynamic binding chooses the helper for the actual connection type; a
                    // connection of the wrong kind raises a binder exception that is caught below,
                    // giving false.
                    status = Azure_Management_Suite_Common.Common.ExecuteSQLiteQuery(query, (dynamic)objSQLConnection, callingFunction);
                }
                else if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQL)
                {
                    status = Azure_Management_Suite_Common.Common.ExecuteSQLQuery(query, (dynamic)objSQLConnection, callingFunction);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("CommonClass", "ExecuteQuery", ex.Message);
            }
            return status;
        }
        /// <summary>
        /// This function close the connections/conclean
        /// </summary>
        /// <param name="objConnection"></param>
        /// <returns></returns>
        public bool ExecuteDisposeQuery(object objConnection, string callingFunction = "")
        {
            try
            {
                // Closing goes through the same back-end switch as opening, so the setting must
                // not change between GetObjectofDatabase and this call.
                if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQLite)
                {
                    Azure_Management_Suite_Common.Common.CloseSQLiteConnection((dynamic)objConnection);
                }
                else if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQL)
                {
                    Azure_Management_Suite_Common.Common.CloseSQLConnection((dynamic)objConnection);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("CommonClass", "ExecuteDisposeQuery", ex.Message);
            }
            // Always true, even when closing failed and was only logged, so the result cannot
            // confirm the close.
            return true;
        }

        #endregion



        #region ZapRecords

        /// <summary>
        /// Delete all the temporary records inseted at the beginning of the retrival of values
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="databaseName"></param>
        internal void ZapQuery(string tableName, string databaseName, string callingFunction = "")
        {
            string query = "";
            try
            {
                // The connection is opened here and released below, so this method both owns and
                // disposes it.
                object objConnection = GetObjectofDatabase(databaseName, callingFunction);
                // Removes every row with no WHERE clause, and the table name is concatenated as
                // given, so it must be a plain table name.
                query = "Delete From " + tableName;
                // The result is ignored; a failed delete is logged inside ExecuteQuery and the
                // method still goes on to close the connection.
                this.ExecuteQuery(query, objConnection, callingFunction);
                // Closing follows the delete so the connection opened above is released; the
                // caller name logged here is fixed rather than the one passed in.
                this.ExecuteDisposeQuery(objConnection, "zapQuery");
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("CommonClass", "ZapQuery", ex.Message);
            }

        }


        #endregion





        #endregion





    }

}
