/*
 * Lists scheduled "Azure Reports" tasks, lets the user add, edit and delete them, and opens the
 * selected task's export folder. Tasks are read from per-task folders under the "Task Settings"
 * path. GetTaskDetails keeps a task only when the scheduler knows it and its TaskSettings.xml,
 * deserialized by ReadXMLSettings, names that module. It then builds a TaskSettings row, filling
 * the email and export fields only when those options are on. Add and edit open ScheduleWindow and
 * re-read the one task afterwards, with isEdit choosing between replace and append. Selecting a
 * row stores its export path in expoPath for the hyperlink to open; the expander is enabled on
 * selection and disabled once the list is empty.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;
using System.IO;
using System.Xml.Serialization;
using System.Xml;
using Pelvera.Enterprise.Services.Logging;
using PelveraTaskScheduler;
using Azure_Management_Suite_Common;
using System.Xml.Linq;
using System.Diagnostics;

namespace Azure_Management_Suite
{
    /// <summary>
    /// Interaction logic for ScheduleUI.xaml
    /// </summary>
    public partial class ScheduleUI : UserControl
    {
        private const string CLASS_NAME = "ScheduleUI";
        private bool isLoaded = false;
        /// <summary>
        /// Chooses in GetTaskDetails between replacing the selected row (true, edit only) and
        /// appending. Each caller sets it right before the call.
        /// </summary>
        private bool isEdit = false;
        ObservableCollection<TaskSettings> lstTaskDetails = new ObservableCollection<TaskSettings>();
        /// <summary>
        /// Written by the selection handler and read by the hyperlink handler; its ExportPath stays
        /// null until a row is first selected.
        /// </summary>
        ExportedPath expoPath = new ExportedPath();

        public ScheduleUI()
        {
            InitializeComponent();
        }

        private void btnAdd_click(object sender, RoutedEventArgs e)
        {
            ScheduleWindow objwindow = new ScheduleWindow();
            objwindow.Owner = Window.GetWindow(this);
            objwindow.ShowDialog();
            if ((bool)objwindow.DialogResult == true)
            {
                // The folder is found by the trimmed name left in the dialog's text box.
                string TStatus = System.IO.Path.Combine(Product.CurrentPath("Task Settings", true), objwindow.txtTaskName.Text.Trim());
                // False so the new task is appended rather than swapped for the selected row.
                isEdit = false;
                GetTaskDetails(objwindow.txtTaskName.Text.Trim(),TStatus);
                if (lstTaskDetails.Count == 0)
                    lstScheduleTasks.ItemsSource = lstTaskDetails;
            }
        }

        private void LoadTaskSettings()
        {      
            try
            {
                string taskSettingsDirPath = Product.CurrentPath("Task Settings",true);
                if (System.IO.Directory.Exists(taskSettingsDirPath))
                {
                    // Each subfolder name is a task name, and isEdit is cleared for each folder so
                    // every matching task is appended.
                    foreach (string dir in Directory.GetDirectories(taskSettingsDirPath))
                    {
                        string taskname = System.IO.Path.GetFileName(dir);
                        isEdit = false;
                        GetTaskDetails(taskname,dir);
                    }
                    lstScheduleTasks.ItemsSource = lstTaskDetails;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ScheduleUI", "LoadTaskSettings", new string[] { ex.Message });
            }
        }

        private void GetTaskDetails(string TaskName, string xmlPath)
        {
            TaskSettings objSettings = new TaskSettings();
            AzureTaskSettings _AzureTaskSettings = null;
            ScheduleTaskSettings _scheduletaskSettings = new ScheduleTaskSettings();
            ScheduleTaskSettings objschedule = null;

            try
            {
                // Tasks the scheduler does not know are skipped even if their folder remains.
                if (_scheduletaskSettings.IsTaskExists(TaskName))
                {
                    // A failed read returns null, so the ModuleName check throws and the catch
                    // logs it; the task gets no row.
                    _AzureTaskSettings = ReadXMLSettings(xmlPath + "\\TaskSettings.xml");
                    // Only "Azure Reports" tasks appear here; ScheduleManagerUI keeps the "Azure
                    // Manager" ones from the same folders.
                    if (_AzureTaskSettings.ModuleName == "Azure Reports")
                    {
                        objschedule = _scheduletaskSettings.LoadScheduleSettings(TaskName);
                        objSettings.Runas = objschedule.UserName;
                        objSettings.TaskName = TaskName;
                        objSettings.ScheduleDesc = _AzureTaskSettings.TaskDescription;
                        objSettings.TenantName = _AzureTaskSettings.TenantDetails.TenantName;
                        // Email and export fields stay null on the row when those options are off.
                        if (_AzureTaskSettings.EmailDetails.IsEmail)
                        {
                            objSettings.Email = _AzureTaskSettings.EmailDetails.ToAddress;
                        }
                        if (_AzureTaskSettings.ExportDetails.IsExport)
                        {
                            objSettings.ExportAs = _AzureTaskSettings.ExportDetails.ExportFormat;
                            objSettings.ExportFolder = _AzureTaskSettings.ExportDetails.ExportPath;
                        }
                        // Category and name are joined with "->", e.g. category Usage and name
                        // Daily give "Usage->Daily".
                        objSettings.ReportType = _AzureTaskSettings.ReportDetails.ReportCategory + "->" + _AzureTaskSettings.ReportDetails.ReportName;

                        // Replacement needs isEdit and the XML's TaskName equal to the folder
                        // name. The selected row is removed and the rebuilt one appended, so an
                        // edited task moves to the end of the list.
                        if (_AzureTaskSettings.TaskName == TaskName && isEdit)
                        {
                            TaskSettings oldTask = lstScheduleTasks.SelectedItem as TaskSettings;
                            lstTaskDetails.Remove(oldTask);
                            lstTaskDetails.Add(objSettings);
                        }
                        else
                        {
                            lstTaskDetails.Add(objSettings);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ScheduleUI", "GetTaskSettings", new string[] { ex.Message });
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
                // FileMode.Open throws when the file is missing; the catch logs it and the method
                // returns null.
                fsRead = new FileStream(FilePath, FileMode.Open);
                settingReader = XmlReader.Create(fsRead);
                settingsSerializer = new XmlSerializer(typeof(AzureTaskSettings));
                _AzureTaskSettings = settingsSerializer.Deserialize(settingReader) as AzureTaskSettings;
                fsRead.Close();
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ScheduleUI", "ReadXMLSettings", new string[] { ex.Message });
            }
            finally
            {
                // Disposes the reader before its underlying stream, on success and failure alike.
                if (settingReader != null)
                    settingReader.Dispose();

                if (fsRead != null)
                    fsRead.Dispose();
            }
            return _AzureTaskSettings;
        }

        private void btnEdit_Click(object sender, RoutedEventArgs e)
        {                
            TaskSettings _TaskSettings = lstScheduleTasks.SelectedItem as TaskSettings;
            ScheduleWindow objwindow = new ScheduleWindow(_TaskSettings.TaskName);
            objwindow.Owner = Window.GetWindow(this);
            // Appends the task name, so task Nightly adds " (Nightly)" to the dialog title.
            objwindow.Title = objwindow.Title + " (" + _TaskSettings.TaskName + ")";
            objwindow.ShowDialog();
            if ((bool)objwindow.DialogResult == true)
            {
                string TStatus = System.IO.Path.Combine(Product.CurrentPath("Task Settings", true), objwindow.txtTaskName.Text.Trim());
                isEdit = true;
                // True so GetTaskDetails replaces the selected row with the re-read task.
                GetTaskDetails(objwindow.txtTaskName.Text.Trim(), TStatus);
                if (lstTaskDetails.Count == 0)
                    lstScheduleTasks.ItemsSource = lstTaskDetails;
            }    
        }

        private void btnDelete_Click(object sender, RoutedEventArgs e)
        {
            TaskSettings selectedTask = lstScheduleTasks.SelectedItem as TaskSettings;
            // A null selection, or a selected item that is not a TaskSettings, returns before the
            // confirmation prompt.
            if (selectedTask == null)
                return;
            MessageBoxResult Result = MessageBox.Show("Are you sure you want to delete the task '" + selectedTask.TaskName + "'?", "SELLETO",
                 MessageBoxButton.YesNo, MessageBoxImage.Asterisk);
            if (Result == MessageBoxResult.Yes)
                DeleteTask(selectedTask);
        }

        private void DeleteTask(TaskSettings HostControlDetails)
        {
            //Get the task settings folder of the task.
            string scheduledPath = Product.CurrentPath("Task Settings",true); 
            scheduledPath = System.IO.Path.Combine(scheduledPath, HostControlDetails.TaskName);
            ScheduleTaskSettings objScheduleTaskSettings = new ScheduleTaskSettings();
            try
            {
                try
                {
                    // Folder removal has its own catch. A failure there is logged, and the
                    // scheduler entry and row are still removed.
                    if (Directory.Exists(scheduledPath))
                    {
                        Directory.Delete(scheduledPath,true);
                    }
                }
                catch (Exception ex)
                {
                    LogService.WriteToLog("ScheduleUI", "DeleteTask - Directory Exists", new string[] { ex.Message });
                }

                // If this throws, the outer catch logs it and the row stays listed.
                objScheduleTaskSettings.DeleteTask(HostControlDetails.TaskName);
                lstTaskDetails.Remove(HostControlDetails);
                // The expander is disabled once the last row is gone, the reverse of the selection
                // handler enabling it.
                if (lstScheduleTasks.Items.Count == 0)
                {
                    expander.IsEnabled = false;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ScheduleUI", "DeleteTask", new string[] { ex.Message });
            }
            finally
            {
                objScheduleTaskSettings = null;
            }
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Loaded can fire again when the control re-enters the visual tree. The flag stops
            // tasks from being appended a second time.
            if (!isLoaded)
            {
                LoadTaskSettings();
                isLoaded = true;
            }
        }

        private void Hyperlink_Click(object sender, RoutedEventArgs e)
        {
            string exportPath = "";
            try
            {
                // ExportPath is null until a row has been selected, and in that case the click
                // does nothing.
                if (expoPath.ExportPath != null)
                {
                    exportPath = expoPath.ExportPath;

                    if (Directory.Exists(exportPath))
                    {
                        Process.Start(exportPath);
                    }
                    else
                    {
                        MessageBox.Show("The " + exportPath + " path does not exist in the application path" , "SELLETO", MessageBoxButton.OK, MessageBoxImage.Warning);
                    }
                    
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ScheduleUI", "Hyperlink_Click", new string[] { ex.Message });
            }
        }

        private void lstScheduleTasks_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            string taskname = "";
            string exportfolder = "";
            string exportpath = "";
            
            try
            {                
                if (lstScheduleTasks.SelectedItem != null)
                {
                    expander.IsEnabled = true;
                    // Only the first selected item is used; the loop breaks after it.
                    System.Collections.IList items = lstScheduleTasks.SelectedItems;
                    foreach (TaskSettings _TaskSettings in items)
                    {
                        exportfolder = _TaskSettings.ExportFolder;
                        taskname = _TaskSettings.TaskName;

                        // Export folder and task name are joined with a backslash, e.g. D:\Exports
                        // and Nightly give D:\Exports\Nightly. With export off, ExportFolder is
                        // null, concatenation treats it as empty, and the result is \Nightly.
                        exportpath = exportfolder + "\\" + taskname;
                        break;                       
                    }

                    expoPath.ExportPath = exportpath;
                }
                            
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("ScheduleUI", "lstScheduleTasks_SelectionChanged", new string[] { ex.Message });
            }
        }
    }

    /// <summary>
    /// One row of the report schedule list, filled by GetTaskDetails; the fields for a disabled
    /// email or export option stay null.
    /// </summary>
    public class TaskSettings
    {
        public string TaskName { get; set; }
        public string Runas { get; set; }
        public string ScheduleDesc { get; set; }
        public string ReportType { get; set; }
        public string TenantName { get; set; }
        public string ExportAs { get; set; }
        public string ExportFolder { get; set; }
        public string Email { get; set; }
        public string ReportName { get; set; }
    }

    /// <summary>
    /// Holds the export path that the selection handler writes and the hyperlink handler opens.
    /// </summary>
    public class ExportedPath
    {
        public string ExportPath { get; set; }
    }
}
