using System;
using System.IO;
using System.Windows.Forms;
using VssLic;
using Xunit;

namespace CommonProject.Tests
{
    [Collection("CommonProject")]
    public class LicenceTests
    {
        [Theory]
        [InlineData("Windows", "9.0")]
        [InlineData("Azure", "1.0")]
        [InlineData("Hyper-V", "2.0")]
        public void CheckEval_RefusesEachModule(string module, string version)
        {
            Valuestore.GB_FullVersion = true;
            bool result = new LicenseInfo().CheckEval(false, module, version);

            Assert.False(result);
            Assert.Equal(Valuestore.VSSEvalType.VSSEvalTypeExpired, Valuestore.gVssEvalType);
            Assert.True(Valuestore.gblnEvalExpired);
            Assert.False(Valuestore.GB_FullVersion);
        }

        [Fact]
        public void RegisteringIsRefusedToo()
        {
            Valuestore.gVssEvalType = Valuestore.VSSEvalType.VssEvalTypeEval;
            Assert.False(new LicenseInfo().CheckEval(true, "Windows", "9.0"));
            // A refused registration (status 0) leaves the earlier type; the expiry still counts.
            Assert.Equal(Valuestore.VSSEvalType.VssEvalTypeEval, Valuestore.gVssEvalType);
            Assert.True(Valuestore.gblnEvalExpired);
            Assert.False(Valuestore.GB_FullVersion);
        }

        [Fact]
        public void ShowAbout_ShowsTheUnlicensedScreen()
        {
            LicenseInfo info = new LicenseInfo();
            info.IntializeModules();
            string state = null;
            int modules = 0;
            Ui.WhenShown("LicenseScreen", f =>
            {
                LicenseScreen screen = (LicenseScreen)f;
                state = screen.State.Text;
                modules = screen.Modules.Items.Count;
                Ui.WhenShown("LicenseScreen", g => g.Close());
                screen.Register.PerformClick();
                state += " " + screen.State.Text;
                screen.Close();
            });
            info.ShowAbout();

            Assert.Contains("not licensed", state);
            Assert.Contains("Registration was refused", state);
            Assert.Equal(3, modules);
            Assert.Equal(Product.EvalTypeEnum.Expired, Product.EvalType);
            Assert.True(Product.isEvalPeriodExpired);
        }
    }

    [Collection("CommonProject")]
    public class ProductPathTests : IDisposable
    {
        readonly string hidden = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera", "ARKWE", "9x");
        readonly string config;
        readonly string root = Path.Combine(Path.GetTempPath(), "CommonProjectTests-" + Guid.NewGuid().ToString("N"));
        readonly string saved;
        readonly string cwd = Environment.CurrentDirectory;

        public ProductPathTests()
        {
            Directory.CreateDirectory(hidden);
            Directory.CreateDirectory(root);
            config = Path.Combine(hidden, "ARKWEConfiguration.xml");
            saved = File.Exists(config) ? File.ReadAllText(config) : null;
        }

        public void Dispose()
        {
            Environment.CurrentDirectory = cwd;
            if (saved != null) File.WriteAllText(config, saved); else File.Delete(config);
            Directory.Delete(root, true);
        }

        void WriteConfig(string dataPath)
        {
            File.WriteAllText(config, "<?xml version=\"1.0\"?><Configuration>" + (dataPath == null ? "" : "<CommonAppDataPath>" + dataPath + "</CommonAppDataPath>") + "</Configuration>");
        }

        [Fact]
        public void DataFolder_ComesFromTheConfiguration()
        {
            WriteConfig(root);
            Product.RefreshConfigurationData();
            Assert.Equal(Path.Combine(root, "ARKWE 9.x"), Product.RetrieveDataFromConfiguration());
            Assert.Equal(Path.Combine(root, "ARKWE 9.x") + @"\ARKMain.lst", Product.CurrentPath("ARKMain.lst"));

            WriteConfig(Path.Combine(root, "arkwe 9.X"));
            Assert.Equal(Path.Combine(root, "arkwe 9.X"), Product.RetrieveDataFromConfiguration());
        }

        [Fact]
        public void DataFolder_WithoutAPathInTheConfiguration_IsInPersonal()
        {
            WriteConfig(null);
            Product.RefreshConfigurationData();
            Assert.Equal(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "ARKWE 9.x"), Product.RetrieveDataFromConfiguration());
        }

        [Fact]
        public void InstallState_Missing_GivesTheDefaultDataFolder()
        {
            Assert.False(File.Exists(Path.Combine(Application.StartupPath, "ARKWE Installer.InstallState")));
            Product.CommonApplicationDataFolder = null;
            Assert.Equal(hidden, Product.CommonApplicationDataFolder);
        }

        [Fact]
        public void ChangingTheDataFolder_OnTheLicenceScreen_SavesItAndCopiesTheSettings()
        {
            string oldDir = Path.Combine(root, "old", "ARKWE 9.x");
            string newDir = Path.Combine(root, "new", "ARKWE 9.x");
            Directory.CreateDirectory(Path.Combine(oldDir, "Settings"));
            File.WriteAllText(Path.Combine(oldDir, "Settings", "ConnectionDetails.xml"), "<Connections/>");
            WriteConfig(oldDir);
            Product.CommonUserDataPath = null;
            Valuestore.blnIsPathChanged = false;

            Ui.WhenShown("LicenseScreen", f =>
            {
                LicenseScreen screen = (LicenseScreen)f;
                Assert.Equal(oldDir, screen.DataFolder.Text);
                screen.DataFolder.Text = newDir;
                Ui.WhenShown("MessageBoxForm", box => Ui.Click(box, "Yes"));
                screen.ChangeFolder.PerformClick();
                screen.Close();
            });
            new LicenseInfo().ShowAboutDialog();

            Assert.True(Valuestore.blnIsPathChanged);
            Assert.Contains("<CommonAppDataPath>" + newDir + "</CommonAppDataPath>", File.ReadAllText(config));
            Assert.Equal(newDir, Product.RetrieveDataFromConfiguration());
            Assert.True(File.Exists(Path.Combine(newDir, "Settings", "ConnectionDetails.xml")));
        }
    }

    [Collection("CommonProject")]
    public class StartTests
    {
        [Fact]
        public void Start_OpensForm1()
        {
            string shown = null;
            Ui.WhenShown("Form1", f => { shown = f.Text; f.Close(); });
            Type.GetType("Startup.Program, CommonProject").GetMethod("Main", System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.NonPublic).Invoke(null, null);
            Assert.Equal("Form1", shown);
        }
    }
}
