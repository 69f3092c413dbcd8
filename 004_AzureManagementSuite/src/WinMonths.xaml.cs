/*
 * Dialog for choosing the months of a monthly task; it exchanges the choice with its caller as one
 * string of month names joined by " | ". Window_Loaded reads strMonthsSelected and ticks the
 * matching checkboxes, or ticks all twelve when the value is null. btnOK_Click rebuilds the string
 * from the ticked boxes in calendar order and sets DialogResult to true, while btnCancel_Click
 * sets it to false. The caller therefore sets strMonthsSelected before showing the window and
 * reads it back after a true result.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using Pelvera.Enterprise.Services.Logging;
namespace Azure_Management_Suite
{
    /// <summary>
    /// Interaction logic for WinMonths.xaml
    /// </summary>
    public partial class WinMonths : Window
    {
        #region Global Variables
        /// <summary>
        /// Backing field for strMonthsSelected; it is null until the caller or the OK handler sets
        /// it.
        /// </summary>
        string strMonthsSelected1;
        /// <summary>
        /// Class name to log errors.
        /// </summary>
        const string ClassName = "WinMonths";
        /// <summary>
        /// Plain pass-through to the backing field, read on load and written by OK.
        /// </summary>
        public string strMonthsSelected
        {
            get
            {
                return strMonthsSelected1;
            }

            set
            {
                strMonthsSelected1 = value;
            }
        }
        #endregion

        #region Constructor
        /// <summary>
        /// Function to initialise WinMonths window.
        /// </summary>
        public WinMonths()
        {
            //Function to initialize WinMonths window.
            InitializeComponent();
        }
        #endregion
        #region Event Handlers
        /// <summary>
        /// Event to save the months.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void btnOK_Click(object sender, RoutedEventArgs e)
        {
            // Built up as "name | " for each ticked box, so the trailing separator is cut off once
            // all boxes have been read.
            string monthsSelected = "";
            try
            {
                // These checks fix the order from January to December, whatever order the boxes
                // were ticked in. Content is an object, so its string form is what gets appended.
                if (chkJanuary.IsChecked == true)
                {
                    monthsSelected = monthsSelected + chkJanuary.Content + " | ";
                }

                if (chkFebruary.IsChecked == true)
                {
                    monthsSelected = monthsSelected + chkFebruary.Content + " | ";
                }

                if (chkMarch.IsChecked == true)
                {
                    monthsSelected = monthsSelected + chkMarch.Content + " | ";
                }

                if (chkApril.IsChecked == true)
                {
                    monthsSelected = monthsSelected + chkApril.Content + " | ";
                }

                if (chkMay.IsChecked == true)
                {
                    monthsSelected = monthsSelected + chkMay.Content + " | ";
                }

                if (chkJune.IsChecked == true)
                {
                    monthsSelected = monthsSelected + chkJune.Content + " | ";
                }

                if (chkJuly.IsChecked == true)
                {
                    monthsSelected = monthsSelected + chkJuly.Content + " | ";
                }

                if (chkAugust.IsChecked == true)
                {
                    monthsSelected = monthsSelected + chkAugust.Content + " | ";
                }

                if (chkSeptember.IsChecked == true)
                {
                    monthsSelected = monthsSelected + chkSeptember.Content + " | ";
                }

                if (chkOctober.IsChecked == true)
                {
                    monthsSelected = monthsSelected + chkOctober.Content + " | ";
                }

                if (chkNovember.IsChecked == true)
                {
                    monthsSelected = monthsSelected + chkNovember.Content + " | ";
                }

                if (chkDecember.IsChecked == true)
                {
                    monthsSelected = monthsSelected + chkDecember.Content + " | ";
                }

                // When no box is ticked the window stays open after the warning, and
                // strMonthsSelected keeps its old value.
                if (monthsSelected == "")
                {
                    MessageBox.Show("Invalid monthly task. Ensure one or more months are selected.", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Warning);
                    return;
                }
                else
                {
                    // DialogResult is set before the string is stored. If setting it throws, the
                    // catch logs the error and strMonthsSelected is not updated.
                    DialogResult = true;
                    // Removes the final " | ", which is 3 characters. Example: with January and
                    // March ticked the string "January | March | " becomes "January | March".
                    monthsSelected = monthsSelected.Substring(0, monthsSelected.Length - 3);
                    strMonthsSelected = monthsSelected;
                    this.Close();
                }
            }
            //To log generated error message.
            catch (Exception ex)
            {
                LogService.WriteToLog(ClassName, "btnOK_Click", ex.Message);
            }
        }

        /// <summary>
        /// Event to cancel the monthly task window.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Cancel leaves strMonthsSelected untouched, so the caller keeps its earlier
                // value.
                DialogResult = false;
                this.Close();
            }
            //To log generated error message.
            catch (Exception ex)
            {
                LogService.WriteToLog(ClassName, "btnCancel_Click", ex.Message);
            }
        }

        /// <summary>
        /// Event to initialize.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void Window_Loaded(object sender, RoutedEventArgs e)
        {
            string[] arrstrMonths = null;
            string strMonthName = "";
            try
            {
                // Null means there is no earlier choice and goes to the else branch; an empty
                // string is split instead and ticks nothing.
                if (strMonthsSelected != null)
                {
                    // Splitting on '|' alone leaves the spaces around each name. Example: "January
                    // | March" yields "January " and " March", which are trimmed below before
                    // matching.
                    arrstrMonths = strMonthsSelected.Split('|');
                    foreach (string strSelectedMonth in arrstrMonths)
                    {
                        strMonthName = strSelectedMonth.TrimStart();
                        strMonthName = strMonthName.TrimEnd();
                        // Matching is exact and case-sensitive against English month names, so a
                        // round trip from btnOK_Click works when each box's Content text equals
                        // these names. Unmatched pieces are ignored, and boxes not named keep
                        // their initial state.
                        if (strMonthName == "January")
                        {
                            chkJanuary.IsChecked = true;
                        }
                        if (strMonthName == "February")
                        {
                            chkFebruary.IsChecked = true;
                        }
                        if (strMonthName == "March")
                        {
                            chkMarch.IsChecked = true;
                        }
                        if (strMonthName == "April")
                        {
                            chkApril.IsChecked = true;
                        }
                        if (strMonthName == "May")
                        {
                            chkMay.IsChecked = true;
                        }
                        if (strMonthName == "June")
                        {
                            chkJune.IsChecked = true;
                        }
                        if (strMonthName == "July")
                        {
                            chkJuly.IsChecked = true;
                        }
                        if (strMonthName == "August")
                        {
                            chkAugust.IsChecked = true;
                        }
                        if (strMonthName == "September")
                        {
                            chkSeptember.IsChecked = true;
                        }
                        if (strMonthName == "October")
                        {
                            chkOctober.IsChecked = true;
                        }
                        if (strMonthName == "November")
                        {
                            chkNovember.IsChecked = true;
                        }
                        if (strMonthName == "December")
                        {
                            chkDecember.IsChecked = true;
                        }
                    }
                }
                else
                {
                    // Default when there is no earlier choice: every month is ticked.
                    chkJanuary.IsChecked = true;
                    chkFebruary.IsChecked = true;
                    chkMarch.IsChecked = true;
                    chkApril.IsChecked = true;
                    chkMay.IsChecked = true;
                    chkJune.IsChecked = true;
                    chkJuly.IsChecked = true;
                    chkAugust.IsChecked = true;
                    chkSeptember.IsChecked = true;
                    chkOctober.IsChecked = true;
                    chkNovember.IsChecked = true;
                    chkDecember.IsChecked = true;
                }
            }
            //To log generated error message.
            catch (Exception ex)
            {
                LogService.WriteToLog(ClassName, "Window_Loaded", ex.Message);
            }
        }
        #endregion
    }
}
