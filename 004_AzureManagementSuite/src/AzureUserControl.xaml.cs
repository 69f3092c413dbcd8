/*
 * Builds the left-hand navigation of report categories, prepares working folders and the error log
 * when the control loads, and opens each chosen report or manager view as a tab in
 * AzureTabControl. On Loaded, configuration is refreshed, the category rows are built and bound to
 * ReportsItemsControl, and the folders are created. A category button either opens a pop-up of
 * sub-reports, for rows that have ArrowText, or goes straight to AddNewTabItem. When
 * TenantReport.ClientId is empty, the configuration dialog is shown first. Selection state is
 * shared through _selctedReportCategory, _selectedlstBoxItem and the static lstItemCollection,
 * which the tab-close and list-box handlers read and reset.
 */
using Azure_Management_Suite_Common;
using CommonProject;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using Pelvera.Enterprise.Services.Logging;
using Application = System.Windows.Application;
using Control = System.Windows.Controls.Control;
using Help = System.Windows.Forms.Help;
using UserControl = System.Windows.Controls.UserControl;

namespace Azure_Management_Suite
{
	public partial class AzureUserControl : UserControl
	{
		/// <summary>
		/// Module name text; the log calls in this control pass the same string as a literal.
		/// </summary>
		public const string MODULE_NAME = "Azure module";

		/// <summary>
		/// Set to true by the tab close handler after a tab is removed.
		/// </summary>
		private bool isClicked;

		/// <summary>
		/// Category row whose button was clicked last. ToggleReport_Click closes its pop-up before
		/// picking a new row, and grid_SelectionChanged closes it after a pick. It stays null until
		/// the first category button click.
		/// </summary>
		private ReportCategoryList _selctedReportCategory;

		/// <summary>
		/// btnChangeGrid_Click removes a newly selected item from this list if the item is present.
		/// </summary>
		public List<ListBoxItem> lstItemCollectionAzure = new List<ListBoxItem>();

		/// <summary>
		/// Every list box item selected through btnChangeGrid_Click is appended here, duplicates
		/// included, and never removed. ClearSelection deselects them all. Because the list is
		/// static, every instance of this control shares it.
		/// </summary>
		public static List<ListBoxItem> lstItemCollection = new List<ListBoxItem>();

		public static bool ReportSelected = true;

		/// <summary>
		/// Last list box item selected in btnChangeGrid_Click. It starts as a fresh item rather
		/// than null, so closing the last tab before any selection does not hit a null reference.
		/// </summary>
		public ListBoxItem _selectedlstBoxItem = new ListBoxItem();

		/// <summary>
		/// Rows bound to ReportsItemsControl. Header rows carry a Title and no ReportCategory,
		/// while feature rows carry a ReportCategory key that ToggleReport_Click matches against
		/// the clicked button's Tag.
		/// </summary>
		private ObservableCollection<ReportCategoryList> lstCategory = new ObservableCollection<ReportCategoryList>();

		public AzureUserControl()
		{
			this.InitializeComponent();
		}

		private void Window_Loaded(object sender, RoutedEventArgs e)
		{
			// A failure in any step skips every later step; for example, if AddItemToModuleList
			// throws, no folder is created. The exception message is only logged.
			try
			{
				// The configured data folder is read before any path below is taken.
				CommonProject.Product.RefreshConfigurationData();
				System.Windows.Forms.Application.EnableVisualStyles();
				// The rows are bound before the folders exist, so the navigation shows even if a
				// folder step later fails.
				this.AddItemToModuleList();
				AzureUserControl.InitializeLogFile();
				AzureUserControl.InitializeErrorLog();
				AzureUserControl.InitializeTokenFolder();
				AzureUserControl.InitializeTaskSettingsFolder();
			}
			catch (Exception e1)
			{
				LogService.WriteToLog("Azure module", "Window_Loaded", e1.Message);
			}
		}

