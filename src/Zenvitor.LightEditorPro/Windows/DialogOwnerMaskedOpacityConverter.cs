/*
 * Maps a boolean to an opacity for a binding: true dims to 0.2, while false or any value that
 * cannot be cast to bool gives full opacity 1. Converting back leaves the source untouched.
 */
using System;
using System.Windows;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Windows
{
    internal class DialogOwnerMaskedOpacityConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                return (bool)value ? 0.2 : 1d;
            }
            catch
            {
                return 1d;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return Binding.DoNothing;
        }
    }
}
