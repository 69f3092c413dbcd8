// Stand-in for the licence engine VssLic that 023_CommonProject (and the parts importing VssLic)
// call. It is not the engine: it holds no keys, reads no licence file and never grants anything.
// Every check refuses: the copy is unlicensed and its evaluation period has expired. What it does
// keep for real is what the callers hand it (product, module and path settings), the licence
// screen built from them (ExecuteUIFiles), and the refusal written to the error log path it was
// given.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace VssLic
{
    public class VSSEvalClass
    {
        public enum VSSEvalType
        {
            VSSEvalTypeExpired = 0,
            VssEvalTypeEval = 1,
            VssEvalTypeFull = 2,
            VssEvalTypeFullFeature = 3,
            VssEvalTypeCorporate = 4,
            VssEvalTypeConsulting = 5
        }

        public delegate void OnAppDataFolderChange(string oldDir, string newDir);
        public delegate void OnProductEval(VSSEvalType licenseType, bool showPopup);
        public delegate void OnProductUpgrade(bool upgradeNow);

        public const string RefusalText = "This copy is not licensed: the evaluation period has expired.";

        string configPath, productName, shortProductName, productVersion, moduleName, moduleVersion, copyright, errLogFilePath;
        readonly Dictionary<string, string> modules = new Dictionary<string, string>();
        readonly Dictionary<string, string> specialAttribs = new Dictionary<string, string>();

        public void setConfigPath(string path) { configPath = path; }
        public void SetProductName(string name) { productName = name; }
        public void SetShortProductName(string name) { shortProductName = name; }
        public void SetProductVersion(string version) { productVersion = version; }
        public void SetModuleName(string name) { moduleName = name; }
        public void SetModuleVersion(string version) { moduleVersion = version; }
        public void SetProductCopyright(string text) { copyright = text; }
        public void SetErrLogFilePath(string path) { errLogFilePath = path; }

        /// <summary>Sharing a licence needs a licence: never enabled.</summary>
        public void EnableLicenseSharing(string productKey, ref bool enabled) { enabled = false; }

        /// <summary>Modules the licence screen lists (name, version).</summary>
        public Dictionary<string, string> GetModules() { return modules; }

        /// <summary>Licence attributes such as a record limit: an unlicensed copy carries none.</summary>
        public Dictionary<string, string> GetSpecialAttribs() { return specialAttribs; }

        /// <summary>Registration is refused; the answer is the expired state.</summary>
        public VSSEvalType UserRegister()
        {
            Log("UserRegister");
            return VSSEvalType.VSSEvalTypeExpired;
        }

        public VSSEvalType CheckLicenseValidity(string shortName, string version, int expType)
        {
            Log("CheckLicenseValidity " + shortName + " " + version + (string.IsNullOrEmpty(moduleName) ? "" : " (" + moduleName + " " + moduleVersion + ")"));
            return VSSEvalType.VSSEvalTypeExpired;
        }

        public bool isExpired() { return true; }
        public bool isEvalStarted() { return true; }
        public short GetMaxEvalDays() { return 0; }
        public short GetEvalNthDays() { return 0; }
        public string GetLicenseType() { return string.Empty; }
        public string GetLicenseDisplayName() { return "Unlicensed"; }
        public string GetLicenseDescription() { return RefusalText; }
        public string GetCustomerName() { return string.Empty; }

        /// <summary>
        /// The licence screen: product, modules, the refused state, the data folder (with Change,
        /// which hands the new folder to onFolderChange), Register (refused, reported through
        /// onEval) and Upgrade (onUpgrade). Modal over owner; returns when it is closed.
        /// </summary>
        public void ExecuteUIFiles(IWin32Window owner, bool loadAtStartup, object productLogo, string installPath,
            string commonAppDataPath, string userDataPath, string appDataFolderName, bool showConfigSettings,
            OnAppDataFolderChange onFolderChange, OnProductEval onEval, OnProductUpgrade onUpgrade)
        {
            using (LicenseScreen screen = new LicenseScreen())
            {
                screen.Text = (shortProductName ?? productName) + " - Licence";
                screen.Logo.Image = productLogo as Image;
                screen.Product.Text = productName + " " + productVersion + Environment.NewLine + copyright;
                foreach (KeyValuePair<string, string> module in modules)
                    screen.Modules.Items.Add(module.Key + " " + module.Value + ": Unlicensed (evaluation expired)");
                screen.State.Text = RefusalText;
                screen.DataFolder.Text = userDataPath;
                screen.ChangeFolder.Click += delegate
                {
                    string newDir = screen.DataFolder.Text.Trim();
                    if (newDir.Length > 0 && !string.Equals(newDir, userDataPath, StringComparison.OrdinalIgnoreCase) && onFolderChange != null)
                    {
                        onFolderChange(userDataPath, newDir);
                        userDataPath = newDir;
                    }
                };
                screen.Register.Click += delegate
                {
                    VSSEvalType result = UserRegister();
                    screen.State.Text = RefusalText + " Registration was refused.";
                    if (onEval != null) onEval(result, false);
                };
                screen.Upgrade.Click += delegate { if (onUpgrade != null) onUpgrade(true); };
                screen.ShowDialog(owner);
            }
        }

        void Log(string what)
        {
            if (string.IsNullOrEmpty(errLogFilePath)) return;
            try
            {
                File.AppendAllText(errLogFilePath, DateTime.Now.ToString("MM-dd-yyyy HH:mm:ss") + "   VssLic-" + what + "\t0\t" + RefusalText + Environment.NewLine);
            }
            catch (Exception)
            {
            }
        }
    }

    /// <summary>The licence screen of ExecuteUIFiles.</summary>
    public class LicenseScreen : Form
    {
        public readonly PictureBox Logo = new PictureBox();
        public readonly Label Product = new Label();
        public readonly ListBox Modules = new ListBox();
        public readonly Label State = new Label();
        public readonly TextBox DataFolder = new TextBox();
        public readonly Button ChangeFolder = new Button();
        public readonly Button Register = new Button();
        public readonly Button Upgrade = new Button();
        public readonly Button CloseButton = new Button();

        public LicenseScreen()
        {
            Name = "LicenseScreen";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterParent;
            MaximizeBox = MinimizeBox = false;
            ClientSize = new Size(460, 300);
            Logo.SetBounds(12, 12, 48, 48);
            Logo.SizeMode = PictureBoxSizeMode.Zoom;
            Product.SetBounds(70, 12, 378, 48);
            Modules.SetBounds(12, 70, 436, 60);
            State.SetBounds(12, 138, 436, 36);
            State.ForeColor = Color.DarkRed;
            State.Name = "State";
            DataFolder.SetBounds(12, 182, 350, 22);
            DataFolder.Name = "DataFolder";
            ChangeFolder.SetBounds(370, 181, 78, 24);
            ChangeFolder.Text = "Change";
            ChangeFolder.Name = "ChangeFolder";
            Register.SetBounds(12, 260, 100, 26);
            Register.Text = "Register";
            Register.Name = "Register";
            Upgrade.SetBounds(120, 260, 100, 26);
            Upgrade.Text = "Upgrade";
            Upgrade.Name = "Upgrade";
            CloseButton.SetBounds(348, 260, 100, 26);
            CloseButton.Text = "Close";
            CloseButton.DialogResult = DialogResult.Cancel;
            CancelButton = CloseButton;
            Controls.AddRange(new Control[] { Logo, Product, Modules, State, DataFolder, ChangeFolder, Register, Upgrade, CloseButton });
        }
    }
}
