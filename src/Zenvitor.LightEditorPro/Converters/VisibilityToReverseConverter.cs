/*
 * Swaps Visible and Collapsed in both directions, so for those two values applying it twice
 * restores the original.
 */
using System;
using System.Windows;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    class VisibilityToReverseConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                var p = (Visibility) value;
                // Hidden counts as not visible and becomes Visible.
                return p == Visibility.Visible ? Visibility.Collapsed: Visibility.Visible;
            }
            catch
            {

            }
            // Input that is not a Visibility gives Collapsed here but Visible from ConvertBack.
            return Visibility.Collapsed;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                var p = (Visibility)value;
                return p == Visibility.Visible ? Visibility.Collapsed : Visibility.Visible;
            }
            catch
            {

            }
            return Visibility.Visible;
        }
    }
}
