/*
 * Gets Azure AD access tokens through ADAL for a tenant held in shared static fields. It can sign
 * in interactively, fetch tokens silently from a per-tenant file cache, or use an application
 * client secret. No method sets the static fields, so callers must fill them first.
 * ConnectToNativeClientAzureTenant and both GetAccessToken overloads use the same cache file for a
 * given tenant, so a prompted sign-in fills the cache that the silent calls read later. Errors are
 * logged and become an empty string, false, a failure tuple or an early return, instead of being
 * thrown.
 */
using System;
using System.Threading.Tasks;
using System.Net.Http;
using System.Net.Http.Headers;
using Microsoft.IdentityModel.Clients.ActiveDirectory;

namespace Azure_Management_Suite_Common
{
    public class AzureConnectionManager
    {
        /// <summary>
        /// Application id sent with the token requests of every parameterless method.
        /// </summary>
        public static string clientId ;

        public static Uri redirectClientUri ;

        /// <summary>
        /// Resource whose token ConnectToAzureTenant requests; the other methods request the Azure
        /// Resource Manager resource.
        /// </summary>
        public static string WebAppURL ;

        /// <summary>
        /// ConnectToAzureTenant appends "/api/values" to this base to build its single authorized
        /// GET.
        /// </summary>
        public static string strBaseAddress ;

        /// <summary>
        /// Builds both the authority and the cache file name; for example, tenant "tenantA" gives a
        /// cache file ending in "\tenantA.dat".
        /// </summary>
        public static string strTenantName ;

        /// <summary>
        /// Read only by ConnectToClientAzureTenant, together with clientId.
        /// </summary>
        public static string clientsecret ;

        /// <summary>
        /// Returns void, so callers cannot await it or see whether the token or the API call
        /// succeeded.
        /// </summary>
        public static async void ConnectToAzureTenant()
        {
            

            HttpClient client = new HttpClient();

            AuthenticationResult tokenResult= null;

            string authority = AzureSdkStandIn.Endpoints.Authority(strTenantName);
            // This cache sits at a fixed file path, not in the per-tenant "<tenant>.dat" files the
            // other methods share.
            AuthenticationContext currentContext = new AuthenticationContext(authority, false, new FileCache("D:\\Azure Management Suite\\Azure Management Suite\\Azure Management Suite\\bin\\Debug\\Token.dat"));
            bool blnCatch = false;
            try
            {
                tokenResult=await currentContext.AcquireTokenAsync  (WebAppURL, clientId, redirectClientUri, new Microsoft.IdentityModel.Clients.ActiveDirectory.PlatformParameters(PromptBehavior.Always));
            }
            catch (AdalException ex)
            {
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog("Azure Common", "ConnectToAzureTenant", ex.Message);
                blnCatch = true;
            }

            // A second interactive attempt runs only after the first threw an AdalException, with
            // the same prompt behavior.
            if(blnCatch==true)
            { 
            // The user didn’t sign in. Make them sign in.
            try
            {

                tokenResult =await  currentContext.AcquireTokenAsync(WebAppURL , clientId, redirectClientUri, new Microsoft.IdentityModel.Clients.ActiveDirectory.PlatformParameters(PromptBehavior.Always));
            }
            catch (AdalException ex)
            {
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog("Azure Common", "ConnectToAzureTenant", ex.Message);
            }
            }

            // If both attempts failed, tokenResult is still null, so no API request is sent.
            if (tokenResult == null)
            {
                return;
            }

            client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", tokenResult.AccessToken);

            HttpResponseMessage response = await client.GetAsync(strBaseAddress + "/api/values");
            
        }
        
