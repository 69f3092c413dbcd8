using System;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Azure_Management_Suite_Analyzer;
using Azure_Management_Suite_Collection;
using Azure_Management_Suite_Common;
using Xunit;

namespace AzureManagementSuiteCollection.Tests
{
    // Rows of a subscription, resource group or IP configuration against the Azure stand-in: the
    // tenant has Contoso Production, then Contoso Development.
    public partial class CollectionTests
    {
        async Task<DataRow[]> Network(string report, string tab)
        {
            string db = Database("Networking");
            NetworkAnalyzer analyzer = new NetworkAnalyzer { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, ReportName = report, TabName = tab, DatabaseName = db };
            await analyzer.CollectReport();
            return Rows(db, analyzer.Query);
        }

        // nic-web02's IP configuration has no public address; Subnet-2 of the classic network has
        // no security group, while Subnet-1 before it has one.
        [Fact]
        public async Task AddressesAndGroupsMissingFromARowAreLeftEmpty()
        {
            SignIn();
            Assert.Contains(await Network("Resource Groups Network Details", "Network Interfaces"), r => (string)r["Network Interface Name"] == "nic-web02" && (string)r["Private IP Address"] == "10.0.1.5");
            Assert.Equal("", (await Network("Classic Network Details", "Virtual Networks")).Single(r => (string)r["Subnet Name"] == "Subnet-2")["Network Group"]);
        }

        [Fact]
        public async Task RolesOfANodeComeFromItsOwnSubscription()
        {
            SignIn();
            SubscriptionsCollection dev = await ResourceGroupNode("rg-dev");
            ManageACLCollection roles = new ManageACLCollection { clientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, strACLCollectionReportName = "RolesforModifyOption", objTreeViewItemCollection = dev };
            await roles.CollectReport();
            Assert.Contains(roles.lstRoles, r => r.RoleID.Value == "/subscriptions/" + Development + "/providers/Microsoft.Authorization/roleDefinitions/acdd72a7-3385-48ef-bd42-f606fba81ae7");
        }

        // The application's service principal is offered with its own object id, the one a role
        // assignment takes.
        [Fact]
        public async Task ServicePrincipalIsOfferedWithItsOwnId()
        {
            SignIn();
            ManageACLCollection accounts = new ManageACLCollection { clientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, strACLCollectionReportName = "RolesAndUsers", objTreeViewItemCollection = await ResourceGroupNode("rg-data") };
            await accounts.CollectReport();
            Assert.Equal("c3000000-0000-4000-8000-000000000001", accounts.lstUsersandGroups.Single(a => a.IconUri == "/Images/application.png").AccountID);
        }

        // The stand-in paging its lists by 2: contoso-classic is the third resource group, sql01
        // the third VM.
        [Fact]
        public Task LaterPagesOfResourceGroupsAndVMsAreRead()
        {
            return WithPagedStandIn(async () =>
            {
                string db = Database("ResourceGroups");
                ResourceGroupAnalyzer resources = new ResourceGroupAnalyzer { ClientId = ClientId, redirectClientUri = Redirect, strTenantName = Tenant, ReportName = "Resources List", DatabaseName = db };
                await resources.CollectReport();
                Assert.Contains(Rows(db, resources.Query), r => r.ItemArray.Contains("classicvm01"));
                Assert.Contains(await VirtualMachines("VMs Configuration Report", "Storage"), r => r.ItemArray.Contains("sql01_OsDisk"));
            });
        }
    }
}
