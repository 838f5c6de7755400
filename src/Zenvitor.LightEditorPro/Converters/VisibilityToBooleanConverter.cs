/*
 * Maps a Visibility to a bool and back, where only Visible counts as true and false returns as
 * Collapsed.
 */
using System;
using System.Windows;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    class VisibilityToBooleanConverter : IValueConverter
    {
        public object Convert(
            object value, System.Type targetType, object parameter,
            System.Globalization.CultureInfo culture)
        {
            try
            {
                var b = (Visibility) value;
                // Hidden and Collapsed both give false.
                return b == Visibility.Visible;
            }
            // ReSharper disable once EmptyGeneralCatchClause
            catch
            {
            }

            // A value that is not a Visibility, including null, fails the unboxing and yields
            // true.
            return true;
        }

        public object ConvertBack(object value, System.Type targetType, object parameter,
            System.Globalization.CultureInfo culture)
        {
            try
            {
                var b = (bool)value;

                return b ? Visibility.Visible:Visibility.Collapsed;
            }
            // ReSharper disable once EmptyGeneralCatchClause
            catch
            {
            }

            // A value that is not a bool yields Visible.
            return Visibility.Visible;
        }
    }
}
