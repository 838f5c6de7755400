/*
 * Maps true to Visible and false to Collapsed, and maps a Visibility back to bool.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters {
    class BooleanToVisibOrCollapsedConverter : IValueConverter {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture) {
            try {
                bool b = (bool)value;
                return b ? Visibility.Visible : Visibility.Collapsed;
            } catch { }
            // Any non-bool input, including null, ends in Collapsed.
            return Visibility.Collapsed;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) {
            try {
                Visibility v = (Visibility)value;
                // Hidden and Collapsed both convert back to false.
                return v == Visibility.Visible;
            } catch { }
            // A value that is not a Visibility converts back to true.
            return true;
        }
    }
}
