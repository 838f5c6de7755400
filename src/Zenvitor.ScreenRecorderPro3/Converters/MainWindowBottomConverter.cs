/*
 * Chooses one of two fixed grey brushes from a Visibility value, so a background tracks whether
 * another element is shown. Both brushes are built once as static fields and shared by every
 * binding. A value that is not a Visibility fails the cast and also yields the darker brush.
 */
using System;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.Converters
{
    class MainWindowBottomConverter : IValueConverter
    {
        /// <summary>
        /// ToByte with base 16 parses each channel as hexadecimal, which gives a fully opaque dark
        /// grey.
        /// </summary>
        private static readonly Brush darkBrush =
            new SolidColorBrush(
                System.Windows.Media.Color.FromArgb(255, System.Convert.ToByte("22", 16), System.Convert.ToByte("22", 16),
                    System.Convert.ToByte("22", 16)));

        private static readonly Brush lightBrush =
            new SolidColorBrush(
                System.Windows.Media.Color.FromArgb(255, System.Convert.ToByte("33", 16), System.Convert.ToByte("33", 16),
                    System.Convert.ToByte("33", 16)));

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                // Visibility.Visible is 0, so a visible element gets lightBrush (#333333) and Hidden
                // or Collapsed get darkBrush (#222222).
                if ((byte) (Visibility) value == 0)
                {
                    return lightBrush;
                }
                else
                {
                    return darkBrush;
                }
            }
            catch
            {

            }

            return darkBrush;
        }

        /// <summary>
        /// One-way only: a write-back always gives null.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {

            return null;
        }
    }
}
