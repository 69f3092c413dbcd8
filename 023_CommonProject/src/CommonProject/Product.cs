/*
 * Holds static product settings: constant names, versions and file names, the license state fields
 * filled by LicenseInfo, and the logic that works out the data folders. RefreshConfigurationData
 * must run first, because it sets the hidden folder path that both the configuration file check
 * here and ProductConfiguration's serializer build on. The data folder comes from the XML
 * configuration when that file exists, and otherwise from the shared Documents folder. The
 * program-data folder comes from the installer's saved state. Both folder properties cache their
 * first result.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.IO;
using System.Collections;
using System.Runtime.Serialization.Formatters.Soap;
using System.Xml.Serialization;
using System.Security.Cryptography;
using System.Security.AccessControl;
using ARKWECommon;
using System.Drawing.Imaging;
using VssLic;

namespace CommonProject
{
    public class Product
    {
        #region Constants
        public const string ProductShortName = "ARKWE";
        public const string ProductEditAppDataFolder = "ARKWE 9.x";
        public const string ProductRptShortName = "ARKWE";
        public const string ProductLongName = "Admin Report Kit for Windows Enterprise";
        public const string MsgboxCaption = "ARKWE";
        public const string ProductShortVersion = "v1.0";

        public const string ErrorLogFileName = "ARKWEErrorLog.Log";
        public const string XmlSettingsFolderName = "Settings";
        public const string ServerSettingsFileName = "ServerSettings.XML";
        public const string ProfileDescriptionFileName = "ProfileDescription.XML";
        public const string CopyRight = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved.";

        //***Contact to be printed
        public const string Contact = "Email: support@pelvera.example   Web: www.pelvera.example";

        public const string ProductNameWithVersion = "Admin Report Kit for Windows Enterprise v1.0";

        public const string WindowsVersion = "9.0";
        public const string AzureVersion = "1.0";
        public const string HyperVVersion = "2.0";
        public const string MainProductVersion = "9.0";
        public const string logFileVersion = "9x";

        // Folders and Files
        public const string SQL_SERVER_SETTINGS = "SQLServerDetails.xml";
        public const string PROFILE_FOLDER = "Settings";
        public static string appDataFolderName = "ARKWE 9.x";

        public const string WindowsModuleName = "Windows";
        public const string AzureModuleName = "Azure";
        public const string HyperVModuleName = "Hyper-V";

        /// <summary>
        /// Members are numbered from 0 in declaration order, and license results are cast to this
        /// enum by number, so reordering the members changes their meaning.
        /// </summary>
        public enum EvalTypeEnum
        {
            Expired,
            Eval,
            Full,
            NFRLicense,
            MultiServer,
            Consulting

        }

        /// <summary>
        /// Starts as Expired until ShowAboutDialog stores the component's result.
        /// </summary>
        public static EvalTypeEnum EvalType = EvalTypeEnum.Expired;
        public static bool isEvalPeriodStarted = false;
        public static bool isEvalPeriodExpired = false;
        public static string LicenseType;
        public static string LicenseDescription;
        public static string LicenseDisplayName;
        public static string LicenseEdition;
        public static string CustomerName;
        public static string ValidFromDisplayName;
        public static string ValidFromDate;
        public static string ValidUntilDate;
        public static string ValidUntilDisplayName;
        public static string EvalNthDay;
        public static string EvalTotalPeriod;
        public static string EvalMessage;
        public static string EvalDayOnMessage;
        public static string EvalUrl;
        public static string DecryptedEvalUrl;

        public static LicenseInfo objLicenseInformation = null;
        #endregion

        #region Global Data
        /// <summary>
        /// Stays null until RefreshConfigurationData sets it. File.Exists on null returns false, so
        /// RetrieveDataFromConfiguration then falls back to Documents.
        /// </summary>
        private static string _registryPath;
        private static string _configFilePath;
        public static string hiddenAppDataPath;
        private static string _commonUserDataPath;
        private static string _installDirectoryPath;

        /// <summary>
        /// Order matters here: hiddenAppDataPath must be set before the configuration file path is
        /// built from it and before RetrieveDataFromConfiguration deserializes from it.
        /// </summary>
        public static void RefreshConfigurationData()
        {
            hiddenAppDataPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera", "ARKWE", "9x");
            _registryPath = Path.Combine(hiddenAppDataPath, "ARKWEConfiguration.xml");
            _configFilePath = RetrieveDataFromConfiguration();
        }

        /// <summary>
        /// Returns a data folder whose name ends with appDataFolderName. Example: a stored
        /// "D:\Data" gives "D:\Data" plus that folder name, while a stored path already ending in
        /// it, in any letter case, is kept as is. When the configuration lacks the element,
        /// CommonAppDataPath is null and EndsWith throws, so the catch uses the user's Personal
        /// folder instead.
        /// </summary>
        public static string RetrieveDataFromConfiguration()
        {
            string path = string.Empty;
            string msg = string.Empty;
            try
            {
                if (File.Exists(_registryPath))
                {
                    // Deserializing replaces the shared ProductConfig, so each call picks up
                    // changes written by Serialize.
                    ProductConfiguration.ConfigurationManager.DeSerialize();
                    if (ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppDataPath.EndsWith(appDataFolderName, StringComparison.InvariantCultureIgnoreCase))
						path = ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppDataPath;
                    else
						path = Path.Combine(ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppDataPath, appDataFolderName);
                }
                else
                {
                    string sMyDocFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments);
                    path = Path.Combine(sMyDocFolderPath, appDataFolderName);
                }
            }
            catch (Exception Ex)
            {
                msg = Ex.Message;
                path = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), appDataFolderName);
            }
            return path;
        }

		/// <summary>
		/// Re-reads the configuration on every call. Example: folder "C:\Data" and FileName "a.xml"
		/// give "C:\Data\a.xml". With IncludeBackSlash false the name is appended directly, giving
		/// "C:\Dataa.xml", so the name must then carry its own leading separator.
		/// </summary>
		public static string CurrentPath(string FileName = "", bool IncludeBackSlash = true)
		{
			string _path;
			if (IncludeBackSlash)
			{
				_path = RetrieveDataFromConfiguration();
				if (_path.EndsWith(@"\"))
					_path = _path + FileName;
				else
					_path = _path + @"\" + FileName;
			}
			else
			{
				_path = RetrieveDataFromConfiguration() + FileName;
			}
			return _path;
		}

		/// <summary>
		/// Uses the same joining rules as CurrentPath, starting from the executable's folder.
		/// </summary>
		public static string ProgramFilePath(string FileName, bool IncludeBackSlash = true)
		{
			string _path;
			if (IncludeBackSlash)
			{
				_path = Application.StartupPath;
				if (_path.EndsWith(@"\"))
					_path = _path + FileName;
				else
					_path = _path + @"\" + FileName;
			}
			else
			{
				_path = Application.StartupPath + FileName;
			}
			return _path;
		}

		/// <summary>
		/// Reads a value the installer saved in a SOAP-serialized Hashtable beside the executable.
		/// The default is the product's hidden ProgramData folder, which is also returned on any
		/// failure or when the file or property is missing. The "_reserved_nestedSavedStates" entry
		/// holds an array of dictionaries searched in order; the first one containing propertyName
		/// supplies the value through ToString.
		/// </summary>
		public static string RetrieveDataFromInstallState(string propertyName)
        {
            string installStateValue = "";
            try
            {
                string msg = string.Empty;
                installStateValue = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera", "ARKWE", logFileVersion);

                string installStatePath = Path.Combine(Application.StartupPath, "ARKWE Installer.InstallState");
                if (File.Exists(installStatePath))
                {
                    Hashtable installedState = null;
                    System.Runtime.Serialization.Formatters.Soap.SoapFormatter formatter;
                    Stream readStream = null;
                    bool statePropertyFound = false;

                    try
                    {
                        // FileShare.None makes the open fail if another process holds the file;
                        // that error is caught below and yields the default path.
                        readStream = new FileStream(installStatePath, FileMode.Open, FileAccess.Read, FileShare.None);
                        formatter = new System.Runtime.Serialization.Formatters.Soap.SoapFormatter();
                        installedState = formatter.Deserialize(readStream) as Hashtable;

                        if (installedState != null && installedState.ContainsKey("_reserved_nestedSavedStates"))
                        {
                            IDictionary[] modules = installedState["_reserved_nestedSavedStates"] as IDictionary[];

                            if (modules != null)
                            {
                                foreach (IDictionary data in modules)
                                {
                                    if (data.Contains(propertyName))
                                    {
                                        installStateValue = data[propertyName].ToString();
                                        statePropertyFound = true;
                                        break;
                                    }
                                }
                            }
                        }

                        if (!statePropertyFound)
                        {
                            msg = string.Format("The INSTALLSTATE file '{0}' does not contain '{1}' information.",
                                                 installStatePath, propertyName);
                        }
                    }
                    catch (Exception ex)
                    {
                        msg = ex.Message;
                        installStateValue = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera", "ARKWE", logFileVersion);
                    }
                    finally
                    {
                        // Closing in finally releases the file even when deserialization throws.
                        if (readStream != null)
                        {
                            readStream.Flush();
                            readStream.Close();
                            readStream = null;
                        }

                        formatter = null;
                        if (installedState != null)
                        {
                            installedState.Clear();
                            installedState = null;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                string msg = ex.Message;
                installStateValue = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera", "ARKWE", logFileVersion);
            }

            return installStateValue;
        }

        /// <summary>
        /// Lazy: the first get reads the install state for "ProgramData" and caches the result.
        /// Assigning null or empty makes the next get read it again.
        /// </summary>
        public static string CommonApplicationDataFolder
        {
            get
            {
                if (string.IsNullOrEmpty(_installDirectoryPath))
                {
                    _installDirectoryPath = RetrieveDataFromInstallState("ProgramData");
                }

                return _installDirectoryPath;
            }

            set
            {
                _installDirectoryPath = value;
            }
        }

        /// <summary>
        /// Cached the same way as CommonApplicationDataFolder, so later configuration changes are
        /// not seen until the setter replaces the value, as the folder-change callback does.
        /// </summary>
        public static string CommonUserDataPath
        {
            get
            {
                if (string.IsNullOrEmpty(_commonUserDataPath))
                {
                    _commonUserDataPath = RetrieveDataFromConfiguration();
                }
                return _commonUserDataPath;
            }

            set
            {
                _commonUserDataPath = value;
            }
        }
        #endregion
    }
}
