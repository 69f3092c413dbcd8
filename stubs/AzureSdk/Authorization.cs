// Stand-in for Microsoft.Azure.Management.Authorization: role definitions, role assignments
// (list, create, delete) and classic administrators, over Resource Manager REST (2015-07-01).
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using AzureSdkStandIn;
using Microsoft.Rest;
using Microsoft.Rest.Azure;
using Microsoft.Rest.Azure.OData;
using Newtonsoft.Json;

namespace Microsoft.Azure.Management.Authorization.Models
{
    public class Permission
    {
        public IList<string> Actions { get; set; } = new List<string>();
        public IList<string> NotActions { get; set; } = new List<string>();
    }

    public class RoleDefinitionProperties
    {
        public string RoleName { get; set; }
        public string Description { get; set; }
        public string Type { get; set; }
        public IList<Permission> Permissions { get; set; } = new List<Permission>();
        public IList<string> AssignableScopes { get; set; } = new List<string>();
    }

    public class RoleDefinition
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Type { get; set; }
        public RoleDefinitionProperties Properties { get; set; }
    }

    public class RoleDefinitionFilter
    {
        public string RoleName { get; set; }
    }

    public class RoleAssignmentProperties
    {
        public RoleAssignmentProperties() { }
        public RoleAssignmentProperties(string roleDefinitionId, string principalId) { RoleDefinitionId = roleDefinitionId; PrincipalId = principalId; }
        public string RoleDefinitionId { get; set; }
        public string PrincipalId { get; set; }
    }

    public class RoleAssignmentPropertiesWithScope
    {
        public string Scope { get; set; }
        public string RoleDefinitionId { get; set; }
        public string PrincipalId { get; set; }
    }

    public class RoleAssignment
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Type { get; set; }
        public RoleAssignmentPropertiesWithScope Properties { get; set; }
    }

    public class RoleAssignmentFilter
    {
        public string PrincipalId { get; set; }
    }

    public class ClassicAdministratorProperties
    {
        public string EmailAddress { get; set; }
        public string Role { get; set; }
    }

    public class ClassicAdministrator
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Type { get; set; }
        public ClassicAdministratorProperties Properties { get; set; }
    }
}

namespace Microsoft.Azure.Management.Authorization
{
    using Microsoft.Azure.Management.Authorization.Models;

    public class AuthorizationManagementClient : ArmServiceClient
    {
        public AuthorizationManagementClient(ServiceClientCredentials credentials, params DelegatingHandler[] handlers) : base(credentials)
        {
            RoleDefinitions = new RoleDefinitionsOperations(this);
            RoleAssignments = new RoleAssignmentsOperations(this);
            ClassicAdministrators = new ClassicAdministratorsOperations(this);
        }
        public override string ApiVersion { get { return "2015-07-01"; } }
        public RoleDefinitionsOperations RoleDefinitions { get; private set; }
        public RoleAssignmentsOperations RoleAssignments { get; private set; }
        public ClassicAdministratorsOperations ClassicAdministrators { get; private set; }
    }

    public class RoleDefinitionsOperations
    {
        readonly AuthorizationManagementClient client;
        internal RoleDefinitionsOperations(AuthorizationManagementClient client) { this.client = client; }

        /// <summary>GET /{scope}/providers/Microsoft.Authorization/roleDefinitions</summary>
        public Task<AzureOperationResponse<IPage<RoleDefinition>>> ListWithHttpMessagesAsync(string scope, ODataQuery<RoleDefinitionFilter> odataQuery = default(ODataQuery<RoleDefinitionFilter>), Dictionary<string, List<string>> customHeaders = null, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (scope == null) throw new ValidationException(ValidationRules.CannotBeNull, "scope");
            string path = ArmServiceClient.Filter(client.Versioned("/" + scope.TrimStart('/') + "/providers/Microsoft.Authorization/roleDefinitions"), odataQuery);
            return PageResponse(path, cancellationToken);
        }

        public Task<AzureOperationResponse<IPage<RoleDefinition>>> ListNextWithHttpMessagesAsync(string nextPageLink, Dictionary<string, List<string>> customHeaders = null, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (nextPageLink == null) throw new ValidationException(ValidationRules.CannotBeNull, "nextPageLink");
            return PageResponse(nextPageLink, cancellationToken);
        }