		private void AddItemToModuleList()
		{
			// The ItemsSource is detached while lstCategory is filled and reattached at the end.
			// lstCategory is cleared first, so a second Loaded event does not append every entry again.
			this.ReportsItemsControl.ItemsSource = null;
			this.lstCategory.Clear();
			List<ReportLists> reportLists = new List<ReportLists>();
			// Header row: Title is set, ModuleVisibility shows the heading and FeatureVisibility
			// hides the clickable part. It has no ReportCategory.
			this.lstCategory.Add(new ReportCategoryList
			{
				Title = "Azure Reports",
				FeatureVisibility = Visibility.Collapsed,
				ModuleVisibility = Visibility.Visible,
				ImageSource = "/Image/Azure.png"
			});
			// Rows without ArrowText open their view directly when clicked; rows with ">" open a
			// pop-up listing lstReports instead.
			this.lstCategory.Add(new ReportCategoryList
			{
				FeatureVisibility = Visibility.Visible,
				ModuleVisibility = Visibility.Collapsed,
				ReportCategory = "Subscriptions",
				ReportName = "Subscriptions",
				ImageSource = "/Image/Key.png",
				GridlblVisibility = Visibility.Visible,
				GridImageVisibility = Visibility.Collapsed
			});
			// A new list is made before each group, and each category row keeps a reference to its
			// own list. Clearing and reusing one list would empty the sub-reports of the earlier
			// rows.
			reportLists = new List<ReportLists>();
			reportLists.Add(new ReportLists
			{
				ReportCategory = "ResourceGroups",
				ReportName = "Resources List"
			});
			reportLists.Add(new ReportLists
			{
				ReportCategory = "ResourceGroups",
				ReportName = "Deployments List"
			});
			reportLists.Add(new ReportLists
			{
				ReportCategory = "ResourceGroups",
				ReportName = "Administrative Account Privileges"
			});
			// Each sub-report repeats the parent's category key. That key reaches AddNewTabItem
			// unchanged, and there it matches no special branch, so it opens a ReportsWindow.
			this.lstCategory.Add(new ReportCategoryList
			{
				FeatureVisibility = Visibility.Visible,
				ModuleVisibility = Visibility.Collapsed,
				ReportCategory = "ResourceGroups",
				ArrowText = ">",
				ReportName = "Resource Groups",
				ImageSource = "/Image/ResourceGroup.png",
				GridlblVisibility = Visibility.Visible,
				GridImageVisibility = Visibility.Collapsed,
				lstReports = reportLists
			});
			reportLists = new List<ReportLists>();
			reportLists.Add(new ReportLists
			{
				ReportCategory = "GroupVM",
				ReportName = "List of VMs"
			});
			reportLists.Add(new ReportLists
			{
				ReportCategory = "GroupVM",
				ReportName = "User Log on/off History"
			});
			reportLists.Add(new ReportLists
			{
				ReportCategory = "GroupVM",
				ReportName = "Usage Timeline History"
			});
			reportLists.Add(new ReportLists
			{
				ReportCategory = "GroupVM",
				ReportName = "List Categories of VM"
			});
			reportLists.Add(new ReportLists
			{
				ReportCategory = "GroupVM",
				ReportName = "Password Change Report"
			});
			reportLists.Add(new ReportLists
			{
				ReportCategory = "GroupVM",
				ReportName = "Access Control Lists"
			});
			reportLists.Add(new ReportLists
			{
				ReportCategory = "GroupVM",
				ReportName = "Removed VMs"
			});
			reportLists.Add(new ReportLists
			{
				ReportCategory = "GroupVM",
				ReportName = "VMs Configuration Report"
			});
			reportLists.Add(new ReportLists
			{
				ReportCategory = "GroupVM",
				ReportName = "Classic VMs Configuration Report"
			});
			// Nine VM reports share the "GroupVM" key; only the report name passed with the key
			// tells them apart.
			this.lstCategory.Add(new ReportCategoryList
			{
				FeatureVisibility = Visibility.Visible,
				ModuleVisibility = Visibility.Collapsed,
				ReportCategory = "GroupVM",
				ArrowText = ">",
				ReportName = "Virtual Machines",
				ImageSource = "/Image/Virtual Machine1.png",
				GridlblVisibility = Visibility.Visible,
				GridImageVisibility = Visibility.Collapsed,
				lstReports = reportLists
			});
			reportLists = new List<ReportLists>();
			reportLists.Add(new ReportLists
			{
				ReportCategory = "StorageAccounts",
				ReportName = "Account and Blobs"
			});
			reportLists.Add(new ReportLists
			{
				ReportCategory = "StorageAccounts",
				ReportName = "Blobs SAS"
			});
			reportLists.Add(new ReportLists
			{
				ReportCategory = "StorageAccounts",
				ReportName = "Queues"
			});
			reportLists.Add(new ReportLists
			{
				ReportCategory = "StorageAccounts",
				ReportName = "Queues Storage Summary"
			});
			reportLists.Add(new ReportLists
			{
				ReportCategory = "StorageAccounts",
				ReportName = "File Shares Summary"
			});
			reportLists.Add(new ReportLists
			{
				ReportCategory = "StorageAccounts",
				ReportName = "File Shares and Directories"
			});
			reportLists.Add(new ReportLists
			{
				ReportCategory = "StorageAccounts",
				ReportName = "File Shares and Files"
			});
			this.lstCategory.Add(new ReportCategoryList
			{
				FeatureVisibility = Visibility.Visible,
				ModuleVisibility = Visibility.Collapsed,
				ReportCategory = "StorageAccounts",
				ArrowText = ">",
				ReportName = "Storage Accounts",
				ImageSource = "/Image/Storage.png",
				GridlblVisibility = Visibility.Visible,
				GridImageVisibility = Visibility.Collapsed,
				lstReports = reportLists
			});
			// The "CostAnalysisReport" key selects the AddNewTabItem branch that asks for a date
			// range before the tab opens.
			this.lstCategory.Add(new ReportCategoryList
			{
				FeatureVisibility = Visibility.Visible,
				ModuleVisibility = Visibility.Collapsed,
				ReportCategory = "CostAnalysisReport",
				ReportName = "Cost Analysis Report",
				ImageSource = "/Image/Billing.png",
				GridlblVisibility = Visibility.Visible,
				GridImageVisibility = Visibility.Collapsed
			});
			// The "ActivityLogs" key selects the AddNewTabItem branch that asks for a subscription
			// first.
			this.lstCategory.Add(new ReportCategoryList
			{
				FeatureVisibility = Visibility.Visible,
				ModuleVisibility = Visibility.Collapsed,
				ReportCategory = "ActivityLogs",
				ReportName = "Activity Logs",
				ImageSource = "/Image/Log.png",
				GridlblVisibility = Visibility.Visible,
				GridImageVisibility = Visibility.Collapsed
			});
			// This row has no ArrowText and no special branch, so a click opens a ReportsWindow
			// for "CloudServices".
			this.lstCategory.Add(new ReportCategoryList
			{
				FeatureVisibility = Visibility.Visible,
				ModuleVisibility = Visibility.Collapsed,
				ReportCategory = "CloudServices",
				ReportName = "Cloud Services",
				ImageSource = "/Image/CloudServices.png",
				GridlblVisibility = Visibility.Visible,
				GridImageVisibility = Visibility.Collapsed
			});
			reportLists = new List<ReportLists>();
			reportLists.Add(new ReportLists
			{
				ReportCategory = "Networking",
				ReportName = "Resource Groups Network Details"
			});
			reportLists.Add(new ReportLists
			{
				ReportCategory = "Networking",
				ReportName = "Classic Network Details"
			});
			this.lstCategory.Add(new ReportCategoryList
			{
				FeatureVisibility = Visibility.Visible,
				ModuleVisibility = Visibility.Collapsed,
				ReportCategory = "Networking",
				ArrowText = ">",
				ReportName = "Networking",
				ImageSource = "/Image/Network.png",
				GridlblVisibility = Visibility.Visible,
				GridImageVisibility = Visibility.Collapsed,
				lstReports = reportLists
			});
			reportLists = new List<ReportLists>();
			reportLists.Add(new ReportLists
			{
				ReportCategory = "SQLReports",
				ReportName = "SQL Servers"
			});
			reportLists.Add(new ReportLists
			{
				ReportCategory = "SQLReports",
				ReportName = "SQL Databases"
			});
			reportLists.Add(new ReportLists
			{
				ReportCategory = "SQLReports",
				ReportName = "Deleted Databases"
			});
			// This report name also appears under "GroupVM"; only the category key differs when
			// the two reach AddNewTabItem.
			reportLists.Add(new ReportLists
			{
				ReportCategory = "SQLReports",
				ReportName = "Access Control Lists"
			});
			reportLists.Add(new ReportLists
			{
				ReportCategory = "SQLReports",
				ReportName = "List of Firewall rules"
			});
			this.lstCategory.Add(new ReportCategoryList
			{
				FeatureVisibility = Visibility.Visible,
				ModuleVisibility = Visibility.Collapsed,
				ReportCategory = "SQLReports",
				ArrowText = ">",
				ReportName = "SQL Reports",
				ImageSource = "/Image/SQL.png",
				GridlblVisibility = Visibility.Visible,
				GridImageVisibility = Visibility.Collapsed,
				lstReports = reportLists
			});
			// "AccessControlList" opens the AccessControlList view, which is distinct from
			// "ManageAccessControlList" further down.
			this.lstCategory.Add(new ReportCategoryList
			{
				FeatureVisibility = Visibility.Visible,
				ModuleVisibility = Visibility.Collapsed,
				ReportCategory = "AccessControlList",
				ReportName = "Access Control List",
				ImageSource = "/Image/ACL.png",
				GridlblVisibility = Visibility.Visible,
				GridImageVisibility = Visibility.Collapsed
			});
			// This row and the later "ScheduleManager" row both show the name "Schedule". The
			// category key alone selects ScheduleUI or ScheduleManagerUI. Both keys also skip the
			// ClientId check in ToggleReport_Click.
			this.lstCategory.Add(new ReportCategoryList
			{
				FeatureVisibility = Visibility.Visible,
				ModuleVisibility = Visibility.Collapsed,
				ReportCategory = "Schedule",
				ReportName = "Schedule",
				ImageSource = "/Image/Scheduler.png",
				GridlblVisibility = Visibility.Visible,
				GridImageVisibility = Visibility.Collapsed
			});
			// A second header row starts the manager tools group.
			this.lstCategory.Add(new ReportCategoryList
			{
				Title = "Azure Manager",
				FeatureVisibility = Visibility.Collapsed,
				ModuleVisibility = Visibility.Visible,
				ImageSource = "/Image/Azure.png"
			});
			this.lstCategory.Add(new ReportCategoryList
			{
				FeatureVisibility = Visibility.Visible,
				ModuleVisibility = Visibility.Collapsed,
				ReportCategory = "ManageVM",
				ReportName = "Manage VMs",
				ImageSource = "/Image/Virtual Machine1.png",
				GridlblVisibility = Visibility.Visible,
				GridImageVisibility = Visibility.Collapsed
			});
			this.lstCategory.Add(new ReportCategoryList
			{
				FeatureVisibility = Visibility.Visible,
				ModuleVisibility = Visibility.Collapsed,
				ReportCategory = "ScheduleManager",
				ReportName = "Schedule",
				ImageSource = "/Image/Scheduler.png",
				GridlblVisibility = Visibility.Visible,
				GridImageVisibility = Visibility.Collapsed
			});
			this.lstCategory.Add(new ReportCategoryList
			{
				FeatureVisibility = Visibility.Visible,
				ModuleVisibility = Visibility.Collapsed,
				ReportCategory = "ManageAccessControlList",
				ReportName = "Manage ACL",
				ImageSource = "/Image/ACL.png",
				GridlblVisibility = Visibility.Visible,
				GridImageVisibility = Visibility.Collapsed
			});
			// Reattaching the source makes the items control render the finished list in a single
			// pass.
			this.ReportsItemsControl.ItemsSource = this.lstCategory;
		}

