/*
 * A WPF dialog that collects an SMTP server name, a From address and a display name for outgoing
 * email. On load it fills the server and From fields from Common.GetPreviousSettings and sets a
 * fixed display name. OK runs the checks in a fixed order and closes with DialogResult true only
 * when all pass. Cancel closes with false, so a caller using ShowDialog can tell the two apart.
 * Exceptions during loading or address checking are written to LogService rather than shown to the
 * user.
 */
using System;
using System.Security;
using System.Windows;
using System.Data.SQLite;
using Pelvera.Enterprise.Services.Logging;
using Azure_Management_Suite_Common;
namespace Azure_Management_Suite
{
    /// <summary>
    /// Interaction logic for AdditionalEmailSettings.xaml
    /// </summary>
    public partial class AdditionalEmailSettings : Window
    {
        /// <summary>
        /// Passed as the source name in every LogService entry from this window.
        /// </summary>
        private const string className = "AdditionalEmailSettings";

        public AdditionalEmailSettings()
        {
            InitializeComponent();
        }

      
        /// <summary>
        /// Ok button click event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_Ok_Click(object sender, RoutedEventArgs e)
        {
            // Inputs are trimmed first, so whitespace-only text counts as empty. Only the first
            // failing check shows a message and moves focus to its field, and the dialog stays
            // open. The display name field is not checked.
            if (!string.IsNullOrEmpty(txtSMTPName.Text.Trim()))
            {
                if (!string.IsNullOrEmpty(txtFromAddress.Text.Trim()))
                {
                    if (IsValidEmailAddress(txtFromAddress.Text.Trim()))
                    {
                        // ShowDialog returns this value to the caller that opened the dialog.
                        this.DialogResult = true;
                        this.Close();
                    }
                    else
                    {
                        MessageBox.Show("Enter a valid From address in someone@example.com format.", "ARKWE", MessageBoxButton.OK, MessageBoxImage.Information);
                        txtFromAddress.Focus();
                    }
                }
                else
                {
                    MessageBox.Show("Enter a value for 'From' address.", "ARKWE", MessageBoxButton.OK, MessageBoxImage.Information);
                    txtFromAddress.Focus();
                }

            }
            else
            {
                MessageBox.Show("Enter SMTP server name.", "ARKWE", MessageBoxButton.OK, MessageBoxImage.Information);
                txtSMTPName.Focus();
            }
        }
        /// <summary>
        /// Cancel button click event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_Cancel_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = false;
            this.Close();
        }

        /// <summary>
        /// check email address format is valid or not
        /// </summary>
        /// <param name="EmailAddress"></param>
        /// <returns></returns>
        private bool IsValidEmailAddress(string EmailAddress)
        {
            // Starts false so that each early return and the catch path report an invalid address.
            bool isValid = false;
            string[] charParts = null;
            try
            {
                if (!string.IsNullOrEmpty(EmailAddress))
                {
                    EmailAddress = EmailAddress.Trim();
                    if (!EmailAddress.Contains("@"))
                    //check for the '@' symbol
                    {
                        return isValid;
                    }

                    if (EmailAddress.EndsWith("."))
                    //last char cannot be "."
                    {
                        return isValid;
                    }

                    if (EmailAddress.Contains(".."))
                    //cannot contain 2 consecutive "."(dots)
                    {
                        return isValid;
                    }

                    if (EmailAddress.StartsWith("@"))
                    //cannot the "@" symbol at the beginning
                    {
                        return isValid;
                    }

                    if (EmailAddress.EndsWith("@"))
                    //cannot end with the "@" symbol
                    {
                        return isValid;
                    }

                    charParts = EmailAddress.Split('@');
                    if (charParts.GetUpperBound(0) > 1)
                    //cannot contain 2 "@" symbols
                    {
                        return isValid;
                    }

                    if (!(charParts[1].Contains(".")))
                    //check for the '.' character
                    {
                        return isValid;
                    }

                    if (charParts[1].StartsWith("-"))
                    //checking whether the domain name starts with "-"
                    {
                        return isValid;
                    }

                    if (charParts[1].EndsWith("."))
                    //checking whether the domain name ends with "."(dot)
                    {
                        return isValid;
                    }

                    isValid = true;

                }
            }
            catch (Exception exp)
            {
                // Any exception is logged by message only, and the method then returns false.
                LogService.WriteToLog(className, "IsValidEmailAddress", exp.Message);
            }
            return isValid;
        }

        /// <summary>
        /// populate the data when window loaded
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            string Name = "";
            string Address = "";
            try
            {
                // GetPreviousSettings writes both values through ref, and the empty strings remain
                // if it leaves them unset.
                Common.GetPreviousSettings(ref Name, ref Address);
                txtSMTPName.Text = Name;
                txtFromAddress.Text = Address;
                // If the call above throws, this line is skipped and all three fields keep their
                // markup defaults.
                txtDisplayName.Text = "Reports generated by Admin Report Kit for Windows Enterprise v9.0";
            }
            catch (Exception exp)
            {
                LogService.WriteToLog(className, "Window_Loaded", exp.Message);
            }
        }
    }
}
