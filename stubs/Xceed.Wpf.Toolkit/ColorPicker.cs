// Stand-in for the Xceed WPF Toolkit, which can't be had here: a ColorPicker whose button drops down WPF's named colours.
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Markup;
using System.Windows.Media;

[assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")]

namespace Xceed.Wpf.Toolkit
{
    /// <summary>
    /// A ColorPicker whose drop-down grid offers every colour named in WPF's Colors class; picking
    /// one sets SelectedColor, closes the drop-down and repaints the swatch. Unlike the Xceed
    /// control, which also has a colour canvas and a recent-colours list, this stub offers only
    /// that fixed palette.
    /// </summary>
    public class ColorPicker : UserControl
    {
        public static readonly DependencyProperty SelectedColorProperty = DependencyProperty.Register(
            nameof(SelectedColor), typeof(Color?), typeof(ColorPicker), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnSelectedColorChanged));

        public static readonly RoutedEvent ClosedEvent = EventManager.RegisterRoutedEvent(
            nameof(Closed), RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(ColorPicker));

        readonly Border swatch = new Border { Height = 14, BorderBrush = Brushes.Gray, BorderThickness = new Thickness(1) };

        public ColorPicker()
        {
            var button = new ToggleButton { Content = swatch, Padding = new Thickness(3), HorizontalContentAlignment = HorizontalAlignment.Stretch };
            var colours = new UniformGrid { Columns = 12 };
            var popup = new Popup { PlacementTarget = button, StaysOpen = false, Child = new Border { Background = Brushes.White, BorderBrush = Brushes.Gray, BorderThickness = new Thickness(1), Padding = new Thickness(2), Child = colours } };
            foreach (var colour in typeof(Colors).GetProperties().Select(p => (Color)p.GetValue(null)))
            {
                var choice = new Button { Width = 16, Height = 16, Margin = new Thickness(1), Background = new SolidColorBrush(colour), ToolTip = colour.ToString() };
                choice.Click += (s, e) =>
                {
                    SelectedColor = colour;
                    popup.IsOpen = false;
                };
                colours.Children.Add(choice);
            }
            popup.SetBinding(Popup.IsOpenProperty, new Binding(nameof(ToggleButton.IsChecked)) { Source = button, Mode = BindingMode.TwoWay });
            popup.Closed += (s, e) => RaiseEvent(new RoutedEventArgs(ClosedEvent, this));
            var root = new Grid();
            root.Children.Add(button);
            root.Children.Add(popup);
            Content = root;
        }

        public Color? SelectedColor
        {
            get { return (Color?)GetValue(SelectedColorProperty); }
            set { SetValue(SelectedColorProperty, value); }
        }

        /// <summary>
        /// Raised when the drop-down closes, whether or not a colour was chosen.
        /// </summary>
        public event RoutedEventHandler Closed
        {
            add { AddHandler(ClosedEvent, value); }
            remove { RemoveHandler(ClosedEvent, value); }
        }

        static void OnSelectedColorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var colour = (Color?)e.NewValue;
            ((ColorPicker)d).swatch.Background = colour.HasValue ? new SolidColorBrush(colour.Value) : null;
        }
    }
}
