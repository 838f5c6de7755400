/*
 * Formats file-related values for display, picking the format from the string binding parameter:
 * durations in seconds or milliseconds, text presence, selection counts and byte sizes. Convert
 * dispatches to private helpers. The duration and size helpers treat negative values as progress
 * markers: they show a percentage from -1 to -100 and a plain processing label below -100. Each
 * helper catches its own exceptions and falls back to an empty string, null or false. An unknown
 * parameter yields null, and ConvertBack returns null.
 */
using Zenvitor.CommUtilities;
using Zenvitor.LightEditorPro.Localization;
using System;
using System.Collections;
using System.Globalization;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    class FilePropertyConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var p = parameter as string;
            switch (p)
            {
                case "Duration":
                    return ConvertDuration(value);
                case "DurationMS":
                    return ConvertDuration(value,true);
                // Reads the value as milliseconds like DurationMS, then drops a leading "00:" from
                // the text. ToString is needed because ConvertDuration returns object.
                case "DurationMS2":
                    var res = ConvertDuration(value, true).ToString();
                    if (res.StartsWith("00:"))
                    {
                        return res.Substring(3);
                    }
                    else
                    {
                        return res;
                    }
                // Same trimming as DurationMS2, but the value is read as seconds, not
                // milliseconds.
                case "DurationMS3":
                    var res2 = ConvertDuration(value, false).ToString();
                    if (res2.StartsWith("00:"))
                    {
                        return res2.Substring(3);
                    }
                    else
                    {
                        return res2;
                    }
                case "NewDuration":
                    return ConvertDurationDuration(value);
                case "HasItem":
                    return ConvertShowItem(value);
                case "SelectedItems":
                    return ConvertShowEnable(value);
                case "Size":
                    return ConvertSize(value);
                default:
                    return null;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }

        /// <summary>
        /// Accepts a boxed long, double (truncated toward zero) or int; any other type leaves
        /// duration at 0 and formats as zero time. A null value throws on GetType, which is caught,
        /// giving an empty string.
        /// </summary>
        private object ConvertDuration(object value, bool ms=false)
        {
            try
            {
                long duration = 0;
                if (value.GetType() == typeof(long))
                {
                    duration = (long)value;
                }
                else if (value.GetType() == typeof(Double))
                {
                    duration = (long)(Double)value;
                }
                else if (value.GetType() == typeof(int))
                {
                    duration = (int)value;
                }

                if (ms)
                {
                    // Integer division drops the remainder: 1999 ms becomes 1 s.
                    duration /= 1000;
                }

                if (duration >= 0)
                {
                    return CommUtilities.Utils.FormatTimeFromSecond2String((int)duration, false);
                }
                else
                {
                    // Negative values encode progress: -35 gives "Processing 35%", -100 gives
                    // "Processing 100%", and -101 or lower gives "Processing" alone.
                    if (duration < -100)
                    {
                        return "Processing";
                    }
                    else
                    {
                        return string.Format($"Processing {-duration}%");
                    }
        
                }
            }
            catch
            {

            }
            return "";
        }

        /// <summary>
        /// Parses the value's text with BehaviorStatistics.StrToLong instead of unboxing a number,
        /// so strings work. Convert never passes ms here, so the value is read as seconds.
        /// </summary>
        private object ConvertDurationDuration(object value, bool ms = false)
        {
            try
            {
                // Text containing "*" is passed through unchanged instead of being parsed. A null
                // value skips this check and throws on ToString below, which yields an empty
                // string.
                if (value != null && value.ToString().Contains("*"))
                {
                    return value;
                }
                long duration = BehaviorStatistics.StrToLong(value.ToString());

                if (ms)
                {
                    duration /= 1000;
                }

                if (duration >= 0)
                {
                    return CommUtilities.Utils.FormatTimeFromSecond2String((int)duration, false);
                }
                else
                {
                    if (duration < -100)
                    {
                        return "Processing";
                    }
                    else
                    {
                        return string.Format($"Processing {-duration}%");
                    }

                }
            }
            catch
            {

            }
            return "";
        }

        /// <summary>
        /// True only for a non-empty string; a non-string becomes null through "as" and gives
        /// false.
        /// </summary>
        private object ConvertShowItem(object value)
        {
            try
            {
                var item = value as string;
                return !string.IsNullOrEmpty(item);
            }
            catch
            {

            }
            return null;
        }
        /// <summary>
        /// True only when the value is a list with two or more items, so a single selection or a
        /// non-list gives false.
        /// </summary>
        private object ConvertShowEnable(object value)
        {
            try
            {
                var item = value as IList;
                return item != null && item.Count > 1;
            }
            catch
            {

            }
            return false;
        }

        /// <summary>
        /// Requires a boxed long; an int or double makes the unboxing cast throw, and the result is
        /// an empty string. Negative sizes use the same progress encoding as durations, but with a
        /// localized label.
        /// </summary>
        private object ConvertSize(object value)
        {
            try
            {
                var size= (long)value;
                if (size >= 0)
                {
                    return CommUtilities.Utils.FormatSizeFromByte(size, 1);
                }
                else
                {
                    if(size < -100)
                    {
                        return Localization.Localization.Get("Processing");
                    }
                    else
                    {
                        return $"{Localization.Localization.Get("Processing")} {-size}%";
                    }
                }
            }
            catch
            {

            }
            return "";
        }
    }
}
