/*
 * Runs a modal dialog in which the user picks a cost reporting period (a named range or a custom
 * start and end) and, for some ranges, how to break the costs down. Choosing a range in
 * ddlDateRange refills the breakdown list, enables or disables the pickers, and for named ranges
 * computes start and end times through GetRequiredDate and GetDateRange, which the pickers then
 * display. For the custom range the two picker handlers write the same costStartdate and
 * costEndDate fields instead. When OK passes ValidateDateinputs, those fields and the chosen texts
 * are copied into SelectedDateRange, which the caller reads after the dialog returns true.
 */
using Azure_Management_Suite_Common;
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite
{
    #region Interaction logic for CostAnalysisWindow.xaml

    /// <summary>
    /// Interaction logic for CostAnalysisWindow.xaml
    /// </summary>
    public partial class CostAnalysisWindow : Window
    {
        /// <summary>
        /// Module name passed to LogService so log entries from this window can be told apart.
        /// </summary>
        private const string strModuleName = "CostAnalysisWindow";

        /// <summary>
        /// SelectedDateRange represents the selected values
        /// </summary>
        public CostAnalysisInput SelectedDateRange;
        /// <summary>
        /// Start and end of the chosen period, left at DateTime.MinValue until a range or picker
        /// sets them; GetRequiredDate and the two picker handlers write them, and btnOk_Click reads
        /// them.
        /// </summary>
        private DateTime costStartdate = DateTime.MinValue;
        private DateTime costEndDate = DateTime.MinValue;
        /// <summary>
        /// Initializes a new instance of the CostAnalysisWindow class.
        /// </summary>
        public CostAnalysisWindow()
        {
            InitializeComponent();
        }

        #region Click

        /// <summary>
        /// Method invoked when the OK button is clicked
        /// </summary>
        /// <param name="sender">The source of the event</param>
        /// <param name="e">A RoutedEventArgs instance containing event data</param>
        private void btnOk_Click(object sender, RoutedEventArgs e)
        {
            // Nothing is stored and the dialog stays open if any check fails, because each check
            // has already shown its own message.
            if (ValidateDateinputs())
            {
                ComboBoxItem selectedSummary = (ddlBreakdown.SelectedItem as ComboBoxItem);
                ComboBoxItem selectedDateRange = (ddlDateRange.SelectedItem as ComboBoxItem);
                SelectedDateRange = new CostAnalysisInput();
                SelectedDateRange.DateRange = selectedDateRange.Content.ToString();
                SelectedDateRange.StartDate = costStartdate;
                SelectedDateRange.EndDate = costEndDate;
                // SummarizeBy stays unset when no breakdown item is chosen, which validation
                // allows for Today, Yesterday or an unchecked summarize box.
                if (selectedSummary != null)
                    SelectedDateRange.SummarizeBy = selectedSummary.Content.ToString();
                // With the window shown through ShowDialog, setting DialogResult to true makes
                // ShowDialog return true to the caller.
                DialogResult = true;
                Close();
            }
        }

        /// <summary>
        /// Method invoked when the Cancel button is clicked
        /// </summary>
        /// <param name="sender">The source of the event</param>
        /// <param name="e">A RoutedEventArgs instance containing event data</param>
        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            // Setting DialogResult on a window shown through ShowDialog closes it and makes
            // ShowDialog return false, so SelectedDateRange is not filled in.
            this.DialogResult = false;
        }

        #endregion Click

        #region SelectionChanged

        /// <summary>
        /// Checks run in a fixed order (range, start date, end date, breakdown) and each runs only
        /// if the earlier ones passed, so the user sees at most one message per click.
        /// </summary>
        private bool ValidateDateinputs()
        {
            bool isValid = true;
            try
            {
                if (ddlDateRange.SelectedItem == null)
                {
                    MessageBox.Show("Select a Date Range option", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Information);
                    isValid = false;
                }
                if (isValid)
                {
                    if (!dtpStartDate.SelectedDate.HasValue)
                    {
                        MessageBox.Show("Select a start date", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Information);
                        isValid = false;
                    }
                }
                if (isValid)
                {
                    if (!dtpEndDate.SelectedDate.HasValue)
                    {
                        MessageBox.Show("Select a end date", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Information);
                        isValid = false;
                    }
                }
                if (isValid)
                {
                    // A breakdown is only required when the summarize box is ticked, and never for
                    // Today or Yesterday, whose breakdown list is left empty by SetDateBreakDown.
                    if (cbosummarizeType.IsChecked == true)
                    {
                        var sender = (ddlDateRange.SelectedItem as ComboBoxItem);
                        if (ddlBreakdown.SelectedItem == null && sender.Content.ToString() != "Today" && sender.Content.ToString() != "Yesterday")
                        {
                            MessageBox.Show("Select a summarize option", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Information);
                            isValid = false;
                        }
                    }
                }
            }
            catch (NullReferenceException nullexp)
            {
                LogService.WriteToLog(strModuleName, "ValidateCustomStart", nullexp.Message);
                isValid = false;
            }
            return isValid;
        }

        /// <summary>
        /// Handles the SelectionChanged event of the ddlDate control
        /// </summary>
        /// <param name="sender">The source of the event</param>
        /// <param name="e">A SelectionChangedEventArgs instance containing event data</param>
        private void ddlDate_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Runs on every range change, so the breakdown list, picker states and stored dates
            // are all rebuilt from the new choice.
            ComboBoxItem selectedDate = (ddlDateRange.SelectedItem as ComboBoxItem);
            if (selectedDate.Content.ToString() == "Today" || selectedDate.Content.ToString() == "Yesterday")
            {
                // A single day has nothing to break down, so the summarize controls are disabled
                // for Today and Yesterday.
                summarizeBy.IsEnabled = false;
            }
            else
            {
                summarizeBy.IsEnabled = true;
            }
            if (selectedDate.Content.ToString() == "Custom")
            {
                // For Custom the end picker stays disabled until a start date is picked;
                // dtpStartDate_SelectedDateChanged then enables it and limits its range.
                dtpStartDate.IsEnabled = true;
                dtpEndDate.IsEnabled = false;
                // Blacks out every day after today so a custom start cannot lie in the future.
                CalendarDateRange cdr = new CalendarDateRange(DateTime.Today.AddDays(1), DateTime.MaxValue);
                dtpStartDate.BlackoutDates.Add(cdr);
            }
            else
            {
                dtpStartDate.IsEnabled = false;
                dtpEndDate.IsEnabled = false;
            }
            // The breakdown list is rebuilt before the dates are filled in, so its choices always
            // match the newly selected range.
            SetDateBreakDown(selectedDate.Content.ToString());
            DisplayDateNew(selectedDate.Content.ToString());
        }

        private void DisplayDateNew(string datevalue)
        {
            // Custom ranges get their dates from the pickers, so only named ranges are computed
            // here.
            if (datevalue != "Custom")
            {
                GetRequiredDate(datevalue);
            }
        }

        /// <summary>
        /// Get the require date based on user selection
        /// </summary>
        /// <param name="DateRangeValues">The selected date range option</param>
        public void GetRequiredDate(string DateRangeValues)
        {
            try
            {
                string DateRangeOutput = string.Empty;
                // Each case takes the text from GetDateRange, splits two-date ranges on "to", and
                // parses both sides with the invariant culture because GetDateRange always writes
                // MM/dd/yyyy HH:mm:ss whatever the user's culture is; the surrounding spaces left
                // by the split are accepted by DateTime.Parse.
                switch (DateRangeValues.ToLower())
                {
                    case "today":
                        DateRangeOutput = GetDateRange(DateRangeValues);
                        costStartdate = DateTime.Parse(DateRangeOutput, CultureInfo.InvariantCulture);
                        // Stretches a single day to its last second: a start of midnight gives an
                        // end of 23:59:59 on the same day.
                        costEndDate = costStartdate.AddHours(23).AddMinutes(59).AddSeconds(59);
                        break;
                    case "yesterday":
                        DateRangeOutput = GetDateRange(DateRangeValues);
                        costStartdate = DateTime.Parse(DateRangeOutput, CultureInfo.InvariantCulture);
                        costEndDate = costStartdate.AddHours(23).AddMinutes(59).AddSeconds(59);
                        break;
                    case "last 7 days":
                        DateRangeOutput = GetDateRange(DateRangeValues);
                        // The split text "MM/dd/yyyy HH:mm:ss to MM/dd/yyyy HH:mm:ss" yields two
                        // elements, the start at index 0 and the end at index 1.
                        string[] last7Date = DateRangeOutput.Split(new string[] { "to" }, StringSplitOptions.RemoveEmptyEntries);
                        costStartdate = DateTime.Parse(last7Date[0], CultureInfo.InvariantCulture);
                        costEndDate = DateTime.Parse(last7Date[1], CultureInfo.InvariantCulture);
                        costEndDate = costEndDate.AddHours(23).AddMinutes(59).AddSeconds(59);
                        break;
                    case "this week":
                        DateRangeOutput = GetDateRange(DateRangeValues);
                        string[] thisweek = DateRangeOutput.Split(new string[] { "to" }, StringSplitOptions.RemoveEmptyEntries);
                        costStartdate = DateTime.Parse(thisweek[0], CultureInfo.InvariantCulture);
                        // This Week and This Month keep their end at midnight of today, with no
                        // 23:59:59 added, unlike the other multi-day ranges.
                        costEndDate = DateTime.Parse(thisweek[1], CultureInfo.InvariantCulture);
                        break;
                    case "last week":
                        DateRangeOutput = GetDateRange(DateRangeValues);
                        string[] lastweek = DateRangeOutput.Split(new string[] { "to" }, StringSplitOptions.RemoveEmptyEntries);
                        costStartdate = DateTime.Parse(lastweek[0], CultureInfo.InvariantCulture);
                        costEndDate = DateTime.Parse(lastweek[1], CultureInfo.InvariantCulture);
                        costEndDate = costEndDate.AddHours(23).AddMinutes(59).AddSeconds(59);
                        break;
                    case "this month":
                        DateRangeOutput = GetDateRange(DateRangeValues);
                        string[] thismonth = DateRangeOutput.Split(new string[] { "to" }, StringSplitOptions.RemoveEmptyEntries);
                        costStartdate = DateTime.Parse(thismonth[0], CultureInfo.InvariantCulture);
                        costEndDate = DateTime.Parse(thismonth[1], CultureInfo.InvariantCulture);
                        break;
                    case "last month":
                        DateRangeOutput = GetDateRange(DateRangeValues);
                        string[] lastmonth = DateRangeOutput.Split(new string[] { "to" }, StringSplitOptions.RemoveEmptyEntries);
                        costStartdate = DateTime.Parse(lastmonth[0], CultureInfo.InvariantCulture);
                        costEndDate = DateTime.Parse(lastmonth[1], CultureInfo.InvariantCulture);
                        costEndDate = costEndDate.AddHours(23).AddMinutes(59).AddSeconds(59);
                        break;
                    case "last 3 months":
                        DateRangeOutput = GetDateRange(DateRangeValues);
                        string[] last3months = DateRangeOutput.Split(new string[] { "to" }, StringSplitOptions.RemoveEmptyEntries);
                        costStartdate = DateTime.Parse(last3months[0], CultureInfo.InvariantCulture);
                        costEndDate = DateTime.Parse(last3months[1], CultureInfo.InvariantCulture);
                        costEndDate = costEndDate.AddHours(23).AddMinutes(59).AddSeconds(59);
                        break;
                    case "last 6 months":
                        DateRangeOutput = GetDateRange(DateRangeValues);
                        string[] last6months = DateRangeOutput.Split(new string[] { "to" }, StringSplitOptions.RemoveEmptyEntries);
                        costStartdate = DateTime.Parse(last6months[0], CultureInfo.InvariantCulture);
                        costEndDate = DateTime.Parse(last6months[1], CultureInfo.InvariantCulture);
                        costEndDate = costEndDate.AddHours(23).AddMinutes(59).AddSeconds(59);
                        break;
                }
                // Round-tripping through ToShortDateString in the current culture drops the time
                // part, so the pickers show whole days while the fields keep their exact times.
                dtpStartDate.SelectedDate = DateTime.Parse(costStartdate.ToShortDateString());
                dtpEndDate.SelectedDate = DateTime.Parse(costEndDate.ToShortDateString());
            }
            catch (Exception ex)
            {
                // Any parse or split failure is only logged; the dates stay as they were before
                // the call.
                LogService.WriteToLog(strModuleName, "GetRequiredDate", ex.Message);
            }
        }

        /// <summary>
        /// Gets the current date range
        /// </summary>
        /// <param name="dtrange">argument to pass the date range value</param>
        /// <returns>returns a string value that represents the current date range</returns>
        public static string GetDateRange(string dtrange)
        {
            string datevalues = string.Empty;
            // Matching is case-insensitive, and every case returns midnight-based dates in
            // MM/dd/yyyy HH:mm:ss form, joined by " to " when two dates are needed.
            switch (dtrange.ToLower())
            {
                case "yesterday":
                    DateTime theDay = DateTime.Now.AddDays(-1);
                    datevalues = theDay.Date.ToString(@"MM/dd/yyyy HH:mm:ss");
                    break;
                case "today":
                    datevalues = DateTime.Now.Date.ToString(@"MM/dd/yyyy HH:mm:ss");
                    break;
                case "last 7 days":
                    // Today plus the six days before it make seven days in total.
                    DateTime start = DateTime.Now.AddDays(-6);
                    datevalues = string.Format("{0} to {1}", start.Date.ToString(@"MM/dd/yyyy HH:mm:ss"), DateTime.Now.Date.ToString(@"MM/dd/yyyy HH:mm:ss"));
                    break;
                case "last week":
                    DayOfWeek firstDay = CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek;
                    DateTime lstweek = DateTime.Today;
                    // Steps back from today to the first day of the week for the current culture;
                    // today is used as is if it already is that day.
                    while (lstweek.DayOfWeek != firstDay)
                    {
                        lstweek = lstweek.AddDays(-1);
                    }
                    // If the week starts on Sunday and today is a Wednesday, the loop stops at the
                    // Sunday three days back, and last week runs from the Sunday seven days before
                    // that through the Saturday just before it.
                    DateTime lstweekStart = lstweek.AddDays(-7);
                    DateTime lstweekend = lstweek.AddDays(-1);
                    datevalues = string.Format("{0} to {1}", lstweekStart.Date.ToString(@"MM/dd/yyyy HH:mm:ss"), lstweekend.Date.ToString(@"MM/dd/yyyy HH:mm:ss"));
                    break;
                case "this week":
                    DayOfWeek firstDay1 = CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek;
                    DateTime thisweek = DateTime.Today;
                    while (thisweek.DayOfWeek != firstDay1)
                    {
                        thisweek = thisweek.AddDays(-1);
                    }
                    // This week runs from its first day up to today, not to the end of the week.
                    DateTime thisweekend = DateTime.Today;
                    datevalues = string.Format("{0} to {1}", thisweek.Date.ToString(@"MM/dd/yyyy HH:mm:ss"), thisweekend.Date.ToString(@"MM/dd/yyyy HH:mm:ss"));
                    break;
                case "last month":
                    DateTime today = DateTime.Now;
                    // AddMonths(-1) clamps the day to the shorter month, so the month number is
                    // always the previous one and DaysInMonth supplies its last day, whether that
                    // is 28, 29, 30 or 31.
                    today = today.AddMonths(-1);
                    DateTime lstMonthStart = new DateTime(today.Year, today.Month, 1);
                    DateTime lstMonthend = new DateTime(today.Year, today.Month, DateTime.DaysInMonth(today.Year, today.Month));
                    datevalues = string.Format("{0} to {1}", lstMonthStart.Date.ToString(@"MM/dd/yyyy HH:mm:ss"), lstMonthend.Date.ToString(@"MM/dd/yyyy HH:mm:ss"));
                    break;
                case "this month":
                    // This month runs from its first day up to today.
                    DateTime month = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1);
                    DateTime monthend = DateTime.Today;
                    datevalues = string.Format("{0} to {1}", month.Date.ToString(@"MM/dd/yyyy HH:mm:ss"), monthend.Date.ToString(@"MM/dd/yyyy HH:mm:ss"));
                    break;
                case "last 3 months":
                    DateTime presentDate = DateTime.Now;
                    var Date = new DateTime(presentDate.Year, presentDate.Month, 1);
                    // Counts back from the first of the current month, so the current partial
                    // month is excluded: in month 5 the range runs from the first day of month 2
                    // through the last day of month 4.
                    var Startdate = Date.AddMonths(-3);
                    var endDate = Date.AddDays(-1);
                    datevalues = string.Format("{0} to {1}", Startdate.Date.ToString(@"MM/dd/yyyy HH:mm:ss"), endDate.Date.ToString(@"MM/dd/yyyy HH:mm:ss"));
                    break;
                case "last 6 months":
                    DateTime curdate = DateTime.Now;
                    var cdate = new DateTime(curdate.Year, curdate.Month, 1);
                    // Same pattern as the three-month case: in month 8 the range runs from the
                    // first day of month 2 through the last day of month 7.
                    var Startdate6 = cdate.AddMonths(-6);
                    var endDate6 = cdate.AddDays(-1);
                    datevalues = string.Format("{0} to {1}", Startdate6.Date.ToString(@"MM/dd/yyyy HH:mm:ss"), endDate6.Date.ToString(@"MM/dd/yyyy HH:mm:ss"));
                    break;
                default:
                    // Any other text, such as Custom, returns the current time formatted by the
                    // current culture, not a range.
                    datevalues = System.DateTime.Now.ToString();
                    break;
            }
            return datevalues;
        }
        #endregion SelectionChanged

        #region Utility Functions

        /// <summary>
        /// Sets the date breakdown based on the selected date.
        /// </summary>
        /// <param name="selectedDate">A String value that represents the date.</param>
        private void SetDateBreakDown(string selectedDate)
        {
            // Cleared on every call, so a range not listed below (Today, Yesterday, Last 7 Days,
            // the multi-month ranges) leaves the breakdown list empty; matching here is
            // case-sensitive, unlike GetDateRange.
            ddlBreakdown.Items.Clear();
            switch (selectedDate)
            {
                case "This Week":
                case "Last Week":
                    ddlBreakdown.Items.Add(new ComboBoxItem { Content = "Day" });
                    break;
                case "This Month":
                case "Last Month":
                    ddlBreakdown.Items.Add(new ComboBoxItem { Content = "Day" });
                    ddlBreakdown.Items.Add(new ComboBoxItem { Content = "Week" });
                    break;
                case "Custom":
                    ddlBreakdown.Items.Add(new ComboBoxItem { Content = "Day" });
                    ddlBreakdown.Items.Add(new ComboBoxItem { Content = "Week" });
                    ddlBreakdown.Items.Add(new ComboBoxItem { Content = "Month" });
                    break;
            }
        }

        private void dtpStartDate_SelectedDateChanged(object sender, SelectionChangedEventArgs e)
        {
            ComboBoxItem selectedDate = (ddlDateRange.SelectedItem as ComboBoxItem);
            try
            {
                // Outside Custom the date changes come from GetRequiredDate and are ignored here.
                if (selectedDate.Content.ToString() == "Custom")
                {
                    // The end picker's limits are rebuilt from scratch each time the start date
                    // changes.
                    dtpEndDate.BlackoutDates.Clear();
                    if (!dtpEndDate.IsEnabled)
                    {
                        dtpEndDate.IsEnabled = true;
                    }

                    // An end date that is already selected but now falls before the new start is
                    // cleared before the limits are added, since a WPF calendar does not allow a
                    // blackout range to cover its selected date.
                    if (dtpEndDate.SelectedDate.HasValue && dtpEndDate.SelectedDate.Value < dtpStartDate.SelectedDate.Value)
                    {
                        dtpEndDate.SelectedDate = null;
                    }
                    // The end can be picked only from the start day through today: with a start of
                    // the 10th, the 9th and earlier and every day after today are blacked out.
                    CalendarDateRange EndDaterange = new CalendarDateRange(DateTime.MinValue, dtpStartDate.SelectedDate.Value.AddDays(-1));
                    CalendarDateRange EndWeekly = new CalendarDateRange(DateTime.Today.AddDays(1), DateTime.MaxValue);
                    dtpEndDate.BlackoutDates.Add(EndDaterange);
                    dtpEndDate.BlackoutDates.Add(EndWeekly);
                    costStartdate = dtpStartDate.SelectedDate.Value;
                }
            }
            catch (Exception ex)
            {
                // Clearing the start date makes SelectedDate.Value throw; the exception is logged
                // here and costStartdate keeps its last value.
                LogService.WriteToLog("SubscriptionSelection", "dtpStartDate_SelectedDateChanged", ex.Message);
            }
        }

        private void dtpEndDate_SelectedDateChanged(object sender, SelectionChangedEventArgs e)
        {
            ComboBoxItem selectedDate = (ddlDateRange.SelectedItem as ComboBoxItem);
            try
            {
                if (selectedDate.Content.ToString() == "Custom")
                {
                    // Only Custom takes its end from the picker; a cleared end picker throws on
                    // Value, and costEndDate keeps its last value.
                    costEndDate = dtpEndDate.SelectedDate.Value;
                }
            }
            catch (Exception ex)
            {
                LogService.WriteToLog(strModuleName, "dtpEndDate_SelectedDateChanged", ex.Message);
            }
        }
        #endregion
    }

    #endregion Interaction logic for CostAnalysisWindow.xaml
}
