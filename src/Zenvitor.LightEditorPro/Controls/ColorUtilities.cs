using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media;
using System.Drawing;

namespace Zenvitor.LightEditorPro.Controls
{
    /// <summary>
    /// A collection of useful methods for working with colors like retrieving the human readable name of a color.
    /// </summary>
    internal static class ColorUtilities
    {
        /// <summary>
        /// A dictionary of known colors with their human readable names.
        /// </summary>
        public static readonly Dictionary<string, System.Windows.Media.Color> KnownColors = GetColors();

        /// <summary>
        /// This gets the human readable name of a color (e.g. <see cref="System.Drawing.Color.BurlyWood"/>).
        /// </summary>
        /// <param name="color">The color of which the human readable name should be retrieved.</param>
        /// <returns>Returns the human readable name of a color as a <see cref="string"/> (e.g. <see cref="System.Drawing.Color.BurlyWood"/>).</returns>
        public static string GetColorName(this System.Windows.Media.Color color)
        {
            var colorName = KnownColors
                .Where(kvp => kvp.Value.Equals(color))
                .Select(kvp => kvp.Key)
                .FirstOrDefault();

            if (string.IsNullOrEmpty(colorName))
            {
                colorName = color.ToString();
            }

            return colorName;
        }

        /// <summary>
        /// Formats the specified color string to a default string.
        /// </summary>
        /// <param name="stringToFormat">The color string to format.</param>
        /// <param name="isUsingAlphaChannel">Set to <c>true</c> to return a color string that contains an alpha channel value.</param>
        /// <returns>Returns the formatted color string.</returns>
        public static string FormatColorString(string stringToFormat, bool isUsingAlphaChannel)
        {
            if (!isUsingAlphaChannel &&
                stringToFormat.Length == 9)
            {
                return stringToFormat.Remove(1, 2);
            }
            else
            {
                return stringToFormat;
            }
        }

        /// <summary>
        /// Gets a dictionary of known colors with their human readable names as the keys.
        /// </summary>
        /// <returns>Returns a dictionary of known colors.</returns>
        private static Dictionary<string, System.Windows.Media.Color> GetKnownColors()
        {
            var props = typeof(System.Windows.Media.Colors).GetProperties(System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.Public);
            return props.ToDictionary(p => p.Name, p => (System.Windows.Media.Color)p.GetValue(null, null));
        }

        /// <summary>
        /// Gets a dictionary of colors.
        /// </summary>
        /// <returns>Returns a dictionary of colors.</returns>
        private static Dictionary<string, System.Windows.Media.Color> GetColors()
        {
            var allColors =
                new List<string>() {
                "#FFF6D6", "#F5DC7C", "#E6BA09", "#EA9B21", "#8F5700", "#776001",
                "#FFB9C1", "#D45C68", "#DB542C", "#A10A17", "#430208", "#1D0104",
                "#E9A3CE", "#C5599C", "#C52689", "#6F0D4A", "#5E0061", "#420044",
                "#D8B9FD", "#A360F5", "#7310EB", "#4C00A9", "#3A0083", "#29005D",
                "#CEDFFC", "#77A4F4", "#4D88F0", "#0055E6", "#003794", "#00296F",
                "#CDF3FC", "#73DCF4", "#01B9E4", "#027793", "#02586D", "#013441",
                "#E0EACA", "#BBD084", "#A9C75F", "#85AD24", "#55710E", "#3D530A",
                "#FFFFFF", "#E1E1E1", "#BBB7B6", "#888888", "#333333", "#000000"
            };
            return allColors.ToDictionary(p => p, p => System.Drawing.ColorTranslator.FromHtml(p).ToMediaColor());
        }

        /// <summary>
        /// Converts the specified System.Drawing.Color value to its equivalent System.Windows.Media.Color value
        /// </summary>
        /// <param name="color">System.Drawing.Color value that is to be converted to System.Windows.Media.Color.</param>
        /// <returns>System.Windows.Media.Color value that is the equivalent of the specified System.Drawing.Color value.</returns>
        public static System.Windows.Media.Color ToMediaColor(this System.Drawing.Color color)
        {
            return System.Windows.Media.Color.FromArgb(color.A, color.R, color.G, color.B);
        }

