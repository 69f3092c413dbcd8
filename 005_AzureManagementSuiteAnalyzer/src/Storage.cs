/*
 * Builds storage reports for blobs, queues and file shares in two steps. CollectReport gives a
 * StorageDetails collector the credentials, redirect URI, a table name and a column list chosen
 * from ReportName, awaits Collect, and keeps the generation time and session index that result.
 * Query then reads that table back for that session index. The collector receives Fields, but
 * Query selects SelectFields. The two lists hold the same columns, and differ only in order for
 * "Account and Blobs". Call CollectReport first; before it completes, the session index is 0.
 */
using Azure_Management_Suite_Collection;
using System;
using System.Threading.Tasks;
using Azure_Management_Suite_Common;

namespace Azure_Management_Suite_Analyzer
{
    public class Storage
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
        /// Set only after a successful Collect. It feeds the session filter in Query.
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
        /// DateTime.MinValue until CollectReport copies the collector's value.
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
        /// ReportName must be set first, since TableName and Fields are computed from it as they
        /// are assigned. If Collect throws, the lines after the await do not run and the previous
        /// session index and time remain.
        /// </summary>
        public async Task CollectReport()
        {
            StorageDetails storageDetails = new StorageDetails();

            storageDetails.clientId = ClientId;

            storageDetails.clientSecret = ClientSecret;

            storageDetails.redirectClientUri = redirectClientUri;

            storageDetails.TableName = TableName;

            storageDetails.ReportName = ReportName;

            storageDetails.Fields = Fields;

            storageDetails.TabName = TabName;

            storageDetails.DatabaseName = DatabaseName;

            storageDetails.strTenantName = strTenantName;

            await storageDetails.Collect();

            GeneratedTime = storageDetails.Generatedon;

            mSessionIndex = storageDetails.SessionIndex;
        }

