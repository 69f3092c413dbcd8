/*
 * Reads every row of the WADWindowsEventLogsTable table in a storage account, page by page, and
 * optionally keeps only the rows whose row key contains a machine name. GetEventsReport is static
 * and async and builds that list; GetLogonEvents is an instance method that takes such a list and
 * checks each row's EventId. Both methods log exceptions instead of throwing them.
 */
using System;
using System.Collections.Generic;
using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Storage.Auth;
using Microsoft.WindowsAzure.Storage.Table;

namespace Azure_Management_Suite_Collection
{
    class EventsReports
    {
        private const string EventLogsTableName = "WADWindowsEventLogsTable";

        /// <summary>
        /// Returns whatever rows were gathered before any failure, so a storage error part way
        /// through paging yields a partial list rather than an exception.
        /// </summary>
        public static async System.Threading.Tasks.Task<List<DynamicTableEntity>> GetEventsReport(string accountName, string Key, string VMName)
        {
            TableQuerySegment<DynamicTableEntity> segment = null;
            List<DynamicTableEntity> lstEvents = new List<DynamicTableEntity>();
            try
            {
                // A malformed account name or key makes Parse throw here, and the method then
                // returns the empty list.
                CloudStorageAccount storageAccount = CloudStorageAccount.Parse(AzureSdkStandIn.Endpoints.StorageConnectionString(accountName, Key));
                CloudTableClient tableClient = storageAccount.CreateCloudTableClient();
                CloudTable table = tableClient.GetTableReference(EventLogsTableName);
                // An empty TableQuery carries no filter, so every row in the table is fetched and
                // any filtering happens in memory.
                TableQuery query = new TableQuery();
                do
                {
                    // The first call passes a null token to start at the beginning, and each later
                    // call resumes from the previous segment's token. The loop ends when the
                    // service returns no token.
                    segment = await table.ExecuteQuerySegmentedAsync(query, segment != null ? segment.ContinuationToken : null);
                    // A null or empty name keeps every row of the segment.
                    if (string.IsNullOrEmpty(VMName))
                    {
                        lstEvents.AddRange(segment);
                    }
                    else
                    {
                        // Contains is an ordinal, case-sensitive substring test, so a name such as
                        // "vm1" also matches row keys containing "vm10".
                        List<DynamicTableEntity> lstMachineEvents = System.Linq.Enumerable.ToList<DynamicTableEntity>(
                            System.Linq.Enumerable.Where<DynamicTableEntity>(segment, (DynamicTableEntity p) => p.RowKey.Contains(VMName)));
                        lstEvents.AddRange(lstMachineEvents);
                    }
                }
                while (segment.ContinuationToken != null);
            }
            catch (Exception ex)
            {
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog("EventsReports", "GetEventsReport", new string[]
                {
                    ex.Message
                });
            }
            return lstEvents;
        }

        public void GetLogonEvents(List<DynamicTableEntity> lstEvents, string VMName)
        {
            try
            {
                foreach (DynamicTableEntity current in lstEvents)
                {
                    IDictionary<string, EntityProperty> properties = current.Properties;
                    // If a row lacks an EventId property, FirstOrDefault yields a default pair
                    // whose Value is null, so the next line throws and the inner catch logs it.
                    KeyValuePair<string, EntityProperty> keyValuePair = System.Linq.Enumerable.FirstOrDefault<KeyValuePair<string, EntityProperty>>(properties, (KeyValuePair<string, EntityProperty> s) => s.Key == "EventId");
                    try
                    {
                        // Convert.ToInt32 turns a null Int32Value into 0, which matches neither
                        // tested ID.
                        int num = System.Convert.ToInt32(keyValuePair.Value.Int32Value);
                        if (num == 4624 || num == 4634)
                        {
                            System.Linq.Enumerable.FirstOrDefault<KeyValuePair<string, EntityProperty>>(properties, (KeyValuePair<string, EntityProperty> m) => m.Key == "Rawxml");
                        }
                    }
                    catch (Exception value)
                    {
                        // Logging per row lets one bad row be skipped while the scan goes on with
                        // the rest.
                        Pelvera.Enterprise.Services.Logging.LogService.WriteToLog("EventsReports", "GetLogonEvents", new string[]
                        {
                            value.Message
                        });
                    }
                }
                System.Linq.Enumerable.Select<DynamicTableEntity, System.Collections.Generic.IEnumerable<EntityProperty>>(
                    lstEvents, (DynamicTableEntity events) => 
                    System.Linq.Enumerable.Where<EntityProperty>(
                        events.Properties.Values, (EntityProperty sss) =>
                        sss.Int32Value == 4624 || sss.Int32Value == 4634));
            }
            catch (Exception ex)
            {
                // Catches failures outside the per-row handling, such as a null list, for which
                // the foreach throws before any row is read.
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog("EventsReports", "GetLogonEvents - Main", new string[]
                {
                    ex.Message
                });
            }
        }
    }
}
