using System;
using System.Collections.Generic;
using System.Net.Mail;
using System.Windows;

namespace Azure_Management_Suite
{
    /// <summary>
    /// The common delivery options (export, e-mail) with the check of the names typed in a To box,
    /// which the schedule window's "Check Names" button calls.
    /// </summary>
    public class Deliveryoptions : Azure_Management_Suite_Common.Deliveryoptions
    {
        /// <summary>
        /// Reads the addresses in the box (separated by ';' or ','), and writes them back as
        /// "a@b.com; c@d.com" when each is a valid e-mail address; otherwise names the ones that
        /// are not and leaves the box as it is.
        /// </summary>
        public static void CheckNames(ref System.Windows.Forms.RichTextBox toTxt)
        {
            List<string> names = new List<string>();
            List<string> invalid = new List<string>();
            foreach (string part in toTxt.Text.Split(new[] { ';', ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string name = part.Trim();
                if (name.Length == 0)
                    continue;
                try
                {
                    names.Add(new MailAddress(name).Address);
                }
                catch (FormatException)
                {
                    invalid.Add(name);
                }
            }
            if (invalid.Count > 0)
            {
                MessageBox.Show("The following names could not be resolved:" + Environment.NewLine + string.Join(Environment.NewLine, invalid), "ARKWE", MessageBoxButton.OK, MessageBoxImage.Warning);
                toTxt.Focus();
                return;
            }
            toTxt.Text = string.Join("; ", names);
        }
    }
}