		/// <summary>
		/// Opens the settings as a modal window owned by the main window and hidden from the
		/// taskbar. The dialog result is ignored here, unlike in the ClientId checks.
		/// </summary>
		private void btnSettings_Click(object sender, RoutedEventArgs e)
		{
			try
			{
				new ConfigurationSettings()
				{
					ShowInTaskbar = false,
					Owner = Application.Current.MainWindow
				}.ShowDialog();
			}
			catch (Exception e1)
			{
				LogService.WriteToLog("Azure module", "btnSettings_Click", e1.Message);
			}
		}

		private void btnHelp_Click(object sender, RoutedEventArgs e)
		{
			try
			{
				// The help file is looked up in the program folder. When the file is missing,
				// nothing is shown and nothing is logged.
				string helpFile = CommonProject.Product.ProgramFilePath("arkwe.chm", true);
				if (System.IO.File.Exists(helpFile))
				{
					Help.ShowHelp(null, helpFile);
				}
			}
			catch (Exception e1)
			{
				LogService.WriteToLog("Azure module", "btnHelp_Click", e1.Message);
			}
		}

		/// <summary>
		/// Any exception from building or showing the About information is swallowed without being
		/// logged.
		/// </summary>
		private void btnAbout_Click(object sender, RoutedEventArgs e)
		{
			LicenseInfo licenseInfo = new LicenseInfo();
			try
			{
				licenseInfo.IntializeModules();
				licenseInfo.ShowAbout();
			}
			catch
			{
			}
		}

