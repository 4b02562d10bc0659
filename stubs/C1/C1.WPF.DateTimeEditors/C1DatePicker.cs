// Stand-in for ComponentOne's C1DatePicker, which can't be had here: WPF's DatePicker under C1's name.
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "C1.WPF.DateTimeEditors")]

namespace C1.WPF.DateTimeEditors
{
    /// <summary>
    /// WPF's DatePicker already has what the client uses: SelectedDate (a dependency property),
    /// SelectedDateChanged with SelectionChangedEventArgs, DisplayDateEnd and IsDropDownOpen. Its
    /// default style key stays DatePicker's, so the theme's template applies.
    /// </summary>
    public class C1DatePicker : DatePicker
    {
    }
}
