/*
 * Turns a recording-file value into display text, icons or flags for the UI, with the converter
 * parameter string choosing which conversion runs. Convert hands each case to one private helper.
 * Each helper wraps its work in a try block and falls back to "" for text, null for icons and most
 * flags, or false for the selection check. Duration and size values use negative numbers to carry
 * progress: -1 to -100 show as "Processing N%", and anything below -100 shows as plain
 * "Processing". Conversion is one-way only.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Data;
using static Zenvitor.ScreenRecorderPro3.Models.RecordModel;

namespace Zenvitor.ScreenRecorderPro3.Converters
{
    internal class RecFilePropertyConverter : System.Windows.Data.IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // A parameter that is null, not a string, or not one of the listed names returns null.
            switch (parameter as string)
            {
                case "Duration":
                    return ConvertDuration(value, false);
                case "DurationMS":
                    return ConvertDuration(value, true);
                case "Size":
                    return ConvertSize(value);
                case "Icon":
                    return ConvertIcon(value);
                case "ShowMoreUpload":
                    return ConvertShowMoreUpload(value);
                case "ShowMoreManage":
                    return ConvertShowMoreManage(value);
                case "NewDuration":
                    return ConvertDurationDuration(value, false);
                case "ShowRecView":
                    return ConvertShowRecView(value);
                case "ShowRecEdit":
                    return ConvertShowRecEdit(value);
                case "ShowScreenProView":
                    return ConvertShowScreenProView(value);
                case "HasItem":
                    return ConvertShowItem(value);
                case "SelectedItems":
                    return ConvertShowEnable(value);
                default:
                    return null;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // No conversion back to the source exists, so bindings using this converter only carry
            // values from source to target.
            return null;
        }

        private object ConvertDuration(object value, bool ms)
        {
            try
            {
                long duration = 0L;
                // The exact-type checks accept only a boxed long or double. Any other type, such
                // as a boxed int, leaves duration at 0, and a null value throws and returns "".
                if (value.GetType() == typeof(Int64))
                {
                    duration = (long)value;
                }
                else if (value.GetType() == typeof(double))
                {
                    duration = (long)(double)value;
                }

                if (ms)
                {
                    // Integer division truncates to whole seconds, so 1999 ms shows as 1 second.
                    duration /= 1000;
                }

                if (duration >= 0)
                {
                    return CommUtilities.Utils.FormatTimeFromSecond2String((int)(duration), false);
                }
                else
                {
                    // Example: -42 gives "Processing 42%", while -150 gives "Processing".
                    if (duration < -100)
                    {
                        return "Processing";
                    }
                    return string.Format("Processing {0}%", -duration);
                }
            }
            catch
            {

            }
            return "";
        }
        private object ConvertDurationDuration(object value, bool ms)
        {
            try
            {
                // Text that contains an asterisk is passed through unchanged instead of being
                // parsed as a number.
                if (value != null && value.ToString().Contains("*"))
                {
                    return value;
                }
                // A null value throws here and the method returns "".
                long duration = BehaviorStatistics.StrToLong(value.ToString());
                if (ms)
                {
                    duration /= 1000;
                }

                if (duration >= 0)
                {
                    return CommUtilities.Utils.FormatTimeFromSecond2String((int)(duration), false);
                }
                else
                {
                    if (duration < -100)
                    {
                        return "Processing";
                    }
                    return string.Format("Processing {0}%", -duration);
                }
            }
            catch
            {

            }
            return "";
        }
        private object ConvertSize(object value)
        {
            try
            {
                // The unboxing cast needs a boxed long; an int, a double or null throws and the
                // method returns "".
                long size = (long)value;

                if (size >= 0)
                {
                    return (Zenvitor.ScreenRecorderPro3.Utilities.FileSizeFormatter.FormatSizeFromByte(size, 1));
                }
                else
                {
                    // Uses the same progress encoding as durations, but the word comes from
                    // Localization, so -30 gives the localized word followed by "30%".
                    if (size < -100)
                    {
                        return Localization.Localization.Get("Processing");
                    }
                    return string.Format("{0} {1}%", Localization.Localization.Get("Processing"), -size);
                }
            }
            catch
            {

            }
            return "";
        }

        private object ConvertIcon(object value)
        {
            try
            {
                Models.RecordAVFile model = value as Models.RecordAVFile;
                // Audio is checked first, so an audio file gets the audio icon even if it is also
                // marked as a screenshot; all other files get no icon (null).
                if (model != null && model.IsAudio)
                {
                    return ImageResFileHelper.GetSvgImage("listAudio");
                }
                else if (model != null && model.FileProperties == Models.enumFilePropertity.ScreenShotFiles)
                {
                    return ImageResFileHelper.GetSvgImage("ScreenShotHint");
                }
            }
            catch { }
            return null;
        }
        private object ConvertShowMoreUpload(object value)
        {
            try
            {
                // In either of these App modes the upload option gets null for every item.
                if (App.IsEvviria || App.IsWPS)
                {
                    return null;
                }
                Models.RecordAVFile model = value as Models.RecordAVFile;
                if (model != null && model.FileProperties == Models.enumFilePropertity.AVFiles)
                {
                    // True when no ShowMoreUrl is set. ConvertShowMoreManage returns the inverse,
                    // so for an AV file exactly one of the two is true, and for any other kind
                    // both are null.
                    return string.IsNullOrEmpty(model.ShowMoreUrl);
                }
            }
            catch { }
            return null;
        }
        private object ConvertShowMoreManage(object value)
        {
            try
            {
                Models.RecordAVFile model = value as Models.RecordAVFile;
                if (model != null && model.FileProperties == Models.enumFilePropertity.AVFiles)
                {
                    return !string.IsNullOrEmpty(model.ShowMoreUrl);
                }
            }
            catch { }
            return null;
        }
        private object ConvertShowRecView(object value)
        {
            try
            {
                // Expects the enum value itself, not a RecordAVFile; any other input fails the
                // unboxing and returns null.
                return (Models.enumFilePropertity)value == Models.enumFilePropertity.AVFiles;
            }
            catch { }
            return null;
        }
        private object ConvertShowRecEdit(object value)
        {
            try
            {
                Models.RecordAVFile model = value as Models.RecordAVFile;
                if (model != null)
                {
                    // Under App.IsWPS, an AV file whose name contains ".gif" is not offered for
                    // editing; a null FileName throws and yields null.
                    if (App.IsWPS && model.FileProperties == Models.enumFilePropertity.AVFiles && model.FileName.Contains(".gif"))
                        return false;
                    return model.FileProperties == Models.enumFilePropertity.AVFiles;
                }
            }
            catch { }
            return null;
        }
        private object ConvertShowScreenProView(object value)
        {
            try
            {
                return (Models.enumFilePropertity)value == Models.enumFilePropertity.ScreenShotFiles;
            }
            catch { }
            return null;
        }
        private object ConvertShowItem(object value)
        {
            try
            {
                // Any non-string value, including null, gives false.
                return !string.IsNullOrEmpty(value as string);
            }
            catch { }
            return null;
        }
        private object ConvertShowEnable(object value)
        {
            try
            {
                // The null-conditional turns a null or non-list value into the comparison null >
                // 1, which is false, so only a list with two or more items returns true.
                return (value as System.Collections.IList)?.Count > 1;
            }
            catch { }
            return false;
        }
    }
}