		private void ReportInstances_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
		}

		/// <summary>
		/// Creates the "Token" and "Settings" folders under the path from
		/// Azure_Management_Suite_Common.Product. It returns true even when creation fails, because
		/// failures are only logged. InitializeTaskSettingsFolder also creates "Settings", and the
		/// Exists check turns the second attempt into a no-op.
		/// </summary>
		private static bool InitializeTokenFolder()
		{
			string settingsFolder = "";
			try
			{
				string tokenFolder = System.IO.Path.Combine(Azure_Management_Suite_Common.Product.CurrentPath("", true), "Token");
				if (!Directory.Exists(tokenFolder))
				{
					Directory.CreateDirectory(tokenFolder);
				}
				settingsFolder = System.IO.Path.Combine(Azure_Management_Suite_Common.Product.CurrentPath("", true), "Settings");
				if (!Directory.Exists(settingsFolder))
				{
					Directory.CreateDirectory(settingsFolder);
				}
			}
			catch (Exception e)
			{
				LogService.WriteToLog("Azure module", "InitializeTokenFolder", e.Message);
			}
			return true;
		}

		/// <summary>
		/// Uses CommonProject.Product, not the Azure_Management_Suite_Common one used by the other
		/// helpers. It has no try block, so an IO error propagates to Window_Loaded and skips the
		/// later initialisation steps.
		/// </summary>
		private static bool InitializeLogFile()
		{
			string logFolder = CommonProject.Product.CurrentPath("", true);
			if (!Directory.Exists(logFolder))
			{
				Directory.CreateDirectory(logFolder);
			}
			return true;
		}

