/*
 * Shifts a numeric binding by the amount given in the converter parameter, adding on the way to
 * the target and subtracting on the way back.
 */
using System;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    class ValueChangeConverter : IValueConverter
    {
        public object Convert(
            object value, Type targetType, object parameter,
            System.Globalization.CultureInfo culture)
        {
            try
            {
                double dValue;
                double dParameter;
                // Both sides must parse as doubles; TryParse here uses the current thread culture,
                // not the culture argument. Example value 10 and parameter "5" give 15.0, and
                // ConvertBack turns 15 into 10.0.
                if (value != null && double.TryParse(value.ToString(), out dValue) && parameter != null && double.TryParse(parameter.ToString(), out dParameter))
                {
                    return dValue + dParameter;
                }
            }
            catch
            {
            }
            // When either side is null or not numeric, the value passes through unchanged, in both
            // directions.
            return value;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                double dValue;
                double dParameter;
                if (value != null && double.TryParse(value.ToString(), out dValue) && parameter != null && double.TryParse(parameter.ToString(), out dParameter))
                {
                    return dValue - dParameter;
                }
            }
            catch
            {
            }
            return value;
        }
    }
}
