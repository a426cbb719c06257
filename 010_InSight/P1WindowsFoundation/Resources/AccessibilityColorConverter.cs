using System.Globalization;
using System.Windows.Data;
using System.Windows.Media;

namespace P1WindowsFoundation.Resources;

/// <summary>
/// Turns a flag into one of two brushes given as "whenTrue|whenFalse" (e.g.
/// "#FF6F6F6F|#FF493414"), so that a state is shown by more than a hue change alone.
/// </summary>
public class AccessibilityColorConverter : IValueConverter
{
    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
        var text = ColorChoice.Pick(value is true, parameter as string);
        if (text == null)
            return DependencyProperty.UnsetValue;
        var brush = new SolidColorBrush((Color)ColorConverter.ConvertFromString(text));
        brush.Freeze();
        return brush;
    }

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) =>
        throw new NotSupportedException();
}
