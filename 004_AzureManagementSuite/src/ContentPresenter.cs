/*
 * Two one-way converters turn a bound ContentPresenter into layout values based on its current
 * ActualHeight and ActualWidth: a margin in one case and a curved tab outline in the other. Both
 * cast the incoming value directly. ConvertBack throws, so they suit only one-way bindings.
 */
using System;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Controls;


namespace Azure_Management_Suite
{
    public class ContentToMarginConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Returns a negative right margin equal to the height. For example, a height of 20
            // gives Thickness(0,0,-20,0), which lets the element extend 20 units past its right
            // edge.
            return new Thickness(0, 0, -1 * ((ContentPresenter)value).ActualHeight, 0);
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }

    public class ContentToPathConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // The capacity of 4 matches the four segments added below.
            PathSegmentCollection col = new PathSegmentCollection(4);
            ContentPresenter contentPresenter = (ContentPresenter)value;
            // Sizes below or at 10 are raised to 10, and otherwise height is scaled by 1.4. For
            // example, an actual size of 50 by 20 gives width 50 and height 28.
            double height = contentPresenter.ActualHeight <= 10.0 ? 10.0 : 1.4 * contentPresenter.ActualHeight;
            double width = contentPresenter.ActualWidth <= 10.0f ? 10.0f : 1.0f * contentPresenter.ActualWidth;

            // With h=28 and w=50, the path goes down from (1,0) to (1,19.6), curves to (8.4,28),
            // runs along to (50,28), then curves up to (86.4,0).
            col.Add(new LineSegment(new Point(1.0, 0.7 * height), true));
            col.Add(new BezierSegment(new Point(1.0, 0.9 * height), new Point(0.1 * height, height), new Point(0.3 * height, height), true));
            col.Add(new LineSegment(new Point(width, height), true));
            col.Add(new BezierSegment(new Point(width + 0.6 * height, height), new Point(width + height, 0), new Point(width + height * 1.3, 0), true));
            // Passing false leaves the figure open, so no closing edge is drawn back to (1,0).
            PathFigure myPathFigure = new PathFigure(new Point(1, 0), col, false);

            return new PathGeometry() { Figures = { myPathFigure } };
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
