/*
 * Declares a progress-window field, a method-name constant and a cancellation event; construction
 * does no setup.
 */
using System;

namespace Azure_Management_Suite
{
    public class ProcessingDialog
    {
        private const string PrepareMethodName = "Prepare";
        private ProgressBar progressBar;

        public event EventHandler onReportCollectionCanceled;

        public ProcessingDialog()
        {
        }
    }
}
