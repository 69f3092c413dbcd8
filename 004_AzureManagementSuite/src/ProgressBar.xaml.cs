/*
 * Window code-behind that, once loaded, calls a method named Prepare on whatever object
 * DataCollectorObject holds, by late binding on a thread-pool thread. DataCollectorObject must be
 * set before the window loads, because the method is resolved by name only at run time. Cancel
 * sets the shared DisplayStatus.IsCanceled flag, raises the click again and closes the window.
 */
using Azure_Management_Suite_Common;
using System;
using System.Windows;
using System.Windows.Controls;
using Microsoft.VisualBasic;
using System.Threading.Tasks;

namespace Azure_Management_Suite
{
    public partial class ProgressBar
    {
        public ProcessingDialog gProcessingInfo;
        private object dataCollectorObject;

        public object DataCollectorObject
        {
            get
            {
                return dataCollectorObject;
            }
            set
            {
                dataCollectorObject = value;
            }
        }

        public ProgressBar()
        {
            InitializeComponent();
        }

        #region Processing Info Related Entities

        /// <summary>
        /// Function to Cancel the Current Processing 
        /// </summary>
        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            // Set before closing, so code reading DisplayStatus.IsCanceled sees the cancellation.
            DisplayStatus.IsCanceled = true;
            this.RaiseEvent(e);
            Close();
        }

        /// <summary>
        /// Handler for the window's Activated event
        /// </summary>
        private void ProgressBar_Activated(object sender, EventArgs e)
        {

        }

        private async void ProgressBar_Loaded(object sender, RoutedEventArgs e)
        {
            // Task.Run keeps a long-running Prepare off the UI thread; its return value is
            // discarded.
            await Task.Run(() => { PrepareDataCollector(); });
        }

        #endregion

        /// <summary>
        /// OnCancel Button clicked
        /// </summary>
        public delegate void OnCancelClickedEventHandler();

        /// <summary>
        /// Event triggers when OnCancelClickedEventHandler when Button is Clicked
        /// </summary>
        public event OnCancelClickedEventHandler OnCancelClicked;

        private object PrepareDataCollector()
        {
            // Throws at run time if DataCollectorObject is null or has no public Prepare method.
            return Interaction.CallByName(DataCollectorObject, "Prepare", CallType.Method);
        }
    }
}
