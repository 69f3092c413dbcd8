/*
 * Sends a virtual machine report request to one of two collection classes, then builds the SQL
 * SELECT that reads the collected rows back. CollectReport copies the credentials and report
 * settings onto a Virtual_Machines or CloudServices object, awaits its collection, and keeps that
 * object's session index and generation time. Query joins Fields, TableName and FilterClause, and
 * all three are worked out from ReportName and TabName. The session filter uses the index captured
 * by CollectReport, so CollectReport must finish before Query for session-filtered reports. A
 * report or tab name that matches none of the literals gives empty column and table text.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Data.SQLite;

namespace Azure_Management_Suite_Analyzer
{
    /// <summary>
    /// Holds one report request: what to collect, where to store it and how to authenticate. It
    /// also exposes the query that reads the results back after collection.
    /// </summary>
    public class VirtualMachineReports
    {
        /// <summary>
        /// ClientId, ClientSecret, redirectClientUri and strTenantName are copied unchanged onto
        /// whichever collector CollectReport creates. Nothing else in this class reads them.
        /// </summary>
        public string ClientId
        {
            get;
            set;
        }

        public Uri redirectClientUri
        {
            get;
            set;
        }

        public string WebAppURL
        {
            get;
            set;
        }

        public string strBaseAddress
        {
            get;
            set;
        }

        public string strTenantName
        {
            get;
            set;
        }
        
        public string ClientSecret
        {
            get;
            set;
        }

        /// <summary>
        /// ReportName drives every decision here: which collector runs, which columns and table are
        /// queried, and whether a session filter is added. Matching is exact and case-sensitive
        /// against the string literals, so a single differing character sends the request down the
        /// default paths.
        /// </summary>
        public string ReportName
        {
            get;
            set;
        }

        /// <summary>
        /// ReportCategory is passed only to the Virtual_Machines collectors, not to CloudServices.
        /// </summary>
        public string ReportCategory
        {
            get;
            set;
        }

        /// <summary>
        /// TabName is read only for "VMs Configuration Report" and "Classic VMs Configuration
        /// Report". For every other report it has no effect on Fields or TableName.
        /// </summary>
        public string TabName
        {
            get;
            set;
        }

        /// <summary>
        /// DatabaseName is handed to the collector; Query does not use it.
        /// </summary>
        public string DatabaseName
        {
            get;
            set;
        }

        /// <summary>
        /// Backing field for sessionIndex. It is set only by CollectReport from the collector's
        /// SessionIndex and stays 0 until a collection completes.
        /// </summary>
        int sessionInd;

        public int sessionIndex
        {
           get
           {
               return sessionInd;
           }
        }

        /// <summary>
        /// Backing field for Generatedon. It holds default(DateTime), which is DateTime.MinValue,
        /// until CollectReport finishes, because nothing else assigns it.
        /// </summary>
        DateTime generatedTime;

        public DateTime Generatedon
        {
           get
           {
               return generatedTime;
           }
        }

        /// <summary>
        /// Picks a collector by ReportName, fills it from this object's properties and awaits it.
        /// It then records the session index and time that the collector reports. An exception from
        /// the collector propagates, and the two recorded values then keep whatever they held
        /// before.
        /// </summary>
        public async Task CollectReport()
        {
            switch (ReportName)
            {
                // Resource-manager configuration and up-time reports go to
                // Virtual_Machines.Collect.
                case "VMs Configuration Report":
                case "UP Time History":
                    Azure_Management_Suite_Collection.Virtual_Machines AzureMVMObj = new Azure_Management_Suite_Collection.Virtual_Machines();
                    AzureMVMObj.clientId = ClientId;
                    AzureMVMObj.clientSecret = ClientSecret;
                    // TableName and Fields are computed properties, so they are evaluated here
                    // from the current ReportName and TabName. Both must be set before this call,
                    // or the collector receives empty strings.
                    AzureMVMObj.TableName = TableName;
                    AzureMVMObj.ReportName = ReportName;
                    AzureMVMObj.Fields = Fields;
                    AzureMVMObj.TabName = TabName;
                    AzureMVMObj.ReportCategory = ReportCategory;
                    AzureMVMObj.DatabaseName = DatabaseName;
                    AzureMVMObj.redirectClientUri = redirectClientUri;
                    AzureMVMObj.strTenantName = strTenantName;
                    await AzureMVMObj.Collect();
                    // These are read only after the await, so they reflect the finished collection
                    // and not a partial one.
                    generatedTime = AzureMVMObj.Generatedon;
                    sessionInd = AzureMVMObj.SessionIndex;
                    break;

                // The classic reports go to CloudServices instead. ReportCategory is not copied to
                // this collector.
                case "Classic VMs Configuration Report":
                case "UP Time History (Classic)":

                    Azure_Management_Suite_Collection.CloudServices AzureVMObj = new Azure_Management_Suite_Collection.CloudServices();
                    AzureVMObj.clientId = ClientId;
                    AzureVMObj.clientSecret = ClientSecret;
                    AzureVMObj.TableName = TableName;
                    AzureVMObj.ReportName = ReportName;
                    AzureVMObj.Fields = Fields;
                    AzureVMObj.TabName = TabName;
                    AzureVMObj.DatabaseName = DatabaseName;
                    AzureVMObj.redirectClientUri = redirectClientUri;
                    AzureVMObj.strTenantName = strTenantName;
                    await AzureVMObj.Collect();
                    generatedTime = AzureVMObj.Generatedon;
                    sessionInd = AzureVMObj.SessionIndex;
                    break;
                // Every other report name, including names with no entry in Fields or TableName,
                // runs Virtual_Machines.CollectVM rather than Collect.
                default:
                    Azure_Management_Suite_Collection.Virtual_Machines AzureCommonVMObj = new Azure_Management_Suite_Collection.Virtual_Machines();
                    AzureCommonVMObj.clientId = ClientId;
                    AzureCommonVMObj.clientSecret = ClientSecret;
                    AzureCommonVMObj.TableName = TableName;
                    AzureCommonVMObj.ReportName = ReportName;
                    AzureCommonVMObj.Fields = Fields;
                    AzureCommonVMObj.TabName = TabName;
                    AzureCommonVMObj.ReportCategory = ReportCategory;
                    AzureCommonVMObj.DatabaseName = DatabaseName;
                    AzureCommonVMObj.redirectClientUri = redirectClientUri;
                    AzureCommonVMObj.strTenantName = strTenantName;
                    await AzureCommonVMObj.CollectVM();
                    generatedTime = AzureCommonVMObj.Generatedon;
                    sessionInd = AzureCommonVMObj.SessionIndex;
                    break;
            }
        }

        /// <summary>
        /// The query text is built by plain concatenation. For example, "List of VMs" with session
        /// index 3 gives "SELECT DISTINCT [VM Name], ... From [" + prefix + "tblVMlist] Where
        /// [Session Index] =3", where the prefix comes from DataHandler.GetTableResName(). DISTINCT
        /// removes duplicate rows across the chosen columns.
        /// </summary>
        public string Query
        {
            get
            {
                return "SELECT DISTINCT " + Fields + " From " + TableName + FilterClause;
            }
        }

        /// <summary>
        /// Returns either an empty string or a WHERE clause that limits rows to the session
        /// captured by CollectReport.
        /// </summary>
        private String FilterClause
        {
            get
            {
                string strFilter = "";
                // These history reports get no session filter, so their query reads rows from every
                // collection session in the table, not only the latest one. The up-time tables have
                // no [Session Index] column.
                if (ReportName != "Usage Timeline History" && ReportName != "User Log on/off History" && ReportName != "Password Change Report" && ReportName != "UP Time History" && ReportName != "UP Time History (Classic)")
                {
                    // The leading space lets this be appended straight after the table name. If
                    // CollectReport has not run, sessionIndex is 0 and the clause reads "Where
                    // [Session Index] =0".
                    strFilter = " Where [Session Index] =" + sessionIndex;
                }
                return strFilter;
            }
        }

        /// <summary>
        /// Maps ReportName, and TabName for the two configuration reports, to a comma-separated
        /// list of bracketed column names. Both Query and the collectors use this list. Any
        /// unmatched report or tab returns "".
        /// </summary>
        public string Fields
        {
            get
            {
                string strFields = "";
                switch (ReportName)
                {
                    case "Password Change Report":
                        strFields = "[VM Name],[Status],[Deployment Model],[Target Account Name],[Password Changed Status],[Change made by],[Change made on],[Resource Group Name],[Subscription Name],[Subscription Id]";
                        break;
                    case "Access Control Lists":
                        strFields = "[VM Name],[Status],[Location],[Deployment Model],[Account Name],[Account Type],[Role Assignment Name],[Created by],[Created on],[Resource Group Name] , [Subscription Name], [Subscription Id]";
                        break;
                    // The three up-time and usage history reports share the same nine columns, so
                    // their result sets line up column for column.
                    case "Usage Timeline History":
                        strFields = "[Subscription ID],[Subscription Name],[Resource Group Name],[VM Name] ,[Status],[Location],[Start Date Time],[End Date Time],[Duration]";
                        break;
                    case "User Log on/off History":
                        strFields = "[VM Name],[Status],[Location],[Account Name],[Account Type],[Log on Time],[Log off Time],[Duration],[Resource Group Name],[Subscription Name],[Subscription Id]";
                        break;
                    case "List of VMs":
                        strFields = "[VM Name], [Status], [Location], [Created Date], [Deployment Model], [Admin User Name], [Resource Group Name], [Subscription Name], [Subscription Id]";
                        break;
                    case "List Categories of VM":
                        strFields = "[VM Name], [Status], [Location], [Publisher Name], [Publisher Offer], [Publisher sku],[Resource Group Name],[Subscription Name],[Subscription Id]";
                        break;
                    case "UP Time History (Classic)":
                        strFields = "[Subscription ID],[Subscription Name],[Resource Group Name],[VM Name] ,[Status],[Location],[Start Date Time],[End Date Time],[Duration]";
                        break;
                    case "Removed VMs":
                        strFields = "[VM Name],[Resource Group Name],[Subscription Name],[Subscription Id]";
                        break;
                    case "UP Time History":
                        strFields = "[Subscription ID],[Subscription Name],[Resource Group Name],[VM Name] ,[Status],[Location],[Start Date Time],[End Date Time],[Duration]";
                        break;
                    // The classic configuration report has no "OS" case here, so an "OS" tab gives
                    // "" in the same way an unknown tab does.
                    case "Classic VMs Configuration Report":
                        switch (TabName)
                        {
                            case "Summary":
                                strFields = "[Subscription Name],[Subscription Id],[Resource Group Name],[VM Name],[VM Type],[Status],[DNS Name],[Location]";
                                break;
                            case "Hardware":
                                strFields = "[Subscription Name],[Subscription Id],[Resource Group Name],[VM Name],[Status],[Size Name],[Memory (MB)],[CPU Cores],[OS Size (MB)],[Resources Size (MB)],[Data Disk Count]";
                                break;
                            case "Network":
                                strFields = "[Subscription Name] , [Subscription Id] , [Resource Group Name] ,[VM Name] ,[Status] , [Virtual Network Name] , [Virtual IP Address] , [Virtual IP Name] , [IP Address] , [Subnet Name] , [Network Security Group]  , [EndPoint Name] , [Port] , [Protocol]";
                                break;
                            case "Storage":
                                strFields = "[Subscription Name],[Subscription Id],[Resource Group Name] ,[VM Name] , [Status] ,[OS Name] ,[OS Host Caching],[OS IO Type],[Operating System],[Source Image Name] ,[Resized Size GB] , [OS Storage Name],[Data Disk Name] ,[Data Host Caching] ,[Data IO Type] ,[LogicalDiskSizeInGB] ,[LogicalUnitNumber] ,[Data Disk Storage]";
                                break;

                        }
                        break;
                    case "VMs Configuration Report":
                        switch (TabName)
                        {
                            case "Summary":
                                strFields = "[Subscription Name],[Subscription Id],[Resource Group Name],[VM Name], [Status], [Location], [VM Type]";
                                break;
                            case "Hardware":
                                strFields = "[Subscription Name],[Subscription Id],[Resource Group Name],[VM Name],[Status],[Size Name],[Memory (MB)],[CPU Cores],[OS Size (MB)],[Resources Size (MB)],[Data Disk Count]";
                                break;
                            // The "OS" tab is mapped explicitly to no columns, which matches
                            // TableName returning "" for that tab.
                            case "OS":
                                strFields = "";
                                break;
                            case "Network":
                                strFields = "[Subscription Name] ,[Subscription Id] ,[Resource Group Name] ,[VM Name] , [Status],[Network Interface Name] ,[Private IP Address], [Public IP Address],[Network Security Group],[Subnet Name],[IP Forwarding],[Mac Address]";
                                break;
                            case "Storage":
                                strFields = "[Subscription Name],[Subscription Id],[Resource Group Name] ,[VM Name] ,[Status],[Publisher] ,[Offer] , [sku] ,[Version] ,[OS Disk Name] ,[OS Creation Option] ,[Os Type] , [OS Disk Size (GB)] ,[OS Caching], [OS Vhd URI] ,[Encryption Settings] , [Disk Name],[Creation Option] ,[VHD Uri],[Caching],[Disk Size (GB)]";
                                break;
                        }
                        break;
                    default:
                        break;
                }

                return strFields;
            }
        }

        /// <summary>
        /// Maps ReportName, and TabName for the configuration reports, to a bracketed table name.
        /// The prefix from DataHandler.GetTableResName() is fetched again on every read, and the
        /// report-specific table suffix is appended to it. Unmatched names return "".
        /// </summary>
        public string TableName
        {
            get
            {
                string strTableName = "";
                switch (ReportName)
                {
                    case "Password Change Report":
                        strTableName = "[" + DataHandler.GetTableResName() + "tblVMPasswordChange]";
                        break;
                    case "Access Control Lists":
                        strTableName = "[" + DataHandler.GetTableResName() + "tblVMACLlist]";
                        break;
                    case "Usage Timeline History":
                        strTableName = "[" + DataHandler.GetTableResName() + "tblUsagetimeHistory]";
                        break;
                    case "List of VMs":
                        strTableName = "[" + DataHandler.GetTableResName() + "tblVMlist]";
                        break;
                    case "List Categories of VM":
                        strTableName = "[" + DataHandler.GetTableResName() + "tblCategoryVMInfo]";
                        break;
                    case "User Log on/off History":
                        strTableName = "[" + DataHandler.GetTableResName() + "tblAccountLogInfo]";
                        break;
                    case "UP Time History (Classic)":
                        // Classic up-time rows come from their own table, separate from the
                        // resource-manager table used for "UP Time History".
                        strTableName = "[" + DataHandler.GetTableResName() + "tblClassicVMUptimeHistory]";
                        break;
                    case "Removed VMs":
                        strTableName = "[" + DataHandler.GetTableResName() + "tblRemovedVMs]";
                        break;
                    case "UP Time History":
                        strTableName = "[" + DataHandler.GetTableResName() + "tblAzureVMUptimeHistory]";
                        break;
                    case "Classic VMs Configuration Report":
                        switch (TabName)
                        {
                            case "Summary":
                                strTableName = "[" + DataHandler.GetTableResName() + "tblAzureClassicVMDetails]";
                                break;
                            case "Hardware":
                                strTableName = "[" + DataHandler.GetTableResName() + "tblClassicVMSizeInfo]";
                                break;
                            // The "OS" tab maps to no table, consistent with Fields having no
                            // columns for it.
                            case "OS":
                                strTableName = "";
                                break;
                            case "Storage":
                                strTableName = "[" + DataHandler.GetTableResName() + "tblClassicVMStorageInfo]";
                                break;
                            case "Network":
                                strTableName = "[" + DataHandler.GetTableResName() + "tblClassicVMNetworkInfo]";
                                break;

                        }
                        break;
                    case "VMs Configuration Report":
                        switch (TabName)
                        {
                            case "Summary":
                                // Each configuration tab reads its own table. Switching TabName
                                // therefore changes both the table and the column list that Query
                                // uses, and CollectReport must be called again with the new tab if
                                // that table needs to be filled.
                                strTableName = "[" + DataHandler.GetTableResName() + "tblAzureRMVirtualMachines]";
                                break;
                            case "Hardware":
                                strTableName = "[" + DataHandler.GetTableResName() + "tblAzureRMHardWareProfileVM]";
                                break;
                            case "OS":
                                strTableName = "";
                                break;
                            case "Storage":
                                strTableName = "[" + DataHandler.GetTableResName() + "tblAzureRMStorageProfileVM]";
                                break;
                            case "Network":
                                strTableName = "[" + DataHandler.GetTableResName() + "tblAzureRMNetworkProfileVM]";
                                break;
                        }
                        break;
                    default:
                        break;
                }
                return strTableName;
            }
        }
    }
}
