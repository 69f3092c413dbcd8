/*
 * Runs a network report and builds the SQL that reads its stored rows back. ReportName and TabName
 * are the inputs that decide everything: ReportName picks one of two collectors in CollectReport,
 * and the pair of names picks the table and column lists in TableName, FieldsForCollection and
 * Fields. CollectReport hands the chosen collector the table and the full column list, then
 * records the session index and generation time the collector reports. Query should be read after
 * that, because its WHERE clause filters on the recorded session index, which stays 0 until a
 * collection finishes. Unrecognised names produce empty strings or leave state unchanged rather
 * than raising an error.
 */
using Azure_Management_Suite_Collection;
using Azure_Management_Suite_Common;
using System;
using System.Data.SQLite;
using System.Threading.Tasks;

namespace Azure_Management_Suite_Analyzer
{
    public class NetworkAnalyzer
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
        /// Copied from the collector's SessionIndex after a successful CollectReport. It stays 0 if
        /// CollectReport has not run or ReportName matched neither branch.
        /// </summary>
        int _sessionIndex;
        public int sessionIndex { get { return _sessionIndex; } }

        /// <summary>
        /// Holds DateTime.MinValue until a collection finishes. Otherwise it is whatever time the
        /// collector reported.
        /// </summary>
        DateTime _Generatedon;
        public DateTime Generatedon { get { return _Generatedon; } }

        /// <summary>
        /// Has no try/catch, unlike the manager classes, so exceptions from either collector reach
        /// the caller. In that case the session index and generation time keep their earlier
        /// values.
        /// </summary>
        public async Task CollectReport()
        {
            // Exact, case-sensitive string match. Any other ReportName skips both branches, and
            // the method completes without doing anything.
            if (ReportName == "Resource Groups Network Details")
            {
                NetworkCollection objNetworkCollection = new NetworkCollection();
                objNetworkCollection.strTenantName = strTenantName;
                objNetworkCollection.clientId = ClientId;
                objNetworkCollection.clientSecret = ClientSecret;
                // TableName and FieldsForCollection are computed from ReportName and TabName at
                // this moment. TabName must therefore be set before CollectReport, not only before
                // Query is read.
                objNetworkCollection.TableName = TableName;
                objNetworkCollection.ReportName = ReportName;
                // The collector gets the full column list, including resource group location and
                // id. Query later reads back only the shorter Fields list.
                objNetworkCollection.Fields = FieldsForCollection;
                objNetworkCollection.TabName = TabName;
                objNetworkCollection.DatabaseName = DatabaseName;
                objNetworkCollection.redirectClientUri = redirectClientUri;
                await objNetworkCollection.Collect();

                // Read only after Collect returns, so these reflect the run that just finished.
                _Generatedon = objNetworkCollection.Generatedon;
                _sessionIndex = objNetworkCollection.SessionIndex;
            }
            else if (ReportName == "Classic Network Details")
            {
                // Same wiring as the resource-group branch, using the classic collector. The table
                // and column names it receives come from the classic cases below.
                NetworkCollectionClassic objNetworkCollectionClassic = new NetworkCollectionClassic();
                objNetworkCollectionClassic.strTenantName = strTenantName;
                objNetworkCollectionClassic.clientId = ClientId;
                objNetworkCollectionClassic.clientSecret = ClientSecret;
                objNetworkCollectionClassic.TableName = TableName;
                objNetworkCollectionClassic.ReportName = ReportName;
                objNetworkCollectionClassic.Fields = FieldsForCollection;
                objNetworkCollectionClassic.TabName = TabName;
                objNetworkCollectionClassic.DatabaseName = DatabaseName;
                objNetworkCollectionClassic.redirectClientUri = redirectClientUri;
                await objNetworkCollectionClassic.Collect();

                _Generatedon = objNetworkCollectionClassic.Generatedon;
                _sessionIndex = objNetworkCollectionClassic.SessionIndex;
            }
        }

