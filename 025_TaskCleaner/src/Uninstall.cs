/*
 * A Windows Forms wizard that removes the application either by launching its Windows Installer
 * uninstall or by first clearing its SQL Server databases, scheduled tasks, stored credentials and
 * data folders. The constructor refuses to start while the application runs in the same session.
 * Next and Back walk three tab pages and decide which buttons are enabled. Finish reads the
 * selected radio button and runs one of two paths. The cleanup path resolves folders from the
 * configuration file, drops databases using per-product SQL settings, calls DoCleanUP, deletes
 * files and then starts the installer. The static SQL helpers share connection handling through
 * OpenSQLConnection and CloseSQLCOnnection.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Windows.Forms;
using System.Xml.Linq;
using Azure_Management_Suite_Common;
using Pelvera.Enterprise.Services.Logging;
using Pelvera.Windows.Application.Logging;
using Pelvera.Windows.Management;
using PelveraTaskScheduler;

namespace TaskCleaner
{
	public class Uninstall : Form
	{
		public Uninstall()
		{
			try
			{
				// Only processes in the caller's own session count, so instances run by other
				// logged-on users do not block the wizard.
				IEnumerable<Process> source = from proName in Process.GetProcessesByName("ARKWE").Cast<Process>()
				where proName.SessionId == Process.GetCurrentProcess().SessionId
				select proName;
				Process[] array = source.ToArray<Process>();
				// No matching process is tolerated; with one or more the wizard refuses and
				// the form is never initialised.
				if (array.Count<Process>() == 0)
				{
					InitializeComponent();
				}
				else
				{
					MessageBox.Show("Uninstall Wizard is unable to proceed as ARKWE application is running currently. Close all ARKWE application instances and try again.", "ARKWE Wizard", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
					// The form is closed without InitializeComponent having run, so the wizard
					// never shows its pages.
					Close();
				}
			}
			catch (Exception ex)
			{
				// A failure while listing processes is shown to the user, and the form is left
				// uninitialised.
				MessageBox.Show(ex.Message, "Uninstaller", MessageBoxButtons.OK, MessageBoxIcon.Hand);
			}
		}

		private void TaskCancelButton_Click(object sender, EventArgs e)
		{
			try
			{
				Close();
			}
			catch (Exception)
			{
				MessageBox.Show("Cancel", "Uninstaller", MessageBoxButtons.OK, MessageBoxIcon.Hand);
			}
		}

		private void NextButton_Click(object sender, EventArgs e)
		{
			try
			{
				// advance stays false on the last page, so SelectedIndex is only ever raised from
				// page 0 or page 1.
				bool advance = false;
				// All three buttons are disabled first, and each branch re-enables only what the
				// destination page allows.
				BackButton.Enabled = false;
				NextButton.Enabled = false;
				FinishButton.Enabled = false;
				// Moving from page 0 to page 1 (the option choice) enables Back and Next; moving
				// from page 1 to page 2 enables Back and Finish.
				if (tabControl1.SelectedIndex == 0)
				{
					NextButton.Enabled = true;
					BackButton.Enabled = true;
					advance = true;
				}
				else if (tabControl1.SelectedIndex == 1)
				{
					BackButton.Enabled = true;
					FinishButton.Enabled = true;
					advance = true;
				}
				if (advance)
				{
					tabControl1.SelectedIndex++;
				}
			}
			catch (Exception)
			{
				MessageBox.Show("Next", "Uninstaller", MessageBoxButtons.OK, MessageBoxIcon.Hand);
			}
		}

		private void BackButton_Click(object sender, EventArgs e)
		{
			try
			{
				// Button states here depend on the page being left: leaving page 1 for page 0
				// enables only Next, and leaving page 2 for page 1 enables Back and Next.
				BackButton.Enabled = false;
				NextButton.Enabled = false;
				FinishButton.Enabled = false;
				if (tabControl1.SelectedIndex == 0)
				{
					NextButton.Enabled = true;
				}
				else if (tabControl1.SelectedIndex  == 1)
				{
					BackButton.Enabled = false;
					NextButton.Enabled = true;
				}
				else
				{
					NextButton.Enabled = true;
					BackButton.Enabled = true;
				}
				tabControl1.SelectedIndex--;
			}
			catch (Exception)
			{
				MessageBox.Show("Back", "Uninstaller", MessageBoxButtons.OK, MessageBoxIcon.Hand);
			}
		}

		private void FinishButton_Click(object sender, EventArgs e)
		{
			string dataPath = string.Empty;
			// The local dataPath hides the field of the same name, so the field is not changed by
			// this method.
			string productFolder;
			string machineDatabase = string.Empty;
			string documentsDataFolder = string.Empty;
			string configFolder = string.Empty;
			string configFile = string.Empty;
			// UninstallVmmsOption is checked by default. If neither option is checked, the method
			// only reaches Close().
			if (UninstallVmmsOption.Checked)
			{
				try
				{
					string programDataFolder = string.Format("{0}\\{1}\\{2}\\{3}", new object[]
					{
						Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
						"Pelvera",
						"ARKWE",
						"9x"
					});
					try
					{
						if (Directory.Exists(programDataFolder))
						{
							// The delete is recursive, and a failure here is only logged, so the
							// installer is still launched.
							Directory.Delete(programDataFolder, true);
						}
						string text4 = string.Format("{0}\\{1}\\{2}\\{3}", new object[]
						{
							Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
							"Pelvera",
							"ARKWE",
							"9x"
						});
						if (Directory.Exists(text4))
						{
							Directory.Delete(text4, true);
						}
					}
					catch (Exception ex)
					{
						LogService.WriteToLog("Uninstall Application", "CleanScheduleTask-Finish_button", new string[]
						{
							ex.Message
						});
					}
					// Process.Start does not wait, so the deletes below run while Windows
					// Installer is still removing the product. The /qb- switch asks for basic
					// progress UI with no final dialog.
					Process.Start("MsiExec.exe", "/uninstall {4093A481-EDF3-4996-9B76-13659088F3E5} /qb-");
					if (File.Exists(ARKWECommon.mGlob.RetrieveDataFromConfiguration() + "\\ARKWEErrorLog.txt"))
					{
						// The writer is closed before the delete, because an open writer would
						// keep the log file in use.
						ErrorLog.CloseErrorLogWriter(this.errorLogWriter);
						File.Delete(ARKWECommon.mGlob.RetrieveDataFromConfiguration() + "\\ARKWEErrorLog.txt");
					}
					if (File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.Desktop) + "\\Admin Report Kit for Windows Enterprise v9.0.lnk"))
					{
						File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.Desktop) + "\\Admin Report Kit for Windows Enterprise v9.0.lnk");
					}
				}
				catch (Exception ex)
				{
					// Any exception in this branch lands here, including one from the log or
					// shortcut deletes after the installer started. The user is then sent to
					// Programs and Features.
					MessageBox.Show("ARKWE Uninstall Wizard is unable to invoke Windows Installer program to remove ARKWE application." + Environment.NewLine + Environment.NewLine + ex.Message + "Please uninstall ARKWE application manually through Control Panel.", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
					try
					{
						Process.Start("control.exe", "appwiz.cpl");
					}
					catch (Exception)
					{
					}
				}
			}
			else if (CleanupWorkerFilesOption.Checked)
			{
				try
				{
					try
					{
						configFolder = string.Format("{0}\\{1}\\{2}\\{3}", new object[]
						{
							Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
							"Pelvera",
							"ARKWE",
							"9x"
						});
						// The configuration file sits inside configFolder, and both are removed
						// only after DoCleanUP.
						configFile = string.Format("{0}\\\\ARKWEConfiguration.xml", configFolder);
						documentsDataFolder = string.Format("{0}\\{1}", Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments), CommonProject.Product.appDataFolderName);
						// With no configuration file, dataPath falls back to the same Documents
						// folder as documentsDataFolder.
						if (!File.Exists(configFile))
						{
							dataPath = string.Format("{0}\\{1}", Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments), CommonProject.Product.appDataFolderName);
						}
						else
						{
							XDocument xdocument = XDocument.Load(configFile);
							// When several CommonAppDataPath elements exist, the last one wins. If
							// there are none, dataPath stays empty and the Directory.Exists check
							// below skips it.
							IEnumerable<XElement> source = xdocument.Descendants("CommonAppDataPath");
							foreach (XElement xelement in source)
							{
								try
								{
									dataPath = xelement.Value;
								}
								catch (Exception)
								{
								}
							}
						}
					}
					catch (Exception ex)
					{
						LogService.WriteToLog("Uninstall Application", "FinishButton_Click - AppdataFolder", new string[]
						{
							ex.Message
						});
					}
					try
					{
						// Each name is mapped to a product folder, and that folder's SQL settings
						// are loaded into the SQl* fields before the existence check and drop.
						this.getDatabase = GetReportDataBaseName();
						if (this.getDatabase.Count > 0)
						{
							foreach (string database in this.getDatabase)
							{
								productFolder = GetProdcutFolderName(database);
								// The SQl* fields persist across iterations. If a product's
								// settings file is missing, the previous product's server and
								// credentials are reused.
								GetSqlServerSettingsFromXML(productFolder, ref this.SQlAuth, ref this.SQlServerName, ref this.SQlUserName, ref this.SQlPassword);
								if (DoesDatabaseExist(database, this.SQlServerName, this.SQlUserName, this.SQlPassword, this.SQlAuth, ref this.Error))
								{
									DeleteDataBase(database, this.SQlServerName, this.SQlUserName, this.SQlPassword, this.SQlAuth);
								}
								if (this.getDatabase != null)
								{
									// Each product also has a per-machine database, for example Db
									// on machine PC1 gives Db-PC1, which is dropped with the same
									// settings.
									machineDatabase = database + "-" + Environment.MachineName;
									if (DoesDatabaseExist(machineDatabase, this.SQlServerName, this.SQlUserName, this.SQlPassword, this.SQlAuth, ref this.Error))
									{
										DeleteDataBase(machineDatabase, this.SQlServerName, this.SQlUserName, this.SQlPassword, this.SQlAuth);
									}
								}
							}
						}
					}
					catch (Exception ex)
					{
						LogService.WriteToLog("Uninstall Application", "FinishButton_Click - DB Deletion Process", new string[]
						{
							ex.Message
						});
					}
					// Scheduled tasks, stored profiles and task entries go after the databases (whose
					// settings and passwords they remove) and before the configuration file that
					// names the product path, since the task settings live under that path.
					DoCleanUP();
					try
					{
						if (File.Exists(configFile))
						{
							File.Delete(configFile);
						}
						if (Directory.Exists(configFolder))
						{
							Directory.Delete(configFolder, true);
						}
					}
					catch (Exception ex)
					{
						LogService.WriteToLog("Uninstall Application", "FinishButton_Click - AppdataFolder", new string[]
						{
							ex.Message
						});
					}
					// These deletes have no local catch. A failure skips the installer launch and
					// shows the manual-uninstall message.
					if (Directory.Exists(dataPath))
					{
						Directory.Delete(dataPath, true);
					}
					if (Directory.Exists(documentsDataFolder))
					{
						Directory.Delete(documentsDataFolder, true);
					}
					Process.Start("MsiExec.exe", "/uninstall {4093A481-EDF3-4996-9B76-13659088F3E5} /qb-");
					if (File.Exists(ARKWECommon.mGlob.RetrieveDataFromConfiguration() + "\\ARKWEErrorLog.txt"))
					{
						ErrorLog.CloseErrorLogWriter(this.errorLogWriter);
						File.Delete(ARKWECommon.mGlob.RetrieveDataFromConfiguration() + "\\ARKWEErrorLog.txt");
					}
					if (File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.Desktop) + "\\Admin Report Kit for Windows Enterprise v9.0.lnk"))
					{
						File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.Desktop) + "\\Admin Report Kit for Windows Enterprise v9.0.lnk");
					}
				}
				catch (Exception ex)
				{
					MessageBox.Show("Pelvera ARKWE Uninstall Wizard is unable to invoke Windows Installer program to remove ARKWE application." + Environment.NewLine + Environment.NewLine + ex.Message + "Please uninstall ARKWE application manually through Control Panel.", "ARKWE Uninstall Wizard", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
					try
					{
						Process.Start("control.exe", "appwiz.cpl");
					}
					catch (Exception)
					{
					}
				}
			}
			// Close runs on every path, whether or not a step failed.
			Close();
		}

		/// <summary>
		/// The three names are fixed and their order decides the order in which databases are
		/// dropped in FinishButton_Click.
		/// </summary>
		public static List<string> GetReportDataBaseName()
		{
			List<string> list = new List<string>();
			try
			{
				list.Add("ARKWE");
				list.Add("ARKWEAzure");
				list.Add("ARKWEHyperV");
			}
			catch (Exception ex)
			{
				LogService.WriteToLog("Uninstall Application", "GetReportDataBaseName", new string[]
				{
					ex.Message
				});
			}
			return list;
		}

		/// <summary>
		/// The check connects to master and runs a parameterised query against sys.databases. The
		/// name comparison ignores case. A failed connection or query yields false.
		/// </summary>
		public static bool DoesDatabaseExist(string databaseName, string SqlServerName, string SqlUserName, string SqlPassword, short SqlAuthentication, ref string Error)
		{
			bool result = false;
			SqlConnection sqlConnection = null;
			try
			{
				if (Uninstall.OpenSQLConnection(SqlServerName, SqlUserName, SqlPassword, SqlAuthentication, "master", out sqlConnection) && sqlConnection != null && sqlConnection.State == ConnectionState.Open)
				{
					SqlCommand sqlCommand = new SqlCommand("SELECT name from SYS.DATABASES WHERE name=@name", sqlConnection);
					sqlCommand.Parameters.AddWithValue("@name", databaseName ?? string.Empty);
					object obj = sqlCommand.ExecuteScalar();
					sqlCommand.Dispose();
					if (obj != null && string.Compare(obj.ToString(), databaseName, StringComparison.InvariantCultureIgnoreCase) == 0)
					{
						result = true;
					}
				}
				Uninstall.CloseSQLCOnnection(sqlConnection);
			}
			catch (Exception)
			{
			}
			return result;
		}

		/// <summary>
		/// A SqlAuthentication of 0 selects integrated Windows security and 1 selects a SQL login.
		/// Any other value returns false with connection left null.
		/// </summary>
		public static bool OpenSQLConnection(string ServerName, string UserName, string Password, short SqlAuthentication, string databaseName, out SqlConnection connection)
		{
			bool result = false;
			connection = null;
			try
			{
				SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder();
				builder.DataSource = ServerName ?? string.Empty;
				builder.InitialCatalog = databaseName ?? string.Empty;
				builder.MultipleActiveResultSets = true;
				if (SqlAuthentication == 0)
				{
					builder.IntegratedSecurity = true;
					connection = new SqlConnection(builder.ConnectionString);
					connection.Open();
					result = true;
				}
				else if (SqlAuthentication == 1)
				{
					builder.UserID = UserName ?? string.Empty;
					builder.Password = Password ?? string.Empty;
					connection = new SqlConnection(builder.ConnectionString);
					connection.Open();
					result = true;
				}
			}
			catch (Exception)
			{
				result = false;
			}
			return result;
		}

		/// <summary>
		/// The settings file is read from the product's Settings folder, or the root Settings
		/// folder when strProductName is empty, for example when the first database name maps to an
		/// empty folder.
		/// </summary>
		public static bool GetSqlServerSettingsFromXML(string strProductName, ref short Authenticationmode, ref string ServerName, ref string UserName, ref string Password)
		{
			string text = string.Empty;
			bool result = false;
			DataSet dataSet = new DataSet();
			DataTable dataTable = new DataTable("tblSQLServerSettings");
			DataColumn column = new DataColumn("DATABASE");
			dataTable.Columns.Add(column);
			column = new DataColumn("Iswindows");
			dataTable.Columns.Add(column);
			column = new DataColumn("SQLServerName");
			dataTable.Columns.Add(column);
			column = new DataColumn("SQLServerUserName");
			dataTable.Columns.Add(column);
			column = new DataColumn("IsSingleDatabaseSupported");
			dataTable.Columns.Add(column);
			try
			{
				try
				{
					if (string.IsNullOrEmpty(strProductName))
					{
						text = CommonProject.Product.CurrentPath("Settings\\SQLServerDetails.xml", true);
					}
					else
					{
						text = CommonProject.Product.CurrentPath(strProductName + "\\Settings\\SQLServerDetails.xml", true);
					}
					if (File.Exists(text))
					{
						dataSet.ReadXml(text);
						// The table built above is replaced by the one the XML defines, so its
						// columns only matter if this lookup fails.
						dataTable = dataSet.Tables["Database details"];
						if (dataTable != null && dataTable.Rows.Count > 0)
						{
							foreach (DataRow dataRow in dataTable.Rows)
							{
								ServerName = dataRow["SqlServerName"].ToString();
								// Only the exact text True selects Windows authentication (0), and
								// every other value selects a SQL login (1). With several rows,
								// the last row's values are kept.
								if (dataRow["Iswindows"].ToString() == "True")
								{
									Authenticationmode = 0;
								}
								else
								{
									Authenticationmode = 1;
								}
								UserName = dataRow["SQLServerUserName"].ToString();
								// Password is set only when a stored profile exists for the user
								// name. Otherwise the caller's previous value is left in place.
								if (ARKWECommon.ProfileManagment.IsProfileExists(UserName))
								{
									NetworkCredential networkCredential = (NetworkCredential)ARKWECommon.ProfileManagment.GetNetworkCredential(ref UserName);
									Password = networkCredential.Password;
									networkCredential = null;
								}
							}
							// true means the file existed and held at least one row. A missing
							// file leaves every ref argument unchanged.
							result = true;
						}
					}
				}
				catch (Exception)
				{
					result = false;
				}
			}
			finally
			{
				if (dataTable != null)
				{
					dataTable.Dispose();
					dataSet.Dispose();
				}
			}
			return result;
		}

		/// <summary>
		/// The connection opens on the target database, so each command begins with USE master to
		/// switch away before the drop.
		/// </summary>
		public static bool DeleteDataBase(string DatabaseName, string SqlServerName, string SqlUserName, string SqlPassword, short SqlAuthentication)
		{
			SqlCommand sqlCommand = new SqlCommand();
			bool result = false;
			SqlConnection sqlConnection = null;
			try
			{
				try
				{
					if (Uninstall.OpenSQLConnection(SqlServerName, SqlUserName, SqlPassword, SqlAuthentication, DatabaseName, out sqlConnection) && sqlConnection != null && sqlConnection.State == ConnectionState.Open)
					{
						// Closing brackets are doubled for bracket quoting, for example a]b
						// becomes [a]]b].
						string quotedName = (DatabaseName ?? string.Empty).Replace("]", "]]");
						sqlCommand.Connection = sqlConnection;
						try
						{
							// SINGLE_USER WITH ROLLBACK IMMEDIATE disconnects other sessions. Its
							// failure is ignored so the drop is still attempted.
							sqlCommand.CommandText = "USE master ALTER DATABASE [" + quotedName + "] SET SINGLE_USER WITH ROLLBACK IMMEDIATE";
							sqlCommand.ExecuteNonQuery();
						}
						catch (Exception)
						{
						}
						sqlCommand.CommandText = "Use master Drop Database [" + quotedName + "]";
						sqlCommand.ExecuteNonQuery();
						// true is returned only when the DROP statement did not throw.
						result = true;
					}
				}
				catch (Exception)
				{
				}
			}
			finally
			{
				sqlCommand = null;
				Uninstall.CloseSQLCOnnection(sqlConnection);
			}
			return result;
		}

		public static void CloseSQLCOnnection(SqlConnection objSQLcon)
		{
			// A connection that never reached the Open state is not closed or disposed here.
			if (objSQLcon != null && objSQLcon.State == ConnectionState.Open)
			{
				objSQLcon.Close();
				objSQLcon.Dispose();
				objSQLcon = null;
			}
		}

		/// <summary>
		/// The SQL cleanup runs only when DatabaseInfo found the settings file and filled the
		/// shared Common settings. Each later step catches its own errors, so one failing step does
		/// not skip the rest.
		/// </summary>
		private void DoCleanUP()
		{
			try
			{
				if (this.DatabaseInfo())
				{
					this.CleanSQLRelatedDetails();
				}
				this.CleanScheduleTask();
				this.CleanStoredProfiles();
				this.CleanTaskEntries();
			}
			catch (Exception ex)
			{
				LogService.WriteToLog("Uninstall Application", "DoCleanUp", new string[]
				{
					ex.Message
				});
			}
		}

		/// <summary>
		/// The SQL Server settings file sits under the product's root path. Without it the method
		/// returns false and no database work follows.
		/// </summary>
		private bool DatabaseInfo()
		{
			string text = string.Empty;
			text = Path.Combine(CommonProject.Product.CurrentPath(string.Empty, true), "Settings");
			text = Path.Combine(text, "SQLServerDetails.xml");
			bool result = false;
			try
			{
				if (!File.Exists(text))
				{
					result = false;
				}
				else
				{
					bool windowsAuth = false;
					string serverName = "";
					string userName = "";
					// The out flags mean: windowsAuth true selects Windows authentication, while
					// serverName and userName hold the server and user for a SQL login.
					Common.FindDatabase(text, ref windowsAuth, ref serverName, ref userName);
					if (windowsAuth)
					{
						Common.CurrentAuthMode = Common.AuthenticationMode.WindowsAuthentication;
					}
					else
					{
						Common.CurrentAuthMode = Common.AuthenticationMode.SQLAuthentication;
						Common.SQLServerName = serverName;
						Common.SQLServerUserName = userName;
						// For a SQL login, the password comes from the stored profile named after
						// the user.
						Common.SQLServerUserPassword = ARKWECommon.ProfileManagment.GetPasswordForProfile(Common.SQLServerUserName);
					}
					result = true;
				}
			}
			catch (Exception ex)
			{
				LogService.WriteToLog("Uninstall Application", "DatabaseInfo", new string[]
				{
					ex.Message
				});
			}
			return result;
		}

		/// <summary>
		/// The settings come from the static Common fields set by DatabaseInfo. The per-machine
		/// database is dropped before the base one.
		/// </summary>
		private void CleanSQLRelatedDetails()
		{
			string error = "";
			try
			{
				string azureDatabase = "ARKWEAzure";
				short authMode;
				if (Common.CurrentAuthMode == Common.AuthenticationMode.WindowsAuthentication)
				{
					authMode = 0;
				}
				else
				{
					authMode = 1;
				}
				if (Uninstall.DoesDatabaseExist(azureDatabase + "-" + Environment.MachineName, Common.SQLServerName, Common.SQLServerUserName, Common.SQLServerUserPassword, authMode, ref error))
				{
					Uninstall.DeleteDataBase("ARKWEAzure-" + Environment.MachineName, Common.SQLServerName, Common.SQLServerUserName, Common.SQLServerUserPassword, authMode);
				}
				if (Uninstall.DoesDatabaseExist(azureDatabase, Common.SQLServerName, Common.SQLServerUserName, Common.SQLServerUserPassword, authMode, ref error))
				{
					Uninstall.DeleteDataBase("ARKWEAzure", Common.SQLServerName, Common.SQLServerUserName, Common.SQLServerUserPassword, authMode);
				}
			}
			catch (Exception ex)
			{
				LogService.WriteToLog("Uninstall Application", "CleanSQLRelatedDetails", new string[]
				{
					ex.Message
				});
			}
		}

		private void CleanScheduleTask()
		{
			string path = "";
			ScheduleTaskSettings scheduleTaskSettings = new ScheduleTaskSettings();
			try
			{
				path = CommonProject.Product.CurrentPath("Task Settings", true);
				if (Directory.Exists(path))
				{
					foreach (string taskFolder in Directory.GetDirectories(path))
					{
						// Each subfolder name under Task Settings is taken as a scheduled task
						// name, for example a folder Daily deletes the task Daily.
						scheduleTaskSettings.DeleteTask(Path.GetFileName(taskFolder));
					}
				}
			}
			catch (Exception ex)
			{
				LogService.WriteToLog("Uninstall Application", "CleanScheduleTask", new string[]
				{
					ex.Message
				});
			}
		}

		private void CleanStoredProfiles()
		{
			try
			{
				// The profiles are copied to a list first, and each deletion has its own catch, so
				// one failed credential does not stop the others.
				foreach (string profile in ARKWECommon.ProfileManagment.GetProfiles().ToList<string>())
				{
					try
					{
						if (StoredCredential.Exists(profile, StoredCredentialType.Generic))
						{
							// Only generic credentials whose target equals the profile name are
							// removed.
							StoredCredential.Delete(profile, StoredCredentialType.Generic);
						}
					}
					catch (Exception ex)
					{
						LogService.WriteToLog("TaskCleaner.Startup", "CleanStoredUserProfiles", new string[]
						{
							profile,
							ex.Message
						});
					}
				}
			}
			catch (Exception)
			{
			}
		}

		private void CleanTaskEntries()
		{
			string text = "";
			try
			{
				// The folder from the configuration is deleted recursively. Any failure is
				// ignored.
				text = CommonProject.Product.RetrieveDataFromConfiguration();
				if (Directory.Exists(text))
				{
					Directory.Delete(text, true);
				}
			}
			catch (Exception)
			{
			}
		}

		/// <summary>
		/// The Azure database maps to the folder Azure and the Hyper-V one to Hyper-V. Any other
		/// name, including the first list entry, gives an empty string, which selects the root
		/// Settings folder.
		/// </summary>
		private string GetProdcutFolderName(string strName)
		{
			string result = string.Empty;
			try
			{
				if (strName != null)
				{
					if (strName == "ARKWEAzure")
					{
						result = "Azure";
					}
					else if (strName == "ARKWEHyperV")
					{
						result = "Hyper-V";
					}
				}
			}
			catch (Exception)
			{
			}
			return result;
		}

		/// <summary>
		/// Disposes the designer's component container before the base form's resources.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Builds three wizard pages (description, option choice, confirmation) with Back and
		/// Finish initially disabled. Finish returns DialogResult.OK and Cancel returns
		/// DialogResult.Cancel. The uninstall-only option starts checked.
		/// </summary>
		private void InitializeComponent()
		{
			ComponentResourceManager componentResourceManager = new ComponentResourceManager(typeof(Uninstall));
			ContainerPanel = new Panel();
			tabControl1 = new WizardPages();
			tabPage1 = new TabPage();
			DescriptionLabel = new Label();
			tabPage2 = new TabPage();
			CleanupWorkerFilesOption = new RadioButton();
			UninstallVmmsOption = new RadioButton();
			Label2 = new Label();
			Label1 = new Label();
			tabPage3 = new TabPage();
			CleanupProcessLabel = new Label();
			BackButton = new Button();
			TaskLogo = new PictureBox();
			BannerSeperatorGroupBox = new GroupBox();
			BannerDescriptionLabel = new Label();
			NextButton = new Button();
			NavigatorSeperatorGroupBox = new GroupBox();
			FinishButton = new Button();
			BannerPanel = new Panel();
			BannerTitleLabel = new Label();
			TaskCancelButton = new Button();
			NavigationPanel = new Panel();
			ContainerPanel.SuspendLayout();
			tabControl1.SuspendLayout();
			tabPage1.SuspendLayout();
			tabPage2.SuspendLayout();
			tabPage3.SuspendLayout();
			((ISupportInitialize)TaskLogo).BeginInit();
			BannerPanel.SuspendLayout();
			NavigationPanel.SuspendLayout();
			base.SuspendLayout();
			ContainerPanel.Controls.Add(tabControl1);
			ContainerPanel.Dock = DockStyle.Fill;
			ContainerPanel.Location = new System.Drawing.Point(0, 69);
			ContainerPanel.Name = "ContainerPanel";
			ContainerPanel.Padding = new Padding(5);
			ContainerPanel.Size = new System.Drawing.Size(580, 245);
			ContainerPanel.TabIndex = 15;
			tabControl1.Controls.Add(tabPage1);
			tabControl1.Controls.Add(tabPage2);
			tabControl1.Controls.Add(tabPage3);
			tabControl1.Dock = DockStyle.Fill;
			tabControl1.Location = new System.Drawing.Point(5, 5);
			tabControl1.Name = "tabControl1";
			tabControl1.SelectedIndex = 0;
			tabControl1.Size = new System.Drawing.Size(570, 235);
			tabControl1.TabIndex = 16;
			tabPage1.BackColor = SystemColors.Control;
			tabPage1.Controls.Add(DescriptionLabel);
			tabPage1.Location = new System.Drawing.Point(4, 22);
			tabPage1.Name = "tabPage1";
			tabPage1.Padding = new Padding(3);
			tabPage1.Size = new System.Drawing.Size(562, 209);
			tabPage1.TabIndex = 0;
			tabPage1.Text = "tabPage1";
			DescriptionLabel.Dock = DockStyle.Top;
			DescriptionLabel.FlatStyle = FlatStyle.System;
			DescriptionLabel.Location = new System.Drawing.Point(3, 3);
			DescriptionLabel.Name = "DescriptionLabel";
			DescriptionLabel.Size = new System.Drawing.Size(556, 137);
			DescriptionLabel.TabIndex = 4;
			DescriptionLabel.Text = componentResourceManager.GetString("DescriptionLabel.Text");
			tabPage2.BackColor = SystemColors.Control;
			tabPage2.Controls.Add(CleanupWorkerFilesOption);
			tabPage2.Controls.Add(UninstallVmmsOption);
			tabPage2.Controls.Add(Label2);
			tabPage2.Controls.Add(Label1);
			tabPage2.Location = new System.Drawing.Point(4, 22);
			tabPage2.Name = "tabPage2";
			tabPage2.Padding = new Padding(3);
			tabPage2.Size = new System.Drawing.Size(562, 209);
			tabPage2.TabIndex = 1;
			tabPage2.Text = "tabPage2";
			CleanupWorkerFilesOption.AutoSize = true;
			CleanupWorkerFilesOption.Font = new System.Drawing.Font("Tahoma", 8.25f, FontStyle.Bold, GraphicsUnit.Point, 0);
			CleanupWorkerFilesOption.Location = new System.Drawing.Point(9, 59);
			CleanupWorkerFilesOption.Name = "CleanupWorkerFilesOption";
			CleanupWorkerFilesOption.Size = new System.Drawing.Size(367, 17);
			CleanupWorkerFilesOption.TabIndex = 17;
			CleanupWorkerFilesOption.Text = "Uninstall ARKWE application and cleanup application settings";
			CleanupWorkerFilesOption.UseVisualStyleBackColor = true;
			UninstallVmmsOption.AutoSize = true;
			UninstallVmmsOption.Checked = true;
			UninstallVmmsOption.Font = new System.Drawing.Font("Tahoma", 8.25f, FontStyle.Bold, GraphicsUnit.Point, 0);
			UninstallVmmsOption.Location = new System.Drawing.Point(9, 7);
			UninstallVmmsOption.Name = "UninstallVmmsOption";
			UninstallVmmsOption.Size = new System.Drawing.Size(182, 17);
			UninstallVmmsOption.TabIndex = 16;
			UninstallVmmsOption.TabStop = true;
			UninstallVmmsOption.Text = "Uninstall ARKWE application";
			UninstallVmmsOption.UseVisualStyleBackColor = true;
			Label2.AutoSize = true;
			Label2.FlatStyle = FlatStyle.System;
			Label2.Location = new System.Drawing.Point(43, 27);
			Label2.Name = "Label2";
			Label2.Size = new System.Drawing.Size(381, 13);
			Label2.TabIndex = 15;
			Label2.Text = "Remove all application files and uninstall ARKWE application from the machine.";
			Label1.FlatStyle = FlatStyle.System;
			Label1.Location = new System.Drawing.Point(43, 79);
			Label1.Name = "Label1";
			Label1.Size = new System.Drawing.Size(510, 31);
			Label1.TabIndex = 14;
			Label1.Text = "Remove all application files and uninstall ARKWE application from the machine. Also cleanup all scheduled tasks, task histories, log file, exported files and other reports settings.";
			tabPage3.BackColor = SystemColors.Control;
			tabPage3.Controls.Add(CleanupProcessLabel);
			tabPage3.Location = new System.Drawing.Point(4, 22);
			tabPage3.Name = "tabPage3";
			tabPage3.Size = new System.Drawing.Size(562, 209);
			tabPage3.TabIndex = 2;
			tabPage3.Text = "tabPage3";
			CleanupProcessLabel.Location = new System.Drawing.Point(5, 8);
			CleanupProcessLabel.Name = "CleanupProcessLabel";
			CleanupProcessLabel.Size = new System.Drawing.Size(553, 29);
			CleanupProcessLabel.TabIndex = 2;
			CleanupProcessLabel.Text = "Click 'Finish' button to proceed with the cleanup process or click 'Cancel' button to terminate the uninstall wizard.";
			BackButton.Anchor = (AnchorStyles.Top | AnchorStyles.Right);
			BackButton.Enabled = false;
			BackButton.Location = new System.Drawing.Point(260, 9);
			BackButton.Name = "BackButton";
			BackButton.Size = new System.Drawing.Size(75, 23);
			BackButton.TabIndex = 1;
			BackButton.Text = "< &Back";
			BackButton.UseVisualStyleBackColor = true;
			BackButton.Click += this.BackButton_Click;
			TaskLogo.Image = (Image)componentResourceManager.GetObject("TaskLogo.Image");
			TaskLogo.Location = new System.Drawing.Point(511, 2);
			TaskLogo.Name = "TaskLogo";
			TaskLogo.Size = new System.Drawing.Size(69, 64);
			TaskLogo.TabIndex = 4;
			TaskLogo.TabStop = false;
			BannerSeperatorGroupBox.Dock = DockStyle.Bottom;
			BannerSeperatorGroupBox.Location = new System.Drawing.Point(0, 66);
			BannerSeperatorGroupBox.Name = "BannerSeperatorGroupBox";
			BannerSeperatorGroupBox.Size = new System.Drawing.Size(580, 3);
			BannerSeperatorGroupBox.TabIndex = 2;
			BannerSeperatorGroupBox.TabStop = false;
			BannerDescriptionLabel.Location = new System.Drawing.Point(21, 30);
			BannerDescriptionLabel.Name = "BannerDescriptionLabel";
			BannerDescriptionLabel.Size = new System.Drawing.Size(484, 31);
			BannerDescriptionLabel.TabIndex = 1;
			BannerDescriptionLabel.Text = "This wizard helps you to cleanup and uninstall the ARKWE completely.";
			NextButton.Anchor = (AnchorStyles.Top | AnchorStyles.Right);
			NextButton.Location = new System.Drawing.Point(335, 9);
			NextButton.Name = "NextButton";
			NextButton.Size = new System.Drawing.Size(75, 23);
			NextButton.TabIndex = 2;
			NextButton.Text = "&Next >";
			NextButton.UseVisualStyleBackColor = true;
			NextButton.Click += this.NextButton_Click;
			NavigatorSeperatorGroupBox.Dock = DockStyle.Top;
			NavigatorSeperatorGroupBox.Location = new System.Drawing.Point(0, 0);
			NavigatorSeperatorGroupBox.Name = "NavigatorSeperatorGroupBox";
			NavigatorSeperatorGroupBox.Size = new System.Drawing.Size(580, 3);
			NavigatorSeperatorGroupBox.TabIndex = 0;
			NavigatorSeperatorGroupBox.TabStop = false;
			FinishButton.Anchor = (AnchorStyles.Top | AnchorStyles.Right);
			FinishButton.DialogResult = DialogResult.OK;
			FinishButton.Enabled = false;
			FinishButton.Location = new System.Drawing.Point(414, 9);
			FinishButton.Name = "FinishButton";
			FinishButton.Size = new System.Drawing.Size(75, 23);
			FinishButton.TabIndex = 3;
			FinishButton.Text = "&Finish";
			FinishButton.UseVisualStyleBackColor = true;
			FinishButton.Click += this.FinishButton_Click;
			BannerPanel.BackColor = SystemColors.Window;
			BannerPanel.Controls.Add(TaskLogo);
			BannerPanel.Controls.Add(BannerSeperatorGroupBox);
			BannerPanel.Controls.Add(BannerDescriptionLabel);
			BannerPanel.Controls.Add(BannerTitleLabel);
			BannerPanel.Dock = DockStyle.Top;
			BannerPanel.Location = new System.Drawing.Point(0, 0);
			BannerPanel.Name = "BannerPanel";
			BannerPanel.Size = new System.Drawing.Size(580, 69);
			BannerPanel.TabIndex = 13;
			BannerTitleLabel.AutoSize = true;
			BannerTitleLabel.Font = new System.Drawing.Font("Tahoma", 10.5f, FontStyle.Bold, GraphicsUnit.Point, 0);
			BannerTitleLabel.Location = new System.Drawing.Point(6, 6);
			BannerTitleLabel.Name = "BannerTitleLabel";
			BannerTitleLabel.Size = new System.Drawing.Size(259, 17);
			BannerTitleLabel.TabIndex = 0;
			BannerTitleLabel.Text = "Welcome to ARKWE Uninstall Wizard";
			TaskCancelButton.Anchor = (AnchorStyles.Top | AnchorStyles.Right);
			TaskCancelButton.DialogResult = DialogResult.Cancel;
			TaskCancelButton.Location = new System.Drawing.Point(493, 9);
			TaskCancelButton.Name = "TaskCancelButton";
			TaskCancelButton.Size = new System.Drawing.Size(75, 23);
			TaskCancelButton.TabIndex = 4;
			TaskCancelButton.Text = "&Cancel";
			TaskCancelButton.UseVisualStyleBackColor = true;
			TaskCancelButton.Click += this.TaskCancelButton_Click;
			NavigationPanel.Controls.Add(TaskCancelButton);
			NavigationPanel.Controls.Add(FinishButton);
			NavigationPanel.Controls.Add(NextButton);
			NavigationPanel.Controls.Add(BackButton);
			NavigationPanel.Controls.Add(NavigatorSeperatorGroupBox);
			NavigationPanel.Dock = DockStyle.Bottom;
			NavigationPanel.Location = new System.Drawing.Point(0, 314);
			NavigationPanel.Name = "NavigationPanel";
			NavigationPanel.Size = new System.Drawing.Size(580, 40);
			NavigationPanel.TabIndex = 14;
			base.AutoScaleDimensions = new SizeF(6f, 13f);
			base.AutoScaleMode = AutoScaleMode.Font;
			base.ClientSize = new System.Drawing.Size(580, 354);
			base.Controls.Add(ContainerPanel);
			base.Controls.Add(BannerPanel);
			base.Controls.Add(NavigationPanel);
			base.Icon = (Icon)componentResourceManager.GetObject("$this.Icon");
			base.MaximizeBox = false;
			base.MinimizeBox = false;
			base.Name = "Uninstall";
			base.ShowIcon = false;
			base.StartPosition = FormStartPosition.CenterScreen;
			Text = "ARKWE Uninstall Wizard";
			ContainerPanel.ResumeLayout(false);
			tabControl1.ResumeLayout(false);
			tabPage1.ResumeLayout(false);
			tabPage2.ResumeLayout(false);
			tabPage2.PerformLayout();
			tabPage3.ResumeLayout(false);
			((ISupportInitialize)TaskLogo).EndInit();
			BannerPanel.ResumeLayout(false);
			BannerPanel.PerformLayout();
			NavigationPanel.ResumeLayout(false);
			base.ResumeLayout(false);
		}

		/// <summary>
		/// Matches the module text passed to LogService in most log calls here.
		/// </summary>
		private const string MODULE_NAME = "Uninstall Application";

		/// <summary>
		/// Filled by FinishButton_Click from GetReportDataBaseName and read only in that method.
		/// </summary>
		public List<string> getDatabase = new List<string>();

		/// <summary>
		/// Matches the log file name deleted in both Finish paths.
		/// </summary>
		public const string UNINSTALL_ERROR_LOG_FILE_NAME = "ARKWEErrorLog.txt";

		public const string PRODUCT_VERSION_NUMBER = "9.0";

		/// <summary>
		/// Matches the desktop shortcut name deleted in both Finish paths.
		/// </summary>
		public const string PRODUCT_VERSION_SHORTCUT = "Admin Report Kit for Windows Enterprise v9.0.lnk";

		/// <summary>
		/// Set by GetSqlServerSettingsFromXML for each database in turn, and shared with the
		/// existence check and drop that follow.
		/// </summary>
		public string SQlServerName;

		public string SQlUserName;

		public string SQlPassword;

		public string Error;

		/// <summary>
		/// Closed before the error log file is deleted, so the file is no longer held open.
		/// </summary>
		public IErrorLogWriter errorLogWriter;

		/// <summary>
		/// Holds 0 for Windows authentication or 1 for a SQL login, as OpenSQLConnection expects.
		/// </summary>
		public short SQlAuth;

		public System.Collections.IDictionary savedStates;

		private string COMPANY_SHORT_NAME = "Pelvera";

		private string APPDATA_FOLDER = "ARKWE 9.x";

		private string APPDATA_FOLDER_VERSION = "9.x";

		public string dataPath = string.Empty;

		public string strCommonAppDataPath = string.Empty;

		public string strCommonUserDataPath = string.Empty;

		public string strCommonApplicationPath = string.Empty;

		public string strConfigurationFilePath = string.Empty;

		private IContainer components;

		private Panel ContainerPanel;

		/// <summary>
		/// SelectedIndex of this control is the wizard's page number, 0 to 2, read and changed by
		/// the Next and Back handlers.
		/// </summary>
		private WizardPages tabControl1;

		private TabPage tabPage1;

		private TabPage tabPage2;

		private TabPage tabPage3;

		private Button BackButton;

		internal PictureBox TaskLogo;

		private GroupBox BannerSeperatorGroupBox;

		private Label BannerDescriptionLabel;

		private Button NextButton;

		private GroupBox NavigatorSeperatorGroupBox;

		private Button FinishButton;

		private Panel BannerPanel;

		private Label BannerTitleLabel;

		private Button TaskCancelButton;

		private Panel NavigationPanel;

		private Label DescriptionLabel;

		/// <summary>
		/// When checked, Finish runs the full cleanup path before uninstalling.
		/// </summary>
		internal RadioButton CleanupWorkerFilesOption;

		/// <summary>
		/// When checked (the default), Finish removes only the program data folder, log file and
		/// shortcut around the installer uninstall.
		/// </summary>
		internal RadioButton UninstallVmmsOption;

		internal Label Label2;

		internal Label Label1;

		internal Label CleanupProcessLabel;
	}
}
