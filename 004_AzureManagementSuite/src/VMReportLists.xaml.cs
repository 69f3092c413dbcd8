/*
 * Code-behind for a user control whose constructor loads its XAML-defined content through
 * InitializeComponent.
 */
using Microsoft.Azure;
using Microsoft.Azure.Common;
using System.Security.Cryptography;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;

namespace Azure_Management_Suite
{
    /// <summary>
    /// Interaction logic for VMReportLists.xaml
    /// </summary>
    public partial class VMReportLists : UserControl
    {
        public VMReportLists()
        {
            InitializeComponent();
        }

        private void Rbtn_Checked(object sender, RoutedEventArgs e)
        {

        }
    }
}
