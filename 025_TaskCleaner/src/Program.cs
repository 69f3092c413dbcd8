using System;
using System.Windows.Forms;

namespace TaskCleaner
{
	internal static class Program
	{
		/// <summary>
		/// Opens the uninstall wizard. The wizard closes itself in its constructor when ARKWE is
		/// running; it is then not shown.
		/// </summary>
		[STAThread]
		private static void Main()
		{
			CommonProject.Product.RefreshConfigurationData();
			Application.EnableVisualStyles();
			Application.SetCompatibleTextRenderingDefault(false);
			Uninstall wizard = new Uninstall();
			if (!wizard.IsDisposed)
			{
				Application.Run(wizard);
			}
		}
	}
}
