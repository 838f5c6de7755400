/*
 * Turns a Color into a SolidColorBrush, reusing one brush per distinct ARGB value through a static
 * cache. Every instance of the converter shares that cache.
 */
using System;
using System.Collections.Generic;
using System.Windows.Data;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.Converters
{
    class ColorToSolidBrushConverter : IValueConverter
    {
        /// <summary>
        /// Entries are never removed, so the cache grows with each new colour that is converted.
        /// </summary>
        static Dictionary<uint, SolidColorBrush> brushes = new Dictionary<uint, SolidColorBrush>();

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                Color color = (Color)value;
                // Packs the four channels into one 32-bit key: A=255, R=16, G=32 and B=48 give
                // 0xFF102030.
                var colorKey = (uint)color.A << 24 | (uint)color.R << 16 | (uint)color.G << 8 | (uint)color.B;
                if (brushes.ContainsKey(colorKey))
                    return brushes[colorKey];
                else
                {
                    var brush = new SolidColorBrush(color);
                    brushes.Add(colorKey, brush);
                    return brush;
                }
            }
            catch { }
            // Reached when value is not a Color, because the cast throws into the catch.
            return null;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
