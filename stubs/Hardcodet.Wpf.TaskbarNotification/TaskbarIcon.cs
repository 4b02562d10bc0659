// Stand-in for Hardcodet.Wpf.TaskbarNotification, which can't be had here: the tray icon is H.NotifyIcon.Wpf's, held inside, with the Icon, tool-tip text, context menu and left click the client uses.
using System.Windows;
using System.Windows.Controls;

namespace Hardcodet.Wpf.TaskbarNotification
{
    /// <summary>
    /// Sits in the window's tree, so that the icon inside it is made when the window loads and goes when it closes.
    /// </summary>
    public class TaskbarIcon : Decorator
    {
        public static readonly RoutedEvent TrayLeftMouseDownEvent = EventManager.RegisterRoutedEvent(
            nameof(TrayLeftMouseDown), RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(TaskbarIcon));

        readonly H.NotifyIcon.TaskbarIcon icon = new H.NotifyIcon.TaskbarIcon();

        static TaskbarIcon()
        {
            // The menu set on this element is the one the tray icon opens.
            ContextMenuProperty.OverrideMetadata(typeof(TaskbarIcon), new FrameworkPropertyMetadata(null, (d, e) => ((TaskbarIcon)d).icon.ContextMenu = (ContextMenu)e.NewValue));
        }

        public TaskbarIcon()
        {
            icon.TrayLeftMouseDown += (s, e) => RaiseEvent(new RoutedEventArgs(TrayLeftMouseDownEvent, this));
            Child = icon;
        }

        public System.Drawing.Icon Icon
        {
            get { return icon.Icon; }
            set { icon.Icon = value; }
        }

        /// <summary>The tray icon's hover text (the client binds its SystemTrayToolTip here).</summary>
        public static readonly DependencyProperty ToolTipTextProperty = DependencyProperty.Register(
            nameof(ToolTipText), typeof(string), typeof(TaskbarIcon), new FrameworkPropertyMetadata(null, (d, e) => ((TaskbarIcon)d).icon.ToolTipText = (string)e.NewValue));

        public string ToolTipText
        {
            get { return (string)GetValue(ToolTipTextProperty); }
            set { SetValue(ToolTipTextProperty, value); }
        }

        public event RoutedEventHandler TrayLeftMouseDown
        {
            add { AddHandler(TrayLeftMouseDownEvent, value); }
            remove { RemoveHandler(TrayLeftMouseDownEvent, value); }
        }
    }
}
