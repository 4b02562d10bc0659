// Stand-in for LiveCharts.Wpf (LiveCharts v0), which can't be had here: the pie, one slice a series.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using System.Windows.Shapes;
using LiveCharts.Wpf.Charts.Base;

namespace LiveCharts.Wpf
{
    public class PieChart : Chart
    {
        internal override void DrawPlot(IList<ISeriesView> series, double width, double height)
        {
            var values = series.Select(s => Enumerable.Range(0, s.Values.Count).Sum(i => ValueAt(s.Values, i))).ToList();
            double total = values.Where(v => v > 0).Sum();
            var centre = new Point(width / 2, height / 2);
            double radius = Math.Min(width, height) / 2 - 8;
            if (total <= 0 || radius <= 0)
                return;
            Func<double, double, Point> at = (degrees, distance) => new Point(
                centre.X + distance * Math.Cos(degrees * Math.PI / 180), centre.Y + distance * Math.Sin(degrees * Math.PI / 180));

            double angle = -90;
            for (int n = 0; n < series.Count; n++)
            {
                if (values[n] <= 0)
                    continue;
                double sweep = values[n] / total * 360;
                Shape slice;
                if (sweep >= 359.99)
                {
                    slice = new Ellipse { Width = radius * 2, Height = radius * 2 };
                    System.Windows.Controls.Canvas.SetLeft(slice, centre.X - radius);
                    System.Windows.Controls.Canvas.SetTop(slice, centre.Y - radius);
                }
                else
                {
                    var figure = new PathFigure { StartPoint = centre, IsClosed = true };
                    figure.Segments.Add(new LineSegment(at(angle, radius), true));
                    figure.Segments.Add(new ArcSegment(at(angle + sweep, radius), new Size(radius, radius), 0, sweep > 180, SweepDirection.Clockwise, true));
                    slice = new Path { Data = new PathGeometry(new[] { figure }) };
                }
                slice.Fill = Colour(n);
                slice.Stroke = Brushes.White;
                Add(slice);
                if ((series[n] as PieSeries)?.DataLabels == true)
                    AddText(values[n].ToString("G"), Brushes.White, at(angle + sweep / 2, radius * 0.65), 0.5, 0.5);
                angle += sweep;
            }
        }
    }
}
