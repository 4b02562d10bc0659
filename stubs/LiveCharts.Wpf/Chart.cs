// Stand-in for LiveCharts.Wpf (LiveCharts v0), which can't be had here: what both charts share, the series, the legend and redrawing.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Shapes;
using System.Windows.Threading;

namespace LiveCharts.Wpf.Charts.Base
{
    public abstract class Chart : UserControl
    {
        public static readonly DependencyProperty SeriesProperty = DependencyProperty.Register(
            nameof(Series), typeof(SeriesCollection), typeof(Chart), new PropertyMetadata(null, OnSeriesChanged));

        public static readonly DependencyProperty LegendLocationProperty = DependencyProperty.Register(
            nameof(LegendLocation), typeof(LegendLocation), typeof(Chart), new PropertyMetadata(LegendLocation.None, (d, e) => ((Chart)d).Redraw()));

        static readonly Brush[] palette = { Brushes.SteelBlue, Brushes.IndianRed, Brushes.Goldenrod, Brushes.SeaGreen, Brushes.MediumPurple, Brushes.DarkOrange, Brushes.Teal, Brushes.SlateGray };

        readonly StackPanel legendItems = new StackPanel();
        readonly Canvas plot = new Canvas { ClipToBounds = true };
        readonly List<IChartValues> watched = new List<IChartValues>();
        bool redrawPending;

        protected Chart()
        {
            ChartLegend = new UserControl { Content = legendItems, Margin = new Thickness(4) };
            var root = new DockPanel();
            root.Children.Add(ChartLegend);
            root.Children.Add(plot);
            Content = root;
            // A chart whose series are not bound takes series from code straight away.
            SetCurrentValue(SeriesProperty, new SeriesCollection());
            plot.SizeChanged += (s, e) => Redraw();
        }

        public SeriesCollection Series
        {
            get { return (SeriesCollection)GetValue(SeriesProperty); }
            set { SetValue(SeriesProperty, value); }
        }

        public LegendLocation LegendLocation
        {
            get { return (LegendLocation)GetValue(LegendLocationProperty); }
            set { SetValue(LegendLocationProperty, value); }
        }

        /// <summary>
        /// Kept only: this chart never animates.
        /// </summary>
        public bool DisableAnimations { get; set; }

        /// <summary>
        /// Kept only: this chart shows no tooltips.
        /// </summary>
        public object DataTooltip { get; set; }

        /// <summary>
        /// Holds the series' names and colours; its Foreground colours the names.
        /// </summary>
        public UserControl ChartLegend { get; }

        static void OnSeriesChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var chart = (Chart)d;
            if (e.OldValue is SeriesCollection old)
                old.CollectionChanged -= chart.OnDataChanged;
            if (e.NewValue is SeriesCollection series)
                series.CollectionChanged += chart.OnDataChanged;
            chart.Redraw();
        }

        void OnDataChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            Redraw();
        }

        /// <summary>
        /// Draws once after the changes the caller is making in a row.
        /// </summary>
        internal void Redraw()
        {
            if (redrawPending)
                return;
            redrawPending = true;
            Dispatcher.BeginInvoke(DispatcherPriority.Background, new Action(Draw));
        }

        void Draw()
        {
            redrawPending = false;
            foreach (var values in watched)
                values.CollectionChanged -= OnDataChanged;
            watched.Clear();
            var series = (Series ?? new SeriesCollection()).Where(s => s.Values != null).ToList();
            foreach (var s in series)
            {
                s.Values.CollectionChanged += OnDataChanged;
                watched.Add(s.Values);
            }

            ChartLegend.Visibility = LegendLocation == LegendLocation.None ? Visibility.Collapsed : Visibility.Visible;
            // The legend goes to the right or along the top. The real LiveCharts LegendLocation
            // also has Bottom and Left, which this enum lacks.
            DockPanel.SetDock(ChartLegend, LegendLocation == LegendLocation.Right ? Dock.Right : Dock.Top);
            legendItems.Orientation = LegendLocation == LegendLocation.Right ? Orientation.Vertical : Orientation.Horizontal;
            legendItems.Children.Clear();
            for (int i = 0; i < series.Count; i++)
            {
                var item = new StackPanel { Orientation = Orientation.Horizontal, Margin = new Thickness(4, 2, 4, 2) };
                // A series' colour comes only from its position in the palette. The Series here
                // has no Fill or Stroke to set, unlike the LiveCharts series, which has both.
                item.Children.Add(new Rectangle { Width = 10, Height = 10, Fill = Colour(i), Margin = new Thickness(0, 0, 4, 0) });
                item.Children.Add(new TextBlock { Text = series[i].Title });
                legendItems.Children.Add(item);
            }

            plot.Children.Clear();
            if (plot.ActualWidth > 0 && plot.ActualHeight > 0)
                DrawPlot(series, plot.ActualWidth, plot.ActualHeight);
        }

        /// <summary>
        /// Draws the series on a clear plot of the given size.
        /// </summary>
        internal abstract void DrawPlot(IList<ISeriesView> series, double width, double height);

        internal static Brush Colour(int index)
        {
            return palette[index % palette.Length];
        }

        internal static double ValueAt(IChartValues values, int index)
        {
            return Convert.ToDouble(values[index], CultureInfo.InvariantCulture);
        }

        internal void Add(UIElement shape)
        {
            plot.Children.Add(shape);
        }

        /// <summary>
        /// Places text so that the point (alignX, alignY) of its box, each 0 to 1, lies at the anchor.
        /// </summary>
        internal void AddText(string text, Brush foreground, Point anchor, double alignX, double alignY)
        {
            var block = new TextBlock { Text = text, Foreground = foreground ?? Foreground, FontSize = 11 };
            block.Measure(new Size(double.PositiveInfinity, double.PositiveInfinity));
            Canvas.SetLeft(block, anchor.X - block.DesiredSize.Width * alignX);
            Canvas.SetTop(block, anchor.Y - block.DesiredSize.Height * alignY);
            plot.Children.Add(block);
        }
    }
}