     public static async Task<string> GetAccessToken()
        {
            AuthenticationContext currentContext = null;
            AuthenticationResult tokenResult = null;
            string strAccessToken = "";
            string strtokenpath="";
            try
            {
                // Product.CurrentPath("Token", true) supplies the folder; the tenant name plus
                // ".dat" names the file.
                strtokenpath = Product.CurrentPath("Token", true) + "\\" + strTenantName+".dat";
                string authority = AzureSdkStandIn.Endpoints.Authority(strTenantName);
                currentContext = new AuthenticationContext(authority, false, new FileCache(strtokenpath));

                // With PromptBehavior.Never this succeeds only when the cache holds a usable
                // token. Otherwise it throws, the catch logs the error, and the method returns "".
                tokenResult = await currentContext.AcquireTokenAsync("https://management.azure.com/", clientId , redirectClientUri, new Microsoft.IdentityModel.Clients.ActiveDirectory.PlatformParameters(PromptBehavior.Never));
                strAccessToken = tokenResult.AccessToken;
            }
            catch (Exception ex)
            {
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog("Azure Common", "GetAccessToken", ex.Message);
            }
            return strAccessToken;

        }

    /// <summary>
    /// Works like the parameterless overload but takes client id, redirect URI and tenant from its
    /// parameters and reads no static fields.
    /// </summary>
    public async static Task<string> GetAccessToken(string ClientId, Uri redirectURI, string Tenantname)
        {
            string strAccessToken="";
            try
            {
                string filepath = Product.CurrentPath("Token", true) + "\\" + Tenantname + ".dat";
                // The cache file is keyed only by tenant name.
                string authority = AzureSdkStandIn.Endpoints.Authority(Tenantname);
                var authContext = new AuthenticationContext(authority, false, new FileCache(filepath));
                AuthenticationResult Result =  await authContext.AcquireTokenAsync("https://management.azure.com/", ClientId,redirectURI, new Microsoft.IdentityModel.Clients.ActiveDirectory.PlatformParameters(PromptBehavior.Never));

                strAccessToken = Result.AccessToken.ToString();

            }
            catch (Exception ex)
            {
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog("Common", "GetAccessToken", ex.Message);
            }
            return strAccessToken;
        }

        public static async Task<bool> ConnectToClientAzureTenant()
        {
            string authority;
            AuthenticationContext context = null;
            ClientCredential credential = null;
            try
            {
                
                authority = AzureSdkStandIn.Endpoints.Authority(strTenantName);
                context = new Microsoft.IdentityModel.Clients.ActiveDirectory.AuthenticationContext(authority, false);
                credential = new ClientCredential(clientId , clientsecret );
                // The token is discarded, so true only means the tenant accepted the client id and
                // secret. No file cache is passed here.
                AuthenticationResult result = await context.AcquireTokenAsync("https://management.azure.com/", credential);
                return true;
            }
            catch (Exception ex)
            {
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog("Azure Common", "ConnectToClientAzureTenant", ex.Message);
                return false;
            }

        }
        public static async Task<Tuple<bool, string>> ConnectToNativeClientAzureTenant()
        {
            AuthenticationContext currentContext = null;
            AuthenticationResult tokenResult = null;
            string strtokenpath="";
            try
            {
                strtokenpath = Product.CurrentPath("Token", true) + "\\" + strTenantName + ".dat";

                string authority = AzureSdkStandIn.Endpoints.Authority(strTenantName);
                currentContext = new AuthenticationContext(authority, false, new FileCache(strtokenpath));

                // PromptBehavior.Always shows the sign-in UI. The resulting token lands in the
                // tenant's cache file, where later GetAccessToken calls can find it without
                // prompting.
                tokenResult = await currentContext.AcquireTokenAsync("https://management.azure.com/", clientId, redirectClientUri, new Microsoft.IdentityModel.Clients.ActiveDirectory.PlatformParameters(PromptBehavior.Always));
                // Item2 holds the user's given name on success and the exception message on
                // failure, so callers must check Item1 before using it.
                return  Tuple.Create(true, tokenResult.UserInfo.GivenName);
            }
            catch (Exception ex)
            {
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog("Azure Common", "ConnectToClientAzureTenant", ex.Message);
                return Tuple.Create(false, ex.Message);
            }

        }
    }
}
