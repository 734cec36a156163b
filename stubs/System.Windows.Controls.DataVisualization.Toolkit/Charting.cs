// Stand-in for the WPF Toolkit's column chart (Chart, LinearAxis, CategoryAxis, ColumnSeries): draws one bar per item, scaled to the Y axis.
using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;

namespace System.Windows.Controls.DataVisualization.Charting
{
    public abstract class Axis : Control
    {
        public AxisOrientation Orientation { get; set; }
    }

    public enum AxisOrientation
    {
        None,
        X,
        Y
    }

    public class LinearAxis : Axis
    {
        public static readonly DependencyProperty MaximumProperty =
            DependencyProperty.Register(nameof(Maximum), typeof(double?), typeof(LinearAxis));

        public static readonly DependencyProperty TitleProperty =
            DependencyProperty.Register(nameof(Title), typeof(object), typeof(LinearAxis));

        public double? Minimum { get; set; }

        public double? Maximum
        {
            get => (double?)GetValue(MaximumProperty);
            set => SetValue(MaximumProperty, value);
        }

        public object Title
        {
            get => GetValue(TitleProperty);
            set => SetValue(TitleProperty, value);
        }
    }

    public class CategoryAxis : Axis
    {
    }

    public class ColumnSeries : Control
    {
        public static readonly DependencyProperty ItemsSourceProperty =
            DependencyProperty.Register(nameof(ItemsSource), typeof(IEnumerable), typeof(ColumnSeries));

        public IEnumerable ItemsSource
        {
            get => (IEnumerable)GetValue(ItemsSourceProperty);
            set => SetValue(ItemsSourceProperty, value);
        }

        public string DependentValuePath { get; set; }
    }

    [ContentProperty(nameof(Series))]
    public class Chart : ItemsControl
    {
        public Collection<Axis> Axes { get; } = new Collection<Axis>();

        public Collection<ColumnSeries> Series { get; } = new Collection<ColumnSeries>();

        protected override void OnRender(DrawingContext drawingContext)
        {
            base.OnRender(drawingContext);
            double maximum = 0;
            foreach (Axis axis in Axes)
                if (axis is LinearAxis linear && linear.Maximum.HasValue) maximum = linear.Maximum.Value;
            foreach (ColumnSeries series in Series)
            {
                if (series.ItemsSource == null || maximum <= 0) continue;
                var values = new System.Collections.Generic.List<double>();
                foreach (object item in series.ItemsSource)
                    values.Add(Convert.ToDouble(item.GetType().GetProperty(series.DependentValuePath)?.GetValue(item) ?? 0));
                double width = ActualWidth / Math.Max(1, values.Count);
                for (int i = 0; i < values.Count; i++)
                {
                    double height = ActualHeight * values[i] / maximum;
                    drawingContext.DrawRectangle(Brushes.SteelBlue, null, new Rect(i * width + 2, ActualHeight - height, width - 4, height));
                }
            }
        }
    }
}
