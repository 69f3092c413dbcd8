using System;
using System.Drawing;
using System.Windows.Forms;

namespace TaskCleaner
{
	/// <summary>
	/// The wizard's pages: a tab control whose tab headers are hidden at run time (in the designer
	/// they stay, to pick a page), so that pages change only through the wizard's buttons.
	/// </summary>
	public class WizardPages : TabControl
	{
		public override Rectangle DisplayRectangle
		{
			get
			{
				return DesignMode ? base.DisplayRectangle : ClientRectangle;
			}
		}

		protected override void OnKeyDown(KeyEventArgs ke)
		{
			// Ctrl+Tab, Ctrl+PageUp/PageDown and the arrows would change the page.
			if (!DesignMode)
			{
				ke.Handled = true;
				return;
			}
			base.OnKeyDown(ke);
		}
	}
}
