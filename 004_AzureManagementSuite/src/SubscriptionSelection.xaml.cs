/*
 * Collects a subscription and a reporting period from the user and hands them back through
 * SelectedSubscription. On load it copies the client id, tenant name and redirect URI from the
 * static TenantReport into SubscriptionDetails, awaits the subscription dictionary and binds it to
 * the combo box. Picking a date-range item stores its text. The Custom item reveals the date grid
 * and blocks future start dates. Picking a start date blacks out end dates before it or after
 * today. OK builds the result tuple and closes with DialogResult true, and every handler logs its
 * exceptions instead of showing them.
 */
using Microsoft.Azure;
using Microsoft.Azure.Common;
using Microsoft.Azure.Common.Authentication;
using Microsoft.Azure.Common.Authentication.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Input;
using System.Windows.Media.Animation;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.Security.Cryptography;
using System.IO;
using System.Security;
using System.Management;
using System.Security.Principal;
using Pelvera.Enterprise.Services;
using Pelvera.Enterprise.Services.Logging;
using System.Data.SQLite;
using System.Windows.Threading;
using Microsoft.Win32;
using System.Windows.Controls.Primitives;
using System.Net.Http.Headers;
using System.ServiceModel.Description;
using Microsoft.IdentityModel.Clients.ActiveDirectory;
using System.Windows.Forms;
using Azure_Management_Suite_Common;

namespace Azure_Management_Suite
{
    /// <summary>
    /// Interaction logic for SubscriptionSelection.xaml
    /// </summary>
    public partial class SubscriptionSelection : Window
    {
        /// <summary>
        /// Start and end of a Custom period, assigned only in btnOk_Click's Custom branch. Other
        /// ranges pass whatever these hold, which is default(DateTime) on a fresh dialog.
        /// </summary>
        private DateTime strFromDate;
        private DateTime strToDate;
        /// <summary>
        /// Text of the selected DateRange item, written by dateRange_selection; btnOk_Click
        /// branches on whether it equals "Custom".
        /// </summary>
        private string strDateRange;
        /// <summary>
        /// String-keyed subscription entries bound to cboSubscription, so each combo item is a
        /// KeyValuePair&lt;string, string&gt;.
        /// </summary>
        private Dictionary<string, string> tobjSubscriptionList;
        /// <summary>
        /// Read by the opener after DialogResult true, in the order key, value, range text, from,
        /// to. It stays null when the dialog is cancelled.
        /// </summary>
        public Tuple<string, string, string, DateTime, DateTime> SelectedSubscription;

