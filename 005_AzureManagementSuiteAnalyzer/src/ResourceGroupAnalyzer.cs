/*
 * Builds a resource-group report in two steps. CollectReport hands the connection settings to a
 * ResourceGroupCollection, along with a table name and column list chosen from ReportName, awaits
 * its Collect, and then keeps that run's generation time and session index. Query then uses the
 * same table and columns to build a SELECT DISTINCT limited to that session index. Read Query only
 * after CollectReport completes; until then the session index is 0 and Generatedon is
 * DateTime.MinValue.
 */
using Azure_Management_Suite_Collection;
using System;
using System.Threading.Tasks;
using Azure_Management_Suite_Common;

namespace Azure_Management_Suite_Analyzer
{
    public class ResourceGroupAnalyzer
    {
        public string ClientId { get; set; }
        public Uri redirectClientUri { get; set; }
        public string WebAppURL { get; set; }
        public string strBaseAddress { get; set; }
        public string strTenantName { get; set; }
        public string ClientSecret { get; set; }
        public string ReportName { get; set; }
        public string TabName { get; set; }
        public string DatabaseName { get; set; }
        /// <summary>
        /// Written only by CollectReport, from the collector's SessionIndex, and used in the WHERE
        /// clause of Query.
        /// </summary>
        private int mSessionIndex;
        public int sessionIndex
        {
            get
            {
                return mSessionIndex;
            }
        }
        private DateTime GeneratedTime;
        public DateTime Generatedon
        {
            get
            {
                return GeneratedTime;
            }
        }
    
        /// <summary>
        /// ReportName must be set before calling, because TableName and Fields are computed from it
        /// here. Results are copied back only after the await, so if Collect throws, the earlier
        /// session index and time remain.
        /// </summary>
        public async Task CollectReport()
        {
            ResourceGroupCollection rgCollection = new ResourceGroupCollection();
            rgCollection.clientId = ClientId;
            rgCollection.clientSecret = ClientSecret;
            rgCollection.TableName = TableName;
            rgCollection.ReportName = ReportName;
            rgCollection.Fields = Fields;
            rgCollection.TabName = TabName;
            rgCollection.DatabaseName = DatabaseName;
            rgCollection.strTenantName = strTenantName;
            rgCollection.redirectClientUri = redirectClientUri;
                
            await rgCollection.Collect();

            GeneratedTime =  rgCollection.Generatedon;
            mSessionIndex = rgCollection.SessionIndex;
        }

        /// <summary>
        /// Example: ReportName "Deployments List" with session index 12 gives SELECT DISTINCT
        /// [Deployment Name],...,[Subscription Id] From [...tblDeploymentsList] Where [Session
        /// Index] =12.
        /// </summary>
        public string Query
        {
            get
            {
                return string.Concat(new string[] {
                "SELECT DISTINCT ",
                this.Fields,
                " From ",
                this.TableName,
                SessionFilter
                });
            }
        }

        string SessionFilter
        {
            get
            {
                // The integer follows the equals sign with no space.
                return " Where [Session Index] =" + sessionIndex;
            }
        }
        public string Fields
        {
            get
            {
                string resField = "";
                // Matching is exact and case-sensitive. An unmatched or null ReportName yields an
                // empty column list.
                switch (ReportName)
                {
                    case "Resources List":
                        resField = "[Resource Name],[Type],[Resource URI],[Location],[Resource Group Name],[Subscription Name],[Subscription Id]";
                        break;
                    case "Deployments List":
                        resField = "[Deployment Name],[Deployment Date],[Status],[Duration],[Resource Group Name],[Subscription Name],[Subscription Id]";
                        break;
                    case "Administrative Account Privileges":
                        resField = "[Account Name], [Account Type], [Directory Role], [Resource Name], [Resource Group], [Subscription Name], [Subscription Id]";
                        break;
                    default:
                        break;
                }
                return resField;
            }
        }
        public string TableName
        {
            get
            {
                string tableName = "";
                // Each report name maps to a bracketed table name: the GetTableResName result plus
                // a fixed suffix. An unmatched name gives an empty string.
                switch (ReportName)
                {
                    case "Resources List":
                        tableName = @"[" + DataHandler.GetTableResName() + "tblResourcesList]";
                        break;
                    case "Deployments List":
                        tableName = @"[" + DataHandler.GetTableResName() + "tblDeploymentsList]";
                        break;
                    case "Administrative Account Privileges":
                        tableName = @"[" + DataHandler.GetTableResName() + "tblAdminPrivilegesResources]";
                        break;
                    default:
                        break;
                }
                return tableName;
            }
        }
    }
}
