/*
 * Collects an activity-logs report through an ActivityLogsAnalyzer and shows the rows it stored in
 * a list view whose columns are built from the query result. The data is read from SQLite or SQL
 * Server, depending on the global backend setting. On first load the control checks the report
 * database and opens a modal progress dialog with itself as the data collector. Prepare runs
 * GenerateReport, which awaits the analyzer, keeps its table name, field list and session index,
 * fills the grid on the UI dispatcher and then closes the dialog. The customize and filter panels
 * rebuild SELECT text from the shared column-list and where-clause fields. Filter conditions are
 * saved to and reloaded from a tblFilter table.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using Pelvera.Enterprise.Services.Logging;
using System.Data.SQLite;
using Azure_Management_Suite_Analyzer;
using System.Threading.Tasks;
using Azure_Management_Suite_Common;


namespace Azure_Management_Suite
{

    public partial class ActivityLogsViewer : UserControl
    {
        /// <summary>
        /// Tag used for log entries from most handlers; several helper methods log under
        /// "ReportWindow" instead.
        /// </summary>
        public const string MODULE_NAME = "ActivityLogsViewer";
        public string ReportCategory;
        public string ReportName;
        /// <summary>
        /// Guards the Loaded handler so the database check and the progress dialog run only once
        /// per instance, because WPF can raise Loaded again when the control is re-added to the
        /// visual tree.
        /// </summary>
        private bool reportStarted = false;
        private DataHandler dataHandler;
        /// <summary>
        /// Comma-separated, bracketed column list from the analyzer, such as "[VM Name],[Status]".
        /// Customize and LoadFields split it on commas and strip the brackets.
        /// </summary>
        public string Fields { get; set; }
        public string TableName { get; set; }
        /// <summary>
        /// Appended as "[Session Index] =" plus this value to every query, except for the three
        /// reports that query the whole table.
        /// </summary>
        public int sessionIndex { get; set; }
        /// <summary>
        /// The query behind the grid as last shown. Export sends it, and LoadValuesToFIeld re-runs
        /// it to fill the value dropdown, so both follow the current column choice and filter.
        /// </summary>
        public string strCommonQuery { get; set; }
        public List<string> lstExportQuery { get; set; }
        public string strDatabasePath { get; set; }
        private bool pleasewait;
        /// <summary>
        /// Handed to the analyzer unchanged; it is not read anywhere else here.
        /// </summary>
        public Tuple<string, string, string, DateTime, DateTime> SelectedSubscription;
        public string ReportDate { get; set; }
        
        /// <summary>
        /// True once ColumnLibraryCollection has been built from Fields. Later Customize clicks
        /// then keep the user's check marks instead of rebuilding the list.
        /// </summary>
        private bool createcolumncustomize;
        /// <summary>
        /// When non-null, every Customize click rebuilds the column list from
        /// GetFieldsForTabReports, which discards earlier check marks.
        /// </summary>
        private string ViewForlist;
        private ObservableCollection<ColumnCustomize> ColumnLibraryCollection = new ObservableCollection<ColumnCustomize>();
        private ProgressBar progressBar;
        /// <summary>
        /// An empty string means no column choice has been applied yet. Filter, field loading and
        /// unfiltered queries then fall back to the full Fields list.
        /// </summary>
        private string strColumnList = "";
        /// <summary>
        /// Suffix that btnApply_Click appends after the FROM or session clause. btnOK_Click sets it
        /// to " Where ..." or " AND (...)", and Clear Filter resets it to empty.
        /// </summary>
        private string strWhereClause = "";
        /// <summary>
        /// These start as detached text blocks, so status writes made before the progress dialog
        /// exists do not fail. ReportWindowUIProgress swaps them for the dialog's own blocks.
        /// </summary>
        private System.Windows.Controls.AccessText txtCollectingReport = new System.Windows.Controls.AccessText();
        private System.Windows.Controls.AccessText txtProgressReport = new System.Windows.Controls.AccessText();
        /// <summary>
        /// Remembered between header clicks, so a second click on the same header reverses the sort
        /// direction.
        /// </summary>
        GridViewColumnHeader _lastHeaderClicked = null;
        ListSortDirection _lastDirection = ListSortDirection.Ascending;

        /// <summary>
        /// Category and name drive the database check in Loaded and the analyzer settings in
        /// GenerateReport.
        /// </summary>
        public ActivityLogsViewer(string strReportCategory, string strReportName)
        {
            InitializeComponent();
            ReportCategory = strReportCategory;
            ReportName = strReportName;
        }

        /// <summary>
        /// Leaves ReportCategory and ReportName null, so they must be assigned before the control
        /// is loaded.
        /// </summary>
        public ActivityLogsViewer()
        {
            InitializeComponent();
        }
        
        #region Events_Handling
        /// <summary>
        /// Starts a new collection by reopening the progress dialog. reportStarted is left alone,
        /// so the database check in Loaded is not repeated.
        /// </summary>
        private void btnRefresh_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Clears the shared cancellation flag first, so a run that was canceled earlier
                // does not affect the new one.
                DisplayStatus.IsCanceled = false;
                ReportWindowUIProgress();
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "btnRefresh_Click", ex.Message);
            }
        }

        /// <summary>
        /// Hands the export list and database path to the email exporter. Both are set only by
        /// DisplayValues, so they stay null until a result has been shown.
        /// </summary>
        private void btnEmail_Click(object sender, RoutedEventArgs e)
        {
            ExportSettingsInfo exportSettings = new ExportSettingsInfo();
            Deliveryoptions deliveryOptions = new Deliveryoptions();
            try
            {
                exportSettings.ReportName = ReportName;
                // lstExportQuery holds exactly one entry, the query last shown, as DisplayValues
                // rebuilds it.
                exportSettings.SQLQueryListExpEmail = lstExportQuery;
                exportSettings.ApplicationDirectoryPath = Azure_Management_Suite_Common.Product.CurrentPath("", true);
                exportSettings.ReportGenerateDate = ReportDate;
                deliveryOptions.EmailReportViewerDataExport(exportSettings, strDatabasePath);
            }
            catch (Exception exc)
            {
                LogService.WriteToLog(MODULE_NAME, "btnEmail_Click", exc.Message);
            }
        }
        
        /// <summary>
        /// Unlike email, export passes the single query string strCommonQuery rather than the list.
        /// </summary>
        private void btnExport_Click(object sender, RoutedEventArgs e)
        {
            ExportSettingsInfo exportSettings = new ExportSettingsInfo();
            Deliveryoptions deliveryOptions = new Deliveryoptions();
            try
            {
                exportSettings.ReportName = ReportName;
                exportSettings.ApplicationDirectoryPath = Azure_Management_Suite_Common.Product.CurrentPath("", true);
                exportSettings.ReportGenerateDate = ReportDate;
                deliveryOptions.ExportReportUsingReportServices(exportSettings, strCommonQuery, strDatabasePath);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "btnExport_Click", ex.Message);
            }
        }


        /// <summary>
        /// Sets the collecting message on the UI thread, publishes the two text blocks to the
        /// shared DisplayStatus so other code can report progress into them, then awaits the whole
        /// collection. Any failure is logged, not thrown.
        /// </summary>
        public async Task Prepare()
        {

            try
            {
                // BeginInvoke returns a DispatcherOperation, and awaiting it makes sure the
                // message is set before collection starts.
                await Application.Current.Dispatcher.BeginInvoke(new Action(ShowCollectingStatus));

                // The publish step comes after ShowCollectingStatus, so the blocks published are
                // the ones the message was just written to.
                Azure_Management_Suite_Common.DisplayStatus.txtProgressReport = txtProgressReport;
                Azure_Management_Suite_Common.DisplayStatus.txtCollectingReport = txtCollectingReport;
                await GenerateReport(ReportCategory, ReportName, "");
                
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ReportWindow", "Prepare", ex.Message);
            }
         
        }

        /// <summary>
        /// Creates the modal progress dialog owned by the host window and redirects the text block
        /// fields to the dialog's own. The dialog gets this control as DataCollectorObject.
        /// </summary>
        public void ReportWindowUIProgress()
        {
            try
            {
                progressBar = new ProgressBar();
                progressBar.Owner = Window.GetWindow(this);
                txtCollectingReport = progressBar.txtCollectingReport;
                txtProgressReport = progressBar.txtProgressReport;
                progressBar.DataCollectorObject = this;
                // ShowDialog blocks until the dialog closes, which happens through CloseWindow at
                // the end of GenerateReport, whether it succeeds or fails.
                progressBar.ShowDialog();
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "CollectReport", ex.Message);
            }
        }
        
        /// <summary>
        /// Runs the one-time setup: a DataHandler set up with the report category and application
        /// path checks the backend database, then collection starts through the progress dialog.
        /// </summary>
        private void ReportWindow_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                if (reportStarted == false)
                {
                    reportStarted = true;
                    dataHandler = new DataHandler();
                    dataHandler.Gstr_Resource = ReportCategory;
                    dataHandler.Gstr_Path = Azure_Management_Suite_Common.Product.CurrentPath("", true);
                    // Only the SQLite and SQL options are handled. Any other backend value skips
                    // the database check but still opens the dialog.
                    if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQLite)
                    {
                        dataHandler.CheckSQLiteDB(ReportCategory);
                    }
                    else if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQL)
                    {

                        dataHandler.CheckSQLDB(ReportCategory);
                    }
                    ReportWindowUIProgress();
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(MODULE_NAME, "UserControl_Loaded", ex.Message);
            }
        }
        
        /// <summary>
        /// Chooses the database target by backend: SQLite gets a full file path under the
        /// application directory, SQL Server gets a database name only. It then runs the analyzer
        /// with the tenant credentials, keeps its query metadata and hands the result to
        /// DisplayValues.
        /// </summary>
        private async Task GenerateReport(string ReportCategory, string reportname, string tabName)
        {
            string query = "";
            string strDatabaseName = "";
            if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQLite)
            {
                // CurrentPath with the SQLite file name turns the name into a path; SQL Server
                // needs only the name.
                strDatabaseName = Azure_Management_Suite_Common.Product.CurrentPath(Azure_Management_Suite_Analyzer.DataHandler.GetSQliteDBName(ReportCategory), true);
            }
            else
            {
                strDatabaseName = Azure_Management_Suite_Analyzer.DataHandler.GetSQLDBName(ReportCategory);
            }
            // These locals hide the public properties of the same name. The values reach the
            // properties only through the this. assignments after CollectReport.
            string Fields = "";
            string TableName = "";
            int sessionIndex = 0;
            try
            {
                ActivityLogsAnalyzer reportanalyzer = new ActivityLogsAnalyzer();
                reportanalyzer.ClientId = Azure_Management_Suite.TenantReport.ClientId;
                reportanalyzer.ClientSecret = Azure_Management_Suite.TenantReport.ClientSecret;
                reportanalyzer.strTenantName = Azure_Management_Suite.TenantReport.TenantName;
                reportanalyzer.redirectClientUri = Azure_Management_Suite.TenantReport.NativeRedirectUri;
                reportanalyzer.Subscription = SelectedSubscription;
                reportanalyzer.TabName = tabName;
                reportanalyzer.ReportName = reportname;
                reportanalyzer.DatabaseName = strDatabaseName;
                // Query, Fields, TableName and sessionIndex on the analyzer are read only after
                // this await completes, so they hold the collected run's values.
                await reportanalyzer.CollectReport();
                query = reportanalyzer.Query;
                Fields = reportanalyzer.Fields;
                TableName = reportanalyzer.TableName;
                sessionIndex = reportanalyzer.sessionIndex;
                this.Fields = Fields;
                this.TableName = TableName;
                this.sessionIndex = sessionIndex;
                // DisplayValues touches controls, so it is marshalled to the dispatcher. It is
                // awaited so the grid is filled before the dialog closes.
                await Application.Current.Dispatcher.BeginInvoke(new Action(() => DisplayValues(query, strDatabaseName)));
                await Application.Current.Dispatcher.BeginInvoke(new Action(this.CloseWindow));
            }
            catch (Exception Ex)
            {
                LogService.WriteToLog(MODULE_NAME, "GenerateReport", Ex.Message);
                // The dialog is still closed on failure, so ShowDialog in ReportWindowUIProgress
                // returns. This call is not awaited.
                Application.Current.Dispatcher.BeginInvoke(new Action(this.CloseWindow));
            }
        }

        /// <summary>
        /// Replaces the grid with the result of query. The columns are rebuilt on every call,
        /// because customize and filter change which columns come back.
        /// </summary>
        private void DisplayValues(string query, string strDatabaseName)
        {
            // Fills a DataSet table named "ResultTable" through the adapter that matches the
            // backend. Customize, filter, sort and export all depend on the query, path and date
            // stored at the end.
            SqlConnection cn = null;
            SQLiteDataAdapter SQLitecmd = null;
            SQLiteConnection SQLiteCn = null;
            SqlDataAdapter cmd = null;
            System.Data.DataSet ds = null;
            try
            {
                // Clear the existing grid and create the columns dynamically

                lstvwQueryResult.ItemsSource = null;
                gridViewQueryResult.Columns.Clear();
                if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQLite)
                {
                    Azure_Management_Suite_Common.Common.OpenSQLiteConnection(strDatabaseName, "DisplayValues", out SQLiteCn);
                    SQLitecmd = new SQLiteDataAdapter(query, SQLiteCn);
                    ds = new DataSet();
                    SQLitecmd.Fill(ds, "ResultTable");

                }
                else if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQL)
                {
                    Azure_Management_Suite_Common.Common.OpenSQLConnection(strDatabaseName, out cn, "DisplayValues");
                    cmd = new SqlDataAdapter(query, cn);
                    ds = new DataSet();
                    cmd.Fill(ds, "ResultTable");
                }
                // Columns are created only when rows came back. An empty result leaves the grid
                // with no columns, and NoResultsFound shows the no-results canvas instead.
                if (ds.Tables["ResultTable"].Rows.Count > 0)
                {
                    GridViewColumn gridviewcoloumn;

                    foreach (DataColumn col in ds.Tables["ResultTable"].Columns)
                    {


                        gridviewcoloumn = new GridViewColumn();
                        gridviewcoloumn.Header = col.Caption;
                        // The path "[Caption]" uses the DataRowView indexer, so each cell reads
                        // its column by name. For example, the caption Status gives the binding
                        // "[Status]".
                        gridviewcoloumn.DisplayMemberBinding = new Binding("[" + col.Caption + "]");
                        gridViewQueryResult.Columns.Add(gridviewcoloumn);

                    }

                    lstvwQueryResult.ItemsSource = ds.Tables["ResultTable"].DefaultView;
                    // Called after ItemsSource is set, so Items.Count reflects the rows just
                    // loaded.
                    NoResultsFound(lstvwQueryResult);
                }
                else
                {
                    NoResultsFound(lstvwQueryResult);
                }

                // Reached only after a successful fill, so a failed query keeps the previous
                // query, path and export list.
                strCommonQuery = query;
                this.strDatabasePath = strDatabaseName;
                // Uses local time: day, abbreviated month, year, then 12-hour time with an AM/PM
                // marker.
                ReportDate = DateTime.Now.ToString("dd MMM, yyyy hh:mm:ss tt");
                lstExportQuery = new List<string>();
                lstExportQuery.Add(query);
            }
            catch (Exception Ex)
            {
                LogService.WriteToLog(MODULE_NAME, "DisplayValues", Ex.Message);
            }
        }

        //Gridview column header clicked event
        private void GridViewColumnHeaderClickedHandler(object sender, RoutedEventArgs e)
        {   
            // The as-cast gives null when the click came from an element that is not a column
            // header, and the null check below then ignores it.
            GridViewColumnHeader headerClicked = e.OriginalSource as GridViewColumnHeader;
            try
            {  
                // The Padding header is the filler area to the right of the last column and has no
                // data behind it.
                if (headerClicked !=null && headerClicked .Role != GridViewColumnHeaderRole.Padding) 
                {  
                    ListSortDirection direction;  
                    // A new header always starts ascending. Clicking the same header again flips
                    // the direction: Status, then Status again, gives ascending then descending.
                    if (headerClicked != _lastHeaderClicked) 
                    {  
                        direction = ListSortDirection.Ascending;  
                    }  
                    else 
                    {  
                        if (_lastDirection == ListSortDirection.Ascending) 
                        {  
                            direction = ListSortDirection.Descending;  
                        }  
                        else 
                        {  
                            direction = ListSortDirection.Ascending;  
                        }  
                    }  
                    // The header text is used as the sort property. This works because
                    // DisplayValues sets each header to the DataColumn caption, which names the
                    // column in the underlying DataView.
                    var columnBinding = headerClicked.Column.Header as string;  
                    Sort(columnBinding, direction);  
                    _lastHeaderClicked = headerClicked;  
                    _lastDirection = direction;  
                }  
            }  
            catch (Exception ex)  
            {  
                LogService.WriteToLog("ReportWindow", "GridViewColumnHeaderClickedHandler", ex.Message);
            }
        }
        //Sorting function - Column in ascending,descending order
        private void Sort(string sortBy, ListSortDirection direction) 
        {  
            try
            {
                // For a DataView source the default view is a binding-list view, which passes sort
                // descriptions down to the DataView.
                ICollectionView dataView = CollectionViewSource.GetDefaultView(lstvwQueryResult.ItemsSource);
                // Clearing first leaves exactly one active sort key instead of stacking keys from
                // earlier clicks.
                dataView.SortDescriptions.Clear();
                SortDescription sd = new SortDescription(sortBy, direction); 
                dataView.SortDescriptions.Add(sd);  
                dataView.Refresh();
            }
            catch(Exception Ex)
            {
                LogService.WriteToLog("ReportWindow", "Sort", Ex.Message);
            }   
        }
        /// <summary>
        /// Toggles the filter panel. On opening it reloads the saved conditions, fields, operators
        /// and button states. It always closes the customize panel, so at most one of the two
        /// panels is open.
        /// </summary>
        private void btnFilter_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (grdFilter.Visibility == Visibility.Collapsed)
                {
                    grdFilter.Visibility = Visibility.Visible;
                    // The panel is made visible before this call, so LoadConditions takes its
                    // branch that refills lstbxFilter from tblFilter.
                    LoadConditions();

                }
                else
                {
                    grdFilter.Visibility = Visibility.Collapsed;
                }
                if (grdFilter.Visibility == Visibility.Visible)
                {
                    LoadFields();
                    LoadOperators();
                    SetEnableAndDisableStatus();
                    // Selecting the first field raises cboFields_SelectionChanged, which reloads
                    // the value list for that field before cboValues is reset.
                    cboFields.SelectedIndex = 0;
                    cboOperators.SelectedIndex = 0;
                    cboValues.SelectedIndex = 0;
                }

                if (grdCustomize.Visibility == Visibility.Visible)
                {
                    grdCustomize.Visibility = Visibility.Collapsed;
                }
            }
            catch (Exception Ex)
            {
                LogService.WriteToLog(MODULE_NAME, "btnFilter_Click", Ex.Message);
            }
        }
        
        /// <summary>
        /// Builds the checkbox list of columns from Fields, or from the fixed lists for the current
        /// view, then toggles the customize panel and closes the filter panel.
        /// </summary>
        private void btnCustomize_Click(object sender, RoutedEventArgs e)
        {
            string Colunm = string.Empty;
            List<string> selectedColumn = new List<string>();
            try
            {
                // With a view selected, the field list is replaced and the collection cleared,
                // forcing the rebuild below on every click.
                if (ViewForlist != null)
                {
                    Fields = GetFieldsForTabReports();
                    createcolumncustomize = false;
                    ColumnLibraryCollection.Clear();
                }
                if (createcolumncustomize == false)
                {
                    // Each entry is trimmed, then its brackets are removed: "[VM Name], [Status]"
                    // gives "VM Name" and "Status". An empty Fields string still yields one entry
                    // with an empty name, because Split returns one empty element.
                    string[] ArylistGrid = Fields.Split(',');
                    foreach (string columnStr in ArylistGrid)
                    {
                        Colunm = columnStr.Trim().Trim('[', ']');
                        ColumnLibraryCollection.Add(new ColumnCustomize { IsChecked = true, ColumnName = Colunm });
                        createcolumncustomize = true;
                    }
                }
                // The same collection instance is rebound each time, so check marks set in earlier
                // visits stay when it is not rebuilt.
                lstbxColumnCustomize.ItemsSource = ColumnLibraryCollection;


                // Opens only when there is at least one column to show; an open panel is closed.
                if (grdCustomize.Visibility == System.Windows.Visibility.Collapsed)
                {
                    if (lstbxColumnCustomize.Items.Count == 0)
                    {
                        grdCustomize.Visibility = System.Windows.Visibility.Collapsed;
                    }
                    else
                    {
                        grdCustomize.Visibility = System.Windows.Visibility.Visible;
                    }
                }
                else
                {
                    grdCustomize.Visibility = System.Windows.Visibility.Collapsed;
                }
                if (grdFilter.Visibility == Visibility.Visible)
                {
                    grdFilter.Visibility = Visibility.Collapsed;
                }
            }
            catch (Exception Ex)
            {
                LogService.WriteToLog(MODULE_NAME, "btnCustomize_Click", Ex.Message);
            }
        }

        /// <summary>
        /// Appends one condition to the list. Two buttons share this handler: TabIndex 6 joins the
        /// new condition with AND, any other joins with OR.
        /// </summary>
        private void btnAddtoFilter_Click(object sender, RoutedEventArgs e)
        {

            string Condition = "";
            int tabIndex = ((System.Windows.Controls.Button)sender).TabIndex;
            try
            {
                // After the first AND click, that button's label changes to "AND".
                if (tabIndex == 6)
                {
                    bntAdd.Content = "AND";
                }
                btnNext.IsEnabled = true;


                if (lstbxFilter.Items.Count != 0)
                {
                    // The first condition gets no connector. "OR  " carries two spaces so it
                    // matches the width of "AND ". A second condition added with OR reads "OR
                    // [Location] = 'West'".
                    Condition += (tabIndex == 6) ? "AND " : "OR  ";
                }
                Condition = Condition + "[" + cboFields.Text + "] " + cboOperators.Text + " ";
                // Is Null and Is Not Null take no value, giving for example "[Status] Is Null ".
                if (!cboOperators.SelectedItem.ToString().Contains("Null"))
                {
                    // Values are always wrapped as string literals by strQuote, numeric ones
                    // included.
                    Condition = Condition + strQuote(cboValues.Text);
                }

                lstbxFilter.Items.Add(Condition);
                if (lstbxFilter.Items.Count > 0)
                {
                    btnRemove.IsEnabled = true;
                    btnOK.IsEnabled = true;
                }

            }
            catch (Exception Ex)
            {
                LogService.WriteToLog(MODULE_NAME, "btnAddtoFilter_Click", Ex.Message);
            }
        }

        /// <summary>
        /// Rebuilds the SELECT from the checked columns and keeps the current filter. Checking VM
        /// Name and Status gives "SELECT [VM Name],[Status] From &lt;table&gt; Where [Session
        /// Index] =&lt;n&gt;" followed by strWhereClause.
        /// </summary>
        private void btnApply_Click(object sender, RoutedEventArgs e)
        {
            string columnfinalnamestr = "";
            string selectColumnList = "";
            bool hasUncheckedColumn = false;
            try
            {
                if (strColumnList == "")
                {
                    strColumnList = "";
                }
                foreach (ColumnCustomize condition in ColumnLibraryCollection)
                {
                    if (condition.IsChecked == true)
                    {
                        if (columnfinalnamestr == "")
                        {
                            columnfinalnamestr = "[" + condition.ColumnName + "],";
                        }
                        else
                        {
                            columnfinalnamestr = columnfinalnamestr + "[" + condition.ColumnName + "],";
                        }
                    }

                }
                // Removes the trailing comma left by the loop above.
                columnfinalnamestr = columnfinalnamestr.TrimEnd(',');
                // Applying with no column checked is refused, and the grid and strColumnList keep
                // their previous values.
                if (columnfinalnamestr == "")
                {
                    MessageBox.Show("Select atleast one field", "SELLETO\\9x", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    return;
                }
                strColumnList = columnfinalnamestr;
                // These three reports are queried without the session restriction. strWhereClause
                // then starts with " Where" rather than " AND".
                if (ReportName == "User Log on/off History" || ReportName == "Usage Timeline History" || ReportName == "Password Change Report")
                {
                    selectColumnList = "SELECT " + columnfinalnamestr + " From " + TableName + strWhereClause;
                }
                else
                {
                    selectColumnList = "SELECT " + columnfinalnamestr + " From " + TableName + " Where [Session Index] =" + sessionIndex + strWhereClause;
                }
                // DisplayValues runs with the new column list, so strCommonQuery, export and the
                // value dropdown now see only these columns.
                DisplayValues(selectColumnList, strDatabasePath);
                // Same toggle as in Customize. Since Apply is normally pressed from the open
                // panel, this usually closes it.
                if (grdCustomize.Visibility == Visibility.Collapsed)
                {
                    if (lstbxColumnCustomize.Items.Count == 0)
                    {
                        grdCustomize.Visibility = Visibility.Collapsed;
                    }
                    else
                    {
                        grdCustomize.Visibility = Visibility.Visible;
                    }
                }
                else
                {
                    grdCustomize.Visibility = Visibility.Collapsed;
                }
                // A red customize button shows that at least one column is hidden; when all are
                // checked it is transparent again.
                foreach (ColumnCustomize condition in lstbxColumnCustomize.ItemsSource)
                {
                    if (condition.IsChecked == false)
                    {
                        hasUncheckedColumn = true;
                    }
                }
                if (hasUncheckedColumn == true)
                {
                    ListCustomize.Background = System.Windows.Media.Brushes.Red;
                }
                else
                {
                    ListCustomize.Background = System.Windows.Media.Brushes.Transparent;
                }
            }
            catch (Exception Ex)
            {
                LogService.WriteToLog(MODULE_NAME, "btnApply_Click", Ex.Message);
            }
        }
        

        /// <summary>
        /// Hides the customize panel. Check marks already changed stay in the collection without
        /// being applied.
        /// </summary>
        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                grdCustomize.Visibility = Visibility.Collapsed;
            }
            catch (Exception Ex)
            {
                LogService.WriteToLog(MODULE_NAME, "btnCancel_Click", Ex.Message);
            }
        }
        
        /// <summary>
        /// Hides the filter panel and leaves the listed conditions and the current grid as they
        /// are.
        /// </summary>
        private void btnCancelFilter_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                grdFilter.Visibility = Visibility.Collapsed;
            }
            catch (Exception Ex)
            {
                LogService.WriteToLog(MODULE_NAME, "btnCancelFilter_Click", Ex.Message);
            }
        }

        /// <summary>
        /// Empties the condition list and where clause, then re-runs the query with the current
        /// column choice but no filter. Rows saved in tblFilter are not removed here, so
        /// LoadConditions shows them again next time the panel opens.
        /// </summary>
        private void btnClearFilter_Click(object sender, RoutedEventArgs e)
        {
            string selectColumnList = "";
            try
            {
                lstbxFilter.Items.Clear();
                strWhereClause = "";
                // The unfiltered query keeps strColumnList, so hidden columns stay hidden after
                // clearing.
                selectColumnList = QueryWithoutFilter();
                DisplayValues(selectColumnList, strDatabasePath);
                if (lstbxFilter.Items.Count == 0)
                {
                    btnRemove.IsEnabled = false;
                    btnNext.IsEnabled = false;
                    bntAdd.Content = "Add to Filter";
                    btnClearfilter.IsEnabled = false;
                    btnOK.IsEnabled = false; ;
                }
                cboFields.SelectedIndex = 0;
                cboOperators.SelectedIndex = 0;
                cboValues.SelectedIndex = 0;
                btnFilter.Background = System.Windows.Media.Brushes.Transparent;
                // Toggles the panel, which closes it when Clear is pressed from the open panel.
                if (grdFilter.Visibility == Visibility.Collapsed)
                {
                    grdFilter.Visibility = Visibility.Visible;
                }
                else
                {
                    grdFilter.Visibility = Visibility.Collapsed;
                }
            }
            catch (Exception Ex)
            {
                LogService.WriteToLog(MODULE_NAME, "btnClearFilter_Click", Ex.Message);
            }

        }

        /// <summary>
        /// Removes only the last condition. With an empty list, RemoveAt(-1) throws, and the error
        /// is logged.
        /// </summary>
        private void btnItemRemover_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                lstbxFilter.Items.RemoveAt(lstbxFilter.Items.Count - 1);
                if (lstbxFilter.Items.Count == 0)
                {
                    btnRemove.IsEnabled = false;
                    btnNext.IsEnabled = false;
                    bntAdd.Content = "Add to Filter";
                    btnOK.IsEnabled = false;
                }
            }
            catch (Exception Ex)
            {
                LogService.WriteToLog(MODULE_NAME, "btnItemRemover_Click", Ex.Message);
            }
        }

        /// <summary>
        /// Joins the listed conditions with spaces into one WHERE fragment. With a session-bound
        /// report, for example, the query becomes "... Where [Session Index] =3 AND ([Status] =
        /// 'Running' OR  ...)".
        /// </summary>
        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            // Before querying, the condition list is saved through PProc_UpdateRecords. The list
            // items already carry their AND/OR connectors, so joining them with spaces yields
            // valid boolean text.
            string Conditions = "";
            string selectColumnList = "";
            try
            {
                // Without an applied column choice the filter query selects every field.
                if (strColumnList == "")
                {
                    strColumnList = Fields;
                }
                foreach (string lstBoxData in lstbxFilter.Items)
                {
                    if (Conditions != "") { Conditions += " "; }
                    Conditions += lstBoxData;
                }

                PProc_UpdateRecords();
                // For session-bound reports the conditions are wrapped in parentheses, because AND
                // binds tighter than OR. Without them "Session =3 AND A OR B" would also return
                // rows matching B from every session.
                if (ReportName == "User Log on/off History" || ReportName == "Usage Timeline History" || ReportName == "Password Change Report")
                {
                    selectColumnList = "SELECT " + strColumnList + " From " + TableName + " Where " + Conditions;
                    strWhereClause = " Where " + Conditions;
                }
                else
                {
                    selectColumnList = "SELECT " + strColumnList + " From " + TableName + " Where [Session Index] =" + sessionIndex + " AND (" + Conditions + ")";
                    // Kept so a later Apply re-adds the same filter to its new column list.
                    strWhereClause = " AND (" + Conditions + ")";
                }
                DisplayValues(selectColumnList, strDatabasePath);
                btnClearfilter.IsEnabled = true;
                // A red filter button marks an active filter; Clear Filter sets it back to
                // transparent.
                btnFilter.Background = System.Windows.Media.Brushes.Red;
                if (grdFilter.Visibility == Visibility.Collapsed)
                {
                    grdFilter.Visibility = Visibility.Visible;
                }
                else
                {
                    grdFilter.Visibility = Visibility.Collapsed;
                }
            }
            catch (Exception Ex)
            {
                LogService.WriteToLog(MODULE_NAME, "btnOK_Click", Ex.Message);
            }
        }

        /// <summary>
        /// Reloads the value dropdown with the values found in the selected column of the current
        /// result.
        /// </summary>
        private void cboFields_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            string FieldValue = "";
            try
            {

                if (cboFields.Items.Count > 0)
                {
                    cboValues.Items.Clear();
                    // Brackets are trimmed again here, although LoadFields already adds names
                    // without them.
                    FieldValue = cboFields.SelectedItem.ToString().Trim().Trim('[', ']');
                    LoadValuesToFIeld(FieldValue);
                    cboValues.SelectedIndex = 0;
                }
            }
            catch (Exception Ex)
            {
                LogService.WriteToLog(MODULE_NAME, "cboFields_SelectionChanged", Ex.Message);
            }
        }

        private void cboOperators_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {

        }
#endregion // Events Handling

        #region Events_Methods

        /// <summary>
        /// Offers only the columns currently shown: the applied column choice, or all Fields before
        /// any choice.
        /// </summary>
        private void LoadFields()
        {
            string Fieldname = "";
            try
            {
                if (strColumnList == "")
                {
                    strColumnList = Fields;
                }
                if (!strColumnList.Equals(""))
                {
                    if (cboFields.Items.Count > 0)
                    {
                        cboFields.Items.Clear();
                    }
                    // Same parsing as in Customize: "[A], [B]" becomes "A" and "B".
                    String[] xargs = strColumnList.Split(',');
                    foreach (var xValue in xargs)
                    {
                        Fieldname = xValue.Trim().Trim('[', ']');
                        cboFields.Items.Add(Fieldname);
                    }
                }
            }
            catch (Exception Ex)
            {
                LogService.WriteToLog("ReportWindow", "LoadFields", Ex.Message);
            }

        }

        /// <summary>
        /// Operators are added in a fixed order. The caller then selects index 0, "=". The last two
        /// entries contain "Null", which btnAddtoFilter_Click checks to leave out the value.
        /// </summary>
        private void LoadOperators()
        {
            try
            {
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
            catch (Exception Ex)
            {
                LogService.WriteToLog("ReportWindow", "LoadOperators", Ex.Message);
            }
        }

        /// <summary>
        /// Re-runs strCommonQuery, the query behind the grid, and collects the distinct non-null
        /// values of one column. If that column is not in the current result, Field throws, the
        /// error is logged and the dropdown stays empty.
        /// </summary>
        private void LoadValuesToFIeld(string FieldName)
        {
            SQLiteConnection cn = new SQLiteConnection();
            SqlConnection cnSQL = new SqlConnection();
            DataTable dataTable = new DataTable();
            try
            {
                if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQLite)
                {
                    Azure_Management_Suite_Common.Common.OpenSQLiteConnection(strDatabasePath, "GetNetworkDetails", out cn);
                    using (SQLiteCommand command = new SQLiteCommand(strCommonQuery, cn))
                    using (SQLiteDataReader reader = command.ExecuteReader())
                        dataTable.Load(reader);

                    // Field<object> returns null for DBNull cells, and those are skipped by the
                    // null test below.
                    var values = dataTable.AsEnumerable().Select(row => row.Field<object>(FieldName));
                    foreach (var value in values)
                    {
                        // Items.Contains compares with Equals, so repeated values appear only
                        // once, in the order first seen.
                        if (value != null && !cboValues.Items.Contains(value))
                        {
                            cboValues.Items.Add(value);
                        }
                    }
                }
                else if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQL)
                {
                    Azure_Management_Suite_Common.Common.OpenSQLConnection(strDatabasePath, out cnSQL, "GetNetworkDetails");
                    using (SqlCommand command = new SqlCommand(strCommonQuery, cnSQL))
                    using (SqlDataReader reader = command.ExecuteReader())
                        dataTable.Load(reader);

                    var values = dataTable.AsEnumerable().Select(row => row.Field<object>(FieldName));
                    foreach (var value in values)
                    {
                        if (value != null && !cboValues.Items.Contains(value))
                        {
                            cboValues.Items.Add(value);
                        }
                    }
                }
            }
            catch (Exception Ex)
            {
                LogService.WriteToLog("ReportWindow", "LoadValues", Ex.Message);
            }

        }

        /// <summary>
        /// Sets button states from the loaded list. When saved conditions exist, OK, Remove, Clear
        /// and Next are enabled, and the add button reads AND so the next condition is joined to
        /// them.
        /// </summary>
        private void SetEnableAndDisableStatus()
        {
            try
            {
                if (lstbxFilter.Items.Count == 0)
                {
                    btnOK.IsEnabled = false;
                    btnRemove.IsEnabled = false;
                    btnClearfilter.IsEnabled = false;
                    btnNext.IsEnabled = false;
                    lblValues.Visibility = Visibility.Visible;
                    cboValues.Visibility = Visibility.Visible;
                }
                else
                {
                    btnOK.IsEnabled = true;
                    btnRemove.IsEnabled = true;
                    btnClearfilter.IsEnabled = true;
                    btnNext.IsEnabled = true;
                    lblValues.Visibility = Visibility.Visible;
                    cboValues.Visibility = Visibility.Visible;
                    bntAdd.Content = "AND";
                }
            }
            catch (Exception Ex)
            {
                LogService.WriteToLog("ReportWindow", "SetEnableAndDisableStatus", Ex.Message);
            }

        }

        /// <summary>
        /// Builds the SELECT for the current column choice with no filter, using the same
        /// per-report session rule as btnApply_Click. It returns an empty string if building fails.
        /// </summary>
        private string QueryWithoutFilter()
        {
            string selectColumnList = "";
            try
            {
                if (strColumnList == "")
                {
                    strColumnList = Fields;
                }
                if (ReportName == "User Log on/off History" || ReportName == "Usage Timeline History" || ReportName == "Password Change Report")
                {
                    selectColumnList = "SELECT " + strColumnList + " From " + TableName;
                }
                else
                {
                    selectColumnList = "SELECT " + strColumnList + " From " + TableName + " Where [Session Index] =" + sessionIndex;
                }
            }
            catch (Exception Ex)
            {
                LogService.WriteToLog("ReportWindow", "QueryWithoutFilter", Ex.Message);
            }
            return selectColumnList;
        }

        /// <summary>
        /// Maps a report name and view to a fixed bracketed column list. Any pair not listed
        /// returns an empty string. Spaces around commas in some lists are removed later by the
        /// Trim calls in Customize.
        /// </summary>
        private string GetFieldsForTabReports()
        {
            string fields = "";
            try
            {
                if (ReportName == "Resource Groups Network Details")
                {
                    if (ViewForlist == "Virtual Networks")
                    {
                        fields = "[Virtual Network Name],[Virtual Network Location],[Address Space],[DNS Server],[Peer Name],[Peer status],[Gateway transit],[Subnet Name],[Address range],[Network Group],[Resource Group Name],[Subscription Name],[Subscription Id]";
                    }
                    else if (ViewForlist == "Network Interfaces")
                    {
                        fields = "[Network Interface Name],[Network Interface Location],[IP Configuration name],[Public IP Address],[Private IP Address],[Assignment],[Subnet Name],[DNS Server],[Network Security Group Name],[Resource Group Name],[Subscription Name],[Subscription Id]";
                    }
                    else if (ViewForlist == "Network Security Groups")
                    {
                        fields = "[Network Security Group Name],[Network Security Group Location],[Inbound security rule],[Inbound security rule priority],[Inbound security rule Source],[Inbound security rule Source port range],[Inbound security rule Destination],[Inbound security rule Destination port range],[Inbound security rule Protocol],[Inbound security rule action],[Outbound security rule],[Outbound security rule priority],[Outbound security rule Source],[Outbound security rule Source port range],[Outbound security rule Destination],[Outbound security rule Destination port range],[Outbound security rule Protocol],[Outbound security rule action],[Network Interface Name],[Resource Group Name],[Subscription Name],[Subscription Id]";
                    }
                }
                else if (ReportName == "Classic Network Details")
                {
                    if (ViewForlist == "Virtual Networks")
                    {
                        fields = "[Virtual Network Name],[Virtual Network Location],[Address Space],[DNS Server Name],[DNS Server Address],[Subnet Name],[Address range],[Network Group],[Subscription Name],[Subscription Id]";
                    }
                    else if (ViewForlist == "Network Security Groups")
                    {
                        fields = "[Network Security Group Name],[Network Security Group Location],[Inbound security rule],[Inbound security rule priority],[Inbound security rule Source],[Inbound security rule Source port range],[Inbound security rule Destination],[Inbound security rule Destination port range],[Inbound security rule Protocol],[Inbound security rule action],[Outbound security rule],[Outbound security rule priority],[Outbound security rule Source],[Outbound security rule Source port range],[Outbound security rule Destination],[Outbound security rule Destination port range],[Outbound security rule Protocol],[Outbound security rule action],[Subscription Name],[Subscription Id]";
                    }
                }

                if (ReportName == "Cloud Services")
                {
                    if (ViewForlist == "Summary")
                    {
                        fields = "[Subscription Name], [Subscription Id], [Resource Group Name] , [Deployment Name(Slot)] , [Cloud Service Name]  , [Location] , [Status] , [Public IP Address] ,[Site URL] ,[Resverse DNS FQDN] , [Date Created]";
                    }
                    else if (ViewForlist == "Role Instances")
                    {
                        fields = "[Subscription Name],[Cloud Service Name],[Deployment Name],[Role Name], [Role Instance Name],[Role Size], [Status],[Private IP Address], [Update Domain] , [Fault Domain]";
                    }
                    else if (ViewForlist == "Certificates")
                    {
                        fields = "[Subscription Name],[Cloud Service Name],[Certificate Name],[Status],[ThumbPrint],[Expires On]";
                    }
                }

                if (ReportName == "Classic VMs Configuration Report")
                {
                    if (ViewForlist == "Summary")
                    {
                        fields = "[Subscription Name],[Subscription Id],[Resource Group Name],[VM Name],[VM Type],[Status],[DNS Name],[Location]";
                    }
                    else if (ViewForlist == "Hardware")
                    {
                        fields = "[Subscription Name],[Subscription Id],[Resource Group Name],[VM Name],[Status],[Size Name],[Memory (MB)],[CPU Cores],[OS Size (MB)],[Resources Size (MB)],[Data Disk Count]";
                    }
                    else if (ViewForlist == "Network")
                    {
                        fields = "[Subscription Name] , [Subscription Id] , [Resource Group Name] ,[VM Name] ,[Status] , [Virtual Network Name] , [Virtual IP Address] , [Virtual IP Name] , [IP Address] , [Subnet Name] , [Network Security Group]  , [EndPoint Name] , [Port] , [Protocol]";
                    }
                    else if (ViewForlist == "Storage")
                    {
                        fields = "[Subscription Name],[Subscription Id],[Resource Group Name] ,[VM Name] , [Status] ,[OS Name] ,[OS Host Caching],[OS IO Type],[Operating System],[Source Image Name] ,[Resized Size GB] , [OS Storage Name],[Data Disk Name] ,[Data Host Caching] ,[Data IO Type] ,[LogicalDiskSizeInGB] ,[LogicalUnitNumber] ,[Data Disk Storage]";
                    }

                }
                else if (ReportName == "VMs Configuration Report")
                {
                    if (ViewForlist == "Summary")
                    {
                        fields = "[Subscription Name],[Subscription Id],[Resource Group Name],[VM Name], [Status], [Location], [VM Type]";
                    }
                    else if (ViewForlist == "Hardware")
                    {
                        fields = "[Subscription Name],[Subscription Id],[Resource Group Name],[VM Name],[Status],[Size Name],[Memory (MB)],[CPU Cores],[OS Size (MB)],[Resources Size (MB)],[Data Disk Count]";
                    }
                    else if (ViewForlist == "Network")
                    {
                        fields = "[Subscription Name] ,[Subscription Id] ,[Resource Group Name] ,[VM Name] , [Status],[Network Interface Name] ,[Private IP Address], [Public IP Address],[Network Security Group],[Subnet Name],[IP Forwarding],[Mac Address]";
                    }
                    else if (ViewForlist == "Storage")
                    {
                        fields = "[Subscription Name],[Subscription Id],[Resource Group Name],[VM Name] ,[Status],[Publisher] ,[Offer] , [sku] ,[Version] ,[OS Disk Name] ,[OS Creation Option] ,[Os Type] , [OS Disk Size (GB)] ,[OS Caching], [OS Vhd URI] ,[Encryption Settings] , [Disk Name],[Creation Option] ,[VHD Uri],[Caching],[Disk Size (GB)]";
                    }

                }
            }
            catch (Exception Ex)
            {
                LogService.WriteToLog("ReportWindow", "GetFieldsForTabReports", Ex.Message);
            }
            return fields;
        }

        /// <summary>
        /// Replaces the saved conditions for this report in tblFilter with the current list.
        /// Existing rows are deleted, then each condition is inserted with SNo numbered from 1:
        /// three conditions get 1, 2 and 3. An empty list leaves no rows.
        /// </summary>
        private void PProc_UpdateRecords()
        {
            SQLiteConnection cn = new SQLiteConnection();
            bool blnResult;
            int i = 1;
            string strQuery = "";
            DataTable dataTable = new DataTable();
            string FilterDeleteQuery = "";
            try
            {
                blnResult = Azure_Management_Suite_Common.Common.OpenSQLiteConnection(strDatabasePath, "UpdateRecords", out cn);
                if (blnResult == true)
                {
                    strQuery = "Select * from tblFilter Where RName=" + strQuote(ReportName);
                    strQuery += " Order by Sno";
                    SQLiteDataAdapter DA = new SQLiteDataAdapter(strQuery, cn);
                    DA.Fill(dataTable);
                    foreach (DataRow dr in dataTable.Rows)
                    {
                        // The first column of each row is compared with the report name. The
                        // delete runs for each matching row, and the repeats after the first find
                        // nothing left to remove.
                        if (ReportName == dr.ItemArray[0].ToString())
                        {
                            FilterDeleteQuery = "DELETE FROM tblFilter WHERE RName=" + strQuote(ReportName);
                            Azure_Management_Suite_Common.Common.ExecuteSQLiteQuery(FilterDeleteQuery, cn, "UpdateRecords");
                        }
                    }
                    foreach (string lstBoxData in lstbxFilter.Items)
                    {
                        // Inserts use parameters, so condition text containing quotes is stored as
                        // typed. The tab column is always stored empty.
                        string createCommand = "Insert into tblFilter (RName, STab, SNo, Conditions) values ($ReportName, $strTabName, $i, $Condition)";
                        SQLiteCommand comd = new SQLiteCommand(createCommand, cn);
                        comd.Parameters.Add("$ReportName", DbType.String).Value = ReportName;
                        comd.Parameters.Add("$strTabName", DbType.String).Value ="";
                        comd.Parameters.Add("$i", DbType.Int32).Value = i;
                        comd.Parameters.Add("$Condition", DbType.String).Value = lstBoxData;
                        i = i + 1;
                        comd.ExecuteNonQuery();
                    }
                    Azure_Management_Suite_Common.Common.CloseSQLiteConnection(cn);
                }
            }
            catch (Exception Ex)
            {
                LogService.WriteToLog("ReportWindow", "UpdateRecords", Ex.Message);
            }

        }

        /// <summary>
        /// Reads this report's saved conditions in SNo order. With the filter panel visible it
        /// refills the list from the fourth column; otherwise it joins those conditions into the
        /// returned string with leading spaces.
        /// </summary>
        private string LoadConditions()
        {

            SQLiteConnection cn = new SQLiteConnection();
            DataTable dataTable = new DataTable();
            SqlConnection cnSQL = new SqlConnection();
            string strQuery = "";
            string FilterSeleceQuery = "";

            try
            {

                if (Azure_Management_Suite_Common.Common.BackEndDatabase == Azure_Management_Suite_Common.Common.DatabaseOption.SQLite)
                {
                    Azure_Management_Suite_Common.Common.OpenSQLiteConnection(strDatabasePath, "GetFilterConditions", out cn);
                    strQuery = "Select * from tblFilter Where RName=" + strQuote(ReportName);
                    strQuery += " Order by Sno";
                    SQLiteDataAdapter DA = new SQLiteDataAdapter(strQuery, cn);
                    DA.Fill(dataTable);
                    if (grdFilter.Visibility == Visibility.Visible)
                    {
                        lstbxFilter.Items.Clear();
                        foreach (DataRow dr in dataTable.Rows)
                        {
                            // Index 3 follows the column order RName, STab, SNo, Conditions that
                            // PProc_UpdateRecords inserts.
                            lstbxFilter.Items.Add(dr.ItemArray[3].ToString());
                        }
                    }
                    else
                    {
                        foreach (DataRow dr in dataTable.Rows)
                        {
                            if (ReportName == dr.ItemArray[0].ToString())
                            {
                                FilterSeleceQuery = FilterSeleceQuery + " " + dr.ItemArray[3];
                            }
                        }
                    }
                }
            }
            catch (Exception Ex)
            {
                LogService.WriteToLog("ReportWindow", "GetFilterConditions", Ex.Message);
            }
            return FilterSeleceQuery;
        }

        /// <summary>
        /// Wraps a value as an SQL string literal after doubling any single quote: O'Neil becomes
        /// 'O''Neil'. A null value gives two quotes with nothing between them, because
        /// concatenating null adds nothing.
        /// </summary>
        internal string strQuote(string FieldName)
        {
            if (FieldName != null && FieldName.Contains("'"))
            {
                FieldName = FieldName.Replace("'", "''");
            }
            return "'" + FieldName + "'";
        }

        /// <summary>
        /// Uses the list's item count to choose between the grid and the no-results canvas. The
        /// email, customize, filter and export buttons are disabled together whenever no rows are
        /// shown.
        /// </summary>
        private void NoResultsFound(ListView lstviewLoad)
        {
            if (lstviewLoad.Items.Count == 0)
            {
                lstviewLoad.Visibility = Visibility.Collapsed;
                cnvsNoResults.Visibility = Visibility.Visible;

                btnEmail.IsEnabled = false;
                ListCustomize.IsEnabled = false;
                btnFilter.IsEnabled = false;
                btnExport.IsEnabled = false;
            }
            else
            {
                lstviewLoad.Visibility = Visibility.Visible;
                cnvsNoResults.Visibility = Visibility.Collapsed;
                btnEmail.IsEnabled = true;
                ListCustomize.IsEnabled = true;
                btnFilter.IsEnabled = true;
                btnExport.IsEnabled = true;
            }
        }


        #endregion // Events_Methods

        #region Async agent
        /// <summary>
        /// Writes into whichever text block the field holds, which is the dialog's block once
        /// ReportWindowUIProgress has run.
        /// </summary>
        private void ShowCollectingStatus()
        {
            txtCollectingReport.Text = "Collecting Report " + ReportName + " of " + ReportCategory + " resources";
        }

        /// <summary>
        /// Depends on ReportWindowUIProgress having created progressBar first.
        /// </summary>
        private void CloseWindow()
        {
            progressBar.Close();
        }

        #endregion Async agent
    }
}
