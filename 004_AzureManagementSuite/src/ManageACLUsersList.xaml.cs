/*
 * Shows a dialog where a role is picked from a combo box and applied to accounts: it either adds
 * access control entries for the accounts ticked in a list or changes the role of one existing
 * entry. The caller fills the role and account collections, sets strReportName and, for a change,
 * objModifyRulesProperties before the window loads, and Window_Loaded then binds them and picks
 * the layout. Apply opens a modal WindowUI progress window that points back at this instance with
 * the callback name "Prepare". Prepare hands the choices to a ManageACL object, awaits its Collect
 * call, and closes both windows. Errors in each handler are logged through LogService under
 * ClassName.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Collections.ObjectModel;
using Azure_Management_Suite_Common;
using Pelvera.Enterprise.Services.Logging;
using System.Resources;

namespace Azure_Management_Suite
{
    /// <summary>
    /// Interaction logic for ManageACLUsersList.xaml
    /// </summary>
    public partial class ManageACLUsersList : Window
    {

        const string ClassName = "ManageACLUsersList";

        /// <summary>
        /// Handed to ManageACL as TreeViewItemCollection in both modes of Prepare.
        /// </summary>
        public SubscriptionsCollection CollectionTreeViewItem;
        /// <summary>
        /// Bound to cboRoles on load, and Prepare reads the chosen entry from that combo box.
        /// </summary>
        public ObservableCollection<ListOfRoles> lstOfRoles = new ObservableCollection<ListOfRoles>();
        /// <summary>
        /// Apply and Prepare read the IsCheckedAccount flag of each row in this collection, not the
        /// list's selection.
        /// </summary>
        public ObservableCollection<ListOfUsersandGroups> lstOfUsersandGroups = new ObservableCollection<ListOfUsersandGroups>();
        /// <summary>
        /// Built up by the Add button and by Prepare, then passed whole to ManageACL in add mode;
        /// nothing here ever clears it.
        /// </summary>
        private ObservableCollection<ListSelectedUsersandGroups> strSelectedUsersandGroups = new ObservableCollection<ListSelectedUsersandGroups>();
        public ManageACLUsersList() => this.InitializeComponent();
        public string AccountId = "";
        public AccessText strProgressText = new AccessText();
        public WindowUI objWindowUI = new WindowUI();
        /// <summary>
        /// The value "RolesforModifyOption" switches the dialog into modify mode, and any other
        /// value means add mode.
        /// </summary>
        public string strReportName = "";
        /// <summary>
        /// Read only in modify mode: AccountName is shown, AccountID and PrincipalID go into the
        /// list item's Tag, and the whole object is passed to ManageACL.
        /// </summary>
        public ModifyRulesProperties objModifyRulesProperties = new ModifyRulesProperties();
        /// <summary>
        /// These two log names are passed on to ManageACL only in modify mode.
        /// </summary>
        public string ACLAccountNameforLog = "";
        public string ACLRoleNameforLog = "";
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            ListViewItem objListViewItem = new ListViewItem();
            try
            {
                // The field starts as an empty collection, so this is false only if a caller
                // assigned null, and then nothing is bound.
                if (lstOfRoles != null)
                {
                    cboRoles.ItemsSource = lstOfRoles;
                    // Modify mode hides the account picker and shows the one fixed account in the
                    // selected-accounts list.
                    if (strReportName == "RolesforModifyOption")
                    {
                        lblUserandGroups.Visibility = Visibility.Collapsed;
                        lstUsersandGroups.Visibility = Visibility.Collapsed;
                        stpUsersandGroups.Visibility = Visibility.Visible;
                        objListViewItem.Content = objModifyRulesProperties.AccountName;
                        // The Tag holds the account ID as key and the principal ID as value, both
                        // converted to strings.
                        KeyValuePair<string, string> kv = new KeyValuePair<string, string>(objModifyRulesProperties.AccountID.ToString(), objModifyRulesProperties.PrincipalID.ToString());
                        objListViewItem.Tag = kv;
                        lstSelectedUsersandGroups.Items.Add(objListViewItem);
                    }
                    else
                    {
                        // WPF refuses to set ItemsSource while the Items collection has entries,
                        // so any items are cleared before binding.
                        lstUsersandGroups.Items.Clear();
                        cboRoles.ItemsSource = lstOfRoles;
                        lstUsersandGroups.ItemsSource = lstOfUsersandGroups;
                    }
                }
            }
            catch (Exception _ex)
            {
                 LogService.WriteToLog(ClassName, "Window_Loaded", new string[] { _ex.Message });
            }
        }

        private void lstOfUsersandGroups_SelectedIndexChanged(object sender, SelectionChangedEventArgs e)
        {

        }

        /// <summary>
        /// The Add button's click. It copies the highlighted rows, not the ticked ones.
        /// </summary>
        private void btnAddSelectedAccounts_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Each highlighted row is appended, so clicking Add twice with the same selection
                // adds the same accounts twice.
                foreach (ListOfUsersandGroups strValues in lstUsersandGroups.SelectedItems)
                {
                    strSelectedUsersandGroups.Add(new ListSelectedUsersandGroups { strSelectedUsersandGroups = strValues.strUsersandGroups, SelectedAccountID = strValues.AccountID, SelectedIconUri = strValues.IconUri });
                }
                if (strSelectedUsersandGroups.Count > 0)
                {
                    btnAdd.IsEnabled = true;
                }
            }
            catch (Exception _ex)
            {
                 LogService.WriteToLog(ClassName, "btnAddSelectedAccounts_Click", new string[] { _ex.Message });
            }
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Close();
            }
            catch (Exception _ex)
            {
                 LogService.WriteToLog(ClassName, "btnCancel_Click", new string[] { _ex.Message });
            }
        }

        private void btnApply_Click(object sender, RoutedEventArgs e)
        {
            bool IsAccountSelected = false;
            try
            {

                // The loop sets the flag if at least one row is ticked; rows that are only
                // highlighted do not count.
                foreach (ListOfUsersandGroups strvalue in lstOfUsersandGroups)
                {
                    if (strvalue.IsCheckedAccount == true)
                    {
                        IsAccountSelected = true;
                    }
                }

                // Add mode needs a ticked account. Modify mode goes on without one because its
                // account is fixed by objModifyRulesProperties.
                if (IsAccountSelected && strReportName != "RolesforModifyOption")
                {
                    // A new progress window is made on every Apply, and the field keeps it so that
                    // Prepare can close it. ShowDialog blocks until it closes.
                    objWindowUI = new WindowUI();
                    objWindowUI.DataCollectorObject = this;
                    objWindowUI.lblProgress.Text = "Adding Access Control Entry...";
                    strProgressText = objWindowUI.lblProgress;
                    DisplayStatus.txtProgress = strProgressText;
                    // This string is the name of this class's Prepare method, so renaming Prepare
                    // must change it in both branches.
                    objWindowUI.CallBackMethodName = "Prepare";
                    objWindowUI.ShowDialog();
                }
                else if (strReportName == "RolesforModifyOption")
                {
                    // This branch matches the one above except for the progress text.
                    objWindowUI = new WindowUI();
                    objWindowUI.DataCollectorObject = this;
                    objWindowUI.lblProgress.Text = "Modifying Role for the selected Access Control Entry...";
                    strProgressText = objWindowUI.lblProgress;
                    DisplayStatus.txtProgress = strProgressText;
                    objWindowUI.CallBackMethodName = "Prepare";
                    objWindowUI.ShowDialog();
                }
                else
                {
                    MessageBox.Show("Select atleast one User/Group, application account.", "SELLETO", System.Windows.MessageBoxButton.OK, MessageBoxImage.Exclamation);
                }
            }
            catch (Exception _ex)
            {
                 LogService.WriteToLog(ClassName, "btnApply_Click", new string[] { _ex.Message });
            }
        }

        /// <summary>
        /// Runs while the progress window is open. With no role chosen, the message box appears and
        /// the progress window is closed, but this dialog stays open.
        /// </summary>
        public async Task Prepare()
        {
            try
            {
                ListOfRoles objListOfRoles = new ListOfRoles();
                // With no role chosen, neither ManageACL operation starts.
                if (cboRoles.SelectedItem != null)
                {
                    // If the selected item is not a ListOfRoles, the "as" cast yields null and
                    // that null is passed on.
                    objListOfRoles = cboRoles.SelectedItem as ListOfRoles;

                    if (strReportName == "RolesforModifyOption")
                    {
                        // Modify mode uses the report name "ModifyEntry" and sends the fixed
                        // entry's properties with the new role.
                        ManageACL objModifyEntry = new ManageACL();
                        objModifyEntry.strACLCollectionReportName = "ModifyEntry";
                        objModifyEntry.objModifyRulesProperties = objModifyRulesProperties;
                        objModifyEntry.objListOfRoles = objListOfRoles;
                        objModifyEntry.AccountNameforLog = this.ACLAccountNameforLog;
                        objModifyEntry.RoleNameforLog = this.ACLRoleNameforLog;
                        objModifyEntry.TreeViewItemCollection = this.CollectionTreeViewItem;
                        await objModifyEntry.Collect();
                    }
                    else
                    {
                        // Add mode uses the report name "AddAccessEntry" and sends the role with
                        // the collected accounts.
                        ManageACL objAddAccessEntry = new ManageACL();
                        objAddAccessEntry.strACLCollectionReportName = "AddAccessEntry";
                        objAddAccessEntry.objListOfRoles = objListOfRoles;
                        objAddAccessEntry.TreeViewItemCollection = this.CollectionTreeViewItem;
                        // Rows already added by the Add button stay in the collection, and the
                        // ticked rows are appended after them, so a row that was both highlighted
                        // and ticked is sent twice.
                        foreach (ListOfUsersandGroups strValues in lstOfUsersandGroups)
                        {
                            if (strValues.IsCheckedAccount == true)
                            {
                                strSelectedUsersandGroups.Add(new ListSelectedUsersandGroups { strSelectedUsersandGroups = strValues.strUsersandGroups, SelectedAccountID = strValues.AccountID, SelectedIconUri = strValues.IconUri, IsCheckedSelectedAccount = strValues.IsCheckedAccount });
                            }
                        }
                        objAddAccessEntry.strSelectedUsersandGroups = strSelectedUsersandGroups;

                        await objAddAccessEntry.Collect();
                    }
                    // This dialog closes only after Collect has finished. The progress window is
                    // then closed through a queued dispatcher call, which ends its ShowDialog in
                    // btnApply_Click.
                    this.Close();

                    // BeginInvoke returns a DispatcherOperation, and awaiting it waits until the
                    // queued close has run on the UI thread.
                    await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        if (objWindowUI != null)
                        {
                            objWindowUI.Close();
                        }
                    }));
                }
                else
                {
                    MessageBox.Show("Select a Role for the user or group account", "SELLETO", MessageBoxButton.OK);
                    if (objWindowUI != null)
                    {
                        objWindowUI.Close();
                    }
                }
            }
            catch (Exception _ex)
            {
                 // The message is logged and shown, and the progress window is closed; this dialog stays open.
                 LogService.WriteToLog(ClassName, "Prepare", new string[] { _ex.Message });
                 // The exception text is added to the shown message; for example, a failure in
                 // Collect shows "Unable to complete the operation. " followed by that message.
                 MessageBox.Show("Unable to complete the operation. " + _ex.Message, "SELLETO", MessageBoxButton.OK, MessageBoxImage.Error);
                 if (objWindowUI != null)
                 {
                     objWindowUI.Close();
                 }
            }
        }

    }
}
