/**
 * LicenseInfo Class - Control the entire functionality in displaying the product details
 * Eval System - About Screen - developed based on the license type
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Runtime.Serialization.Formatters.Soap;
using System.IO;
using System.Xml.Linq;
using System.Diagnostics;
using ARKWECommon;
using System.Resources;
using System.Drawing;
using VssLic;

namespace CommonProject
{
    /// <summary>
    /// Gathers license status for the three product modules into the shared Valuestore fields and
    /// drives the license dialog from that status. IntializeModules must run before ShowAbout or
    /// PopulateLicenseInformation, because both read Modules by index; without it the
    /// NullReferenceException is swallowed by ShowAbout and nothing is shown.
    /// </summary>
    public class LicenseInfo
    {
        /// <summary>
        /// Used here only as an ordered table: each item's Text is a module name and SubItems[1] is
        /// its version, and these are read back by index 0 to 2 and by enumeration.
        /// </summary>
        public ListView Modules;

        /// <summary>
        /// Replaces the table with a new one, so repeated calls give exactly three rows instead of
        /// adding more. The Windows, Azure, Hyper-V order is the order that
        /// PopulateLicenseInformation's index loop walks. Items.Add returns the new item, and its
        /// first added subitem becomes SubItems[1] because SubItems[0] is the item text itself.
        /// </summary>
        public void IntializeModules()
        {
            try
            {
                Modules = new ListView();
                Modules.Items.Add(Product.WindowsModuleName).SubItems.Add(Product.WindowsVersion);
                Modules.Items.Add(Product.AzureModuleName).SubItems.Add(Product.AzureVersion);
                Modules.Items.Add(Product.HyperVModuleName).SubItems.Add(Product.HyperVVersion);
            }
            catch
            {
            }
        }

        #region Log Functionality
        /// <summary>
        /// Finds the folder used for the error log and makes sure it exists on disk. With no
        /// configuration file it falls back to the product folder under the shared Documents
        /// folder; otherwise it takes the text of the CommonAppDataPath element. Any failure is
        /// swallowed and whatever was assigned so far is returned, so callers can receive an empty
        /// string.
        /// </summary>
        public static string getLogFOlder()
        {
            string logFolder = string.Empty;
            try
            {
                // This is the same hidden folder that Product.RefreshConfigurationData and
                // ProductConfiguration use. It is created here so that later loads and saves of
                // the XML file have a parent directory.
                string hiddenAppDataPath = string.Format(@"{0}\{1}\{2}\{3}", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera", "ARKWE", "9x");
                if (!Directory.Exists(hiddenAppDataPath))
                {
                    Directory.CreateDirectory(hiddenAppDataPath);
                }
                string _registryPath = string.Format(@"{0}\ARKWEConfiguration.xml", hiddenAppDataPath);
                if (!File.Exists(_registryPath))
                {
                    logFolder = string.Format(@"{0}\{1}", Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments), "ARKWE 9.x");
                }
                else
                {
                    XDocument xDoc = XDocument.Load(_registryPath);
                    var nodes = xDoc.Descendants("CommonAppDataPath");
                    // Descendants searches the whole document and each match overwrites logFolder,
                    // so the last CommonAppDataPath element wins. With no match logFolder stays
                    // empty, the directory creation below throws, and the outer catch absorbs it,
                    // returning the empty string.
                    foreach (var node in nodes)
                    {
                        try
                        {
                            logFolder = node.Value;
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
                // Creating the folder here lets callers append a file name and write the log
                // without checking that the folder exists.
                if (!Directory.Exists(logFolder))
                {
                    Directory.CreateDirectory(logFolder);
                }
            }
            catch (Exception)
            {
            }
            return logFolder;
        }
        #endregion

        #region Eval Explorer
        /// <summary>
        /// Sets up a new license component for one module, asks it for the license state, and
        /// copies the answers into static Valuestore fields, which is how every caller reads the
        /// outcome. Each call overwrites the values left by the previous module. Returns false when
        /// the evaluation has expired or any exception occurs, and true otherwise. With
        /// blnRegisterProduct true, registration is used instead of the validity check.
        /// </summary>
        public Boolean CheckEval(Boolean blnRegisterProduct = false, string strModuleName = "", string strModuleVersion = "")
        {
            VSSEvalClass objVssEval = new VSSEvalClass();
            string hiddenAppDataPath = string.Format(@"{0}\{1}\{2}\{3}", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera", "ARKWE", "9x");
            Boolean returnValue = true;
            try
            {
                if (objVssEval != null)
                {
                    // All the setters run before EnableLicenseSharing and before the validity or
                    // registration call, so the component has the config path, product identity,
                    // module and log file when it evaluates the license.
                    objVssEval.setConfigPath(hiddenAppDataPath);
                    objVssEval.SetProductName("Admin Report Kit for Windows Enterprise");
                    objVssEval.SetShortProductName("ARKWE");
                    objVssEval.SetProductVersion("9.0");
                    objVssEval.SetModuleName(strModuleName);
                    objVssEval.SetModuleVersion(strModuleVersion);
                    string strLogPath = getLogFOlder();
                    objVssEval.SetProductCopyright("Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved.");
                    
                    objVssEval.SetErrLogFilePath(string.Format(@"{0}\ARKWEErrorLog.Log", strLogPath));

                    bool blnIsLicenseSharingEnabled = false;
                    objVssEval.EnableLicenseSharing("Admin Report Kit for Windows Enterprise", ref blnIsLicenseSharingEnabled);

                    if (blnRegisterProduct)
                    {
                        // A status of zero leaves gVssEvalType as an earlier call set it, so the
                        // switch below then acts on that older type.
                        short shstatus = (short)objVssEval.UserRegister();
                        if (shstatus != 0)
                            Valuestore.gVssEvalType = (Valuestore.VSSEvalType)shstatus;
                    }
                    else
                    {
                        short expType = 1;
                        // The integer result is cast straight to Valuestore.VSSEvalType, so both
                        // sides must agree on numeric values.
                        Valuestore.gVssEvalType = (Valuestore.VSSEvalType)objVssEval.CheckLicenseValidity("ARKWE", "9.0", expType);
                    }
                    #region get records display name and records limit
                    try
                    {
                        // Only the module named in strModuleName gets its records entry copied;
                        // the three blocks differ only in which pair of Valuestore fields they
                        // write. Each block has its own catch, so a failure while reading special
                        // attributes does not stop the license fields below from being filled.
                        if (strModuleName == "Windows")
                        {
                            try
                            {
                                if (objVssEval.GetSpecialAttribs().Count > 0)
                                {
                                    foreach (KeyValuePair<string, string> pair in objVssEval.GetSpecialAttribs())
                                    {
                                        // A pair passes this test when either side is non-empty,
                                        // but only key "records" is stored. The display name field
                                        // therefore always receives the literal "records", and the
                                        // limit receives the value as text.
                                        if (!string.IsNullOrEmpty(pair.Key) || !string.IsNullOrEmpty(pair.Value))
                                        {
                                            string key = pair.Key;
                                            if (key == "records")
                                            {
                                                Valuestore.WindowsDisplayName = pair.Key;
                                                Valuestore.WindowsEvalLimit = pair.Value;
                                            }
                                        }

                                    }
                                }
                            }
                            catch { }
                        }
                        if (strModuleName == "Azure")
                        {
                            try
                            {
                                if (objVssEval.GetSpecialAttribs().Count > 0)
                                {
                                    foreach (KeyValuePair<string, string> pair in objVssEval.GetSpecialAttribs())
                                    {
                                        if (!string.IsNullOrEmpty(pair.Key) || !string.IsNullOrEmpty(pair.Value))
                                        {
                                            string key = pair.Key;
                                            if (key == "records")
                                            {
                                                Valuestore.AzureDisplayName = pair.Key;
                                                Valuestore.AzureEvalLimit = pair.Value;
                                            }
                                        }

                                    }
                                }
                            }
                            catch { }
                        }
                        if (strModuleName == "Hyper-V")
                        {
                            try
                            {
                                if (objVssEval.GetSpecialAttribs().Count > 0)
                                {
                                    foreach (KeyValuePair<string, string> pair in objVssEval.GetSpecialAttribs())
                                    {
                                        if (!string.IsNullOrEmpty(pair.Key) || !string.IsNullOrEmpty(pair.Value))
                                        {
                                            string key = pair.Key;
                                            if (key == "records")
                                            {
                                                Valuestore.HyperVDisplayName = pair.Key;
                                                Valuestore.HyperVEvalLimit = pair.Value;
                                            }
                                        }

                                    }
                                }
                            }
                            catch { }
                        }
                    }
                    catch { }
                    #endregion
                    // These strings are read after the type check, so they describe the module
                    // just evaluated. PopulateLicenseInformation tests gstrLicenseType for
                    // emptiness.
                    Valuestore.gstrLicenseType = objVssEval.GetLicenseType();
                    Valuestore.gstrLicenseDisplayName = objVssEval.GetLicenseDisplayName();
                    Valuestore.gstrLicenseDescription = objVssEval.GetLicenseDescription();
                    Valuestore.gstrCustomerName = objVssEval.GetCustomerName();

                    // Expiry on its own forces a false return even when the type below is a full
                    // license; the expired case in the switch also forces it.
                    Valuestore.gblnEvalExpired = objVssEval.isExpired();

                    if (Valuestore.gblnEvalExpired)
                    {
                        returnValue = false;
                    }

                    // Example: an evaluation type with isExpired false stores the maximum and
                    // current day, and with GetMaxEvalDays returning 30 the message starts "This
                    // is a 30-day evaluation version". giNthEvalDay keeps its last value when the
                    // evaluation has expired. The corporate and consulting cases only set their
                    // flags; the block after the switch decides GB_FullVersion for every type.
                    switch (Valuestore.gVssEvalType)
                    {
                        case Valuestore.VSSEvalType.VSSEvalTypeExpired:
                            Valuestore.giMaxEvalDays = objVssEval.GetMaxEvalDays();
                            Valuestore.gblnEvalExpired = true;
                            returnValue = false;
                            break;
                        case Valuestore.VSSEvalType.VssEvalTypeEval:
                            Valuestore.giMaxEvalDays = objVssEval.GetMaxEvalDays();
                            if (!Valuestore.gblnEvalExpired)
                            {
                                Valuestore.giNthEvalDay = objVssEval.GetEvalNthDays();
                            }
                            Valuestore.gStr_EvalMesg = "This is a " + Valuestore.giMaxEvalDays + "-day evaluation version of Admin Report Kit for Windows Enterprise.";
                            Valuestore.GStr_EvalExpMesg = Valuestore.gStr_EvalMesg + " ";
                            break;
                        case Valuestore.VSSEvalType.VssEvalTypeFullFeature:
                            Valuestore.giMaxEvalDays = objVssEval.GetMaxEvalDays();
                            if (!Valuestore.gblnEvalExpired)
                            {
                                Valuestore.giNthEvalDay = objVssEval.GetEvalNthDays();
                            }
                            break;
                        case Valuestore.VSSEvalType.VssEvalTypeCorporate:
                            Valuestore.GB_IsCorporate = true;
                            break;
                        case Valuestore.VSSEvalType.VssEvalTypeConsulting:
                            Valuestore.GB_FullVersion = true;
                            break;
                        default:
                            break;
                    }
                    objVssEval = null;
                    // Recomputed on every call, so GB_FullVersion reflects only the latest module.
                    // Corporate, full, full-feature and consulting give true, and every other type
                    // gives false, replacing what the consulting case set.
                    if (Valuestore.gVssEvalType == Valuestore.VSSEvalType.VssEvalTypeCorporate ||
                        Valuestore.gVssEvalType == Valuestore.VSSEvalType.VssEvalTypeFull ||
                        Valuestore.gVssEvalType == Valuestore.VSSEvalType.VssEvalTypeFullFeature ||
                        Valuestore.gVssEvalType == Valuestore.VSSEvalType.VssEvalTypeConsulting)
                        Valuestore.GB_FullVersion = true;
                    else
                        Valuestore.GB_FullVersion = false;
                }
            }
            catch (Exception ex)
            {
                // Any exception while setting up or querying the component shows this warning and
                // makes the method return false. Valuestore keeps whatever was written before the
                // failure.
                MessageBox.Show("System has not been configured properly.", Product.ProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                if (objVssEval != null)
                {
                    objVssEval = null;
                }
                returnValue = false;
            }
            return returnValue;
        }
        #endregion

        #region Show screens with license information
        /// <summary>
        /// Entry point for showing license information. Any exception from the flow, including an
        /// unset Modules table, is swallowed, so a failure shows nothing.
        /// </summary>
        public void ShowAbout()
        {
            try
            {
                HandleEvalBtnclick();
            }
            catch (Exception ex)
            {
            }
        }

        List<bool> failedEvaluations = new List<bool>();

        #region Methods

        private void InitializeEvaluation()
        {
            failedEvaluations = new List<bool>();
        }

        /// <summary>
        /// Runs CheckEval for each of the three modules in table order and, after each call, checks
        /// the Valuestore fields it just wrote. The second parameter becomes true once any module
        /// reports an evaluation, full-feature, expired, full, consulting or corporate type, or the
        /// expired flag; it is never set back to false here. The success result turns false when
        /// any module is not expired and has a non-empty license type. That result picks the dialog
        /// button style, is copied into the third parameter and is returned.
        /// </summary>
        private Boolean PopulateLicenseInformation(ref Valuestore.DialogButtonStyleEnum dialogButtonStyle, ref Boolean blnFailedNow, ref Boolean blnFailed)
        {
            Boolean blnSuccess = true;
            // The fixed bound of three matches the rows IntializeModules adds; a shorter table
            // throws ArgumentOutOfRangeException here.
            for (short iLoop = 0; iLoop <= 3 - 1; iLoop++)
            {
                string strModuleName = Modules.Items[iLoop].Text;
                string strModuleVersion = Modules.Items[iLoop].SubItems[1].Text;
                CheckEval(false, strModuleName, strModuleVersion);
                if (Valuestore.gVssEvalType == Valuestore.VSSEvalType.VssEvalTypeEval || Valuestore.gVssEvalType == Valuestore.VSSEvalType.VssEvalTypeFullFeature ||
                    Valuestore.gVssEvalType == Valuestore.VSSEvalType.VSSEvalTypeExpired || Valuestore.gblnEvalExpired || Valuestore.gVssEvalType == Valuestore.VSSEvalType.VssEvalTypeFull ||
                    Valuestore.gVssEvalType == Valuestore.VSSEvalType.VssEvalTypeConsulting || Valuestore.gVssEvalType == Valuestore.VSSEvalType.VssEvalTypeCorporate
                    )
                {
                    blnFailedNow = true;
                }

                if (Valuestore.gVssEvalType != Valuestore.VSSEvalType.VSSEvalTypeExpired && !Valuestore.gblnEvalExpired && !String.IsNullOrEmpty(Valuestore.gstrLicenseType))
                {
                    if (Valuestore.gVssEvalType == Valuestore.VSSEvalType.VssEvalTypeEval)
                    {
                        blnSuccess = false;
                    }
                    else
                    {
                        blnSuccess = false;
                    }
                }
            }
            // Example: if the Azure row comes back as an unexpired evaluation with license type
            // text, blnSuccess ends false and the style is DialogButtonStart. It stays
            // DialogButtonClose only when each module is expired or has no license type.
            if (blnSuccess)
                dialogButtonStyle = Valuestore.DialogButtonStyleEnum.DialogButtonClose;
            else
                dialogButtonStyle = Valuestore.DialogButtonStyleEnum.DialogButtonStart;
            blnFailed = blnSuccess;
            return blnSuccess;
        }

        /// <summary>
        /// Checks all modules once, shows the license dialog when that check calls for it, and then
        /// checks again so that Valuestore reflects any license or folder change made in the
        /// dialog.
        /// </summary>
        private void HandleEvalBtnclick()
        {

            Valuestore.DialogButtonStyleEnum dialogButtonStyle = Valuestore.DialogButtonStyleEnum.DialogButtonClose;
            bool blnFailedNow = false;
            bool blnFailed = false;

            //Populate License Information based on license status
            PopulateLicenseInformation(ref dialogButtonStyle, ref blnFailed, ref blnFailedNow);
            // The local blnFailed is bound to PopulateLicenseInformation's second parameter, so
            // here it is true when any module reported one of the listed license types or expiry.
            if (blnFailed)
            {
                ShowAboutDialog(true);
                // The folder-change callback raises blnIsPathChanged while the dialog is open.
                // Here it is turned into blnIsAppDataFolderChanged once and cleared, so the change
                // is not reported again.
                if (Valuestore.blnIsPathChanged)
                {
                    Valuestore.blnIsPathChanged = false;
                    Valuestore.blnIsAppDataFolderChanged = true;
                }
                // Re-evaluates every module after the dialog closes, which leaves Valuestore
                // holding the results of the last row, Hyper-V.
                foreach (ListViewItem objItemView in Modules.Items)
                {
                    CheckEval(false, objItemView.Text, objItemView.SubItems[1].Text);
                }
            }
            // Runs the three-module check again on both branches, so the button style and flags
            // come from the final state.
            PopulateLicenseInformation(ref dialogButtonStyle, ref blnFailed, ref blnFailedNow);
        }

        #endregion

        #region Events

        /// <summary>
        /// Builds a license component for the whole product and registers the three modules with
        /// their versions. It records expiry, evaluation start and the license type in Product's
        /// static fields, then hands control to the component's UI along with the handlers below.
        /// At the end it runs CheckEval for the Windows module so that Valuestore matches whatever
        /// the dialog changed.
        /// </summary>
        public void ShowAboutDialog(bool loadAtStartup = false)
        {
            //attempts to set the Visual Styles of an application.
            try
            {
                Application.EnableVisualStyles();
            }
            catch
            {
            }

            try
            {
                VSSEvalClass license = new VSSEvalClass();

                if (license != null)
                {
                    // Refreshes Product's paths first, so hiddenAppDataPath is set before the
                    // folder-change handler serializes the configuration.
                    Product.RefreshConfigurationData();
                    license.setConfigPath(Valuestore.appDataPath);
                    license.SetProductName("Admin Report Kit for Windows Enterprise");
                    license.SetShortProductName("ARKWE");
                    license.SetProductVersion("9.0");
                    license.SetProductCopyright("Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved.");

                    bool blnEnableEvalExp = true;
                    license.EnableLicenseSharing("Admin Report Kit for Windows Enterprise v9.0", ref blnEnableEvalExp);

                    // These module names and versions match the Product constants that
                    // IntializeModules puts in the table.
                    license.GetModules().Add("Windows", "9.0");
                    license.GetModules().Add("Azure", "1.0");
                    license.GetModules().Add("Hyper-V", "2.0");


                    Product.isEvalPeriodExpired = license.isExpired();
                    Product.isEvalPeriodStarted = license.isEvalStarted();
                    // Converted to Product.EvalTypeEnum by number: a result of 0 becomes Expired
                    // and 1 becomes Eval.
                    int iReturn = (int)license.CheckLicenseValidity("ARKWE", Product.MainProductVersion, 1);
                    Product.EvalType = (Product.EvalTypeEnum)iReturn;

                    // The form is created only to reach its image list. The first image, loaded
                    // from the form's resources, is passed to the component's UI as a plain
                    // object.
                    ImgList imgLst = new ImgList();
                    Image image = imgLst.imageList1.Images[0];
                    object objImage = image;
                    // The three static handlers below are passed as callbacks, and the component
                    // may invoke them while its UI runs.
                    license.ExecuteUIFiles(null, true, objImage, Application.StartupPath,
                        Product.CommonApplicationDataFolder, Product.CommonUserDataPath, "ARKWE 9.x", false, Product_OnAppDataFolderChange, Product_OnProductEval, Product_OnProductUpgrade);
                    CheckEval(false, Product.WindowsModuleName, Product.WindowsVersion);
                }
                else
                    MessageBox.Show("Unable to create evaluation component", Product.ProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Error);

            }
            catch (Exception ex)
            {
                // Any exception ends up in this same message, including a missing image or a
                // failure inside the component's UI.
                MessageBox.Show("Unable to create evaluation component", Product.ProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Wraps the two paths as DirectoryInfo and copies the whole tree. Exceptions are not
        /// caught here, so the folder-change handler's catch logs them.
        /// </summary>
        public static void Copy(string sourceDirectory, string targetDirectory)
        {
            DirectoryInfo diSource = new DirectoryInfo(sourceDirectory);
            DirectoryInfo diTarget = new DirectoryInfo(targetDirectory);

            CopyAll(diSource, diTarget);
        }

        /// <summary>
        /// Copies depth first: the files of the current level, then each subdirectory by recursion.
        /// Existing target files are overwritten, and files that exist only in the target are left
        /// in place.
        /// </summary>
        public static void CopyAll(DirectoryInfo source, DirectoryInfo target)
        {
            if (!Directory.Exists(target.FullName))
            {
                Directory.CreateDirectory(target.FullName);
            }

            // Copy each file into the new directory.
            foreach (FileInfo fi in source.GetFiles())
            {
                fi.CopyTo(Path.Combine(target.ToString(), fi.Name), true);
            }

            // Copy each subdirectory using recursion.
            foreach (DirectoryInfo diSourceSubDir in source.GetDirectories())
            {
                // CreateSubdirectory returns the directory that is already there when it exists,
                // so copying into a partly filled target works.
                DirectoryInfo nextTargetSubDir =
                    target.CreateSubdirectory(diSourceSubDir.Name);
                CopyAll(diSourceSubDir, nextTargetSubDir);
            }
        }
        /// <summary>
        /// Callback for a newly chosen data folder. It stores the new path in the shared
        /// configuration, writes it to the XML file, refreshes Product's paths, creates the new
        /// folder and makes it current, and optionally copies the old folder's contents. Last, it
        /// raises Valuestore.blnIsPathChanged for HandleEvalBtnclick. Any failure is logged and
        /// skips the later steps, so the flag is then not raised.
        /// </summary>
        private static void Product_OnAppDataFolderChange(string oldDir, string newDir)
        {
            try
            {
                ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppDataPath = newDir;
                Product.CommonUserDataPath = newDir;
                // Serialize writes under Product.hiddenAppDataPath, which ShowAboutDialog set
                // through RefreshConfigurationData before opening the UI.
                ProductConfiguration.ConfigurationManager.Serialize();

                Product.RefreshConfigurationData();

                // The folder must exist before it becomes the current directory, or the assignment
                // below throws.
                if (!Directory.Exists(newDir))
                {
                    Directory.CreateDirectory(newDir);
                }
                Environment.CurrentDirectory = ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppDataPath;

                mGlob.WriteToLog(0, "OnAppDataFolderChange", "Old- " + oldDir, "Product");
                mGlob.WriteToLog(0, "OnAppDataFolderChange", "New- " + newDir, "Product");
                string hiddenAppDataPath = string.Format(@"{0}\{1}\{2}\{3}", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera", "ARKWE", "9x");
                if (!Directory.Exists(hiddenAppDataPath))
                {
                    Directory.CreateDirectory(hiddenAppDataPath);
                }
                string _registryPath = string.Format(@"{0}\ARKWEConfiguration.xml", hiddenAppDataPath);
                // Load throws when the file is absent, for example when Serialize above could not
                // write it, since Serialize swallows its own errors. That jumps to the catch and
                // skips the copy prompt and the flag.
                XDocument xDoc = XDocument.Load(_registryPath);
                XElement node = new XElement("CommonAppDataPath");
                node.Value = newDir;
                xDoc.Save(_registryPath);
                // The copy runs only on Yes, and only after the configuration already points at
                // the new folder, so answering No leaves the new folder without the old files.
                if (MessageBox.Show("Do you want to copy all the application and configuration settings to the new folder location?", "Application Data", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    Copy(oldDir, newDir);
                    mGlob.WriteToLog(0, "OnAppDataFolderChange", "Application and Configuration settings are copied to the new Application data folder-" + newDir, "Product");
                }
                else
                {
                    mGlob.WriteToLog(0, "OnAppDataFolderChange", "Application and Configuration settings not copied to the new Application data folder-" + newDir, "Product");
                }

                Valuestore.blnIsPathChanged = true;
            }
            catch (Exception ex)
            {
                mGlob.WriteToLog(0, "OnAppDataFolderChange", ex.Message, "Product");
            }
        }

        private static void Product_OnProductUpgrade(bool upgradeNow)
        {
            try
            {
                // Passes the address to the shell, which opens it with the default handler for
                // that scheme.
                System.Diagnostics.Process.Start("http://www.pelvera.example");
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "OnProductUpgrade", MessageBoxButtons.OK);
            }
        }

        private static void Product_OnProductEval(VSSEvalClass.VSSEvalType licenseType, bool showPopup)
        {
            try
            {
                // The conversion is by numeric value, so it relies on VSSEvalClass.VSSEvalType and
                // Product.EvalTypeEnum using the same numbering.
                Product.EvalTypeEnum evalType = (Product.EvalTypeEnum)licenseType;
                switch (evalType)
                {
                    case Product.EvalTypeEnum.Eval:
                        break;
                    case Product.EvalTypeEnum.NFRLicense:
                        break;
                    case Product.EvalTypeEnum.Consulting:
                        break;
                }
            }
            catch (Exception ex)
            {

            }
        }

        #endregion
        #endregion
    }
}
