/*
 * Turns a sequence of playback speeds into labels such as "1.5x"; a value that is not a double
 * sequence gives null. ConvertBack parses a single label by trimming the trailing x and returns
 * 0.0 when parsing fails.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    /// <summary>
    /// 速度转换格式化字符串转换器
    /// </summary>
    public class SpeedToFormattedStringConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is IEnumerable<double> speeds)
            {
                return speeds.Select(speed => FormatSpeed(speed)).ToList();
            }

            return null;
        }

        private string FormatSpeed(double speed)
        {
            // One decimal when the speed has at most one decimal digit, otherwise two: 2 gives
            // "2.0x", 1.5 gives "1.5x", and 1.25 (truncated to 1.2, which differs) gives "1.25x".
            if (speed % 1 == 0 || Math.Truncate(speed * 10) / 10 == speed)
            {
                return $"{speed:F1}x";
            }

            return $"{speed:F2}x";
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is string strValue && double.TryParse(strValue.TrimEnd('x'), out double speed))
            {
                return speed;
            }
            return 0.0;
        }

        
    }
}
