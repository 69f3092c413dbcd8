/*
 * Defines plain data classes of three kinds: checkable list items that tell bound WPF controls
 * when their check state changes, row records for access-control and report listings, and a nested
 * settings tree that XmlSerializer reads and writes as one "Task" document. The shared
 * Notification base holds the PropertyChanged event, and each checkable class raises it from its
 * own setter by passing a hard-coded property name. SubscriptionsCollection holds children of its
 * own type, so items form a tree that a hierarchical view can show. AzureTaskSettings gathers the
 * tenant, report, export, email and database sections and two arrays into a single root object.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Security.Cryptography;
using System.Windows.Controls;
using System.Windows;
using System.Runtime.Serialization.Formatters;
using System.Runtime.Serialization.Formatters.Soap;
using System.Windows.Controls.Primitives;
using System.Xml.Serialization;


namespace Azure_Management_Suite_Common
{
    public class Notification : INotifyPropertyChanged
    {
        #region INotifyPropertyChanged Members

        /// <summary>
        /// Raises PropertyChanged for the given name, and does nothing when no handler is attached.
        /// The name is not checked against real properties, so a misspelt string refreshes no
        /// binding and gives no error.
        /// </summary>
        public void OnPropertyChanged(string PropertyName)
        {
            if (PropertyChanged != null)
            {
                this.PropertyChanged(this, new PropertyChangedEventArgs(PropertyName));
            }
        }
        public event PropertyChangedEventHandler PropertyChanged;

        #endregion
    }

    public class AdditionalSchedule : Notification
    {
        /// <summary>
        /// Backing field for IsCheckedResource; it starts false, so a new item shows unchecked.
        /// </summary>
        private bool _ischecked;

        public bool IsCheckedResource
        {
            get
            {
                return _ischecked;
            }
            set
            {
                // The event is raised on every set, even when the value does not change, so
                // handlers may run with an unchanged value.
                _ischecked = value;
                // Raises "IsCheckedResource", so a binding on IsCheckedResource
                // is told of this change.
                OnPropertyChanged("IsCheckedResource");
            }
        }

        public dynamic checkVisible { get; set; } // a System.Windows.Visibility; dynamic so the class loads without WPF (Mono)
    }

    public class SubscriptionsCollection : AdditionalSchedule
    {
        /// <summary>
        /// Creating the child list here lets callers add children at once without a null check.
        /// Because it is an ObservableCollection, each add or remove is reported to any bound
        /// control.
        /// </summary>
        public SubscriptionsCollection()
        {
            lstCategory = new ObservableCollection<SubscriptionsCollection>();
        }

        public string ContentName { get; set; }
        /// <summary>
        /// KeyValuePair is a struct, so an unset ContentCategory has a null Key and a null Value
        /// rather than being null itself.
        /// </summary>
        public KeyValuePair<string, List<string>> ContentCategory { get; set; }
        /// <summary>
        /// The public setter can swap in another collection or null, and a control bound to the old
        /// collection is not told of that swap.
        /// </summary>
        public ObservableCollection<SubscriptionsCollection> lstCategory { get; set; }
        public string ImgResources { get; set; }
    }


    public class ListEntries
    {
        public string AccountName { get; set; }

        public string AccountType { get; set; }

        public string Role { get; set; }

        public string CreatedBy { get; set; }

        public string CreatedOn { get; set; }

        public string Scope { get; set; }

        public string ID { get; set; }

        public string PrincipalID { get; set; }

    }
    public class ListOfRoles
    {
        public string strRoles { get; set; }

        public KeyValuePair<string, string> RoleID { get; set; }

    }

    public class ListOfUsersandGroups : Notification
    {
        public string strUsersandGroups { get; set; }

        public string AccountID { get; set; }

        public string IconUri { get; set; }

        /// <summary>
        /// Backing field for IsCheckedAccount; each instance keeps its own check state.
        /// </summary>
        private bool _ischecked;

        public bool IsCheckedAccount
        {
            get
            {
                return _ischecked;
            }
            set
            {
                _ischecked = value;
                // The name raised is "IsCheckedAccount", which matches the public property here,
                // so bindings on IsCheckedAccount are refreshed by it.
                OnPropertyChanged("IsCheckedAccount");
            }
        }

    }

    public class ListSelectedUsersandGroups : Notification
    {
        public string strSelectedUsersandGroups { get; set; }

        public string SelectedAccountID { get; set; }

        public string SelectedIconUri { get; set; }

        /// <summary>
        /// Backing field for IsCheckedSelectedAccount, separate from the state kept by
        /// ListOfUsersandGroups.
        /// </summary>
        private bool _ischecked;

        public bool IsCheckedSelectedAccount
        {
            get
            {
                return _ischecked;
            }
            set
            {
                _ischecked = value;
                // Raises "IsCheckedSelectedAccount", so bindings on
                // IsCheckedSelectedAccount are refreshed by it.
                OnPropertyChanged("IsCheckedSelectedAccount");
            }
        }
    }

    /// <summary>
    /// Report row that adds ResourceName, ResourceID and Action to the fields of ListEntries, and
    /// leaves out ID and PrincipalID.
    /// </summary>
    public class ListEntriesReports
    {
        public string ResourceName { get; set; }
        public string ResourceID { get; set; }
        public string AccountName { get; set; }

        public string AccountType { get; set; }

        public string Role { get; set; }

        public string Action { get; set; }

        public string CreatedBy { get; set; }

        public string CreatedOn { get; set; }

        public string Scope { get; set; }

    }

    public class AccessControlListProperties
    {
        public string ResourceName { get; set; }
        public string ResourceID { get; set; }
        public string SubscriptionName { get; set; }
        public string SubscriptionID { get; set; }
    }

    public class ModifyRulesProperties
    {
        public string AccountName { get; set; }

        public string AccountID { get; set; }

        public string PrincipalID { get; set; }
    }


    /// <summary>
    /// XmlSerializer writes each public property as a child element named after it. A section left
    /// null is left out of the XML, and it comes back null when the file is read.
    /// </summary>
    [XmlRoot("Task")]
    public class AzureTaskSettings
    {
        public string TaskName { get; set; }

        public string TaskDescription { get; set; }

        public string ModuleName { get; set; }

        public TenantInfo TenantDetails { get; set; }

        public ReportInfo ReportDetails { get; set; }

        public ExportSettings ExportDetails { get; set; }

        public EmailSettings EmailDetails { get; set; }

        public DatabaseInfo DatabaseDetails { get; set; }

        /// <summary>
        /// Each VMProperties item is written inside a "VirtualMachines" wrapper element. By default
        /// each item element takes the type name, so items appear as VMProperties elements.
        /// </summary>
        [XmlArray("VirtualMachines")]
        public VMProperties[] VMDetails { get; set; }

        /// <summary>
        /// Same pattern as VMDetails: the items are wrapped in "AccessControlList", and each item
        /// element is named AccessControlListProperties.
        /// </summary>
        [XmlArray("AccessControlList")]
        public AccessControlListProperties[] ACLDetails { get; set; }
    }

    public class AddsInReport
    {
        /// <summary>
        /// An unset DateTime keeps DateTime.MinValue, and that value is still written to the XML
        /// rather than left out.
        /// </summary>
        public DateTime startDate { get; set; }

        public DateTime endDate { get; set; }

        public string DateRange { get; set; }

        public bool IsSummarize { get; set; }

        public string SummarizeType { get; set; }
    }

    /// <summary>
    /// AdditionalReportDetails is a nested element, so date range and summary options sit inside
    /// the report section of the Task XML.
    /// </summary>
    public class ReportInfo
    {
        public string ReportName { get; set; }

        public string ReportCategory { get; set; }

        public bool IsTabNeeded { get; set; }

        public AddsInReport AdditionalReportDetails { get; set; }
    }

    /// <summary>
    /// ExportFormat is a free string. EmailSettings keeps its own ExportFormat, so the two can
    /// differ.
    /// </summary>
    public class ExportSettings
    {
        public bool IsExport { get; set; }

        public string ExportPath { get; set; }

        public string ExportFormat { get; set; }
    }

    public class EmailSettings
    {
        public bool IsEmail { get; set; }

        public string SMTPServer { get; set; }

        public string FromAddress { get; set; }

        public string ToAddress { get; set; }

        /// <summary>
        /// Only a flag is kept here; whether attachments are compressed depends on the code that
        /// reads it.
        /// </summary>
        public bool IsCompressed { get; set; }

        public string BodyContent { get; set; }

        public string Subject { get; set; }

        public string ExportFormat { get; set; }
    }

    public class TenantInfo
    {
        public string TenantName { get; set; }

        public string NativeClientId { get; set; }

        public string UserName { get; set; }

        public string RedirectUri { get; set; }
    }

    public class DatabaseInfo
    {
        public string BackEnd { get; set; }

        public bool IsSingleDatabaseSupported { get; set; }
    }

    public class Class1
    {
    }
}
