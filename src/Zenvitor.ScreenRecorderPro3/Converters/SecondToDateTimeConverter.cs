/*
 * Converts a count of seconds since midnight to a DateTime on today's date, and converts back
 * again.
 */
using System;

namespace Zenvitor.ScreenRecorderPro3.Converters
{
    class SecondToDateTimeConverter : System.Windows.Data.IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            DateTime now = DateTime.Now;
            try
            {
                int seconds = System.Convert.ToInt32(value);
                int hour = seconds / 3600;
                seconds -= hour * 3600;
                int minute = seconds / 60;
                seconds -= minute * 60;
                // Example: 3725 seconds gives 01:02:05 today. At 86400 seconds or more the hour
                // goes above 23, the constructor throws, and midnight today is returned.
                return new DateTime(now.Year, now.Month, now.Day, hour, minute, seconds);
            }
            catch
            {
            }
            return new DateTime(now.Year, now.Month, now.Day, 0, 0, 0);
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                DateTime time = (DateTime)value;
                // Only the time of day is kept; the date part is dropped.
                return time.Hour * 3600 + time.Minute * 60 + time.Second;
            }
            catch
            {
            }
            return 0;
        }
    }
}
