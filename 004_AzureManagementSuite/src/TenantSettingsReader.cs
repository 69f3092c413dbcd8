/*
 * Reads TenantDetails.xml from the Settings folder into an observable collection of tenant
 * entries, each marked "Connected". It returns null when the file is missing. Otherwise it returns
 * the instance field alSubscriptions, which is also returned after a logged error, holding any
 * rows added before the failure. Rows build up in that field, so a second call on the same
 * instance appends them again. Dispose clears that same collection, which also empties any
 * reference a caller got back.
 */
using Azure_Management_Suite_Common;
using System;
using System.Collections.ObjectModel;
using System.Data;
using System.IO;

namespace Azure_Management_Suite
{
    internal class TenantSettingsReader : IDisposable
    {
        internal ObservableCollection<ListSettingsItem> ReadTenantSettings()
        {
            string sfile = "";
            DataSet dsTenantInfo = new DataSet("TENANTPROFILE");            
            try
            {
                sfile = Path.Combine(Product.CurrentPath("Settings", true), "TenantDetails.xml");
                // A missing file gives null rather than an empty collection. The finally block
                // still disposes the DataSet.
                if (File.Exists(sfile) == false)
                {
                    return null;
                }

                dsTenantInfo.ReadXml(sfile);
                if (dsTenantInfo.Tables.Count > 0)
                {
                    // If the "Tenant Details" table is absent, the name indexer returns null and
                    // the loop throws, which is caught and logged. A missing required column
                    // throws in the same way.
                    foreach (DataRow dRow in dsTenantInfo.Tables["Tenant Details"].Rows)
                    {

                        alSubscriptions.Add(new ListSettingsItem {

                            TenantName = dRow["TenantName"].ToString(),
                            ClientID = dRow["ClientID"].ToString(),
                            redirectURI = dRow["ReDirectURL"].ToString(),
                            UserName = dRow["UserName"].ToString(),
                            ClientSecret = dRow.Table.Columns.Contains("ClientSecret") ? dRow["ClientSecret"].ToString() : "",
                            Status = "Connected"
                        });

                    }
                }              
            }
            catch (Exception exp)
            {
                Pelvera.Enterprise.Services.Logging.LogService.WriteToLog("ScheduleWindow", "ReadTenantSettings", exp.Message);
            }
            finally
            {
                dsTenantInfo.Dispose();                
            }
            return alSubscriptions;
        }
        /// <summary>
        /// This collection is shared by ReadTenantSettings and Dispose, and it is the same object
        /// that is returned to callers.
        /// </summary>
        internal ObservableCollection<ListSettingsItem> alSubscriptions = new ObservableCollection<ListSettingsItem>();

        public void Dispose()
        {
            // Clearing raises a collection reset, so views bound to the returned collection are
            // emptied as well.
            if (alSubscriptions != null)
            {
                alSubscriptions.Clear();
            }
        }
    }    
}
