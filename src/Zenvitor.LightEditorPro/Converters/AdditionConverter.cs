/*
 * WPF value converter that adds the number given as the binding parameter string to the bound
 * value, returning a double; converting back throws NotSupportedException.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    /// <summary>
    /// AdditionConverter
    /// </summary>
    public class AdditionConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // A null value or parameter gives 0.0. Otherwise value 10 with parameter "-4.5" gives
            // 5.5, and a parameter that does not parse throws.
            if (value != null && parameter != null)
            {
                var v = System.Convert.ToDouble(value);
                var p = double.Parse(parameter as string);
                return v + p;
            }
            return 0d;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
