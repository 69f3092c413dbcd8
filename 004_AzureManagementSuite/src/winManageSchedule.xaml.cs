using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using Azure_Management_Suite_Analyzer;
using Azure_Management_Suite_Common;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite
{
    /// <summary>
    /// Adds or edits a start/stop schedule of virtual machines (an "Azure Manager" task): the
    /// tenant, the machines, the daily start and stop times and the account it runs as.
    /// </summary>
    public partial class winManageSchedule : Window
    {
        private const string CLASS_NAME = "winManageSchedule";
        private readonly string editTaskName;
        private ObservableCollection<VMProperties> lstVMs = new ObservableCollection<VMProperties>();

        public winManageSchedule()
        {
            InitializeComponent();
        }

        public winManageSchedule(string strTaskName) : this()
        {
            editTaskName = strTaskName;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                using (TenantSettingsReader reader = new TenantSettingsReader())
                    cbTenantName.ItemsSource = new List<ListSettingsItem>(reader.ReadTenantSettings() ?? new ObservableCollection<ListSettingsItem>());
                dpStartDate.SelectedDate = DateTime.Today;
                lvVMs.ItemsSource = lstVMs;
                if (editTaskName == null)
                    return;
                AzureTaskSettings objSettings = VMScheduleTask.Load(editTaskName);
                txtTaskName.Text = editTaskName;
                txtTaskName.IsEnabled = false;
                if (objSettings == null)
                    return;
                cbTenantName.SelectedItem = cbTenantName.Items.Cast<ListSettingsItem>().FirstOrDefault(t => t.TenantName == objSettings.TenantDetails.TenantName);
                foreach (VMProperties objVM in objSettings.VMDetails)
                {
                    objVM.IsChecked = true;
                    lstVMs.Add(objVM);
                }
                if (lstVMs.Count > 0)
                {
                    tpStart.Value = DateTime.Parse(lstVMs[0].StartTime);
                    tpStop.Value = DateTime.Parse(lstVMs[0].EndTime);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(CLASS_NAME, "Window_Loaded", new string[] { ex.Message });
            }
        }

        /// <summary>Lists the tenant's machines; those of the edited task stay checked.</summary>
        private async void btnLoadVMs_Click(object sender, RoutedEventArgs e)
        {
            ListSettingsItem objTenant = cbTenantName.SelectedItem as ListSettingsItem;
            if (objTenant == null)
            {
                MessageBox.Show("Select a tenant", "ARKWE", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                return;
            }
            try
            {
                Cursor = System.Windows.Input.Cursors.Wait;
                ManageVirtualMachine objManageVM = new ManageVirtualMachine();
                objManageVM.ClientId = objTenant.ClientID;
                objManageVM.redirectClientUri = new Uri(objTenant.redirectURI);
                objManageVM.strTenantName = objTenant.TenantName;
                await objManageVM.Collect();
                HashSet<string> scheduled = new HashSet<string>(lstVMs.Where(v => v.IsChecked).Select(v => v.SubscriptionID + "/" + v.ResourceGroup + "/" + v.VMName));
                lstVMs.Clear();
                foreach (VMProperties objVM in objManageVM.observableVMProperties ?? new ObservableCollection<VMProperties>())
                {
                    objVM.IsChecked = scheduled.Contains(objVM.SubscriptionID + "/" + objVM.ResourceGroup + "/" + objVM.VMName);
                    lstVMs.Add(objVM);
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(CLASS_NAME, "btnLoadVMs_Click", new string[] { ex.Message });
            }
            finally
            {
                Cursor = null;
            }
        }

        private void btnOk_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                string strTaskName = txtTaskName.Text.Trim();
                ListSettingsItem objTenant = cbTenantName.SelectedItem as ListSettingsItem;
                List<VMProperties> selected = lstVMs.Where(v => v.IsChecked).ToList();
                string strMessage = strTaskName == "" ? "Enter a task name"
                    : objTenant == null ? "Select a tenant"
                    : selected.Count == 0 ? "Select the virtual machines to schedule"
                    : tpStart.Value.ToShortTimeString() == tpStop.Value.ToShortTimeString() ? "The start and stop times must differ"
                    : editTaskName == null && new PelveraTaskScheduler.ScheduleTaskSettings().IsTaskExists(strTaskName) ? "The task '" + strTaskName + "' already exists"
                    : "";
                if (strMessage != "")
                {
                    MessageBox.Show(strMessage, "ARKWE", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    return;
                }
                RunAsDialog dialog = new RunAsDialog();
                dialog.Owner = this;
                if (dialog.ShowDialog() != true)
                    return;
                VMScheduleTask objTask = new VMScheduleTask
                {
                    TaskName = strTaskName,
                    TenantDetails = new TenantInfo { TenantName = objTenant.TenantName, NativeClientId = objTenant.ClientID, RedirectUri = objTenant.redirectURI, UserName = objTenant.UserName },
                    VirtualMachines = selected,
                    StartDate = dpStartDate.SelectedDate ?? DateTime.Today,
                    StartTime = tpStart.Value,
                    StopTime = tpStop.Value,
                    RunAsUser = dialog.AccountName,
                    Password = dialog.ConfirmPassword
                };
                string strResult = objTask.Save();
                if (strResult != "")
                {
                    MessageBox.Show("The specific error is:" + Environment.NewLine + strResult, "ARKWE", MessageBoxButton.OK, MessageBoxImage.Warning);
                    return;
                }
                DialogResult = true;
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(CLASS_NAME, "btnOk_Click", new string[] { ex.Message });
            }
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
        }
    }
}
