/*
 * Code-behind for a user control that only loads its XAML layout through InitializeComponent.
 */
using System.Windows;
using System.Windows.Controls;

namespace Azure_Management_Suite
{
    /// <summary>
    /// Interaction logic for CombinedView.xaml
    /// </summary>
    public partial class CombineduserControl : UserControl
    {
        public CombineduserControl()
        {
            InitializeComponent();
        }
    }
}
