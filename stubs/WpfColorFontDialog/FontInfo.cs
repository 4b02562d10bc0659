// Stand-in for WpfColorFontDialog, which can't be had here: a font as the dialog hands it back, and its moving to and from controls.
using System.Windows.Controls;
using System.Windows.Media;

namespace WpfColorFontDialog
{
    public class FontInfo
    {
        public FontFamily Family { get; set; }

        public double Size { get; set; }

        public static FontInfo GetControlFont(Control control)
        {
            return new FontInfo { Family = control.FontFamily, Size = control.FontSize };
        }

        public static void ApplyFont(Control control, FontInfo font)
        {
            control.FontFamily = font.Family;
            control.FontSize = font.Size;
        }
    }
}
