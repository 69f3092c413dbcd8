using System;
using System.IO;
using System.Linq;
using Azure_Management_Suite;
using Azure_Management_Suite_Common;
using Xunit;

// Product paths are process-wide: the test classes of this assembly run one after the other.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace AzureManagementSuite.Tests
{
    // The tenant's application secret is saved with its details, as "add a tenant" saves them, and
    // read back with them for the reports (the window fills TenantReport from that list).
    public class TenantSecretTests : IDisposable
    {
        readonly string root = Path.Combine(Path.GetTempPath(), "amssecret" + Guid.NewGuid().ToString("N"));

        public TenantSecretTests()
        {
            Directory.CreateDirectory(Path.Combine(root, "Azure", "Settings"));
            Product.CommonApplicationDataFolder = root;
            Azure_Management_Suite_Common.ProductConfiguration.ConfigurationManager.ProductConfig = new Configuration { CommonAppDataPath = root };
            Azure_Management_Suite_Common.ProductConfiguration.ConfigurationManager.Serialize();
        }

        public void Dispose() => Directory.Delete(root, true);

        [Fact]
        public void SecretIsKeptWithTheTenant()
        {
            string file = Path.Combine(root, "Azure", "Settings", "TenantDetails.xml");
            // A file saved before secrets were kept: its row gets the secret on the next save.
            File.WriteAllText(file, "<TENANTPROFILE><Tenant_x0020_Details><TenantName>contoso.onmicrosoft.com</TenantName><UserName>Admin</UserName><ClientID>c1</ClientID><ReDirectURL>urn:ietf:wg:oauth:2.0:oob</ReDirectURL></Tenant_x0020_Details></TENANTPROFILE>");
            mGlob.CheckandCreateTenantSettings(file, "contoso.onmicrosoft.com", "Admin", "c1", "urn:ietf:wg:oauth:2.0:oob", "stand-in-secret");
            using (TenantSettingsReader reader = new TenantSettingsReader())
                Assert.Equal("stand-in-secret", reader.ReadTenantSettings().Single().ClientSecret);
        }
    }
}
