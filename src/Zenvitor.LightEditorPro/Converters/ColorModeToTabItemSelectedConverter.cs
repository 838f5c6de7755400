/*
 * Maps ColorMode to a tab index and back. Underlying value 0 selects tab 0 and anything else tab
 * 1. Tab 0 converts back to ColorMode.Color, and every other index converts back to Gradient.
 */
using Zenvitor.LightEditorPro.Controls;
using System;
using System.Globalization;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    public class ColorModeToTabItemSelectedConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // There is no try/catch here, so a value that is not a ColorMode throws into the
            // binding.
            ColorMode t = (ColorMode)value;
            return (int)t == 0 ? 0 : 1;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            int i = (int)value;
            return i == 0 ? ColorMode.Color : ColorMode.Gradient;
        }
    }
}
