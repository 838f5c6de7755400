/*
 * Turns an integer count into a bool for enabling a control. The result is true only when the
 * count exceeds a threshold taken from the binding parameter. ConvertBack maps true to 1 and false
 * to 0.
 */
using System;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    public class CountToButtonEnabledConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            int threshold = 0;
            // TryParse writes 0 into threshold on failure, so a null or non-numeric parameter
            // means threshold 0. With parameter "2", count 3 gives true and count 2 gives false.
            if (int.TryParse(parameter?.ToString(), out threshold))
            {
            }

            if (value is int count)
            {
                return count > threshold;
            }

            return false;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is bool enabled)
            {
                return enabled ? 1 : 0;
            }

            return 0;
        }
    }
}
