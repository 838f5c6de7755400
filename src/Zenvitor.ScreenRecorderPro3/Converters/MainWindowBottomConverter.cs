using System;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.Converters
{
    /// <summary>
    /// Picks the bottom-area background from a Visibility value.
    /// </summary>
    class MainWindowBottomConverter : IValueConverter
    {
        private static readonly Brush brush1 =
            new SolidColorBrush(
                System.Windows.Media.Color.FromArgb(255, System.Convert.ToByte("22", 16), System.Convert.ToByte("22", 16),
                    System.Convert.ToByte("22", 16)));

        private static readonly Brush brush2 =
            new SolidColorBrush(
                System.Windows.Media.Color.FromArgb(255, System.Convert.ToByte("33", 16), System.Convert.ToByte("33", 16),
                    System.Convert.ToByte("33", 16)));

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                // Visibility.Visible is 0, so a visible element gets the lighter brush2 and Hidden
                // or Collapsed get brush1.
                if ((byte) (Visibility) value == 0)
                {
                    return brush2;
                }
                else
                {
                    return brush1;
                }
            }
            catch
            {

            }

            // Non-Visibility input falls back to the same brush as the hidden state.
            return brush1;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {

            return null;
        }
    }
}