        /// <summary>
        /// Converts the specified System.Windows.Media.Color value to its equivalent System.Drawing.Color value
        /// </summary>
        /// <param name="color">System.Windows.Media.Color value that is to be converted to System.Drawing.Color.</param>
        /// <returns>System.Drawing.Color value that is the equivalent of the specified System.Windows.Media.Color value.</returns>
        public static System.Drawing.Color ToDrawingColor(this System.Windows.Media.Color color)
        {
            return System.Drawing.Color.FromArgb(color.A, color.R, color.G, color.B);
        }

        /// <summary>
        /// Convert RGB to HSV
        /// http://en.wikipedia.org/wiki/HSL_and_HSV#From_RGB
        /// </summary>
        /// <param name="r">R, as a ratio between 0 and 255</param>
        /// <param name="g">G, as a ratio between 0 and 255</param>
        /// <param name="b">B, as a ratio between 0 and 255</param>
        /// <returns>An HSV structure, with H between 0 and 360 degrees, and S and V between 0 and 1</returns>
        public static HsvColor ConvertRgbToHsv(int r, int g, int b)
        {
            double delta;
            double min = System.Math.Min(System.Math.Min(r, g), b);
            double h = 0.0;
            double max = System.Math.Max(System.Math.Max(r, g), b);
            delta = max - min;
            double s;
            if (max == 0)
            {
                s = 0;
            }
            else
            {
                s = delta / max;
            }

            if (s == 0)
                h = 0; // H = undefined

            else
            {
                if (r == max)
                    h = (g - b) / delta;
                else if (g == max)
                    h = 2 + (b - r) / delta;
                else if (b == max)
                    h = 4 + (r - g) / delta;

                h *= 60;

                if (h < 0)
                    h += 360;
            }

            return new HsvColor() { H = h, S = s, V = (max / 255) };
        }

        /// <summary>
        /// Convert HSV to RGB
        /// http://en.wikipedia.org/wiki/HSL_and_HSV#From_HSV
        /// </summary>
        /// <param name="h">The Hue. Assumed to be between 0 and 360 degrees</param>
        /// <param name="s">The Saturation. Assumed to be between 0 and 1</param>
        /// <param name="v">The Color Value. Assumed to be between 0 and 1</param>
        /// <returns>The converted RGB structure, with R, G, and B being values between 0 and 255</returns>
        public static System.Windows.Media.Color ConvertHsvToRgb(double h, double s, double v)
        {
            double r, g, b;
            if (s == 0)
            {
                r = v;
                g = v;
                b = v;
            }
            else
            {
                r = 0;
                b = 0;
                g = 0;

                if (h == 360)
                    h = 0;
                else
                    h /= 60;

                int i =
                    (int)System.Math.Truncate(h);
                double f = h - i;

                double x = v * (1 - s);
                double y = v * (1 - (s * f));
                double z = v * (1 - (s * (1 - f)));

                switch (i)
                {
                    case 0:
                        {
                            r = v;
                            g = z;
                            b = x;
                            break;
                        }
                    case 1:
                        {
                            r = y;
                            g = v;
                            b = x;
                            break;
                        }
                    case 2:
                        {
                            r = x;
                            g = v;
                            b = z;
                            break;
                        }
                    case 3:
                        {
                            r = x;
                            g = y;
                            b = v;
                            break;
                        }
                    case 4:
                        {
                            r = z;
                            g = x;
                            b = v;
                            break;
                        }
                    default:
                        {
                            r = v;
                            g = x;
                            b = y;
                            break;
                        }
                }
            }
            return System.Windows.Media.Color.FromArgb(0xFF, (byte)System.Math.Round(r * 255), (byte)System.Math.Round(g * 255), (byte)System.Math.Round(b * 255));
        }

        /// <summary>
        /// Generates the HSV spectrum.
        /// </summary>
        /// <returns>Returns the HSV spectrum.</returns>
        public static List<System.Windows.Media.Color> GenerateHsvSpectrum()
        {
            List<System.Windows.Media.Color> rgbSpec = new List<System.Windows.Media.Color>();
            int oneSixtith = 360 / 6;
            for (int i = 0; i < 360; i += oneSixtith)
            {
                rgbSpec.Add(ColorUtilities.ConvertHsvToRgb(
                    i,
                    1.0,
                    1.0));
            }

            rgbSpec.Add(ColorUtilities.ConvertHsvToRgb(0, 1.0, 1.0));

            return rgbSpec;
        }
    }
}
