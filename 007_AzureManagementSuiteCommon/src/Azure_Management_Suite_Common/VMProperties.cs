/*
 * Model for one virtual machine row. It adds name, status, resource group, location, deployment
 * model, tag, subscription and RDP-related fields to the checked, visibility and remarks state
 * inherited from Additional. Only Status calls OnPropertyChanged when set; every other property
 * added here is a plain auto-property that raises nothing on change.
 */
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite_Common
{
    /// <summary>
    /// Virtual Machine Properties is a structure to store the details about the VM
    /// </summary>
    public class VMProperties : Additional
    {
        #region Variable Declaration

        #region VM Properties

        private string _status;
        public string VMName { get; set; }
        public string Status
        {
            set { _status = value; OnPropertyChanged("Status"); }
            get { return _status; }
        }
        public string ResourceGroup { get; set; }
        public string VMLocation { get; set; }
        public string DeploymentModel { get; set; }
        public string TagValue { get; set; }

        #endregion VM Properties

        #region Subscription Selectin

        public string SubscriptionName { get; set; }
        public string SubscriptionID { get; set; }

        #endregion Subscription Selection

        #region RDP - RDP File Genaration

        public string CloudService { get; set; }
        public string DeploymentName { get; set; }

        #endregion RDP - RDP File Genaration

        #endregion Variable Declaration
    }
}
