/*
 * Builds the localized label for a recording-region mode in a multi-binding. The first value is
 * the SupportedRegionMode and an optional second value is the region rectangle. Custom and
 * FixedSize modes add the rectangle's position and size when a rectangle is supplied.
 */
using Zenvitor.ScreenRecorderPro3.Localization;
using System;
using System.Drawing;
using System.Windows.Data;
using static Zenvitor.ScreenRecorderPro3.Models.RecordModel;

namespace Zenvitor.ScreenRecorderPro3.Converters
{
    internal class RegionModeToTextConverter : IMultiValueConverter
    {
        public object Convert(object[] value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                SupportedRegionMode mode = (SupportedRegionMode)value[0];
                // A missing or null second value leaves region empty. A second value of any other
                // type throws, and the result is "".
                Rectangle? region = value.Length > 1 ? (Rectangle?)value[1] : null;

                switch (mode)
                {
                    case SupportedRegionMode.None:
                        return Localization.Localization.Get("None");
                    case SupportedRegionMode.Fullscreen:
                        return Localization.Localization.Get("Fullscreen");
                    case SupportedRegionMode.Custom:
                    case SupportedRegionMode.FixedSize:
                        // Example: a region at (10, 20) sized 800 x 600 shows as the localized
                        // "Custom" followed by "(x: 10, y: 20, 800 x 600)".
                        return region.HasValue ? string.Format("{0} (x: {1}, y: {2}, {3} x {4})", Localization.Localization.Get("Custom"), region.Value.Left, region.Value.Top, region.Value.Width, region.Value.Height) : Localization.Localization.Get("Custom");
                    case SupportedRegionMode.AroundMouse:
                        return Localization.Localization.Get("AroundMouse");
                    default:
                        return "";
                }
            }
            catch
            {

            }
            return "";

        }

        public object[] ConvertBack(object value, Type[] targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
