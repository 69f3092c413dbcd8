/*
 * Gathers access-control data through a ManageACLCollection. Collect copies onto a new collector
 * the credentials, report name and account id, plus the selected tree item, the chosen users and
 * groups, a role object and a rule-change object. It awaits the collector's report, then exposes
 * four of its lists through read-only properties. The selected users and groups are the only
 * collection a caller can set, and they serve as input to the collector rather than output. A new
 * collector is built on every call, so all inputs must be assigned before Collect runs. Failures
 * are logged under this class's name and leave earlier results in place.
 */
using System;
using System.Collections.ObjectModel;
using System.Threading.Tasks;
using Azure_Management_Suite_Collection;
using Azure_Management_Suite_Common;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite_Analyzer.Manager
{
    public class ManageAccessControlList
    {
        /// <summary>
        /// Used as the class name in log entries written by Collect.
        /// </summary>
        const string strClassName = "ManageAccessControlList";

        public string ClientId { get; set; }
        public Uri redirectClientUri { get; set; }
        public string strTenantName { get; set; }

        //Collection Report Name
        public string strACLCollectionReportName { get; set; }
        public string AccountID { get; set; }

        ObservableCollection<SubscriptionsCollection> _observableACLProperties;

        public ObservableCollection<SubscriptionsCollection> observableACLProperties
        {
            get
            {
                return _observableACLProperties;
            }
        }

        ObservableCollection<ListEntries> _observableEntries;

        public ObservableCollection<ListEntries> observableEntries
        {
            get
            {
                return _observableEntries;
            }
        }

        ObservableCollection<ListOfRoles> _observableRoles;

        public ObservableCollection<ListOfRoles> observableRoles
        {
            get
            {
                return _observableRoles;
            }
        }

        ObservableCollection<ListOfUsersandGroups> _observableUsersandGroups;

        public ObservableCollection<ListOfUsersandGroups> observableUsersandGroups
        {
            get
            {
                return _observableUsersandGroups;
            }
        }

        ObservableCollection<ListSelectedUsersandGroups> _observableSelectedUsersandGroups;

        /// <summary>
        /// Unlike the other collections here, this one is supplied by the caller and is passed into
        /// the collector by Collect.
        /// </summary>
        public ObservableCollection<ListSelectedUsersandGroups> observableSelectedUsersandGroups
        {
            get
            {
                return _observableSelectedUsersandGroups;
            }
            set
            {
                _observableSelectedUsersandGroups = value;
            }
        }

        public SubscriptionsCollection objTreeViewItemCollection { get; set; }

        /// <summary>
        /// Initialized here so the collector is not handed null, unless a caller assigns null to
        /// this public field.
        /// </summary>
        public ListOfRoles objListOfRoles = new ListOfRoles();

        /// <summary>
        /// Passed to the collector on each Collect as its objModifyRulesPropertiesCollection.
        /// </summary>
        public ModifyRulesProperties objModifyRulesPropertiesAnalyzer = new ModifyRulesProperties();

        public async Task Collect()
        {
            try
            {
                ManageACLCollection objManageACLCollection = new ManageACLCollection();

                objManageACLCollection.clientId = ClientId;
                objManageACLCollection.redirectClientUri = redirectClientUri;
                objManageACLCollection.strTenantName = strTenantName;
                objManageACLCollection.strACLCollectionReportName = strACLCollectionReportName;
                objManageACLCollection.objTreeViewItemCollection = objTreeViewItemCollection;
                objManageACLCollection.AccountID = AccountID;
                // Forwards the caller's selection as it stands, including null if it was never
                // set.
                objManageACLCollection.strSelectedUsersandGroups = observableSelectedUsersandGroups;
                objManageACLCollection.objListOfRoles = objListOfRoles;
                objManageACLCollection.objModifyRulesPropertiesCollection = objModifyRulesPropertiesAnalyzer;
                await objManageACLCollection.CollectReport();

                // The four results are copied only after the report finishes. On an exception none
                // of them change, and on success all four are replaced together.
                _observableACLProperties = objManageACLCollection.observableSubCollection;

                _observableEntries = objManageACLCollection.lstEntries;

                _observableRoles = objManageACLCollection.lstRoles;

                _observableUsersandGroups = objManageACLCollection.lstUsersandGroups;
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(strClassName, "Collect", new string[] { ex.Message });
            }
        }
    }
}