        public string Query
        {
            get
            {
                // Example: with ReportName "Classic Network Details", TabName "Virtual Networks"
                // and session 7, this yields "SELECT DISTINCT [Virtual Network
                // Name],...,[Subscription Id] From [<prefix>tblVirtualNetworksClassic] Where
                // [Session Index] =7". With an unmatched pair, both Fields and TableName are empty
                // strings.
                return "SELECT DISTINCT " + Fields + " From " + TableName + WhereClause;
            }
        }

        string WhereClause
        {
            get
            {
                // The leading space separates this clause from the table name. The integer is
                // concatenated directly after "=" with no quoting.
                return " Where [Session Index] =" + sessionIndex;
            }
        }

        /// <summary>
        /// Column list sent to the collector. Subscription and resource group columns come first,
        /// then the object's own columns.
        /// </summary>
        public string FieldsForCollection
        {
            get
            {
                string strFields = "";
                // Each branch needs both names to match exactly. Combinations not listed, such as
                // "Classic Network Details" with "Network Interfaces", fall through to the empty
                // string.
                if ((ReportName == "Resource Groups Network Details") && (TabName == "Virtual Networks"))
                {
                    strFields = "[Subscription Name],[Subscription Id],[Resource Group Name],[Resource Group Location],[Resource Group ID],[Virtual Network Name],[Virtual Network Location],[Address Space],[DNS Server],[Peer Name],[Peer status],[Gateway transit],[Subnet Name],[Address range],[Network Group]";
                }
                else if ((ReportName == "Resource Groups Network Details") && (TabName == "Network Interfaces"))
                {
                    // Has no classic counterpart. Only the resource-group report has a Network
                    // Interfaces tab in these lists.
                    strFields = "[Subscription Name],[Subscription Id],[Resource Group Name],[Resource Group Location],[Resource Group ID],[Network Interface Name],[Network Interface Location],[IP Configuration name],[Public IP Address],[Private IP Address],[Assignment],[Subnet Name],[DNS Server],[Network Security Group Name]";
                }
                else if ((ReportName == "Resource Groups Network Details") && (TabName == "Network Security Groups"))
                {
                    strFields = "[Subscription Name],[Subscription Id],[Resource Group Name],[Resource Group Location],[Resource Group ID],[Network Security Group Name],[Network Security Group Location],[Inbound security rule],[Inbound security rule priority],[Inbound security rule Source],[Inbound security rule Source port range],[Inbound security rule Destination],[Inbound security rule Destination port range],[Inbound security rule Protocol],[Inbound security rule action],[Outbound security rule],[Outbound security rule priority],[Outbound security rule Source],[Outbound security rule Source port range],[Outbound security rule Destination],[Outbound security rule Destination port range],[Outbound security rule Protocol],[Outbound security rule action],[Network Interface Name]";
                }
                else if ((ReportName == "Classic Network Details") && (TabName == "Virtual Networks"))
                {
                    strFields = "[Subscription Name],[Subscription Id],[Virtual Network Name],[Virtual Network Location],[Address Space],[DNS Server Name],[DNS Server Address],[Subnet Name],[Address range],[Network Group]";
                }
                else if ((ReportName == "Classic Network Details") && (TabName == "Network Security Groups"))
                {
                    strFields = "[Subscription Name],[Subscription Id],[Network Security Group Name],[Network Security Group Location],[Inbound security rule],[Inbound security rule priority],[Inbound security rule Source],[Inbound security rule Source port range],[Inbound security rule Destination],[Inbound security rule Destination port range],[Inbound security rule Protocol],[Inbound security rule action],[Outbound security rule],[Outbound security rule priority],[Outbound security rule Source],[Outbound security rule Source port range],[Outbound security rule Destination],[Outbound security rule Destination port range],[Outbound security rule Protocol],[Outbound security rule action]";
                }
                // Returns "" when no branch matched. CollectReport still passes that empty string
                // to the collector.
                return strFields;
            }
        }

