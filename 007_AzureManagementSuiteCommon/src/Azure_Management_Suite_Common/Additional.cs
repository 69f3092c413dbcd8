/*
 * Base model state shared by derived row types such as VMProperties. IsChecked, IsVisibile and
 * Remarks each store their value and then call the inherited OnPropertyChanged with their own
 * property name. StartTime and EndTime are plain auto-properties that raise nothing.
 */
using Pelvera.Enterprise.Services.Logging;
using Azure_Management_Suite_Common;

namespace Azure_Management_Suite_Common
{
    /// <summary>
    /// manage the all the varaibales and objects  related to the Notification
    /// </summary>
    public class Additional : Notification
    {
        #region Variable Declaration
        private bool _isChecked;
        private string _editVisible;
        private string _remarksVisible;

        public bool IsChecked
        {
            get { return _isChecked; }
            set { _isChecked = value; OnPropertyChanged("IsChecked"); }
        }
        public string StartTime { get; set; }
        public string EndTime { get; set; }
        /// <summary>
        /// The name string passed on set is spelled exactly as this property is, so renaming one
        /// means renaming the other.
        /// </summary>
        public string IsVisibile
        {
            get { return _editVisible; }
            set { _editVisible = value; OnPropertyChanged("IsVisibile"); }
        }
        public string Remarks
        {
            get { return _remarksVisible; }
            set { _remarksVisible = value; OnPropertyChanged("Remarks"); }
        }
    }
    #endregion
}
