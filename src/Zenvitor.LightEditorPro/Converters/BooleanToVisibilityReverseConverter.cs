/*
 * Inverted visibility mapping: true collapses the element and false shows it. ConvertBack turns
 * Visible into false and any other Visibility into true.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters {
    class BooleanToVisibilityReverseConverter : IValueConverter {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture) {
            try {
                bool a = (bool)value;
                return a ? Visibility.Collapsed : Visibility.Visible;
            } catch { }
            // A non-bool value yields Collapsed, the same result as true.
            return Visibility.Collapsed;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) {
            try {
                Visibility a = (Visibility)value;
                return a == Visibility.Visible ? false : true;
            } catch { }
            // A value that is not a Visibility converts back to false.
            return false;
        }
    }
}
