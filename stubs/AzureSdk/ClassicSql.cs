// Stand-in for Microsoft.WindowsAzure.Management.Sql (classic Service Management API): SQL
// servers, their databases, firewall rules, quotas and restorable dropped databases.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using AzureSdkStandIn;

namespace Microsoft.WindowsAzure.Management.Sql.Models
{
    public class Server
    {
        public string Name { get; set; }
        public string AdministratorUserName { get; set; }
        public string Location { get; set; }
        public string FullyQualifiedDomainName { get; set; }
        public string Version { get; set; }
        public string State { get; set; }
    }

    public class Database
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public string Edition { get; set; }
        public long MaximumDatabaseSizeInGB { get; set; }
        public string CollationName { get; set; }
        public DateTime CreationDate { get; set; }
        public string State { get; set; }
        public string ServiceObjectiveName { get; set; }
        public decimal SizeMB { get; set; }
    }

    public class FirewallRule
    {
        public string Name { get; set; }
        public string Type { get; set; }
        public string State { get; set; }
        public string StartIPAddress { get; set; }
        public string EndIPAddress { get; set; }
    }

    public class Quota
    {
        public string Name { get; set; }
        public string Type { get; set; }
        public string State { get; set; }
        public string Value { get; set; }
    }

    public class RestorableDroppedDatabase
    {
        public string Name { get; set; }
        public string ServerName { get; set; }
        public string State { get; set; }
        public string Edition { get; set; }
        public long MaximumDatabaseSizeInBytes { get; set; }
        public DateTime CreationDate { get; set; }
        public DateTime DeletionDate { get; set; }
        public DateTime RecoveryPeriodStartDate { get; set; }
    }

    [Newtonsoft.Json.JsonObject]

    public class ServerListResponse : IEnumerable<Server>
    {
        public IList<Server> Servers { get; set; } = new List<Server>();
        public IEnumerator<Server> GetEnumerator() { return Servers.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    [Newtonsoft.Json.JsonObject]

    public class DatabaseListResponse : IEnumerable<Database>
    {
        public IList<Database> Databases { get; set; } = new List<Database>();
        public IEnumerator<Database> GetEnumerator() { return Databases.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    [Newtonsoft.Json.JsonObject]

    public class FirewallRuleListResponse : IEnumerable<FirewallRule>
    {
        public IList<FirewallRule> FirewallRules { get; set; } = new List<FirewallRule>();
        public IEnumerator<FirewallRule> GetEnumerator() { return FirewallRules.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    [Newtonsoft.Json.JsonObject]

    public class QuotaListResponse : IEnumerable<Quota>
    {
        public IList<Quota> Quotas { get; set; } = new List<Quota>();
        public IEnumerator<Quota> GetEnumerator() { return Quotas.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    [Newtonsoft.Json.JsonObject]

    public class RestorableDroppedDatabaseListResponse : IEnumerable<RestorableDroppedDatabase>
    {
        public IList<RestorableDroppedDatabase> RestorableDroppedDatabases { get; set; } = new List<RestorableDroppedDatabase>();
        public IEnumerator<RestorableDroppedDatabase> GetEnumerator() { return RestorableDroppedDatabases.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }
}

namespace Microsoft.WindowsAzure.Management.Sql
{
    using Microsoft.Azure;
    using Microsoft.WindowsAzure.Management.Sql.Models;

    public class SqlManagementClient : IDisposable
    {
        internal readonly RestCaller Rest;
        public SqlManagementClient(SubscriptionCloudCredentials credentials)
        {
            Credentials = credentials; Rest = Auth.Classic(credentials);
            Servers = new ServerOperations(this);
            Databases = new DatabaseOperations(this);
            FirewallRules = new FirewallRuleOperations(this);
            Quotas = new QuotaOperations(this);
            RestorableDroppedDatabases = new RestorableDroppedDatabaseOperations(this);
        }
        public SubscriptionCloudCredentials Credentials { get; private set; }
        public Uri BaseUri { get { return Endpoints.BaseUri; } }
        public IServerOperations Servers { get; private set; }
        public IDatabaseOperations Databases { get; private set; }
        public IFirewallRuleOperations FirewallRules { get; private set; }
        public IQuotaOperations Quotas { get; private set; }
        public IRestorableDroppedDatabaseOperations RestorableDroppedDatabases { get; private set; }

        internal string Servers_ { get { return "/" + Uri.EscapeDataString(Credentials.SubscriptionId) + "/services/sqlservers/servers"; } }
        internal string Server(string serverName)
        {
            if (serverName == null) throw new ArgumentNullException("serverName");
            return Servers_ + "/" + Uri.EscapeDataString(serverName);
        }
        public void Dispose() { }
    }

    public interface IServerOperations
    {
        Task<ServerListResponse> ListAsync(CancellationToken cancellationToken = default(CancellationToken));
    }

    public class ServerOperations : IServerOperations
    {
        readonly SqlManagementClient client;
        internal ServerOperations(SqlManagementClient client) { this.client = client; }

        /// <summary>GET /{subscriptionId}/services/sqlservers/servers</summary>
        public Task<ServerListResponse> ListAsync(CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.Rest.GetAsync<ServerListResponse>(client.Servers_, cancellationToken);
        }
    }

    public static class ServerOperationsExtensions
    {
        public static ServerListResponse List(this IServerOperations operations) { return RestCaller.Sync(operations.ListAsync()); }
        public static Task<ServerListResponse> ListAsync(this IServerOperations operations) { return operations.ListAsync(CancellationToken.None); }
    }

    public interface IDatabaseOperations
    {
        Task<DatabaseListResponse> ListAsync(string serverName, CancellationToken cancellationToken = default(CancellationToken));
    }

    public class DatabaseOperations : IDatabaseOperations
    {
        readonly SqlManagementClient client;
        internal DatabaseOperations(SqlManagementClient client) { this.client = client; }

        /// <summary>The databases of a server: GET /{subscriptionId}/services/sqlservers/servers/{server}/databases?contentview=generic</summary>
        public Task<DatabaseListResponse> ListAsync(string serverName, CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.Rest.GetAsync<DatabaseListResponse>(client.Server(serverName) + "/databases?contentview=generic", cancellationToken);
        }
    }

    public static class DatabaseOperationsExtensions
    {
        public static DatabaseListResponse List(this IDatabaseOperations operations, string serverName) { return RestCaller.Sync(operations.ListAsync(serverName)); }
        public static Task<DatabaseListResponse> ListAsync(this IDatabaseOperations operations, string serverName) { return operations.ListAsync(serverName, CancellationToken.None); }
    }

    public interface IFirewallRuleOperations
    {
        Task<FirewallRuleListResponse> ListAsync(string serverName, CancellationToken cancellationToken = default(CancellationToken));
    }

    public class FirewallRuleOperations : IFirewallRuleOperations
    {
        readonly SqlManagementClient client;
        internal FirewallRuleOperations(SqlManagementClient client) { this.client = client; }

        /// <summary>The firewall rules of a server: GET /{subscriptionId}/services/sqlservers/servers/{server}/firewallrules</summary>
        public Task<FirewallRuleListResponse> ListAsync(string serverName, CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.Rest.GetAsync<FirewallRuleListResponse>(client.Server(serverName) + "/firewallrules", cancellationToken);
        }
    }

    public static class FirewallRuleOperationsExtensions
    {
        public static FirewallRuleListResponse List(this IFirewallRuleOperations operations, string serverName) { return RestCaller.Sync(operations.ListAsync(serverName)); }
        public static Task<FirewallRuleListResponse> ListAsync(this IFirewallRuleOperations operations, string serverName) { return operations.ListAsync(serverName, CancellationToken.None); }
    }

    public interface IQuotaOperations
    {
        Task<QuotaListResponse> ListAsync(string serverName, CancellationToken cancellationToken = default(CancellationToken));
    }

    public class QuotaOperations : IQuotaOperations
    {
        readonly SqlManagementClient client;
        internal QuotaOperations(SqlManagementClient client) { this.client = client; }

        /// <summary>The quotas of a server: GET /{subscriptionId}/services/sqlservers/servers/{server}/serverquotas</summary>
        public Task<QuotaListResponse> ListAsync(string serverName, CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.Rest.GetAsync<QuotaListResponse>(client.Server(serverName) + "/serverquotas", cancellationToken);
        }
    }

    public static class QuotaOperationsExtensions
    {
        public static QuotaListResponse List(this IQuotaOperations operations, string serverName) { return RestCaller.Sync(operations.ListAsync(serverName)); }
        public static Task<QuotaListResponse> ListAsync(this IQuotaOperations operations, string serverName) { return operations.ListAsync(serverName, CancellationToken.None); }
    }

    public interface IRestorableDroppedDatabaseOperations
    {
        Task<RestorableDroppedDatabaseListResponse> ListAsync(string serverName, CancellationToken cancellationToken = default(CancellationToken));
    }

    public class RestorableDroppedDatabaseOperations : IRestorableDroppedDatabaseOperations
    {
        readonly SqlManagementClient client;
        internal RestorableDroppedDatabaseOperations(SqlManagementClient client) { this.client = client; }

        /// <summary>The restorable dropped databases of a server: GET /{subscriptionId}/services/sqlservers/servers/{server}/restorabledroppeddatabases</summary>
        public Task<RestorableDroppedDatabaseListResponse> ListAsync(string serverName, CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.Rest.GetAsync<RestorableDroppedDatabaseListResponse>(client.Server(serverName) + "/restorabledroppeddatabases", cancellationToken);
        }
    }

    public static class RestorableDroppedDatabaseOperationsExtensions
    {
        public static RestorableDroppedDatabaseListResponse List(this IRestorableDroppedDatabaseOperations operations, string serverName) { return RestCaller.Sync(operations.ListAsync(serverName)); }
        public static Task<RestorableDroppedDatabaseListResponse> ListAsync(this IRestorableDroppedDatabaseOperations operations, string serverName) { return operations.ListAsync(serverName, CancellationToken.None); }
    }
}
