// Stand-in for LiveCharts.Wpf (LiveCharts v0), which can't be had here: the kinds of series; each chart draws them by kind.
namespace LiveCharts.Wpf
{
    public abstract class Series : ISeriesView
    {
        public string Title { get; set; }

        public IChartValues Values { get; set; }
    }

    public class LineSeries : Series { }

    /// <summary>
    /// Upright bars.
    /// </summary>
    public class ColumnSeries : Series { }

    /// <summary>
    /// Bars laid across, with the labels down the side.
    /// </summary>
    public class RowSeries : Series { }

    /// <summary>
    /// A filled area standing on the stacked areas before it.
    /// </summary>
    public class StackedAreaSeries : Series { }

    /// <summary>
    /// One slice of a pie, the sum of its values.
    /// </summary>
    public class PieSeries : Series
    {
        /// <summary>
        /// Writes the value on the slice.
        /// </summary>
        public bool DataLabels { get; set; }
    }
}
