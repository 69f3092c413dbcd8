/*
 * Defines data classes for list, grid and popup bindings: column choices, report categories with
 * their reports, filters and months. Setters that call the base class's OnPropertyChanged raise a
 * notification with the property name on every assignment, even when the value is unchanged.
 * Auto-properties raise no notification, so a bound view does not refresh when they change after
 * binding. ReportCategoryList groups its reports through lstReports, and each entry carries its
 * own selection and focus state.
 */
using System.Security;
using System.Windows;
using System.Windows.Media;
using System.Windows.Controls;
using System.Collections.Generic;

namespace Azure_Management_Suite
{
    /// <summary>
    /// Pairs a column name with a checked flag. Only IsChecked notifies bindings when it changes.
    /// </summary>
    public class ColumnCustomize : Azure_Management_Suite_Common.Notification
    {
        private bool _IsChecked;
        public bool IsChecked
        {
            get
            {
                return _IsChecked;
            }
            set
            {
                _IsChecked = value;
                OnPropertyChanged("IsChecked");
            }
        }
        public string ColumnName { get; set; }
    }    

    /// <summary>
    /// A plain holder for a condition string, with no change notification.
    /// </summary>
    public class FilterClass
    {
        public string Condition { get; set; }        
    }    

    /// <summary>
    /// A report category row. Its visibility, focus, popup and selection state notify bindings,
    /// while its title, image and report fields are set once.
    /// </summary>
    public class ReportCategoryList : Azure_Management_Suite_Common.Notification
    {
        private Visibility _GridImageVisibility;
        public Visibility GridImageVisibility
        {
            get
            {
                return _GridImageVisibility;
            }
            set
            {
                _GridImageVisibility = value;
                OnPropertyChanged("GridImageVisibility");
            }
        }
        private Visibility _GridlblVisibility;
        public Visibility GridlblVisibility
        {
            get
            {
                return _GridlblVisibility;
            }
            set
            {
                _GridlblVisibility = value;
                OnPropertyChanged("GridlblVisibility");
            }
        }
        private bool _IsFocusable;
        public bool IsFocusable
        {
            get
            {
                return _IsFocusable;
            }
            set
            {
                _IsFocusable = value;
                OnPropertyChanged("IsFocusable");
            }
        }
        /// <summary>
        /// The name passed to OnPropertyChanged must match the property name exactly, or bindings
        /// miss the change.
        /// </summary>
        private bool _Ispopopen;
        public bool Ispopopen
        {
            get
            {
                return _Ispopopen;
            }
            set
            {
                _Ispopopen = value;
                OnPropertyChanged("Ispopopen");
            }
        }               
        public string Title { get; set; }
        public string IsHeader { get; set; }
        public string ImageSource { get; set; }
        public Visibility FeatureVisibility { get; set; }
        public Visibility ModuleVisibility { get; set; }
        public string ReportCategory { get; set; }
        public string ReportName { get; set; }
        /// <summary>
        /// A List&lt;T&gt; raises no collection-change events, so adding or removing reports after
        /// binding is not reflected in a bound view.
        /// </summary>
        public List<ReportLists> lstReports { get; set; }
        public string ArrowText { get; set; }
        private bool _IsSelected;
        public bool IsSelected
        {
            get
            {
                return _IsSelected;
            }
            set
            {
                _IsSelected = value;
                OnPropertyChanged("IsSelected");
            }
        }
    }
    /// <summary>
    /// A single report within a category. Focus and selection notify bindings; IsTabNeeded does
    /// not.
    /// </summary>
    public class ReportLists : Azure_Management_Suite_Common.Notification
    {
        public string ReportCategory { get; set; }
        public string ReportName { get; set; }
        private bool _IsFocusable;
        public bool IsFocusable
        {
            get { return _IsFocusable; }
            set { _IsFocusable = value; OnPropertyChanged("IsFocusable"); }
        }
        public bool IsTabNeeded { get; set; }
        private bool _IsSelected;
        public bool IsSelected
        {
            get { return _IsSelected; }
            set { _IsSelected = value; OnPropertyChanged("IsSelected"); }
        }
      
    }
    
    public class Months : Azure_Management_Suite_Common.Notification
    {
        /// <summary>
        /// The field _Items backs the SelectedItem property, and the change is reported under the
        /// name "SelectedItem".
        /// </summary>
        private string _Items;
        public string SelectedItem
        {
            get
            {
                return _Items;
            }
            set
            {

                _Items = value;
                OnPropertyChanged("SelectedItem");
            }
        }
        private bool _IsChecked;
        public bool IsChecked
        {
            get
            {
                return _IsChecked;
            }
            set
            {
                _IsChecked = value;
                OnPropertyChanged("IsChecked");
            }
        }
        /// <summary>
        /// MonthName is a plain auto-property and raises no notification.
        /// </summary>
        public string MonthName { get; set; }        
    }
}
