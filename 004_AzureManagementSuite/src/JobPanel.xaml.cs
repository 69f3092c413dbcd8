using System.Windows;
using System.Windows.Controls;

namespace Azure_Management_Suite
{

    #region Interaction logic for JobPanel.xaml

    /// <summary>
    /// Interaction logic for JobPanel.xaml
    /// </summary>
    public partial class JobPanel : UserControl
    {

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the JobPanel class.
        /// </summary>
        public JobPanel()
        {
            // Builds the job list and the two detail panes from the XAML.
            InitializeComponent();
        }

        #endregion Constructor

        #region Event Handlers

        /// <summary>
        /// Wired to ButtonBase.Click on the job list, so any button click inside it, such as a
        /// column header, arrives here; at present nothing is done with it.
        /// </summary>
        private void column_SizeChanged(object sender, RoutedEventArgs e)
        {
        }

        #endregion Event Handlers
    }

    #endregion Interaction logic for JobPanel.xaml
}
