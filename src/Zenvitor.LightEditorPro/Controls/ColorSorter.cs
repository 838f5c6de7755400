using System;

namespace Zenvitor.LightEditorPro.Controls
{
    /// <summary>
    /// Sorting by hue, saturation, brightness respectively.
    /// </summary>
    internal class ColorSorter : System.Collections.IComparer
    {
        /// <summary>
        /// Sorting by hue, saturation, brightness respectively.
        /// </summary>
        /// <param name="firstItem">A ColorItem to compare with secondItem</param>
        /// <param name="secondItem">A ColorItem to compare with firstItem</param>
        /// <returns>The result of comparing which is larger, 0 means equal, 1 means firstItem larger than, -1 means firstItem smaller than.</returns>
        public int Compare(object firstItem, object secondItem)
        {
            if (firstItem == null || secondItem == null)
            {
                return -1;
            }

            // Collect two color into values.
            var itemA = (ColorItem)firstItem;
            var itemB = (ColorItem)secondItem;

            if (!itemA.Color.HasValue || !itemA.Color.HasValue || !itemB.Color.HasValue)
            {
                return -1;
            }

            var colorA = System.Drawing.Color.FromArgb(
                itemA.Color.Value.A,
                itemA.Color.Value.R,
                itemA.Color.Value.G,
                itemA.Color.Value.B);
            var colorB = System.Drawing.Color.FromArgb(
                itemB.Color.Value.A,
                itemB.Color.Value.R,
                itemB.Color.Value.G,
                itemB.Color.Value.B);

            // Compare hue.
            var hue_colorA = System.Math.Round(colorA.GetHue(), 3);
            var hue_colorB = System.Math.Round(colorB.GetHue(), 3);
            if (hue_colorA > hue_colorB)
            {
                return 1;
            }
            else if (hue_colorA < hue_colorB)
            {
                return -1;
            }
            else
            {
                // Compare saturation.
                var saturation_colorA = System.Math.Round(colorA.GetSaturation(), 3);
                var saturation_colorB = System.Math.Round(colorB.GetSaturation(), 3);
                if (saturation_colorA > saturation_colorB)
                {
                    return 1;
                }
                else if (saturation_colorA < saturation_colorB)
                {
                    return -1;
                }
                else
                {
                    // Compare brightness.
                    var brightness_colorA = System.Math.Round(colorA.GetBrightness(), 3);
                    var brightness_colorB = System.Math.Round(colorB.GetBrightness(), 3);
                    if (brightness_colorA > brightness_colorB)
                    {
                        return 1;
                    }
                    else if (brightness_colorA < brightness_colorB)
                    {
                        return -1;
                    }
                    else
                    {
                        // Colors are the same.
                        return 0;
                    }
                }
            }
        }
    }
}
