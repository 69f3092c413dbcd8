using System.Windows;

namespace Azure_Management_Suite
{
    #region Interaction logic for MainWindow.xaml.cs
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
    {
        /// <summary>
        /// Initializes a new instance of the MainWindow class.
        /// </summary>
        public MainWindow()
        {
            // Hosts the Azure module (AzureUserControl) from the XAML; the window has no logic of
            // its own.
            InitializeComponent();
        }
    }
    #endregion Interaction logic for MainWindow.xaml.cs
}
