/*
 * Decides whether a region-mode option is enabled, using the supported region mode in values[0]
 * and a flag in values[1]. The parameter Fullscreen passes only for the Fullscreen mode. Custom
 * passes for Custom, FixedSize or Window. In both cases the flag must also be false. Any other
 * parameter, a null parameter or fewer than two values gives false, and a value of the wrong type
 * is not caught, so its cast throws.
 */
using System;
using System.Linq;
using System.Windows.Data;
using static Zenvitor.ScreenRecorderPro3.Models.RecordModel;

namespace Zenvitor.ScreenRecorderPro3.Converters
{
    internal class ModeCheckMutiConverter:IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            bool bl = false;
            if (parameter is string strP && !string.IsNullOrEmpty(strP))
            {
                if (strP == "Fullscreen"&&values.Count()>1)
                {

                    var limitMode = (SupportedRegionMode)values[0];
                                    

                    var isUsdJapanTotalScreens = (bool)values[1];
                    if(limitMode == SupportedRegionMode.Fullscreen)
                    {
                        // E.g. mode Fullscreen with the flag true gives false; with the flag false
                        // it gives true.
                        bl = isUsdJapanTotalScreens == false;
                    }else
                    {
                        bl = false;
                    }

                    return bl;
                }
                else if (strP == "Custom"&& values.Count() > 1)
                {
                    var limitMode = (SupportedRegionMode)values[0];
                    var isUsdJapanTotalScreens = (bool)values[1];

                    switch (limitMode)
                    {
                        case SupportedRegionMode.Custom:
                        case SupportedRegionMode.FixedSize:
                        case SupportedRegionMode.Window:
                            bl = isUsdJapanTotalScreens == false;
                            break;
                        default:
                            bl = false;
                            break;
                    }

                    return bl;
                }
            }
            return bl;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