        public SubscriptionSelection()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Checks the start date and then the end date. At most one message appears per call,
        /// because the end check runs only when a start date exists.
        /// </summary>
        private bool fncValidationDateTime()
        {
            bool blnValidation = true;
            try
            {
                if (dtpStartDate.SelectedDate == null)
                {
                    System.Windows.MessageBox.Show("Select a start date", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    blnValidation = false;
                }

                if (blnValidation)
                {
                    if (dtpEndDate.SelectedDate == null)
                    {
                        System.Windows.MessageBox.Show("Select a end date", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                        blnValidation = false;
                    }
                }
            }
            catch (NullReferenceException)
            {
                blnValidation = false;
            }

            return blnValidation;
        }

        private void btnOk_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (cboSubscription.SelectedItem == null)
                {
                    System.Windows.MessageBox.Show("Select a Subscription", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    return;
                }

                // The cast holds because ItemsSource is the dictionary. An item of any other type
                // would throw and be logged by the catch below.
                var objSelectedSubscription = (KeyValuePair<string, string>)cboSubscription.SelectedItem;

                if (strDateRange == "Custom")
                {
                    if (fncValidationDateTime())
                    {
                        string strStartDate = dtpStartDate.SelectedDate.Value.ToString();
                        string strEndDate = dtpEndDate.SelectedDate.Value.ToString();

                        // These time strings are added to the parsed dates, so the chosen start and
                        // end times are applied to the result.
                        string strStartTime = tp.Value.ToString("HH:mm");
                        string strEndTime = tpEnd.Value.ToString("HH:mm");

                        // Example: a picked time of 14:30:45 formats as "14:30", parses to a
                        // 14-hour-30-minute TimeSpan and is added to the picked day, so seconds
                        // are dropped.
                        strFromDate = Convert.ToDateTime(strStartDate).Add(TimeSpan.Parse(strStartTime));
                        strToDate = Convert.ToDateTime(strEndDate).Add(TimeSpan.Parse(strEndTime));

                        SelectedSubscription = Tuple.Create(objSelectedSubscription.Key, objSelectedSubscription.Value, strDateRange, strFromDate, strToDate);

                        DialogResult = true;
                        this.Close();

                    }
                }
                else
                {
                    SelectedSubscription = Tuple.Create(objSelectedSubscription.Key, objSelectedSubscription.Value, strDateRange, strFromDate, strToDate);
                    DialogResult = true;
                    this.Close();
                }
            }

            catch (Exception ex)
            {
                // A failure is only logged, and the window stays open with no message shown.
                LogService.WriteToLog("SubscriptionSelection", "btnOk_Click", new string[] { ex.Message.ToString() });
            }
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            // Setting DialogResult on a window shown with ShowDialog closes it, and ShowDialog
            // then returns false.
            DialogResult = false;
        }

        /// <summary>
        /// Declared async void so the await below does not block the UI thread. Exceptions from the
        /// await are caught in this method.
        /// </summary>
        private async void Window_Loaded(object sender, RoutedEventArgs e)
        {
            tobjSubscriptionList = new Dictionary<string, string>();

            try
            {
                //need this line to set the default value because of the dynamic event firing
                DateRange.SelectedIndex = 1;
                // These static TenantReport values must be assigned before this window loads.
                SubscriptionDetails.strClientId = TenantReport.ClientId;
                SubscriptionDetails.strTenantName = TenantReport.TenantName;
                SubscriptionDetails.strReDirectURI = TenantReport.NativeRedirectUri;
                // If this call throws, FillIntoSubscriptionComboBox is skipped and the combo box
                // is never bound.
                tobjSubscriptionList = await SubscriptionDetails.GetSubscriptionId();

                FillIntoSubscriptionComboBox();

            }
            catch (Exception ex)
            {
                LogService.WriteToLog("SubscriptionSelection", "Window_Loaded", new string[] { ex.Message.ToString() });
            }

        }

        private void FillIntoSubscriptionComboBox()
        {
            try
            {
                // Clearing first detaches any previous source before the new dictionary is
                // attached.
                cboSubscription.ItemsSource = null;
                cboSubscription.ItemsSource = tobjSubscriptionList;
                
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("SubscriptionSelection", "FillIntoSubscriptionComboBox", new string[] { ex.Message.ToString() });
            }
        }
                

        private void dateRange_selection(object sender, SelectionChangedEventArgs e)
        {
            ComboBoxItem cbi = null;
            try
            {
                // The grid is hidden on every change, and only the Custom item shows it again.
                grdDate.Visibility = Visibility.Hidden;
                cbi = DateRange.SelectedItem as ComboBoxItem;


                if (cbi != null)
                {
                    strDateRange = cbi.Content.ToString();
                    if (cbi.Content.ToString() == "Custom")
                    {
                        // Blacks out every date from tomorrow onward, so a Custom start cannot lie
                        // in the future.
                        CalendarDateRange blockDaysAfterToday = new CalendarDateRange(DateTime.Today.AddDays(+1), DateTime.MaxValue);
                        dtpStartDate.BlackoutDates.Add(blockDaysAfterToday);

                        grdDate.Visibility = Visibility.Visible;
                    }
                }                
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("SubscriptionSelection", "dateRange_selection", new string[] { ex.Message.ToString() });
            }
        }

        private void dtpStartDate_SelectedDateChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                dtpEndDate.BlackoutDates.Clear();

                // Both end pickers are turned on together, and only when both are off, such as the
                // first time a start date is picked.
                if (!dtpEndDate.IsEnabled && !tpEnd.Enabled)
                {
                    dtpEndDate.IsEnabled = true;
                    tpEnd.Enabled = true;
                }

                //disable all the previous day dates from selected Date
                CalendarDateRange blockDaysBeforeSelectedDate = new CalendarDateRange(DateTime.MinValue, dtpStartDate.SelectedDate.Value.AddDays(-1));
                CalendarDateRange blockDaysAfterToday = new CalendarDateRange(DateTime.Today.AddDays(+1), DateTime.MaxValue);

                // A null on either side makes this comparison false, so an unset end date is kept.
                // An end date earlier than the start is cleared because WPF throws when a blackout
                // range covers the selected date. If the start is cleared, SelectedDate.Value
                // above throws and the error is logged.
                if (dtpEndDate.SelectedDate < dtpStartDate.SelectedDate)
                {
                    dtpEndDate.SelectedDate = null;
                }

                dtpEndDate.BlackoutDates.Add(blockDaysBeforeSelectedDate);
                dtpEndDate.BlackoutDates.Add(blockDaysAfterToday);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("SubscriptionSelection", "dtpStartDate_SelectedDateChanged", new string[] { ex.Message.ToString() });
            }
        }
    }
}
