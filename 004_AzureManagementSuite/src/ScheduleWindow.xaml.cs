/*
 * Runs a tabbed wizard dialog that builds a scheduled Azure report task, or reopens an existing
 * task by name so it can be edited. OnLoad fills the report tree, the numeric combo boxes and the
 * tenant list from TenantDetails.xml. In edit mode it then reads the task's TaskSettings.xml and
 * its stored scheduler trigger back into the controls. NextButton_Click calls MoveNextTo, which
 * checks the visible tab, works out stepCount from the chosen report and moves currentStep and
 * tabControl.SelectedIndex forward together; MoveEditBack moves them back. On the last step
 * CreateSchedule asks for run-as credentials and registers a task built from CreateTrigger and
 * CreateAction, then writes TaskSettings.xml and ScheduleDetails.xml into a folder named after the
 * task. Shared string fields (strValues, strdateVlaues, strMonthsValue) carry the weekday and
 * month choices between the check-box handlers, the months dialog, the summary text and the
 * trigger.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Data;
using System.IO;
using Pelvera.Enterprise.Services.Logging;
using System.Xml.Serialization;
using System.Xml;
using System.Threading.Tasks;
using Azure_Management_Suite_Analyzer;
using Azure_Management_Suite_Common;
namespace Azure_Management_Suite
{
    /// <summary>
    /// Interaction logic for ScheduleWindow.xaml
    /// </summary>
    public partial class ScheduleWindow
    {
        /// <summary>
        /// Used as the source name in many of the log calls below; some calls pass their own
        /// literal instead.
        /// </summary>
        private const string className = "ScheduleWindow - Azure Reports";
        /// <summary>
        /// stepCount is the total number of wizard steps and currentStep is the current 1-based
        /// step. The Next button turns into Finish when the two are equal. The Access Control List
        /// report has six steps because of its extra resource page; every other report has five.
        /// </summary>
        int stepCount = 5, currentStep = 3;
        /// <summary>
        /// Pipe-separated month names for a monthly schedule. It is null until the months dialog
        /// returns OK or edit mode loads a stored trigger, and GetScheduleDescription and
        /// CreateTrigger both treat null as all twelve months.
        /// </summary>
        string strMonthsValue;
        /// <summary>
        /// Source for the report tree: each ReportCategoryList is a non-focusable group row, and
        /// its lstReports entries are the leaves the user can pick.
        /// </summary>
        ObservableCollection<ReportCategoryList> ObservlstReport = new ObservableCollection<ReportCategoryList>();
        /// <summary>
        /// Filled once by ReadTenantSettings and bound to cbTenantName; edit mode picks the stored
        /// tenant out of this list by name.
        /// </summary>
        ObservableCollection<ListSettingsItem> ListTenants = new ObservableCollection<ListSettingsItem>();
        /// <summary>
        /// Replaced by the analyzer's subscription collection in CollectResources, then copied item
        /// by item into tvwSubsriptiondetails.
        /// </summary>
        ObservableCollection<SubscriptionsCollection> Observablesubscription = new ObservableCollection<SubscriptionsCollection>();
        /// <summary>
        /// Resources ticked on the resource page, kept in step with the tree check boxes by
        /// TreeView_Checked and TreeView_UnChecked. In edit mode the analyzer's preselected list
        /// replaces this collection. Tab 2 validation needs at least one entry, and
        /// CreateScheduleTaskSettingDBFile saves them as ACLDetails.
        /// </summary>
        public ObservableCollection<AccessControlListProperties> objAccessControlListProperties = new ObservableCollection<AccessControlListProperties>();
        /// <summary>
        /// Start and end of a preset cost-analysis range as set by GetRequiredDate; the end is
        /// pushed to 23:59:59 of its day.
        /// </summary>
        DateTime fromdate = DateTime.MinValue;
        DateTime todate = DateTime.MinValue;
        /// <summary>
        /// The report leaf currently selected in the tree. MoveNextTo reads it again on every
        /// click, and its ReportCategory and ReportName decide which pages are shown and what gets
        /// saved.
        /// </summary>
        ReportLists objReportLists;
        /// <summary>
        /// True only when the window is built with a task name; it switches OnLoad into loading
        /// mode and skips the duplicate-name check.
        /// </summary>
        readonly bool isEditMode;
        readonly string editableScheduleTaskName;

        /// <summary>
        /// Comma list of the checked weekday names, rebuilt from all seven boxes on every change.
        /// For example, Monday and Friday checked gives "Monday, Friday, ", and
        /// GetScheduleDescription removes the trailing ", ".
        /// </summary>
        string strdateVlaues = "";
        /// <summary>
        /// Collects From address, SMTP server, subject and body from the additional e-mail dialog;
        /// CreateScheduleTaskSettingDBFile adds the delivery-page values and stores the whole
        /// object as EmailDetails.
        /// </summary>
        EmailSettings objEmailSettings = new EmailSettings();
       
        /// <summary>
        /// Set once the resource tree has been loaded, so moving from step 2 to step 3 a second
        /// time does not query the tenant again or add the subscriptions twice.
        /// </summary>
        bool isInitalized;
        /// <summary>
        /// The deserialized TaskSettings.xml of the task being edited; CollectResources passes it
        /// to the analyzer so the stored resources can be preselected.
        /// </summary>
        AzureTaskSettings editModeTaskSettings;

        public ScheduleWindow()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Edit-mode constructor: the task name is both the scheduler task's name and the name of
        /// its folder under the Task Settings path.
        /// </summary>
        public ScheduleWindow(string strTaskName)
        {
            InitializeComponent();

            isEditMode = true;
            editableScheduleTaskName = strTaskName;
        }

       /// <summary>
       /// The order of calls matters: the report tree must exist before FillEditModeDatas searches
       /// it, the combo boxes must hold their items before FillEditModeScheduleSettings sets their
       /// text, and the tenants must be loaded before the stored tenant can be matched. Any
       /// exception is logged and the window stays open with whatever had been filled.
       /// </summary>
       private void OnLoad( object sender, RoutedEventArgs e )
        {
            try
            {
                BindDataWithUI( );

                currentStep = 1;
                SetlabelNumber( );
                SetHeaderToCurrentPage( );

                tabControl.SelectedIndex = 0;
                ReadTenantSettings( );
                cbTenantName.ItemsSource = ListTenants;

                // In new mode, selecting the first action shows the daily schedule group through
                // cbActions_SelectionChanged; in edit mode the stored trigger sets cbActions.Text
                // instead.
                if( !isEditMode )
                    cbActions.SelectedIndex = 0;
                else
                {
                    LoadEditMode( editableScheduleTaskName );
                }
            }
            catch( Exception ex )
            {
                LogService.WriteToLog( "ScheduleWindow", "Window_Loaded", ex.Message );
            }
        }

        /// <summary>
        /// Loads the task's saved settings and pushes each part into its tab, then reads the
        /// trigger from the scheduler. If the XML cannot be read, ReadXMLSettings returns null, the
        /// ReportDetails access throws, and the catch below logs it; the remaining tabs, including
        /// the schedule, then keep their defaults.
        /// </summary>
        private void LoadEditMode( string editScheduleTaskName )
        {
            string strFolderPath = string.Empty;

            try
            {
                // The same Task Settings subfolder, named after the task, that
                // CreateScheduleTaskSettingDBFile and CheckAndCreateScheduleTaskSettings write
                // into.
                strFolderPath = Path.Combine( Product.CurrentPath( "Task Settings", true ), editScheduleTaskName );

                editModeTaskSettings = ReadXMLSettings( strFolderPath + "\\TaskSettings.xml" );

                FillEditModeDatas( editModeTaskSettings.ReportDetails );

                FillEdittabTenantSettings( this.editModeTaskSettings.TenantDetails );

                FillEdittabExportSettings( editModeTaskSettings.ExportDetails );

                FillEditModeTabEmail( editModeTaskSettings.EmailDetails );

                FillEditModeScheduleSettings( editScheduleTaskName );
            }
            catch( Exception ex )
            {
                LogService.WriteToLog( className, "FillDetailsofEditMode", ex.Message );
            }
        }

        /// <summary>
        /// Restores the delivery page's export controls; a null section leaves them at their
        /// defaults.
        /// </summary>
        private void FillEdittabExportSettings( ExportSettings objExportSettings )
        {
            if( null != objExportSettings )
            {
                chkExport.IsChecked = objExportSettings.IsExport;
                cbExportFormat.Text = objExportSettings.ExportFormat;
                txtExportpath.Text = objExportSettings.ExportPath;
            }
        }

        /// <summary>
        /// Restores the e-mail option, compression flag and To box on the delivery page; a null
        /// section leaves them unchanged.
        /// </summary>
        private void FillEditModeTabEmail( EmailSettings objEmailSetting )
        {
            if( null != objEmailSetting )
            {
                rdoEmail.IsChecked = objEmailSetting.IsEmail;
                chkCompressTheReport.IsChecked = objEmailSetting.IsCompressed;
                toTxt.Text = objEmailSetting.ToAddress;
            }
        }

        /// <summary>
        /// Asks the scheduler wrapper for the stored task by name, locks the name box, and then
        /// sets cbActions and the matching schedule controls for each trigger. With several
        /// triggers, each one overwrites the same controls, so the last trigger decides what is
        /// shown.
        /// </summary>
        private void FillEditModeScheduleSettings( string editTaskName )
        {
            PelveraTaskScheduler.ScheduleTaskSettings objScheduleTaskSettings = new PelveraTaskScheduler.ScheduleTaskSettings( );
            // This initial instance is replaced by the object LoadScheduleSettings returns.
            PelveraTaskScheduler.ScheduleTaskSettings objScheduleTaskDetails = new PelveraTaskScheduler.ScheduleTaskSettings( );
            objScheduleTaskDetails = objScheduleTaskSettings.LoadScheduleSettings( editTaskName );
            txtTaskName.Text = editTaskName;
            // The name stays fixed because CreateSchedule deletes and recreates the task under
            // this same name, and the settings folder is keyed by it.
            txtTaskName.IsEnabled = false;
            string strSelectedWeekParts = "";
            string strSelectedWeekDays = "";
            string strIdleMinutes = "";
            foreach( PelveraTaskScheduler.ScheduleTrigger dbLoadTrigger in objScheduleTaskDetails.Triggers )
            {
                dpsStartdate.Value = dbLoadTrigger.StartDateTime;

                switch( dbLoadTrigger.ScheduleRunType )
                {
                    case PelveraTaskScheduler.ScheduleTaskRunType.Daily:
                        cbActions.Text = "Daily";

                        // The interval text has to match one of the items "1".."999" that
                        // SetlabelNumber added.
                        cbDaysInterval.Text = dbLoadTrigger.DaysInterval.ToString( );
                        break;

                    case PelveraTaskScheduler.ScheduleTaskRunType.Monthly:
                        cbActions.Text = "Monthly";
                        rdbOn.IsChecked = true;

                        // DaysOfMonth is stored as text and is trimmed on both ends so it matches
                        // one of cbOn's items "1".."31".
                        strSelectedWeekParts = dbLoadTrigger.DaysOfMonth.ToString( ).TrimStart( );
                        strSelectedWeekParts = strSelectedWeekParts.TrimEnd( );
                        cbOn.Text = strSelectedWeekParts;
                        strMonthsValue = dbLoadTrigger.SelectedMonths;
                        // The last three characters of the stored month list are cut before it
                        // becomes the current selection used by the description and the months
                        // dialog.
                        strMonthsValue = strMonthsValue.Substring( 0, strMonthsValue.Length - 3 );
                        break;

                    case PelveraTaskScheduler.ScheduleTaskRunType.Weekly:
                        cbActions.Text = "Weekly";
                        cbWeek.Text = dbLoadTrigger.WeeksInterval.ToString( );

                        // The stored weekday list loses its last three characters and gets a " | "
                        // prefix. This gives strValues the same " | Name" shape that the check-box
                        // handlers keep, so their Contains and Replace calls line up with it, and
                        // CheckWeekDays then ticks the boxes.
                        strValues = dbLoadTrigger.SelectedWeekDays;
                        strValues = strValues.Substring( 0, strValues.Length - 3 );
                        strValues = " | " + strValues;
                        CheckWeekDays( strValues );
                        break;

                    // The "On" run type is the Monthly page with the "The" option, which stores a
                    // week part and a weekday instead of a day number; both values have their last
                    // three characters cut before being selected.
                    case PelveraTaskScheduler.ScheduleTaskRunType.On:
                        cbActions.Text = "Monthly";
                        rdbThe.IsChecked = true;
                        strSelectedWeekParts = dbLoadTrigger.SelectedWeekParts.Substring( 0, dbLoadTrigger.SelectedWeekParts.Length - 3);
                        strSelectedWeekDays = dbLoadTrigger.SelectedWeekDays.Substring( 0, dbLoadTrigger.SelectedWeekDays.Length - 3 );
                        cbWeekPart.Text = strSelectedWeekParts;
                        cbWeekDay.Text = strSelectedWeekDays;

                        strMonthsValue = dbLoadTrigger.SelectedMonths;
                        strMonthsValue = strMonthsValue.Substring( 0, strMonthsValue.Length - 3 );
                        break;

                    case PelveraTaskScheduler.ScheduleTaskRunType.Once:
                        cbActions.Text = "Once";
                        // Set after cbActions.Text so the stored date is not replaced by
                        // cbActions_SelectionChanged, which resets dpkOnce to today whenever Once
                        // becomes the selection.
                        dpkOnce.SelectedDate = dbLoadTrigger.StartDateTime;
                        break;

                    // The idle value is read from the task settings, not from the trigger, and is
                    // cut at the last " Minutes". For example, "15 Minutes" gives "15", which is
                    // parsed to 15 and shown as "15". This matches the "N Minutes" text
                    // CreateSchedule writes; without that suffix, LastIndexOf returns -1,
                    // Substring throws, and LoadEditMode logs the exception.
                    case PelveraTaskScheduler.ScheduleTaskRunType.IdleInterval:
                        strIdleMinutes = objScheduleTaskDetails.IdleInterval;
                        var slicedString = strIdleMinutes.Substring( 0, strIdleMinutes.LastIndexOf( " Minutes" ) );
                        int idleTime = Convert.ToInt32( slicedString );
                        cbIdleTime.Text = idleTime.ToString( );
                        cbActions.Text = "When idle";
                        break;

                    case PelveraTaskScheduler.ScheduleTaskRunType.AtLogon:
                        cbActions.Text = "At Logon";
                        break;

                    default:
                        break;
                }
            }
            
        }

        /// <summary>
        /// Marks the stored report as selected in the tree and disables the tree, so an edited task
        /// keeps its report. A null section leaves the tree enabled and nothing selected.
        /// </summary>
        private void FillEditModeDatas( ReportInfo objReportInfo)
        {
       
            if( null != objReportInfo )
            {
                trvReportCategory.IsEnabled = false;
                // Each category is searched, so the stored report is found whichever group holds
                // it.
                foreach( ReportCategoryList reportCatgList in ObservlstReport )
                {
                    List<ReportLists> lstReports = reportCatgList.lstReports;
                    // Matches on display name and category. "Access Control Lists" exists under
                    // both Virtual Machines and SQL Reports, so the category picks the stored one.
                    ReportLists selectedReport = lstReports.FirstOrDefault( objR => objR.ReportName == objReportInfo.ReportName && objR.ReportCategory == objReportInfo.ReportCategory );

                    if( selectedReport != null )
                    {
                        selectedReport.IsSelected = true;
                    }
                }

            }
        }

        /// <summary>
        /// The stored tenant name is trimmed and compared exactly with the loaded tenants. If
        /// several match, the last one ends up selected; if none match, the box stays empty and
        /// step 2 validation stops the wizard.
        /// </summary>
        private void FillEdittabTenantSettings( TenantInfo objTenantSettings )
        {
            string strEditTenantName = "";
            if( null != objTenantSettings )
            {
                strEditTenantName = objTenantSettings.TenantName.Trim( );
                var selectedItemValue = ListTenants.Where( x => x.TenantName == strEditTenantName );
                foreach( ListSettingsItem objSelected in selectedItemValue )
                {
                    cbTenantName.SelectedItem = objSelected;
                }
            }
        }

        /// <summary>
        /// Deserializes an AzureTaskSettings object from the given file. A missing file or bad XML
        /// is logged and null is returned, and the finally block disposes the reader and the stream
        /// on both paths.
        /// </summary>
        private AzureTaskSettings ReadXMLSettings(string strFilePath)
        {
            AzureTaskSettings settings = null;
            XmlSerializer serializer = null;
            FileStream fileStream = null;
            XmlReader xmlReader = null;
            try
            {

                // FileMode.Open throws when the file does not exist; the catch below turns that
                // into a logged null result.
                fileStream = new FileStream( strFilePath, FileMode.Open );
                xmlReader = XmlReader.Create( fileStream );
                serializer = new XmlSerializer( typeof( AzureTaskSettings ) );
                // ...and use it to deserialize the XML back into an object
                settings = serializer.Deserialize( xmlReader ) as AzureTaskSettings;
                fileStream.Close( );

            }
            catch( Exception ex )
            {
                LogService.WriteToLog( "ScheduleWIndow", "ReadXMLSettings", ex.Message );
            }
            finally
            {
                if( xmlReader != null )
                {
                    xmlReader.Dispose( );
                }
                if( fileStream != null )
                {
                    fileStream.Dispose( );
                }
            }
            return settings;
        }

        /// <summary>
        /// Loads the saved tenants from the "Tenant Details" table of TenantDetails.xml into
        /// ListTenants. A missing file returns early and leaves the list empty. Every row is listed
        /// with the status "Connected", whatever its real state. If the table is missing, the
        /// indexer returns null, the loop throws, and the exception is logged.
        /// </summary>
        private void ReadTenantSettings( )
        {
            string strFilePath = "";
            DataSet dataSet = new DataSet( "TENANTPROFILE" );
            try
            {
                strFilePath = Path.Combine( Product.CurrentPath( "Settings", true ), "TenantDetails.xml" );
                if( !File.Exists( strFilePath ) )
                    return;

                dataSet.ReadXml( strFilePath );
                if( dataSet.Tables.Count > 0 )
                {
                    foreach( DataRow tenantRow in dataSet.Tables["Tenant Details"].Rows )
                    {
                        ListTenants.Add( new ListSettingsItem( )
                        {
                            TenantName = tenantRow["TenantName"].ToString( ),
                            ClientID = tenantRow["ClientID"].ToString( ),
                            redirectURI = tenantRow["ReDirectURL"].ToString( ),
                            UserName = tenantRow["UserName"].ToString( ),
                            Status = "Connected"
                        } );
                    }
                }
            }
            catch( Exception ex )
            {
                LogService.WriteToLog( "ScheduleWindow", "ReadTenantSettings", ex.Message );
            }
            finally
            {
                dataSet.Dispose( );
            }
        }

        /// <summary>
        /// Builds the fixed report tree. The leaf ReportCategory strings are the keys that
        /// navigation, validation and saving compare against (for example "CostAnalysisReport" and
        /// "AccessControlList"). Together with ReportName, the category also identifies the stored
        /// report in edit mode. IsTabNeeded is copied into the saved ReportDetails.
        /// </summary>
        private void BindDataWithUI( )
        {
            ObservlstReport.Add( new ReportCategoryList( )
            {
                ReportName = "Subscriptions",
                lstReports = new List<ReportLists>
                {
                
                    new ReportLists{ReportCategory="Subscriptions", ReportName="Subscriptions", IsFocusable=true}
                },
                ReportCategory = "AzureReports",
                IsFocusable = false
            } );

            ObservlstReport.Add( new ReportCategoryList( )
            {
                ReportName = "Resource Groups",
                lstReports = new List<ReportLists>
                {
                
                    new ReportLists{ReportCategory="ResourceGroups", ReportName="Resources List", IsFocusable=true},
                    new ReportLists{ReportCategory="ResourceGroups", ReportName="Deployments List", IsFocusable=true},
                    new ReportLists{ReportCategory="ResourceGroups", ReportName="Administrative Account Privileges", IsFocusable=true},
                },
                ReportCategory = "AzureReports",
                IsFocusable = false
            } );

            // The two configuration reports in this group carry IsTabNeeded, which is saved with
            // the task.
            ObservlstReport.Add( new ReportCategoryList( )
            {
                ReportName = "Virtual Machines",
                lstReports = new List<ReportLists>
                {
                      new ReportLists{ReportCategory="GroupVM", ReportName="List of VMs", IsFocusable=true},
                    new ReportLists{ReportCategory="GroupVM", ReportName="User Log on/off History", IsFocusable=true},
                    new ReportLists{ReportCategory="GroupVM", ReportName="Usage Timeline History", IsFocusable=true},
                    new ReportLists{ReportCategory="GroupVM", ReportName="List Categories of VM", IsFocusable=true},
                    new ReportLists{ReportCategory="GroupVM", ReportName="Password Change Report", IsFocusable=true},
                    new ReportLists{ReportCategory="GroupVM", ReportName="Access Control Lists", IsFocusable=true},
                    new ReportLists{ReportCategory="GroupVM", ReportName="Removed VMs", IsFocusable=true},
                    new ReportLists{ReportCategory="GroupVM", ReportName="VMs Configuration Report", IsFocusable=true,IsTabNeeded=true},
                    new ReportLists{ReportCategory="GroupVM", ReportName="Classic VMs Configuration Report", IsFocusable=true,IsTabNeeded=true}
                },
                ReportCategory = "AzureReports",
                IsFocusable = false
            } );
            ObservlstReport.Add( new ReportCategoryList( )
            {
                ReportName = "Storage Accounts",
                lstReports = new List<ReportLists>
                {
                
                    new ReportLists{ReportCategory="StorageAccounts", ReportName="Account and Blobs", IsFocusable=true},
                    new ReportLists{ReportCategory="StorageAccounts", ReportName="Blobs SAS", IsFocusable=true},
                    new ReportLists{ReportCategory="StorageAccounts", ReportName="Queues", IsFocusable=true},
                    new ReportLists{ReportCategory="StorageAccounts", ReportName="Queues Storage Summary", IsFocusable=true},
                    new ReportLists{ReportCategory="StorageAccounts", ReportName="File Shares Summary", IsFocusable=true},
                    new ReportLists{ReportCategory="StorageAccounts", ReportName="File Shares and Directories", IsFocusable=true},
                    new ReportLists{ReportCategory="StorageAccounts", ReportName="File Shares and Files", IsFocusable=true},
                },
                ReportCategory = "AzureReports",
                IsFocusable = false
            } );

            // Choosing this leaf shows the date panel on step 2 and turns on the date and
            // summarize checks in ValidatePages.
            ObservlstReport.Add( new ReportCategoryList( )
            {
                ReportName = "Cost Analysis",
                lstReports = new List<ReportLists>
                {

                    new ReportLists{ReportCategory="CostAnalysisReport", ReportName="Cost Analysis Report", IsFocusable=true}
                },
                ReportCategory = "AzureReports",
                IsFocusable = false
            } );
            ObservlstReport.Add( new ReportCategoryList( )
            {
                ReportName = "Activity Logs",
                lstReports = new List<ReportLists>
                {

                    new ReportLists{ReportCategory="ActivityLogs", ReportName="Activity Logs", IsFocusable=true}
                },
                ReportCategory = "AzureReports",
                IsFocusable = false
            } );
            ObservlstReport.Add( new ReportCategoryList( )
            {
                ReportName = "Cloud Services",
                lstReports = new List<ReportLists> {
                    new ReportLists{ReportCategory="CloudServices", ReportName="Cloud Services", IsFocusable=true,IsTabNeeded=true}
                },
                ReportCategory = "AzureReports",
                IsFocusable = false
            } );

            ObservlstReport.Add( new ReportCategoryList( )
            {
                ReportName = "Networking",
                lstReports = new List<ReportLists>
                {
                    new ReportLists{ReportCategory="Networking", ReportName="Resource Groups Network Details", IsFocusable=true, IsTabNeeded=true},
                    new ReportLists{ReportCategory="Networking", ReportName="Classic Network Details", IsFocusable=true, IsTabNeeded=true}
                },
                ReportCategory = "AzureReports",
                IsFocusable = false
            } );

            // This group's "Access Control Lists" leaf has category SQLReports, so it follows the
            // five-step path without the resource page.
            ObservlstReport.Add( new ReportCategoryList( )
            {
                ReportName = "SQL Reports",
                ReportCategory = "AzureReports",
                lstReports = new List<ReportLists>{
                    new ReportLists{ReportCategory="SQLReports", ReportName="SQL Servers", IsFocusable=true},
                    new ReportLists{ReportCategory="SQLReports", ReportName="SQL Databases", IsFocusable=true},
                    new ReportLists{ReportCategory="SQLReports", ReportName="Deleted Databases", IsFocusable=true},
                    new ReportLists{ReportCategory="SQLReports", ReportName="Access Control Lists", IsFocusable=true},
                    new ReportLists{ReportCategory="SQLReports", ReportName="List of Firewall rules", IsFocusable=true}
                },
                IsFocusable = false
            } );
            // The only leaf with category AccessControlList and name "Access Control List"; it is
            // the one report that adds the resource-selection step and the six-step count.
            ObservlstReport.Add( new ReportCategoryList( )
            {
                ReportName = "Access Control List",
                lstReports = new List<ReportLists>
                {
                
                    new ReportLists{ReportCategory="AccessControlList", ReportName="Access Control List", IsFocusable=true}
                },
                ReportCategory = "AzureReports",
                IsFocusable = false
            } );

            trvReportCategory.ItemsSource = ObservlstReport;
        }

        /// <summary>
        /// Fills the schedule combo boxes and picks their first items as defaults: cbOn gets
        /// "1".."31", the day and week intervals "1".."999", and the idle time "10".."999".
        /// cbWeekDay and cbWeekPart already hold their items, and Items[0] throws if either is
        /// empty. Monday is ticked only for a new task; in edit mode CheckWeekDays sets the boxes
        /// instead.
        /// </summary>
        private void SetlabelNumber( )
        {
            for( int i = 1; i <= 31; i++ )
            {
                cbOn.Items.Add( i.ToString( ) );
            }
            cbOn.SelectedItem = cbOn.Items[0];

           
            // The j >= 10 test makes the idle list start at ten minutes, so cbIdleTime.Items[0] is
            // "10" while the two interval lists start at "1".
            for( int j = 1; j <= 999; j++ )
            {
                cbDaysInterval.Items.Add( j.ToString( ) );
                cbWeek.Items.Add( j.ToString( ) );
                if( j >= 10 )
                {
                    cbIdleTime.Items.Add( j.ToString( ) );
                }
            }

            cbDaysInterval.SelectedItem = cbDaysInterval.Items[0];
            cbWeek.SelectedItem = cbWeek.Items[0];
            cbIdleTime.SelectedItem = cbIdleTime.Items[0];
            cbWeekDay.SelectedItem = cbWeekDay.Items[0];
            cbWeekPart.SelectedItem = cbWeekPart.Items[0];

            if(!isEditMode)
            Monday.IsChecked = true;
        }

        private void TreeViewItem_PreviewMouseLeftButtonDown( object sender, MouseButtonEventArgs e )
        {

        }

        private void TreeViewItem_PreviewMouseLeftButtonUp( object sender, MouseButtonEventArgs e )
        {

        }

        /// <summary>
        /// MoveNextTo is async void, so this catch only sees exceptions raised before its first
        /// await; MoveNextTo has its own catch for the rest.
        /// </summary>
        void NextButton_Click( object sender, RoutedEventArgs e )
        {
            try
            {
                MoveNextTo( );
            }
            catch( Exception ex )
            {
                LogService.WriteToLog( className, "btnNext_Click", ex.Message );
            }
        }

        /// <summary>
        /// Checks the visible tab, reads the selected report again, sets stepCount, and moves to
        /// the next page for the current step. Tabs are 0 report, 1 tenant, 2 resources, 3
        /// delivery, 4 schedule and 5 summary. A five-step report maps steps 1–5 to tabs 0, 1, 3,
        /// 4, 5; the Access Control List report maps steps 1–6 to tabs 0–5.
        /// </summary>
        async void MoveNextTo()
        {
            try
            {
                // ValidatePages checks the tab that is on screen, not the step number, so both
                // paths share one set of rules per page.
                if( !ValidatePages( ) )
                    return;

                // The as cast gives null when a category row is selected, but tab 0 validation has
                // already rejected anything that is not a ReportLists.
                objReportLists = trvReportCategory.SelectedItem as ReportLists;

                // Recomputed on each click, so going back and choosing a different report changes
                // the total and the Finish position.
                if( objReportLists.ReportCategory == "AccessControlList" )
                {
                    stepCount = 6;
                }
                else
                {
                    stepCount = 5;
                }

                switch( currentStep )
                {
                    case 1:
                        currentStep = 2;
                        // The date panel is visible only for cost analysis, and ValidatePages only
                        // checks its controls for that report.
                        if( objReportLists.ReportCategory == "CostAnalysisReport" )
                        {
                            brdDate.Visibility = Visibility.Visible;
                        }
                        else
                        {
                            brdDate.Visibility = Visibility.Collapsed;
                        }

                        tabControl.SelectedIndex = 1;
                        break;

                    case 2:
                        currentStep = 3;
                        if( objReportLists.ReportCategory == "AccessControlList" )
                        {
                            // The resource load runs only once. The whole window is disabled and a
                            // progress panel shown while it is awaited, so no clicks get through;
                            // GetResources catches its own errors, so the window is always
                            // re-enabled afterwards.
                            if (!isInitalized)
                            { 
                            brdConfigureSettings.Visibility = Visibility.Visible;
                            grdTenant.Visibility = Visibility.Collapsed;
                            IsEnabled = false;

                            await GetResources();

                            IsEnabled = true;
                            brdConfigureSettings.Visibility = Visibility.Collapsed;
                            grdTenant.Visibility = Visibility.Visible;
                            }

                            tabControl.SelectedIndex = 2;
                        }
                        else
                        {
                            // Moving forward onto the delivery page sets the export path to the
                            // default Export folder. This replaces any path already in the box,
                            // including one restored in edit mode or chosen earlier.
                            txtExportpath.Text = Product.CurrentPath( "Export", true );
                            tabControl.SelectedIndex = 3;
                        }
                        break;

                    case 3:
                        currentStep = 4;
                        if( objReportLists.ReportCategory == "AccessControlList" )
                        {
                            txtExportpath.Text = Product.CurrentPath( "Export", true );
                            tabControl.SelectedIndex = 3;
                        }
                        else
                        {
                            txtTaskName.Focus( );
                            tabControl.SelectedIndex = 4;
                        }
                        break;

                    case 4:
                        currentStep = 5;
                        if( objReportLists.ReportCategory == "AccessControlList" )
                        {
                            txtTaskName.Focus( );
                            tabControl.SelectedIndex = 4;
                        }
                        else
                        {
                            // Fills the summary page: the task name label, the schedule sentence
                            // and a one-row settings list. If the list cannot be built, the error
                            // is logged and the summary tab is still shown.
                            lblConfigurationName.Content = this.txtTaskName.Text.Trim( );
                            banner.Text = GetScheduleDescription( );
                            try
                            {
                                lstTaskSummary.ItemsSource = TaskSummaryView( );
                            }
                            catch( Exception tasksummary )
                            {
                                LogService.WriteToLog( className, "MoveNext", tasksummary.Message );
                            }
                            tabControl.SelectedIndex = 5;
                        }
                        break;

                    // Non-ACL reports reach step 5 on the summary tab, where the button reads
                    // Finish and CreateSchedule runs. The ACL report moves on to its summary at
                    // step 6 instead.
                    case 5:
                        if( objReportLists.ReportCategory == "AccessControlList" )
                        {
                            currentStep = 6;
                            lblConfigurationName.Content = this.txtTaskName.Text.Trim( );

                            banner.Text = GetScheduleDescription( );

                            try
                            {
                                lstTaskSummary.ItemsSource = TaskSummaryView( );
                            }
                            catch( Exception tasksummary )
                            {
                                LogService.WriteToLog( className, "MoveNext", tasksummary.Message );
                            }
                            tabControl.SelectedIndex = 5;
                        }
                        else if( btnNext.Text == "_Finish" )
                        {
                            // When saving fails or the credentials dialog is cancelled, the return
                            // leaves the wizard open on the summary page so the user can try again
                            // or go back.
                            bool isvalid = CreateSchedule( );

                            if( isvalid )
                            {
                                // DialogResult true tells the caller the task was saved.
                                DialogResult = true;
                                Close( );
                            }
                            return;
                        }
                        break;
                    case 6:
                        if( btnNext.Text == "_Finish" )
                        {
                            bool isvalid = CreateSchedule( );

                            if( isvalid )
                            {
                                DialogResult = true;
                                Close( );
                            }
                            return;
                        }
                        break;
                }

                // Every move that does not return early refreshes the header text and the
                // Next/Finish and Back buttons from the new step.
                SetHeaderToCurrentPage( );
                UpdateTaskLabelAndNextButton( );
            }
            catch( Exception ex )
            {
                LogService.WriteToLog( "ScheduleWindow", "MoveNext", ex.Message );
            }
        }

        /// <summary>
        /// Steps back one page using the reverse of MoveNextTo's step-to-tab mapping. Nothing is
        /// validated going back. Back is disabled at step 1 by UpdateTaskLabelAndNextButton, so the
        /// first case only runs if this is called some other way.
        /// </summary>
        void MoveEditBack( )
        {

            switch( currentStep )
            {
                case 1:
                    objReportLists.IsFocusable = true;
                    currentStep = 1;
                    tabControl.SelectedIndex = 0;
                    break;

                case 2:
                    currentStep = 1;
                    tabControl.SelectedIndex = 0;
                    break;

                case 3:
                    currentStep = 2;
                    tabControl.SelectedIndex = 1;
                    break;

                case 4:
                    // Only the ACL group's leaf has exactly this name; the other ACL reports are
                    // named "Access Control Lists", so they take the five-step mapping where step
                    // 3 is the delivery tab.
                    if( objReportLists.ReportName == "Access Control List" )
                    {
                        currentStep = 3;
                        tabControl.SelectedIndex = 2;
                    }
                    else
                   {
                        currentStep = 3;                  
                        tabControl.SelectedIndex = 3;
                   }
                    break;
                case 5:
                    if( objReportLists.ReportName == "Access Control List" )
                    {
                        currentStep = 4;
                        tabControl.SelectedIndex = 3;
                    }
                    else
                    {
                        currentStep = 4;
                        tabControl.SelectedIndex = 4;
                    }
                    break;
                // Only the six-step ACL path can be at step 6, where going back returns to the
                // schedule tab.
                case 6:
                    if( objReportLists.ReportName == "Access Control List" )
                    {
                        currentStep = 5;
                        tabControl.SelectedIndex = 4;
                    }
                    break;
            }

            SetHeaderToCurrentPage( );
            UpdateTaskLabelAndNextButton( );

        }

        /// <summary>
        /// Builds the sentence shown on the summary page from the selected action and the schedule
        /// controls. An action text that matches no case gives an empty string. Exceptions are
        /// logged and whatever text was built so far is returned.
        /// </summary>
        string GetScheduleDescription( )
        {
            string description = string.Empty;
            string strtempMonths = string.Empty;
            string[] strarrMonths = null;
            List<string> strlistmonths = new List<string>( );
            string strsplitmonths = "";
            try
            {
                switch( cbActions.Text )
                {
                    case "Daily":
                        // Example: with a start time of 09:00 and an interval of 2, this gives "At
                        // 09:00 every 2 day(s), starting " followed by the full start value, in
                        // the current culture's format.
                        description = string.Format( "At {0} every {1} day(s), starting {2}", dpsStartdate.Value.ToShortTimeString( ), cbDaysInterval.Text.ToString( ), dpsStartdate.Value.ToString( ) );
                        break;

                    case "Weekly":
                        // With no weekday ticked either string is empty, and the description stays
                        // empty.
                        if( ( strValues != "" ) && ( strdateVlaues != "" ) )
                        {
                            // Removes the trailing ", "; for example, "Monday, Friday, " becomes
                            // "Monday, Friday".
                            string strSelectedDays = strdateVlaues.Substring( 0, strdateVlaues.Length - 2 );
                            description = string.Format( "At {0} every {1} of every {2} Week(s), starting {3}", dpsStartdate.Value.ToShortTimeString( ), strSelectedDays, cbWeek.Text.ToString( ), dpsStartdate.Value.ToString( ) );
                        }
                        break;

                    case "Monthly":
                        if( null == strMonthsValue )
                        {
                            strlistmonths = GetDefaultMonths( );
                            strsplitmonths = "every month";
                        }

                        if( null != strMonthsValue )
                        {
                            // A selection of all twelve months reads "every month". Otherwise each
                            // month is shortened to three letters and joined; for example,
                            // "January|March" gives "Jan, " then "Mar, ", which is trimmed to
                            // "Jan, Mar". A part shorter than three characters, such as an empty
                            // piece after a trailing '|', makes Substring throw and is logged.
                            strarrMonths = strMonthsValue.Split( new char[] { '|' } );
                            if( strarrMonths.Length == 12 )
                            {
                                strsplitmonths = "every month";
                            }
                            else
                            {
                                strtempMonths = "";
                                foreach( string tmpmonth in strarrMonths )
                                {
                                    strtempMonths = tmpmonth.TrimStart( new char[] { ' ' } );
                                    strtempMonths = strtempMonths.Substring( 0, 3 );
                                    strsplitmonths = strsplitmonths + strtempMonths + ", ";
                                }
                                strsplitmonths = strsplitmonths.Substring( 0, strsplitmonths.Length - 2 );
                            }
                        }

                        // "On" gives a day number of the month; the other option gives a week part
                        // and a weekday.
                        if( rdbOn.IsChecked == true )
                        {
                            description = string.Format( "At {0} on day {1} of {2},starting {3}", dpsStartdate.Value.ToShortTimeString( ), cbOn.Text.ToString( ), strsplitmonths, dpsStartdate.Value.ToString( ) );
                        }
                        else
                        {
                            description = string.Format( "At {0} on the {1} {2} of {3},starting {4}", dpsStartdate.Value.ToShortTimeString( ), cbWeekPart.Text.ToString( ), cbWeekDay.Text.ToString( ), strsplitmonths, dpsStartdate.Value.ToString( ) );

                        }
                        break;

                    case "Once":
                        // The once-only run takes its date from dpkOnce and its time of day from
                        // dpsStartdate; .Value throws if no date is picked, which the catch logs.
                        DateTime onetimedate = dpkOnce.SelectedDate.Value;
                        description = string.Format( "At {0} on {1}", dpsStartdate.Value.ToShortTimeString(), onetimedate.ToShortDateString() );
                        break;

                    case "At System startup":
                        description = "Run at system startup";
                        break;

                    case "At Logon":
                        description = "Run at user logon";
                        break;

                    case "When idle":
                        description = "Run When idle";
                        break;
                }
            }
            catch( Exception ex )
            {
                LogService.WriteToLog( "ScheduleWindow", "GetScheduleDescription", ex.Message );
            }
            return description;

        }

        /// <summary>
        /// Returns the single row shown on the summary page. The export folder is the export path
        /// joined with the task name; for example, "C:\Reports" and "Nightly" give
        /// "C:\Reports\Nightly", which matches the per-task subfolder described on the delivery
        /// page. If no tenant is selected, the null reference is logged and an empty list is
        /// returned.
        /// </summary>
        List<TaskSettings> TaskSummaryView( )
        {
            List<TaskSettings> lstTaskSettings = new List<TaskSettings>( );
            try
            {
                ListSettingsItem objListSettingsItems = cbTenantName.SelectedItem as ListSettingsItem;

                string name = txtExportpath.Text.Trim();
                string nameof = txtTaskName.Text.Trim( );

                lstTaskSettings.Add( new TaskSettings( )
                {
                    TenantName = objListSettingsItems.TenantName,
                    ReportType = objReportLists.ReportCategory,
                    ReportName = objReportLists.ReportName,
                    ExportAs = cbExportFormat.Text.ToString(),
                    ExportFolder = System.IO.Path.Combine(name, nameof),
                    Email = toTxt.Text.Trim(),
                } );
            }
            catch( Exception ex )
            {
                LogService.WriteToLog( className, "TaskSummaryView", ex.Message );
            }
            
            return lstTaskSettings;

        }

        /// <summary>
        /// Finish appears when the step equals the total, and Back is disabled only on step 1. For
        /// example, step 5 shows Finish for a five-step report but Next for the six-step ACL
        /// report.
        /// </summary>
        void UpdateTaskLabelAndNextButton( )
        {
            if( stepCount == currentStep )
                btnNext.Text = "_Finish";
            else
                btnNext.Text = "_Next";

            if( currentStep > 1 )
                btnBack.IsEnabled = true;
            else
                btnBack.IsEnabled = false;
        }

        /// <summary>
        /// Checks the tab on screen and shows a message box for each failed rule. On tabs 3 and 4
        /// the checks are independent, so one click can show several messages. On tab 1 the
        /// cost-analysis checks are chained through isValid, so only the first missing value is
        /// reported.
        /// </summary>
        bool ValidatePages( )
        {
            bool isValid = true;
            bool isEmailValid;
            switch( tabControl.SelectedIndex )
            {
                case 0:
                    if( trvReportCategory.SelectedItem == null )
                    {
                        System.Windows.MessageBox.Show( "Select a Report Name", "SELLETO", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk );
                        isValid = false;
                    }
                    else
                    {
                        // Category rows are ReportCategoryList items, so this type-name test stops
                        // a group heading from being taken as the report.
                        if( trvReportCategory.SelectedItem.GetType().Name != "ReportLists" )
                        {
                            System.Windows.MessageBox.Show( "Select a Report Name", "SELLETO", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk );
                            isValid = false;
                        }
                    }
                    break;

                case 1:
                    if( cbTenantName.SelectedItem == null )
                    {
                        System.Windows.MessageBox.Show( "Select a Tenant Name.", "SELLETO", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk );

                        isValid = false;
                    }

                    // objReportLists comes from the previous MoveNextTo call, which ran when tab 0
                    // was left.
                    if( objReportLists.ReportName == "Cost Analysis Report" )
                    {
                        if( isValid )
                        {
                            if( cboRange2.SelectedItem == null )
                            {
                                System.Windows.MessageBox.Show( "Select a Date Range option", "SELLETO", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk );

                                isValid = false;
                            }
                        }
                        if( isValid )
                        {
                            if( dtpStartDate2.SelectedDate == null )
                            {
                                System.Windows.MessageBox.Show( "Select a start date", "SELLETO", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk );

                                isValid = false;
                            }
                        }
                        if( isValid )
                        {
                            if( dtpEndDate2.SelectedDate == null )
                            {
                                System.Windows.MessageBox.Show( "Select a end date", "SELLETO", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk );

                                isValid = false;
                            }
                        }
                        if( isValid )
                        {
                            // A summarize type is needed only when summarizing is ticked.
                            if( chkSummaTrue.IsChecked == true && cboSummarizeType.SelectedItem == null )
                            {
                                System.Windows.MessageBox.Show( "Select a summarize option", "SELLETO", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk );

                                isValid = false;
                            }
                        }
                    }
                    break;

                case 2:

                    if(objAccessControlListProperties.Count == 0)
                    {
                        System.Windows.MessageBox.Show("Select atleast one Resource.", "SELLETO", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk);

                        isValid = false;
                    }
                    break;
                case 3:
                    
                    // At least one of export or e-mail has to be chosen, and an export path is
                    // needed in every case.
                    if( rdoEmail.IsChecked == false && chkExport.IsChecked == false )
                    {
                        System.Windows.MessageBox.Show( "Select Export or E-mail option.", "SELLETO", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation );

                        isValid = false;
                    }
                    if( string.IsNullOrEmpty( txtExportpath.Text ) )
                    {
                        System.Windows.MessageBox.Show( "Specify a Export Path", "SELLETO", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk );

                        isValid = false;
                    }
                    if( rdoEmail.IsChecked == true )
                    {
                        if( toTxt.Text == "" )
                        {

                            System.Windows.MessageBox.Show( "Enter a value for 'To' address.", "SELLETO", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk );

                            isValid = false;
                        }
                        else
                        {
                            isEmailValid = IsEmailValid( toTxt.Text );
                            if( !isEmailValid )
                            {
                                System.Windows.MessageBox.Show( "Enter a valid To address in someone@example.com format.", "SELLETO", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk );

                                isValid = false;
                            }
                        }
                    }
                    break;
                case 4:


                    if( string.IsNullOrEmpty( txtTaskName.Text.Trim( ) ) )
                    {
                        System.Windows.MessageBox.Show( "Enter a task name.", "SELLETO", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk );

                        isValid = false;
                    }

                    switch( cbActions.Text )
                    {
                        case "Weekly":
                            // strValues is null or empty when no weekday is ticked, for example
                            // after every box has been unticked.
                            if( string.IsNullOrEmpty( strValues ) )
                            {
                                System.Windows.MessageBox.Show( "Invalid weekly task. Ensure one or more days are checked", "SELLETO", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk );

                                isValid = false;
                            }
                            break;
                    }
                    // New tasks must not reuse a scheduler task name; edit mode skips this because
                    // it replaces the task with the same name.
                    if( !isEditMode )
                    {
                        if( IsValidTask( ) )
                        {
                            System.Windows.MessageBox.Show("The given task name is already exists. Enter a different name of task to save the task.", "SELLETO", System.Windows.MessageBoxButton.OK);

                            isValid = false;
                        }
                    }
                    break;
                case 5:
                    break;
            }
            return isValid;
        }

        /// <summary>
        /// Returns true when the scheduler already has a task with the entered name. An error
        /// during the check is logged and gives false.
        /// </summary>
        bool IsValidTask( )
        {
            PelveraTaskScheduler.ScheduleTaskSettings objScheduleTaskSetting = null;
            bool isExists = false;
            try
            {
                objScheduleTaskSetting = new PelveraTaskScheduler.ScheduleTaskSettings( );
                isExists = objScheduleTaskSetting.IsTaskExists( txtTaskName.Text.Trim( ) );

            }
            catch( Exception ex )
            {
                LogService.WriteToLog( className, "IsValidTask", ex.Message );
            }
            finally
            {
                objScheduleTaskSetting = null;
            }

            return isExists;
        }

        void BackButton_Click( object sender, RoutedEventArgs e )
        {
            MoveEditBack( );
        }

        private void CancelButton_Click( object sender, RoutedEventArgs e )
        {
            DialogResult = false;
            Close( );
        }

        /// <summary>
        /// Picks the header by tab index and fills in the numbers from currentStep and stepCount;
        /// for example, the ACL report on tab 2 reads "Step 3 of 6". Tab 0 always shows "Step 1 of
        /// 5".
        /// </summary>
        private void SetHeaderToCurrentPage( )
        {
            int tabindex = tabControl.SelectedIndex;

            switch( tabindex )
            {
                case 0:
                    labelcaption.Text = "Step 1 of 5" + ": " + "Report selection";
                    labelcaption1.Text = "                Select the desired report to proceed. Only one report can be selected in this section.";
                    break;
                case 1:
                    labelcaption.Text = "Step " + currentStep + " of " + stepCount + ": " + "Configure tenant settings";
                    labelcaption1.Text = "                Select a tenant to generate the report.";
                    break;

                case 2:
                    labelcaption.Text = "Step " + currentStep + " of " + stepCount + ": " + "Resource Selcetion";
                    labelcaption1.Text = "                Select resources to generate the Access Control List report.";
                    break;

                case 3:
                    labelcaption.Text = "Step " + currentStep + " of " + stepCount + ": " + "Delivery Options";
                    labelcaption1.Text = "                Select the report delivery options. You can Export and E-mail the reports using the options below. In case of export option, for each task, a sub-folder with the task name will be created under the specified export path. The selected report will be exported to a time-stamped folder in the format 'yyyy-mm-dd hh:mm:ss' under the task name folder.";
                    break;
                
                case 4:
                    labelcaption.Text = "Step " + currentStep + " of " + stepCount + ": " + "Schedule Settings";
                    labelcaption1.Text = "                Enter a unique task name and specify its schedule settings.";
                    break;

                case 5:
                    labelcaption.Text = "Step " + currentStep + " of " + stepCount + ": " + "Summary";
                    labelcaption1.Text = "                Click Finish to save the task details.";
                    break;
                
            }
        }

        /// <summary>
        /// Each weekday box's Name is used as the day name. A name not already present is appended
        /// as " | Name"; for example, null plus Monday gives " | Monday", and then Friday gives " |
        /// Monday | Friday". strdateVlaues is then rebuilt from all seven boxes in Monday-to-Sunday
        /// order, whatever order they were clicked in.
        /// </summary>
        private void CheckBox_Checked( object sender, RoutedEventArgs e )
        {
            CheckBox chkBx = sender as CheckBox;
            string stwValue = "";
            strdateVlaues = "";
            try
            {
                stwValue = string.Format( "{0}", chkBx.Name );

                if( strValues == null )
                    strValues = " | " + stwValue;
                else if( strValues.Contains( stwValue ) == false )
                {
                    if( isEditMode == true )
                    {
                        strValues = strValues + " | " + stwValue;
                    }
                    else
                    {
                        strValues = strValues + " | " + stwValue;
                    }
                }

                if( ( bool )Monday.IsChecked )
                    strdateVlaues = strdateVlaues + "Monday" + ", ";

                if( ( bool )Tuesday.IsChecked )
                    strdateVlaues = strdateVlaues + "Tuesday" + ", ";

                if( ( bool )Wednesday.IsChecked )
                    strdateVlaues = strdateVlaues + "Wednesday" + ", ";

                if( ( bool )Thursday.IsChecked )
                    strdateVlaues = strdateVlaues + "Thursday" + ", ";

                if( ( bool )Friday.IsChecked )
                    strdateVlaues = strdateVlaues + "Friday" + ", ";

                if( ( bool )Saturday.IsChecked )
                    strdateVlaues = strdateVlaues + "Saturday" + ", ";

                if( ( bool )Sunday.IsChecked )
                    strdateVlaues = strdateVlaues + "Sunday" + ", ";




            }
            catch( Exception ex )
            {
                LogService.WriteToLog( className, "CheckBox_Checked", ex.Message );
            }
        }

        /// <summary>
        /// Removes " | Name" for the unticked day; for example, " | Monday | Friday" without Monday
        /// becomes " | Friday". Unticking the last day leaves "", which weekly validation rejects.
        /// The readable day list is rebuilt the same way as when a box is ticked.
        /// </summary>
        private void CheckBox_UnChecked( object sender, RoutedEventArgs e )
        {
            CheckBox chkBx = sender as CheckBox;
            string stwValue = "";
            strdateVlaues = "";
            try
            {
                stwValue = string.Format( "{0}", chkBx.Name );


                if( strValues != null && strValues.Contains( stwValue ) == true )
                {
                    if( isEditMode == true )
                    {
                        strValues = strValues.Replace( " | " + stwValue, "" );
                    }
                    else
                    {
                        strValues = strValues.Replace( " | " + stwValue, "" );
                    }
                }

                if( ( bool )Monday.IsChecked )
                    strdateVlaues = strdateVlaues + "Monday" + ", ";

                if( ( bool )Tuesday.IsChecked )
                    strdateVlaues = strdateVlaues + "Tuesday" + ", ";

                if( ( bool )Wednesday.IsChecked )
                    strdateVlaues = strdateVlaues + "Wednesday" + ", ";

                if( ( bool )Thursday.IsChecked )
                    strdateVlaues = strdateVlaues + "Thursday" + ", ";

                if( ( bool )Friday.IsChecked )
                    strdateVlaues = strdateVlaues + "Friday" + ", ";

                if( ( bool )Saturday.IsChecked )
                    strdateVlaues = strdateVlaues + "Saturday" + ", ";

                if( ( bool )Sunday.IsChecked )
                    strdateVlaues = strdateVlaues + "Sunday" + ", ";
            }
            catch( Exception ex )
            {
                LogService.WriteToLog( className, "CheckBox_UnChecked", ex.Message );
            }
        }

        private void treeView1_SelectedItemChanged( object sender, RoutedPropertyChangedEventArgs<object> e )
        {

        }

        /// <summary>
        /// Uses the Windows Forms folder dialog; cancelling leaves the current export path
        /// unchanged.
        /// </summary>
        private void btnBrowse_Click( object sender, RoutedEventArgs e )
        {
            System.Windows.Forms.FolderBrowserDialog dlg1 = new System.Windows.Forms.FolderBrowserDialog( );

            if( dlg1.ShowDialog( ) == System.Windows.Forms.DialogResult.OK )
            {
                txtExportpath.Text = dlg1.SelectedPath;
            }

            dlg1.Dispose( );

        }

        /// <summary>
        /// Asks for run-as credentials, builds the trigger and action, and saves the task through
        /// the scheduler wrapper. When the save reports no error and the task exists, it writes
        /// TaskSettings.xml and ScheduleDetails.xml. It returns true whenever the result text is
        /// empty, and false on cancel, on a reported error or on an exception (which is logged).
        /// </summary>
        private bool CreateSchedule( )
        {
            PelveraTaskScheduler.ScheduleTrigger objScheduleTriggers = null;
            PelveraTaskScheduler.ScheduleTaskAction objScheduleAction = null;
            PelveraTaskScheduler.ScheduleTaskSettings objtaskSettings = null;
            string strTaskResult = "";
            bool isSaved = false;
            string strXmlFilepath = "";
            RunAsDialog dialog = null;


            try
            {
                dialog = new RunAsDialog();

                dialog.Owner = this;
                dialog.ShowDialog();

                if( dialog.DialogResult == true )
                {
                    //if overwrite existing task
                    if( isEditMode )
                    {
                        objtaskSettings = new PelveraTaskScheduler.ScheduleTaskSettings( );
                        // The existing task is deleted first because the new one is saved under
                        // the same name. If the save then fails, no task remains under that name.
                        objtaskSettings.DeleteTask(txtTaskName.Text.Trim());
                    }

                    objtaskSettings = new PelveraTaskScheduler.ScheduleTaskSettings( );



                    objScheduleTriggers = CreateTrigger( );

                    LogService.WriteToLog( className, "CreateSchedule", "CreateTrigger - Ended" );

                    string strCurrentCultureStartTime = string.Empty;

                    string strCurrentCultureStartDate = string.Empty;

                    string strStartDateTime = string.Empty;

                    // For an idle trigger, the start time is written out in a fixed "yyyy-MM-dd
                    // HH:mm:ss" form, parsed back, and formatted with the current culture's short
                    // date and short time patterns. The interval is stored as "N Minutes", the
                    // form FillEditModeScheduleSettings parses when the task is edited.
                    if( objScheduleTriggers.ScheduleRunType == PelveraTaskScheduler.ScheduleTaskRunType.IdleInterval )
                    {
                        strStartDateTime = Convert.ToDateTime( objScheduleTriggers.StartDateTime ).ToString( "yyyy-MM-dd HH:mm:ss" );

                        strCurrentCultureStartTime = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern.ToString();

                        strCurrentCultureStartDate = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToString( );

                        objtaskSettings.StartDateTime = Convert.ToDateTime( strStartDateTime ).ToString( strCurrentCultureStartDate + " " + strCurrentCultureStartTime );

                        objtaskSettings.IdleInterval = objScheduleTriggers.IdleInterval.ToString( ) + " Minutes";

                        objtaskSettings.IsRunOnIdleOnly = true;
                    }

                    objScheduleAction = CreateAction( );

                    LogService.WriteToLog( className, "CreateSchedule", "CreateAction - Ended" );

                    objtaskSettings.ScheduleTaskName = this.txtTaskName.Text.Trim( );
                    objtaskSettings.EnableSchedule = true;
                    // The run-as account is both the author and the account the task runs under;
                    // the confirmed password goes with it.
                    objtaskSettings.Author = dialog.AccountName;
                    objtaskSettings.UserName = dialog.AccountName;
                    objtaskSettings.Password = dialog.ConfirmPassword;
                    objtaskSettings.Actions = new List<PelveraTaskScheduler.ScheduleTaskAction>( );
                    objtaskSettings.Triggers = new List<PelveraTaskScheduler.ScheduleTrigger>( );

                    objtaskSettings.Actions.Add( objScheduleAction );
                    objtaskSettings.Triggers.Add( objScheduleTriggers );

                    // Failure is reported only through strTaskResult; an empty string means the
                    // save succeeded.
                    objtaskSettings.SaveSettings( ref strTaskResult );

                    LogService.WriteToLog( className, "CreateSchedule", "SaveSettings - Ended - " + strTaskResult );

                    if( strTaskResult == "" )
                    {
                        // The settings files are written only once the scheduler confirms the task
                        // exists.
                        if( objtaskSettings.IsTaskExists( txtTaskName.Text.Trim( ) ) )
                        {
                            if( isEditMode == true )
                            {
                                System.Windows.MessageBox.Show( "The task '" + txtTaskName.Text.Trim( ) + "' has been updated successfully." , "SELLETO" , System.Windows.MessageBoxButton.OK , System.Windows.MessageBoxImage.Asterisk );
                            }
                            else
                            {
                                System.Windows.MessageBox.Show( "Task created successfully." , "SELLETO" , System.Windows.MessageBoxButton.OK , System.Windows.MessageBoxImage.Asterisk );
                            }
                            CreateScheduleTaskSettingDBFile( );

                            // CheckAndCreateScheduleTaskSettings returns, through the ref
                            // argument, the ScheduleDetails.xml path inside the task's folder,
                            // creating the folder if needed.
                            CheckAndCreateScheduleTaskSettings( ref strXmlFilepath );

                            objtaskSettings.SaveTaskSettingsToXMLFile( strXmlFilepath );
                        }

                        isSaved = true;
                    }
                    else
                    {
                        System.Windows.MessageBox.Show( "The specific error is:" + Environment.NewLine + strTaskResult + Environment.NewLine, "SELLETO", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning );
                        isSaved = false;
                    }
                }
                else
                {
                    isSaved = false;
                }
            }
            catch( Exception ex )
            {
                LogService.WriteToLog( className, "CreateSchedule", ex.Message );
            }
            finally
            {
                dialog = null;
            }

            return isSaved;
        }

        /// <summary>
        /// The action runs a runner executable from the application's startup folder, with the
        /// trimmed task name as its only argument. That name is also the name of the settings
        /// folder written by CreateScheduleTaskSettingDBFile. An exception is logged and null is
        /// returned.
        /// </summary>
        private PelveraTaskScheduler.ScheduleTaskAction CreateAction( )
        {
            PelveraTaskScheduler.ScheduleTaskAction objScheduleTaskAction = null;

            try
            {
                objScheduleTaskAction = new PelveraTaskScheduler.ScheduleTaskAction( );
                objScheduleTaskAction.ActionType = PelveraTaskScheduler.ScheduleTaskActionType.RunExe;
                objScheduleTaskAction.ScheduleTaskRunnerAbsolutePath = System.Windows.Forms.Application.StartupPath + @"\ARKWE AzureSchedule.exe";
                objScheduleTaskAction.ScheduleTaskRunnerArguments = txtTaskName.Text.Trim( );
            }
            catch( Exception ex )
            {
                LogService.WriteToLog( className, "CreateAction", ex.Message );
            }

            return objScheduleTaskAction;

        }

        /// <summary>
        /// Maps the selected action text to a trigger run type and its fields. Monthly is finished
        /// after the switch because both monthly variants share the month list. Text that matches
        /// no case gives a trigger with only EnableSchedule set. An exception returns null, which
        /// makes CreateSchedule throw and log when it reads ScheduleRunType.
        /// </summary>
        private PelveraTaskScheduler.ScheduleTrigger CreateTrigger( )
        {
            PelveraTaskScheduler.ScheduleTrigger objScheduleTriggers = null;
            try
            {
                objScheduleTriggers = new PelveraTaskScheduler.ScheduleTrigger( );
                objScheduleTriggers.EnableSchedule = true;
                List<string> lstCollection = new List<string>( );

                switch( cbActions.Text )
                {
                    case "Daily":
                        objScheduleTriggers.ScheduleRunType = PelveraTaskScheduler.ScheduleTaskRunType.Daily;
                        objScheduleTriggers.DaysInterval = int.Parse( cbDaysInterval.Text.ToString( ) );
                        objScheduleTriggers.StartDateTime = dpsStartdate.Value;
                        break;

                    case "Weekly":
                        objScheduleTriggers.ScheduleRunType = PelveraTaskScheduler.ScheduleTaskRunType.Weekly;
                        objScheduleTriggers.StartDateTime = dpsStartdate.Value;
                        objScheduleTriggers.WeeksInterval = int.Parse( cbWeek.Text.ToString( ) );
                        // Passes the " | Name" day list kept by the check-box handlers as the
                        // selected weekdays.
                        objScheduleTriggers.SelectedWeekDays = this.strValues.TrimStart(new char[] { '|' });
                        break;

                    case "Monthly":
                        lstCollection = GetDefaultMonths( );
                        // With no months chosen, every month name is joined with a trailing '|',
                        // and the TrimEnd further down removes the last one. For example, two
                        // entries "January|February|" become "January|February". strMonthsValue is
                        // no longer null after this.
                        if( null == strMonthsValue )
                        {
                            foreach( string phrase in lstCollection )
                            {
                                this.strMonthsValue = strMonthsValue + phrase + "|";
                            }

                        }

                        break;

                    case "Once":
                        objScheduleTriggers.ScheduleRunType = PelveraTaskScheduler.ScheduleTaskRunType.Once;
                        // The picked date and the start time are joined as short culture strings
                        // and parsed back with the current culture into one value; for example, a
                        // picked day and a time of 09:30 become that day at 09:30.
                        var selectedDate = dpkOnce.SelectedDate.Value.ToShortDateString() + " " + dpsStartdate.Value.ToShortTimeString();
                        objScheduleTriggers.StartDateTime = System.Convert.ToDateTime( selectedDate, System.Globalization.CultureInfo.CurrentCulture );
                        break;

                    case "At System startup":
                        objScheduleTriggers.ScheduleRunType = PelveraTaskScheduler.ScheduleTaskRunType.AtStartup;
                        break;

                    case "At Logon":
                        objScheduleTriggers.ScheduleRunType = PelveraTaskScheduler.ScheduleTaskRunType.AtLogon;
                        break;

                    case "When idle":
                        objScheduleTriggers.ScheduleRunType = PelveraTaskScheduler.ScheduleTaskRunType.IdleInterval;
                        objScheduleTriggers.StartDateTime = dpsStartdate.Value;
                        // The idle minutes come from cbIdleTime, whose items run from 10 to 999.
                        objScheduleTriggers.IdleInterval = int.Parse( cbIdleTime.Text.ToString( ) );
                        break;
                }
                // "On" saves a Monthly trigger with a day number; the other option saves an "On"
                // trigger with a week part and a weekday. Both carry the start time and the month
                // list.
                if( cbActions.Text == "Monthly" )
                {
                    if( rdbOn.IsChecked == true )
                    {
                        objScheduleTriggers.ScheduleRunType = PelveraTaskScheduler.ScheduleTaskRunType.Monthly;
                        objScheduleTriggers.DaysOfMonth = cbOn.Text.ToString( );
                        objScheduleTriggers.StartDateTime = dpsStartdate.Value;
                    }
                    else
                    {
                        objScheduleTriggers.ScheduleRunType = PelveraTaskScheduler.ScheduleTaskRunType.On;
                        objScheduleTriggers.StartDateTime = dpsStartdate.Value;
                        objScheduleTriggers.SelectedWeekParts = cbWeekPart.Text.ToString( );
                        objScheduleTriggers.SelectedWeekDays = cbWeekDay.Text.ToString( );

                    }
                    objScheduleTriggers.SelectedMonths = this.strMonthsValue.TrimEnd( new char[] { '|' } );

                }
            }
            catch( Exception ex )
            {
                LogService.WriteToLog( className, "CreateTrigger", ex.Message );
            }
            return objScheduleTriggers;
        }

        /// <summary>
        /// Opens the extra e-mail dialog with the current To text. On OK it copies the five fields
        /// into objEmailSettings, and updates the To box only if the dialog's To address is not
        /// empty.
        /// </summary>
        private void btnAdditionalinfo_Click( object sender, RoutedEventArgs e )
        {
            AdditionalEmailSettings dlgAdditionalInfo = new AdditionalEmailSettings( );
            dlgAdditionalInfo.txtToAddress.Text = toTxt.Text;
            dlgAdditionalInfo.ShowDialog( );
            if( (bool) dlgAdditionalInfo.DialogResult )
            {
                objEmailSettings.FromAddress = dlgAdditionalInfo.txtFromAddress.Text.Trim( );
                objEmailSettings.SMTPServer = dlgAdditionalInfo.txtSMTPName.Text.Trim( );
                objEmailSettings.ToAddress = dlgAdditionalInfo.txtToAddress.Text.Trim( );
                objEmailSettings.Subject = dlgAdditionalInfo.txtDisplayName.Text.Trim( );
                objEmailSettings.BodyContent = new TextRange( dlgAdditionalInfo.rtbMessage.Document.ContentStart, dlgAdditionalInfo.rtbMessage.Document.ContentEnd ).Text;
                if(!string.IsNullOrEmpty(objEmailSettings.ToAddress))
                {
                    toTxt.Text = objEmailSettings.ToAddress;
                }
                
            }
        }


        private void btnCheckName_Click (object sender, RoutedEventArgs e)
        {
            Deliveryoptions.CheckNames( ref toTxt );
        }

        /// <summary>
        /// Wraps CollectResources and logs anything that escapes it, so the caller's await always
        /// completes.
        /// </summary>
        async Task GetResources( )
        {
            try
            {
                await CollectResources( );
            }
            catch( Exception ex )
            {
                LogService.WriteToLog( className, "GetResources", ex.Message );
            }
        }

        /// <summary>
        /// Configures the ACL analyzer from the selected tenant's client ID, redirect URI and name.
        /// In edit mode it also passes the stored settings and then takes the analyzer's
        /// preselected resources. The subscriptions are added to the tree on the UI thread.
        /// isInitalized is set only after all of this succeeds, so a failure (such as a redirect
        /// URI that does not parse) is logged and the next visit to step 3 tries again.
        /// </summary>
        async Task CollectResources( )
        {
            try
            {
                var analyzer = new AccessControlListAnalyzer( );
                ListSettingsItem lstSettingsItem = cbTenantName.SelectedItem as ListSettingsItem;

                analyzer.ClientId = lstSettingsItem.ClientID;
                analyzer.redirectClientUri = new Uri( lstSettingsItem.redirectURI );

                analyzer.strTenantName = lstSettingsItem.TenantName;
                analyzer.strACLAnalyzerReportName = "Subscriptions";
                analyzer.IsEditScheduleAnalyzer = isEditMode;
                if( isEditMode )
                {
                    analyzer.objAzureTaskSettingsAnalyzer = editModeTaskSettings;
                }

                await analyzer.Collect( );
                Observablesubscription = analyzer.observableSubscriptionProp;
                if( isEditMode )
                {
                    // This replaces the collection object itself; the check-box handlers and
                    // validation work on whichever collection the field holds at the time.
                    objAccessControlListProperties = analyzer.objAccessControlListPropertiesAnalyzer;
                }

                    // The dispatcher operation is awaited so the subscription rows exist before
                    // the resource page is shown.
                    await this.Dispatcher.BeginInvoke( new Action( GetSubscriptions ) );
                    isInitalized = true;
            }
            catch( Exception ex )
            {
                LogService.WriteToLog( className, "Collect", ex.Message );
            }
        }

        /// <summary>
        /// Appends the subscriptions without clearing the tree; isInitalized keeps this from
        /// running twice.
        /// </summary>
        private void GetSubscriptions()
        {
            foreach( var item in Observablesubscription)
            {
                tvwSubsriptiondetails.Items.Add( item );
            }
        }

        #region Update Scheduler

        /// <summary>
        /// Sets the ref argument to Task Settings\&lt;task name&gt;\ScheduleDetails.xml, creating
        /// the task folder if it is missing. On an exception, the path keeps whatever value it had
        /// been given so far.
        /// </summary>
        private void CheckAndCreateScheduleTaskSettings( ref string scheduleTaskPath )
        {
            try
            {
                scheduleTaskPath = Product.CurrentPath( "Task Settings", true );
                string scheduledTaskPath = scheduleTaskPath + @"\" + txtTaskName.Text.Trim( );
                if( !Directory.Exists( scheduledTaskPath ) )
                    Directory.CreateDirectory( scheduledTaskPath );

                scheduleTaskPath = scheduledTaskPath + @"\ScheduleDetails.xml";
            }
            catch( Exception ex )
            {
                LogService.WriteToLog( className, "CheckAndCreateScheduleTaskSettings", ex.Message );
            }
        }

        /// <summary>
        /// Writes the TaskSettings.xml that LoadEditMode reads back. It holds the report,
        /// cost-analysis dates or ACL resources, export and e-mail delivery, the tenant, and the
        /// database backend, and StreamWriter overwrites any existing file. Errors are logged and
        /// the writer is closed in finally.
        /// </summary>
        void CreateScheduleTaskSettingDBFile( )
        {
            StreamWriter sw = null;
            AzureTaskSettings objCreateWriteSettingsForScheduleTask = null;
            XmlSerializer xmlSerializerForScheduleTask = null;
            try
            {
                string scheduleTaskPath = Product.CurrentPath( "Task Settings", true );
                string scheduledTaskPath = scheduleTaskPath + @"\" + txtTaskName.Text.Trim( );
                if( !Directory.Exists( scheduledTaskPath ) )
                    Directory.CreateDirectory( scheduledTaskPath );
                scheduleTaskPath = scheduledTaskPath + @"\TaskSettings.xml";
                objCreateWriteSettingsForScheduleTask = new AzureTaskSettings( );
                objCreateWriteSettingsForScheduleTask.TaskName = txtTaskName.Text.Trim( );
                objCreateWriteSettingsForScheduleTask.ModuleName = "Azure Reports";
                // The description is the Base64 form of the trimmed task name, made by the shared
                // Base64Encode helper.
                objCreateWriteSettingsForScheduleTask.TaskDescription = SELLETO_Suite_Common.Utilities.Base64Encode( txtTaskName.Text.Trim( ) );

                objCreateWriteSettingsForScheduleTask.ReportDetails = new ReportInfo( );
                objCreateWriteSettingsForScheduleTask.ReportDetails.ReportName = objReportLists.ReportName;
                objCreateWriteSettingsForScheduleTask.ReportDetails.ReportCategory = objReportLists.ReportCategory;
                objCreateWriteSettingsForScheduleTask.ReportDetails.IsTabNeeded = objReportLists.IsTabNeeded;

                // The .Value reads depend on tab 1 validation, which requires both dates for cost
                // analysis; a summarize type is saved as whatever text the box holds.
                if( objReportLists.ReportCategory == "CostAnalysisReport" )
                {
                    objCreateWriteSettingsForScheduleTask.ReportDetails.AdditionalReportDetails = new AddsInReport( );
                    objCreateWriteSettingsForScheduleTask.ReportDetails.AdditionalReportDetails.DateRange = cboRange2.Text.Trim( );
                    objCreateWriteSettingsForScheduleTask.ReportDetails.AdditionalReportDetails.IsSummarize = chkSummaTrue.IsChecked.Value;
                    objCreateWriteSettingsForScheduleTask.ReportDetails.AdditionalReportDetails.startDate = dtpStartDate2.SelectedDate.Value;
                    objCreateWriteSettingsForScheduleTask.ReportDetails.AdditionalReportDetails.endDate = dtpEndDate2.SelectedDate.Value;
                    objCreateWriteSettingsForScheduleTask.ReportDetails.AdditionalReportDetails.SummarizeType = cboSummarizeType.Text.Trim();
                }
                else if(objReportLists.ReportCategory == "AccessControlList")
                {
                    // The observable collection is copied into an array for the ACLDetails
                    // property that the XML serializer writes.
                    List<AccessControlListProperties> tempProp = new List<AccessControlListProperties>();
                    foreach(AccessControlListProperties objProp in objAccessControlListProperties)
                    {
                        tempProp.Add(objProp);
                    }

                    objCreateWriteSettingsForScheduleTask.ACLDetails = tempProp.ToArray();
                }

                objCreateWriteSettingsForScheduleTask.ExportDetails = new ExportSettings( );
                objCreateWriteSettingsForScheduleTask.ExportDetails.ExportFormat = cbExportFormat.Text.Trim( );
                objCreateWriteSettingsForScheduleTask.ExportDetails.ExportPath = txtExportpath.Text.Trim( );
                objCreateWriteSettingsForScheduleTask.ExportDetails.IsExport = chkExport.IsChecked.Value;
                // These delivery-page values are added to the object that already holds the
                // additional e-mail settings, so both sets are saved together.
                objEmailSettings.IsCompressed = this.chkCompressTheReport.IsChecked.Value;
                objEmailSettings.ToAddress = toTxt.Text.Trim( );
                objEmailSettings.IsEmail = this.rdoEmail.IsChecked.Value;
                objEmailSettings.ExportFormat = cbExportFormat.Text.Trim( );

                objCreateWriteSettingsForScheduleTask.EmailDetails = objEmailSettings;
                objCreateWriteSettingsForScheduleTask.TenantDetails = new TenantInfo( );
                ListSettingsItem lstItem = cbTenantName.SelectedItem as ListSettingsItem;
                objCreateWriteSettingsForScheduleTask.TenantDetails.NativeClientId = lstItem.ClientID;
                objCreateWriteSettingsForScheduleTask.TenantDetails.RedirectUri = lstItem.redirectURI;
                objCreateWriteSettingsForScheduleTask.TenantDetails.TenantName = lstItem.TenantName;
                objCreateWriteSettingsForScheduleTask.TenantDetails.UserName = lstItem.UserName;
                objCreateWriteSettingsForScheduleTask.DatabaseDetails = new DatabaseInfo();
                // The backend is recorded from the shared Common settings: "SQL" with a
                // single-database flag, or otherwise "SQLite".
                if(Common.BackEndDatabase == Common.DatabaseOption.SQL)
                {
                    objCreateWriteSettingsForScheduleTask.DatabaseDetails.BackEnd = "SQL";
                    if( Common.SQLDatabaseCreated == Common.SQLDatabaseCreation.SingleDB )
                    {
                        objCreateWriteSettingsForScheduleTask.DatabaseDetails.IsSingleDatabaseSupported = true;
                    }
                    else
                    {
                        objCreateWriteSettingsForScheduleTask.DatabaseDetails.IsSingleDatabaseSupported = false;
                    }
                }
                else
                {
                    objCreateWriteSettingsForScheduleTask.DatabaseDetails.BackEnd = "SQLite";
                }

                xmlSerializerForScheduleTask = new XmlSerializer( typeof( AzureTaskSettings ) );
                sw = new StreamWriter( scheduleTaskPath );
                xmlSerializerForScheduleTask.Serialize( sw, objCreateWriteSettingsForScheduleTask );

            }
            catch( Exception ex )
            {
                LogService.WriteToLog( className, "", ex.Message );
            }
            finally
            {
                if( sw != null )
                {
                    sw.Close( );
                    sw.Dispose( );
                }

                if( xmlSerializerForScheduleTask != null )
                {
                    xmlSerializerForScheduleTask = null;
                }
            }
        }



        #endregion

        /// <summary>
        /// Shows the panel for the selected action index: 0 daily, 1 weekly, 2 monthly, 3 once, 5
        /// idle, and no panel for 4. The last two checks decide whether the start picker is
        /// enabled. For example, at index 4 the idle else branch enables it and the final test
        /// disables it again, and index 5 leaves it disabled.
        /// </summary>
        private void cbActions_SelectionChanged( object sender, SelectionChangedEventArgs e )
        {
            if( cbActions.SelectedIndex == 0 )
            {
                grbxDaily.Visibility = Visibility.Visible;
                dpsStartdate.Enabled = true;
            }
            else
            {
                grbxDaily.Visibility = Visibility.Collapsed;
                dpsStartdate.Enabled = true;
            }

            if( cbActions.SelectedIndex == 1 )
            {
                grbxWeekly.Visibility = Visibility.Visible;
                dpsStartdate.Enabled = true;
            }
            else
            {
                grbxWeekly.Visibility = Visibility.Collapsed;
                dpsStartdate.Enabled = true;
            }
            if( cbActions.SelectedIndex == 2 )
            {
                grbxMonthly.Visibility = Visibility.Visible;
                dpsStartdate.Enabled = true;
            }
            else
            {
                grbxMonthly.Visibility = Visibility.Collapsed;
                dpsStartdate.Enabled = true;
            }
            if( cbActions.SelectedIndex == 3 )
            {
                // Choosing the once-only action always resets its date to today.
                dpkOnce.SelectedDate = System.DateTime.Today;
                grbxOnce.Visibility = Visibility.Visible;
                dpsStartdate.Enabled = true;
            }
            else
            {
                grbxOnce.Visibility = Visibility.Collapsed;
                dpsStartdate.Enabled = true;
            }

            if( cbActions.SelectedIndex == 5 )
            {
                grdIdle.Visibility = Visibility.Visible;


                dpsStartdate.Enabled = false;

            }
            else
            {
                grdIdle.Visibility = Visibility.Collapsed;
                dpsStartdate.Enabled = true;
            }

            if( cbActions.SelectedIndex == 4 )
            {
                dpsStartdate.Enabled = false;
            }
        }

        private void cbWeek_SelectionChanged( object sender, SelectionChangedEventArgs e )
        {

        }

        /// <summary>
        /// Returns the twelve English month names in calendar order; they are the default month
        /// list for monthly triggers.
        /// </summary>
        private List<string> GetDefaultMonths()
        {
            List<string> lstCollection = new List<string>();
            try
            {
                lstCollection.Add("January");
                lstCollection.Add("February");
                lstCollection.Add("March");
                lstCollection.Add("April");
                lstCollection.Add("May");
                lstCollection.Add("June");
                lstCollection.Add("July");
                lstCollection.Add("August");
                lstCollection.Add("September");
                lstCollection.Add("October");
                lstCollection.Add("November");
                lstCollection.Add("December");

            }
            catch( Exception ex )
            {
                LogService.WriteToLog( className, "GetDefaultMonths", ex.Message );
            }
            return lstCollection;
        }

        /// <summary>
        /// Opens the months dialog with the current selection, if there is one, and keeps the new
        /// selection only on OK; cancelling leaves strMonthsValue as it was.
        /// </summary>
        private void btnSelectMonths_Click( object sender, RoutedEventArgs e )
        {
            WinMonths winMonths = new WinMonths();

            try
            {
                if(strMonthsValue != null)
                {
                    if(isEditMode == true)
                    {
                        winMonths.strMonthsSelected = strMonthsValue;
                    }
                    else
                    {
                        winMonths.strMonthsSelected = this.strMonthsValue;
                    }
                }

                winMonths.ShowDialog( );
                if( (bool) winMonths.DialogResult )
                {
                    strMonthsValue = winMonths.strMonthsSelected;
                }
            }
            catch( Exception ex )
            {
                LogService.WriteToLog( className, "btnSelectMonths_Click", ex.Message );
            }
           
        }
       
        /// <summary>
        /// Rebuilds the summarize choices for a date range: the week ranges offer Day, the month
        /// ranges offer Day and Week, and Custom offers Day, Week and Month. Any other range leaves
        /// the list empty.
        /// </summary>
        private void SetDataByMonth(string strSelectedItem)
        {
            cboSummarizeType.Items.Clear();
            switch (strSelectedItem)
            {
                case "This Week":
                    cboSummarizeType.Items.Add( new ComboBoxItem { Content = "Day" } );
                    break;
                case "Last Week":
                    cboSummarizeType.Items.Add( new ComboBoxItem { Content = "Day" } );
                    break;
                case "This Month":
                    cboSummarizeType.Items.Add( new ComboBoxItem { Content = "Day" } );
                    cboSummarizeType.Items.Add( new ComboBoxItem { Content = "Week" } );
                  break;
                case "Last Month":
                    cboSummarizeType.Items.Add( new ComboBoxItem { Content = "Day" } );
                    cboSummarizeType.Items.Add( new ComboBoxItem { Content = "Week" } );
                  break;
                case "Custom":
                    cboSummarizeType.Items.Add( new ComboBoxItem { Content = "Day" } );
                    cboSummarizeType.Items.Add( new ComboBoxItem { Content = "Week" } );
                    cboSummarizeType.Items.Add( new ComboBoxItem { Content = "Month" } );
                    break;
            }
        }
        /// <summary>
        /// Preset ranges fill both date pickers through GetRequiredDate; Custom leaves the dates to
        /// the user.
        /// </summary>
        private void CustomDateRange(string strDateRange)
        {
            try
            {
                if(strDateRange != "Custom")
                {
                    GetRequiredDate(strDateRange);
                }
            }
            catch(Exception ex)
            {
                LogService.WriteToLog( className, "CustomDateRange", ex.Message );
            }
        }       

        /// <summary>
        /// Sets the start and end dates for the date range selected by the user.
        /// <param name="DateRangeValues"/>Date Range Selected by User<param>
        /// </summary>
        public void GetRequiredDate(string DateRangeValues)
        {
            try
            {
                // Single-day ranges parse one value and end at 23:59:59 of that day. Multi-day
                // ranges split GetDateRange's "A to B" text on "to", parse both halves with the
                // invariant culture, and push the end to 23:59:59. For example, "last 7 days"
                // gives six days ago at midnight through today at 23:59:59. A range name matching
                // no branch keeps the earlier fromdate and todate.
                string strSelectedDateRange = string.Empty;

                if(DateRangeValues.ToLower() == "today")
                {
                    strSelectedDateRange = GetDateRange(DateRangeValues);
                    fromdate = DateTime.Parse(strSelectedDateRange, System.Globalization.CultureInfo.InvariantCulture);

                    todate = fromdate.AddHours(23).AddMinutes(59).AddSeconds(59);
                }
                else if (DateRangeValues.ToLower() == "yesterday")
                {
                    strSelectedDateRange = GetDateRange(DateRangeValues);
                    fromdate = DateTime.Parse(strSelectedDateRange, System.Globalization.CultureInfo.InvariantCulture);

                    todate = fromdate.AddHours(23).AddMinutes(59).AddSeconds(59);
                }
                else if (DateRangeValues.ToLower() == "last 7 days")
                {
                    strSelectedDateRange = GetDateRange(DateRangeValues);
                    string[] splitDate = strSelectedDateRange.Split(new string[]{"to"}, StringSplitOptions.RemoveEmptyEntries);
                    fromdate = DateTime.Parse(splitDate[0], System.Globalization.CultureInfo.InvariantCulture);

                    todate = DateTime.Parse(splitDate[1], System.Globalization.CultureInfo.InvariantCulture);
                    todate = todate.AddHours(23).AddMinutes(59).AddSeconds(59);
                }
                else if (DateRangeValues.ToLower() == "this week")
                {
                    strSelectedDateRange = GetDateRange(DateRangeValues);
                    string[] splitDate = strSelectedDateRange.Split(new string[] { "to" }, StringSplitOptions.RemoveEmptyEntries);
                    fromdate = DateTime.Parse(splitDate[0], System.Globalization.CultureInfo.InvariantCulture);

                    todate = DateTime.Parse(splitDate[1], System.Globalization.CultureInfo.InvariantCulture);
                    todate = todate.AddHours(23).AddMinutes(59).AddSeconds(59);
                }
                else if (DateRangeValues.ToLower() == "last week")
                {
                    strSelectedDateRange = GetDateRange(DateRangeValues);
                    string[] splitDate = strSelectedDateRange.Split(new string[] { "to" }, StringSplitOptions.RemoveEmptyEntries);
                    fromdate = DateTime.Parse(splitDate[0], System.Globalization.CultureInfo.InvariantCulture);

                    todate = DateTime.Parse(splitDate[1], System.Globalization.CultureInfo.InvariantCulture);
                    todate = todate.AddHours(23).AddMinutes(59).AddSeconds(59);
                }
                else if (DateRangeValues.ToLower() == "this month")
                {
                    strSelectedDateRange = GetDateRange(DateRangeValues);
                    string[] splitDate = strSelectedDateRange.Split(new string[] { "to" }, StringSplitOptions.RemoveEmptyEntries);
                    fromdate = DateTime.Parse(splitDate[0], System.Globalization.CultureInfo.InvariantCulture);

                    todate = DateTime.Parse(splitDate[1], System.Globalization.CultureInfo.InvariantCulture);
                    todate = todate.AddHours(23).AddMinutes(59).AddSeconds(59);
                }
                else if (DateRangeValues.ToLower() == "last month")
                {
                    strSelectedDateRange = GetDateRange(DateRangeValues);
                    string[] splitDate = strSelectedDateRange.Split(new string[] { "to" }, StringSplitOptions.RemoveEmptyEntries);
                    fromdate = DateTime.Parse(splitDate[0], System.Globalization.CultureInfo.InvariantCulture);

                    todate = DateTime.Parse(splitDate[1], System.Globalization.CultureInfo.InvariantCulture);
                    todate = todate.AddHours(23).AddMinutes(59).AddSeconds(59);

                }
                else if (DateRangeValues.ToLower() == "last 3 months")
                {
                    strSelectedDateRange = GetDateRange(DateRangeValues);
                    string[] splitDate = strSelectedDateRange.Split(new string[] { "to" }, StringSplitOptions.RemoveEmptyEntries);
                    fromdate = DateTime.Parse(splitDate[0], System.Globalization.CultureInfo.InvariantCulture);

                    todate = DateTime.Parse(splitDate[1], System.Globalization.CultureInfo.InvariantCulture);
                    todate = todate.AddHours(23).AddMinutes(59).AddSeconds(59);

                }
                else if (DateRangeValues.ToLower() == "last 6 months")
                {
                    strSelectedDateRange = GetDateRange(DateRangeValues);
                    string[] splitDate = strSelectedDateRange.Split(new string[] { "to" }, StringSplitOptions.RemoveEmptyEntries);
                    fromdate = DateTime.Parse(splitDate[0], System.Globalization.CultureInfo.InvariantCulture);

                    todate = DateTime.Parse(splitDate[1], System.Globalization.CultureInfo.InvariantCulture);
                    todate = todate.AddHours(23).AddMinutes(59).AddSeconds(59);

                }

                // Going through the short date string drops the time of day, so the pickers hold
                // plain dates.
                dtpStartDate2.SelectedDate = DateTime.Parse(fromdate.ToShortDateString());
                dtpEndDate2.SelectedDate = DateTime.Parse(todate.ToShortDateString());
            }
            catch(Exception ex)
            {
                LogService.WriteToLog( className, "GetRequiredDate", ex.Message );
            }
        }

        /// <summary>
        /// Returns dates as "MM/dd/yyyy HH:mm:ss", the form GetRequiredDate parses with the
        /// invariant culture; multi-day ranges come back as "start to end". Only the default branch
        /// uses the current culture's format, and GetRequiredDate never reaches it because it calls
        /// this only for names it matched.
        /// </summary>
        public static string GetDateRange(string dtrange)
        {
            string _range = string.Empty;
            switch (dtrange.ToLower())
            {
                case "yesterday":
                    _range = DateTime.Now.AddDays(-1).Date.ToString("MM/dd/yyyy HH:mm:ss");
                    break;
                case "today":
                    _range = DateTime.Now.Date.ToString("MM/dd/yyyy HH:mm:ss");
                    break;
                case "last 7 days":
                    _range = string.Format("{0} to {1}", DateTime.Now.AddDays(-6).Date.ToString("MM/dd/yyyy HH:mm:ss"), DateTime.Now.Date.ToString("MM/dd/yyyy HH:mm:ss"));
                    break;
                case "this week":

                    // Walks back from today to the culture's first day of the week. For example,
                    // with Sunday as the first day and today a Wednesday, it steps back three
                    // days, and the range runs from that Sunday to today.
                    DayOfWeek firstDay = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek;
                    DateTime thweektoday = DateTime.Today;
                    while (thweektoday.DayOfWeek != firstDay)
                        thweektoday = thweektoday.AddDays(-1);

                    DateTime thweekstart = thweektoday;


                    DateTime thweekend = DateTime.Today;
                    _range = string.Format("{0} to {1}", thweekstart.Date.ToString("MM/dd/yyyy HH:mm:ss"), thweekend.Date.ToString("MM/dd/yyyy HH:mm:ss"));
                    break;
                case "last week":
                    DayOfWeek weekfirstDay = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek;
                    DateTime lastweektoday = DateTime.Today;
                    while (lastweektoday.DayOfWeek != weekfirstDay)
                        lastweektoday = lastweektoday.AddDays(-1);

                    // Last week is the seven days before this week's start: with weeks starting on
                    // Sunday, it runs from the previous Sunday to the Saturday just before this
                    // week.
                    DateTime lastweekstart = lastweektoday.AddDays(-7);
                    DateTime lastweekend = lastweektoday.AddDays(-1);

                    _range = string.Format("{0} to {1}", lastweekstart.Date.ToString("MM/dd/yyyy HH:mm:ss"), lastweekend.Date.ToString("MM/dd/yyyy HH:mm:ss"));
                    break;
                case "last month":
                    DateTime lastmonth = DateTime.Now;
                    // AddMonths(-1) clamps the day to the shorter month. The range then runs from
                    // day 1 of the previous month to its DaysInMonth value, for example day 1
                    // through 28 or 29 when the previous month is February.
                    lastmonth = lastmonth.AddMonths(-1);
                    DateTime lastmonthfstday = new DateTime(lastmonth.Year, lastmonth.Month, 1);
                    DateTime lastMonthLstday = new DateTime(lastmonth.Year, lastmonth.Month, DateTime.DaysInMonth(lastmonth.Year, lastmonth.Month));
                    _range = string.Format("{0} to {1}", lastmonthfstday.Date.ToString("MM/dd/yyyy HH:mm:ss"), lastMonthLstday.Date.ToString("MM/dd/yyyy HH:mm:ss"));
                    break;
                case "this month":
                    DateTime thismonthstart = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1);
                    DateTime monthnow = DateTime.Today;
                    _range = string.Format("{0} to {1}", thismonthstart.Date.ToString("MM/dd/yyyy HH:mm:ss"), monthnow.Date.ToString("MM/dd/yyyy HH:mm:ss"));
                    break;
                case "last 3 months":
                    DateTime dtnow = DateTime.Now;
                    // The current month is left out: for current month M, the range runs from the
                    // first day of M−3 to the last day of M−1, which is the day before M starts.
                    DateTime thismonthfrstday = new DateTime(dtnow.Year, dtnow.Month, 1);
                    DateTime threemonthsback = thismonthfrstday.AddMonths(-3);
                    DateTime thismonthlstday = thismonthfrstday.AddDays(-1);


                    _range = string.Format("{0} to {1}", threemonthsback.Date.ToString("MM/dd/yyyy HH:mm:ss"), thismonthlstday.Date.ToString("MM/dd/yyyy HH:mm:ss"));
                    break;
                case "last 6 months":
                    DateTime thnow6 = DateTime.Now;
                    DateTime thismonth6frstday = new DateTime(thnow6.Year, thnow6.Month, 1);
                    DateTime sixmonth6sback = thismonth6frstday.AddMonths(-6);
                    DateTime thismonthlstday6 = thismonth6frstday.AddDays(-1);

                    _range = string.Format("{0} to {1}", sixmonth6sback.Date.ToString("MM/dd/yyyy HH:mm:ss"), thismonthlstday6.Date.ToString("MM/dd/yyyy HH:mm:ss"));
                    break;
                default:
                    _range = DateTime.Now.ToString();
                    break;
            }
            return _range;
        }

        /// <summary>
        /// Today and Yesterday disable the summarize panel. Custom enables the start picker, blacks
        /// out days after today, and keeps the end picker disabled until a start is picked. The
        /// other ranges disable both pickers. The summarize list and the preset dates follow, and a
        /// null selection is logged.
        /// </summary>
        private void cboRange2_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                ComboBoxItem _selectedItem = cboRange2.SelectedItem as ComboBoxItem;
                if ((_selectedItem.Content.ToString() == "Today") || (_selectedItem.Content.ToString() == "Yesterday"))
                {
                    spSummarize.IsEnabled = false;
                }
                else
                {
                    spSummarize.IsEnabled = true;
                }
                if (_selectedItem.Content.ToString() == "Custom")
                {
                    dtpStartDate2.IsEnabled = true;
                    dtpEndDate2.IsEnabled = false;
                    System.Windows.Controls.CalendarDateRange calendar = new System.Windows.Controls.CalendarDateRange(System.DateTime.Today.AddDays(1),System.DateTime.MaxValue);
                    dtpStartDate2.BlackoutDates.Add( calendar );
                }
                else
                {
                    dtpStartDate2.IsEnabled = false;
                    dtpEndDate2.IsEnabled = false;
                }
                SetDataByMonth( _selectedItem.Content.ToString( ) );
                CustomDateRange( _selectedItem.Content.ToString( ) );
            }
            catch(Exception ex)
            {
                LogService.WriteToLog( className, "cboSummarizeType_SelectionChanged", ex.Message );
            }
        }
        /// <summary>
        /// Preset ranges also set the start picker, but this only acts for Custom. There it opens
        /// the end picker and limits it to the new start day through today; for example, with start
        /// day S the end can be any day from S to today. A cleared start date makes .Value throw,
        /// which is logged.
        /// </summary>
        private void dtpStartDate2_SelectedDateChanged(object sender, SelectionChangedEventArgs e)
        {
            ComboBoxItem _selectedItem = cboRange2.SelectedItem as ComboBoxItem;
            try
            {
                if ( _selectedItem.Content.ToString() == "Custom")
                {
                    dtpEndDate2.BlackoutDates.Clear();
                    if (dtpEndDate2.IsEnabled == false)
                    {
                        dtpEndDate2.IsEnabled = true;
                    }
                    // An end date earlier than the new start is cleared before the blackout ranges
                    // are added, because the blackout collection rejects a range that covers the
                    // selected date.
                    if (dtpEndDate2.SelectedDate.HasValue && dtpEndDate2.SelectedDate.Value < dtpStartDate2.SelectedDate.Value)
                    {
                        dtpEndDate2.SelectedDate = null;
                    }
                    System.Windows.Controls.CalendarDateRange d2 = new System.Windows.Controls.CalendarDateRange(System.DateTime.MinValue,dtpStartDate2.SelectedDate.Value.AddDays( -1 ) );
                    System.Windows.Controls.CalendarDateRange d1 = new System.Windows.Controls.CalendarDateRange(System.DateTime.Today.AddDays(1), System.DateTime.MaxValue);
                    dtpEndDate2.BlackoutDates.Add(d2);
                    dtpEndDate2.BlackoutDates.Add(d1);
                }
            }
            catch(Exception ex)
            {
                LogService.WriteToLog( className, "dtpStartDate1_SelectedDateChanged", ex.Message );
            }
        }
        /// <summary>
        /// Ticks the weekday boxes named in a '|' list; it never unticks any. For example, " |
        /// Monday | Friday" splits into " ", " Monday ", " Friday"; the blank part is skipped and
        /// "Mon" and "Fri" tick Monday and Friday. A part shorter than three characters after
        /// trimming makes Substring throw, and the remaining parts are skipped.
        /// </summary>
        private void CheckWeekDays(string strValues)
        {
            string _strTempValues = "";
            string[] arrValues = null;
            try 
            {
                arrValues = strValues.Split( new char[] { '|' } );
                foreach( string strTempValues in arrValues )
                {
                    if( strTempValues == " " || strTempValues=="")
                        continue;
                    else
                    {
                        _strTempValues = strTempValues.TrimStart( );
                        _strTempValues = _strTempValues.TrimEnd( );
                        _strTempValues = _strTempValues.Substring(0, 3);
                        if( _strTempValues == "Mon" )
                        {
                            Monday.IsChecked = true;
                        }

                        if( _strTempValues == "Tue" )
                        {
                            Tuesday.IsChecked = true;
                        }

                        if( _strTempValues == "Wed" )
                        {
                            Wednesday.IsChecked = true;
                        }

                        if( _strTempValues == "Thu" )
                        {
                            Thursday.IsChecked = true;
                        }

                        if( _strTempValues == "Fri" )
                        {
                            Friday.IsChecked = true;
                        }

                        if( _strTempValues == "Sat" )
                        {
                            Saturday.IsChecked = true;
                        }

                        if( _strTempValues == "Sun" )
                        {
                            Sunday.IsChecked = true;
                        }
                        
                    }
                }
            }
            catch( Exception ex )
            {
                LogService.WriteToLog( className, "CheckWeekDays", ex.Message );
            }
        }

        private void trvReportCategory_SelectedItemChanged( object sender, RoutedPropertyChangedEventArgs<object> e )
        {

        }

        /// <summary>
        /// A resource check box's Tag holds a pair of resource ID and a list of subscription name
        /// and subscription ID, in that order. Ticking it adds one entry built from them and the
        /// box's text.
        /// </summary>
        private void TreeView_Checked( object sender, RoutedEventArgs e )
        {
            CheckBox _selectedItem = sender as CheckBox;
            KeyValuePair<string, List<string>> TagvalAdd;
            List<string> lstItem = new List<string>();
            try
            {
                _selectedItem = sender as CheckBox;
                TagvalAdd = (KeyValuePair<string, List<string>>)_selectedItem.Tag;
                lstItem = TagvalAdd.Value;
              
                objAccessControlListProperties.Add( new AccessControlListProperties { ResourceName = _selectedItem.Content.ToString( ), ResourceID = TagvalAdd.Key, SubscriptionName = lstItem[0].ToString(), SubscriptionID = lstItem[1].ToString()} );
            }
            catch( Exception ex )
            {
                LogService.WriteToLog( className, "CheckBox_Checked_1", ex.Message );
            }
        }

        /// <summary>
        /// Removes the entry with the box's resource ID. Single throws when there is no match or
        /// more than one, and the exception is logged with nothing removed.
        /// </summary>
        private void TreeView_UnChecked( object sender, RoutedEventArgs e )
        {
            KeyValuePair<string, List<string>> TagvalRemove;
            try
            {
                CheckBox _selectedItem = sender as CheckBox;
                TagvalRemove = (KeyValuePair<string, List<string>>)_selectedItem.Tag;

                    objAccessControlListProperties.Remove( objAccessControlListProperties.Where( i => i.ResourceID == TagvalRemove.Key).Single( ) );
            }
            catch( Exception ex )
            {
                LogService.WriteToLog( className, "CheckBox_Unchecked_1", ex.Message );
            }
        }
        private bool IsEmailValid( string emailaddress )
        {
            bool isEmailValid = false;
            if( !string.IsNullOrEmpty( emailaddress ) )
            {
                emailaddress = emailaddress.Trim( );
                if( !emailaddress.Contains( "@" ) )
                {
                    return isEmailValid;
                }
                else if( emailaddress.StartsWith( "." ) )
                {
                    return isEmailValid;

                }
                else if( emailaddress.EndsWith( "." ) )
                {
                    return isEmailValid;
                }
                else if( emailaddress.Contains( ".." ) )
                {
                    return isEmailValid;
                }
                else if( emailaddress.StartsWith( "@" ) )
                {
                    return isEmailValid;
                }
                else if( emailaddress.EndsWith( "@" ) )
                {
                    return isEmailValid;
                }
                else
                {
                    string[] emailaddressseprator = emailaddress.Split( new char[] { '@' } );
                    // GetUpperBound(0) above 1 means the split gave three or more parts, so there
                    // were two or more '@' characters.
                    if( emailaddressseprator.GetUpperBound( 0 ) > 1 )
                    {
                        return isEmailValid;
                    }
                    else if( !emailaddressseprator[1].Contains( "." ) )
                    {
                        return isEmailValid;
                    }
                    else if( emailaddressseprator[1].StartsWith( "-" ) )
                    {
                        return isEmailValid;
                    }
                    else if( emailaddressseprator[0].EndsWith( "." ) )
                    {
                        return isEmailValid;
                    }
                }
                return true;
            }
            return isEmailValid;
        }

        
        /// <summary>
        /// The " | Name" list of ticked weekdays. It is null until the first box changes, is
        /// checked by weekly validation, and becomes the trigger's SelectedWeekDays.
        /// </summary>
        private string strValues;

        /// <summary>
        /// Category rows are made non-focusable and report rows take focus, so keyboard focus stays
        /// on selectable reports; the row type is recognised by its header's type name.
        /// </summary>
        private void TreeViewItem_Selected(object sender, RoutedEventArgs e)
        {
            TreeViewItem _selectedItem = sender as TreeViewItem;
            if (_selectedItem != null && _selectedItem.Header != null)
            {
                if (_selectedItem.Header.GetType().Name == "ReportCategoryList")
                {
                    _selectedItem.Focusable = false;
                }
                else
                {
                    _selectedItem.Focus();
                }
            }
        }

        /// <summary>
        /// Applies the same focus rule on mouse down, before selection changes, so clicking a
        /// category heading does not give it focus.
        /// </summary>
        private void TreeviewItem_MouseleftButtonDown(object sender, MouseButtonEventArgs e)
        {
            TreeViewItem _selectedItem = sender as TreeViewItem;
            if (_selectedItem != null && _selectedItem.Header != null)
            {
                if (_selectedItem.Header.GetType().Name == "ReportCategoryList")
                {
                    _selectedItem.Focusable = false;

                }
                else
                {
                    _selectedItem.Focus();
                }
            }
        }
    }
}
