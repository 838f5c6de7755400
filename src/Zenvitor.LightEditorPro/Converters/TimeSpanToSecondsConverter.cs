/*
 * Exposes a TimeSpan as its total seconds as a double and turns a double back into a TimeSpan. For
 * example, 1 minute 30.5 seconds becomes 90.5.
 */
using System;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    class TimeSpanToSecondsConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is TimeSpan timeSpan)
            {
                return timeSpan.TotalSeconds;
            }
            // Non-TimeSpan input gives the int 0, not a double.
            return 0;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is double seconds)
            {
                return TimeSpan.FromSeconds(seconds);
            }
            // Only a boxed double converts back, and any other type gives TimeSpan.Zero.
            return TimeSpan.Zero;
        }
    }
}
