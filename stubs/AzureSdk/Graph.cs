// Stand-in for Microsoft.Azure.ActiveDirectory.GraphClient: users, groups, applications, service
// principals and directory memberships of the tenant over the Graph REST API
// ({tenant}/users, {tenant}/directoryObjects/{id}/memberOf, ... with api-version=1.6). The
// service root's path (the tenant) is kept; the host is the base address.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;
using AzureSdkStandIn;
using Newtonsoft.Json.Linq;

namespace Microsoft.Azure.ActiveDirectory.GraphClient
{
    public interface IDirectoryObject
    {
        string ObjectId { get; }
        string ObjectType { get; }
    }

    public class DirectoryObject : IDirectoryObject
    {
        public string ObjectId { get; set; }
        public string ObjectType { get; set; }
        public string DisplayName { get; set; }
    }

    public interface IUser : IDirectoryObject
    {
        string DisplayName { get; }
        string UserPrincipalName { get; }
        string Mail { get; }
        bool? AccountEnabled { get; }
    }

    public interface IGroup : IDirectoryObject { string DisplayName { get; } string Mail { get; } }
    public interface IServicePrincipal : IDirectoryObject { string DisplayName { get; } string AppId { get; } }
    public interface IApplication : IDirectoryObject { string DisplayName { get; } string AppId { get; } }

    public class User : DirectoryObject, IUser
    {
        public string UserPrincipalName { get; set; }
        public string Mail { get; set; }
        public bool? AccountEnabled { get; set; }
    }

    public class Group : DirectoryObject, IGroup { public string Mail { get; set; } }
    public class ServicePrincipal : DirectoryObject, IServicePrincipal { public string AppId { get; set; } }
    public class Application : DirectoryObject, IApplication { public string AppId { get; set; } }
    public class DirectoryRole : DirectoryObject { public string Description { get; set; } public string RoleTemplateId { get; set; } }

    public interface IPagedCollection<T>
    {
        IReadOnlyList<T> CurrentPage { get; }
        bool MorePagesAvailable { get; }
        Task<IPagedCollection<T>> GetNextPageAsync();
    }

    public interface IUserFetcher { Task<IUser> ExecuteAsync(); }
    public interface IGroupFetcher { Task<IGroup> ExecuteAsync(); }
    public interface IServicePrincipalFetcher { Task<IServicePrincipal> ExecuteAsync(); }
    public interface IApplicationFetcher { Task<IApplication> ExecuteAsync(); }

    public interface IDirectoryObjectFetcher
    {
        Task<IDirectoryObject> ExecuteAsync();
        IDirectoryObjectCollection MemberOf { get; }
    }

    public interface IDirectoryObjectCollection { Task<IPagedCollection<IDirectoryObject>> ExecuteAsync(); }

    public class ActiveDirectoryClient
    {
        const string ApiVersion = "1.6";
        static readonly HttpClient http = new HttpClient();
        readonly string tenantPath;
        readonly Func<Task<string>> accessTokenGetter;

        public ActiveDirectoryClient(Uri serviceRoot, Func<Task<string>> accessTokenGetter)
        {
            if (serviceRoot == null) throw new ArgumentNullException("serviceRoot");
            this.accessTokenGetter = accessTokenGetter;
            tenantPath = serviceRoot.AbsolutePath.Trim('/');
            Users = new UserCollection(this);
            Groups = new GroupCollection(this);
            ServicePrincipals = new ServicePrincipalCollection(this);
            Applications = new ApplicationCollection(this);
            DirectoryObjects = new DirectoryObjectCollection(this, "directoryObjects");
        }

        public UserCollection Users { get; private set; }
        public GroupCollection Groups { get; private set; }
        public ServicePrincipalCollection ServicePrincipals { get; private set; }
        public ApplicationCollection Applications { get; private set; }
        public DirectoryObjectCollection DirectoryObjects { get; private set; }

        internal async Task<JObject> GetAsync(string relativeOrNextLink)
        {
            string path = relativeOrNextLink.StartsWith("http", StringComparison.OrdinalIgnoreCase) ? relativeOrNextLink : tenantPath + "/" + relativeOrNextLink;
            if (!path.Contains("api-version=")) path = RestCaller.Query(path, "api-version", ApiVersion);
            var request = new HttpRequestMessage(HttpMethod.Get, Endpoints.Resolve(path));
            request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", await accessTokenGetter().ConfigureAwait(false));
            using (HttpResponseMessage response = await http.SendAsync(request).ConfigureAwait(false))
            {
                string text = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                if (!response.IsSuccessStatusCode)
                {
                    string message = response.ReasonPhrase;
                    try { message = (string)JObject.Parse(text).SelectToken("['odata.error'].message.value") ?? message; } catch (Newtonsoft.Json.JsonException) { }
                    throw new InvalidOperationException(message);
                }
                return JObject.Parse(text);
            }
        }

        /// <summary>A directory object by its "objectType" ("User", "Group", "DirectoryRole", ...).</summary>
        internal static IDirectoryObject Materialize(JToken json)
        {
            switch ((string)json["objectType"])
            {
                case "User": return json.ToObject<User>();
                case "Group": return json.ToObject<Group>();
                case "ServicePrincipal": return json.ToObject<ServicePrincipal>();
                case "Application": return json.ToObject<Application>();
                case "DirectoryRole": return json.ToObject<DirectoryRole>();
                default: return json.ToObject<DirectoryObject>();
            }
        }