        /// <summary>
        /// Column list used by Query. It holds the same columns as FieldsForCollection but puts the
        /// object's columns first and the subscription columns last. For resource-group tabs it
        /// drops Resource Group Location and Resource Group ID. For example, Virtual Networks drops
        /// from 15 columns to 13.
        /// </summary>
        public string Fields
        {
            get
            {
                string strFields = "";
                if ((ReportName == "Resource Groups Network Details") && (TabName == "Virtual Networks"))
                {
                    strFields = "[Virtual Network Name],[Virtual Network Location],[Address Space],[DNS Server],[Peer Name],[Peer status],[Gateway transit],[Subnet Name],[Address range],[Network Group],[Resource Group Name],[Subscription Name],[Subscription Id]";
                }
                else if ((ReportName == "Resource Groups Network Details") && (TabName == "Network Interfaces"))
                {
                    strFields = "[Network Interface Name],[Network Interface Location],[IP Configuration name],[Public IP Address],[Private IP Address],[Assignment],[Subnet Name],[DNS Server],[Network Security Group Name],[Resource Group Name],[Subscription Name],[Subscription Id]";
                }
                else if ((ReportName == "Resource Groups Network Details") && (TabName == "Network Security Groups"))
                {
                    strFields = "[Network Security Group Name],[Network Security Group Location],[Inbound security rule],[Inbound security rule priority],[Inbound security rule Source],[Inbound security rule Source port range],[Inbound security rule Destination],[Inbound security rule Destination port range],[Inbound security rule Protocol],[Inbound security rule action],[Outbound security rule],[Outbound security rule priority],[Outbound security rule Source],[Outbound security rule Source port range],[Outbound security rule Destination],[Outbound security rule Destination port range],[Outbound security rule Protocol],[Outbound security rule action],[Network Interface Name],[Resource Group Name],[Subscription Name],[Subscription Id]";
                }
                else if ((ReportName == "Classic Network Details") && (TabName == "Virtual Networks"))
                {
                    strFields = "[Virtual Network Name],[Virtual Network Location],[Address Space],[DNS Server Name],[DNS Server Address],[Subnet Name],[Address range],[Network Group],[Subscription Name],[Subscription Id]";
                }
                else if ((ReportName == "Classic Network Details") && (TabName == "Network Security Groups"))
                {
                    strFields = "[Network Security Group Name],[Network Security Group Location],[Inbound security rule],[Inbound security rule priority],[Inbound security rule Source],[Inbound security rule Source port range],[Inbound security rule Destination],[Inbound security rule Destination port range],[Inbound security rule Protocol],[Inbound security rule action],[Outbound security rule],[Outbound security rule priority],[Outbound security rule Source],[Outbound security rule Source port range],[Outbound security rule Destination],[Outbound security rule Destination port range],[Outbound security rule Protocol],[Outbound security rule action],[Subscription Name],[Subscription Id]";
                }
                return strFields;
            }
        }

        /// <summary>
        /// Both CollectReport and Query use this, so the collector writes to and the query reads
        /// from the same table for a given report and tab.
        /// </summary>
        public string TableName
        {
            get
            {
                string strTableName = "";
                if ((ReportName == "Resource Groups Network Details") && (TabName == "Virtual Networks"))
                {
                    // The prefix comes from DataHandler.GetTableResName, and the square brackets
                    // quote the whole prefixed name as one SQL identifier.
                    strTableName = "[" + DataHandler.GetTableResName() + "tblVirtualNetworks]";
                }
                else if ((ReportName == "Resource Groups Network Details") && (TabName == "Network Interfaces"))
                {
                    strTableName = "[" + DataHandler.GetTableResName() + "tblNetworkInterfaces]";
                }
                else if ((ReportName == "Resource Groups Network Details") && (TabName == "Network Security Groups"))
                {
                    strTableName = "[" + DataHandler.GetTableResName() + "tblNetworkSecurityGroups]";
                }
                else if ((ReportName == "Classic Network Details") && (TabName == "Virtual Networks"))
                {
                    // Classic tables share the base names of the resource-group tables with a
                    // "Classic" suffix, so the two report types are stored separately.
                    strTableName = "[" + DataHandler.GetTableResName() + "tblVirtualNetworksClassic]";
                }
                else if ((ReportName == "Classic Network Details") && (TabName == "Network Security Groups"))
                {
                    strTableName = "[" + DataHandler.GetTableResName() + "tblNetworkSecurityGroupsClassic]";
                }
                // Empty for any unmatched pair. Query then contains "From" followed by no table
                // name.
                return strTableName;
            }
        }
    }
}
