/*
 * Builds SQL server reports in two steps. CollectReport configures a SQLCollection with tenant,
 * client id, redirect URI and a table and column list picked from ReportName, awaits Collect, and
 * then records the generation time and session index it reports. Query then selects the distinct
 * rows of that table for that session index. Because the session index stays 0 until CollectReport
 * finishes, Query is only meaningful after that call.
 */
using Azure_Management_Suite_Collection;
using System;
using System.Data;
using System.Threading.Tasks;
using Azure_Management_Suite_Common;

namespace Azure_Management_Suite_Analyzer
{
    public class SQLAnalyzer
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
        /// Filled from the collector's SessionIndex after Collect. It is read through sessionIndex
        /// and becomes the WHERE value in Query.
        /// </summary>
        private int mSessionIndex;
        public int sessionIndex
        {
            get
            {
                return mSessionIndex;
            }
        }

        /// <summary>
        /// Holds DateTime.MinValue until CollectReport copies the collector's Generatedon.
        /// </summary>
        private DateTime GeneratedTime;
        public DateTime Generatedon
        {
            get
            {
                return GeneratedTime;
            }
        }
        /// <summary>
        /// Unlike the other analyzers, this one assigns no client secret to the collector.
        /// TableName and Fields are evaluated from ReportName at assignment. The session index and
        /// time are read back only after the await completes without throwing.
        /// </summary>
        public async Task CollectReport()
        {
            SQLCollection sqlCollection = new SQLCollection();
            sqlCollection.strTenantName = strTenantName;
            sqlCollection.clientId = ClientId;
            sqlCollection.redirectClientUri = redirectClientUri;
            sqlCollection.TableName = TableName;
            sqlCollection.ReportName = ReportName;
            sqlCollection.Fields = Fields;
            sqlCollection.TabName = TabName;
            sqlCollection.DatabaseName = DatabaseName;
            await sqlCollection.Collect();
            GeneratedTime = sqlCollection.Generatedon;
            mSessionIndex = sqlCollection.SessionIndex;
        }
        /// <summary>
        /// Example: ReportName "List of Firewall rules" with session index 3 gives SELECT DISTINCT
        /// [Rule Name],...,[Subscription Id] From [...tblSQLFirewallrules] Where [Session Index]
        /// =3. Fields and TableName are recomputed on every read.
        /// </summary>
        public string Query
        {
            get
            {
                return string.Concat(new string[]
                {
                    "SELECT DISTINCT ",
                    Fields,
                    " From ",
                    TableName,
                    SessionFilter
                });
            }
        }
        string SessionFilter
        {
            get
            {
                // The leading space separates the clause from the table name. The integer is
                // appended directly after the equals sign.
                return " Where [Session Index] =" + sessionIndex;
            }
        }
        public string Fields
        {
            get
            {
                string resField = "";
                // Five report names are recognised, compared with == (exact, case-sensitive). A
                // null or unmatched name falls through every branch.
                if (this.ReportName == "SQL Servers")
                {
                    resField = "[SQL Server Name],[SQL Server Full name],[Location],[Subscription Name],[Subscription Id],[Resource Group Name],[Resource ID],[Server admin account],[Quota Name],[Quota Value],[Active Directory admin name],[Active Directory admin ID]";
                }
                else if (this.ReportName == "SQL Databases")
                {
                    resField = "[SQL Database Name],[State],[Subscription Name],[Subscription Id],[Resource Group Name],[Resource Group ID],[Collation Name],[Creation Date],[Edition],[Database size],[Pricing tier]";
                }
                else if (this.ReportName == "Deleted Databases")
                {
                    resField = "[Server Name],[Database Name],[State],[Subscription Name],[Subscription Id],[Creation date],[Deletion date],[Edition],[Database size],[Recovery period start date]";
                }
                else if (this.ReportName == "Access Control Lists")
                {
                    resField = "[Server Name],[Account Name],[Account Type],[Role Assignment Name],[Created by],[Created on]";
                }
                else if (this.ReportName == "List of Firewall rules")
                {
                    resField = "[Rule Name],[Start IP Address],[End IP Address],[State],[Server Name],[Resource Group],[Subscription Name],[Subscription Id]";
                }
                // Still empty when no branch matched, so Query would contain no column list.
                return resField;
            }
        }
        public string TableName
        {
            get
            {
                // Uses the same five names and order as Fields, so each column list pairs with its
                // table. The bracketed name is the GetTableResName result followed by a fixed
                // table suffix.
                string tableName = "";
                if (this.ReportName == "SQL Servers")
                {
                    tableName = @"[" + DataHandler.GetTableResName() + "tblSQLServer]";
                }
                else if (this.ReportName == "SQL Databases")
                {
                    tableName = @"[" + DataHandler.GetTableResName() + "tblSQLDatabase]";
                }
                else if (this.ReportName == "Deleted Databases")
                {
                    tableName = @"[" + DataHandler.GetTableResName() + "tblSQLDeletedDatabase]";
                }
                else if (this.ReportName == "Access Control Lists")
                {
                    tableName = @"[" + DataHandler.GetTableResName() + "tblAccessControlList]";
                }
                else if (this.ReportName == "List of Firewall rules")
                {
                    tableName = @"[" + DataHandler.GetTableResName() + "tblSQLFirewallrules]";
                }
                return tableName;
            }
        }
    }
}
