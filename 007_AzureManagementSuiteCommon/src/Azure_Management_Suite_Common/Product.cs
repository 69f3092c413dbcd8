/*
 * Product-wide settings: constants for folder and XML file names, plus methods that resolve where
 * data files live. CommonApplicationDataFolder lazily reads the "ProgramData" value from a
 * SOAP-serialized installer state file beside the executable, through
 * RetrieveDataFromInstallState, and falls back to a folder under CommonApplicationData.
 * RetrieveDataFromConfiguration looks for ARKWEConfiguration.xml in that folder, loads it through
 * ProductConfiguration.ConfigurationManager, and derives the data folder that CurrentPath and
 * CommonUserDataPath build on. The configuration lookup reads CommonApplicationDataFolder first,
 * so on first use the installer state is read before the configuration file.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.IO;
using System.Xml.Serialization;

using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite_Common
{
    /// <summary>
    /// This class contains the product level settings of a product those are used to display the product specific settings throughout the product
    /// These settings are shared across all the applications in a product. 
    /// </summary>
    public static class Product
    {

        #region "Module - Product"

        public const string ModuleName = "AzureManagementSuite";

        #endregion "Module - Product"

        #region "Product - Configuration"

        public const string ProductShortName = "AzureManagementSuite";
        /// <summary>
        /// The escaped backslash leaves one backslash in the value, so combining it into the
        /// fallback path in RetrieveDataFromInstallState adds two nested folder levels rather than
        /// one.
        /// </summary>
        public const string ProductLongName = "ARKWE\\9x";
        public const string ProductWithVersion = "Admin Report Kit for Windows Enterprise v9.0";
        public const string ProductVersion = "1.0.0";

        public const string ErrorLogFileName = "ARKWEAzureErrorLog";

        /// <summary>
        /// Unlike the constants, this and appDataFolderName are mutable statics, so reassigning
        /// either changes every path built afterwards.
        /// </summary>
        public static string ARKWEFolderName = "ARKWE 9.x";
        /// <summary>
        /// Used both as the suffix RetrieveDataFromConfiguration tests for and as the folder it
        /// appends, so that method never adds this folder to a path that already ends with it.
        /// </summary>
        public static string appDataFolderName = "Azure";


        public const string XmlSettingsFolderName = "Pelvera Azure Management Suite Settings";
        public const string ServerSettingsFileName = "ServerSettings.XML";
        public const string ProfileDescriptionFileName = "ProfileDescription.XML";

        public const string CopyRight = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved.";
        public const string Contact = @"Email: support@contoso.example   Web: www.contoso.example";

        public const string PROFILE_FOLDER = "Settings";
        public const string EMAIL_SETTINGS = "EmailSettings.xml";

        public const string TASK_SETTINGS = "TaskSettings.xml";

        public const string SCHEDULE_SETTINGS = "ScheduleDetails.xml";
        public const string logFileVersion = "1x";

        #endregion "Product - Configuration"

        #region "Active Directory - Configuration"
        public const string ProductNameWithVersion = "Pelvera Azure Management Suite";



        public const string PROFILE_SETTINGS = "ProfileDetails.xml";

        /// <summary>
        /// Name of the settings file storing the SQL server details.
        /// This file will be stored in the same path where PROFILE_SETTINGS file is stored.
        /// </summary>
        public const string SQL_SERVER_SETTINGS = "SQLServerDetails.xml";

        #region "Database Profile Settings"

        ///<summary>
        ///Name of the database profile.
        ///</summary>
        public const string DATABASE_PROFILE = "DATABASEPROFILE";

        public const string DATABASE_PROFILE_FILE = "DATABASEPROFILE.XML";

        public const string DATABASE_DETAILS = "Database Details";

        #endregion "Database Profile Settings"

        #region "Tenant Profile Settings"

        ///<summary>
        ///Name of the tenant profile file.
        ///</summary>
        public const string TENANT_PROFILE_FILE = "TenantDetails.xml";

        public const string TENANT_PROFILE = "TENANTPROFILE";

        public const string TENANT_DETAILS = "Tenant Details";

        #endregion

        #region "Access Profile Settings"

        public const string TASK_SETTINGS_FOLDER = "Task Settings";

        #endregion "Access Profile Settings"

        public const string MODULE_AZURE_REPORTS = "Azure Reports";

     

        public const string MODULE_AZURE_MANAGER = "Azure Manager";

        #region "Modifier Settings"

       

        public const string MODIFIER_LOG_FILE_NAME = "Activitylog.log";

        #endregion "Modifier Settings"

        #endregion "Active Directory - Configuration"

        #region ConfigurationFile

        /// <summary>
        /// Overwritten with the configuration file path on every RetrieveDataFromConfiguration
        /// call.
        /// </summary>
        private static string _filename;
        private static string _InstallPath;

        /// <summary>
        /// Hidden Path for ARKWE 9x
        /// </summary>
        public static string hiddenAppDataPath;

        /// <summary>
        /// File path to read the Azure file path
        /// </summary>
        /// <returns>File Path</returns>
        public static string RetrieveDataFromConfiguration()
        {
            string azureFilePath = string.Empty;
            try
            {
                // Reading CommonApplicationDataFolder here can trigger the installer-state lookup
                // on first use; ConfigurationManager.DeSerialize rebuilds this same file name
                // itself.
                _filename = Path.Combine(Product.CommonApplicationDataFolder, "ARKWEConfiguration.xml");

                if (File.Exists(_filename))
                {
                    // DeSerialize replaces ProductConfig with the file's contents, or leaves a
                    // fresh empty Configuration if parsing fails, and the checks below read that
                    // instance.
                    ProductConfiguration.ConfigurationManager.DeSerialize();

                    // The suffix test ignores case. A configured D:\Data\Azure is used as it is,
                    // while D:\Data becomes D:\Data\Azure. A path that merely ends in the same
                    // letters, such as D:\MyAzure, also passes unchanged.
                    if (ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppDataPath.EndsWith(appDataFolderName, StringComparison.InvariantCultureIgnoreCase))
                    {
                        azureFilePath = ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppDataPath;
                    }
                    else
                    {
                        azureFilePath = Path.Combine(ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppDataPath, appDataFolderName);
                    }
                }
                else
                {
                    // With no configuration file, the folder is CommonDocuments\ARKWE 9.x\Azure,
                    // built from ARKWEFolderName and appDataFolderName.
                    string folderPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments);
                    azureFilePath = Path.Combine(folderPath, ARKWEFolderName, appDataFolderName);
                }
            }
            catch (Exception)
            {
                // Any exception above lands here, including the NullReferenceException from a
                // loaded configuration whose CommonAppDataPath is null. The result is then the
                // user's Personal (Documents) folder plus appDataFolderName.
                azureFilePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), appDataFolderName);
            }

            return azureFilePath;
        }

        /// <summary>
        /// Get file path with file name
        /// </summary>
        /// <param name="FileName"> File name</param>
        /// <param name="IncludeBackSlash"> use back slash(\) or not use</param>
        /// <returns></returns>
        public static string CurrentPath(string FileName = "", bool IncludeBackSlash = true)
        {
            // Each call re-runs RetrieveDataFromConfiguration, rereading the configuration file,
            // instead of using the cached CommonUserDataPath.
            string FilePath;

            //*To avoid extra backslash*
            if (IncludeBackSlash)
            {
                FilePath = RetrieveDataFromConfiguration();
                // A separator is added only when the base lacks one. Base C:\X\Azure and FileName
                // a.xml give C:\X\Azure\a.xml, and the default empty FileName gives the folder
                // with a trailing backslash.
                if (FilePath.EndsWith("\\"))
                {
                    FilePath += FileName;
                }
                else
                {
                    FilePath = FilePath + "\\" + FileName;
                }
            }
            else
            {
                FilePath = RetrieveDataFromConfiguration() + FileName;
            }
            return FilePath;
        }

        /// <summary>
        /// Get the program folder path with the backslash removal condition
        /// </summary>
        /// <param name="FileName">File Name</param>
        /// <param name="IncludeBackSlash">backslash removal condition</param>
        /// <returns></returns>
        public static string ProgramFilePath(string FileName, bool IncludeBackSlash = true)
        {
            string FilePath;

            //*To avoid extra backslash*
            if (IncludeBackSlash)
            {
                // Same separator rule as CurrentPath, but the base is the folder of the running
                // executable rather than the configured data folder.
                FilePath = Application.StartupPath;
                if (FilePath.EndsWith("\\"))
                {
                    FilePath += FileName;
                }
                else
                {
                    FilePath = FilePath + "\\" + FileName;
                }
            }
            else
            {
                FilePath = Application.StartupPath + FileName;
            }
            return FilePath;
        }


        /// <summary>
        /// Reads the data from the InstallState File
        /// </summary>
        /// <param name="propertyName">property for which the current value is required.</param>
        /// <returns>Value of the specified property otherwise the default program data path.</returns>
        public static string RetrieveDataFromInstallState(string propertyName)
        {
            string propertyValue = "";
            try
            {
                // The default is set before anything can fail. It is returned when the state file
                // is missing, lacks the property, or cannot be read.
                propertyValue = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera", ProductLongName);
                // The installer state file is expected beside the executable; if it is missing,
                // the default is returned without further reading.
                string statePath = Path.Combine(Application.StartupPath, "ARKWE Installer.InstallState");
                if (File.Exists(statePath))
                {
                    System.Collections.Hashtable stateReader = null;
                    System.Runtime.Serialization.Formatters.Soap.SoapFormatter soapFormatter;
                    Stream channelStream = null;
                    try
                    {
                        bool success = false;

                        // FileShare.None makes the open fail while another handle has the file
                        // open; that exception is caught below and yields the default path.
                        channelStream = new FileStream(statePath, FileMode.Open, FileAccess.Read, FileShare.None);
                        soapFormatter = new System.Runtime.Serialization.Formatters.Soap.SoapFormatter();
                        // The as-cast gives null if the root object is not a Hashtable, which
                        // leaves the default value in place.
                        stateReader = soapFormatter.Deserialize(channelStream) as System.Collections.Hashtable;
                        if (stateReader != null && stateReader.ContainsKey("_reserved_nestedSavedStates"))
                        {
                            // Nested saved states are expected as an array of dictionaries; any
                            // other type casts to null and again keeps the default.
                            System.Collections.IDictionary[] savedStates = stateReader["_reserved_nestedSavedStates"] as System.Collections.IDictionary[];
                            if (savedStates != null)
                            {

                                // The first dictionary that contains the property wins and the
                                // loop stops. A null value there throws on ToString and falls back
                                // to the default.
                                foreach (System.Collections.IDictionary state in savedStates)
                                {
                                    if (state.Contains(propertyName))
                                    {
                                        propertyValue = state[propertyName].ToString();
                                        success = true;
                                        break;
                                    }
                                }
                            }
                        }
                        if (!success)
                        {
                            string message = string.Format("The INSTALLSTATE file '{0}' does not contain '{1}' information.", statePath, propertyName);
                        }
                    }
                    catch (Exception)
                    {
                        propertyValue = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera", ProductLongName);
                    }
                    finally
                    {
                        if (channelStream != null)
                        {
                            channelStream.Flush();
                            channelStream.Close();
                            channelStream = null;
                        }
                        soapFormatter = null;
                        if (stateReader != null)
                        {
                            stateReader.Clear();
                            stateReader = null;
                        }

                    }
                }
            }
            catch (Exception)
            {
                propertyValue = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera", ProductLongName);
            }
            return propertyValue;
        }


        private static string _commonApplicationDataFolder;

        private static string _commonUserDataPath;

        /// <summary>
        /// property for ARKWE
        /// </summary>
        public static string CommonApplicationDataFolder
        {
            get
            {
                // Lazy cache: the installer state file is read only while the cached value is null
                // or empty, so later calls return the stored string.
                if (string.IsNullOrEmpty(_commonApplicationDataFolder))
                {
                    _commonApplicationDataFolder = RetrieveDataFromInstallState("ProgramData");
                }

                return _commonApplicationDataFolder;
            }
            set
            {
                // Assigning null or an empty string clears the cache, and the next read repeats
                // the installer-state lookup.
                _commonApplicationDataFolder = value;
            }
        }

        /// <summary>
        /// Gets or Sets the common user data path which should be shared across all the ohter ARKWE-based products.
        /// </summary>
        public static string CommonUserDataPath
        {
            get
            {
                if (string.IsNullOrEmpty(_commonUserDataPath))
                {
                    // Cached after the first resolution. Later edits to the configuration file are
                    // not seen until RefreshConfigurationData or the setter replaces this value.
                    _commonUserDataPath = RetrieveDataFromConfiguration();
                }

                return _commonUserDataPath;
            }
            set
            {
                _commonUserDataPath = value;
            }
        }

        /// <summary>
        /// Performs all the actions to reset the CommonUserDataPath. This will ensure that the latest/newly set configuration is loaded and used.
        /// </summary>
        public static void RefreshConfigurationData()
        {
            // Unlike the getter, this always re-resolves, rereading the configuration file and
            // replacing the cached path even when one is already set.
            CommonUserDataPath = Product.RetrieveDataFromConfiguration();
        }

        #endregion ConfigurationFile


        /// <summary>
        /// Shared license data slot. It starts null and nothing in this class sets it, so readers
        /// must check for null.
        /// </summary>
        public static LicenseInformation objLicenseInformation = null;
    }
}
