/*
 * Modal dialog that collects a run-as account and a password entered twice. On load it prefills
 * the current Windows account. OK copies the fields into the public properties and rejects empty
 * fields or mismatched passwords with a warning. Only when both checks pass does it set
 * DialogResult to true, so the caller can then read AccountName and Password. Exceptions are
 * logged rather than shown.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite
{
    /// <summary>
    /// Interaction logic for RunAsDialog.xaml
    /// </summary>
    public partial class RunAsDialog : Window
    {
        public RunAsDialog()
        {
            InitializeComponent();
        }

        public string AccountName { get; set; }
        public string Password { get; set; }
        public string ConfirmPassword { get; set; }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                //Sets UserName as the current user name.
                txtAccountName.Text = System.Environment.UserDomainName + @"\" + System.Environment.UserName;
                // Focus goes to the password box because the account name is already filled in.
                txtPassword.Focus();
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("RunAsDialog", "Window_Loaded", new string[] { ex.Message });
            }
        }

        private void btnOk_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Mouse.OverrideCursor = Cursors.Wait;
                // The properties are assigned before validation, so after a rejected attempt they
                // hold the rejected values until the next click.
                AccountName = txtAccountName.Text.Trim();
                Password = txtPassword.Password;
                ConfirmPassword = txtconfirmPassword.Password;

                if (string.IsNullOrEmpty(AccountName) || string.IsNullOrEmpty(Password) || string.IsNullOrEmpty(ConfirmPassword))
                {
                    MessageBox.Show("Fill in all the fields to create the Task", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Warning);
                    Mouse.OverrideCursor = null; return;
                }

                // string.Equals with two strings is ordinal and case-sensitive, so "Abc" and "abc"
                // do not match.
                if (!string.Equals(Password, ConfirmPassword))
                {
                    MessageBox.Show("Passwords do not match", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Warning);
                    Mouse.OverrideCursor = null; return;
                }

                // Setting DialogResult on a window opened with ShowDialog ends the dialog and
                // hands true back to the caller.
                DialogResult = true;
                this.Close();
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("RunAsDialog", "btnOk_Click", new string[] { ex.Message });
            }
            finally
            {
                Mouse.OverrideCursor = null;
            }
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            // Setting DialogResult to false closes the dialog and reports cancel. It throws if the
            // window was not opened with ShowDialog, and the catch logs that.
            try { DialogResult = false; }
            catch (Exception ex)
            {
                LogService.WriteToLog("RunAsDialog", "btnCancel_Click", new string[] { ex.Message });
            }
        }
    }
}
