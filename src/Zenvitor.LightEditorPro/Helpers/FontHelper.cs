/*
 * Picks a font size at which a text fits an area. CalcSuitableFont measures the text once with a
 * base font and turns the area and the text's aspect ratio into a target width. GetNearestFontSize
 * then binary-searches a ladder of candidate sizes, measuring the text at each probe until its
 * width falls within the precision. The search can also target a height and combine the two
 * results.
 */
using System;
using System.Linq;
using System.Drawing;

namespace Zenvitor.LightEditorPro.Helpers
{
    internal static class FontHelper
    {
        /// <summary>
        /// Upper limit for the target width, whatever the area allows.
        /// </summary>
        private static readonly float maxWidth = 800f;

        public static Font CalcSuitableFont(string text, Size areaSize, float xratio, float yratio, string preferedFontFamily, out float expectWidth)
        {
            expectWidth = 0;
            Font f = GetDefaultFont(preferedFontFamily);
            // Empty text or a zero-sized area returns the base font unchanged, with expectWidth
            // left at 0.
            if (string.IsNullOrEmpty(text) || (areaSize.Width == 0) || (areaSize.Height == 0))
                return f;

            // Ratios below 1 are raised to 1, so max1 never exceeds the area width.
            if (xratio < 1)
                xratio = 1;
            if (yratio < 1)
                yratio = 1;

            // The bitmap exists only to obtain a Graphics for MeasureString; both are disposed
            // when the block ends.
            using (Bitmap nouseImg = new Bitmap(areaSize.Width, areaSize.Height))
            using (Graphics nouseGraphics = Graphics.FromImage(nouseImg))
            {
                SizeF originTextSize = nouseGraphics.MeasureString(text, f); 
               
                                
                float max1 = areaSize.Width / xratio;
                // Converts the height budget into a width using the text's height-to-width ratio;
                // for an area of 1000 by 200, both ratios 2 and text measured at 100 by 20, max1
                // is 500 and max2 is 200 / 2 / 0.2 = 500, so expectWidth is min(800, 500) = 500.
                float max2 = areaSize.Height / yratio / (originTextSize.Height / originTextSize.Width);
                expectWidth = Math.Min(maxWidth, Math.Min(max1, max2));

                // The new Font uses the constructor's default unit, points, whereas a preferred
                // base font is built in pixels.
                return new Font(f.FontFamily, GetNearestFontSize(nouseGraphics, f.FontFamily, expectWidth, text));
            }
        }

        private static Font GetDefaultFont(string preferedFontFamily)
        {
            if (string.IsNullOrEmpty(preferedFontFamily))
            {
                return SystemFonts.DefaultFont;
            }

            else
            {
                try
                {
                    // If this constructor throws, the system default font is used instead.
                    return new Font(preferedFontFamily, 12f, FontStyle.Regular, GraphicsUnit.Pixel);
                }
                catch
                {
                    return SystemFonts.DefaultFont;
                }
            }
        }

        private static float GetNearestFontSize(Graphics graphics, FontFamily fontFamily, float expectWidth, string text, float precision = 30f, float minSize = 1, float maxSize = 1000)
        {
            // A height of 0 turns off the height search; with precision 30 the step is 30 / 30 =
            // 1, so the candidates are 1 to 999, and a width within 30 of the target ends the
            // search.
            return GetNearestFontSize(graphics, fontFamily, new SizeF(expectWidth, 0), text, null, precision, minSize, maxSize);
        }

