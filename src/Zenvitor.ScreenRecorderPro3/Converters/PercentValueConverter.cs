/*
 * Maps a slider or player value to a pixel length. NewSliderFore uses a curve with two slopes over
 * a fixed 318-pixel track. Every other parameter applies a linear formula to four doubles, and
 * PlayerProgress adds 4 to it. A failed cast or too few values returns 0.
 */
using System;
using System.Windows.Data;

namespace Zenvitor.ScreenRecorderPro3.Converters
{
    internal class PercentValueConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                if ((parameter as string) == "NewSliderFore")
                {
                    return ConvertNewSliderFore(values);
                }

                double arg1 = (double)values[0]; 
                double arg2 = (double)values[1];
                double arg3 = (double)values[2];
                double arg4 = (double)values[3];
                // E.g. value 30, max 100, min 0 and width 200 give 60, or 64 with PlayerProgress.
                // If arg2 equals arg3, the double division gives infinity or NaN rather than an
                // exception.
                double result = arg4 * arg1 / (arg2 - arg3) + arg3;

                if ((parameter as string) == "PlayerProgress")
                {
                    double correction = 4;
                    result = result + correction;
                }
                return result;
            }
            catch
            {
            }


            return 0;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
        private double ConvertNewSliderFore(object[] values)
        {
            double arg = (double)values[0];
            double arg2 = (double)values[1];
            double arg3 = (double)values[2];
            double percent = (arg - arg3) / (arg2 - arg3);//当前滑块比例
            double all = 318;//进度条总长度
            // Up to the midpoint the bar grows at 1.236 times the linear rate, reaching 0.618 ×
            // 318 ≈ 196.5 at 0.5. Beyond it the remainder grows at 0.764 times, so a percent of 1
            // gives 196.5 + 121.5 = 318. E.g. 0.25 gives 318 × 0.25 × 1.236 ≈ 98.3.
            double firstHalf = percent > 0.5 ? all * 0.618 : all * percent * 1.236;
            double secondHalf = percent > 0.5 ? ((all * percent - all * 0.5) * 0.764) : 0;
            return firstHalf + secondHalf;
        }
    }
}
