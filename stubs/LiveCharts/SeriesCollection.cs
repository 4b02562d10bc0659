// Stand-in for LiveCharts (v0), which can't be had here: the series a chart draws and the values each holds.
using System.Collections;
using System.Collections.ObjectModel;
using System.Collections.Specialized;

namespace LiveCharts
{
    /// <summary>
    /// The values of one series; a chart redraws when they change.
    /// </summary>
    public interface IChartValues : IList, INotifyCollectionChanged { }

    public class ChartValues<T> : ObservableCollection<T>, IChartValues { }

    public interface ISeriesView
    {
        string Title { get; set; }

        IChartValues Values { get; set; }
    }

    public class SeriesCollection : ObservableCollection<ISeriesView> { }

    public enum LegendLocation
    {
        None,
        Top,
        Right
    }
}
