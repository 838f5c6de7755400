/*
 * WPF converter between bool and Visibility in both directions. The parameter string "True" keeps
 * the sense, and any other parameter, including none, inverts it.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    /// <summary>
    /// BooleanExToVisibilityConverter(True mean: true->Visible+false->Collapsed; False mean: true->Collapsed+false->Visible)
    /// </summary>
    internal class BooleanExToVisibilityConverter : IValueConverter
    {
        /// <summary>
        /// Convert
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // A null or non-bool value fails the cast, is caught, and gives Collapsed. For
            // example, false with parameter "True" gives Collapsed, while false with no parameter
            // gives Visible.
            try
            {
                var v = (bool)value;
                var p = parameter as string;
                if (p == "True")
                {
                    return v ? Visibility.Visible : Visibility.Collapsed;
                }
                return v ? Visibility.Collapsed : Visibility.Visible;
            }
            catch
            {
                // Just fail.
            }
            return Visibility.Collapsed;
        }

        /// <summary>
        /// ConvertBack
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Hidden counts as not visible, so with "True" both Hidden and Collapsed give false,
            // and with any other parameter they give true. A value that is not a Visibility gives
            // false.
            try
            {
                var v = (Visibility)value;
                var p = parameter as string;
                if (p == "True")
                {
                    return v == Visibility.Visible;
                }
                return v != Visibility.Visible;
            }
            catch
            {
                // Just fail.
            }
            return false;
        }
    }
}