		/// <summary>
		/// Ensures the folder exists, then opens a log writer in it with a header of machine name
		/// and OS version, and closes the writer straight away. Exceptions propagate to
		/// Window_Loaded.
		/// </summary>
		private static bool InitializeErrorLog()
		{
			string errorLogFolder = Azure_Management_Suite_Common.Product.CurrentPath("", true);
			if (!Directory.Exists(errorLogFolder))
			{
				Directory.CreateDirectory(errorLogFolder);
			}
			if (!Directory.Exists(errorLogFolder))
			{
				Directory.CreateDirectory(errorLogFolder);
			}
			Dictionary<string, string> logHeader = new Dictionary<string, string>();
			logHeader.Add("Current Server    : ", Environment.MachineName);
			logHeader.Add("Operating System  : ", Environment.OSVersion.ToString());
			LogService.CreateLogWriter(errorLogFolder, "ARKWEAzureErrorLog", logHeader);
			LogService.CloseLogWriter();
			return true;
		}

		/// <summary>
		/// Creates the "Task Settings" and "Settings" folders under the same root as
		/// InitializeTokenFolder, logs any failure and always returns true.
		/// </summary>
		private static bool InitializeTaskSettingsFolder()
		{
			string settingsFolder = "";
			try
			{
				string taskSettingsFolder = System.IO.Path.Combine(Azure_Management_Suite_Common.Product.CurrentPath("", true), "Task Settings");
				if (!Directory.Exists(taskSettingsFolder))
				{
					Directory.CreateDirectory(taskSettingsFolder);
				}
				settingsFolder = System.IO.Path.Combine(Azure_Management_Suite_Common.Product.CurrentPath("", true), "Settings");
				if (!Directory.Exists(settingsFolder))
				{
					Directory.CreateDirectory(settingsFolder);
				}
			}
			catch (Exception e)
			{
				LogService.WriteToLog("Azure module", "InitializeTokenFolder", e.Message);
			}
			return true;
		}

		/// <summary>
		/// SelectedSubscription is assigned only when the dialog returns true. Otherwise the
		/// caller's value is left as it was, which is null in AddNewTabItem. The result is false on
		/// cancel or on any exception.
		/// </summary>
		private bool ShowDialogForActivityReports(ref Tuple<string, string, string, DateTime, DateTime> SelectedSubscription)
		{
			bool result = false;
			try
			{
				SubscriptionSelection subscriptionSelection = new SubscriptionSelection();
				subscriptionSelection.Owner = Application.Current.MainWindow;
				subscriptionSelection.ShowDialog();
				bool? dialogResult = subscriptionSelection.DialogResult;
				if (dialogResult.HasValue && dialogResult.Value)
				{
					SelectedSubscription = subscriptionSelection.SelectedSubscription;
					result = true;
				}
			}
			catch (Exception e)
			{
				LogService.WriteToLog("Azure module", "ShowDialogForActivityReports", e.Message);
			}
			return result;
		}

		/// <summary>
		/// Same contract as ShowDialogForActivityReports: SelectedCostDateRange is set and true is
		/// returned only when the dialog is accepted.
		/// </summary>
		private bool ShowDialogForCostAnalysisReports(ref CostAnalysisInput SelectedCostDateRange)
		{
			bool result = false;
			try
			{
				CostAnalysisWindow costAnalysisWindow = new CostAnalysisWindow();
				costAnalysisWindow.Owner = Application.Current.MainWindow;
				costAnalysisWindow.ShowDialog();
				bool? dialogResult = costAnalysisWindow.DialogResult;
				if (dialogResult.HasValue && dialogResult.Value)
				{
					SelectedCostDateRange = costAnalysisWindow.SelectedDateRange;
					result = true;
				}
			}
			catch (Exception e)
			{
				LogService.WriteToLog("Azure module", "ShowDialogForCostAnalysisReports", e.Message);
			}
			return result;
		}

		private void cmdTabItemCloseButton1_Click(object sender, RoutedEventArgs e)
		{
			try
			{
				// The close button lives in the tab template, so its TemplatedParent is the
				// TabItem that hosts it.
				TabItem value = ((Button)sender).TemplatedParent as TabItem;
				AzureTabControl.Items.Remove(value);
				// Once the last tab is gone, the list box item that opened it is deselected.
				// Selecting that item again then raises SelectionChanged and can reopen the
				// report.
				if (AzureTabControl.Items.Count == 0)
				{
					_selectedlstBoxItem.IsSelected = false;
				}
				isClicked = true;
			}
			catch (Exception e2)
			{
				LogService.WriteToLog("Azure module", "cmdTabItemCloseButton1_Click", e2.Message);
			}
		}

