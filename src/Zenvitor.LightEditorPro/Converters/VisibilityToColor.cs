/*
 * Picks a brush from an element's Visibility, with the converter parameter selecting which pair of
 * colours applies.
 */
using System;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;
using Zenvitor.LightEditorPro;

namespace Zenvitor.LightEditorPro.Converters
{
    class VisibilityToColor : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // A new BrushConverter is made on each call; ConvertFromString parses the hex text
            // into a Brush.
            var brushConvert = new BrushConverter();

            try
            {
                var param = parameter?.ToString();
                var b = (Visibility)value;

                switch (param)
                {
                    case "EditSlider":
                        {
                            // Only "EditSlider" depends on the value: Visible gives the first
                            // colour, and Hidden or Collapsed the second.
                            return b == Visibility.Visible ? brushConvert.ConvertFromString("#9B8F39"): brushConvert.ConvertFromString("#414141");
                        }
                    default:
                        {
                            return brushConvert.ConvertFromString("#FF0000");
                        }
                }
            }
            catch
            {

            }
            // Reached when the value is not a Visibility; the parameter is then ignored and the
            // same brush as the default case comes back.
            return brushConvert.ConvertFromString("#FF0000");
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
