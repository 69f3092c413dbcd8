/*
 * Lets the user set up three groups of settings (tenants, the back-end database and the e-mail
 * sender), shows one panel at a time as the left-hand list changes, and saves the choices when OK
 * is pressed. Window_Loaded fills every panel: tenants from TenantDetails.xml, the database choice
 * from SQLServerDetails.xml plus stored profile passwords, and the SMTP fields from
 * Common.GetPreviousSettings. The add and edit handlers open Add_Tenant modally and then read the
 * entered tenant from the static TenantReport properties. On OK the e-mail fields are validated
 * and stored first, then the database choice is written through
 * mGlob.CheckandCreateDatabaseSettings, and last the selected tenant is copied into TenantReport
 * and Common. Most results travel through static fields on Common and TenantReport rather than
 * return values, so other windows see whatever the last successful step assigned.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Data;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;

using Pelvera.Windows.Application.UI;
using Pelvera.Enterprise.Services.Logging;

using Azure_Management_Suite_Common;
using MessageBox = System.Windows.MessageBox;

namespace Azure_Management_Suite
{
    /// <summary>
    /// Interaction logic for ConfigurationSettings.xaml
    /// </summary>
    public partial class ConfigurationSettings : Window
    {
        private ProcessStatusUpdater objProcessStatusUpdater = new ProcessStatusUpdater(false);

        /// <summary>
        /// Backing collection for lstConnections, one ListSettingsItem per configured tenant; it is
        /// bound once in the constructor, so adding to or removing from it updates the list on
        /// screen.
        /// </summary>
        ObservableCollection<ListSettingsItem> lstItemsConnectionPP = new ObservableCollection<ListSettingsItem>();
        /// <summary>
        /// Entries for the settings pages; each Name must equal a string tested in
        /// lstSettings_SelectionChanged, and their order fixes the indexes that
        /// btnConfigureOk_Click selects (0 for tenants, 2 for e-mail).
        /// </summary>
        public ObservableCollection<SettingsItem> lstItems = new ObservableCollection<SettingsItem>();
        /// <summary>
        /// Static, so the value outlives a single window and is shared by every instance in the
        /// process; lstConnections_SelectionChanged stores it and LoadConnections reselects it the
        /// next time the window loads.
        /// </summary>
        private static int currentIndex;

        public ConfigurationSettings()
        {
            InitializeComponent();
            lstConnections.ItemsSource = lstItemsConnectionPP;
            // The order of these three Add calls defines the list indexes: Tenant Settings is 0,
            // Database Settings is 1 and Email Settings is 2.
            lstItems.Add(new SettingsItem() { Text = "Tenant Settings", Name = "TenantSettings" });
            lstItems.Add(new SettingsItem() { Text = "Database Settings", Name = "DatabaseSettings" });
            lstItems.Add(new SettingsItem() { Text = "Email Settings", Name = "EmailSettings" });
            lstSettings.ItemsSource = null;
            lstSettings.ItemsSource = lstItems;
            // Edit and Delete stay disabled until lstConnections_SelectionChanged sees a selected
            // tenant.
            editConnection.IsEnabled = false;
            deletetenant.IsEnabled = false;
        }

        private bool ValidateEmailSettings()
        {
            string sSMTPServerName, sSenderAddress;
            bool bIsValid = false;
            try
            {
                sSMTPServerName = txtSMTPServerName.Text;
                sSenderAddress = txtSenderAddess.Text;
                // Both fields empty is accepted without storing anything, so e-mail settings are
                // optional.
                if (string.IsNullOrEmpty(sSMTPServerName) && string.IsNullOrEmpty(sSenderAddress))
                {
                    bIsValid = true;
                }
                else if (!string.IsNullOrEmpty(sSMTPServerName))
                {
                    if (!string.IsNullOrEmpty(sSenderAddress))
                    {
                        if (IsValidEmail(sSenderAddress))
                        {
                            // The settings are stored here, inside validation;
                            // btnConfigureOk_Click relies on this call as its only save of the
                            // e-mail values.
                            Common.StoreConfigSettings(sSMTPServerName, sSenderAddress);
                            bIsValid = true;
                        }
                        else
                        {
                            MessageBox.Show("Enter a valid From address in someone@example.com format.", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                        }
                    }
                    else
                    {
                        MessageBox.Show("Enter value for 'From Address'.", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                    }
                }
                else
                {
                    MessageBox.Show("Enter SMTP server name.", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ConfigurationSettings", "ValidateEmailSettings", new string[] { ex.Message });
            }

            return bIsValid;
        }

        private bool IsValidEmail(string sEmail)
        {
            bool bValid = false;
            if (!string.IsNullOrEmpty(sEmail))
            {
                sEmail = sEmail.Trim();
                if (!sEmail.Contains("@"))
                    return false;
                if (sEmail.StartsWith("."))
                    return false;
                if (sEmail.EndsWith("."))
                    return false;
                if (sEmail.Contains(".."))
                    return false;
                if (sEmail.StartsWith("@"))
                    return false;
                if (sEmail.EndsWith("@"))
                    return false;

                // The '@' checks above guarantee at least two parts, so addr[1] always exists; an
                // upper bound above 1 means more than one '@' and is rejected.
                string[] addr = sEmail.Split(new char[] { '@' });
                if (addr.GetUpperBound(0) > 1)
                    return false;
                // The part after the '@' must contain a dot, so "a@localhost" is rejected.
                if (!addr[1].Contains("."))
                    return false;
                if (addr[1].StartsWith("-"))
                    return false;
                if (addr[0].EndsWith("."))
                    return false;

                return true;
            }

            // Reached only for null or empty input, where bValid is still false.
            return bValid;
        }

        /// <summary>
        /// Handles the database panel. With SQL Server chosen it requires a server name, and with
        /// SQL authentication also a user name and password, then checks the server with
        /// Common.CheckSQLExistence. Only after that check succeeds are SQLServerDetails.xml and
        /// the Common fields updated, so a failed check leaves both untouched. The result is true
        /// only on the SQL Server path after a successful check; any exception is logged and gives
        /// false.
        /// </summary>
        public bool ValidateSQLSettings()
        {
            string sSQLServerName = "";
            string sSQLUserName = "";
            bool sWindowsAuth = false;
            bool sIsSingleDB = false;
            string sSQLPassword = "";
            string sSQLException = "";
            string sSettingsPath = "";
            bool bRetVal = false;

            try
            {
                string fldrpath = "Settings";
                // The same settings file is read back by LoadSQLSettings when the window loads.
                sSettingsPath = Path.Combine(Product.CurrentPath(fldrpath, true), "SQLServerDetails.xml");
                if (SQLServer.IsChecked == true)
                {
                    sSQLServerName = txtSQLDBName.Text.Trim();

                    sSQLUserName = cmbUserNames.Text.Trim();
                    sSQLPassword = pwdSQLServer.Password;
                    // XDatabase checked means a single database; the flag goes to both the XML
                    // file and Common.SQLDatabaseCreated.
                    if (XDatabase.IsChecked == true)
                    {
                        sIsSingleDB = true;
                    }
                    else
                    {
                        sIsSingleDB = false;
                    }

                    if (!string.IsNullOrEmpty(sSQLServerName))
                    {
                        // NEWSQLAuthentication selects SQL authentication, which needs a user name
                        // and password; otherwise Windows authentication is used and those fields
                        // are not checked.
                        if (NEWSQLAuthentication.IsChecked == true)
                        {
                            if (!string.IsNullOrEmpty(sSQLUserName))
                            {
                                if (!string.IsNullOrEmpty(sSQLPassword))
                                {
                                    // Authentication false represents SQL Authentication
                                    sWindowsAuth = false;

                                    // On failure the reason comes back through sSQLException and
                                    // is shown to the user unchanged.
                                    if (Common.CheckSQLExistence(sSQLServerName, "ARKWEAzure", Common.AuthenticationMode.SQLAuthentication, sSQLUserName, sSQLPassword, ref sSQLException))
                                    {
                                        // Written before the Common fields change, so if this call
                                        // throws, the catch returns false with Common still
                                        // holding its earlier values.
                                        mGlob.CheckandCreateDatabaseSettings(sSettingsPath, "SQL", sWindowsAuth, sSQLServerName, sSQLUserName, sIsSingleDB);

                                        // to update selected profile details (selected user name and password) along with clients in user profiles list
                                        ProfileManagement.AddProfile(sSQLUserName, sSQLPassword);

                                        // These static fields are what other code reads as the
                                        // active connection, so they change only once the server
                                        // check has passed.
                                        Common.BackEndDatabase = Common.DatabaseOption.SQL;
                                        Common.SQLServerName = sSQLServerName;
                                        Common.SQLServerUserName = sSQLUserName;
                                        Common.SQLServerUserPassword = sSQLPassword;
                                        Common.CurrentAuthMode = Common.AuthenticationMode.SQLAuthentication;

                                        if (XDatabase.IsChecked == true)
                                        {
                                            Common.SQLDatabaseCreated = Common.SQLDatabaseCreation.SingleDB;
                                        }
                                        else
                                        {
                                            Common.SQLDatabaseCreated = Common.SQLDatabaseCreation.MultipleDB;
                                        }

                                        bRetVal = true;
                                    }
                                    else
                                    {
                                        MessageBox.Show(sSQLException, "SELLETO", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                                    }
                                }
                                else
                                {
                                    MessageBox.Show("For SQL authentication, password should not be empty.", "Invalid", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                                }
                            }
                            else
                            {
                                MessageBox.Show("For SQL authentication, User Name should not be empty.", "Invalid", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                            }
                        }
                        else
                        {
                            // true corresponds to Windows authentication
                            sWindowsAuth = true;

                            // On this Windows authentication path the typed user name and password
                            // are still passed along, but Common.SQLServerUserName and
                            // Common.SQLServerUserPassword are left unchanged.
                            if (Common.CheckSQLExistence(sSQLServerName, "ARKWEAzure", Common.AuthenticationMode.WindowsAuthentication, sSQLUserName, sSQLPassword, ref sSQLException))
                            {
                                mGlob.CheckandCreateDatabaseSettings(sSettingsPath, "SQL", sWindowsAuth, sSQLServerName, sSQLUserName, sIsSingleDB);

                                Common.BackEndDatabase = Common.DatabaseOption.SQL;
                                Common.SQLServerName = sSQLServerName;
                                Common.CurrentAuthMode = Common.AuthenticationMode.WindowsAuthentication;

                                if (XDatabase.IsChecked == true)
                                {
                                    Common.SQLDatabaseCreated = Common.SQLDatabaseCreation.SingleDB;
                                }
                                else
                                {
                                    Common.SQLDatabaseCreated = Common.SQLDatabaseCreation.MultipleDB;
                                }

                                bRetVal = true;
                            }
                            else
                            {
                                MessageBox.Show(sSQLException, "SELLETO", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                            }
                        }
                    }
                    else
                    {
                        MessageBox.Show("Enter SQL server name.", "Invalid", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                    }
                }
                else
                {
                    // SQLite database
                    mGlob.CheckandCreateDatabaseSettings(sSettingsPath, "SQLite", sWindowsAuth, sSQLServerName, sSQLUserName, sIsSingleDB);
                    // The SQLite write on the line above uses the initial values (empty server and
                    // user names, both flags false); bRetVal stays false on this path.
                    Common.BackEndDatabase = Common.DatabaseOption.SQLite;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("Configuration-Settings", "ValidateSQLSettings", new string[] { ex.Message });
                bRetVal = false;
            }

            return bRetVal;
        }

        /// <summary>
        /// Validates the panels in a fixed order (e-mail, database, tenant), and any failure
        /// returns early so the window stays open on the page that needs attention. DialogResult
        /// becomes true only after all three steps pass. An exception is logged and the window
        /// still closes through the Close call after the catch, without DialogResult having been
        /// set to true.
        /// </summary>
        private void btnConfigureOk_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (!ValidateEmailSettings())
                {
                    // Index 2 is the Email Settings entry; changing the selection runs
                    // lstSettings_SelectionChanged, which shows the e-mail panel.
                    lstSettings.SelectedIndex = 2;
                    lblHeader.Content = "E-Mail Settings";
                    txtHeaderInfo.Text = "Specify the SMTP Server name and Sender (From) e-mail address to send the generated reports through e-mail.";
                    return;
                }

                // The SQLite choice still records the server, user and option values shown in the
                // SQL Server panel, so LoadSQLSettings can restore them into the controls next
                // time.
                if (SQLITE.IsChecked == true)
                {
                    string sSQLiteServerName = "";
                    string sSQLiteUserName = "";
                    bool bSQLiteWindowsAuth = false;
                    bool bSQLiteIsSingleDB = false;
                    string sSQLiteSettingsPath = "";

                    sSQLiteServerName = txtSQLDBName.Text.Trim();
                    sSQLiteUserName = cmbUserNames.Text.Trim();
                    string sSQLitePassword = pwdSQLServer.Password;

                    if (XDatabase.IsChecked == true)
                    {
                        bSQLiteIsSingleDB = true;
                    }
                    else
                    {
                        bSQLiteIsSingleDB = false;
                    }

                    // SQL authentication selected is stored as false for Windows authentication,
                    // and otherwise true.
                    if (NEWSQLAuthentication.IsChecked == true)
                    {
                        bSQLiteWindowsAuth = false;
                    }
                    else
                    {
                        bSQLiteWindowsAuth = true;
                    }

                    Common.BackEndDatabase = Common.DatabaseOption.SQLite;
                    string fldrpath = "Settings";
                    sSQLiteSettingsPath = Path.Combine(Product.CurrentPath(fldrpath, true), "SQLServerDetails.xml");

                    // store the database settings in XML file
                    mGlob.CheckandCreateDatabaseSettings(sSQLiteSettingsPath, "SQLite", bSQLiteWindowsAuth, sSQLiteServerName, sSQLiteUserName, bSQLiteIsSingleDB);
                }
                else
                {
                    // With neither radio button checked, no database settings are written and the
                    // code goes straight to the tenant step.
                    if (SQLServer.IsChecked == true)
                    {
                        Common.BackEndDatabase = Common.DatabaseOption.SQL;
                        // The SQL Server settings are saved only through ValidateSQLSettings; a
                        // false result keeps the window open.
                        if (!ValidateSQLSettings())
                        {
                            return;
                        }
                    }
                }

                // The selected tenant becomes the active one for reporting. new Uri throws for a
                // stored redirect URI that is not absolute; the catch logs it and the window
                // closes without DialogResult set to true.
                if (lstConnections.SelectedItem != null)
                {
                    // The items always come from lstItemsConnectionPP, so the as cast yields a
                    // ListSettingsItem here.
                    var settingFileName = lstConnections.SelectedItem as ListSettingsItem;
                    TenantReport.ClientId = settingFileName.ClientID;
                    TenantReport.TenantName = settingFileName.TenantName;
                    TenantReport.NativeRedirectUri = new Uri(settingFileName.redirectURI);
                    TenantReport.UserName = settingFileName.UserName;
                    TenantReport.ClientSecret = settingFileName.ClientSecret;

                    Common.TenantName = settingFileName.TenantName;
                    Common.TenantUserName = settingFileName.UserName;
                    Common.ClientID = settingFileName.ClientID;
                }
                else
                {
                    // Only an empty tenant list blocks OK; with tenants present but none selected,
                    // the dialog is still accepted and the current TenantReport values are kept.
                    if (lstConnections.Items.Count <= 0)
                    {
                        MessageBox.Show("Add a tenant to generate the report", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Information);
                        // Index 0 is the Tenant Settings page, so the user lands where Add is
                        // available.
                        lstSettings.SelectedIndex = 0;
                        return;
                    }
                }

                this.DialogResult = true;
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("Configuration Settings", "btnConfigureOk_Click", new string[] { ex.Message });
            }

            // Runs after both success and a caught exception, so the window closes in either case
            // once the early returns are passed.
            this.Close();
        }

        private void btnConfigureCancel_Click(object sender, RoutedEventArgs e)
        {
            // A false DialogResult tells the caller of ShowDialog that nothing was accepted;
            // nothing on this window is saved.
            this.DialogResult = false;
            this.Close();
        }

        /// <summary>
        /// Opens Add_Tenant modally and, if it is accepted, reads the new tenant from TenantReport.
        /// A tenant with the same user name and tenant name as an existing entry is rejected before
        /// anything is saved. Otherwise the item is added to the list and then appended to
        /// TenantDetails.xml.
        /// </summary>
        private void btnAdd_Click(object sender, RoutedEventArgs e)
        {
            string connectionFile = "";
            try
            {
                Add_Tenant objuserconfig = new Add_Tenant();
                objuserconfig.Owner = System.Windows.Application.Current.MainWindow;
                objuserconfig.Title = "Add tenant";
                objuserconfig.ShowDialog();
                if (objuserconfig.DialogResult == true)
                {
                    string sPath = "Settings";
                    connectionFile = Path.Combine(Product.CurrentPath(sPath, true), "TenantDetails.xml");
                    // With an empty list there is nothing to compare against, so the first tenant
                    // is added without the duplicate check.
                    if (lstConnections.Items.Count == 0)
                    {
                        lstItemsConnectionPP.Add(new ListSettingsItem { TenantName = TenantReport.TenantName, ClientID = TenantReport.ClientId, redirectURI = TenantReport.NativeRedirectUri.AbsoluteUri, UserName = TenantReport.UserName, ClientSecret = TenantReport.ClientSecret, Status = "Connected" });
                    }
                    else
                    {
                        int iConnectionCount = lstConnections.Items.Count;
                        for (int i = 0; i < iConnectionCount; i++)
                        {
                            // Duplicates are matched on the user name and tenant name pair only;
                            // the client ID and redirect URI are not compared.
                            if (TenantReport.UserName == lstItemsConnectionPP[i].UserName && TenantReport.TenantName == lstItemsConnectionPP[i].TenantName)
                            {
                                MessageBox.Show("This tenant is already configured.", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Information);
                                // Returning here skips the XML write below, so the file is left
                                // unchanged for a duplicate.
                                return;
                            }
                        }

                        lstItemsConnectionPP.Add(new ListSettingsItem { TenantName = TenantReport.TenantName, ClientID = TenantReport.ClientId, redirectURI = TenantReport.NativeRedirectUri.AbsoluteUri, UserName = TenantReport.UserName, ClientSecret = TenantReport.ClientSecret, Status = "Connected" });

                        lstConnections.ItemsSource = lstItemsConnectionPP;
                    }

                    // The list item keeps AbsoluteUri while this write passes
                    // NativeRedirectUri.ToString(); for an ordinary URL the two strings are the
                    // same.
                    mGlob.CheckandCreateTenantSettings(connectionFile, TenantReport.TenantName, TenantReport.UserName, TenantReport.ClientId, TenantReport.NativeRedirectUri.ToString(), TenantReport.ClientSecret);
                    if (lstItemsConnectionPP.Count > 0)
                    {
                        // Setting the index fires lstConnections_SelectionChanged, which enables
                        // Edit and Delete and records the index in currentIndex.
                        lstConnections.SelectedIndex = 0;
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ConfigurationSettings", "btnAdd_Click", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// Prefills Add_Tenant with the selected tenant's client ID, name, redirect URI and secret,
        /// and disables the name box. After the dialog is accepted, the values read from
        /// TenantReport are compared with every list entry. A match on all four of user name,
        /// tenant name, client ID and redirect URI is reported as already configured, and otherwise
        /// a new ListSettingsItem is added to the list.
        /// </summary>
        private void editConnection_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (lstConnections.SelectedItem != null)
                {
                    var SelectedListBoxItem = lstConnections.SelectedItem as ListSettingsItem;
                    Add_Tenant UserConFig = new Add_Tenant();
                    UserConFig.Owner = this;
                    UserConFig.txtTenantName.IsEnabled = false;
                    UserConFig.txtClientID.Text = SelectedListBoxItem.ClientID;
                    UserConFig.txtTenantName.Text = SelectedListBoxItem.TenantName;
                    UserConFig.txtReturnURI.Text = SelectedListBoxItem.redirectURI;
                    UserConFig.txtClientSecret.Password = SelectedListBoxItem.ClientSecret;
                    UserConFig.Title = "Edit tenant";
                    UserConFig.txtHeader.Text = "Edit Tenant Name, Native Client application Id and Redirect URL of the Client application.";
                    UserConFig.ShowDialog();

                    if (UserConFig.DialogResult == true)
                    {
                        int ConnectionCount = lstConnections.Items.Count;
                        for (int i = 0; i < ConnectionCount; i++)
                        {
                            // All four fields must match for the entry to count as already
                            // configured, so changing any one of them passes this test.
                            if (TenantReport.UserName == lstItemsConnectionPP[i].UserName && TenantReport.TenantName == lstItemsConnectionPP[i].TenantName && TenantReport.ClientId == lstItemsConnectionPP[i].ClientID && TenantReport.NativeRedirectUri.AbsoluteUri == lstItemsConnectionPP[i].redirectURI)
                            {
                                MessageBox.Show("This tenant is already configured.", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Information);
                                return;
                            }
                            else
                            {
                                // The loop reaches this line once for each non-matching row, and
                                // this Any check on tenant name, client ID and redirect URI keeps
                                // the same values from being added more than once.
                                if (!lstItemsConnectionPP.Any(p => p.TenantName == TenantReport.TenantName && p.ClientID == TenantReport.ClientId && p.redirectURI == TenantReport.NativeRedirectUri.AbsoluteUri))
                                    lstItemsConnectionPP.Add(new ListSettingsItem { TenantName = TenantReport.TenantName, ClientID = TenantReport.ClientId, redirectURI = TenantReport.NativeRedirectUri.AbsoluteUri, UserName = TenantReport.UserName, ClientSecret = TenantReport.ClientSecret, Status = "Connected" });
                            }
                        }
                        lstConnections.ItemsSource = lstItemsConnectionPP;
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ConfigurationSettings", "editConnection_Click", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// After a Yes confirmation, removes the selected tenant from the list, then from
        /// TenantDetails.xml by tenant name, user name, client ID and redirect URI, and finally
        /// deletes its token file. The steps run in that order, so if the XML removal throws, the
        /// list entry is already gone, the token file is kept and the error is logged.
        /// </summary>
        private void deletetenant_Click(object sender, RoutedEventArgs e)
        {
            string connectionFile = "";
            string sPath = "";
            string tokenFile = "";
            try
            {
                ListSettingsItem selected = lstConnections.SelectedItem as ListSettingsItem;
                sPath = "Settings";
                connectionFile = Path.Combine(Product.CurrentPath(sPath, true), "TenantDetails.xml");
                if (selected != null)
                {
                    MessageBoxResult result;
                    result = MessageBox.Show("Are you sure you want to delete the tenant details?", "SELLETO", MessageBoxButton.YesNo, MessageBoxImage.Exclamation);
                    if (result == MessageBoxResult.Yes)
                    {
                        lstItemsConnectionPP.Remove(selected);
                        mGlob.DeleteTenantSettingsXMLFile(connectionFile, selected.TenantName, selected.UserName, selected.ClientID, selected.redirectURI.ToString());

                        // Delete the token file of removed connection
                        tokenFile = Product.CurrentPath("Token", true) + "\\" + selected.TenantName + ".dat";
                        // The token file is named only after the tenant name, under the Token
                        // folder; a missing file is skipped quietly.
                        if (File.Exists(tokenFile))
                        {
                            File.Delete(tokenFile);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ConfigurationSettings", "deletetenant_Click", new string[] { ex.Message });
            }
        }

        private void btnRemove_Click(object sender, RoutedEventArgs e)
        {
        }

        private void lstConnections_MouseDoubleClick(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Collapses all three panels and then shows the one whose Name matches the selected entry,
        /// updating the header text to match. Any unknown name falls back to the tenant panel. If
        /// nothing is selected, the cast yields null and item.Name throws; the catch logs it and
        /// all three panels stay collapsed.
        /// </summary>
        private void lstSettings_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                SettingsItem item = (SettingsItem)lstSettings.SelectedItem;
                grdTenant.Visibility = Visibility.Collapsed;
                grdSQLServer.Visibility = Visibility.Collapsed;
                EmailSettings.Visibility = Visibility.Collapsed;

                if (item.Name == "DatabaseSettings")
                {
                    grdSQLServer.Visibility = Visibility.Visible;
                    lblHeader.Content = "Database Settings";
                    txtHeaderInfo.Text = "Select an option for storing the application data either in MS Access or SQL server. If you choose SQL server, enter a SQL server and the user credential having sufficient privileges to connect, create and delete database in the specified SQL server.";
                }
                else if (item.Name == "TenantSettings")
                {
                    grdTenant.Visibility = Visibility.Visible;
                    lblHeader.Content = "Tenant Settings";
                    txtHeaderInfo.Text = "Use Tenant Settings to setup tenants for use within the application. Click 'Add' button to add a new tenant. Select the tenant name in the list to Edit/Delete a tenant.";
                }
                else if (item.Name == "EmailSettings")
                {
                    EmailSettings.Visibility = Visibility.Visible;
                    lblHeader.Content = "E-Mail Settings";
                    txtHeaderInfo.Text = "Specify the SMTP Server name and Sender (From) e-mail address to send the generated reports through e-mail.";
                }
                else
                {
                    grdTenant.Visibility = Visibility.Visible;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ConfigurationSettings", "lstSettings_SelectionChanged", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// The SQL Server details are enabled only when SQL Server is chosen. Windows
        /// authentication also disables the credentials grid, while with SQL authentication checked
        /// the grid keeps its current state.
        /// </summary>
        private void SQLServer_Checked(object sender, RoutedEventArgs e)
        {
            if (SQLITE.IsChecked == true)
            {
                grdSQLServerDetails.IsEnabled = false;
            }
            else if (SQLServer.IsChecked == true)
            {
                grdSQLServerDetails.IsEnabled = true;
                if (WindowsAuthentication.IsChecked == true)
                {
                    grdAuthentication.IsEnabled = false;
                }
            }
        }

        /// <summary>
        /// The order of these calls matters. SQLITE is checked first as the default, and
        /// LoadSQLSettings may then switch it to SQL Server. LoadUserCreatedProfiles must come
        /// after LoadSQLSettings because it uses the Common.SQLServerUserName value read from the
        /// file. If the settings file is missing, the profile list uses whatever that field already
        /// held.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            string sSMTPServerName = "";
            string sFromAddress = "";

            try
            {
                // Selecting index 0 runs lstSettings_SelectionChanged, so the Tenant Settings
                // panel is the first one shown.
                lstSettings.SelectedIndex = 0;
                SQLITE.IsChecked = true;
                LoadConnections();
                LoadSQLSettings();
                LoadUserCreatedProfiles(Common.SQLServerUserName);

                Common.GetPreviousSettings(ref sSMTPServerName, ref sFromAddress);
                txtSMTPServerName.Text = sSMTPServerName;
                txtSenderAddess.Text = sFromAddress;
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ConfigurationSettings", "Window_Loaded", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// Enables the credentials grid only for SQL authentication; with neither option checked
        /// the grid is left unchanged.
        /// </summary>
        private void WindowsAuthentication_Click(object sender, RoutedEventArgs e)
        {
            if (WindowsAuthentication.IsChecked == true)
            {
                grdAuthentication.IsEnabled = false;
            }
            else if (NEWSQLAuthentication.IsChecked == true)
            {
                grdAuthentication.IsEnabled = true;
            }
        }

        /// <summary>
        /// Wraps a value in single quotes and doubles each embedded quote, the form
        /// DataTable.Select expects for string literals. The Replace call starts at position 1 and
        /// uses a count of -1, so every quote is replaced with a binary comparison. Example: O'Neil
        /// becomes 'O''Neil', and an empty string becomes ''.
        /// </summary>
        public string Quotes(string Data)
        {
            // Create 'Quote'
            string text = "'" + Microsoft.VisualBasic.Strings.Replace(Data, "'", "''", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);
            // Set 'Quote'
            return text + "'";
        }

        /// <summary>
        /// Restores the database panel from SQLServerDetails.xml, reading every row of its
        /// "Database Details" table whose DATABASE value is not empty. A row with "SQL" selects SQL
        /// Server, and any other value selects SQLite, but both branches restore the server name,
        /// user name, authentication mode and database option. The password is never read from the
        /// XML; it comes from ProfileManagement for the stored user name. With several rows, each
        /// one overwrites the controls, so the last row wins. A missing file selects SQLite.
        /// </summary>
        private void LoadSQLSettings()
        {
            DataSet dsProfile;
            string sSettingspath, sSQLDBPath;
            DataRow[] sProfileDetails;
            string strDBType, iswindowsAuthentication, IsSingleCRMDB, isDBDedicated;
            try
            {

                string strXmlSettingsFolder = Product.CurrentPath("Settings", true);
                sSQLDBPath = Path.Combine(strXmlSettingsFolder, "SQLServerDetails.xml");
                if (File.Exists(sSQLDBPath))
                {
                    dsProfile = new DataSet("DATABASEPROFILE");
                    dsProfile.ReadXml(sSQLDBPath);
                    // Square brackets quote the column name, and Quotes("") turns the filter into
                    // [DATABASE]<>'', which drops rows with an empty DATABASE value.
                    sProfileDetails = dsProfile.Tables["Database Details"].Select("[DATABASE]<>" + Quotes(""));

                    foreach (DataRow dr in sProfileDetails)
                    {
                        if (dr["DATABASE"].ToString() == "SQL")
                        {
                            SQLServer.IsChecked = true;
                            iswindowsAuthentication = dr["Iswindows"].ToString();

                            // Only the exact text "False" means SQL authentication; any other
                            // value, including an empty one, is treated as Windows authentication.
                            if (iswindowsAuthentication == "False")
                            {
                                NEWSQLAuthentication.IsChecked = true;
                                Common.CurrentAuthMode = Common.AuthenticationMode.SQLAuthentication;
                                // This branch also enables or disables the credentials grid, while
                                // the SQLite branch below leaves it as it is.
                                grdAuthentication.IsEnabled = true;
                            }
                            else
                            {
                                WindowsAuthentication.IsChecked = true;
                                Common.CurrentAuthMode = Common.AuthenticationMode.WindowsAuthentication;
                                grdAuthentication.IsEnabled = false;
                            }

                            Common.SQLServerName = dr["SQLServerName"].ToString();
                            Common.SQLServerUserName = dr["SQLServerUserName"].ToString();
                            Common.SQLServerUserPassword = ProfileManagement.GetPasswordForProfile(Common.SQLServerUserName);

                            txtSQLDBName.Text = Common.SQLServerName;
                            cmbUserNames.Text = Common.SQLServerUserName;
                            pwdSQLServer.Password = Common.SQLServerUserPassword;

                            IsSingleCRMDB = dr["IsSingleDatabaseSupported"].ToString();

                            // Only the exact text "False" selects XNew and the multiple-database
                            // mode; any other value selects a single database.
                            if (IsSingleCRMDB == "False")  // Create a New Database
                            {
                                XNew.IsChecked = true;
                                Common.SQLDatabaseCreated = Common.SQLDatabaseCreation.MultipleDB;
                            }
                            else  // Have a Single Database
                            {
                                XDatabase.IsChecked = true;
                                Common.SQLDatabaseCreated = Common.SQLDatabaseCreation.SingleDB;
                            }
                        }
                        else
                        {
                            SQLITE.IsChecked = true;
                            Common.BackEndDatabase = Common.DatabaseOption.SQLite;

                            // The same Iswindows column decides the authentication radio button
                            // here, with the same exact-"False" test.
                            isDBDedicated = dr["Iswindows"].ToString();

                            if (isDBDedicated == "False")
                            {
                                NEWSQLAuthentication.IsChecked = true;
                                Common.CurrentAuthMode = Common.AuthenticationMode.SQLAuthentication;
                            }
                            else
                            {
                                WindowsAuthentication.IsChecked = true;
                                Common.CurrentAuthMode = Common.AuthenticationMode.WindowsAuthentication;
                            }

                            Common.SQLServerName = dr["SQLServerName"].ToString();
                            Common.SQLServerUserName = dr["SQLServerUserName"].ToString();
                            Common.SQLServerUserPassword = ProfileManagement.GetPasswordForProfile(Common.SQLServerUserName);

                            txtSQLDBName.Text = Common.SQLServerName;
                            cmbUserNames.Text = Common.SQLServerUserName;
                            pwdSQLServer.Password = Common.SQLServerUserPassword;

                            IsSingleCRMDB = dr["IsSingleDatabaseSupported"].ToString();
                            if (IsSingleCRMDB == "False")  // Create a New Database
                            {
                                XNew.IsChecked = true;
                                Common.SQLDatabaseCreated = Common.SQLDatabaseCreation.MultipleDB;
                            }
                            else  // Have a Single Database
                            {
                                XDatabase.IsChecked = true;
                                Common.SQLDatabaseCreated = Common.SQLDatabaseCreation.SingleDB;
                            }
                        }
                    }
                }
                else
                {
                    SQLITE.IsChecked = true;
                    Common.BackEndDatabase = Common.DatabaseOption.SQLite;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ConfigurationSettings", "LoadSQLSettings", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// Binds the user-name combo to the profile names from ProfileManagement.GetProfile, tries
        /// to make sure sProfile is among the entries, and then selects it. IndexOf returns -1 when
        /// the name is absent, and assigning -1 to SelectedIndex clears the selection. A successful
        /// selection runs cmbUserNames_SelectionChanged, which fills the password box for that
        /// profile.
        /// </summary>
        private void LoadUserCreatedProfiles(string sProfile)
        {
            int index = 0;
            string[] sUserProfile = null;

            try
            {
                cmbUserNames.Items.Clear();

                sUserProfile = ProfileManagement.GetProfile();

                cmbUserNames.ItemsSource = sUserProfile;

                if (cmbUserNames.Items.Count > 0)
                {
                    index = cmbUserNames.Items.IndexOf(sProfile);
                    // A blank name is not added when profiles already exist, so no empty entry
                    // appears next to real ones.
                    if (index == -1 && !string.IsNullOrWhiteSpace(sProfile))
                    {
                        cmbUserNames.Items.Add(sProfile);
                    }
                }
                else
                {
                    cmbUserNames.Items.Add(sProfile);
                }

                if (cmbUserNames.Items.Count > 0)
                {
                    int SelectedIndex = 0;
                    SelectedIndex = cmbUserNames.Items.IndexOf(sProfile);
                    cmbUserNames.SelectedIndex = SelectedIndex;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ConfigurationSettings", "LoadUserCreatedProfiles", new string[] { ex.Message });
            }
        }

        private void XDatabase_Checked(object sender, SelectionChangedEventArgs e)
        {
        }

        /// <summary>
        /// Remembers the selected index in the static currentIndex and enables Edit and Delete.
        /// Clearing the selection changes neither the index nor the buttons.
        /// </summary>
        private void lstConnections_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                if (lstConnections.SelectedItem != null)
                {
                    currentIndex = lstConnections.SelectedIndex;
                    editConnection.IsEnabled = true;
                    deletetenant.IsEnabled = true;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ConfigurationSettings", "lstConnections_SelectionChanged", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// Fills lstItemsConnectionPP from the "Tenant Details" table of TenantDetails.xml, one
        /// item per row, each marked "Connected". A missing file returns at once, leaving the list
        /// empty. The finally block disposes the DataSet on that early return as well.
        /// </summary>
        private void LoadConnections()
        {
            string fn = "";
            DataSet dsTAProfile = new DataSet("TENANTPROFILE");
            try
            {
                // to read the application profile from Xml file
                fn = Path.Combine(Product.CurrentPath("Settings", true), "TenantDetails.xml");

                if (!File.Exists(fn))
                {
                    return;
                }

                dsTAProfile.ReadXml(fn);
                if (dsTAProfile.Tables.Count > 0)
                {
                    foreach (DataRow dr in dsTAProfile.Tables["Tenant Details"].Rows)
                    {
                        // Files without a ClientSecret column still load, and the secret becomes
                        // an empty string.
                        lstItemsConnectionPP.Add(new ListSettingsItem { TenantName = dr["TenantName"].ToString(), ClientID = dr["ClientID"].ToString(), redirectURI = dr["ReDirectURL"].ToString(), UserName = dr["UserName"].ToString(), ClientSecret = dr.Table.Columns.Contains("ClientSecret") ? dr["ClientSecret"].ToString() : "", Status = "Connected" });
                    }

                    if (lstItemsConnectionPP.Count > 0)
                    {
                        // Reselects the index from the last selection made in this process, which
                        // starts at 0; the assignment fires lstConnections_SelectionChanged, which
                        // enables Edit and Delete.
                        lstConnections.SelectedIndex = currentIndex;
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ConfigurationSettings", "ReadTenantSettings", new string[] { ex.Message });
            }
            finally
            {
                dsTAProfile.Dispose();
            }
        }

        /// <summary>
        /// When a profile is picked, clears the password box and refills it with the stored
        /// password if ProfileManagement knows that profile; otherwise the box stays empty.
        /// LoadUserCreatedProfiles triggers this by setting SelectedIndex, which is how the saved
        /// password reaches the box on load.
        /// </summary>
        private void cmbUserNames_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            string selectedProfile = string.Empty;
            try
            {
                if (cmbUserNames.SelectedItem != null)
                {
                    selectedProfile = cmbUserNames.SelectedItem.ToString();
                    if (selectedProfile != null)
                    {
                        if (ProfileManagement.IsProfileExist(selectedProfile))
                        {
                            pwdSQLServer.Password = string.Empty;
                            string password = ProfileManagement.GetPasswordForProfile(selectedProfile);
                            pwdSQLServer.Password = password;
                        }
                        else
                        {
                            pwdSQLServer.Password = string.Empty;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ConfigurationSettings", "", new string[] { ex.Message });
            }
        }
    }
}
