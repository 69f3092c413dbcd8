/*
 * Gets an Azure AD access token for the configured tenant without prompting, then sends an
 * authenticated GET to the Graph reports endpoint for the named report. The public fields must be
 * set before GetSigninReports is called, because both the token request and the request URL are
 * built from them. Failures are not thrown to callers; they are written to the log under this
 * module's name.
 */
using System;
using Microsoft.Azure;
using System.Net.Http.Headers;
using System.Net.Http;
using System.Threading.Tasks;
using Microsoft.IdentityModel.Clients.ActiveDirectory;
using WindowsAzure = Microsoft.WindowsAzure.Management;
using WindowsAzureCompute = Microsoft.WindowsAzure.Management.Compute;
using AzureNetworking = Microsoft.WindowsAzure.Management.Network;
using Auth = Microsoft.Azure.Management.Authorization;
using Microsoft.Azure.Management.Authorization;
using Microsoft.Azure.Management.Authorization.Models;
using Microsoft.Azure.Management.Resources;
using Microsoft.Azure.Management.Resources.Models;
using System.Data.SqlClient;
using System.Net;
using System.IO;
using Pelvera.Enterprise.Services.Logging;
using Newtonsoft.Json;

namespace Azure_Management_Suite_Collection
{
    public class Signin_Reports
    {
        public const string MODULE_NAME = "Sign In Reports- Collection";

        public string clientId;

        public Uri redirectClientUri;

        public string WebAppURL;

        public string strBaseAddress;

        public string strTenantName;

        public string strReportName;

        /// <summary>
        /// Requests a token for the WebAppURL resource with PromptBehavior.Never, so it can succeed
        /// only through cached or silent credentials.
        /// </summary>
        private async Task<string> GetAccessToken()
        {
            AuthenticationContext authenticationcontext = null;
            HttpClient client = new HttpClient();
            AuthenticationResult result2 = null;
            try
            {
                authenticationcontext = new AuthenticationContext(AzureSdkStandIn.Endpoints.Authority(strTenantName), false);

                // If acquisition throws, the empty catch leaves result2 null, so reading
                // AccessToken below throws instead, and the caller's outer handler logs that as a
                // GetAccessToken failure.
                result2 = await authenticationcontext.AcquireTokenAsync(WebAppURL, clientId, redirectClientUri, new PlatformParameters(PromptBehavior.Never));
            }
            catch (Exception e) { }
            client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", result2.AccessToken);
            return result2.AccessToken.ToString();
        }

        public async void GetSigninReports()
        {
            try
            {
                string m_accesstoken = await GetAccessToken();
                try
                {
                    Uri requestUri = new Uri("https://graph.windows.net/" + strTenantName + "/reports/" + strReportName + "?api-version=beta");
                    var request = (HttpWebRequest)WebRequest.Create(requestUri);

                    request.Headers.Add(HttpRequestHeader.Authorization, "Bearer " + m_accesstoken);
                    request.ContentType = "application/json";
                    request.Method = "GET";
                    // GetResponse throws a WebException for error statuses, which the inner catch
                    // logs; a successful response is disposed without reading its body.
                    using (HttpWebResponse response = (HttpWebResponse)request.GetResponse()) { }
                }
                catch (Exception exp)
                {
                    LogService.WriteToLog(MODULE_NAME, "GetSigninReports", exp.Message);
                }
            }

            catch (Exception exp)
            {
                LogService.WriteToLog(MODULE_NAME, "GetAccessToken", exp.Message);
            }
        }
    }
}
