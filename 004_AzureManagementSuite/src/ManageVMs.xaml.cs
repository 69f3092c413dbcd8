/*
 * Loads the tenant's virtual machines into a list view and runs per-machine commands on them.
 * CollectReport opens a modal progress dialog that holds this control as its data collector.
 * Prepare points the shared status text boxes at that dialog and then calls Collect. Collect
 * fetches the machines through ManageVirtualMachine, resets each machine's display flags, and on
 * the UI dispatcher binds them to lvVMs and closes the dialog. The button handlers look up one
 * machine, show its busy state, and pass it with a command string to CommandAction on a worker
 * thread, which runs the command and records it.
 */
using Azure_Management_Suite_Analyzer;
using Azure_Management_Suite_Common;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite
{
    /// <summary>
    /// Interaction logic for ManageVMs.xaml
    /// </summary>
    public partial class ManageVMs
    {
        #region Global Declaration
        /// <summary>
        /// Activity name passed as the first argument of every LogService.WriteToLog call in this
        /// class.
        /// </summary>
        const string activityLogName = "ManageVMs";

        /// <summary>
        /// Progress dialog created by CollectReport. CommonMethods, CollectAfterProcess and the
        /// failure path in Collect all dereference it, so it must exist before Prepare runs.
        /// </summary>
        ProgressBar oProgress;

        /// <summary>
        /// Machines shown in lvVMs. Collect only appends to this collection, and the command
        /// handlers look machines up here by VMName.
        /// </summary>
        ObservableCollection<VMProperties> _observableVM = new ObservableCollection<VMProperties>();
        #endregion

        #region Constructor
        public ManageVMs()
        {
            InitializeComponent();
        }
        #endregion

        #region Methods

        /// <summary>
        /// The status wiring is awaited on the dispatcher before collection starts, so
        /// DisplayStatus already refers to the dialog's text boxes while Collect runs.
        /// </summary>
        public async Task Prepare()
        {
            await this.Dispatcher.BeginInvoke(new Action(CommonMethods));

            await Collect();
        }

        /// <summary>
        /// On success CollectAfterProcess closes the dialog. On any exception the message is logged
        /// and the dialog is closed here instead, so ShowDialog in CollectReport returns either
        /// way.
        /// </summary>
        private async Task Collect()
        {
            try
            {
                // The collector is given the tenant's client id, redirect URI and tenant name from
                // TenantReport before use, and CommandAction repeats the same setup.
                ManageVirtualMachine oManageVM = new ManageVirtualMachine();
                oManageVM.ClientId = TenantReport.ClientId;
                oManageVM.redirectClientUri = TenantReport.NativeRedirectUri;
                oManageVM.strTenantName = TenantReport.TenantName;

                await oManageVM.Collect();

                // Every machine starts with empty remarks, IsChecked true and its busy indicator
                // collapsed. The command handlers later set the last two to false and Visible.
                foreach (VMProperties objVM in oManageVM.observableVMProperties)
                {
                    objVM.Remarks = string.Empty;
                    objVM.IsChecked = true; // To prevent Grid Select 
                    objVM.IsVisibile = "Collapsed";
                    _observableVM.Add(objVM);
                }

                // Binding the list and closing the dialog touch WPF elements, so they are queued
                // on the application dispatcher rather than run on the thread where the awaited
                // Collect resumed.
                await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(CollectAfterProcess));
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(activityLogName, "Collect", ex.Message);
                // This BeginInvoke is not awaited, so the close is only queued and the catch
                // returns at once.
                System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() => oProgress.Close()));
            }
        }

        /// <summary>
        /// Must run before Prepare, because it creates the oProgress dialog that the rest of the
        /// class uses.
        /// </summary>
        public void CollectReport()
        {
            try
            {
                oProgress = new ProgressBar();

                // GetWindow returns null when the control is not yet in a window, and then no owner
                // is set.
                oProgress.Owner = System.Windows.Window.GetWindow(this);

                oProgress.txtCollectingReport.Text = "Loading Virtual Machines...";

                oProgress.DataCollectorObject = this;

                // This blocks until the dialog is closed, by CollectAfterProcess or after a failed
                // collection. The dialog is given this control as its data collector.
                oProgress.ShowDialog();
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(activityLogName, "CollectReport", ex.Message);
            }
        }

        /// <summary>
        /// Makes DisplayStatus refer to the dialog's two text boxes; it throws if oProgress has not
        /// been created.
        /// </summary>
        private void CommonMethods()
        {
            DisplayStatus.txtCollectingReport = oProgress.txtCollectingReport;
            DisplayStatus.txtProgressReport = oProgress.txtProgressReport;
        }

        private void CollectAfterProcess()
        {
            lvVMs.ItemsSource = _observableVM;
            // With zero machines the list keeps its XAML visibility, but the dialog is still
            // closed.
            if (_observableVM.Count > 0)
            {
                lvVMs.Visibility = System.Windows.Visibility.Visible;
            }
            oProgress.Close();
        }

        /// <summary>
        /// A null selection or a null Status throws inside the try and is only logged.
        /// </summary>
        private void EnableToolBarContents()
        {
            VMProperties objVM = null;
            try
            {
                objVM = lvVMs.SelectedItem as VMProperties;
                if (objVM.Status.Contains("Stopped") || objVM.Status.Contains("deallocated"))
                {
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(activityLogName, "EnableToolBarContents", ex.Message);
            }
        }
        #endregion

        #region Events
        /// <summary>
        /// Runs only when an item is selected, so clearing the selection calls nothing.
        /// </summary>
        private void lvVMs_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            if (lvVMs.SelectedItem != null)
            {
                EnableToolBarContents();
            }
        }

        /// <summary>
        /// The button's Tag carries the machine name, and the first machine with that VMName is
        /// used. A null Tag, a non-button sender or an unmatched name throws a null reference
        /// error, which is logged.
        /// </summary>
        private async void btnStart_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            try
            {
                System.Windows.Controls.Button btn = sender as System.Windows.Controls.Button;
                string vmName = btn.Tag.ToString();

                VMProperties objVMProperties = _observableVM.FirstOrDefault(vm => vm.VMName == vmName);
                objVMProperties.IsChecked = false; // To prevent Grid Select 
                objVMProperties.IsVisibile = "Visible";
                // CommandAction is async void, so Task.Run takes it as an Action. This await
                // therefore ends when CommandAction reaches its first await, not when the command
                // finishes, and command errors are logged inside CommandAction.
                await Task.Run(() => CommandAction(objVMProperties, "Start"));
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(activityLogName, "btnStart_Click", ex.Message);
            }
        }

        /// <summary>
        /// Same flow as btnStart_Click, with the command string "Stop".
        /// </summary>
        private async void btnStop_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            try
            {
                System.Windows.Controls.Button btn = sender as System.Windows.Controls.Button;
                string vmName = btn.Tag.ToString();
                VMProperties objVMProperties = _observableVM.FirstOrDefault(vm => vm.VMName == vmName);
                objVMProperties.IsChecked = false; // To prevent Grid Select 
                objVMProperties.IsVisibile = "Visible";
                await Task.Run(() => CommandAction(objVMProperties, "Stop"));
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(activityLogName, "btnStop_Click", ex.Message);
            }
        }

        /// <summary>
        /// Same flow as btnStart_Click, with the command string "Restart".
        /// </summary>
        private async void btnRestart(object sender, System.Windows.RoutedEventArgs e)
        {
            try
            {
                System.Windows.Controls.Button btn = sender as System.Windows.Controls.Button;
                string vmName = btn.Tag.ToString();
                VMProperties objVMProperties = _observableVM.FirstOrDefault(vm => vm.VMName == vmName);
                objVMProperties.IsChecked = false; // To prevent Grid Select 
                objVMProperties.IsVisibile = "Visible";
                await Task.Run(() => CommandAction(objVMProperties, "Restart"));
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(activityLogName, "btnRestart", ex.Message);
            }
        }

        /// <summary>
        /// Unlike the other handlers, the machine comes from the list's selected item rather than a
        /// button Tag. With no selection the cast gives null, the next line throws, and the error
        /// is logged.
        /// </summary>
        private async void btnDelete_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            try
            {
                VMProperties objVMProperties = lvVMs.SelectedItem as VMProperties;
                objVMProperties.IsChecked = false; // To prevent Grid Select 
                objVMProperties.IsVisibile = "Visible";
                await Task.Run(() => CommandAction(objVMProperties, "Delete"));
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(activityLogName, "btnDelete_Click", ex.Message);
            }
        }

        /// <summary>
        /// Same lookup as btnStart_Click; this handler and btnBeginStop_Click differ only in their
        /// command strings.
        /// </summary>
        private async void btnBeginStart_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            try
            {
                System.Windows.Controls.Button btn = sender as System.Windows.Controls.Button;
                string vmName = btn.Tag.ToString();

                VMProperties objVMProperties = _observableVM.FirstOrDefault(vm => vm.VMName == vmName);
                objVMProperties.IsChecked = false; // To prevent Grid Select 
                objVMProperties.IsVisibile = "Visible";
                await Task.Run(() => CommandAction(objVMProperties, "Begin Start"));
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(activityLogName, "btnBeginStart_Click", ex.Message);
            }
        }

        private async void btnBeginStop_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            try
            {
                System.Windows.Controls.Button btn = sender as System.Windows.Controls.Button;
                string vmName = btn.Tag.ToString();

                VMProperties objVMProperties = _observableVM.FirstOrDefault(vm => vm.VMName == vmName);
                objVMProperties.IsChecked = false; // To prevent Grid Select 
                objVMProperties.IsVisibile = "Visible";
                await Task.Run(() => CommandAction(objVMProperties, "Begin Stop"));
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(activityLogName, "btnBeginStop_Click", ex.Message);
            }
        }

        #endregion

        #region Command Execution
        /// <summary>
        /// Runs on a thread-pool thread. It builds its own ManageVirtualMachine with the tenant
        /// settings, runs the named command on the given machine, then records it through
        /// Common.ManageVMLogNew.
        /// </summary>
        private async void CommandAction(VMProperties objVMProperties, string command)
        {
            try
            {
                ManageVirtualMachine oVM = new ManageVirtualMachine();
                oVM.ClientId = TenantReport.ClientId;
                oVM.redirectClientUri = TenantReport.NativeRedirectUri;
                oVM.strTenantName = TenantReport.TenantName;

                await oVM.CommandAction(command, objVMProperties);

                // Reached only when the command did not throw. A failed command is written to the
                // activity log together with its command name instead.
                Common.ManageVMLogNew(command, objVMProperties);
                oVM = null;
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(activityLogName, "CommandAction", ex.Message, command);
            }
        }
        #endregion
    }
}
