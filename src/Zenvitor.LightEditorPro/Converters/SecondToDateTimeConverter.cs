/*
 * Converts a whole number of seconds into a time of day on today's date, and converts a DateTime
 * back into seconds since midnight.
 */
using System;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    class SecondToDateTimeConverter : IValueConverter
    {
        public object Convert(
            object value, Type targetType, object parameter,
            System.Globalization.CultureInfo culture)
        {
            var today = DateTime.Now;
            try
            {
                var second = (int)value;
                // Example 3725 seconds gives hour 1, leaving 125, then min 2 and second 5, so
                // today at 01:02:05.
                var hour = second / 3600;
                second -= hour * 3600;
                var min = second / 60;
                second -= min * 60;
                // 86400 or more gives an hour of 24 or above, and a negative input gives a
                // negative part; the DateTime constructor throws for both, so the result falls
                // back to today's midnight.
                return new DateTime(today.Year, today.Month, today.Day, hour, min, second);
            }
            catch
            {
            }
            return new DateTime(today.Year, today.Month, today.Day, 0, 0, 0);
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                var d = (DateTime) value;
                // The date is dropped and only hour, minute and second count, so 01:02:05 on any
                // day returns 3725.
                return (d.Hour*3600 + d.Minute*60 + d.Second);
            }
            catch
            {
            }
            return 0;
        }
    }
}
