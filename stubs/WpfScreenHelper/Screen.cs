// Stand-in for WpfScreenHelper, which can't be had here: each display as Windows Forms sees it, with its areas as WPF Rects in pixels (the caller scales them).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace WpfScreenHelper
{
    public class Screen
    {
        readonly System.Windows.Forms.Screen screen;

        Screen(System.Windows.Forms.Screen screen)
        {
            this.screen = screen;
        }

        public static Screen PrimaryScreen => new Screen(System.Windows.Forms.Screen.PrimaryScreen);

        public static IEnumerable<Screen> AllScreens => System.Windows.Forms.Screen.AllScreens.Select(s => new Screen(s));

        /// <summary>
        /// The display holding the largest part of the window with this handle.
        /// </summary>
        public static Screen FromHandle(IntPtr hwnd)
        {
            return new Screen(System.Windows.Forms.Screen.FromHandle(hwnd));
        }

        public string DeviceName => screen.DeviceName;

        public Rect Bounds => ToRect(screen.Bounds);

        /// <summary>
        /// The display less the taskbar and docked windows.
        /// </summary>
        public Rect WorkingArea => ToRect(screen.WorkingArea);

        static Rect ToRect(System.Drawing.Rectangle area)
        {
            return new Rect(area.X, area.Y, area.Width, area.Height);
        }
    }
}
