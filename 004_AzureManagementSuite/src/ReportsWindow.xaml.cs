/*
 * Shows one report from the suite's local database in a WPF user control and lets the user filter,
 * customize columns, sort, export and email it. On first load the control makes sure its tables
 * exist and builds a layout: a single result list, a resource-group list or a set of tabs. For
 * some categories it then starts collecting at once. Collection runs while a modal progress dialog
 * is open: CollectReport opens the dialog, Prepare awaits TabSelected, which runs the category's
 * analyzer, shows the resulting query through DisplayValues and closes the dialog through Final.
 * DisplayValues records the last shown query, database path and time, and the filter, customize,
 * export and email handlers build on these. Filter conditions are saved per report and tab in
 * tblFilter through a SQLite connection.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using System.Data.SQLite;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using Azure_Management_Suite_Analyzer;
using Azure_Management_Suite_Common;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite
{
    /// <summary>
    /// Interaction logic for ReportsWindow.xaml
    /// </summary>
    public partial class ReportsWindow : UserControl
    {
        #region Objects Declaration Section

        /// <summary>
        /// Replaced by the progress dialog's own text blocks in CollectReport. Prepare passes
        /// whichever ones are current to DisplayStatus, so status text appears in the dialog.
        /// </summary>
        private AccessText txtCollectingReport = new AccessText();
        private AccessText txtProgressReport = new AccessText();
        /// <summary>
        /// Checkbox list behind the column customize toolbar. It is rebuilt from Fields only while
        /// IsCustomize is false, so the user's ticks survive reopening the toolbar until the tab
        /// changes.
        /// </summary>
        private ObservableCollection<ColumnCustomize> objcolumcustomize = new ObservableCollection<ColumnCustomize>();
        /// <summary>
        /// Comma-separated bracketed column list chosen in the customize toolbar, such as "[VM
        /// Name],[Status]". When it is empty, the filter and query builders copy Fields into it. A
        /// tab click clears it.
        /// </summary>
        private string strSelectedFields = "";
        /// <summary>
        /// Filter suffix that btnApply_Click appends after its base query, so customizing columns
        /// keeps the active filter. It holds " Where &lt;conditions&gt;" for the three session-less
        /// reports, " AND (&lt;conditions&gt;)" for the others, and is emptied when the filter is
        /// cleared.
        /// </summary>
        private string strWHERE = "";
        public string ReportCategory;
        public string ReportName;
        public CostAnalysisInput SelectedDateRange;
        /// <summary>
        /// Guards UserControl_Loaded, because WPF can raise Loaded again when the control re-enters
        /// the visual tree; without the guard, tabs would be added a second time.
        /// </summary>
        private bool hasLoaded;
        public string strCommonQuery { get; set; }
        /// <summary>
        /// Queries handed to the email export. DisplayValues restarts the list with the last shown
        /// query, and btnEmail_Click adds the selected tab's stored query.
        /// </summary>
        public List<string> lstExportQuery { get; set; }
        /// <summary>
        /// Database file or name used by the last collection or display. Export and email overwrite
        /// it with DataHandler.GetSQliteDBName() when the backend is SQLite.
        /// </summary>
        public string strDatabasePath { get; set; }
        public string ReportDate { get; set; }
        /// <summary>
        /// Created in CheckTablesForDB, so the filter button, which calls it, works only after the
        /// control has loaded.
        /// </summary>
        private DataHandler objDataHandler;
        /// <summary>
        /// Column list of the last collected report, as returned by the analyzer. For tabbed
        /// reports it describes whichever tab was collected last, so the customize and filter code
        /// re-derive the list with GetFieldsForTabReports.
        /// </summary>
        public string Fields { get; set; }
        public string TableName { get; set; }
        /// <summary>
        /// Session number from the last collection. Every query except those of the three
        /// session-less reports keeps only rows with [Session Index] equal to this value.
        /// </summary>
        public int sessionIndex { get; set; }
        /// <summary>
        /// Set in CheckTablesForDB. Both tab handlers ignore selection until it is true.
        /// </summary>
        private bool IsLoaded;
        /// <summary>
        /// True once objcolumcustomize holds the checklist for the current tab. Each tab click
        /// resets it, so the next customize rebuilds the list.
        /// </summary>
        private bool IsCustomize;
        /// <summary>
        /// Tab name used as the STab key for saved filters. TabSelected copies the collected tab
        /// name here unless it is an empty string. For reports without tabs it therefore becomes
        /// null, and the filter queries then leave out the STab condition.
        /// </summary>
        public string strTabName { get; set; }
        /// <summary>
        /// Header text of the selected tab, null until a tab is handled. It selects the per-tab
        /// query in lstQuery and the per-tab field list.
        /// </summary>
        private string strTabName1;
        /// <summary>
        /// Modal dialog shown while collecting. Final closes it, which lets ShowDialog in
        /// CollectReport return.
        /// </summary>
        private ProgressBar objProgressBar;
        /// <summary>
        /// Names of tabs already collected, so each tab is collected only on its first selection.
        /// Only the two-argument constructor creates this list.
        /// </summary>
        private List<string> SubTabName;
        /// <summary>
        /// Together with lastDirection, it remembers the last sorted header so that a second click
        /// on the same header reverses the order.
        /// </summary>
        private GridViewColumnHeader lastHeaderClicked;
        /// <summary>
        /// One single-entry dictionary per collected tab, mapping the tab name to the query
        /// displayed for it. Export, email and LoadValues look up the current tab's query here.
        /// </summary>
        private List<Dictionary<string, string>> lstQuery = new List<Dictionary<string, string>>();
        /// <summary>
        /// Set by GetListViewFromJob when the target list already has predefined columns.
        /// DisplayValues then rebinds those columns instead of generating new ones.
        /// </summary>
        private bool IsActiveTask;
        private ListSortDirection lastDirection;
        #endregion Objects Declaration Section

        #region Constructor
        /// <summary>
        /// ReportsWindow contructor
        /// </summary>
        public ReportsWindow()
        {
            InitializeComponent();
            // Only this constructor sets the refresh button's image and text. It leaves
            // ReportCategory, ReportName and SubTabName unset.
            NTFSSettings settings = new NTFSSettings();
            settings.Image = "/Image/tenant.png";
            settings.itemText = "Refresh";
            this.btnRefresh.DataContext = settings;

        }

        /// <summary>
        /// ReportsWindow constructor
        /// </summary>
        /// <param name="strReportCategory">Report Category</param>
        /// <param name="strReportName">Report Name</param>
        public ReportsWindow(string strReportCategory, string strReportName)
        {
            InitializeComponent();
            // The category chooses the analyzer in TabSelected and the auto-collect rules in
            // UserControl_Loaded. The report name chooses the tab layout, the per-tab field lists
            // and whether queries are restricted by session.
            ReportCategory = strReportCategory;
            ReportName = strReportName;
            SubTabName = new List<string>();

        }
        #endregion Constructor

        #region Events
        /// <summary>
        /// Event to refresh the reports
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Routed Event Arguments</param>
        private void btnRefresh_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Resets the shared cancel flag on DisplayStatus, then reruns collection for the
                // current report and tab through the progress dialog.
                DisplayStatus.IsCanceled = false;
                CollectReport();
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "btnRefresh_Click", ex.Message);
            }
        }

        /// <summary>
        /// Event to Open the filter
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Routed Event Arguments</param>
        private void btnFilter_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Toggles the filter toolbar. It is made visible before GetFilterConditions runs,
                // so that method loads the saved conditions into lstConditions instead of
                // returning them as a string.
                if (FilterToolbar.Visibility == System.Windows.Visibility.Collapsed)
                {
                    FilterToolbar.Visibility = System.Windows.Visibility.Visible;
                    // Makes sure the filter table exists before it is read.
                    objDataHandler.CheckSQLiteDB("Filter");
                    GetFilterConditions();
                }
                else
                {
                    FilterToolbar.Visibility = System.Windows.Visibility.Collapsed;
                }
                // The combo boxes are refilled on every opening. Fields come from the customized
                // column list, so only displayed columns can be filtered.
                if (FilterToolbar.Visibility == System.Windows.Visibility.Visible)
                {
                    LoadFields();
                    LoadOperators();
                    SetEnableAndDisableStatus();
                    cboFields.SelectedIndex = 0;
                    cboOperators.SelectedIndex = 0;
                    cboValue.SelectedIndex = 0;
                }
                // Only one of the two toolbars is open at a time; the customize handler closes the
                // filter toolbar the same way.
                if (ColumnCustomizeToolbar.Visibility == System.Windows.Visibility.Visible)
                {
                    ColumnCustomizeToolbar.Visibility = System.Windows.Visibility.Collapsed;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "btnFilter_Click", ex.Message);
            }

        }

        /// <summary>
        /// Event to export the reports in various formats
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Routed Event Arguments</param>
        private void btnExport_Click(object sender, RoutedEventArgs e)
        {
            ExportSettingsInfo objexportsettingsinfo = new ExportSettingsInfo();
            Deliveryoptions objDeliveryoptions = new Deliveryoptions();
            try
            {
                // For the log report, the export name spells "on/off" as "on and off". Other
                // reports use the report name, followed by " - " and the tab name for tabbed
                // reports.
                if (ReportName == "User Log on/off History")
                {
                    objexportsettingsinfo.ReportName = "User Log on and off History";
                }
                else
                {
                    // For a tabbed report, strCommonQuery is switched to the query stored for the
                    // selected tab, because the last displayed query may belong to another tab. If
                    // no entry matches, the last displayed query is exported.
                    if (strTabName1 != null)
                    {
                        string tabQuery = "";
                        objexportsettingsinfo.ReportName = ReportName + " - " + strTabName1;
                        foreach (Dictionary<string, string> objquery in lstQuery)
                        {
                            if (objquery.TryGetValue(strTabName1, out tabQuery))
                            {
                                strCommonQuery = tabQuery;
                            }
                        }
                    }
                    else
                    {
                        objexportsettingsinfo.ReportName = ReportName;
                    }
                }
                objexportsettingsinfo.ApplicationDirectoryPath = Product.CurrentPath("", true);
                objexportsettingsinfo.ReportGenerateDate = this.ReportDate;
                // With SQLite, the export reads from the path returned by
                // DataHandler.GetSQliteDBName(). That path also becomes strDatabasePath for later
                // queries in this control.
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                    strDatabasePath = DataHandler.GetSQliteDBName();
                // The settings carry the export name, the application path and the time recorded
                // by DisplayValues.
                objDeliveryoptions.ExportReportUsingReportServices(objexportsettingsinfo, strCommonQuery, strDatabasePath);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "btnExport_Click", ex.Message);
            }
            finally
            {
                objexportsettingsinfo = null;
                objDeliveryoptions = null;
            }
        }


        /// <summary>
        /// Event to Export the reports through email
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Routed Event Arguments</param>
        private void btnEmail_Click(object sender, RoutedEventArgs e)
        {
            ExportSettingsInfo objexportsettingsinfo = new ExportSettingsInfo();
            Deliveryoptions objDeliveryoptions = new Deliveryoptions();
            try
            {
                // Email sends every query in lstExportQuery. For a tabbed report, the selected
                // tab's stored query is added unless it is already present. The list therefore
                // starts with the last displayed query and grows as tabs are emailed.
                if (strTabName1 != null)
                {
                    string tabQuery = "";
                    objexportsettingsinfo.ReportName = ReportName + " - " + strTabName1;
                    foreach (Dictionary<string, string> objquery in lstQuery)
                    {
                        if (objquery.TryGetValue(strTabName1, out tabQuery) && !lstExportQuery.Contains(tabQuery))
                        {
                            lstExportQuery.Add(tabQuery);
                        }
                    }

                }
                else
                {
                    objexportsettingsinfo.ReportName = ReportName;
                }
                objexportsettingsinfo.SQLQueryListExpEmail = lstExportQuery;
                objexportsettingsinfo.ApplicationDirectoryPath = Product.CurrentPath("", true);
                objexportsettingsinfo.ReportGenerateDate = this.ReportDate;
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                    strDatabasePath = DataHandler.GetSQliteDBName();
                objDeliveryoptions.EmailReportViewerDataExport(objexportsettingsinfo, strDatabasePath);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "btnEmail_Click", ex.Message);
            }
            finally
            {
                objexportsettingsinfo = null;
                objDeliveryoptions = null;
            }
        }

        /// <summary>
        /// Event to Open the report customization
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Routed Event Arguments</param>
        private void btnCustomize_Click(object sender, RoutedEventArgs e)
        {
            // Builds the column checklist once per tab. For a tabbed report, the selected tab's
            // fixed field list replaces Fields first. Each entry is trimmed of spaces and
            // brackets, so " [VM Name]" becomes "VM Name". The toolbar is then toggled, and it
            // stays closed when there are no columns to show.
            string columnName = string.Empty;
            try
            {
                if (!IsCustomize && strTabName1 != null)
                {
                    Fields = GetFieldsForTabReports();
                    objcolumcustomize.Clear();
                }
                if (!IsCustomize)
                {
                    foreach (string strField in Fields.Split(','))
                    {
                        columnName = strField.Trim().Trim('[', ']');
                        objcolumcustomize.Add(new ColumnCustomize() { IsChecked = true, ColumnName = columnName });
                        IsCustomize = true;
                    }
                }
                lstbox_Columns.ItemsSource = objcolumcustomize;
                if (ColumnCustomizeToolbar.Visibility == System.Windows.Visibility.Collapsed)
                {
                    if (lstbox_Columns.Items.Count == 0)
                    {
                        ColumnCustomizeToolbar.Visibility = System.Windows.Visibility.Collapsed;
                    }
                    else
                    {
                        ColumnCustomizeToolbar.Visibility = System.Windows.Visibility.Visible;
                    }
                }
                else
                {
                    ColumnCustomizeToolbar.Visibility = System.Windows.Visibility.Collapsed;
                }

                if (FilterToolbar.Visibility == System.Windows.Visibility.Visible)
                {
                    FilterToolbar.Visibility = System.Windows.Visibility.Collapsed;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "btnCustomize_Click", ex.Message);
            }
        }

        /// <summary>
        /// Event raised when the report window is loaded
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Routed Event Arguments</param>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            if (!hasLoaded)
            {
                this.Cursor = Cursors.Wait;
                // Tables are checked and the layout is built before any collection, because
                // collection fills the lists and tabs created here.
                CheckTablesForDB();
                hasLoaded = true;
                // These categories, and the Subscriptions report, are collected immediately; other
                // reports wait for a refresh or a tab selection.
                if (ReportCategory == "GroupVM" || ReportCategory == "CostAnalysisReport" || ReportCategory == "StorageAccounts" || ReportCategory == "ResourceGroups" || ReportCategory == "SQLReports" || ReportName == "Subscriptions")
                {
                    CollectReport();
                }
                // For tabbed categories, a synthetic left-button event drives
                // MainTabControl_Selection, so the selected tab is collected as if it had been
                // clicked. strTabName1 is still null here, which differs from "", so the call is
                // made. For GroupVM this follows the collection above, so a second collection runs
                // with the tab name.
                if (ReportCategory == "Networking" || ReportCategory == "GroupVM" || ReportCategory == "CloudServices")
                {
                    if (strTabName1 != "")
                    {
                        MouseButtonEventArgs args = new MouseButtonEventArgs(Mouse.PrimaryDevice, Environment.TickCount, MouseButton.Left);
                        MainTabControl_Selection(sender, args);
                    }
                }
                this.Cursor = null;
            }
        }

        /// <summary>
        /// Event to collect the report for the selected tab
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Mouse Button Event Arguments</param>
        private void MainTabControl_Selection(object sender, MouseButtonEventArgs e)
        {
            // Handles a click on a tab. It closes both toolbars and records the tab's header text.
            // On the first visit to that tab, it collects the tab and stores the displayed query
            // under the tab name in lstQuery. CollectReport blocks in ShowDialog until the dialog
            // closes, so strCommonQuery already holds the new query when it is stored. If the tab
            // returned no rows, DisplayValues leaves strCommonQuery unchanged, and the previous
            // query is stored instead.
            try
            {
                TabItem ti;
                TextBlock tb;
                Dictionary<string, string> query = new Dictionary<string, string>();
                if (ColumnCustomizeToolbar.Visibility == System.Windows.Visibility.Visible)
                {
                    ColumnCustomizeToolbar.Visibility = System.Windows.Visibility.Collapsed;
                }
                if (FilterToolbar.Visibility == System.Windows.Visibility.Visible)
                {
                    FilterToolbar.Visibility = System.Windows.Visibility.Collapsed;
                }
                if (IsLoaded)
                {
                    ti = MainTabControl.SelectedItem as TabItem;
                    // The header is the TextBlock built by AddNewTabItem, so its text is the tab
                    // name.
                    tb = ti.Header as TextBlock;
                    if (strTabName1 != tb.Text)
                        strTabName1 = tb.Text;
                    if (!(SubTabName.Contains(strTabName1)))
                    {
                        SubTabName.Add(strTabName1);
                        CollectReport();
                        query.Add(strTabName1, strCommonQuery);
                        if (!(lstQuery.Contains(query)))
                            lstQuery.Add(query);
                    }
                    // Clearing the chosen columns makes the next filter or customize start from
                    // the full field list of the new tab.
                    if (!(strSelectedFields == ""))
                        strSelectedFields = "";
                }
                // Forces btnCustomize_Click to rebuild the column checklist for the tab now shown.
                IsCustomize = false;

            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "MainTabControl_Selection", ex.Message);
            }

        }


        /// <summary>
        /// Event to collect the report when the tab selection changes
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Selection Changed Event Arguments</param>
        private void MainTabControl_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            TabItem ti;
            TextBlock tb;
            Dictionary<string, string> query = new Dictionary<string, string>();
            try
            {
                // SelectionChanged bubbles up from selectors inside the tabs, such as list views
                // and combo boxes. Checking that the original source is a TabControl limits
                // handling to tab switches. After that it performs the same first-visit collection
                // as the click handler.
                if (e.OriginalSource is TabControl && IsLoaded)
                {
                    ti = MainTabControl.SelectedItem as TabItem;
                    tb = ti.Header as TextBlock;
                    if (strTabName1 != tb.Text)
                        strTabName1 = tb.Text;
                    if (!(SubTabName.Contains(strTabName1)))
                    {
                        SubTabName.Add(strTabName1);
                        CollectReport();
                        query.Add(strTabName1, strCommonQuery);
                        if (!(lstQuery.Contains(query)))
                            lstQuery.Add(query);
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "MainTabControl_Selection", ex.Message);
            }

        }

        /// <summary>
        /// Event to Apply the Customization
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Routed Event Arguments</param>
        private void btnApply_Click(object sender, RoutedEventArgs e)
        {
            // Builds a bracketed list of the checked columns. With "VM Name" and "Status" checked,
            // it becomes "[VM Name],[Status]" once the trailing comma is trimmed. An empty list
            // shows a message and leaves the view unchanged.
            string s1 = "";
            bool hasUncheckedColumn = false;
            try
            {
                if (strWHERE == "")
                {
                    strWHERE = "";
                }
                foreach (ColumnCustomize column in objcolumcustomize)
                {
                    if (column.IsChecked == true)
                    {
                        if (s1 == "")
                        {
                            s1 = ("[" + column.ColumnName) + "],";
                        }
                        else
                        {
                            s1 = s1 + ("[" + column.ColumnName) + "],";
                        }
                    }
                }
                s1 = s1.TrimEnd(',');
                if (s1 == "")
                {
                    MessageBox.Show("Select atleast one field", "SELLETO\\9x", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    return;
                }
                else
                {
                    strSelectedFields = s1;
                }

                // The three session-less reports query the whole table; the others keep only the
                // current session. strWHERE then re-applies any active filter, for example "SELECT
                // [VM Name],[Status] From T Where [Session Index] =3 AND ([Status] = 'Running')".
                if (ReportName == "User Log on/off History" || ReportName == "Usage Timeline History" || ReportName == "Password Change Report")
                {
                    s1 = "SELECT " + s1 + " From " + TableName + strWHERE;
                }
                else
                {
                    s1 = "SELECT " + s1 + " From " + TableName + " Where [Session Index] =" + sessionIndex + strWHERE;
                }
                // DisplayValues generates the columns from the query, so only the checked columns
                // are shown.
                DisplayValues(s1, strDatabasePath);
                if (!btnCustomize.IsEnabled)
                {
                    btnCustomize.IsEnabled = true;
                }
                // The toolbar is open when Apply is clicked, so this toggle closes it.
                if (ColumnCustomizeToolbar.Visibility == System.Windows.Visibility.Collapsed)
                {
                    if (lstbox_Columns.Items.Count == 0)
                    {
                        ColumnCustomizeToolbar.Visibility = System.Windows.Visibility.Collapsed;
                    }
                    else
                    {
                        ColumnCustomizeToolbar.Visibility = System.Windows.Visibility.Visible;
                    }
                }
                else
                {
                    ColumnCustomizeToolbar.Visibility = System.Windows.Visibility.Collapsed;
                }

                // Highlights the customize button while any column is hidden, so the reduced view
                // stays visible to the user.
                foreach (ColumnCustomize i in lstbox_Columns.ItemsSource)
                {
                    if (i.IsChecked == false)
                        hasUncheckedColumn = true;

                }
                if (hasUncheckedColumn == true)
                    btnCustomize.Background = System.Windows.Media.Brushes.LightBlue;
                else
                    btnCustomize.Background = System.Windows.Media.Brushes.Transparent;
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "btnApply_Click", ex.Message);
            }
        }

        /// <summary>
        /// Event to Cancel the Customize toolbar
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Routed Event Arguments</param>
        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                ColumnCustomizeToolbar.Visibility = System.Windows.Visibility.Collapsed;
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "btnCancel_Click", ex.Message);
            }
        }

        /// <summary>
        /// Event to select all columns in Customize toolbar
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Routed Event Arguments</param>
        private void btnSelectAll_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                foreach (ColumnCustomize items in lstbox_Columns.ItemsSource)
                {
                    items.IsChecked = true;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "btnSelectAll_Click", ex.Message);
            }
        }

        /// <summary>
        /// Loads the available fields in the filter combo box
        /// </summary>
        private void LoadFields()
        {
            // Fills the field combo from strSelectedFields, falling back to Fields when no columns
            // were customized. For a tabbed report, Fields is first replaced with the tab's fixed
            // list. Brackets and spaces are stripped, so " [Status]" is listed as "Status";
            // btnAddtoFilter_Click adds the brackets back.
            string strItem = "";
            try
            {
                if (strTabName1 != null)
                {
                    Fields = GetFieldsForTabReports();
                }
                if (strSelectedFields == "")
                {
                    strSelectedFields = Fields;
                }
                if (strSelectedFields != "")
                {
                    if (cboFields.Items.Count > 0)
                        cboFields.Items.Clear();
                    foreach (string strfield in strSelectedFields.Split(','))
                    {
                        strItem = strfield.Trim().Trim('[', ']');
                        cboFields.Items.Add(strItem);
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "LoadFields", ex.Message);
            }
        }

        /// <summary>
        /// Loads the available operators in the filter combo box
        /// </summary>
        private void LoadOperators()
        {
            try
            {
                // Items are cleared first because the list is rebuilt each time the filter toolbar
                // opens. The two Null operators take no value: cboOperators_SelectionChanged hides
                // the value box for them, and btnAddtoFilter_Click writes no value.
                cboOperators.Items.Clear();
                cboOperators.Text = "=";
                cboOperators.Items.Add("=");
                cboOperators.Items.Add("<>");
                cboOperators.Items.Add("<");
                cboOperators.Items.Add(">");
                cboOperators.Items.Add("<=");
                cboOperators.Items.Add(">=");
                cboOperators.Items.Add("Is Null");
                cboOperators.Items.Add("Is Not Null");
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "LoadOperators", ex.Message);
            }
        }

        /// <summary>
        /// Loads the available values in the filter combo box
        /// </summary>
        /// <param name="FieldName">Field whose values are listed</param>
        private void LoadValues(string FieldName)
        {
            // Runs the report's current query again and offers each distinct non-null value of the
            // chosen column. For tabbed reports on SQLite, the tab's stored query from lstQuery
            // first replaces strCommonQuery. The SQL branch runs strCommonQuery as it stands.
            SQLiteConnection objSQLiteConnection = new SQLiteConnection();
            SqlConnection objSQLConnection = new SqlConnection();
            DataTable dt = new DataTable();

            try
            {
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    Common.OpenSQLiteConnection(strDatabasePath, "GetNetworkDetails", out objSQLiteConnection);
                    if (strTabName1 != null)
                    {
                        string strfield = "";
                        foreach (Dictionary<string, string> objquery in lstQuery)
                        {
                            if (objquery.TryGetValue(strTabName1, out strfield))
                            {
                                strCommonQuery = strfield;
                            }
                        }
                    }
                    using (var cmd = new SQLiteCommand(strCommonQuery, objSQLiteConnection))
                    {
                        using (var sdr = cmd.ExecuteReader())
                            dt.Load(sdr);
                    }
                    // Field<object> turns database nulls into null, so the check below skips them.
                    // Items.Contains compares with Equals, so repeated values are added once. A
                    // field name that is not a result column throws, and the error is logged.
                    var query = from row in dt.AsEnumerable() select row.Field<object>(FieldName);
                    foreach (object item in query)
                    {
                        if (item != null)
                        {
                            if (!cboValue.Items.Contains(item))
                            {
                                cboValue.Items.Add(item);
                            }

                        }
                    }
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    Common.OpenSQLConnection(strDatabasePath, out objSQLConnection, "GetNetworkDetails");
                    using (var cmd = new SqlCommand(strCommonQuery, objSQLConnection))
                    {
                        using (var sdr = cmd.ExecuteReader())
                            dt.Load(sdr);
                    }
                    var query = from row in dt.AsEnumerable() select row.Field<object>(FieldName);
                    foreach (object item in query)
                    {
                        if (item != null)
                        {
                            if (!cboValue.Items.Contains(item))
                            {
                                cboValue.Items.Add(item);
                            }

                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "LoadValues", ex.Message);
            }
        }

        /// <summary>
        /// Event to Cleared combo box item
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Routed Event Arguments</param>
        private void cboFields_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Each newly chosen field refreshes the value list and preselects its first value. The
            // count check skips the event raised while the field list is empty.
            string strFirstItem = "";
            try
            {
                if (cboFields.Items.Count > 0)
                {
                    cboValue.Items.Clear();
                    strFirstItem = cboFields.SelectedItem.ToString().Trim().Trim('[', ']');
                    LoadValues(strFirstItem);
                    cboValue.SelectedIndex = 0;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "cboFields_SelectionChanged", ex.Message);
            }
        }

        /// <summary>
        /// Set enable and disable status
        /// </summary>
        private void SetEnableAndDisableStatus()
        {
            try
            {
                // OR, clear, apply and remove are enabled only when conditions exist. Once one
                // exists, the add button reads "AND", because later conditions are joined to it.
                if (lstConditions.Items.Count == 0)
                {
                    btnOrFilter.IsEnabled = false;
                    btnClearFilter.IsEnabled = false;
                    btnApplyFilter.IsEnabled = false;
                    btnRemoveFilter.IsEnabled = false;
                    lblAnd.Visibility = System.Windows.Visibility.Visible;
                    cboValue.Visibility = System.Windows.Visibility.Visible;
                }
                else
                {
                    btnOrFilter.IsEnabled = true;
                    btnClearFilter.IsEnabled = true;
                    btnApplyFilter.IsEnabled = true;
                    btnRemoveFilter.IsEnabled = true;
                    lblAnd.Visibility = System.Windows.Visibility.Visible;
                    cboValue.Visibility = System.Windows.Visibility.Visible;
                    bAddFilter.Content = "AND";
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "SetEnableAndDisableStatus", ex.Message);
            }

        }

        /// <summary>
        /// Append conditions and item to the condition listbox
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Routed Event Arguments</param>
        private void btnAddtoFilter_Click(object sender, RoutedEventArgs e)
        {
            string strValue = "";
            // Shared by the add and OR buttons. A sender with TabIndex 6 joins with "AND ", and
            // any other sender with "OR  ", padded to four characters. The first condition gets no
            // joiner. A line looks like "AND [Status] = 'Running'", where Format quotes the value
            // and doubles embedded quotes.
            int ti = ((Button)sender).TabIndex;
            try
            {
                if (ti == 6)
                    bAddFilter.Content = "AND";
                btnOrFilter.IsEnabled = true;
                if (lstConditions.Items.Count != 0)
                {
                    strValue = ti == 6 ? "AND " : "OR  ";
                }
                strValue = strValue + ("[" + cboFields.Text) + "] ";
                strValue = strValue + cboOperators.Text + " ";
                // Null operators end the line after the operator, as in "OR  [DNS Server] Is
                // Null".
                if (!(cboOperators.SelectedItem.ToString().Contains("Null")))
                {
                    strValue = strValue + Format(cboValue.Text);
                }
                lstConditions.Items.Add(strValue);
                if (lstConditions.Items.Count > 0)
                {
                    btnApplyFilter.IsEnabled = true;
                    btnRemoveFilter.IsEnabled = true;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "btnAddtoFilter_Click", ex.Message);
            }
        }

        /// <summary>
        /// Event to clear the filter condition
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Routed Event Arguments</param>
        private void btnClearFilter_Click(object sender, RoutedEventArgs e)
        {
            // Removes all conditions, clears strWHERE and shows the unfiltered query, then resets
            // the toolbar controls and the filter highlight. The saved rows for this report and
            // tab are deleted from tblFilter, so the next collection does not reapply the filter.
            SQLiteConnection objSQLiteConnection = new SQLiteConnection();
            string strquery = "";
            DataTable objdata = new DataTable();
            try
            {
                lstConditions.Items.Clear();
                strWHERE = "";
                DisplayValues(QueryWithoutFilter(), strDatabasePath);
                if (lstConditions.Items.Count == 0)
                {
                    btnRemoveFilter.IsEnabled = false;
                    btnOrFilter.IsEnabled = false;
                    bAddFilter.Content = "Add to Filter";
                    btnApplyFilter.IsEnabled = false;
                    btnClearFilter.IsEnabled = false;
                }
                cboFields.SelectedIndex = 0;
                cboOperators.SelectedIndex = 0;
                cboValue.SelectedIndex = 0;
                btnFilter.Background = System.Windows.Media.Brushes.Transparent;

                // The toolbar is open when Clear is clicked, so this toggle closes it.
                if (FilterToolbar.Visibility == System.Windows.Visibility.Collapsed)
                {
                    FilterToolbar.Visibility = System.Windows.Visibility.Visible;
                }
                else
                {
                    FilterToolbar.Visibility = System.Windows.Visibility.Collapsed;
                }
                Common.OpenSQLiteConnection(strDatabasePath, "UpdateRecords", out objSQLiteConnection);
                strquery = "Select * from tblFilter Where RName=" + Format(ReportName);
                if (strTabName != null)
                {
                    strquery = strquery + " AND STab=" + Format(strTabName);
                }
                strquery = strquery + " Order by Sno";
                SQLiteDataAdapter da = new SQLiteDataAdapter(strquery, objSQLiteConnection);
                da.Fill(objdata);
                // A delete runs when a loaded row's first column equals the report name. Each
                // delete removes every row for the report and tab at once.
                foreach (DataRow dr in objdata.Rows)
                {
                    if (ReportName == dr.ItemArray[0].ToString())
                    {
                        var deleteQuery = "DELETE FROM tblFilter WHERE RName=" + Format(ReportName);
                        if (strTabName != null)
                            deleteQuery = deleteQuery + " AND STab=" + Format(strTabName);
                        Common.ExecuteSQLiteQuery(deleteQuery, objSQLiteConnection, "UpdateRecords");
                    }
                }
                Common.CloseSQLiteConnection(objSQLiteConnection);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "btnClearFilter_Click", ex.Message);
            }
        }

        /// <summary>
        /// Event to apply the filter conditions
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Routed Event Arguments</param>
        private void btnApplyFilter_Click(object sender, RoutedEventArgs e)
        {
            // Joins the condition lines with spaces, saves them through UpdateTableFilterCondition
            // and shows the filtered query. With the lines "[Status] = 'Running'" and "OR
            // [Location] = 'eastus'" and session 3, the query becomes "SELECT <fields> From T
            // Where [Session Index] =3 AND ([Status] = 'Running' OR  [Location] = 'eastus')". The
            // parentheses keep an OR inside the session restriction.
            string strConditions = "";
            string strquery = "";
            try
            {
                if (strSelectedFields == "")
                {
                    strSelectedFields = Fields;
                }
                foreach (String strLine in lstConditions.Items)
                {
                    if (!(strConditions == ""))
                    {
                        strConditions = strConditions + " ";
                    }
                    strConditions = strConditions + strLine;
                }
                UpdateTableFilterCondition();
                if (ReportName == "User Log on/off History" || ReportName == "Usage Timeline History" || ReportName == "Password Change Report")
                {
                    strquery = "SELECT " + strSelectedFields + " From " + TableName + " Where " + strConditions;
                    // strWHERE keeps the same suffix, so later column customization reapplies this
                    // filter.
                    strWHERE = " Where " + strConditions;
                }
                else
                {
                    strquery = "SELECT " + strSelectedFields + " From " + TableName + " Where [Session Index] =" + sessionIndex + " AND (" + strConditions + ")";
                    strWHERE = " AND (" + strConditions + ")";
                }
                DisplayValues(strquery, strDatabasePath);
                btnClearFilter.IsEnabled = true;
                // The light blue background marks the filter as active until it is cleared.
                btnFilter.Background = System.Windows.Media.Brushes.LightBlue;
                if (!btnFilter.IsEnabled)
                {
                    btnFilter.IsEnabled = true;
                }
                if (FilterToolbar.Visibility == System.Windows.Visibility.Collapsed)
                {
                    FilterToolbar.Visibility = System.Windows.Visibility.Visible;
                }
                else
                {
                    FilterToolbar.Visibility = System.Windows.Visibility.Collapsed;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "btnOK_Click", ex.Message);
            }
        }

        /// <summary>
        /// Event to close the filter toolbar
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Routed Event Arguments</param>
        private void btnCancelFilter_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                FilterToolbar.Visibility = System.Windows.Visibility.Collapsed;
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "btnCancelFilter_Click", ex.Message);
            }
        }

        /// <summary>
        /// Get query for filter without condition
        /// </summary>
        /// <returns>Query</returns>
        private string QueryWithoutFilter()
        {
            // Builds the same base query as btnApplyFilter_Click, without conditions, and uses
            // Fields when no columns were chosen.
            string strquery = "";
            try
            {
                if (strSelectedFields == "")
                {
                    strSelectedFields = Fields;
                }
                if (ReportName == "User Log on/off History" || ReportName == "Usage Timeline History" || ReportName == "Password Change Report")
                {
                    strquery = "SELECT " + strSelectedFields + " From " + TableName;
                }
                else
                {
                    strquery = "SELECT " + strSelectedFields + " From " + TableName + " Where [Session Index] =" + sessionIndex;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "QueryWithoutFilter", ex.Message);
            }
            return strquery;
        }

        /// <summary>
        /// Remove item from the list box
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Routed Event Arguments</param>
        private void btnItemRemover_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Removes only the most recently added condition. When none remain, the buttons
                // that need conditions are disabled and the add button's label is reset.
                lstConditions.Items.RemoveAt(lstConditions.Items.Count - 1);
                if (lstConditions.Items.Count == 0)
                {
                    btnRemoveFilter.IsEnabled = false;
                    btnOrFilter.IsEnabled = false;
                    bAddFilter.Content = "Add to Filter";
                    btnApplyFilter.IsEnabled = false;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "btnItemRemover_Click", ex.Message);
            }
        }

        /// <summary>
        /// Set visibility of controls
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Selection Changed Event Arguments</param>
        private void cboOperators_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            try
            {
                // Hidden, rather than Collapsed, keeps the space of the value box, so the toolbar
                // layout does not shift when a Null operator is chosen.
                if (cboOperators.SelectedItem.ToString() == "Is Null" || cboOperators.SelectedItem.ToString() == "Is Not Null")
                {
                    lblAnd.Visibility = System.Windows.Visibility.Hidden;
                    cboValue.Visibility = System.Windows.Visibility.Hidden;
                }
                else
                {
                    lblAnd.Visibility = System.Windows.Visibility.Visible;
                    cboValue.Visibility = System.Windows.Visibility.Visible;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "cboOperators_SelectionChanged", ex.Message);
            }
        }

        /// <summary>
        /// Sorting of all columns
        /// </summary>
        /// <param name="sender">Source of Event</param>
        /// <param name="e">Routed Event Arguments</param>
        void GridViewColumnHeaderClickedHandler(object sender, RoutedEventArgs e)
        {
            // Padding headers fill the space past the last column and are ignored. A new header
            // sorts ascending, and clicking the same header again flips the direction: clicking
            // Status, Status, then Location gives ascending, descending, ascending.
            var headerClicked = e.OriginalSource as GridViewColumnHeader;
            try
            {
                if (headerClicked != null && headerClicked.Role != GridViewColumnHeaderRole.Padding)
                {
                    ListSortDirection direction;
                    if (headerClicked != lastHeaderClicked)
                    {
                        direction = ListSortDirection.Ascending;
                    }
                    else
                    {
                        if (lastDirection == ListSortDirection.Ascending)
                        {
                            direction = ListSortDirection.Descending;
                        }
                        else
                        {
                            direction = ListSortDirection.Ascending;
                        }
                    }
                    // The header text is the column caption set in DisplayValues. That caption is
                    // also the DataView column name, which serves as the sort property.
                    var columnBinding = headerClicked.Column.Header as string;
                    Sort(columnBinding, direction);
                    lastHeaderClicked = headerClicked;
                    this.lastDirection = direction;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "GridViewColumnHeaderClickedHandler", ex.Message);
            }
        }

        /// <summary>
        /// Sort the fields in ascending and descending order
        /// </summary>
        /// <param name="sortBy">Column to be sorted</param>
        /// <param name="direction">Direction</param>
        private void Sort(string sortBy, ListSortDirection direction)
        {
            try
            {
                // Sorts the default collection view, not the data itself. Clearing the existing
                // descriptions first means only the clicked column decides the order. For a
                // DataView source, the view sorts by column name.
                ICollectionView dataView = CollectionViewSource.GetDefaultView(resultListView.ItemsSource);
                dataView.SortDescriptions.Clear();
                SortDescription sd = new SortDescription(sortBy, direction);
                dataView.SortDescriptions.Add(sd);
                dataView.Refresh();
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "Sort", ex.Message);
            }
        }

        #endregion Events

        #region Functions

        /// <summary>
        /// Checks the database tables and builds the report tabs
        /// </summary>
        private void CheckTablesForDB()
        {
            try
            {
                // The data handler gets the category and application path before it checks tables.
                // SQLite needs both the filter table and the category tables; the SQL backend
                // checks only the category tables.
                objDataHandler = new DataHandler();
                objDataHandler.Gstr_Resource = ReportCategory;
                objDataHandler.Gstr_Path = Product.CurrentPath("", true);
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    objDataHandler.CheckSQLiteDB("Filter");
                    objDataHandler.CheckSQLiteDB(ReportCategory);
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    objDataHandler.CheckSQLDB(ReportCategory);
                }
                // IsLoaded is set before the tabs are added, so the tab handlers accept selection
                // from then on.
                IsLoaded = true;
                AddTapItemForVMReports();
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "CheckTablesForDB", ex.Message);
            }
        }

        /// <summary>
        /// Prepare for reports data collection
        /// </summary>
        /// <returns>Task</returns>
        public async Task Prepare()
        {
            try
            {
                // Publishes the dialog's text blocks to DisplayStatus so progress text appears in
                // the dialog. It then collects the current report for the selected tab, which is
                // null when there is no tab.
                DisplayStatus.txtProgressReport = this.txtProgressReport;
                DisplayStatus.txtCollectingReport = this.txtCollectingReport;
                await TabSelected(ReportCategory, ReportName, strTabName1);

            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "Prepare", ex.Message);
            }
        }

        /// <summary>
        /// Collect Report
        /// </summary>
        private void CollectReport()
        {
            try
            {
                // A new dialog is built for each collection, owned by the hosting window and given
                // this control as its collector. ShowDialog blocks until Final closes the dialog,
                // so callers can read the collected state right after this method returns. Errors
                // are logged with their stack trace.
                objProgressBar = new ProgressBar();
                objProgressBar.Owner = Window.GetWindow(this);
                objProgressBar.txtCollectingReport.Text = "Collecting Report for " + ReportName + " resources";
                this.txtCollectingReport = objProgressBar.txtCollectingReport;
                this.txtProgressReport = objProgressBar.txtProgressReport;
                objProgressBar.DataCollectorObject = this;
                objProgressBar.ShowDialog();
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "CollectReport", ex.StackTrace);
            }
        }

        /// <summary>
        /// Function to collect report based on the tab selected
        /// </summary>
        /// <param name="resourcename">Resource Name</param>
        /// <param name="reportname">Report Name</param>
        /// <param name="tabName">Tab Name</param>
        /// <returns>Task</returns>
        private async Task TabSelected(string resourcename, string reportname, string tabName)
        {
            // Runs the analyzer for the category, then applies its Query, Fields, TableName and
            // sessionIndex to this control. For SQLite the database is a file under the
            // application path; otherwise it is a database name. A category not handled by the
            // switch leaves the query and fields empty.
            string query = "";
            string strDatabaseName = "";
            string strFields = "";
            string strTableName = "";
            int newSessionIndex = 0;
            try
            {

                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    strDatabaseName = Product.CurrentPath(DataHandler.GetSQliteDBName(ReportCategory), true);
                }
                else
                {
                    strDatabaseName = DataHandler.GetSQLDBName(ReportCategory);
                }
                switch (resourcename)
                {
                    case "SQLReports":
                        // Each case gives its analyzer the tenant credentials, tab, report name
                        // and database, awaits its collection and reads back the query and column
                        // metadata. Cost analysis also gets the selected date range and the
                        // category.
                        SQLAnalyzer sqlreport = new SQLAnalyzer();
                        sqlreport.ClientId = TenantReport.ClientId;
                        sqlreport.ClientSecret = TenantReport.ClientSecret;
                        sqlreport.redirectClientUri = TenantReport.NativeRedirectUri;
                        sqlreport.strTenantName = TenantReport.TenantName;
                        sqlreport.TabName = tabName;
                        sqlreport.ReportName = reportname;
                        sqlreport.DatabaseName = strDatabaseName;
                        await sqlreport.CollectReport();
                        query = sqlreport.Query;
                        strFields = sqlreport.Fields;
                        strTableName = sqlreport.TableName;
                        newSessionIndex = sqlreport.sessionIndex;
                        break;
                    case "CostAnalysisReport":
                        AnalyzerCommon objcostanalysis = new AnalyzerCommon();
                        objcostanalysis.ClientId = TenantReport.ClientId;
                        objcostanalysis.ClientSecret = TenantReport.ClientSecret;
                        objcostanalysis.strTenantName = TenantReport.TenantName;
                        objcostanalysis.redirectClientUri = TenantReport.NativeRedirectUri;
                        objcostanalysis.TabName = tabName;
                        objcostanalysis.ReportName = reportname;
                        objcostanalysis.ReportCategory = resourcename;
                        objcostanalysis.DatabaseName = strDatabaseName;
                        objcostanalysis.SelectedDateRange = SelectedDateRange;
                        await objcostanalysis.CollectReport();
                        query = objcostanalysis.Query;
                        strFields = objcostanalysis.Fields;
                        strTableName = objcostanalysis.TableName;
                        newSessionIndex = objcostanalysis.sessionIndex;
                        break;
                    case "Subscriptions":
                        SubscriptionReports objSubscrition = new SubscriptionReports();
                        objSubscrition.ClientId = TenantReport.ClientId;
                        objSubscrition.ClientSecret = TenantReport.ClientSecret;
                        objSubscrition.strTenantName = TenantReport.TenantName;
                        objSubscrition.redirectClientUri = TenantReport.NativeRedirectUri;
                        objSubscrition.TabName = tabName;
                        objSubscrition.ReportName = reportname;
                        objSubscrition.DatabaseName = strDatabaseName;
                        await objSubscrition.CollectReport();
                        query = objSubscrition.Query;
                        strFields = objSubscrition.Fields;
                        strTableName = objSubscrition.TableName;
                        newSessionIndex = objSubscrition.sessionIndex;
                        break;
                    case "StorageAccounts":
                    // Both storage categories share one analyzer, whose column list comes from
                    // SelectFields.
                    case "StorageAccountsClassic":
                        Storage objStorage = new Storage();
                        objStorage.ClientId = TenantReport.ClientId;
                        objStorage.ClientSecret = TenantReport.ClientSecret;
                        objStorage.strTenantName = TenantReport.TenantName;
                        objStorage.redirectClientUri = TenantReport.NativeRedirectUri;
                        objStorage.TabName = tabName;
                        objStorage.ReportName = reportname;
                        objStorage.DatabaseName = strDatabaseName;
                        await objStorage.CollectReport();
                        query = objStorage.Query;
                        strFields = objStorage.SelectFields;
                        strTableName = objStorage.TableName;
                        newSessionIndex = objStorage.sessionIndex;
                        break;
                    case "Networking":
                        NetworkAnalyzer objnetwork = new NetworkAnalyzer();
                        objnetwork.ClientId = TenantReport.ClientId;
                        objnetwork.ClientSecret = TenantReport.ClientSecret;
                        objnetwork.strTenantName = TenantReport.TenantName;
                        objnetwork.redirectClientUri = TenantReport.NativeRedirectUri;
                        objnetwork.TabName = tabName;
                        objnetwork.ReportName = reportname;
                        objnetwork.DatabaseName = strDatabaseName;
                        await objnetwork.CollectReport();
                        query = objnetwork.Query;
                        strFields = objnetwork.Fields;
                        strTableName = objnetwork.TableName;
                        newSessionIndex = objnetwork.sessionIndex;
                        break;
                    case "ResourceGroups":
                        ResourceGroupAnalyzer objregourcegroups = new ResourceGroupAnalyzer();
                        objregourcegroups.ClientId = TenantReport.ClientId;
                        objregourcegroups.ClientSecret = TenantReport.ClientSecret;
                        objregourcegroups.strTenantName = TenantReport.TenantName;
                        objregourcegroups.redirectClientUri = TenantReport.NativeRedirectUri;
                        objregourcegroups.TabName = tabName;
                        objregourcegroups.ReportName = reportname;
                        objregourcegroups.DatabaseName = strDatabaseName;
                        await objregourcegroups.CollectReport();
                        query = objregourcegroups.Query;
                        strFields = objregourcegroups.Fields;
                        strTableName = objregourcegroups.TableName;
                        newSessionIndex = objregourcegroups.sessionIndex;
                        break;
                    case "CloudServices":
                        CloudServiceAnalyzer objcloudservice = new CloudServiceAnalyzer();
                        objcloudservice.ClientId = TenantReport.ClientId;
                        objcloudservice.ClientSecret = TenantReport.ClientSecret;
                        objcloudservice.strTenantName = TenantReport.TenantName;
                        objcloudservice.redirectClientUri = TenantReport.NativeRedirectUri;
                        objcloudservice.TabName = tabName;
                        objcloudservice.ReportName = reportname;
                        objcloudservice.DatabaseName = strDatabaseName;
                        await objcloudservice.CollectReport();
                        query = objcloudservice.Query;
                        strFields = objcloudservice.Fields;
                        strTableName = objcloudservice.TableName;
                        newSessionIndex = objcloudservice.sessionIndex;
                        break;
                    case "GroupVM":
                        VirtualMachineReports objVMReport = new VirtualMachineReports();
                        objVMReport.ClientId = TenantReport.ClientId;
                        objVMReport.ClientSecret = TenantReport.ClientSecret;
                        objVMReport.strTenantName = TenantReport.TenantName;
                        objVMReport.redirectClientUri = TenantReport.NativeRedirectUri;
                        objVMReport.TabName = tabName;
                        objVMReport.ReportName = reportname;
                        objVMReport.ReportCategory = resourcename;
                        objVMReport.DatabaseName = strDatabaseName;
                        await objVMReport.CollectReport();
                        query = objVMReport.Query;
                        strFields = objVMReport.Fields;
                        strTableName = objVMReport.TableName;
                        newSessionIndex = objVMReport.sessionIndex;
                        break;
                }
                Fields = strFields;
                TableName = strTableName;
                this.sessionIndex = newSessionIndex;
                // An empty tab name leaves strTabName unchanged. A null tab name, as for reports
                // without tabs, sets strTabName to null, which drops the STab condition from
                // saved-filter queries.
                if (tabName != "")
                {
                    strTabName = tabName;
                }
                strDatabasePath = strDatabaseName;

                //get filter conditions
                string filterConditions = GetFilterConditions();
                if (!(filterConditions == ""))
                {
                    query = query + " AND (" + filterConditions + ")";
                }
                // Displaying and closing are marshalled to the dispatcher and awaited in order, so
                // the dialog closes only after the results are shown.
                await Application.Current.Dispatcher.BeginInvoke(new Action(() => DisplayValues(query, strDatabaseName)));
                await Application.Current.Dispatcher.BeginInvoke(new Action(Final));
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "TabSelected", ex.Message);
                // The modal dialog is closed on failure as well, so CollectReport's ShowDialog can
                // return.
                Application.Current.Dispatcher.BeginInvoke(new Action(Final));
            }
        }

        /// <summary>
        /// Closes the progress bar
        /// </summary>
        private void Final()
        {
            // Closes the dialog opened by the most recent CollectReport, which returns control to
            // that method's caller.
            objProgressBar.Close();
        }

        /// <summary>
        /// Collect and display the list of values for the TabItems
        /// </summary>
        /// <param name="query">SQL Query</param>
        /// <param name="strPath">Database name</param>
        private void DisplayValues(string query, string strPath)
        {
            // Runs the query against the chosen backend and shows the rows in the list for the
            // current layout. Three cases: predefined columns in a tab are rebound by position,
            // the Resource Groups report is mapped into StorageReportView items, and every other
            // report gets columns generated from the result captions. Only a non-empty result
            // updates strCommonQuery, strDatabasePath, ReportDate and lstExportQuery.
            ListView objresultListView = new ListView();
            GridView objgridView = new GridView();
            SqlConnection cn = null;
            SQLiteDataAdapter sqliteda = null;
            SQLiteConnection teConnection = null;
            SqlDataAdapter da = null;
            DataSet dss = null;
            List<StorageReportView> list = new List<StorageReportView>();
            try
            {
                // Reset first, because GetListViewFromJob only ever sets this flag to true.
                IsActiveTask = false;
                objresultListView = GetListViewFromJob();
                objgridView = GetGridViewFromJob();
                if (objresultListView != null)
                    objresultListView.ItemsSource = null;
                // Generated columns are cleared before each load so they do not pile up;
                // predefined columns are kept.
                if (objgridView != null && !IsActiveTask)
                    objgridView.Columns.Clear();

                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    Common.OpenSQLiteConnection(strPath, "DisplayValues", out teConnection);
                    sqliteda = new SQLiteDataAdapter(query, teConnection);
                    dss = new DataSet();
                    sqliteda.Fill(dss, "ResultTable");
                }
                else if (Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    Common.OpenSQLConnection(strPath, out cn, "DisplayValues");
                    da = new SqlDataAdapter(query, cn);
                    dss = new DataSet();
                    da.Fill(dss, "ResultTable");
                }
                if (dss.Tables["ResultTable"].Rows.Count > 0)
                {
                    if (IsActiveTask)
                    {
                        // Column n is bound to the caption of result column n. The query must
                        // therefore return at least as many columns as the grid has, in the grid's
                        // order.
                        for (int nColumn = 0; nColumn <= objgridView.Columns.Count - 1; nColumn++)
                        {
                            DataColumn colColumn = dss.Tables["ResultTable"].Columns[nColumn];
                            GridViewColumn objcol = objgridView.Columns[nColumn];
                            objcol.DisplayMemberBinding = new Binding("[" + colColumn.Caption + "]");
                        }
                        objresultListView.ItemsSource = dss.Tables["ResultTable"].DefaultView;
                        SetCounter(objresultListView);
                    }
                    else if (ReportName != "Resource Groups")
                    {
                        foreach (DataColumn myCol in dss.Tables["ResultTable"].Columns)
                        {
                            var gridviewcolumn = new GridViewColumn();
                            gridviewcolumn.Header = myCol.Caption;
                            gridviewcolumn.DisplayMemberBinding = new Binding("[" + myCol.Caption + "]");
                            objgridView.Columns.Add(gridviewcolumn);
                        }
                        objresultListView.ItemsSource = dss.Tables["ResultTable"].DefaultView;
                        SetCounter(objresultListView);
                    }
                    else
                    {
                        // The Resource Groups query must supply these twelve named columns; a
                        // missing one throws, and the error is logged.
                        foreach (DataRow row in dss.Tables["ResultTable"].Rows)
                        {
                            list.Add(new StorageReportView()
                            {
                                SubscriptionName = row["Subscription Name"].ToString(),
                                SubscriptionId = row["Subscription Id"].ToString(),
                                ResourceGroupName = row["Resource Group Name"].ToString(),
                                ResourceGroupID = row["Resource Group ID"].ToString(),
                                ResourceGroupLocation = row["Resource Group Location"].ToString(),
                                Name = row["Name"].ToString(),
                                Type = row["Type"].ToString(),
                                Location = row["Location"].ToString(),
                                DeploymentName = row["Deployment Name"].ToString(),
                                CreatedDate = row["Created Date"].ToString(),
                                Status = row["Status"].ToString(),
                                Duration = row["Duration"].ToString()
                            });
                        }
                        resourceGroupListView.ItemsSource = null;
                        resourceGroupListView.ItemsSource = list;
                        SetCounter(resourceGroupListView);
                    }
                    strCommonQuery = query;
                    strDatabasePath = strPath;
                    // Twelve-hour time with an AM/PM designator; the export handlers pass this
                    // value on as the report date.
                    ReportDate = DateTime.Now.ToString("dd MMM, yyyy hh:mm:ss tt");
                    // The export list restarts with just this query; emailing a tab adds that
                    // tab's query.
                    lstExportQuery = new List<string>();
                    lstExportQuery.Add(query);
                }
                else
                {
                    // An empty result shows the no-record panel and disables export, customize,
                    // filter and email. The previous query and export list stay as they were.
                    SetCounter(objresultListView);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "DisplayValues", ex.Message);
            }
            finally
            {
                // Closes the connection of whichever backend was used.
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                    Common.CloseSQLiteConnection(teConnection);
                else
                    Common.CloseSQLConnection(cn);
            }

        }

        /// <summary>
        /// Sets the visibility of result container
        /// </summary>
        /// <param name="objresultlistview">Result container</param>
        private void SetCounter(ListView objresultlistview)
        {
            // Switches between the result list and the no-record panel, and enables the export,
            // customize, filter and email buttons only when the list shows rows.
            if (objresultlistview.Items.Count == 0)
            {
                objresultlistview.Visibility = System.Windows.Visibility.Collapsed;
                gridNoRecord.Visibility = System.Windows.Visibility.Visible;
                btnExport.IsEnabled = false;
                btnCustomize.IsEnabled = false;
                btnFilter.IsEnabled = false;
                btnEmail.IsEnabled = false;
            }
            else
            {
                objresultlistview.Visibility = System.Windows.Visibility.Visible;
                gridNoRecord.Visibility = System.Windows.Visibility.Collapsed;
                btnExport.IsEnabled = true;
                btnCustomize.IsEnabled = true;
                btnFilter.IsEnabled = true;
                btnEmail.IsEnabled = true;
            }
        }

        /// <summary>
        /// Get List view from Jobs
        /// </summary>
        /// <returns>Listview</returns>
        private ListView GetListViewFromJob()
        {
            // Picks the list that should receive results. That is resultListView when it or the
            // no-record panel is visible and no tab is selected. It is the resource-group list
            // when that pane is visible. Otherwise it is one of the three lists in the selected
            // tab's JobPanel, chosen by which pane AddNewTabItem made visible. The two non-network
            // panes set IsActiveTask, so their predefined columns are kept.
            TabItem ti;
            ListView listview = new ListView();
            try
            {
                if (resultListView.Visibility == System.Windows.Visibility.Visible || gridNoRecord.Visibility == System.Windows.Visibility.Visible)
                {
                    if (MainTabControl.SelectedItem == null)
                    {
                        listview = resultListView;
                        return listview;
                    }
                }
                if (scrv_Resildgw.Visibility == System.Windows.Visibility.Visible)
                {
                    listview = resourceGroupListView;
                }
                else
                {
                    if (MainTabControl.SelectedItem != null)
                    {
                        ti = MainTabControl.SelectedItem as TabItem;
                        JobPanel objconfig = ti.Content as JobPanel;
                        listview = resourceGroupListView;
                        if (objconfig.scrv_Resildgw.Visibility == System.Windows.Visibility.Visible)
                        {
                            IsActiveTask = true;
                            listview = objconfig.resvmsumm;
                        }
                        else if (objconfig.tabRsDNSZones.Visibility == System.Windows.Visibility.Visible)
                        {
                            IsActiveTask = true;
                            listview = objconfig.resvmhardware;
                        }
                        else
                        {
                            listview = objconfig.resvmnetwork;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "GetListViewFromJob", ex.Message);
            }
            return listview;
        }

        /// <summary>
        /// Get Gridview from Jobs
        /// </summary>
        /// <returns>Gridview</returns>
        private GridView GetGridViewFromJob()
        {
            // Mirrors GetListViewFromJob. When the resource-group pane is visible, it returns the
            // fresh GridView created here, so clearing its columns in DisplayValues affects
            // nothing on screen.
            TabItem ti;
            JobPanel objconfig;
            GridView objGrid = new GridView();
            try
            {
                if (resultListView.Visibility == System.Windows.Visibility.Visible || gridNoRecord.Visibility == System.Windows.Visibility.Visible)
                {
                    if (MainTabControl.SelectedItem == null)
                    {
                        objGrid = gridView;
                        return objGrid;
                    }
                }
                if (scrv_Resildgw.Visibility != System.Windows.Visibility.Visible)
                {
                    if (MainTabControl.SelectedItem != null)
                    {
                        ti = MainTabControl.SelectedItem as TabItem;
                        objconfig = ti.Content as JobPanel;
                        objGrid = gridView;
                        if (objconfig.scrv_Resildgw.Visibility == System.Windows.Visibility.Visible)
                        {
                            objGrid = objconfig.resvmsummview;
                        }
                        else if (objconfig.tabRsDNSZones.Visibility == System.Windows.Visibility.Visible)
                        {
                            objGrid = objconfig.resvmhardview;
                        }
                        else
                        {
                            objGrid = objconfig.resvmnetworkview;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "GetGridViewFromJob", ex.Message);
            }
            return objGrid;
        }

        /// <summary>
        /// Add new Tabitems
        /// </summary>
        /// <param name="strTabItemName">Tab Item name</param>
        /// <param name="blninvisible">Set visibility for summary and configuration blade</param>
        /// <param name="blndisk">Set visibility for  disk blade</param>
        private void AddNewTabItem(string strTabItemName, Boolean blninvisible = false, Boolean blndisk = false)
        {
            // Each tab gets its own JobPanel. blninvisible shows scrv_Resildgw and blndisk shows
            // tabRsDNSZones, and either flag hides resvmnetwork. With neither flag, the panel
            // keeps its own defaults. The element name drops spaces, so "Role Instances" becomes
            // "RoleInstances", because WPF element names cannot contain spaces.
            TabItem ti = new TabItem();
            JobPanel objconfig = new JobPanel();
            TextBlock lb = new System.Windows.Controls.TextBlock();
            BrushConverter cc = new BrushConverter();
            try
            {
                if (blninvisible)
                {
                    objconfig.scrv_Resildgw.Visibility = System.Windows.Visibility.Visible;
                    objconfig.resvmnetwork.Visibility = System.Windows.Visibility.Collapsed;
                    objconfig.tabRsDNSZones.Visibility = System.Windows.Visibility.Collapsed;
                }
                else if (blndisk)
                {
                    objconfig.scrv_Resildgw.Visibility = System.Windows.Visibility.Collapsed;
                    objconfig.resvmnetwork.Visibility = System.Windows.Visibility.Collapsed;
                    objconfig.tabRsDNSZones.Visibility = System.Windows.Visibility.Visible;
                }
                // The tab handlers read this TextBlock's text as the tab name.
                lb.Text = strTabItemName;
                lb.Foreground = (Brush)cc.ConvertFrom("#9CA098");
                lb.FontSize = 12;
                ti.Name = strTabItemName.Replace(" ", "");
                ti.Visibility = System.Windows.Visibility.Visible;
                ti.Header = lb;
                ti.Content = objconfig;
                ti.VerticalAlignment = System.Windows.VerticalAlignment.Stretch;
                ti.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch;
                ti.VerticalContentAlignment = System.Windows.VerticalAlignment.Stretch;
                ti.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Stretch;
                MainTabControl.Items.Add(ti);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "AddNewTabItem", ex.Message);
            }

        }

        /// <summary>
        /// Add Tab Items for VM reports
        /// </summary>
        private void AddTapItemForVMReports()
        {
            // Sets the layout from the report name. Tabbed reports get their tabs: four for each
            // VM configuration report, with the Storage tab using blninvisible for "VMs
            // Configuration Report" and blndisk for the classic report. Resource Groups uses its
            // own pane. All other listed reports, and any unknown name, use the single result
            // list.
            switch (ReportName)
            {
                case "VMs Configuration Report":
                    AddNewTabItem("Summary");
                    AddNewTabItem("Hardware");
                    AddNewTabItem("Network");
                    AddNewTabItem("Storage", true);
                    break;
                case "Classic VMs Configuration Report":
                    AddNewTabItem("Summary");
                    AddNewTabItem("Hardware");
                    AddNewTabItem("Network");
                    AddNewTabItem("Storage", false, true);
                    break;
                case "Storage Accounts":
                case "Storage Accounts (Classic)":
                case "Subscriptions":
                case "UP Time History":
                case "UP Time History (Classic)":
                case "List of VMs":
                case "List Categories of VM":
                case "User Log on/off History":
                case "Usage Timeline History":
                case "Access Control Lists":
                case "Password Change Report":
                case "Cost Analysis Report":
                    scrv_Resildgw.Visibility = System.Windows.Visibility.Collapsed;
                    MainTabControl.Visibility = System.Windows.Visibility.Collapsed;
                    resultListView.Visibility = System.Windows.Visibility.Visible;
                    break;
                case "Resource Groups":
                    MainTabControl.Visibility = System.Windows.Visibility.Collapsed;
                    resultListView.Visibility = System.Windows.Visibility.Collapsed;
                    scrv_Resildgw.Visibility = System.Windows.Visibility.Visible;
                    break;
                case "Cloud Services":
                    AddNewTabItem("Summary");
                    AddNewTabItem("Role Instances");
                    AddNewTabItem("Certificates");
                    break;
                case "Resource Groups Network Details":
                    AddNewTabItem("Virtual Networks");
                    AddNewTabItem("Network Interfaces");
                    AddNewTabItem("Network Security Groups");
                    break;
                case "Classic Network Details":
                    AddNewTabItem("Virtual Networks");
                    AddNewTabItem("Network Security Groups");
                    break;
                default:
                    scrv_Resildgw.Visibility = System.Windows.Visibility.Collapsed;
                    MainTabControl.Visibility = System.Windows.Visibility.Collapsed;
                    resultListView.Visibility = System.Windows.Visibility.Visible;
                    break;
            }
        }

        /// <summary>
        /// Gets the fields of the selected tab report
        /// </summary>
        /// <returns>Fields</returns>
        private string GetFieldsForTabReports()
        {
            // Returns the fixed column list for the selected tab of a tabbed report, or an empty
            // string for any other report or tab. These lists are used instead of Fields, because
            // Fields holds the columns of whichever tab was collected last and tabs are collected
            // only once. LoadFields and btnCustomize_Click trim the brackets and spacing of these
            // lists.
            string strFields = "";
            try
            {
                if (ReportName == "Resource Groups Network Details")
                {
                    if (strTabName1 == "Virtual Networks")
                    {
                        strFields = "[Virtual Network Name],[Virtual Network Location],[Address Space],[DNS Server],[Peer Name],[Peer status],[Gateway transit],[Subnet Name],[Address range],[Network Group],[Resource Group Name],[Subscription Name],[Subscription Id]";
                    }
                    else if (strTabName1 == "Network Interfaces")
                    {
                        strFields = "[Network Interface Name],[Network Interface Location],[IP Configuration name],[Public IP Address],[Private IP Address],[Assignment],[Subnet Name],[DNS Server],[Network Security Group Name],[Resource Group Name],[Subscription Name],[Subscription Id]";
                    }
                    else if (strTabName1 == "Network Security Groups")
                    {
                        strFields = "[Network Security Group Name],[Network Security Group Location],[Inbound security rule],[Inbound security rule priority],[Inbound security rule Source],[Inbound security rule Source port range],[Inbound security rule Destination],[Inbound security rule Destination port range],[Inbound security rule Protocol],[Inbound security rule action],[Outbound security rule],[Outbound security rule priority],[Outbound security rule Source],[Outbound security rule Source port range],[Outbound security rule Destination],[Outbound security rule Destination port range],[Outbound security rule Protocol],[Outbound security rule action],[Network Interface Name],[Resource Group Name],[Subscription Name],[Subscription Id]";
                    }
                }
                else if (ReportName == "Classic Network Details")
                {
                    if (strTabName1 == "Virtual Networks")
                    {
                        strFields = "[Virtual Network Name],[Virtual Network Location],[Address Space],[DNS Server Name],[DNS Server Address],[Subnet Name],[Address range],[Network Group],[Subscription Name],[Subscription Id]";
                    }
                    else if (strTabName1 == "Network Security Groups")
                    {
                        strFields = "[Network Security Group Name],[Network Security Group Location],[Inbound security rule],[Inbound security rule priority],[Inbound security rule Source],[Inbound security rule Source port range],[Inbound security rule Destination],[Inbound security rule Destination port range],[Inbound security rule Protocol],[Inbound security rule action],[Outbound security rule],[Outbound security rule priority],[Outbound security rule Source],[Outbound security rule Source port range],[Outbound security rule Destination],[Outbound security rule Destination port range],[Outbound security rule Protocol],[Outbound security rule action],[Subscription Name],[Subscription Id]";
                    }
                }
                if (ReportName == "Cloud Services")
                {
                    if (strTabName1 == "Summary")
                    {
                        strFields = "[Subscription Name], [Subscription Id], [Resource Group Name] , [Deployment Name(Slot)] , [Cloud Service Name]  , [Location] , [Status] , [Public IP Address] ,[Site URL] ,[Resverse DNS FQDN] , [Date Created]";
                    }
                    else if (strTabName1 == "Role Instances")
                    {
                        strFields = "[Subscription Name],[Cloud Service Name],[Deployment Name],[Role Name], [Role Instance Name],[Role Size], [Status],[Private IP Address], [Update Domain] , [Fault Domain]";
                    }
                    else if (strTabName1 == "Certificates")
                    {
                        strFields = "[Subscription Name],[Cloud Service Name],[Certificate Name],[Status],[ThumbPrint],[Expires On]";
                    }
                }
                if (ReportName == "Classic VMs Configuration Report")
                {
                    if (strTabName1 == "Summary")
                    {
                        strFields = "[Subscription Name],[Subscription Id],[Resource Group Name],[VM Name],[VM Type],[Status],[DNS Name],[Location]";
                    }
                    else if (strTabName1 == "Hardware")
                    {
                        strFields = "[Subscription Name],[Subscription Id],[Resource Group Name],[VM Name],[Status],[Size Name],[Memory (MB)],[CPU Cores],[OS Size (MB)],[Resources Size (MB)],[Data Disk Count]";
                    }
                    else if (strTabName1 == "Network")
                    {
                        strFields = "[Subscription Name] , [Subscription Id] , [Resource Group Name] ,[VM Name] ,[Status] , [Virtual Network Name] , [Virtual IP Address] , [Virtual IP Name] , [IP Address] , [Subnet Name] , [Network Security Group]  , [EndPoint Name] , [Port] , [Protocol]";
                    }
                    else if (strTabName1 == "Storage")
                    {
                        strFields = "[Subscription Name],[Subscription Id],[Resource Group Name] ,[VM Name] , [Status] ,[OS Name] ,[OS Host Caching],[OS IO Type],[Operating System],[Source Image Name] ,[Resized Size GB] , [OS Storage Name],[Data Disk Name] ,[Data Host Caching] ,[Data IO Type] ,[LogicalDiskSizeInGB] ,[LogicalUnitNumber] ,[Data Disk Storage]";
                    }
                }
                else if (ReportName == "VMs Configuration Report")
                {
                    if (strTabName1 == "Summary")
                    {
                        strFields = "[Subscription Name],[Subscription Id],[Resource Group Name],[VM Name], [Status], [Location], [VM Type]";
                    }
                    else if (strTabName1 == "Hardware")
                    {
                        strFields = "[Subscription Name],[Subscription Id],[Resource Group Name],[VM Name],[Status],[Size Name],[Memory (MB)],[CPU Cores],[OS Size (MB)],[Resources Size (MB)],[Data Disk Count]";
                    }
                    else if (strTabName1 == "Network")
                    {
                        strFields = "[Subscription Name] ,[Subscription Id] ,[Resource Group Name] ,[VM Name] , [Status],[Network Interface Name] ,[Private IP Address], [Public IP Address],[Network Security Group],[Subnet Name],[IP Forwarding],[Mac Address]";
                    }
                    else if (strTabName1 == "Storage")
                    {
                        strFields = "[Subscription Name],[Subscription Id],[Resource Group Name],[VM Name] ,[Status],[Publisher] ,[Offer] , [sku] ,[Version] ,[OS Disk Name] ,[OS Creation Option] ,[Os Type] , [OS Disk Size (GB)] ,[OS Caching], [OS Vhd URI] ,[Encryption Settings] , [Disk Name],[Creation Option] ,[VHD Uri],[Caching],[Disk Size (GB)]";
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "GetFieldsForTabReports", ex.Message);
            }
            return strFields;
        }

        /// <summary>
        /// Function to save the filter conditions
        /// </summary>
        private void UpdateTableFilterCondition()
        {
            // Replaces the saved filter for this report and tab. Existing tblFilter rows are
            // deleted, then each line of lstConditions is inserted with SNo numbered from 1 in
            // list order, so reading with Order by Sno restores that order. Nothing is written
            // when OpenSQLiteConnection returns false.
            SQLiteConnection objSQLiteConnection = new SQLiteConnection();
            bool isExistDB;
            int i = 1;
            string strquery = "";
            DataTable objData = new DataTable();
            try
            {
                isExistDB = Common.OpenSQLiteConnection(strDatabasePath, "UpdateRecords", out objSQLiteConnection);
                if (isExistDB)
                {
                    strquery = "Select * from tblFilter Where RName=" + Format(ReportName);
                    if (strTabName != null)
                    {
                        strquery = strquery + " AND STab=" + Format(strTabName);
                    }
                    strquery = strquery + " Order by Sno";
                    SQLiteDataAdapter da = new SQLiteDataAdapter(strquery, objSQLiteConnection);
                    da.Fill(objData);
                    foreach (DataRow dr in objData.Rows)
                    {
                        if (ReportName == dr.ItemArray[0].ToString())
                        {
                            var deleteQuery = "DELETE FROM tblFilter WHERE RName=" + Format(ReportName);
                            if (strTabName != null)
                                deleteQuery = deleteQuery + " AND STab=" + Format(strTabName);
                            Common.ExecuteSQLiteQuery(deleteQuery, objSQLiteConnection, "UpdateRecords");
                        }
                    }
                    foreach (string s in lstConditions.Items)
                    {
                        // The insert binds its values as parameters, so condition text containing
                        // quotes is stored exactly as shown in the list.
                        string strInsertcommand = "Insert into tblFilter (RName, STab, SNo, Conditions) values ($ReportName, $strTabName, $i, $Condition)";
                        SQLiteCommand cmd = new SQLiteCommand(strInsertcommand, objSQLiteConnection);
                        cmd.Parameters.Add("$ReportName", DbType.String).Value = ReportName;
                        cmd.Parameters.Add("$strTabName", DbType.String).Value = strTabName;
                        cmd.Parameters.Add("$i", DbType.Int32).Value = i;
                        cmd.Parameters.Add("$Condition", DbType.String).Value = s;
                        i++;
                        cmd.ExecuteNonQuery();
                    }
                    Common.CloseSQLiteConnection(objSQLiteConnection);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "UpdateRecords", ex.Message);
            }
        }

        /// <summary>
        /// Function to collect conditions from db
        /// </summary>
        /// <returns>Filter condition</returns>
        private String GetFilterConditions()
        {
            // Reads the saved conditions for the report and tab in SNo order, taking index 3 of
            // each row as the condition text. With the filter toolbar open, they fill
            // lstConditions and the result stays empty. With the toolbar closed, rows whose index
            // 0 equals the report name are joined, each prefixed with a space, as in " [Status] =
            // 'Running' OR  [Location] = 'eastus'". Only the SQLite backend is read.
            SQLiteConnection objSQLiteConnection = new SQLiteConnection();
            DataTable objData = new DataTable();
            string strquery = "";
            string strConditions = "";
            try
            {
                if (Common.BackEndDatabase == Common.DatabaseOption.SQLite)
                {
                    Common.OpenSQLiteConnection(strDatabasePath, "GetFilterConditions", out objSQLiteConnection);
                    strquery = "Select * from tblFilter Where RName=" + Format(ReportName);
                    if (strTabName != null)
                    {
                        strquery = strquery + " AND STab=" + Format(strTabName);
                    }
                    strquery = strquery + " Order by Sno";
                    SQLiteDataAdapter da = new SQLiteDataAdapter(strquery, objSQLiteConnection);
                    da.Fill(objData);
                    if (FilterToolbar.Visibility == System.Windows.Visibility.Visible)
                    {
                        lstConditions.Items.Clear();
                        foreach (DataRow dr in objData.Rows)
                        {
                            lstConditions.Items.Add(dr.ItemArray[3].ToString());
                        }
                    }
                    else
                    {
                        foreach (DataRow dr in objData.Rows)
                        {
                            if (ReportName == dr.ItemArray[0].ToString())
                            {
                                strConditions = strConditions + " " + dr.ItemArray[3].ToString();
                            }
                        }
                    }
                    Common.CloseSQLiteConnection(objSQLiteConnection);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "GetFilterConditions", ex.Message);
            }
            return strConditions;

        }

        /// <summary>
        /// Format data
        /// </summary>
        /// <param name="s">Field values</param>
        /// <returns>String</returns>
        internal string Format(string s)
        {
            // Wraps a value as a SQL string literal and doubles embedded single quotes, so it's
            // becomes 'it''s'.
            if (s != null)
            {
                if (s.Contains("'"))
                {
                    s = s.Replace("'", "''");
                }
            }
            return "'" + s + "'";
        }

        #endregion Functions
    }

}
