// Stand-in for the evaluation component the Hyper-V suite's about/licence dialog uses (010
// mGlob.ShowAboutDialog). It is not a licence engine: it keeps the settings the caller hands it
// and passes them to the licence engine stand-in (VssLic.VSSEvalClass), which refuses every check
// (unlicensed, evaluation expired) and shows the licence screen. Only the members the callers use.
using System.Collections.Generic;
using System.Windows.Forms;
using VssLic;

namespace EvaluationComponent
{
    public class EvaluationComponentObject
    {
        readonly VSSEvalClass engine = new VSSEvalClass();
        string announcement;

        public void SetApplicationPath(string path) { engine.setConfigPath(path); }
        public void SetApplicationName(string name) { engine.SetProductName(name); }
        public void SetSuiteName(string name) { engine.SetShortProductName(name); }
        public void SetVersionNo(string version) { engine.SetProductVersion(version); }
        public void SetLogPath(string path) { engine.SetErrLogFilePath(path); }
        public void SetCopyRight(string text) { engine.SetProductCopyright(text); }
        public void SetAnnouncement(string text, bool show) { announcement = show ? text : null; }

        /// <summary>The licence state of the product: the engine's answer (always expired).</summary>
        public VSSEvalClass.VSSEvalType InitializeProductForEvaluation(string shortName, string version, int expType)
        {
            return engine.CheckLicenseValidity(shortName, version, expType);
        }

        /// <summary>Modules (name, version) the licence screen lists.</summary>
        public Dictionary<string, string> GetModuleCollection { get { return engine.GetModules(); } }

        /// <summary>Shows the licence screen over parent; returns when it is closed.</summary>
        public void CreateEvaluationComponent(IWin32Window parent, bool loadAtStartup, object productLogo, string installPath,
            string commonAppDataPath, string userDataPath, string appDataFolderName)
        {
            engine.ExecuteUIFiles(parent, loadAtStartup, productLogo, installPath, commonAppDataPath, userDataPath,
                appDataFolderName, false, null, null, null);
        }
    }
}
