/*
 * Hosts the access control list report: it first gathers subscriptions, resource groups and
 * resources into a tree, then gathers ACL entries for the node the user picks and shows them in a
 * grid, which can be exported or emailed. CollectReport, the tree selection handler and the
 * refresh handler each set strACLReportName and open a modal progress window that is handed this
 * control. Collect passes that mode and the selected tree node to the analyzer, then stores the
 * results, the query and a timestamp in fields. It hands display to LoadSubscriptions or
 * LoadACLEntries on the dispatcher, and both of those close the progress windows. Database tables
 * are checked only on the first Loaded event.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Collections.ObjectModel;
using Pelvera.Enterprise.Services.Logging;
using System.Data;
using Azure_Management_Suite_Common;

namespace Azure_Management_Suite
{
    /// <summary>
    /// Interaction logic for AccessControlList.xaml
    /// </summary>
    public partial class AccessControlList : UserControl
    {
        #region Global Variables
        /// <summary>
        /// Class name to log errors.
        /// </summary>
        private const string ClassName = "AccessControlList";

        /// <summary>
        /// Mode passed to the analyzer by Collect: "Subscriptions" is set by CollectReport, and
        /// "AccessControlList" by the tree selection and refresh handlers. It has to be set before
        /// the progress window that leads to Collect is shown.
        /// </summary>
        public string strACLReportName = "";
        public string ReportCategory;
        public string ReportName;
        bool HasLoaded;

        Azure_Management_Suite_Analyzer.DataHandler objDataHandler;

        ObservableCollection<SubscriptionsCollection> observableSubscriptions = new ObservableCollection<SubscriptionsCollection>();
        ObservableCollection<ListEntriesReports> observableAccessControlList = new ObservableCollection<ListEntriesReports>();
        private DataTable objDataTable = new DataTable();
        /// <summary>
        /// Holds the SQLite file path or the SQL database name that Collect resolved, and export
        /// and email reuse it. They therefore target the database of the last collection, and the
        /// empty string before any collection.
        /// </summary>
        string strPath = "";
        /// <summary>
        /// Query returned by the last analyzer run; export and email skip their work only when it
        /// is null.
        /// </summary>
        string strQueryACL = "";
        List<string> arrQueryListExpEmail = new List<string>();
        /// <summary>
        /// Kept as fields so that LoadSubscriptions, LoadACLEntries and the error path of Collect
        /// can close whichever window is open.
        /// </summary>
        private ProgressBar objLoading;
        /// <summary>
        /// Tree node handed to the analyzer by Collect. It is null until a selection is made, and
        /// also when the newly selected item is not a SubscriptionsCollection.
        /// </summary>
        public SubscriptionsCollection TreeViewItemCollection;
        private WindowUI objWndMessage;
        #endregion

        public AccessControlList(string strReportCategory, string strReportName)
        {
            InitializeComponent();
            ReportCategory = strReportCategory;
            ReportName = strReportName;
        }

        #region Properties
        /// <summary>
        /// Timestamp of the last successful collection, written into exports and emails; it is null
        /// before any Collect.
        /// </summary>
        private string ReportDate { get; set; }
        #endregion

        #region Public Methods
        /// <summary>
        /// To initialize report collection.
        /// </summary>
        public void CollectReport()
        {
            try
            {
                strACLReportName = "Subscriptions";
                objLoading = new ProgressBar();
                objLoading.Owner = Window.GetWindow(this);
                objLoading.lblMessage.Text = "Collecting Subscriptions, Resource Groups and Resources...";
                objLoading.DataCollectorObject = this;
                // ShowDialog returns only when the window closes; in this class LoadSubscriptions,
                // LoadACLEntries or the catch in Collect close it.
                objLoading.ShowDialog();
            }
            //To log generated error message.
            catch (Exception objException)
            {
                LogService.WriteToLog(ClassName, "CollectReport", objException.Message);
            }
        }

        /// <summary>
        /// To prepare ACL report window.
        /// </summary>
        async public Task Prepare()
        {
            try
            {
                // The database name lookup at the top of Collect sits outside Collect's own try
                // block, so exceptions from it surface here and are logged under "Prepare".
                await Collect();
            }
            //To log generated error message.
            catch (Exception objException)
            {
                LogService.WriteToLog(ClassName, "Prepare", objException.Message);
            }
        }

        /// <summary>
        /// To collect ACL for selected subscription.
        /// </summary>
        async public Task Collect()
        {
            // SQLite uses a file path resolved under the application directory; any other backend
            // uses the SQL database name for the report category.
            if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
            {
                strPath = Product.CurrentPath(Azure_Management_Suite_Analyzer.DataHandler.GetSQliteDBName(ReportCategory), true);
            }
            else
            {
                strPath = Azure_Management_Suite_Analyzer.DataHandler.GetSQLDBName(ReportCategory);
            }
            try
            {
                Azure_Management_Suite_Analyzer.AccessControlListAnalyzer objAccessControlList = new Azure_Management_Suite_Analyzer.AccessControlListAnalyzer();
                objAccessControlList.ClientId = TenantReport.ClientId;
                objAccessControlList.redirectClientUri = TenantReport.NativeRedirectUri;
                objAccessControlList.strTenantName = TenantReport.TenantName;
                //To collect ACL Data.
                objAccessControlList.DataBaseNameAnalyzer = strPath;
                // Mode and tree node come from fields, so the handler that opened the progress
                // window must have set them before this point.
                objAccessControlList.strACLAnalyzerReportName = strACLReportName;
                objAccessControlList.objTreeViewItemCollection = TreeViewItemCollection;
                await objAccessControlList.Collect();

                observableSubscriptions = objAccessControlList.observableSubscriptionProp;
                observableAccessControlList = objAccessControlList.observableEntriesAnalyzer;
                strQueryACL = objAccessControlList.strQueryAnalyzer;
                // Produces day, abbreviated month, four-digit year and 12-hour time with an AM/PM
                // designator, using the current culture.
                ReportDate = DateTime.Now.ToString("dd MMM, yyyy hh:mm:ss tt");
                // Subscriptions take precedence: the ACL branch runs only when the subscription
                // result is null, and with both null nothing is dispatched.
                if (observableSubscriptions != null)
                {
                    // Awaiting the DispatcherOperation that BeginInvoke returns makes Collect
                    // finish only after the UI update has run on the dispatcher thread.
                    await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(LoadSubscriptions));
                }
                else if (observableAccessControlList != null)
                {
                    await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(LoadACLEntries));
                }

            }
            //To log generated error message.
            catch (Exception objException)
            {
                LogService.WriteToLog(ClassName, "Collect", objException.Message);
                // This call is not awaited, so the close is queued and Collect returns at once.
                // Both windows are closed because either mode may have opened one.
                System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                {
                    if (objLoading != null)
                        objLoading.Close();
                    if (objWndMessage != null)
                        objWndMessage.Close();
                }));
            }
        }
        #endregion

        #region EventHandlers
        /// <summary>
        /// Event fires when tree view selected item changed.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void trvSubscriptions_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            try
            {
                dgrACL.Visibility = Visibility.Visible;
                // The as cast yields null for any other item type, and that null is still passed
                // to the analyzer.
                TreeViewItemCollection = e.NewValue as SubscriptionsCollection;
                strACLReportName = "AccessControlList";
                objWndMessage = new WindowUI();
                objWndMessage.DataCollectorObject = this;
                objWndMessage.lblMessageText.Text = "Collecting Access Control List...";
                // Routes progress text to this window's label through the shared DisplayStatus
                // holder.
                DisplayStatus.txtProgress = objWndMessage.lblMessageText;
                // Nothing in this class calls Prepare directly; the window receives this control
                // and the method name as a string.
                objWndMessage.CallBackMethodName = "Prepare";
                objWndMessage.ShowDialog();
            }
            //To log generated error message.
            catch (Exception objException)
            {
                LogService.WriteToLog(ClassName, "tvwReportView_SelectedItemChanged", objException.Message);
            }
        }

        /// <summary>
        /// Event to refresh report view.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void btnRefresh_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                dgrACL.Visibility = Visibility.Visible;
                // Refresh repeats the ACL collection for the node already held in
                // TreeViewItemCollection and does not read the tree again.
                strACLReportName = "AccessControlList";
                objWndMessage = new WindowUI();
                objWndMessage.DataCollectorObject = this;
                objWndMessage.lblMessageText.Text = "Collecting Access Control List...";
                DisplayStatus.txtProgress = objWndMessage.lblMessageText;
                objWndMessage.CallBackMethodName = "Prepare";
                objWndMessage.ShowDialog();
            }
            //To log generated error message.
            catch (Exception objException)
            {
                LogService.WriteToLog(ClassName, "btnRefresh_Click", objException.Message);
            }
        }

        /// <summary>
        /// Event to export ACL report.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void btnExport_Click(object sender, RoutedEventArgs e)
        {
            ExportSettingsInfo objExportSettingsInfo = new ExportSettingsInfo();
            Deliveryoptions objDeliveryoptions = new Deliveryoptions();
            try
            {
                // Before any Collect the field holds the empty string, which passes this check; it
                // becomes null only if the analyzer returns null.
                if (strQueryACL != null)
                {
                    objExportSettingsInfo.ReportName = ReportName;
                    objExportSettingsInfo.ApplicationDirectoryPath = Product.CurrentPath("", true);
                    objExportSettingsInfo.ReportGenerateDate = ReportDate;
                    objDeliveryoptions.ExportReportUsingReportServices(objExportSettingsInfo, strQueryACL, strPath);
                }
            }
            //To log generated error message.
            catch (Exception objException)
            {
                LogService.WriteToLog(ClassName, "btnExport_Click", objException.Message);
            }
        }

        /// <summary>
        /// Event raises when clicking on email button.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void btnEmail_Click(object sender, RoutedEventArgs e)
        {
            ExportSettingsInfo objExportSettingsInfo = new ExportSettingsInfo();
            Deliveryoptions objDeliveryoptions = new Deliveryoptions();
            try
            {
                if (strQueryACL != null)
                {
                    objExportSettingsInfo.ReportName = ReportName;
                    // The list is a field, so each Email click starts it afresh with the current
                    // query only.
                    arrQueryListExpEmail = new List<string>();
                    // The email path takes a list of queries; here it holds exactly one.
                    arrQueryListExpEmail.Add(strQueryACL);
                    objExportSettingsInfo.SQLQueryListExpEmail = arrQueryListExpEmail;
                    objExportSettingsInfo.ApplicationDirectoryPath = Product.CurrentPath("", true);
                    objExportSettingsInfo.ReportGenerateDate = ReportDate;
                    objDeliveryoptions.EmailReportViewerDataExport(objExportSettingsInfo, strPath);
                }
            }
            //To log generated error message.
            catch (Exception objException)
            {
                LogService.WriteToLog(ClassName, "btnEmail_Click", objException.Message);
            }
        }

        /// <summary>
        /// Event to load UC.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                //To check and create tables for database.
                if (!HasLoaded)
                {
                    this.Cursor = Cursors.Wait;
                    // The flag is set before the table check, so a failure there is not retried
                    // when Loaded fires again, as it can when the control re-enters the visual
                    // tree.
                    HasLoaded = true;
                    CheckTablesForDB();
                    // Null restores the inherited cursor. CheckTablesForDB logs its own
                    // exceptions, so this line is reached even when the check fails.
                    this.Cursor = null;
                }
            }
            //To log generated error message.
            catch (Exception objException)
            {
                LogService.WriteToLog(ClassName, "UserControl_Loaded", objException.Message);
            }
        }

        /// <summary>
        /// The method is to check and create the tables for database.
        /// </summary>
        private void CheckTablesForDB()
        {
            try
            {
                objDataHandler = new Azure_Management_Suite_Analyzer.DataHandler();
                objDataHandler.Gstr_Resource = ReportCategory;
                objDataHandler.Gstr_Path = Product.CurrentPath("", true);
                // Backends other than SQLite and SQL get no table check.
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    objDataHandler.CheckSQLiteDB(ReportCategory);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    objDataHandler.CheckSQLDB(ReportCategory);
                }
            }
            //To log generated error message.
            catch (Exception objException)
            {
                LogService.WriteToLog(ClassName, "CheckTablesForDB", objException.Message);
            }
        }
        #endregion

        /// <summary>
        /// The method is to load the subscriptions in the tree view.
        /// </summary>
        private void LoadSubscriptions()
        {
            //To add subscriptions to tree view.
            foreach (var objSubscriptionsCollection in observableSubscriptions)
            {
                // Each subscription is appended to the existing items, and the tree is not cleared
                // first.
                trvSubscriptions.Items.Add(objSubscriptionsCollection);
            }
            //To close the progress window.
            if (objLoading != null)
            {
                objLoading.Close();
            }
        }

        /// <summary>
        /// The method is to load the ACL entries in the list view.
        /// </summary>
        private void LoadACLEntries()
        {
            // Assigning ItemsSource swaps in the new collection in place of earlier results and
            // does not merge with them.
            dgACL.ItemsSource = observableAccessControlList;
            //To close the progress window.
            if (objLoading != null)
            {
                objLoading.Close();
            }
            //To close the message window.
            if (objWndMessage != null)
            {
                // Closes the window opened by the tree selection or refresh handler, which stays
                // modal until this point.
                objWndMessage.Close();
            }
        }
    }
}
