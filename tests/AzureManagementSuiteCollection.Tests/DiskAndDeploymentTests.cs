using System.Data;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using Azure_Management_Suite_Common;
using Microsoft.IdentityModel.Clients.ActiveDirectory;
using Newtonsoft.Json.Linq;
using Xunit;

namespace AzureManagementSuiteCollection.Tests
{
    // A VM's OS disk and its deployment's outputs against an edited Azure stand-in.
    public partial class CollectionTests
    {
        // web02 made from an attached disk, with no image: its OS disk fills the row added for it.
        [Fact]
        public Task OSDiskOfAVMWithoutAnImageIsCollected()
        {
            return WithEditedStandIn(tenant =>
            {
                ((JObject)tenant["subscriptions"][0]["resources"].Single(r => (string)r["name"] == "web02")["properties"]["storageProfile"]).Remove("imageReference");
            }, async () =>
            {
                DataRow[] rows = await VirtualMachines("VMs Configuration Report", "Storage");
                Assert.Contains(rows, r => (string)r["VM Name"] == "web02" && (string)r["OS Disk Name"] == "web02_OsDisk" && (string)r["Disk Name"] == "web02-data0");
            });
        }

        // The VM's deployment output, whose value holds a colon and a comma, is read whole.
        [Fact]
        public Task DeploymentOutputOfAVMIsReadWhole()
        {
            return WithEditedStandIn(tenant =>
            {
                tenant["subscriptions"][0]["deployments"].Single(d => (string)d["name"] == "web01-deployment")["properties"]["outputs"] = JObject.Parse("{siteUrl:{type:'String',value:'https://web01.contoso.com:8443/a,b'}}");
            }, async () =>
            {
                AuthenticationContext context = new AuthenticationContext(AzureSdkStandIn.Endpoints.Authority(Tenant), false, new FileCache(Product.CurrentPath("Token", true) + "\\" + Tenant + ".dat"));
                string token = (await context.AcquireTokenAsync("https://management.core.windows.net/", ClientId, new UserPasswordCredential("admin@" + Tenant, "Stand-in#1"))).AccessToken;
                MethodInfo read = typeof(Azure_Management_Suite_Collection.Virtual_Machines).GetMethod("GetDeploymentResourceOperation", BindingFlags.Instance | BindingFlags.NonPublic);
                Assert.Equal("https://web01.contoso.com:8443/a,b", await (Task<string>)read.Invoke(new Azure_Management_Suite_Collection.Virtual_Machines(), new object[] { token, Subscription, "rg-web", "web01", CancellationToken.None }));
            });
        }
    }
}
