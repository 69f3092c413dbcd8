/*
 * Lists scheduled tasks whose saved settings belong to the "Azure Manager" module and lets the
 * user add, edit and delete them. Each task has a folder under the "Task Settings" path, named
 * after the task and holding TaskSettings.xml. On first load every folder goes through
 * GetTaskDetails. That method requires the scheduler (ScheduleTaskSettings) to know the task,
 * deserializes the XML with ReadXMLSettings and appends a row to the observable collection bound
 * to the list. Add and edit open winManageSchedule and, on OK, re-read that one task, with isEdit
 * telling GetTaskDetails whether to replace the selected row. Delete removes the folder, the
 * scheduler entry and the row.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Shapes;
using System.IO;
using System.Xml.Serialization;
using System.Xml;
using Pelvera.Enterprise.Services.Logging;
using PelveraTaskScheduler;
using Azure_Management_Suite_Common;
using System.Xml.Linq;

namespace Azure_Management_Suite
{
    /// <summary>
    /// Interaction logic for ScheduleManagerUI.xaml
    /// </summary>
    public partial class ScheduleManagerUI : UserControl
    {
        /// <summary>
        /// Rows bound to lstScheduleTasks. Because the collection is observable, adds and removes
        /// appear in the list without rebinding.
        /// </summary>
        ObservableCollection<ManagerTaskSettings> lstManagerTaskDetails = new ObservableCollection<ManagerTaskSettings>();
       
        private bool isLoaded = false;
        /// <summary>
        /// Set by the load, add and edit paths right before each GetTaskDetails call. It is true
        /// only on edit, where it makes GetTaskDetails swap out the selected row instead of
        /// appending.
        /// </summary>
        private bool isEdit = false;
        public ScheduleManagerUI()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Does nothing when no row is selected.
        /// </summary>
        private void btnDelete_Click(object sender, RoutedEventArgs e)
        {
            ManagerTaskSettings selectedTask = lstScheduleTasks.SelectedItem as ManagerTaskSettings;
            if (selectedTask == null)
                return;
            MessageBoxResult Result = MessageBox.Show("Are you sure you want to delete the task '" + selectedTask.TaskName + "'?", "SELLETO",
                 MessageBoxButton.YesNo, MessageBoxImage.Asterisk);
            if (Result == MessageBoxResult.Yes)
                DeleteManagerTask(selectedTask);
        }

        private void DeleteManagerTask(ManagerTaskSettings HostControlDetails)
        {
            // The task's folder is the "Task Settings" path combined with the task name, the same
            // mapping LoadTaskSettings uses when it turns folder names into task names.
            string scheduledPath = Product.CurrentPath("Task Settings", true);
            scheduledPath = System.IO.Path.Combine(scheduledPath, HostControlDetails.TaskName);
            ScheduleTaskSettings objScheduleTaskSettings = new ScheduleTaskSettings();
            try
            {
                // Folder removal has its own catch, so a failure there is logged and the scheduler
                // entry and list row are still removed.
                try
                {
                    if (Directory.Exists(scheduledPath))
                    {
                        Directory.Delete(scheduledPath, true);
                    }
                }
                catch (Exception ex)
                {
                    LogService.WriteToLog("ScheduleManagerUI", "DeleteTask - Exists", new string[] { ex.Message });
                }

                // If the scheduler delete throws, the outer catch logs it and the row stays in the
                // list.
                objScheduleTaskSettings.DeleteTask(HostControlDetails.TaskName);
                lstManagerTaskDetails.Remove(HostControlDetails);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ScheduleManagerUI", "DeleteTask - Main", new string[] { ex.Message });
            }
            finally
            {
                objScheduleTaskSettings = null;
            }
        }

        private void btnEdit_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // With no selection selecteditem is null, so reading TaskName throws into the
                // catch below, which logs it, and no window opens.
                ManagerTaskSettings selecteditem = lstScheduleTasks.SelectedItem as ManagerTaskSettings;
                winManageSchedule objwindow = new winManageSchedule(selecteditem.TaskName);
                objwindow.Owner = Window.GetWindow(this);
                objwindow.ShowDialog();
                if ((bool)objwindow.DialogResult == true)
                {
                    // The folder is looked up by the trimmed name left in the dialog's text box,
                    // not by the selected row's name.
                    string TStatus = System.IO.Path.Combine(Product.CurrentPath("Task Settings", true), objwindow.txtTaskName.Text.Trim());

                    isEdit = true;
                    GetTaskDetails(objwindow.txtTaskName.Text.Trim(), TStatus);
                    if (lstManagerTaskDetails.Count == 0)
                        lstScheduleTasks.ItemsSource = lstManagerTaskDetails;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ScheduleManagerUI", "btnEdit_Click", new string[] { ex.Message });
            }
        }

        private void btnAdd_click(object sender, RoutedEventArgs e)
        {
            winManageSchedule objwindow = new winManageSchedule();
            objwindow.Owner = Window.GetWindow(this);
            objwindow.ShowDialog();
            if ((bool)objwindow.DialogResult == true)
            {
                string TStatus = System.IO.Path.Combine(Product.CurrentPath("Task Settings", true), objwindow.txtTaskName.Text.Trim());

                // Reset to false so GetTaskDetails appends the new task rather than replacing
                // whatever row happens to be selected.
                isEdit = false;
                GetTaskDetails(objwindow.txtTaskName.Text.Trim(), TStatus);
                if (lstManagerTaskDetails.Count == 0)
                    lstScheduleTasks.ItemsSource = lstManagerTaskDetails;
            }
        }

        private void LoadTaskSettings()
        {
            try
            {
                string taskSettingsDirPath = Product.CurrentPath("Task Settings", true);
                if (System.IO.Directory.Exists(taskSettingsDirPath))
                {
                    // Each subfolder name is taken as a task name. A folder adds no row if the
                    // scheduler does not know its task or its module differs.
                    foreach (string dir in Directory.GetDirectories(taskSettingsDirPath))
                    {
                        string taskname = System.IO.Path.GetFileName(dir);
                        isEdit = false;
                        GetTaskDetails(taskname, dir);
                    }
                    lstScheduleTasks.ItemsSource = lstManagerTaskDetails;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ScheduleManagerUI", "LoadTaskSettings", new string[] { ex.Message });
            }
        }

        private void GetTaskDetails(string TaskName, string xmlPath)
        {
            ManagerTaskSettings objSettings = new ManagerTaskSettings();
            AzureTaskSettings _AzureTaskSettings = null;
            ScheduleTaskSettings _scheduletaskSettings = new ScheduleTaskSettings();
            ScheduleTaskSettings objschedule = null;
            try
            {
                // Tasks missing from the scheduler are skipped without a message, even if their
                // folder and XML remain.
                if (_scheduletaskSettings.IsTaskExists(TaskName))
                {
                    // ReadXMLSettings returns null on any read failure. The ModuleName check then
                    // throws, the catch logs it and no row is added.
                    _AzureTaskSettings = ReadXMLSettings(xmlPath + "\\TaskSettings.xml");
                    // Only "Azure Manager" tasks are listed here; ScheduleUI reads the same
                    // folders and keeps the "Azure Reports" ones.
                    if (_AzureTaskSettings.ModuleName == "Azure Manager")
                    {
                        objschedule = _scheduletaskSettings.LoadScheduleSettings(TaskName);
                        objSettings.TaskName = TaskName;
                        objSettings.Runas = objschedule.UserName;
                        objSettings.ScheduleDesc = _AzureTaskSettings.TaskDescription;
                        objSettings.TenantName = _AzureTaskSettings.TenantDetails.TenantName;
                        var list = _AzureTaskSettings.VMDetails.ToList();
                        string vmNames = "";
                        foreach (VMProperties vm in list)
                        {
                            // Names are joined with " ," and only trailing commas are trimmed, so
                            // VMs a and b give "a ,b " with the trailing space kept.
                            vmNames += vm.VMName + " ,";
                        }
                        objSettings.VMName = vmNames.TrimEnd(new Char[] { ',' });
                        // Start and end times come from the first VM only. An empty VM list makes
                        // list[0] throw, so the task is logged and not shown.
                        objSettings.StartTime = list[0].StartTime;
                        objSettings.EndTime = list[0].EndTime;
                        objSettings.ReportName = _AzureTaskSettings.ReportDetails.ReportName;
                        // Replacement needs both the edit flag and the XML's TaskName to equal the
                        // folder name. The selected row is removed and the new one added at the
                        // end, so an edited task moves to the bottom of the list.
                        if (_AzureTaskSettings.TaskName == TaskName && isEdit)
                        {
                            ManagerTaskSettings oldTask = lstScheduleTasks.SelectedItem as ManagerTaskSettings;
                            lstManagerTaskDetails.Remove(oldTask);
                            lstManagerTaskDetails.Add(objSettings);
                        }
                        else
                        {
                            lstManagerTaskDetails.Add(objSettings);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ScheduleManagerUI", "GetTaskSettings", new string[] { ex.Message });
            }
            finally { objschedule = null; _AzureTaskSettings = null; }
        }

        private AzureTaskSettings ReadXMLSettings(string FilePath)
        {
            AzureTaskSettings _AzureTaskSettings = null;
            XmlSerializer settingsSerializer = null;
            FileStream fsRead = null;
            XmlReader settingReader = null;
            try
            {
                // FileMode.Open throws if TaskSettings.xml is missing; the catch logs it and null
                // is returned.
                fsRead = new FileStream(FilePath, FileMode.Open);
                settingReader = XmlReader.Create(fsRead);
                settingsSerializer = new XmlSerializer(typeof(AzureTaskSettings));
                _AzureTaskSettings = settingsSerializer.Deserialize(settingReader) as AzureTaskSettings;
                fsRead.Close();
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("Schedule", "ReadXMLSettings", new string[] { ex.Message });
            }
            finally
            {
                // The reader is disposed before the stream it wraps, whether deserialization
                // succeeded or not.
                if (settingReader != null)
                    settingReader.Dispose();

                if (fsRead != null)
                    fsRead.Dispose();
            }
            return _AzureTaskSettings;
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Loaded can fire again when the control re-enters the visual tree. The flag keeps the
            // tasks from being read and appended twice.
            if (!isLoaded)
            {
                LoadTaskSettings();
                isLoaded = true;
            }
        }
    }

}
