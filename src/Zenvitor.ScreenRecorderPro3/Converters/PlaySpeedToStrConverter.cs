/*
 * Formats an AVSpeed value as a multiplier label for display, from 0.75x for LittleSlow up to 2x
 * for Fast. A null, a value that is not an AVSpeed, or an AVSpeed member without a case gives
 * null.
 */
using System;
using System.Windows.Data;
using Zenvitor.ScreenRecorderPro3.Models.WXFFMPEG;

namespace Zenvitor.ScreenRecorderPro3.Converters
{
    internal class PlaySpeedToStrConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value != null)
            {
                // The as cast yields null for a value of another type instead of throwing.
                AVSpeed? res = value as AVSpeed?;
                if (res != null)
                {
                    AVSpeed speed = (AVSpeed)res;

                    switch (speed)
                    {
                        case AVSpeed.LittleSlow:
                            return "0.75x";
                        case AVSpeed.Normal:
                            return "1x";
                        case AVSpeed.LittleQuick:
                            return "1.25x";
                        case AVSpeed.Speed:
                            return "1.5x";
                        case AVSpeed.FasterSpeed:
                            return "1.75x";
                        case AVSpeed.Fast:
                            return "2x";
                    }
                }
            }
            return null;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {

            return null;
        }
    }
}
