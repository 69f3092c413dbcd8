using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Microsoft.WindowsAzure.Storage.Auth;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite_Collection
{
    /// <summary>
    /// State of the storage and disk inventory (ProcessSubscriptions): the credential it signs in
    /// with, the subscriptions it covers and the counters of its passes.
    /// </summary>
    public partial class StorageDetails : CommonClass
    {
        private string _strCredentialName = "";
        private string _strBaseAddress = "";
        private string _strTenantName = "";
        public string AppInsightsActKey = "";
        public string AppInsightsInstKey = "";
        public string AppInsightsAPIKey = "";
        private string _AuthorityToken = "";
        private KeyValuePair<string, string> _kvpSubscription;
        private Dictionary<string, string> _WarDictionary = new Dictionary<string, string>();
        private List<StorageSubscriptionVariables> _listAuthorizedSubscriptions = new List<StorageSubscriptionVariables>();
        private StorageDetailsCounters defCont = new StorageDetailsCounters();
        private StorageDetailsCredential _CredentialStorageOne = new StorageDetailsCredential();
        private StorageDetailsCredential _CredentialVMOne = new StorageDetailsCredential();
        private int NonDiagnosticStatusCount;

        /// <summary>
        /// Runs the insert once per row; each :Name parameter takes the row's column of that name,
        /// :SessionIndex and :GeneratedOn the values of this run.
        /// </summary>
        private async Task SQLBulkResult(DataTable table, string query)
        {
            try
            {
                using (SQLiteConnection connection = new SQLiteConnection("Data Source=" + DatabaseName))
                {
                    await connection.OpenAsync();
                    foreach (DataRow row in table.Rows)
                    {
                        using (SQLiteCommand command = new SQLiteCommand(query, connection))
                        {
                            foreach (Match parameter in Regex.Matches(query, @":(\w+)"))
                            {
                                string name = parameter.Groups[1].Value;
                                object value = name == "SessionIndex" ? (object)SessionIndex : name == "GeneratedOn" ? (object)Generatedon : table.Columns.Contains(name) ? row[name] : DBNull.Value;
                                command.Parameters.Add(new SQLiteParameter(name, value));
                            }
                            await command.ExecuteNonQueryAsync();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "SQLBulkResult", ex.Message);
            }
        }
    }

    public class StorageDetailsCounters
    {
        public int SubscriptionWCON;
        public int SubscriptionDiskV;
        public int SubscriptionStorageV;
        public int SubInsightsV;
    }

    /// <summary>The storage account and the management clients one inventory pass works with.</summary>
    public class StorageDetailsCredential
    {
        public string StorageAccount = "";
        public string StorageKey = "";
        public string SubscriptionId = "";
        public string AccessToken = "";
        public string ReportVMName = "";
        public StorageCredentials storageCre;
        public string ProductionConnectionString = "";
        public Microsoft.Azure.Management.Storage.StorageManagementClient storageManagementClient;
        public Microsoft.Azure.Management.Compute.ComputeManagementClient computeManagementClient;

        /// <summary>Builds the storage credentials and the management clients from the account, key, subscription and token.</summary>
        public Task CloudInitializer()
        {
            storageCre = new StorageCredentials(StorageAccount, StorageKey);
            ProductionConnectionString = "DefaultEndpointsProtocol=https;AccountName=" + StorageAccount + ";AccountKey=" + StorageKey;
            storageManagementClient = new Microsoft.Azure.Management.Storage.StorageManagementClient(new Microsoft.Azure.TokenCloudCredentials(SubscriptionId, AccessToken));
            computeManagementClient = new Microsoft.Azure.Management.Compute.ComputeManagementClient(new Microsoft.Rest.TokenCredentials(AccessToken)) { SubscriptionId = SubscriptionId };
            return Task.FromResult(0);
        }
    }

    /// <summary>A subscription the inventory may read, with the access level granted on it.</summary>
    public class StorageSubscriptionVariables
    {
        public StorageSubscriptionVariables(string subscriptionId, string subscriptionName, int accessLevel, string credentialName)
        {
            SubscriptionId = subscriptionId;
            SubscriptionName = subscriptionName;
            AccessLevel = accessLevel;
            CredentialName = credentialName;
        }
        public string SubscriptionId { get; set; }
        public string SubscriptionName { get; set; }
        public int AccessLevel { get; set; }
        public string CredentialName { get; set; }
    }

    /// <summary>Same subscription with at least the access level asked for.</summary>
    public class StorageSubscriptionComparer : IEqualityComparer<StorageSubscriptionVariables>
    {
        public bool Equals(StorageSubscriptionVariables x, StorageSubscriptionVariables y)
        {
            return string.Equals(x.SubscriptionId, y.SubscriptionId, StringComparison.OrdinalIgnoreCase) && Math.Max(x.AccessLevel, y.AccessLevel) >= Math.Min(x.AccessLevel, y.AccessLevel);
        }
        public int GetHashCode(StorageSubscriptionVariables obj)
        {
            return (obj.SubscriptionId ?? "").ToLowerInvariant().GetHashCode();
        }
    }

    public class StorageDetailsConfiguration
    {
        public StorageDetailsConfiguration() { }
        public StorageDetailsConfiguration(string credentialName, string baseAddress, string tenantName, string clientId, string clientSecret, string appInsightsActKey, string appInsightsInstKey, string appInsightsAPIKey)
        {
            strCredentialName = credentialName;
        }
        public string strCredentialName;
        public string SubscriptionName;
        public string SubscriptionID;
        public string FinalReportName;
        public int nonEncyryptedDiskCount;
        public int diagnosticStatusCount;
        public int nonDiagnosticStatusCount;
        public int GEORepCount;
        public int storageEncryptionCount;
        public List<StorageDetailsProductionServers> listProductionWCON;
        public List<StorageDetailsNonProductionServers> listNonProdWCON;
    }

    public class StorageDetailsProductionServers
    {
        public string ResourceName;
        public string Location;
        public int? DiskSize;
        public string DiskState;
        public string DiskIops;
        public string DiskReadIops;
        public string VMStorageType;
        public string IsEncrypted;
        public string StorageName;
        public string StorageType;
        public string StorageKind;
        public string LastAccessedDate;
        public string ProvisioningState;
        public string AccountStatus;
        public string GEORepStatus;
        public string GEORepEnabled;
        public string EncryptionStatus;
        public string DiagnosticsStatus;
        public string ProductionEnvironmentTag;
    }

    public class StorageDetailsNonProductionServers : StorageDetailsProductionServers
    {
    }

    public class CloudStorageBlobItem { }
    public class CloudStorageQueueItem { }
    public class CloudStorageTableItem { }

    /// <summary>Reads the date written at the end of a text (after the last ':').</summary>
    public class RecentLog
    {
        public DateTimeOffset? GetDate(string text)
        {
            DateTimeOffset date;
            if (text != null && DateTimeOffset.TryParse(text.Substring(text.LastIndexOf(':') + 1), out date))
            {
                return date;
            }
            return null;
        }
    }
}

namespace prilevel.Components.Report
{
    /// <summary>
    /// Turns the records the storage reports write ('value','value',...) each closed by ')') into
    /// a table: columns C.Name and Subscription, then one column per value.
    /// </summary>
    public class Generator
    {
        public Task<DataTable> GenerateDataTableFromCSV(string text)
        {
            DataTable table = new DataTable();
            table.Columns.Add("C.Name");
            table.Columns.Add("Subscription");
            foreach (string record in text.Split(new[] { ')' }, StringSplitOptions.RemoveEmptyEntries))
            {
                List<string> values = Regex.Matches(record, "'((?:[^']|'')*)'").Cast<Match>().Select(m => m.Groups[1].Value.Replace("''", "'")).ToList();
                while (table.Columns.Count < values.Count + 2)
                {
                    table.Columns.Add("Column" + (table.Columns.Count - 1));
                }
                DataRow row = table.NewRow();
                for (int i = 0; i < values.Count; i++)
                {
                    row[i + 2] = values[i];
                }
                table.Rows.Add(row);
            }
            return Task.FromResult(table);
        }
    }
}
