/*
 * Animates a loading spinner. While the control is visible, a dispatcher timer at ContextIdle
 * priority fires every 75 ms and turns RotateAnimation by 36 degrees, so a full turn takes ten
 * ticks, or 750 ms. On load, the four ellipses are placed on a small circle. Hiding or unloading
 * the control stops the timer.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;
using System.Windows.Threading;

namespace Azure_Management_Suite
{
    /// <summary>
    /// Interaction logic for CircularProgressBar.xaml
    /// </summary>
    public partial class CircularProgressBar : UserControl
    {
        private readonly DispatcherTimer _timer;

        public CircularProgressBar()
        {
            InitializeComponent();

            _timer = new DispatcherTimer(DispatcherPriority.ContextIdle, Dispatcher)
            {
                //set the timespan
                Interval = new TimeSpan(0, 0, 0, 0, 75),
            };
        }

        /// <summary>
        /// The handler is attached before the timer starts, and StopLoading detaches it again.
        /// </summary>
        private void StartLoading()
        {
            _timer.Tick += OnTick;
            _timer.Start();
        }

        private void StopLoading()
        {
            _timer.Stop();
            _timer.Tick -= OnTick;
        }

        /// <summary>
        /// The modulo keeps the angle between 0 and 359; for example, 324 + 36 = 360 wraps to 0.
        /// </summary>
        private void OnTick(object sender, EventArgs e)
        {
            //rotate after every interval
            RotateAnimation.Angle = (RotateAnimation.Angle + 36) % 360;
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            SetElipses(Ellipse1, Math.PI, 0, 0.2 * Math.PI);
            SetElipses(Ellipse2, Math.PI, 2, 0.2 * Math.PI);
            SetElipses(Ellipse3, Math.PI, 4, 0.2 * Math.PI);
            SetElipses(Ellipse4, Math.PI, 6, 0.2 * Math.PI);
        }

        /// <summary>
        /// Puts the ellipse on a circle of radius 5 centred at (5,5), at angle pi + i*p. For
        /// Ellipse1 (i=0), Left is 5+sin(pi)*5 = 5 and Top is 5+cos(pi)*5 = 0. For Ellipse2 (i=2,
        /// angle 1.4pi), Left is about 0.24 and Top about 3.45, so the ellipses are spaced 72
        /// degrees apart.
        /// </summary>
        private void SetElipses(Ellipse ellipse, double pi, double i, double p)
        {
            ellipse.SetValue(Canvas.LeftProperty, 5 + Math.Sin(pi + i * p) * 5);
            ellipse.SetValue(Canvas.TopProperty, 5 + Math.Cos(pi + i * p) * 5);
        }

        private void UserControl_Unloaded(object sender, RoutedEventArgs e)
        {
            StopLoading();
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // For this event, NewValue holds the new IsVisible value.
            bool isVisible = (bool)e.NewValue;

            if (isVisible)
                StartLoading();
            else
                StopLoading();
        }
    }    
}
