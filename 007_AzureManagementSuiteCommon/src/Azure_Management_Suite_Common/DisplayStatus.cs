using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite_Common
{
    /// <summary>
    /// This class holds static UI text targets that must be assigned before either method runs, or
    /// the queued update throws on the UI thread.
    /// </summary>
    public class DisplayStatus
    {
        // Typed dynamic (they hold AccessText) so that the class also loads where WPF is absent
        // (Mono): the collectors only set IsCanceled and call the methods below.
        public static dynamic txtCollectingReport;
        public static dynamic txtProgressReport;
        public static dynamic txtProgress;
        public static bool IsCanceled;
        /// <summary>
        /// This function is used to Display the Current Status of Report Collection Progress.
        /// </summary>
        /// <param name="collectingReport">Current Report which is being data is collected from the server.</param>
        /// <param name="progressReport">It shows the progress status of Report.</param>
        public async static Task AppendProgressStatus(string collectingReport, string progressReport)
        {
            try
            {
                // Application.Current is null outside a WPF application, and the resulting
                // exception is logged instead of raised.
                await QueueOnDispatcher(collectingReport, progressReport);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("DisplayStatus", "AppendProgressStatus", ex.Message);
            }
        }
        // The catch of the caller handles only errors from getting or queuing on the dispatcher,
        // because errors inside the delegate are raised on the UI thread instead.
        private static Task QueueOnDispatcher(string collectingReport, string progressReport)
        {
            Dispatcher dispatcher = Application.Current.Dispatcher;
            return dispatcher.BeginInvoke(new Action(() =>
            {
                // A null or empty report name keeps the previous name shown, while the
                // progress text is always replaced, even with null.
                if (!String.IsNullOrEmpty(collectingReport))
                    txtCollectingReport.Text = collectingReport;
                txtProgressReport.Text = progressReport;
            })).Task;
        }
        /// <summary>
        /// This function is used to Display the Current Status of Report Collection Progress.
        /// </summary>
        /// <param name="collectingReport">Current Report which is being data is collected from the server.</param>
        /// <param name="progressReport">It shows the progress status of Report.</param>
        public static void AppendProgressStatusnonAsync(string collectingReport, string progressReport)
        {
            try
            {
                // The call is queued without waiting, so updates may appear after this method
                // returns.
                QueueOnDispatcher(collectingReport, progressReport);
            }
            catch (Exception ex)
            {
                LogService.WriteToLog("DisplayStatus", "AppendProgressStatusnonAsync", ex.Message);
            }
        }
    }
}