        /// <summary>
        /// Selects SelectFields, not the Fields list given to the collector. For "Account and
        /// Blobs", the output therefore starts with Storage Name instead of Subscription Name.
        /// Example: ReportName "Queues" with session index 5 gives SELECT DISTINCT [Queue
        /// Name],...,[Subscription Id] From [...tblQueueStoragelist] Where [Session Index] =5.
        /// </summary>
        public string Query
        {
            get
            {
                return string.Concat(new string[]
                {
                    "SELECT DISTINCT ",
                    SelectFields,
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
                // No space is placed between the equals sign and the number.
                return " Where [Session Index] =" + sessionIndex;
            }
        }
        /// <summary>
        /// The column list passed to the collector in CollectReport.
        /// </summary>
        public string Fields
        {
            get
            {
                string resField = "";
                // No default case, so an unmatched or null ReportName leaves the list empty.
                // Matching is exact and case-sensitive.
                switch (ReportName)
                {
                    case "Account and Blobs":
                        // Subscription and resource group columns come first here. SelectFields
                        // holds the same eleven columns but moves these to the end.
                        resField = "[Subscription Name] ,[Subscription Id], [Resource Group Name] , [Storage Name] , [Location], [Container Name] ,[Container Url], [Blob Name], [Blob Type] , [Size] , [Last Modified]";
                        break;
                    case "Blobs SAS":
                        resField = "[Storage Name], [Container Name], [Public Access] , [Policy Name], [Permissions], [Access Start Time] , [Access End Time], [Resource Group Name], [Subscription ID] , [Subscription Name]";
                        break;
                    case "Queues":
                        resField = "[Queue Name],[Queue URL],[Messages Count],[Storage Name],[Resource Group], [Subscription Name], [Subscription Id]";
                        break;
                    case "Queues Storage Summary":
                        resField = "[Queue Name], [Message Text], [Message Id], [Size], [Dequeue Count], [Start Time] , [Expiry Time] , [Duration] , [Storage Name], [Resource Group] , [Subscription Name], [Subscription Id]";
                        break;
                    case "File Shares Summary":
                        resField = "[Share Name],[Share URL],[Size (GB)],[Directory Count],[File Count],[Storage Name],[Resource Group],[Subscription Name],[Subscription Id]";
                        break;
                    case "File Shares and Directories":
                        resField = "[File Share Name], [Directory Name], [Directory URL], [Last Modified Date], [Storage Name], [Resource Group], [Subscription Name], [Subscription Id]";
                        break;
                    case "File Shares and Files":
                        resField = "[File Share Name], [File Name], [File URL],  [Size (MB)] , [Content Type], [Last Modified Date] ,[Storage Name], [Resource Group], [Subscription Name], [Subscription Id]";
                        break;
                }
                return resField;
            }
        }
        /// <summary>
        /// The column list used by Query. Every case except "Account and Blobs" holds the same
        /// string as Fields.
        /// </summary>
        public string SelectFields
        {
            get
            {
                string resField = "";
                switch (ReportName)
                {
                    case "Account and Blobs":
                        // Same eleven columns as Fields for this report, reordered so storage,
                        // container and blob details precede resource group and subscription.
                        resField = "[Storage Name], [Location], [Container Name] , [Container Url] , [Blob Name] , [Blob Type] , [Size] , [Last Modified] , [Resource Group Name] , [Subscription Name] , [Subscription Id]";
                        break;
                    case "Blobs SAS":
                        resField = "[Storage Name], [Container Name], [Public Access] , [Policy Name], [Permissions], [Access Start Time] , [Access End Time], [Resource Group Name], [Subscription ID] , [Subscription Name]";
                        break;
                    case "Queues":
                        resField = "[Queue Name],[Queue URL],[Messages Count],[Storage Name],[Resource Group], [Subscription Name], [Subscription Id]";
                        break;
                    case "Queues Storage Summary":
                        resField = "[Queue Name], [Message Text], [Message Id], [Size], [Dequeue Count], [Start Time] , [Expiry Time] , [Duration] , [Storage Name], [Resource Group] , [Subscription Name], [Subscription Id]";
                        break;
                    case "File Shares Summary":
                        resField = "[Share Name],[Share URL],[Size (GB)],[Directory Count],[File Count],[Storage Name],[Resource Group],[Subscription Name],[Subscription Id]";
                        break;
                    case "File Shares and Directories":
                        resField = "[File Share Name], [Directory Name], [Directory URL], [Last Modified Date], [Storage Name], [Resource Group], [Subscription Name], [Subscription Id]";
                        break;
                    case "File Shares and Files":
                        resField = "[File Share Name], [File Name], [File URL],  [Size (MB)] , [Content Type], [Last Modified Date] ,[Storage Name], [Resource Group], [Subscription Name], [Subscription Id]";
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
                // Covers the same seven report names as Fields and SelectFields, so any name that
                // yields columns also yields a table. Each table is bracketed, with the
                // GetTableResName result prepended to the suffix, and unmatched names give an
                // empty string.
                switch (ReportName)
                {
                    case "Account and Blobs":
                        tableName = @"[" + DataHandler.GetTableResName() + "tblAzureStorageDetails]";
                        break;
                    case "Blobs SAS":
                        tableName = @"[" + DataHandler.GetTableResName() + "tblStoragePermissionsDetails]";
                        break;
                    case "Queues":
                        tableName = @"[" + DataHandler.GetTableResName() + "tblQueueStoragelist]";
                        break;
                    case "Queues Storage Summary":
                        tableName = @"[" + DataHandler.GetTableResName() + "tblQueueStorageDetails]";
                        break;
                    case "File Shares Summary":
                        tableName = @"[" + DataHandler.GetTableResName() + "tblFileSharelist]";
                        break;
                    case "File Shares and Directories":
                        tableName = @"[" + DataHandler.GetTableResName() + "tblFileShareDirectoryDetails]";
                        break;
                    case "File Shares and Files":
                        tableName = @"[" + DataHandler.GetTableResName() + "tblFileShareFileDetails]";
                        break;
                }
                return tableName;
            }
        }
       
    }
}