		/// <summary>
		/// Only an explicit false DialogResult stops the open; a null result lets it continue.
		/// ClientId is not checked again after the dialog, so the tab opens even if the value is
		/// still empty.
		/// </summary>
		private void ResoruceGroup_Click(string category, string name)
		{
			string reportCategory = "";
			string reportName = name;
			bool result = true;
			try
			{
				if (string.IsNullOrEmpty(TenantReport.ClientId))
				{
					ConfigurationSettings configurationSettings = new ConfigurationSettings();
					configurationSettings.ShowInTaskbar = false;
					configurationSettings.Owner = Application.Current.MainWindow;
					configurationSettings.ShowDialog();
					bool? dialogResult = configurationSettings.DialogResult;
					if (dialogResult.HasValue && !dialogResult.Value)
					{
						result = false;
					}
				}
				if (result)
				{
					reportCategory = category;
					reportName = name;
					AddNewTabItem(reportCategory, reportName);
				}
			}
			catch (Exception e)
			{
				LogService.WriteToLog("MainWindow", "ResoruceGroup_Click", e.Message);
			}
		}

		/// <summary>
		/// Chooses a view by category string, tags the tab with the report name and pads the header
		/// with spaces. Each tab is inserted at index 0 and selected, so the newest tab is leftmost
		/// and active. No check is made for an existing tab, so opening the same report twice gives
		/// two tabs. Any unmatched category, such as a sub-report key or "Subscriptions", falls to
		/// ReportsWindow.
		/// </summary>
		private void AddNewTabItem(string category, string name)
		{
			TabItem tabItem = new TabItem();
			TextBlock textBlock = new TextBlock();
			bool dialogAccepted = false;
			Tuple<string, string, string, DateTime, DateTime> SelectedSubscription = null;
			// The shared cancel flag is reset before each open, so a cancel from an earlier report
			// does not carry over to this one.
			DisplayStatus.IsCanceled = false;
			try
			{
				AzureTabControl.Visibility = Visibility.Visible;
				if (category == "ActivityLogs")
				{
					// If the subscription dialog is cancelled, dialogAccepted stays false and no tab is
					// added. The tab control is still made visible, even though it may be empty.
					dialogAccepted = ShowDialogForActivityReports(ref SelectedSubscription);
					if (dialogAccepted)
					{
						ActivityLogsViewer activityLogsViewer = new ActivityLogsViewer(category, name);
						activityLogsViewer.SelectedSubscription = SelectedSubscription;
						tabItem.Content = activityLogsViewer;
						tabItem.Tag = name;
						tabItem.Header = name + "          ";
						textBlock.Text = name;
						AzureTabControl.Items.Insert(0, tabItem);
						AzureTabControl.SelectedIndex = 0;
					}
				}
				else if (category == "CostAnalysisReport")
				{
					CostAnalysisInput SelectedCostDateRange = null;
					dialogAccepted = ShowDialogForCostAnalysisReports(ref SelectedCostDateRange);
					if (dialogAccepted)
					{
						CostAnalysisReport costAnalysisReport = new CostAnalysisReport(SelectedCostDateRange, category, name);
						tabItem.Content = costAnalysisReport;
						tabItem.Tag = name;
						tabItem.Header = name + "          ";
						textBlock.Text = name;
						AzureTabControl.Items.Insert(0, tabItem);
						AzureTabControl.SelectedIndex = 0;
						// The report runs only after its tab is inserted and selected, so the view
						// is already on screen while it works. The ManageVM,
						// ManageAccessControlList and AccessControlList branches follow the same
						// order with CollectReport.
						costAnalysisReport.RunReport();
					}
				}
				else if (category == "Schedule")
				{
					ScheduleUI scheduleUI = new ScheduleUI();
					tabItem.Content = scheduleUI;
					tabItem.Tag = name;
					tabItem.Header = name + "          ";
					textBlock.Text = "Schedule Task";
					AzureTabControl.Items.Insert(0, tabItem);
					AzureTabControl.SelectedIndex = 0;
				}
				else if (category == "ManageVM")
				{
					ManageVMs manageVMs = new ManageVMs();
					tabItem.Content = manageVMs;
					tabItem.Tag = name;
					tabItem.Header = name + "          ";
					textBlock.Text = name;
					AzureTabControl.Items.Insert(0, tabItem);
					AzureTabControl.SelectedIndex = 0;
					manageVMs.CollectReport();
				}
				else if (category == "ScheduleManager")
				{
					ScheduleManagerUI scheduleManagerUI = new ScheduleManagerUI();
					tabItem.Content = scheduleManagerUI;
					tabItem.Tag = name;
					tabItem.Header = name + "          ";
					textBlock.Text = name;
					AzureTabControl.Items.Insert(0, tabItem);
					AzureTabControl.SelectedIndex = 0;
				}
				else if (category == "ManageAccessControlList")
				{
					ManageACL manageACL = new ManageACL();
					tabItem.Content = manageACL;
					tabItem.Tag = name;
					tabItem.Header = name + "          ";
					textBlock.Text = name;
					AzureTabControl.Items.Insert(0, tabItem);
					AzureTabControl.SelectedIndex = 0;
					manageACL.CollectReport();
				}
				else if (category == "AccessControlList")
				{
					AccessControlList accessControlList = new AccessControlList(category, name);
					tabItem.Content = accessControlList;
					tabItem.Tag = name;
					tabItem.Header = name + "          ";
					textBlock.Text = name;
					AzureTabControl.Items.Insert(0, tabItem);
					AzureTabControl.SelectedIndex = 0;
					accessControlList.CollectReport();
				}
				else
				{
					ReportsWindow reportsWindow = new ReportsWindow(category, name);
					tabItem.Content = reportsWindow;
					tabItem.Tag = name;
					tabItem.Header = name + "          ";
					textBlock.Text = name;
					AzureTabControl.Items.Insert(0, tabItem);
					AzureTabControl.SelectedIndex = 0;
				}
			}
			catch (Exception e)
			{
				LogService.WriteToLog("Azure module", "AddNewTabItem", e.Message);
			}
		}

