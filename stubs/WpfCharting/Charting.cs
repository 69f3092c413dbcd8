// Stand-in for the WPF Toolkit's charting types (System.Windows.Controls.DataVisualization.Charting),
// which no package registry here serves. It keeps what the callers set (series, titles, bindings,
// items, data point styles) with the Toolkit's names, so that the charts' data can be read back;
// it draws nothing (a chart renderer is not rebuilt).
using System.Collections;
using System.Collections.ObjectModel;
using System.Windows.Data;
using System.Windows.Markup;

namespace System.Windows.Controls.DataVisualization.Charting
{
    /// <summary>A series shown by a chart.</summary>
    public interface ISeries
    {
        object Title { get; set; }
    }

    /// <summary>A chart: a title and its series.</summary>
    [ContentProperty("Series")]
    public class Chart : Control
    {
        public static readonly DependencyProperty TitleProperty =
            DependencyProperty.Register("Title", typeof(object), typeof(Chart));
        public static readonly DependencyProperty LegendTitleProperty =
            DependencyProperty.Register("LegendTitle", typeof(object), typeof(Chart));

        private readonly Collection<ISeries> _series = new ObservableCollection<ISeries>();

        public object Title { get { return GetValue(TitleProperty); } set { SetValue(TitleProperty, value); } }
        public object LegendTitle { get { return GetValue(LegendTitleProperty); } set { SetValue(LegendTitleProperty, value); } }
        public Collection<ISeries> Series { get { return _series; } }
    }

    /// <summary>A series with a title.</summary>
    public abstract class Series : Control, ISeries
    {
        public static readonly DependencyProperty TitleProperty =
            DependencyProperty.Register("Title", typeof(object), typeof(Series));

        public object Title { get { return GetValue(TitleProperty); } set { SetValue(TitleProperty, value); } }
    }

    /// <summary>A series of data points read from its items through two bindings.</summary>
    public abstract class DataPointSeries : Series
    {
        public static readonly DependencyProperty ItemsSourceProperty =
            DependencyProperty.Register("ItemsSource", typeof(IEnumerable), typeof(DataPointSeries));
        public static readonly DependencyProperty DataPointStyleProperty =
            DependencyProperty.Register("DataPointStyle", typeof(Style), typeof(DataPointSeries));

        public IEnumerable ItemsSource { get { return (IEnumerable)GetValue(ItemsSourceProperty); } set { SetValue(ItemsSourceProperty, value); } }
        public Style DataPointStyle { get { return (Style)GetValue(DataPointStyleProperty); } set { SetValue(DataPointStyleProperty, value); } }
        public Binding IndependentValueBinding { get; set; }
        public Binding DependentValueBinding { get; set; }

        public string IndependentValuePath
        {
            get { return IndependentValueBinding == null ? null : IndependentValueBinding.Path.Path; }
            set { IndependentValueBinding = new Binding(value); }
        }

        public string DependentValuePath
        {
            get { return DependentValueBinding == null ? null : DependentValueBinding.Path.Path; }
            set { DependentValueBinding = new Binding(value); }
        }
    }

    public class ColumnSeries : DataPointSeries { }
    public class BarSeries : DataPointSeries { }
    /// <summary>A line series; PolylineStyle is the style of its line.</summary>
    public class LineSeries : DataPointSeries
    {
        public static readonly DependencyProperty PolylineStyleProperty =
            DependencyProperty.Register("PolylineStyle", typeof(Style), typeof(LineSeries));

        public Style PolylineStyle { get { return (Style)GetValue(PolylineStyleProperty); } set { SetValue(PolylineStyleProperty, value); } }
    }

    public class AreaSeries : DataPointSeries { }
    public class PieSeries : DataPointSeries { }

    /// <summary>One point of a series.</summary>
    public abstract class DataPoint : Control
    {
        public static readonly DependencyProperty IndependentValueProperty =
            DependencyProperty.Register("IndependentValue", typeof(object), typeof(DataPoint));
        public static readonly DependencyProperty DependentValueProperty =
            DependencyProperty.Register("DependentValue", typeof(IComparable), typeof(DataPoint));

        public object IndependentValue { get { return GetValue(IndependentValueProperty); } set { SetValue(IndependentValueProperty, value); } }
        public IComparable DependentValue { get { return (IComparable)GetValue(DependentValueProperty); } set { SetValue(DependentValueProperty, value); } }
    }

    public class ColumnDataPoint : DataPoint { }
    public class BarDataPoint : DataPoint { }
    public class LineDataPoint : DataPoint { }
    public class AreaDataPoint : DataPoint { }
    public class PieDataPoint : DataPoint { }
}