        internal async Task<IPagedCollection<T>> PageAsync<T>(string relativeOrNextLink) where T : class
        {
            JObject json = await GetAsync(relativeOrNextLink).ConfigureAwait(false);
            var items = ((JArray)json["value"] ?? new JArray()).Select(j => Materialize(j) as T).Where(o => o != null).ToList();
            string next = (string)json["odata.nextLink"];
            return new PagedCollection<T>(this, items, string.IsNullOrEmpty(next) ? null : next);
        }

        internal async Task<T> GetObjectAsync<T>(string relative) where T : class
        {
            T found = Materialize(await GetAsync(relative).ConfigureAwait(false)) as T;
            if (found == null) throw new InvalidOperationException("The object " + relative + " is not a " + typeof(T).Name + ".");
            return found;
        }
    }

    internal sealed class PagedCollection<T> : IPagedCollection<T> where T : class
    {
        readonly ActiveDirectoryClient client;
        readonly string nextLink;
        internal PagedCollection(ActiveDirectoryClient client, IReadOnlyList<T> page, string nextLink) { this.client = client; CurrentPage = page; this.nextLink = nextLink; }
        public IReadOnlyList<T> CurrentPage { get; private set; }
        public bool MorePagesAvailable { get { return nextLink != null; } }
        public Task<IPagedCollection<T>> GetNextPageAsync()
        {
            if (nextLink == null) return Task.FromResult<IPagedCollection<T>>(null);
            // Graph answers with a relative link ("directoryObjects?$skiptoken=..") under the tenant.
            return client.PageAsync<T>(nextLink);
        }
    }

    internal sealed class Fetcher<T> : IUserFetcher, IGroupFetcher, IServicePrincipalFetcher, IApplicationFetcher, IDirectoryObjectFetcher where T : class
    {
        readonly ActiveDirectoryClient client;
        readonly string path;
        internal Fetcher(ActiveDirectoryClient client, string path) { this.client = client; this.path = path; }
        Task<IUser> IUserFetcher.ExecuteAsync() { return client.GetObjectAsync<IUser>(path); }
        Task<IGroup> IGroupFetcher.ExecuteAsync() { return client.GetObjectAsync<IGroup>(path); }
        Task<IServicePrincipal> IServicePrincipalFetcher.ExecuteAsync() { return client.GetObjectAsync<IServicePrincipal>(path); }
        Task<IApplication> IApplicationFetcher.ExecuteAsync() { return client.GetObjectAsync<IApplication>(path); }
        Task<IDirectoryObject> IDirectoryObjectFetcher.ExecuteAsync() { return client.GetObjectAsync<IDirectoryObject>(path); }
        public IDirectoryObjectCollection MemberOf { get { return new DirectoryObjectCollection(client, path + "/memberOf"); } }
    }

    public class DirectoryObjectCollection : IDirectoryObjectCollection
    {
        readonly ActiveDirectoryClient client;
        readonly string path;
        internal DirectoryObjectCollection(ActiveDirectoryClient client, string path) { this.client = client; this.path = path; }
        public Task<IPagedCollection<IDirectoryObject>> ExecuteAsync() { return client.PageAsync<IDirectoryObject>(path); }
        public IDirectoryObjectFetcher GetByObjectId(string objectId) { return new Fetcher<IDirectoryObject>(client, "directoryObjects/" + Uri.EscapeDataString(objectId)); }
    }

    public class UserCollection
    {
        readonly ActiveDirectoryClient client;
        internal UserCollection(ActiveDirectoryClient client) { this.client = client; }
        public Task<IPagedCollection<IUser>> ExecuteAsync() { return client.PageAsync<IUser>("users"); }
        public IUserFetcher GetByObjectId(string objectId) { return new Fetcher<IUser>(client, "users/" + Uri.EscapeDataString(objectId)); }
    }

    public class GroupCollection
    {
        readonly ActiveDirectoryClient client;
        internal GroupCollection(ActiveDirectoryClient client) { this.client = client; }
        public Task<IPagedCollection<IGroup>> ExecuteAsync() { return client.PageAsync<IGroup>("groups"); }
        public IGroupFetcher GetByObjectId(string objectId) { return new Fetcher<IGroup>(client, "groups/" + Uri.EscapeDataString(objectId)); }
    }

    public class ServicePrincipalCollection
    {
        readonly ActiveDirectoryClient client;
        internal ServicePrincipalCollection(ActiveDirectoryClient client) { this.client = client; }
        public Task<IPagedCollection<IServicePrincipal>> ExecuteAsync() { return client.PageAsync<IServicePrincipal>("servicePrincipals"); }
        public IServicePrincipalFetcher GetByObjectId(string objectId) { return new Fetcher<IServicePrincipal>(client, "servicePrincipals/" + Uri.EscapeDataString(objectId)); }
    }

    public class ApplicationCollection
    {
        readonly ActiveDirectoryClient client;
        internal ApplicationCollection(ActiveDirectoryClient client) { this.client = client; }
        public Task<IPagedCollection<IApplication>> ExecuteAsync() { return client.PageAsync<IApplication>("applications"); }
        public IApplicationFetcher GetByObjectId(string objectId) { return new Fetcher<IApplication>(client, "applications/" + Uri.EscapeDataString(objectId)); }
    }
}
