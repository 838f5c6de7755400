using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace Zenvitor.ScreenRecorderPro3.Converters
{
    /// <summary>True shows, false collapses; the parameter "Inverse" turns it round.</summary>
    internal class BoolToVisibilityConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            bool visible = value is bool b && b;
            if (string.Equals(parameter as string, "Inverse", StringComparison.OrdinalIgnoreCase))
            {
                visible = !visible;
            }
            return visible ? Visibility.Visible : Visibility.Collapsed;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            bool visible = value is Visibility v && v == Visibility.Visible;
            return string.Equals(parameter as string, "Inverse", StringComparison.OrdinalIgnoreCase) ? !visible : visible;
        }
    }

    /// <summary>True becomes false and back (e.g. the second of two radio buttons on one bool).</summary>
    internal class InverseBoolConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return !(value is bool b && b);
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return !(value is bool b && b);
        }
    }
}
