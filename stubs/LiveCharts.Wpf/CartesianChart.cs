// Stand-in for LiveCharts.Wpf (LiveCharts v0), which can't be had here: the chart with axes, drawing lines, bars and stacked areas.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using System.Windows.Shapes;
using LiveCharts.Wpf.Charts.Base;

namespace LiveCharts.Wpf
{
    public class CartesianChart : Chart
    {
        public CartesianChart()
        {
            AxisX.CollectionChanged += OnAxesChanged;
            AxisY.CollectionChanged += OnAxesChanged;
        }

        /// <summary>
        /// Get-only here, whereas LiveCharts makes AxisX and AxisY settable dependency properties,
        /// so a whole AxesCollection can be assigned or bound there; in this stub axes can only be
        /// added to these collections.
        /// </summary>
        public AxesCollection AxisX { get; } = new AxesCollection();

        public AxesCollection AxisY { get; } = new AxesCollection();

        // The axes join the chart's logical tree, so that their bindings and resources resolve from it.
        protected override IEnumerator LogicalChildren
        {
            get
            {
                var children = new List<object>();
                var content = base.LogicalChildren;
                while (content != null && content.MoveNext())
                    children.Add(content.Current);
                children.AddRange(AxisX);
                children.AddRange(AxisY);
                return children.GetEnumerator();
            }
        }

        void OnAxesChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            foreach (Axis axis in e.NewItems ?? new Axis[0])
            {
                axis.Chart = this;
                AddLogicalChild(axis);
            }
            Redraw();
        }

        /// <summary>
        /// Draws the plot at once as plain shapes, with none of the animation or hover tooltips
        /// that LiveCharts shows by default.
        /// </summary>
        internal override void DrawPlot(IList<ISeriesView> series, double width, double height)
        {
            // Bars laid across swap the axes: labels go down the side, values along the bottom.
            bool across = series.Any(s => s is RowSeries);
            var labelAxis = (across ? AxisY : AxisX).FirstOrDefault() ?? new Axis();
            var valueAxis = (across ? AxisX : AxisY).FirstOrDefault() ?? new Axis();
            int count = series.Count == 0 ? 0 : series.Max(s => s.Values.Count);
            if (count == 0)
                return;

            // Each series spans lower to upper at each point; stacked areas stand on those before them.
            var stack = new double[count];
            var lower = new List<double[]>();
            var upper = new List<double[]>();
            foreach (var s in series)
            {
                var low = new double[s.Values.Count];
                var high = new double[s.Values.Count];
                for (int i = 0; i < high.Length; i++)
                {
                    high[i] = ValueAt(s.Values, i);
                    if (s is StackedAreaSeries)
                    {
                        low[i] = stack[i];
                        high[i] = stack[i] += high[i];
                    }
                }
                lower.Add(low);
                upper.Add(high);
            }

            double min = double.IsNaN(valueAxis.MinValue) ? Math.Min(0, upper.Concat(lower).SelectMany(v => v).DefaultIfEmpty(0).Min()) : valueAxis.MinValue;
            double max = upper.SelectMany(v => v).DefaultIfEmpty(0).Max();
            // The value axis' Separator.Step plays no part here: the step always comes from
            // NiceStep, whereas LiveCharts spaces the value axis by Step when one is set.
            double step = NiceStep((max - min) / 5);
            max = Math.Max(min + step, Math.Ceiling(max / step) * step);

            // The margins are fixed pixel counts, so wider labels are not allowed for, whereas
            // LiveCharts measures the axis labels to size the plot area.
            double left = across ? 90 : 50, right = width - 10, top = 8, bottom = height - 22;
            if (right <= left || bottom <= top)
                return;
            double band = (across ? bottom - top : right - left) / count;
            Func<double, double, Point> at = (position, value) => across
                ? new Point(left + (value - min) / (max - min) * (right - left), top + position * band)
                : new Point(left + position * band, bottom - (value - min) / (max - min) * (bottom - top));

            var valueBrush = valueAxis.Foreground ?? Foreground;
            for (double tick = min; tick <= max + step / 2; tick += step)
            {
                Point from = at(0, tick), to = at(count, tick);
                Add(new Line { X1 = from.X, Y1 = from.Y, X2 = to.X, Y2 = to.Y, Stroke = Brushes.LightGray, StrokeThickness = 1 });
                if (valueAxis.ShowLabels)
                    AddText(valueAxis.LabelFormatter?.Invoke(tick) ?? tick.ToString("G"), valueBrush, across ? new Point(from.X, bottom + 2) : new Point(left - 4, from.Y), across ? 0.5 : 1, across ? 0 : 0.5);
            }

            var labelBrush = labelAxis.Foreground ?? Foreground;
            int every = labelAxis.Separator == null || double.IsNaN(labelAxis.Separator.Step) || labelAxis.Separator.Step < 1 ? 1 : (int)labelAxis.Separator.Step;
            for (int i = 0; labelAxis.ShowLabels && i < count; i += every)
            {
                string text = labelAxis.Labels != null && i < labelAxis.Labels.Count ? labelAxis.Labels[i] : labelAxis.LabelFormatter?.Invoke(i) ?? (i + 1).ToString();
                var anchor = at(i + 0.5, min);
                AddText(text, labelBrush, across ? new Point(left - 4, anchor.Y) : new Point(anchor.X, bottom + 2), across ? 1 : 0.5, across ? 0.5 : 0);
            }

            int bars = series.Count(s => s is ColumnSeries || s is RowSeries), bar = 0;
            for (int n = 0; n < series.Count; n++)
            {
                var s = series[n];
                var colour = Colour(n);
                if (s is ColumnSeries || s is RowSeries)
                {
                    // Bars share each band, side by side.
                    double from = 0.1 + bar * 0.8 / bars, to = 0.1 + (bar + 1) * 0.8 / bars;
                    bar++;
                    for (int i = 0; i < upper[n].Length; i++)
                    {
                        var box = new Rect(at(i + from, Math.Max(min, 0)), at(i + to, upper[n][i]));
                        var shape = new Rectangle { Width = box.Width, Height = box.Height, Fill = colour };
                        System.Windows.Controls.Canvas.SetLeft(shape, box.X);
                        System.Windows.Controls.Canvas.SetTop(shape, box.Y);
                        Add(shape);
                    }
                }
                else if (s is StackedAreaSeries)
                {
                    var area = new Polygon { Fill = colour, Opacity = 0.7 };
                    for (int i = 0; i < upper[n].Length; i++)
                        area.Points.Add(at(i + 0.5, upper[n][i]));
                    for (int i = lower[n].Length - 1; i >= 0; i--)
                        area.Points.Add(at(i + 0.5, lower[n][i]));
                    Add(area);
                }
                else
                {
                    var line = new Polyline { Stroke = colour, StrokeThickness = 2 };
                    for (int i = 0; i < upper[n].Length; i++)
                        line.Points.Add(at(i + 0.5, upper[n][i]));
                    Add(line);
                }
            }
        }

