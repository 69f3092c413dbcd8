using System.Windows;
using System.Windows.Controls;

namespace Azure_Management_Suite
{
    /// <summary>
    /// Interaction logic for CircularBar.xaml
    /// </summary>
    public partial class CircularBar : UserControl
    {
        /// <summary>
        /// Five-border horizontal bar; it has no behaviour of its own.
        /// </summary>
        public CircularBar()
        {
            InitializeComponent();
        }
    }
}
