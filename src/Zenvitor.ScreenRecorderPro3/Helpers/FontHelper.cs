/*
 * Chooses a font size so that a text fits a target area. CalcSuitableFont measures the text once
 * at a 12-pixel base font to get its aspect ratio, then works out the widest width the area and
 * the ratio limits allow. A binary search over candidate sizes then finds the size whose measured
 * width comes close to that width. All measuring uses a Graphics taken from a scratch bitmap the
 * size of the area.
 */
using System;
using System.Drawing;
using System.Linq;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class FontHelper
    {
        /// <summary>
        /// Upper bound on the target text width, whatever the size of the area.
        /// </summary>
        static readonly float maxWidth = 800;

        /// <summary>
        /// 计算合适的字体大小
        /// </summary>
        /// <param name="text"></param>
        /// <param name="areaSize"></param>
        /// <param name="xratio"></param>
        /// <param name="yratio"></param>
        /// <param name="expectWidth"></param>
        /// <param name="preferedFontFamily"></param>
        /// <returns></returns>
        public static Font CalcSuitableFont(string text, Size areaSize, float xratio, float yratio, string preferedFontFamily, out float expectWidth)
        {
            expectWidth = 0;
            Font font = GetDefaultFont(preferedFontFamily);
            // Empty text or a zero-sized area returns the base font without measuring, with
            // expectWidth left at 0.
            if (string.IsNullOrEmpty(text) || areaSize.Width == 0 || areaSize.Height == 0)
                return font;
            // Ratios below 1 are raised to 1 so the text is never allowed to exceed the area.
            if (xratio < 1)
                xratio = 1;
            if (yratio < 1)
                yratio = 1;
            using (Bitmap bitmap = new Bitmap(areaSize.Width, areaSize.Height))
            {
                using (Graphics graphics = Graphics.FromImage(bitmap))
                {
                    //计算单位字体的大小
                    var size = graphics.MeasureString(text, font);
                    //计算预期宽度
                    var xmax = areaSize.Width / xratio;
                    // This is the width the text would have if its height filled Height / yratio
                    // at the measured aspect ratio. Example: area 1920x1080, xratio 4, yratio 8
                    // and base text 60x15 give xmax 480 and ymax 135 / 0.25 = 540, so expectWidth
                    // = min(800, 480, 540) = 480.
                    var ymax = areaSize.Height / yratio / (size.Height / size.Width);
                    expectWidth = Math.Min(maxWidth, Math.Min(xmax, ymax));
                    // The returned font is built with the same constructor as the search
                    // candidates, so its measured width matches the size that was found.
                    return new Font(font.FontFamily, graphics.GetNearestFontSize(font.FontFamily, expectWidth, text));
                }
            }
        }

        private static Font GetDefaultFont(string preferedFontFamily)
        {
            // If constructing the preferred font throws, the system default font is used instead.
            if (string.IsNullOrEmpty(preferedFontFamily))
            {
                return SystemFonts.DefaultFont;
            }
            try
            {
                return new Font(preferedFontFamily, 12, FontStyle.Regular, GraphicsUnit.Pixel);
            }
            catch
            {
                return SystemFonts.DefaultFont;
            }
        }

        /// <summary>
        /// 获取最接近预期宽度的字号
        /// </summary>
        /// <param name="graphics"></param>
        /// <param name="fontFamily"></param>
        /// <param name="expectWidth"></param>
        /// <param name="text"></param>
        /// <param name="precision"></param>
        /// <param name="minSize"></param>
        /// <param name="maxSize"></param>
        /// <returns></returns>
        static float GetNearestFontSize(this Graphics graphics, FontFamily fontFamily, float expectWidth, string text,
          float precision = 30f, float minSize = 1f, float maxSize = 1000f)
        {
            // Searches on width only, since height 0 skips the height pass. The default precision
            // of 30 gives a step of 1, so the candidates are 1, 2 … 999, and a width within 30 of
            // the target ends the search.
            return GetNearestFontSize(graphics, fontFamily, new SizeF(expectWidth, 0), text, null, precision, minSize, maxSize);
        }

        /// <summary>
        /// 采用二分法获取最接近预期尺寸的字体的尺寸
        /// </summary>
        /// <param name="graphics"></param>
        /// <param name="fontFamily"></param>
        /// <param name="expectSize"></param>
        /// <param name="text"></param>
        /// <param name="stringFormat"></param>
        /// <param name="precision"></param>
        /// <param name="minSize">最小size</param>
        /// <param name="maxSize">最大size</param>
        /// <param name="preferBigger">同时defined height和width时，更偏向大的size</param>
        /// <returns></returns>
        public static float GetNearestFontSize(this Graphics graphics, FontFamily fontFamily, SizeF expectSize, string text,
            StringFormat stringFormat = null,
            float precision = 0.1f, float minSize = 1f, float maxSize = 1000f, bool preferBigger = true)
        {
            if (graphics == null)
                throw new ArgumentNullException("graphics");
            if (fontFamily == null)
                throw new ArgumentNullException("fontFamily");
            if (text == null)
                throw new ArgumentNullException("text");
            if (minSize < 0)
                minSize = 0;
            // This clamp guarantees maxSize > minSize, so the candidate array has at least one
            // entry and the indexing below is valid.
            if (maxSize <= minSize)
                maxSize = minSize + 1;
            // 计算步长, 生成候选字号序列, 使用二分法计算
            float step = precision / 30;
            // Since step = precision / 30, the default precision of 0.1 gives a step of about
            // 0.0033, which builds roughly 300,000 candidate sizes between 1 and 1000.
            var fsArray = Enumerable.Range(0, Convert.ToInt32(Math.Ceiling((maxSize - minSize) / step))).Select(i => i * step + minSize).ToArray();
            float w = 0, h = 0;
            if (expectSize.Width > 0)
            {
                int start = fsArray.GetLowerBound(0);
                int end = fsArray.GetUpperBound(0);
                int middle = start;
                // The search assumes measured width grows with font size. It stops when a
                // measurement is within precision of the target or when the range closes. middle
                // then holds the last size measured, which can sit one step to either side of the
                // closest fit.
                while (start <= end)
                {
                    middle = (start + end) / 2;
                    using (Font font = new Font(fontFamily, fsArray[middle]))
                    {
                        SizeF fontSize = graphics.MeasureString(text, font, PointF.Empty, stringFormat);
                        if (Math.Abs(fontSize.Width - expectSize.Width) < precision)
                            break;
                        if (fontSize.Width > expectSize.Width)
                        {
                            end = middle - 1;
                        }
                        else if (fontSize.Width < expectSize.Width)
                        {
                            start = middle + 1;
                        }
                    }
                }
                w = fsArray[middle];
            }

            // The same search runs on measured height, and only when the expected height is
            // positive.
            if (expectSize.Height > 0)
            {
                int start = fsArray.GetLowerBound(0);
                int end = fsArray.GetUpperBound(0);
                int middle = start;
                while (start <= end)
                {
                    middle = (start + end) / 2;
                    using (Font font = new Font(fontFamily, fsArray[middle]))
                    {
                        SizeF fontSize = graphics.MeasureString(text, font, PointF.Empty, stringFormat);
                        if (Math.Abs(fontSize.Height - expectSize.Height) < precision)
                            break;
                        if (fontSize.Height > expectSize.Height)
                        {
                            end = middle - 1;
                        }
                        else if (fontSize.Height < expectSize.Height)
                        {
                            start = middle + 1;
                        }
                    }
                }
                h = fsArray[middle];
            }
            // If only one pass gave a positive result, that result is used as is; if both did,
            // preferBigger picks the larger. When neither target is positive, wh is 0 and 9 is
            // returned.
            float wh = w <= 0 ? h : (h <= 0 ? w : (preferBigger ? Math.Max(w, h) : Math.Min(w, h)));
            if (wh > 0)
                return wh;

            return 9.0f;
        }
    }
}
