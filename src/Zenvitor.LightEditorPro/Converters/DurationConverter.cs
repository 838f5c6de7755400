/*
 * Formats an int or double duration as mm:ss, or as hh:mm:ss once it reaches an hour. It reads the
 * number as seconds when no parameter is given and as milliseconds when any parameter is set.
 */
using System;
using System.Windows;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    /// <summary>
    /// 格式化媒体时间显示
    /// </summary>
    public class DurationConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            bool isMediaPlayer = parameter == null;
            if (value is int)
            {
                int intVal = (int)value;
                TimeSpan time = isMediaPlayer ? TimeSpan.FromSeconds(intVal) : TimeSpan.FromMilliseconds(intVal);
                // In seconds mode 65 shows 01:05. Only Hours is tested, so whole days are dropped:
                // 90000 seconds is 1 day and 1 hour and shows 01:00:00.
                return time.ToString(time.Hours > 0 ? @"hh\:mm\:ss" : @"mm\:ss");
            }
            if (value is double)
            {
                double doubleVal = (double)value;
                var time = isMediaPlayer ? TimeSpan.FromSeconds(doubleVal) : TimeSpan.FromMilliseconds(doubleVal);
                return time.ToString(time.Hours > 0 ? @"hh\:mm\:ss" : @"mm\:ss");
            }
            // Other types, including null, return UnsetValue, so the binding uses its fallback
            // value.
            return DependencyProperty.UnsetValue;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
