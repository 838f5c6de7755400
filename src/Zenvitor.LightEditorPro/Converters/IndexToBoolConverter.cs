/*
 * Binds an integer index to a bool: only 1 converts to true. ConvertBack turns true into 1 and
 * everything else into 0, so indices other than 0 and 1 do not round-trip.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    public class IndexToBoolConverter : IValueConverter
    {

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is int _t)
            {
                return _t == 1;
            }

            return false;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is bool b)
            {
                if (b)
                {
                    return 1;
                }
            }

            return 0;
        }
    }
}
