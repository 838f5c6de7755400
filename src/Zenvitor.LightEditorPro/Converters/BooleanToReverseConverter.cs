/*
 * Inverts a bool in both directions so that a control can bind to the negation of a flag. A
 * non-bool input makes the cast throw, and then Convert returns true while ConvertBack returns
 * false.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters {
    class BooleanToReverseConverter : IValueConverter {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture) {
            try {
                bool b = (bool)value;
                return !b;
            } catch { }
            return true;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) {
            try {
                bool b = (bool)value;
                return !b;
            } catch { }
            return false;
        }
    }
}
