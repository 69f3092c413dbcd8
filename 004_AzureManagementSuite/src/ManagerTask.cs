using System;
using System.Threading.Tasks;
using Azure_Management_Suite;
using Azure_Management_Suite_Analyzer;
using Azure_Management_Suite_Common;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite
{
    /// <summary>
    /// Bind Virtual Machine Object
    /// </summary>
    public class BindVM
    {
        #region Public Properties
        /// <summary>
        /// To get or set Subscription Id
        /// </summary>
        public string SubscriptionId { get; set; }

        /// <summary>
        /// To get or set Tenant Name
        /// </summary>
        public string TenantName { get; set; }

        /// <summary>
        /// To get or set HeaderText
        /// </summary>
        public string HeaderText { get; set; }

        /// <summary>
        /// To get or set IsTblVisible
        /// </summary>
        public System.Windows.Visibility IstblVisible { get; set; }

        /// <summary>
        /// To get or set checkbox visibility
        /// </summary>
        public System.Windows.Visibility chkVisible { get; set; }

        /// <summary>
        /// To get or set list of VMs.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<VMProperties> lstVMs { get; set; }
        #endregion
    }

    /// <summary>
    /// Configures the Azure task to be managed.
    /// </summary>
    public class ManagerTaskSettings
    {
        #region Public Properties
        /// <summary>
        /// To get or Set Task Name.
        /// </summary>
        public string TaskName { get; set; }

        /// <summary>
        /// To get or set Run as account.
        /// </summary>
        public string Runas { get; set; }

        /// <summary>
        /// To get or set Schedule Description.
        /// </summary>
        public string ScheduleDesc { get; set; }

        /// <summary>
        /// To get or set ReportName.
        /// </summary>
        public string ReportName { get; set; }

        /// <summary>
        /// To get or set Start Time.
        /// </summary>
        public string StartTime { get; set; }

        /// <summary>
        /// To get or set End Time.
        /// </summary>
        public string EndTime { get; set; }

        /// <summary>
        /// To get or set SubscriptionName.
        /// </summary>
        public string SubscriptionName { get; set; }

        /// <summary>
        /// To get or set VMName
        /// </summary>
        public string VMName { get; set; }

        /// <summary>
        /// To get or set Tenant Name.
        /// </summary>
        public string TenantName { get; set; }
        #endregion
    }
}