        async Task<AzureOperationResponse<IPage<RoleDefinition>>> PageResponse(string path, CancellationToken cancellationToken)
        {
            return new AzureOperationResponse<IPage<RoleDefinition>> { Body = await client.PageAsync<RoleDefinition>(path, cancellationToken).ConfigureAwait(false) };
        }
    }

    public class RoleAssignmentsOperations
    {
        readonly AuthorizationManagementClient client;
        internal RoleAssignmentsOperations(AuthorizationManagementClient client) { this.client = client; }

        /// <summary>GET /subscriptions/{id}/providers/Microsoft.Authorization/roleAssignments</summary>
        public Task<AzureOperationResponse<IPage<RoleAssignment>>> ListWithHttpMessagesAsync(ODataQuery<RoleAssignmentFilter> odataQuery = default(ODataQuery<RoleAssignmentFilter>), Dictionary<string, List<string>> customHeaders = null, CancellationToken cancellationToken = default(CancellationToken))
        {
            string path = ArmServiceClient.Filter(client.Versioned(client.Subscription + "/providers/Microsoft.Authorization/roleAssignments"), odataQuery);
            return PageResponse(path, cancellationToken);
        }

        public Task<AzureOperationResponse<IPage<RoleAssignment>>> ListNextWithHttpMessagesAsync(string nextPageLink, Dictionary<string, List<string>> customHeaders = null, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (nextPageLink == null) throw new ValidationException(ValidationRules.CannotBeNull, "nextPageLink");
            return PageResponse(nextPageLink, cancellationToken);
        }

        async Task<AzureOperationResponse<IPage<RoleAssignment>>> PageResponse(string path, CancellationToken cancellationToken)
        {
            return new AzureOperationResponse<IPage<RoleAssignment>> { Body = await client.PageAsync<RoleAssignment>(path, cancellationToken).ConfigureAwait(false) };
        }

        /// <summary>PUT /{roleAssignmentId} with {"properties": {roleDefinitionId, principalId}}</summary>
        public async Task<RoleAssignment> CreateByIdAsync(string roleAssignmentId, RoleAssignmentProperties properties = default(RoleAssignmentProperties), CancellationToken cancellationToken = default(CancellationToken))
        {
            if (roleAssignmentId == null) throw new ValidationException(ValidationRules.CannotBeNull, "roleAssignmentId");
            return (await client.ResponseAsync<RoleAssignment>(HttpMethod.Put, client.Versioned("/" + roleAssignmentId.TrimStart('/')), new { properties = properties }, cancellationToken).ConfigureAwait(false)).Body;
        }

        /// <summary>DELETE /{roleAssignmentId}</summary>
        public async Task<RoleAssignment> DeleteByIdAsync(string roleAssignmentId, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (roleAssignmentId == null) throw new ValidationException(ValidationRules.CannotBeNull, "roleAssignmentId");
            return (await client.ResponseAsync<RoleAssignment>(HttpMethod.Delete, client.Versioned("/" + roleAssignmentId.TrimStart('/')), null, cancellationToken).ConfigureAwait(false)).Body;
        }
    }

    public class ClassicAdministratorsOperations
    {
        readonly AuthorizationManagementClient client;
        internal ClassicAdministratorsOperations(AuthorizationManagementClient client) { this.client = client; }

        /// <summary>GET /subscriptions/{id}/providers/Microsoft.Authorization/classicAdministrators?api-version={apiVersion}</summary>
        public async Task<AzureOperationResponse<IPage<ClassicAdministrator>>> ListWithHttpMessagesAsync(string apiVersion, Dictionary<string, List<string>> customHeaders = null, CancellationToken cancellationToken = default(CancellationToken))
        {
            string path = client.Subscription + "/providers/Microsoft.Authorization/classicAdministrators?api-version=" + Uri.EscapeDataString(apiVersion);
            return new AzureOperationResponse<IPage<ClassicAdministrator>> { Body = await client.PageAsync<ClassicAdministrator>(path, cancellationToken).ConfigureAwait(false) };
        }
    }
}
