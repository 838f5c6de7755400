using System;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    public class CountToButtonEnabledConverter : IValueConverter
    {
        /// <summary>
        /// Enabled when the count is strictly greater than the parameter; an unparsable parameter
        /// leaves the threshold at 0.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            int num = 0;
            if (int.TryParse(parameter?.ToString(), out num))
            {
            }

            if (value is int num2)
            {
                return num2 > num;
            }

            return false;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // The count cannot be recovered, so true maps to 1 and false to 0.
            if (value is bool value2)
            {
                return value2 ? 1 : 0;
            }

            return 0;
        }
    }
}
