/*
 * Hosts the access-control screen for Azure subscriptions. One mode string,
 * strACLCollectionReportName, selects what the analyzer-side ManageAccessControlList fetches or
 * changes. Event handlers set that mode, store the selected tree node or list entry in fields, and
 * open a modal progress window that holds a reference to this control. Collect copies the shared
 * state into a new ManageAccessControlList, awaits it, and reads back its collections. It then
 * fills the tree view or the entry list, closes whichever progress window is open, and after an
 * add or remove runs again to refresh the list.
 */
using Azure_Management_Suite_Common;
using Azure_Management_Suite_Analyzer.Manager;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite
{
   /// <summary>
   /// Interaction logic for ManageACL.xaml
   /// </summary>
   public partial class ManageACL : UserControl
   {
      /// <summary>
      /// Passed as the class name to every LogService.WriteToLog call so log lines can be traced to
      /// this control.
      /// </summary>
      const string strClassName = "ManageACL";
      ProgressBar objProgressBar;
      /// <summary>
      /// Subscription tree returned by the analyzer; when Collect gets it back non-null, its items
      /// are appended to tvwReportView.
      /// </summary>
      ObservableCollection<SubscriptionsCollection> TvwReportCollection = new ObservableCollection<SubscriptionsCollection>();
      /// <summary>
      /// Tree node chosen in tvwReportView; Collect hands it to the analyzer and to the change log
      /// as the scope being read or changed.
      /// </summary>
      public SubscriptionsCollection TreeViewItemCollection;
      ObservableCollection<ListEntries> lstEntries = new ObservableCollection<ListEntries>();
      ObservableCollection<ListOfRoles> lstRoles = new ObservableCollection<ListOfRoles>();
      public List<string> lstResourceGroup { get; set; }
      /// <summary>
      /// Modal progress window used by every action after the first load, while objProgressBar
      /// serves the first subscription load; Collect closes whichever of the two is non-null.
      /// </summary>
      WindowUI objProgressUI;
      public ObservableCollection<ListOfUsersandGroups> lstUsersandGroups = new ObservableCollection<ListOfUsersandGroups>();
      /// <summary>
      /// Principals picked for a new assignment; Collect passes this same collection to the
      /// analyzer and to Common.ManageACLLogNew.
      /// </summary>
      public ObservableCollection<ListSelectedUsersandGroups> strSelectedUsersandGroups = new ObservableCollection<ListSelectedUsersandGroups>();
      public string strACLCollectionReportName = string.Empty;
      public ListOfRoles objListOfRoles = new ListOfRoles();

      public string AccountName = string.Empty;
      public string AccountID = string.Empty;
      public string PrincipalID = string.Empty;
      /// <summary>
      /// Account being modified; btnModifyEntry_Click fills it, then hands it both to the users
      /// dialog and, through Collect, to the analyzer.
      /// </summary>
      public ModifyRulesProperties objModifyRulesProperties = new ModifyRulesProperties();
      
      AccessText progressText = new AccessText();

      /// <summary>
      /// Account and role of the last selected entry, kept only for the change log written in
      /// Collect.
      /// </summary>
      public string AccountNameforLog = string.Empty;
      public string RoleNameforLog = string.Empty;

      public ManageACL()
      {
         InitializeComponent();
      }

      /// <summary>
      /// Starts the first load in "Subscriptions" mode. ShowDialog blocks until the window closes,
      /// and Collect closes it once the subscriptions have been added to the tree.
      /// </summary>
      public void CollectReport()
      {
         try
         {
            strACLCollectionReportName = "Subscriptions";
            objProgressBar = new ProgressBar();
            objProgressBar.Owner = Window.GetWindow(this);
            objProgressBar.lblInfo.Text = "Collecting resourcegroups...";
            objProgressBar.DataCollectorObject = this;
            objProgressBar.ShowDialog();
         }
         catch (Exception ex)
         {
            LogService.WriteToLog(strClassName, "CollectReport", new string[] { ex.Message });
         }
      }

      /// <summary>
      /// Runs the analyzer for the current mode and shows its results. The analyzer is created
      /// fresh on each call, so all input must already be in this control's fields.
      /// </summary>
      public async Task Collect()
      {
         try
         {
            ManageAccessControlList objManageAccessControlList = new ManageAccessControlList();
            objManageAccessControlList.ClientId = TenantReport.ClientId;
            objManageAccessControlList.redirectClientUri = TenantReport.NativeRedirectUri;
            objManageAccessControlList.strTenantName = TenantReport.TenantName;
            objManageAccessControlList.strACLCollectionReportName = strACLCollectionReportName;
            objManageAccessControlList.objTreeViewItemCollection = TreeViewItemCollection;
            objManageAccessControlList.AccountID = AccountID;
            objManageAccessControlList.observableSelectedUsersandGroups = strSelectedUsersandGroups;
            objManageAccessControlList.objListOfRoles = objListOfRoles;
            objManageAccessControlList.objModifyRulesPropertiesAnalyzer = objModifyRulesProperties;
            // All four result collections are read only after this await; any of them may come
            // back null, which decides the branch below.
            await objManageAccessControlList.Collect();
            TvwReportCollection = objManageAccessControlList.observableACLProperties;
            lstEntries = objManageAccessControlList.observableEntries;
            lstRoles = objManageAccessControlList.observableRoles;
            lstUsersandGroups = objManageAccessControlList.observableUsersandGroups;
            // Only the modes that change assignments are written to the change log; read-only
            // modes such as "AccessControlList" or "Subscriptions" skip it.
            if ((strACLCollectionReportName == "AddAccessEntry") || (strACLCollectionReportName == "RemoveEntry") || (strACLCollectionReportName == "ModifyEntry"))
            {
               Common.ManageACLLogNew(strACLCollectionReportName, TreeViewItemCollection, strSelectedUsersandGroups, objListOfRoles, AccountNameforLog, RoleNameforLog);
            }
            // Branches are tried in order: a subscription tree wins over an entry list, and when
            // both are null the progress windows are only closed. Controls are touched through the
            // dispatcher because the code after an await may run off the UI thread.
            if (TvwReportCollection != null)
            {
               await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
               {
                  foreach (SubscriptionsCollection item in TvwReportCollection)
                  {
                     this.tvwReportView.Items.Add(item);
                  }
                  objProgressBar.Close();
               }));
            }
            else if (lstEntries != null)
            {
               await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                {
                   // Replaces the list's source rather than adding to it, so a refresh shows only
                   // the latest entries.
                   this.lstACL.ItemsSource = lstEntries;
                   if (objProgressBar != null)
                   {
                      objProgressBar.Close();

                   }
                   if (objProgressUI != null)
                   {
                      objProgressUI.Close();
                   }
                }));
            }
            else
            {
               await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
               {
                  if (objProgressBar != null)
                  {
                     objProgressBar.Close();

                  }
                  if (objProgressUI != null)
                  {
                     objProgressUI.Close();
                  }
               }));
            }
            // After an add or remove, the mode switches to "AccessControlList" and Collect runs
            // again to reload the changed list. The recursion stops after one level because that
            // mode does not match this condition.
            if ((strACLCollectionReportName == "AddAccessEntry") || (strACLCollectionReportName == "RemoveEntry"))
            {
               grdACL.Visibility = Visibility.Visible;
               strACLCollectionReportName = "AccessControlList";
               await this.Collect();
            }
         }
         catch (Exception ex)
         {
            LogService.WriteToLog(strClassName, "Collect", new string[] { ex.Message });
            // On failure the error is logged and any open progress window is closed, so a modal
            // window is not left blocking the screen.
            Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
               if (objProgressBar != null)
               {
                  objProgressBar.Close();
               }
               if (objProgressUI != null)
               {
                  objProgressUI.Close();
               }
            }));
         }
      }

     

      /// <summary>
      /// Wraps Collect with its own logging. The progress windows are given "Prepare" as
      /// CallBackMethodName, matching this method's name.
      /// </summary>
      public async Task Prepare()
      {
         try
         {
            await this.Collect();
         }
         catch (Exception ex)
         {
            LogService.WriteToLog(strClassName, "Prepare", new string[] { ex.Message });
         }
      }

      private void btnHelp_Click(object sender, RoutedEventArgs e)
      {

      }

      private void tvwReportView_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
      {
         try
         {
            grdACL.Visibility = Visibility.Visible;
            // The as-cast leaves TreeViewItemCollection null when the new selection is not a
            // SubscriptionsCollection.
            TreeViewItemCollection = e.NewValue as SubscriptionsCollection;
            strACLCollectionReportName = "AccessControlList";
            objProgressUI = new WindowUI();
            objProgressUI.DataCollectorObject = this;
            objProgressUI.lblInfo.Text = "Collecting Access Control List...";
            progressText = objProgressUI.lblInfo;
            // Shares the progress label through DisplayStatus.txtProgress so code outside this
            // control can write status text into it.
            DisplayStatus.txtProgress = progressText;
            objProgressUI.CallBackMethodName = "Prepare";
            objProgressUI.ShowDialog();
         }
         catch (Exception ex)
         {
            LogService.WriteToLog(strClassName, "tvwReportView_SelectedItemChanged", new string[] { ex.Message });
         }
      }

      /// <summary>
      /// Gathers roles and principals in "RolesAndUsers" mode, shows the selection dialog with
      /// them, then reloads the entry list. Each ShowDialog blocks, so the dialog only receives
      /// lstRoles and lstUsersandGroups after the progress window has closed.
      /// </summary>
      private void btnAdd_Click(object sender, RoutedEventArgs e)
      {
         try
         {
            objProgressBar = new ProgressBar();
            strACLCollectionReportName = "RolesAndUsers";
            objProgressUI = new WindowUI();
            objProgressUI.DataCollectorObject = this;
            objProgressUI.lblInfo.Text = "Collecting Users, Groups, registered applications from Azure Active Directroy...";
            objProgressUI.DataCollectorObject = this;
            progressText = objProgressUI.lblInfo;
            DisplayStatus.txtProgress = progressText;
            objProgressUI.CallBackMethodName = "Prepare";
            objProgressUI.ShowDialog();
            ManageACLUsersList objManageACLUsersList = new ManageACLUsersList();
            objManageACLUsersList.Owner = Window.GetWindow(this);
            objManageACLUsersList.lstOfRoles = lstRoles;
            objManageACLUsersList.lstOfUsersandGroups = lstUsersandGroups;
            objManageACLUsersList.CollectionTreeViewItem = TreeViewItemCollection;
            objManageACLUsersList.ShowDialog();
            // Runs once the users dialog closes; Collect starts without an await, and the close of
            // the progress window is queued right after it.
            strACLCollectionReportName = "AccessControlList";
            this.Collect();

            Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
               if (objProgressUI != null)
               {
                  objProgressUI.Close();
               }
            }));
         }
         catch (Exception ex)
         {
            LogService.WriteToLog(strClassName, "btnAdd_Click", new string[] { ex.Message });
         }
      }

      /// <summary>
      /// With no entry selected nothing happens. Otherwise the entry's ID becomes AccountID, which
      /// Collect passes to the analyzer in "RemoveEntry" mode.
      /// </summary>
      private void btnRemove_Click(object sender, RoutedEventArgs e)
      {
         try
         {
            if (this.lstACL.SelectedItem != null)
            {
               // dynamic defers the ID, AccountName, Scope and Role member lookups to run time, so
               // an item without them throws and lands in the catch below.
               dynamic selectedItem = this.lstACL.SelectedItem;
               string strAccountID = selectedItem.ID;
               AccountID = strAccountID;
               strACLCollectionReportName = "RemoveEntry";
               objProgressUI = new WindowUI();
               objProgressUI.DataCollectorObject = this;
               objProgressUI.lblInfo.Text = "Removing '" + selectedItem.AccountName + "' Entry...";
               objProgressUI.DataCollectorObject = this;
               progressText = objProgressUI.lblInfo;
               DisplayStatus.txtProgress = progressText;
               // Names RemoveEntry rather than Prepare, so the removal path uses RemoveEntry.
               objProgressUI.CallBackMethodName = "RemoveEntry";
               objProgressUI.ShowDialog();
            }
         }
         catch (Exception ex)
         {
            LogService.WriteToLog(strClassName, "btnRemoveAccessEntry_Click", new string[] { ex.Message });
         }
      }

      /// <summary>
      /// Collect in "RemoveEntry" mode logs the removal and reloads the list through its recursive
      /// call; the progress window is then closed here.
      /// </summary>
      public async Task RemoveEntry()
      {
         try
         {
            await this.Collect();
            await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
               if (objProgressUI != null)
               {
                  objProgressUI.Close();
               }
            }));
         }
         catch (Exception ex)
         {
            LogService.WriteToLog(strClassName, "RemoveEntry", new string[] { ex.Message });
         }
      }
      /// <summary>
      /// Only "Assigned" entries can be modified or removed. "Inherited" entries disable both
      /// buttons, and any other Scope value leaves them as they were.
      /// </summary>
      private void lstACL_SelectionChanged(object sender, SelectionChangedEventArgs e)
      {
         try
         {
            if (this.lstACL.SelectedItem != null)
            {
               dynamic selectedItem = this.lstACL.SelectedItem;
               if (selectedItem.Scope == "Assigned")
               {
                  btnModify.IsEnabled = true;
                  btnRemove.IsEnabled = true;
               }
               else if (selectedItem.Scope == "Inherited")
               {
                  btnModify.IsEnabled = false;
                  btnRemove.IsEnabled = false;
               }
               // Stored on every selection so a later remove is logged under this entry's account
               // and role.
               AccountNameforLog = selectedItem.AccountName;
               RoleNameforLog = selectedItem.Role;
            }
         }
         catch (Exception ex)
         {
            LogService.WriteToLog(strClassName, "lstACL_SelectionChanged", new string[] { ex.Message });
         }
      }

      private void btnRefreshEntry_Click(object sender, RoutedEventArgs e)
      {
         try
         {
            grdACL.Visibility = Visibility.Visible;
            strACLCollectionReportName = "AccessControlList";
            // Started without an await; any error thrown inside Collect is logged by Collect's own
            // catch.
            this.Collect();
         }
         catch (Exception ex)
         {
            LogService.WriteToLog(strClassName, "btnRefreshEntry_Click", new string[] { ex.Message });
         }
      }

      /// <summary>
      /// Loads roles in "RolesforModifyOption" mode, then opens the users dialog in modify mode for
      /// the selected entry, then reloads the list.
      /// </summary>
      private void btnModifyEntry_Click(object sender, RoutedEventArgs e)
      {
         try
         {
            objProgressUI = new WindowUI();
            strACLCollectionReportName = "RolesforModifyOption";                 
            objProgressUI.DataCollectorObject = this;
            objProgressUI.lblInfo.Text = "Collecting roles...";
            progressText = objProgressUI.lblInfo;
            DisplayStatus.txtProgress = progressText;
            objProgressUI.CallBackMethodName = "Prepare";
            objProgressUI.ShowDialog();
            ManageACLUsersList objManageACLUsersList = new ManageACLUsersList();
            objManageACLUsersList.Owner = Window.GetWindow(this);
            objManageACLUsersList.lstOfRoles = lstRoles;
            objManageACLUsersList.CollectionTreeViewItem = TreeViewItemCollection;
            // With no selection, objModifyRulesProperties and the log names keep whatever values
            // earlier handlers left in them.
            if (this.lstACL.SelectedItem != null)
            {
               var selectedRole = this.lstACL.SelectedItem;
               string strAccountID = ((dynamic)selectedRole).ID;
               string strPrincipalID = ((dynamic)selectedRole).PrincipalID;
               AccountName = ((dynamic)selectedRole).AccountName;
               AccountID = strAccountID;
               PrincipalID = strPrincipalID;         

               objModifyRulesProperties.AccountName = AccountName;
               objModifyRulesProperties.AccountID = AccountID;
               objModifyRulesProperties.PrincipalID = PrincipalID;

               AccountNameforLog = ((dynamic)selectedRole).AccountName;
               RoleNameforLog = ((dynamic)selectedRole).Role;
            }
            objManageACLUsersList.objModifyRulesProperties = objModifyRulesProperties;
            // Still "RolesforModifyOption" at this point, which the dialog receives as its report
            // name before the mode is reset below.
            objManageACLUsersList.strReportName = strACLCollectionReportName;
            objManageACLUsersList.ACLAccountNameforLog = AccountNameforLog;
            objManageACLUsersList.ACLRoleNameforLog = RoleNameforLog;
           
            objManageACLUsersList.ShowDialog();
            strACLCollectionReportName = "AccessControlList";
            this.Collect();

            Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
               if (objProgressUI != null)
               {
                  objProgressUI.Close();
               }
            }));
         }
         catch (Exception ex)
         {
            LogService.WriteToLog(strClassName, "btnModifyEntry_Click", new string[] { ex.Message });
         }
      }
   }
}
