/*
 * Shows a splash window that closes itself about two seconds after it is constructed. The
 * constructor starts a System.Timers.Timer with a 2000 ms interval and sets IsWorkerStoped to
 * true, so the first Elapsed tick stops the timer and closes the window. That timer raises Elapsed
 * on a thread-pool thread, so the close is marshalled to the window's dispatcher. Setting
 * DialogResult there requires the splash to be opened with ShowDialog, which then returns true.
 */
using System;
using System.ServiceModel;
using System.ServiceModel.Dispatcher;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using System.Diagnostics.Eventing.Reader;
using Microsoft.Azure;
using Microsoft.Azure.Common;
using Microsoft.Azure.Common.Authentication;
using Microsoft.Azure.Common.Authentication.Models;
using Microsoft.Azure.Management.Compute;
using Microsoft.Azure.Management.Insights;
using Microsoft.Azure.Management.Insights.Models;
using Microsoft.Azure.Management.Network;
using Microsoft.Azure.Management.Network.Models;
using Microsoft.Azure.Management.Resources;
using Microsoft.Azure.Management.Storage;
using Microsoft.Azure.Management.Storage.Models;
using Microsoft.IdentityModel.Clients.ActiveDirectory;
using Pelvera.Enterprise.Services;
using Pelvera.Enterprise.Services.Logging;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.Security;
using Microsoft.Azure.Insights;
using Microsoft.Azure.Insights.Models;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using Microsoft.Win32;
using System.Windows.Threading;
using System.Threading;

namespace Azure_Management_Suite
{
    /// <summary>
    /// Interaction logic for Splash.xaml
    /// </summary>
    public partial class Splash : Window
    {
        private System.Timers.Timer _Timer;
        /// <summary>
        /// Set to true in the constructor right after the timer starts, so the first tick always
        /// takes the close path.
        /// </summary>
        private bool IsWorkerStoped = false;

        public Splash()
        {
            InitializeComponent();

            //Configure and start timer
            _Timer = new System.Timers.Timer(2000);
            _Timer.Elapsed += new System.Timers.ElapsedEventHandler(HandleTimerElapsed);
            _Timer.Start();
            //Set Stop Worker
            IsWorkerStoped = true;
           
        }

      
        public void HandleTimerElapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            try
            {
                if (IsWorkerStoped) //If need to stop
                {
                    // The timer repeats by default, so it is stopped first to keep it from firing
                    // again every 2000 ms while the close is pending.
                    _Timer.Stop();
                    // Invoke runs the delegate synchronously on the UI thread, so the timer thread
                    // waits until the window has closed. Any exception thrown there is swallowed
                    // by the empty catch.
                    this.Dispatcher.Invoke(delegate
                    {
                        //Close the Splash Screen and connect to main page.
                        this.DialogResult = true;
                        this.Close();                                            
                    });
                }
            }
            catch (Exception)
            {

            }
        }

    }
}
