/*
 * Gathers access-control-list data for a report by handing this object's settings to an
 * AccessControlListCollection and reading back what that collector produced. Callers set the
 * client, tenant, database, report name, tree item and schedule fields, then await Collect.
 * Afterwards observableSubscriptionProp, observableEntriesAnalyzer and strQueryAnalyzer hold the
 * results. Query, Fields and TableName build a SELECT DISTINCT over the ACL resources table with
 * no session filter. The same Fields and TableName strings are also given to the collector.
 */
#region "Imports"
using Azure_Management_Suite_Common;
using Azure_Management_Suite_Collection;
using System;
using System.Collections.ObjectModel;
using System.Threading.Tasks;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Data;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Xml.Serialization;
using System.Security;
using System.Web;
using Pelvera.Enterprise.Services.Logging;
#endregion

namespace Azure_Management_Suite_Analyzer
{
    public class AccessControlListAnalyzer
    {     

        #region "Properties"

        private const string ModuleName = "ManageAccessControlList";

        public string ClientId { get; set; }
        public Uri redirectClientUri { get; set; }
        public string strTenantName { get; set; }
        public string DataBaseNameAnalyzer { get; set; }
        public string strACLAnalyzerReportName { get; set; }

        private ObservableCollection<Azure_Management_Suite_Common.SubscriptionsCollection> _observableSubscriptionCollectionAnalyzer;
        /// <summary>
        /// Returns null until a Collect call has completed, because the backing field is assigned
        /// only there.
        /// </summary>
        public ObservableCollection<Azure_Management_Suite_Common.SubscriptionsCollection> observableSubscriptionProp { get { return _observableSubscriptionCollectionAnalyzer; } }
        public Azure_Management_Suite_Common.SubscriptionsCollection objTreeViewItemCollection { get; set; }

        private ObservableCollection<ListEntriesReports> _lstListEntriesReportsAnalyzer;
        /// <summary>
        /// Like observableSubscriptionProp, this stays null until Collect completes.
        /// </summary>
        public ObservableCollection<ListEntriesReports> observableEntriesAnalyzer { get { return _lstListEntriesReportsAnalyzer; } }

        public bool IsEditScheduleAnalyzer = false;

        /// <summary>
        /// Stays empty until a Collect succeeds. It is then set to Query as the last step of the
        /// try block, so a failed run leaves the previous text.
        /// </summary>
        public string strQueryAnalyzer = "";

        public AzureTaskSettings TaskSettingsAnalyzer = new AzureTaskSettings();

        public AzureTaskSettings objAzureTaskSettingsAnalyzer = new AzureTaskSettings();

        /// <summary>
        /// Replaced with the collector's collection only when IsEditScheduleAnalyzer is true;
        /// otherwise it keeps its previous contents.
        /// </summary>
        public ObservableCollection<AccessControlListProperties> objAccessControlListPropertiesAnalyzer = new ObservableCollection<AccessControlListProperties>();

        #endregion

        #region "ACL Analyzer Query"

        public string Query
        {
            get
            {
                // The result has the form "SELECT DISTINCT [Resource Name], ..., [Scope] From
                // [<prefix>tblAccessControlListResources]", where the prefix comes from
                // DataHandler.GetTableResName().
                return "SELECT DISTINCT " + Fields + " From " + TableName;
            }
        }

        public string Fields
        {
            get
            {
                return "[Resource Name], [Resource ID], [Account Name], [Account Type], [Role Assignment Name], [Actions], [Created by], [Created on], [Scope]";
            }
        }

        public string TableName
        {
            get
            {
                // Recomputed on every read, so the prefix is whatever GetTableResName returns at
                // that moment. The prefix sits inside the brackets, giving a single bracketed
                // name.
                return "[" + DataHandler.GetTableResName() + "tblAccessControlListResources]";
            }
        }

        #endregion
        /// <summary>
        /// This method is to Collect the ACL info related to ACL Analysis Report and Add Info to tblAccessControlListResources
        /// </summary>
        /// <returns></returns>
        #region "Method : To Collect ACL Details"

        public DataTable tblACLAnalyzer = new DataTable();

        /// <summary>
        /// Copies the connection, database, table and schedule settings onto a new collector, runs
        /// it, then reads its results back. An exception is logged and then rethrown. In that
        /// case the earlier collections and query stay as they were, and the caller sees the
        /// exception.
        /// </summary>
        public async Task Collect()
        {
            LogService.WriteToLog(ModuleName, "Collect", new String[] { "Selected Report: " + strACLAnalyzerReportName });

            try
            {
                Azure_Management_Suite_Collection.AccessControlListCollection objAzureCollection = new Azure_Management_Suite_Collection.AccessControlListCollection();

                objAzureCollection.clientId = ClientId;
                objAzureCollection.redirectClientUri = redirectClientUri;
                objAzureCollection.strTenantName = strTenantName;

                objAzureCollection.DatabaseName = DataBaseNameAnalyzer;
                objAzureCollection.TableName = TableName;
                objAzureCollection.Fields = Fields;
                objAzureCollection.strControlListCollectionReportName = strACLAnalyzerReportName;
                objAzureCollection.objTreeViewItemCollection = objTreeViewItemCollection;

                objAzureCollection.TaskSettingsCollection = TaskSettingsAnalyzer;
                objAzureCollection.IsEditScheduleCollection = IsEditScheduleAnalyzer;

                // The edit-specific task settings go to the collector only when a schedule is
                // being edited; for a new run that collector field is not set here.
                if (IsEditScheduleAnalyzer)
                {
                    objAzureCollection.objAzureTaskSettingsCollection = objAzureTaskSettingsAnalyzer;
                }
                await objAzureCollection.CollectReport();

                // Read back under the same flag, so the properties collection is refreshed only in
                // edit mode.
                if (IsEditScheduleAnalyzer)
                {
                    objAccessControlListPropertiesAnalyzer = objAzureCollection.objAccessControlListPropertiesCollection;
                }

                // Assigned by reference after CollectReport returns, so the two exposed
                // collections are the collector's own objects.
                _observableSubscriptionCollectionAnalyzer = objAzureCollection.observableSubscriptionCollection;
                _lstListEntriesReportsAnalyzer = objAzureCollection.lstEntriesReports;

                strQueryAnalyzer = Query;
            }
            catch (Exception e)
            {
                LogService.WriteToLog(ModuleName, "Collect", new String[] { e.Message });
                throw;
            }
        }

        #endregion

    }
}