		/// <summary>
		/// Toggles the panel between 80 and 230 units wide. At 80 the rows show only images; at 230
		/// they show labels. Any width other than exactly 80, including the starting width, leads
		/// to the narrow branch. For example, 230 becomes 80 with images shown.
		/// </summary>
		private void btnHideReports_Click(object sender, RoutedEventArgs e)
		{
			if (ReportsItemsControl.Width == 80.0)
			{
				foreach (ReportCategoryList item in this.lstCategory)
				{
					item.GridlblVisibility = Visibility.Visible;
					item.GridImageVisibility = Visibility.Collapsed;
				}
				ReportsItemsControl.Width = 230.0;
			}
			else
			{
				ReportsItemsControl.Width = 80.0;
				foreach (ReportCategoryList item2 in this.lstCategory)
				{
					item2.GridlblVisibility = Visibility.Collapsed;
					item2.GridImageVisibility = Visibility.Visible;
				}
			}
		}

		private void grid_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			try
			{
				// The pop-up lists the chosen category's reports; the pick opens as a left-panel
				// click does, and clearing it lets the same report be picked again.
				ListBox listBox = sender as ListBox;
				ReportLists report = listBox.SelectedItem as ReportLists;
				// Clearing SelectedItem below raises SelectionChanged again with no selected item;
				// this null check ignores that second event. If no category button was clicked
				// first, _selctedReportCategory is null, and the exception is logged.
				if (report != null)
				{
					_selctedReportCategory.Ispopopen = false;
					listBox.SelectedItem = null;
					ResoruceGroup_Click(report.ReportCategory, report.ReportName);
				}
			}
			catch (Exception e1)
			{
				LogService.WriteToLog("Azure module", "grid_SelectionChanged", e1.Message);
			}
		}

		private void ToggleReport_Click(object sender, RoutedEventArgs e)
		{
			Button button = sender as Button;
			bool value = true;
			try
			{
				if (_selctedReportCategory != null)
				{
					// The previous pop-up is closed first, so at most one category pop-up is open
					// at a time.
					_selctedReportCategory.Ispopopen = false;
				}
				string Tag = button.Tag.ToString();
				// FirstOrDefault returns null when no row has this key; the ArrowText access then
				// throws, and the exception is logged.
				_selctedReportCategory = lstCategory.FirstOrDefault((ReportCategoryList x) => x.ReportCategory == Tag);
				if (string.IsNullOrEmpty(_selctedReportCategory.ArrowText))
				{
					// The two schedule views open without the ClientId check; every other direct
					// category may show the configuration dialog first.
					if (_selctedReportCategory.ReportCategory == "Schedule" || _selctedReportCategory.ReportCategory == "ScheduleManager")
					{
						value = true;
					}
					else
					{
						if (string.IsNullOrEmpty(TenantReport.ClientId))
						{
							ConfigurationSettings configurationSettings = new ConfigurationSettings();
							configurationSettings.ShowInTaskbar = false;
							configurationSettings.Owner = Application.Current.MainWindow;
							configurationSettings.ShowDialog();
							bool? dialogResult = configurationSettings.DialogResult;
							if (dialogResult.HasValue && !dialogResult.Value)
							{
								value = false;
							}
						}
					}
					if (value)
					{
						AddNewTabItem(_selctedReportCategory.ReportCategory, _selctedReportCategory.ReportName);
					}
				}
				else
				{
					// Rows with ArrowText open their pop-up here; the pick is then handled by
					// grid_SelectionChanged.
					_selctedReportCategory.Ispopopen = true;
				}
			}
			catch (Exception e2)
			{
				LogService.WriteToLog("Azure module", "ToggleReport_Click", e2.Message);
			}
		}

		/// <summary>
		/// Runs on SelectionChanged, despite its name. The report name is taken from the AccessText
		/// that is the first child of the item's Grid. Any exception is swallowed, including the
		/// one raised when ClearSelection deselects an item and this handler fires again with no
		/// selected item.
		/// </summary>
		private void btnChangeGrid_Click(object sender, SelectionChangedEventArgs e)
		{
			try
			{
				ListBox obj = sender as ListBox;
				ListBoxItem listBoxItem2 = obj.SelectedItem as ListBoxItem;
				Grid grid = listBoxItem2.Content as Grid;
				AccessText accessText = grid.Children[0] as AccessText;
				if (listBoxItem2.IsSelected)
				{
					_selectedlstBoxItem = listBoxItem2;
					if (lstItemCollectionAzure.Contains(listBoxItem2))
					{
						lstItemCollectionAzure.Remove(listBoxItem2);
					}
				}
				// Earlier selections in every list box are deselected before this item is
				// recorded, so older highlights are cleared.
				ClearSelection();
				if (listBoxItem2 != null)
				{
					lstItemCollection.Add(listBoxItem2);
				}
				// The item's Tag, where it has one (the Tenant list's items), or else the ListBox
				// Tag supplies the category, and the AccessText supplies the report name. The two
				// list boxes tagged "StorageAccounts" both route to the same category.
				ResoruceGroup_Click((listBoxItem2.Tag ?? obj.Tag).ToString(), accessText.Text);
			}
			catch
			{
			}
		}

		/// <summary>
		/// Deselects every item ever recorded. The list keeps growing, so this loop lengthens with
		/// each selection.
		/// </summary>
		private void ClearSelection()
		{
			try
			{
				foreach (ListBoxItem item in lstItemCollection)
				{
					item.IsSelected = false;
				}
			}
			catch (Exception e)
			{
				LogService.WriteToLog("Azure module", "ClearSelection", e.Message);
			}
		}

		/// <summary>
		/// Toggles the left panel between Visible and Collapsed and sets both arrow labels to
		/// "&lt;" when it is shown or "&gt;" when it is hidden. A Hidden panel matches neither
		/// branch and is left unchanged.
		/// </summary>
		private void ShowRightSideButton_Click(object sender, RoutedEventArgs e)
		{
			try
			{
				if (LHSspace.Visibility == Visibility.Collapsed)
				{
					LHSspace.Visibility = Visibility.Visible;
					lblHideReport.Text = "<";
					lblHideReportConvert1.Text = "<";
					LHSspace.Visibility = Visibility.Visible;
				}
				else if (LHSspace.Visibility == Visibility.Visible)
				{
					LHSspace.Visibility = Visibility.Collapsed;
					lblHideReport.Text = ">";
					lblHideReportConvert1.Text = ">";
				}
			}
			catch (Exception e1)
			{
				LogService.WriteToLog("Azure module", "btnShowReports_Click", e1.Message);
			}
		}

		private void TextBlock_MouseEnter(object sender, MouseEventArgs e)
		{
			// OverrideCursor applies to the whole application, not just this text block, until
			// MouseLeave clears it.
			Mouse.OverrideCursor = Cursors.Hand;
		}

		private void TextBlock_MouseLeave(object sender, MouseEventArgs e)
		{
			// Null removes the override, so each element's own cursor applies again.
			Mouse.OverrideCursor = null;
		}

		private void TextBlock_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
		{
			try
			{
				TextBlock textBlock = sender as TextBlock;
				// The Expander is toggled only when it is the TextBlock's direct parent; otherwise
				// the click does nothing. A sender that is not a TextBlock throws, and the
				// exception is logged.
				if (textBlock.Parent is Expander expander)
				{
					if (expander.IsExpanded)
					{
						expander.IsExpanded = false;
					}
					else
					{
						expander.IsExpanded = true;
					}
				}
			}
			catch (Exception e2)
			{
				LogService.WriteToLog("Azure module", "TextBlock_MouseLeftButtonDown", e2.Message);
			}
		}
	}
}
