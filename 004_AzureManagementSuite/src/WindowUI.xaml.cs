/*
 * A window that, once loaded, calls a named parameterless method on a caller-supplied object
 * through Visual Basic late binding. DataCollectorObject and CallBackMethodName must be set before
 * the window loads. The call runs on the UI thread during Loaded, and any failure, such as a null
 * target or an unknown method name, is shown with its full exception text.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using Microsoft.VisualBasic;

namespace Azure_Management_Suite
{
    /// <summary>
    /// Interaction logic for WindowUI.xaml
    /// </summary>
    public partial class WindowUI : Window
    {
        public WindowUI()
        {
            InitializeComponent();
        }

        private object myDataCollectorObject;
        public object DataCollectorObject
        {
            get
            {
                return myDataCollectorObject;
            }
            set
            {
                myDataCollectorObject = value;
            }
        }

        private string myCallBackMethodName;

        public string CallBackMethodName
        {
            get
            {
                return myCallBackMethodName;
            }
            set
            {
                myCallBackMethodName = value;
            }
        }
        private void window_Activated(object sender, EventArgs e)
        {
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // CallByName resolves the method by name at run time. No arguments are passed, so
                // the target method must take none.
                Interaction.CallByName(DataCollectorObject, CallBackMethodName, CallType.Method);
            }            
            catch (Exception ex)
            {
                MessageBox.Show(this, ex.ToString(), "Error", MessageBoxButton.OK, MessageBoxImage.Error);

            } 
        }
    }
}
