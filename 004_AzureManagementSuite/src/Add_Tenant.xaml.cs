/*
 * Collects an Azure tenant name, native client id, redirect URI and optional client secret in a
 * dialog, and checks them against Azure before storing them. The OK handler validates the fields,
 * copies the trimmed values into static AzureConnectionManager fields, and then opens a WindowUI
 * busy dialog that is handed this window and the callback name Prepare. Prepare updates the busy
 * message, awaits the tenant connection and closes the busy window. On success it copies the
 * values into the static TenantReport and closes with DialogResult true; on failure it shows the
 * returned message and leaves this dialog open so the user can correct the input.
 */
using Azure_Management_Suite_Common;
using System;
using System.Windows;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite
{
    /// <summary>
    /// Interaction logic for Add_Tenant.xaml
    /// </summary>
    public partial class Add_Tenant : Window
    {
        /// <summary>
        /// Busy window shared by Collect, which creates and shows it, and Prepare, which updates
        /// its message and closes it.
        /// </summary>
        WindowUI win;
        public Add_Tenant()
        {
            InitializeComponent();
        }

        // method to validate the inputs
        private bool ValidateInputs()
        {
            bool IsInputSuccess = true;
            try
            {
                if (string.IsNullOrEmpty(txtTenantName.Text))
                {
                    IsInputSuccess = false;
                    MessageBox.Show("Enter the Tenant Name", "ARKWE", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                }
                else if (!txtTenantName.Text.Contains(".onmicrosoft.com"))
                {
                    IsInputSuccess = false;
                    MessageBox.Show("Enter valid tenant name. Tenant name must be in 'contoso.onmicrosoft.com' format", "ARKWE", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                }
                else if (string.IsNullOrEmpty(txtClientID.Text))
                {
                    IsInputSuccess = false;
                    MessageBox.Show("Enter a Native Client id", "ARKWE", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                }
                else if (string.IsNullOrEmpty(txtReturnURI.Text))
                {
                    IsInputSuccess = false;
                    MessageBox.Show("Enter the Native Client Redirect URI", "ARKWE", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                }
                else if (!CheckWhetherRedirectUrlIsValid(txtReturnURI.Text))
                {
                    IsInputSuccess = false;
                    MessageBox.Show("Native Client Redirect URI is not in a correct format.", "ARKWE", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                }
                else
                {
                    IsInputSuccess = true;
                }
            }
            catch (Exception exception)
            {
                LogService.WriteToLog("Add_Tenant", "ValidateInputs", new String[] { exception.Message });
            }
            return IsInputSuccess;
        }

        private bool CheckWhetherRedirectUrlIsValid(string url)
        {
            // Two alternatives: a scheme prefix anchored at the start, or a dotted host-like run
            // followed by optional port and path characters that ends the string.
            string pattern =  @"^(http|https|ftp|)\://|[a-zA-Z0-9\-\.]+\.[a-zA-Z](:[a-zA-Z0-9]*)?/?([a-zA-Z0-9\-\._\?\,\'/\\\+&amp;%\$#\=~])*[^\.\,\)\(\s]$";
            System.Text.RegularExpressions.Regex _regex = new System.Text.RegularExpressions.Regex(pattern);
            Uri parsedUri;
            return _regex.IsMatch(url) && Uri.TryCreate(url.Trim(), UriKind.Absolute, out parsedUri);
        }

        // Method to get azure tenant details
        private void Collect()
        {
            try
            {
                win = new WindowUI();
                win.DataCollectorObject = this;
                win.lblBusyMessage.Text = "Connecting...";
                win.CallBackMethodName = "Prepare";
                // ShowDialog blocks here until the busy window is closed, which Prepare does
                // whether the connection succeeds or throws.
                win.ShowDialog();
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("Add_Tenant", "Collect", new String[] { ex.Message });
            }
        }

        //Method called back by the busy window
        public async void Prepare()
        {
            try
            {

                win.lblBusyMessage.Text = "Validating the Native Client id details for authentication...";
                Tuple<bool, string> strPath = await AzureConnectionManager.ConnectToNativeClientAzureTenant();
                // The busy window is closed before the result is examined, so any warning box that
                // follows appears over this dialog.
                win.Close();
                if (strPath.Item1)
                {
                    TenantReport.TenantName = txtTenantName.Text;
                    TenantReport.ClientId = txtClientID.Text;
                    TenantReport.NativeRedirectUri = new Uri(txtReturnURI.Text);
                    TenantReport.UserName = strPath.Item2;
                    TenantReport.ClientSecret = txtClientSecret.Password;
                    // Setting DialogResult to true is how the caller of ShowDialog learns that
                    // TenantReport now holds a verified tenant.
                    this.DialogResult = true;
                    this.Close();
                }
                else
                {
                    MessageBox.Show(strPath.Item2, "ARKWE", MessageBoxButton.OK, MessageBoxImage.Warning);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("Add_Tenant", "Prepare", new String[] { ex.Message });
                win.Close();
            }
        }

        // Method called when the Ok button is clicked
        private void btnConfigureOK_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (ValidateInputs())
                {
                    // These static fields are set before Collect so they are already in place when
                    // Prepare starts the connection.
                    AzureConnectionManager.clientId = txtClientID.Text.Trim();
                    AzureConnectionManager.redirectClientUri = new Uri(txtReturnURI.Text.Trim());
                    AzureConnectionManager.strTenantName = txtTenantName.Text.Trim();
                    Collect();
                }
            }
            catch (Exception exception)
            {
                LogService.WriteToLog("Add_Tenant", "btnConfigureOK_Click", new String[] { exception.Message });
            }
        }

        // Method called when the Cancel button is clicked
        private void btnConfigureCancel_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // A false DialogResult tells the caller that nothing was stored in TenantReport.
                this.DialogResult = false;
                this.Close();
            }
            catch (Exception exception)
            {
                LogService.WriteToLog("Add_Tenant", "btnConfigureCancel_Click", new String[] { exception.Message });
            }
        }

        // Event triggered to goto the help page by Hyperlink
        private void NativeClient_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Opens the setup guide with the shell's default handler; if that fails, the error
                // is only logged.
                System.Diagnostics.Process.Start("https://docs.vendor.example/system-requirements/how-to-configure-application-in-azure-portal-for-arkwe-azure-module.pdf");
            }
            catch (Exception exception)
            {
                LogService.WriteToLog("Add_Tenant", "NativeClient_Click", new String[] { exception.Message });
            }
        }
        /// <summary>
        /// Load handler with no body; nothing is initialised when the window loads.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {

        }
    }
}
