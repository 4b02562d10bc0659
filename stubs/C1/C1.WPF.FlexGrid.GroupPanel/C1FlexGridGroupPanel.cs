// Stand-in for ComponentOne's C1 FlexGrid group panel, which can't be had here: a toggle button per column that groups the grid's view by it.
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Media;

namespace C1.WPF.FlexGrid
{
    /// <summary>
    /// Where the original lets the user drag column headers in to group, this shows one toggle
    /// button per bound column of FlexGrid: pressed means the grid's collection view is grouped by
    /// that column's binding path. The buttons are remade each time the grid reloads its rows.
    /// </summary>
    public class C1FlexGridGroupPanel : Control
    {
        public static readonly DependencyProperty FlexGridProperty = DependencyProperty.Register(
            nameof(FlexGrid), typeof(C1FlexGrid), typeof(C1FlexGridGroupPanel), new PropertyMetadata(null, OnFlexGridChanged));

        readonly WrapPanel _panel = new WrapPanel();

        public C1FlexGridGroupPanel()
        {
            _panel.SetBinding(MarginProperty, new Binding(nameof(Padding)) { Source = this });
            AddVisualChild(_panel);
        }

        public C1FlexGrid FlexGrid
        {
            get { return (C1FlexGrid)GetValue(FlexGridProperty); }
            set { SetValue(FlexGridProperty, value); }
        }

        protected override int VisualChildrenCount => 1;

        protected override Visual GetVisualChild(int index)
        {
            return _panel;
        }

        protected override Size MeasureOverride(Size constraint)
        {
            _panel.Measure(constraint);
            return _panel.DesiredSize;
        }

        protected override Size ArrangeOverride(Size arrangeBounds)
        {
            _panel.Arrange(new Rect(arrangeBounds));
            return arrangeBounds;
        }

        static void OnFlexGridChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var panel = (C1FlexGridGroupPanel)d;
            if (e.OldValue is C1FlexGrid oldGrid)
            {
                oldGrid.LoadedRows -= panel.OnLoadedRows;
            }
            if (e.NewValue is C1FlexGrid newGrid)
            {
                newGrid.LoadedRows += panel.OnLoadedRows;
            }
            panel.Fill();
        }

        void OnLoadedRows(object sender, System.EventArgs e)
        {
            Fill();
        }

        void Fill()
        {
            _panel.Children.Clear();
            var view = FlexGrid?.CollectionView;
            if (view == null)
            {
                return;
            }
            foreach (var column in FlexGrid.Columns)
            {
                var path = (column.Binding as Binding)?.Path?.Path;
                if (string.IsNullOrEmpty(path))
                {
                    continue;
                }
                var button = new ToggleButton
                {
                    Content = column.Header,
                    Margin = new Thickness(2),
                    IsChecked = view.GroupDescriptions.OfType<PropertyGroupDescription>().Any(g => g.PropertyName == path),
                };
                // Changing the groups refreshes the view, so the grid reloads and this panel refills.
                button.Click += (sender, e) =>
                {
                    var grouped = view.GroupDescriptions.OfType<PropertyGroupDescription>().FirstOrDefault(g => g.PropertyName == path);
                    if (grouped != null)
                    {
                        view.GroupDescriptions.Remove(grouped);
                    }
                    else
                    {
                        view.GroupDescriptions.Add(new PropertyGroupDescription(path));
                    }
                };
                _panel.Children.Add(button);
            }
        }
    }
}