        /// <summary>
        ///     Gets a suitable font size for expect size.
        /// </summary>
        /// <param name="graphics">A Graphics object</param>
        /// <param name="fontFamily">A base FontFamily</param>
        /// <param name="expectSize">A expect size</param>
        /// <param name="text">A text</param>
        /// <param name="stringFormat">A StringFormat</param>
        /// <param name="precision">Precision unit: px</param>
        /// <param name="minSize">Minimum font size: pt</param>
        /// <param name="maxSize">Maximum font size: pt</param>
        /// <param name="preferBigger">If true, this method prefers bigger font size. Otherwise, this method prefers smaller font size.</param>
        /// <returns>font size</returns>
        /// <remarks>
        ///     This API bisects size with the precision unit that you passed.
        ///     The smaller precision unit is, the more memory is consumed.
        /// </remarks>
        public static float GetNearestFontSize(this Graphics graphics, FontFamily fontFamily, SizeF expectSize, string text, StringFormat stringFormat = null, float precision = 0.1f, float minSize = 1, float maxSize = 1000, bool preferBigger = true)
        {
            if (graphics == null) throw new ArgumentNullException("graphics");
            if (fontFamily == null) throw new ArgumentNullException("fontFamily");
            if (text == null) throw new ArgumentNullException("text");
            // A negative minimum is raised to 0, and a maximum not above the minimum becomes
            // minimum plus 1, so the range is never empty.
            if (minSize < 0) minSize = 0;
            if (maxSize <= minSize) maxSize = minSize + 1;

            // Candidates are spaced precision / 30 apart; the default 0.1 gives about 300,000
            // entries for sizes 1 to 1000. Precision must be positive: zero makes the count
            // infinite and Convert.ToInt32 throws, and a negative value makes Enumerable.Range
            // throw.
            var step = precision / 30;
            var fontSizes = Enumerable.Range(0, Convert.ToInt32(Math.Ceiling((maxSize - minSize) / step)))
                                      .Select(i => i * step + minSize)
                                      .ToArray();
            float nearestWidthFromExpect = 0;
            float nearestHeightFromExpect = 0;
            float nearestFontSizeFromExpect;
            if (expectSize.Width > 0)
            {
                // Bisect whole range.
                int lowerBound = fontSizes.GetLowerBound(0); // BinarySearch result
                int upperBound = fontSizes.GetUpperBound(0); // BinarySearch result
                int i = lowerBound;
                // The search assumes that measured width grows with font size, as a binary search
                // over the sorted array requires.
                while (lowerBound <= upperBound)
                {
                    // v: 1 2 3 4 5 6 7
                    //   LB      m     UB
                    // => LB       m  UB
                    //         LB  m  UB
                    //         LBU m
                    //         LBUm
                    i = (lowerBound + upperBound) / 2;
                    using (var font = new Font(fontFamily, fontSizes[i])) 
                    {
                        // Get size.
                        var size = graphics.MeasureString(text, font, PointF.Empty, stringFormat);
                        // Compare with target font size.
                        if (Math.Abs(size.Width - expectSize.Width) < precision)
                        {
                            break;
                        }

                        if (size.Width > expectSize.Width)
                        {
                            upperBound = i - 1;
                        }
                        else if (size.Width < expectSize.Width)
                        {
                            lowerBound = i + 1;
                        }
                    }
                }

                // Without a match inside precision, i is the last index probed, which lies next to
                // the crossing point but need not be the closest size.
                nearestWidthFromExpect = fontSizes[i];
            }

            // The height search mirrors the width search but compares size.Height.
            if (expectSize.Height > 0)
            {
                // Bisect whole range.
                int lowerBound = fontSizes.GetLowerBound(0); // BinarySearch result
                int upperBound = fontSizes.GetUpperBound(0); // BinarySearch result
                int i = lowerBound;
                while (lowerBound <= upperBound)
                {
                    // v: 1 2 3 4 5 6 7
                    //   LB      m     UB
                    // => LB       m  UB
                    //         LB  m  UB
                    //         LBUm 
                    //         LBUm
                    i = (lowerBound + upperBound) / 2;
                    using (var font = new Font(fontFamily, fontSizes[i]))
                    {
                        // Get size.
                        SizeF size = graphics.MeasureString(text, font, PointF.Empty, stringFormat);
                        // Compare with target font size.
                        if (Math.Abs(size.Height - expectSize.Height) < precision)
                        {
                            break;
                        }

                        if (size.Height > expectSize.Height)
                        {
                            upperBound = i - 1;
                        }
                        else if (size.Height < expectSize.Height)
                        {
                            lowerBound = i + 1;
                        }
                    }
                }

                nearestHeightFromExpect = fontSizes[i];
            }

            // A search that did not run leaves its result at 0, so the other result is used; when
            // both ran, preferBigger picks the larger or the smaller.
            nearestFontSizeFromExpect = nearestWidthFromExpect <= 0 ? nearestHeightFromExpect :
                nearestHeightFromExpect <= 0 ? nearestWidthFromExpect :
                preferBigger ? Math.Max(nearestWidthFromExpect, nearestHeightFromExpect) : Math.Min(nearestWidthFromExpect, nearestHeightFromExpect);
            // Size 9 is the fallback when neither dimension gave a positive size, for example when
            // both expected dimensions were zero or negative.
            return nearestFontSizeFromExpect <= 0 ? 9 : nearestFontSizeFromExpect;
        }
    }
}
