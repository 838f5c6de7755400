/*
 * Turns a count of remaining seconds into either a visibility or a short countdown label. Without
 * parameter "1", the element is visible only while seconds remain. With "1", the time is formatted
 * and reported in the largest non-zero unit, plus one.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using System;
using System.Windows;
using System.Windows.Data;

namespace Zenvitor.ScreenRecorderPro3.Converters
{
    internal class ScheduleTaskCountDownConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // The value must be a boxed int; anything else throws out of Convert, since this cast
            // sits outside the try block.
            int totalSencond = (int)value;
            if ((parameter as string) == "1")
            {
                string timeStr = TimeHelper.SecondToFormattedTimeAddDay(totalSencond);
                string[] ss = timeStr.Split(':');
                try
                {
                    if (ss != null)
                    {
                        // The first three colon-separated fields are read as days, hours and
                        // minutes. Fields 2, 5, 10 give "3d", and 0, 5, 10 give "6h".
                        if (int.Parse(ss[0]) != 0)
                        {
                            return (int.Parse(ss[0]) + 1).ToString() + "d";
                        }
                        if (int.Parse(ss[1]) != 0)
                        {
                            // Adding one to 23 hours reaches a full day, so it shows "1d"; in the
                            // same way, 59 minutes shows "1h" below.
                            if (int.Parse(ss[1]) == 23)
                            {
                                return "1d";
                            }
                            return (int.Parse(ss[1]) + 1).ToString() + "h";
                        }
                        if (int.Parse(ss[2]) != 0)
                        {
                            if (int.Parse(ss[2]) == 59)
                            {
                                return "1h";
                            }
                            return (int.Parse(ss[2]) + 1).ToString() + "min";
                        }
                        // When all three fields are zero, the raw total is shown in seconds, for
                        // example "45s".
                        return totalSencond.ToString() + "s";
                    }
                      
                }catch (Exception)
                {
                    // A parse failure, or fewer than three fields, returns Visibility.Hidden
                    // instead of text.
                    return Visibility.Hidden;
                }
            }
            return (totalSencond > 0 ? Visibility.Visible : Visibility.Hidden);
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
