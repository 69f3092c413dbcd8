// Stand-in for the unserved Azure management SDK assemblies: the base address every client of
// this assembly sends its REST calls to, and the shared HTTP plumbing.
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Rest.Azure;
using Microsoft.Rest.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace AzureSdkStandIn
{
    /// <summary>
    /// Where Azure is: the environment variable ARKWE_AZURE_BASEURL (for example
    /// https://localhost:44321/), else the Azure stand-in on loopback. Resource Manager, the
    /// classic Service Management API, Graph and the sign-in authority all live under it.
    /// </summary>
    public static class Endpoints
    {
        public const string Setting = "ARKWE_AZURE_BASEURL";
        public const string DefaultBaseUrl = "https://localhost:44321/";

        public static Uri BaseUri
        {
            get
            {
                string s = Environment.GetEnvironmentVariable(Setting);
                if (string.IsNullOrEmpty(s)) s = DefaultBaseUrl;
                if (!s.EndsWith("/")) s += "/";
                return new Uri(s);
            }
        }

        /// <summary>The ADAL authority of a tenant, e.g. https://localhost:44321/contoso.onmicrosoft.com</summary>
        public static string Authority(string tenant) { return new Uri(BaseUri, tenant).ToString(); }

        /// <summary>
        /// Where the storage services are: ARKWE_AZURE_STORAGEURL (for example
        /// http://127.0.0.1:44322/), else the Azure stand-in's storage ports on loopback. As with
        /// the storage emulator, blob, queue, table and file answer on that port and the next three,
        /// path-style (the account name is the first path segment, as the storage library does
        /// for IP endpoints).
        /// </summary>
        public const string StorageSetting = "ARKWE_AZURE_STORAGEURL";
        public const string DefaultStorageUrl = "http://127.0.0.1:44322/";

        /// <summary>A storage connection string of the account with its four service endpoints and its key.</summary>
        public static string StorageConnectionString(string accountName, string accountKey)
        {
            string s = Environment.GetEnvironmentVariable(StorageSetting);
            Uri root = new Uri(string.IsNullOrEmpty(s) ? DefaultStorageUrl : s);
            string[] services = { "Blob", "Queue", "Table", "File" };
            var text = new StringBuilder();
            for (int i = 0; i < services.Length; i++)
                text.Append(services[i] + "Endpoint=" + new UriBuilder(root) { Port = root.Port + i, Path = accountName }.Uri.ToString().TrimEnd('/') + ";");
            return text + "AccountName=" + accountName + ";AccountKey=" + accountKey;
        }

        /// <summary>
        /// A path ("/subscriptions/..") or a full URL (a nextLink, or one built for
        /// management.azure.com) as a URL under the base address: path and query are kept.
        /// </summary>
        public static Uri Resolve(string pathOrUrl)
        {
            Uri abs;
            string pq = Uri.TryCreate(pathOrUrl, UriKind.Absolute, out abs) && (abs.Scheme == "http" || abs.Scheme == "https") ? abs.PathAndQuery : pathOrUrl;
            return new Uri(BaseUri, pq.TrimStart('/'));
        }
    }

    /// <summary>Sends one REST call to the base address and reads its JSON answer.</summary>
    internal sealed class RestCaller
    {
        static readonly HttpClient http = new HttpClient();
        static readonly JsonSerializerSettings settings = new JsonSerializerSettings
        {
            NullValueHandling = NullValueHandling.Ignore,
            DateTimeZoneHandling = DateTimeZoneHandling.Utc,
            ContractResolver = new Newtonsoft.Json.Serialization.DefaultContractResolver { NamingStrategy = new Newtonsoft.Json.Serialization.CamelCaseNamingStrategy() },
            Converters = { new TransformationJsonConverter() }
        };
        internal static readonly JsonSerializer Serializer = JsonSerializer.Create(settings);

        readonly Func<HttpRequestMessage, CancellationToken, Task> authorize;

        internal RestCaller(Func<HttpRequestMessage, CancellationToken, Task> authorize) { this.authorize = authorize; }

        internal async Task<JToken> SendAsync(HttpMethod method, string pathOrUrl, object body, CancellationToken cancellationToken)
        {
            var request = new HttpRequestMessage(method, Endpoints.Resolve(pathOrUrl));
            if (body != null)
                request.Content = new StringContent(body is JToken ? body.ToString() : JsonConvert.SerializeObject(body, settings), Encoding.UTF8, "application/json");
            if (authorize != null) await authorize(request, cancellationToken).ConfigureAwait(false);
            using (HttpResponseMessage response = await http.SendAsync(request, cancellationToken).ConfigureAwait(false))
            {
                string text = response.Content == null ? "" : await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                if (!response.IsSuccessStatusCode)
                {
                    string message = response.ReasonPhrase, code = ((int)response.StatusCode).ToString();
                    try
                    {
                        JToken error = JObject.Parse(text)["error"];
                        if (error != null) { message = (string)error["message"] ?? message; code = (string)error["code"] ?? code; }
                    }
                    catch (JsonException) { }
                    throw new CloudException(message) { Body = new CloudError { Code = code, Message = message }, Response = new Microsoft.Rest.HttpResponseMessageWrapper(response, text) };
                }
                return string.IsNullOrWhiteSpace(text) ? new JObject() : JToken.Parse(text);
            }
        }

        internal async Task<T> GetAsync<T>(string pathOrUrl, CancellationToken cancellationToken)
        {
            return (await SendAsync(HttpMethod.Get, pathOrUrl, null, cancellationToken).ConfigureAwait(false)).ToObject<T>(Serializer);
        }

        internal static T Sync<T>(Task<T> task) { return task.GetAwaiter().GetResult(); }

        internal static string Query(string pathWithQuery, string name, string value)
        {
            if (string.IsNullOrEmpty(value)) return pathWithQuery;
            return pathWithQuery + (pathWithQuery.Contains("?") ? "&" : "?") + name + "=" + Uri.EscapeDataString(value);
        }
    }
}
