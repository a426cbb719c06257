using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace P1Infrastructure.Wpf;

/// <summary>Shows an element while its bound object is set: null gives Collapsed, anything else Visible.</summary>
public class ObjectToVisibilityCollapsedConverter : IValueConverter
{
    public object Convert(object value, Type targetType, object parameter, CultureInfo culture) =>
        value == null ? Visibility.Collapsed : Visibility.Visible;

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) =>
        throw new NotSupportedException();
}
