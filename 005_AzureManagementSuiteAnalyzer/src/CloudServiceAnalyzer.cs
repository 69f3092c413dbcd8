/*
 * Collects classic cloud service data for one report tab and builds the query that reads back that
 * collection run. TabName chooses both the column list and the table, from Summary, Role
 * Instances, Certificates or Storage. The two switches must stay in step. CollectReport hands
 * these names and the credentials to a CloudServices_Classic collector and awaits Collect. It then
 * keeps the collector's generation time and session index, which Query uses as its filter.
 */
#region "Imports"
using Azure_Management_Suite_Common;
using Azure_Management_Suite_Collection;
using System;
using System.Threading.Tasks;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Xml.Serialization;
using System.Security;
#endregion
namespace Azure_Management_Suite_Analyzer
{
    public class CloudServiceAnalyzer
    {
        #region "Properties"

        public string ClientId { get; set; }
        public Uri redirectClientUri { get; set; }
        public string WebAppURL { get; set; }
        public string strBaseAddress { get; set; }
        public string strTenantName { get; set; }
        public string ClientSecret { get; set; }
        public string ReportName { get; set; }
        public string TabName { get; set; }
        public string DatabaseName { get; set; }

        #endregion

        #region "ReadOnly Properties"
        private int _SessionIndex = 0;
        public int sessionIndex { get { return _SessionIndex; } }

        private DateTime _generatedon;
        public DateTime Generatedon { get { return _generatedon; } }

        #endregion

        #region "CollectReport"

        /// <summary>
        /// Set TabName before calling. Fields and TableName are evaluated when the collector is
        /// built, so changing the tab afterwards makes Query read a different table from the one
        /// collected.
        /// </summary>
        public async Task CollectReport()
        {
            Azure_Management_Suite_Collection.CloudServices_Classic objCloudCollection = new Azure_Management_Suite_Collection.CloudServices_Classic()
            {

                clientId = ClientId,
                clientSecret = ClientSecret,
                TableName = TableName,
                ReportName = ReportName,
                Fields = Fields,
                TabName = TabName,
                DatabaseName = DatabaseName,
                redirectClientUri = redirectClientUri,
                strTenantName = strTenantName
            };
            await objCloudCollection.Collect();

            // Assigned only once Collect returns; an exception leaves the previous session index
            // and time in place.
            _generatedon = objCloudCollection.Generatedon;
            _SessionIndex = objCloudCollection.SessionIndex;
        }
        #endregion

        #region "query"

        /// <summary>
        /// Query logic for Cloud Service Analyzer
        /// </summary>
        public string Query
        {
            get
            {
                // Example: TabName "Certificates" and session 7 give "SELECT DISTINCT
                // [Subscription Name],...,[Expires On] From [<prefix>tblCloudServiceCertificates]
                // Where [Session Index] =7".
                return "SELECT DISTINCT " + Fields + " From " + TableName + SessionFilter;
            }
        }

        private string SessionFilter
        {
            get
            {
                return " Where [Session Index] =" + sessionIndex;
            }
        }

        public string Fields
        {
            get
            {
                string Fields = "";
                // An unknown or null TabName returns an empty list, and TableName does the same,
                // so Query becomes "SELECT DISTINCT  From  Where [Session Index] =N".
                switch (TabName)
                {
                    case "Summary":
                        Fields = "[Subscription Name], [Subscription Id], [Resource Group Name] , [Deployment Name(Slot)] , [Cloud Service Name]  , [Location] , [Status] , [Public IP Address] ,[Site URL] ,[Resverse DNS FQDN] , [Date Created]";
                        break;

                    case "Role Instances":
                        Fields = "[Subscription Name],[Cloud Service Name],[Deployment Name],[Role Name], [Role Instance Name],[Role Size], [Status],[Private IP Address], [Update Domain] , [Fault Domain]";
                        break;

                    case "Certificates":
                        Fields = "[Subscription Name],[Cloud Service Name],[Certificate Name],[Status],[ThumbPrint],[Expires On]";
                        break;

                    case "Storage":
                        // The Storage tab lists disk columns and pairs with the classic VM storage
                        // table in TableName.
                        Fields = "[Subscription Name],[Subscription Id] ,[Resource Group Name] ,[VM Name] ,[Name] ,[Host Caching] ,[IO Type] ,[Operating System],[Source Image Name] ,[Resized Size GB] , [Storage Name],[LogicalDiskSizeInGB],[LogicalUnitNumber]";
                        break;
                }
                return Fields;
            }
        }

        public string TableName
        {
            get
            {
                string TableName = "";
                // Each case pairs with the case of the same name in Fields, so adding a tab means
                // adding it to both switches.
                switch (TabName)
                {
                    case "Summary":
                        TableName = "[" + DataHandler.GetTableResName() + "tblAzureCloudServiceDetails]";
                        break;

                    case "Role Instances":
                        TableName = "[" + DataHandler.GetTableResName() + "tblCloudRoleInstances]";
                        break;

                    case "Certificates":
                        TableName = "[" + DataHandler.GetTableResName() + "tblCloudServiceCertificates]";
                        break;

                    case "Storage":
                        TableName = "[" + DataHandler.GetTableResName() + "tblClassicVMStorageInfo]";
                        break;

                }
                return TableName;
            }
        }
        #endregion

    }
}