        /// <summary>
        /// 1, 2 or 5 times a power of ten, at least the rough step asked for.
        /// </summary>
        static double NiceStep(double rough)
        {
            if (rough <= 0 || double.IsNaN(rough))
                return 1;
            double power = Math.Pow(10, Math.Floor(Math.Log10(rough)));
            double fraction = rough / power;
            return (fraction <= 1 ? 1 : fraction <= 2 ? 2 : fraction <= 5 ? 5 : 10) * power;
        }
    }

    public class AxesCollection : ObservableCollection<Axis> { }

    /// <summary>
    /// Unlike LiveCharts' Axis, this one has no MaxValue or Title, so the top of the value axis
    /// always comes from the data.
    /// </summary>
    public class Axis : FrameworkElement
    {
        public static readonly DependencyProperty LabelsProperty = Register(nameof(Labels), typeof(IList<string>), null);
        public static readonly DependencyProperty LabelFormatterProperty = Register(nameof(LabelFormatter), typeof(Func<double, string>), null);
        public static readonly DependencyProperty ShowLabelsProperty = Register(nameof(ShowLabels), typeof(bool), true);
        public static readonly DependencyProperty MinValueProperty = Register(nameof(MinValue), typeof(double), double.NaN);
        public static readonly DependencyProperty ForegroundProperty = Register(nameof(Foreground), typeof(Brush), null);
        public static readonly DependencyProperty SeparatorProperty = Register(nameof(Separator), typeof(Separator), null);

        internal Chart Chart { get; set; }

        public IList<string> Labels
        {
            get { return (IList<string>)GetValue(LabelsProperty); }
            set { SetValue(LabelsProperty, value); }
        }

        public Func<double, string> LabelFormatter
        {
            get { return (Func<double, string>)GetValue(LabelFormatterProperty); }
            set { SetValue(LabelFormatterProperty, value); }
        }

        public bool ShowLabels
        {
            get { return (bool)GetValue(ShowLabelsProperty); }
            set { SetValue(ShowLabelsProperty, value); }
        }

        /// <summary>
        /// NaN lets the chart choose, from zero or the lowest value.
        /// </summary>
        public double MinValue
        {
            get { return (double)GetValue(MinValueProperty); }
            set { SetValue(MinValueProperty, value); }
        }

        /// <summary>
        /// The labels' colour; Nothing takes the chart's.
        /// </summary>
        public Brush Foreground
        {
            get { return (Brush)GetValue(ForegroundProperty); }
            set { SetValue(ForegroundProperty, value); }
        }

        public Separator Separator
        {
            get { return (Separator)GetValue(SeparatorProperty); }
            set { SetValue(SeparatorProperty, value); }
        }

        protected override IEnumerator LogicalChildren => (Separator == null ? new object[0] : new object[] { Separator }).GetEnumerator();

        static DependencyProperty Register(string name, Type type, object defaultValue)
        {
            return DependencyProperty.Register(name, type, typeof(Axis), new PropertyMetadata(defaultValue, OnChanged));
        }

        static void OnChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var axis = (Axis)d;
            if (e.Property == SeparatorProperty)
            {
                // The separator joins the axis' logical tree, so that its binding resolves.
                if (e.OldValue is Separator old)
                    axis.RemoveLogicalChild(old);
                if (e.NewValue is Separator separator)
                {
                    separator.Axis = axis;
                    axis.AddLogicalChild(separator);
                }
            }
            axis.Chart?.Redraw();
        }
    }

    /// <summary>
    /// The spacing of an axis' labels.
    /// </summary>
    public class Separator : FrameworkElement
    {
        public static readonly DependencyProperty StepProperty = DependencyProperty.Register(
            nameof(Step), typeof(double), typeof(Separator), new PropertyMetadata(double.NaN, (d, e) => ((Separator)d).Axis?.Chart?.Redraw()));

        internal Axis Axis { get; set; }

        /// <summary>
        /// Labels every Step-th point; NaN labels each.
        /// </summary>
        public double Step
        {
            get { return (double)GetValue(StepProperty); }
            set { SetValue(StepProperty, value); }
        }
    }
}
