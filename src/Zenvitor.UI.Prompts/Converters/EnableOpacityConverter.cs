/*
 * Maps a boolean enabled state to an opacity for WPF bindings. Enabled gives 1.0; disabled gives
 * 0.2 when the parameter is "TrialTip" and 0.4 otherwise.
 */
using System;
using System.Windows;
using System.Windows.Data;
using System.Globalization;

namespace Zenvitor.UI.Prompts.Converters
{

    class EnableOpacityConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                // A null or non-bool value makes this cast throw, and the empty catch then returns
                // full opacity 1.0.
                var isEnable = (bool)value;
                switch (parameter as string)
                {
                	case "TrialTip":
                        return isEnable ? 1.0 : 0.2;
                    default:
                        return isEnable ? 1.0 : 0.4;
                }
            }
            catch { }
           
            return 1.0;
        }

        /// <summary>
        /// Only one-way use is supported; converting back always yields null.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
