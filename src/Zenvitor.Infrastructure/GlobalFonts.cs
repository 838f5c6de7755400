/*
 * Builds one shared set of fonts in the family of the system caption font, so UI code can pick a
 * size and style by field name. The number in each name is the pixel height at 96 DPI. The point
 * size passed in is that number times 0.75: Font12 is 9 pt, and 9 × 96 / 72 = 12 px. Fields ending
 * in Fixed give the size directly in pixels with GraphicsUnit.Pixel, so their pixel size stays the
 * same whatever the system DPI is.
 */
using System.Drawing;

using Font = System.Drawing.Font;
using FontFamily = System.Drawing.FontFamily;


namespace Zenvitor.Infrastructure
{
    public static class GlobalFonts
    {
        /// <summary>
        /// Static initializers run in text order, so this field must stay above every font that
        /// reads it; if it were moved below them, they would be built from null.
        /// </summary>
        public static readonly FontFamily DefaultFontFamily = SystemFonts.CaptionFont.FontFamily;

        /// <summary>
        /// Each font here is one instance shared by all callers, so disposing it makes it unusable
        /// everywhere. Point units make these scale with system DPI: Font12's 9 pt is 12 px at 96
        /// DPI but 18 px at 144 DPI.
        /// </summary>
        public static readonly Font Font6 = new Font(DefaultFontFamily, 4.5f);
        public static readonly Font Font9 = new Font(DefaultFontFamily, 6.75f);
        public static readonly Font Font11 = new Font(DefaultFontFamily, 8.25f);

        public static readonly Font Font12 = new Font(DefaultFontFamily, 9f);
        public static readonly Font Font12Bold = new Font(DefaultFontFamily, 9f, FontStyle.Bold);
        public static readonly Font Font12Italic = new Font(DefaultFontFamily, 9f, FontStyle.Italic);

        public static readonly Font Font13 = new Font(DefaultFontFamily, 9.75f);
        public static readonly Font Font13Bold = new Font(DefaultFontFamily, 9.75f, FontStyle.Bold);

        public static readonly Font Font14 = new Font(DefaultFontFamily, 10.5f);
        public static readonly Font Font14Bold = new Font(DefaultFontFamily, 10.5f, FontStyle.Bold);

        public static readonly Font Font16 = new Font(DefaultFontFamily, 12f);
        public static readonly Font Font16Bold = new Font(DefaultFontFamily, 12f, FontStyle.Bold);

        public static readonly Font Font17 = new Font(DefaultFontFamily, 12.75f);

        public static readonly Font Font18 = new Font(DefaultFontFamily, 13.5f);
        public static readonly Font Font18Bold = new Font(DefaultFontFamily, 13.5f, FontStyle.Bold);

        public static readonly Font Font20Bold = new Font(DefaultFontFamily, 15f, FontStyle.Bold);

        public static readonly Font Font24Bold = new Font(DefaultFontFamily, 18f, FontStyle.Bold);

        public static readonly Font Font26 = new Font(DefaultFontFamily, 19.5f);
        public static readonly Font Font26Bold = new Font(DefaultFontFamily, 19.5f, FontStyle.Bold);

        public static readonly Font Font28Italic = new Font(DefaultFontFamily, 21f, FontStyle.Italic);

        public static readonly Font Font32Bold = new Font(DefaultFontFamily, 24f, FontStyle.Bold);

        public static readonly Font Font72 = new Font(DefaultFontFamily, 54f);

        // 不随系统 Dpi 变化
        public static readonly Font Font11Fixed = new Font(DefaultFontFamily, 11, GraphicsUnit.Pixel);
        public static readonly Font Font12Fixed = new Font(DefaultFontFamily, 12, GraphicsUnit.Pixel);
        public static readonly Font Font12BoldFixed = new Font(DefaultFontFamily, 12, FontStyle.Bold, GraphicsUnit.Pixel);
        public static readonly Font Font16BoldFixed = new Font(DefaultFontFamily, 16, FontStyle.Bold, GraphicsUnit.Pixel);
        public static readonly Font Font17BoldFixed = new Font(DefaultFontFamily, 17, FontStyle.Bold, GraphicsUnit.Pixel);
        public static readonly Font Font28ItalicFixed = new Font(DefaultFontFamily, 28, FontStyle.Italic, GraphicsUnit.Pixel);
    }
}
