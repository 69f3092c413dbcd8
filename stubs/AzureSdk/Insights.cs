// Stand-in for Microsoft.Azure.Insights: the activity log (events of a subscription) over Resource
// Manager REST (microsoft.insights/eventtypes/management/values, 2015-04-01).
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

namespace Microsoft.Azure.Insights.Models
{
    public class LocalizableString
    {
        public string Value { get; set; }
        public string LocalizedValue { get; set; }
    }

    public class SenderAuthorization
    {
        public string Action { get; set; }
        public string Role { get; set; }
        public string Scope { get; set; }
    }

    public class HttpRequestInfo
    {
        public string ClientRequestId { get; set; }
        public string ClientIpAddress { get; set; }
        public string Method { get; set; }
        public string Uri { get; set; }
    }

    public enum EventLevel { Critical, Error, Warning, Informational, Verbose }

    public class EventData
    {
        [JsonProperty("authorization")] public SenderAuthorization Authorization { get; set; }
        [JsonProperty("caller")] public string Caller { get; set; }
        [JsonProperty("channels")] public string Channels { get; set; }
        [JsonProperty("claims")] public IDictionary<string, string> Claims { get; set; }
        [JsonProperty("correlationId")] public string CorrelationId { get; set; }
        [JsonProperty("description")] public string Description { get; set; }
        [JsonProperty("eventDataId")] public string EventDataId { get; set; }
        [JsonProperty("eventName")] public LocalizableString EventName { get; set; }
        [JsonProperty("category")] public LocalizableString Category { get; set; }
        [JsonProperty("httpRequest")] public HttpRequestInfo HttpRequest { get; set; }
        [JsonProperty("id")] public string Id { get; set; }
        [JsonProperty("level")] public EventLevel Level { get; set; }
        [JsonProperty("resourceGroupName")] public string ResourceGroupName { get; set; }
        [JsonProperty("resourceProviderName")] public LocalizableString ResourceProviderName { get; set; }
        [JsonProperty("resourceId")] public string ResourceId { get; set; }
        [JsonProperty("resourceType")] public LocalizableString ResourceType { get; set; }
        [JsonProperty("operationId")] public string OperationId { get; set; }
        [JsonProperty("operationName")] public LocalizableString OperationName { get; set; }
        [JsonProperty("properties")] public IDictionary<string, string> Properties { get; set; }
        [JsonProperty("status")] public LocalizableString Status { get; set; }
        [JsonProperty("subStatus")] public LocalizableString SubStatus { get; set; }
        [JsonProperty("eventTimestamp")] public DateTime EventTimestamp { get; set; }
        [JsonProperty("submissionTimestamp")] public DateTime SubmissionTimestamp { get; set; }
        [JsonProperty("subscriptionId")] public string SubscriptionId { get; set; }
        [JsonProperty("tenantId")] public string TenantId { get; set; }
    }
}

namespace Microsoft.Azure.Insights
{
    using Microsoft.Azure.Insights.Models;

    public class InsightsClient : ArmServiceClient
    {
        public InsightsClient(ServiceClientCredentials credentials, params DelegatingHandler[] handlers) : base(credentials)
        {
            Events = new EventsOperations(this);
        }
        public override string ApiVersion { get { return "2015-04-01"; } }
        public EventsOperations Events { get; private set; }
    }

    public class EventsOperations
    {
        readonly InsightsClient client;
        internal EventsOperations(InsightsClient client) { this.client = client; }

        /// <summary>GET /subscriptions/{id}/providers/microsoft.insights/eventtypes/management/values?$filter=..&amp;$select=..</summary>
        public async Task<IPage<EventData>> ListAsync(ODataQuery<EventData> odataQuery = default(ODataQuery<EventData>), string select = default(string), CancellationToken cancellationToken = default(CancellationToken))
        {
            string path = ArmServiceClient.Filter(client.Versioned(client.Subscription + "/providers/microsoft.insights/eventtypes/management/values"), odataQuery);
            path = RestCaller.Query(path, "$select", select);
            return await client.PageAsync<EventData>(path, cancellationToken).ConfigureAwait(false);
        }
        public IPage<EventData> List(ODataQuery<EventData> odataQuery = default(ODataQuery<EventData>), string select = default(string)) { return RestCaller.Sync(ListAsync(odataQuery, select)); }

        public async Task<IPage<EventData>> ListNextAsync(string nextPageLink, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (nextPageLink == null) throw new ValidationException(ValidationRules.CannotBeNull, "nextPageLink");
            return await client.PageAsync<EventData>(nextPageLink, cancellationToken).ConfigureAwait(false);
        }
        public IPage<EventData> ListNext(string nextPageLink) { return RestCaller.Sync(ListNextAsync(nextPageLink)); }
    }
}
