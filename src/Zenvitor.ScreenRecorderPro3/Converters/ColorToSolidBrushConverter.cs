/*
 * Turns a Color into a SolidColorBrush. One brush per distinct ARGB value is cached in a static
 * dictionary that every instance shares, so repeated bindings of the same color reuse one brush
 * object. Input that is not a Color fails the cast and returns null.
 */
using System;
using System.Collections.Generic;
using System.Windows.Data;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.Converters
{
    internal class ColorToSolidBrushConverter : IValueConverter
    {
        /// <summary>
        /// Entries are never removed, so the cache grows with each new color it sees.
        /// </summary>
        private static Dictionary<uint, SolidColorBrush> brushes = new Dictionary<uint, SolidColorBrush>();

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                var c = (System.Windows.Media.Color)value;
                // Packs A, R, G and B into one uint key; e.g. opaque red (A=255, R=255, G=0, B=0)
                // gives 0xFFFF0000.
                var key = ((UInt32)c.A << 24) + ((UInt32)c.R << 16) + ((UInt32)c.G << 8) + c.B;
                if (brushes.ContainsKey(key))
                {
                    return brushes[key];
                }
                else
                {
                    var brush = new SolidColorBrush(c);
                    brushes.Add(key, brush);
                    return brush;
                }
            }
            catch
            {
            }
            return null;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
