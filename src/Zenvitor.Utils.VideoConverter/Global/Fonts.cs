/*
 * Builds one shared set of GDI+ fonts from the system caption font family, with point-sized and
 * pixel-sized variants. Every field is created once, the first time the class is used, and the
 * same instances are then handed to every caller. Because the fonts are shared, a caller that
 * disposes one breaks it for all other users.
 */
using System.Drawing;

namespace Zenvitor.Utils.VideoConverter.Global
{
    /// <summary>
    ///     Some commonly used fonts in the system.
    /// </summary>
    public static class Fonts
    {
        /// <summary>
        /// The caption font is read once, when the type is initialized, and only its family is
        /// kept. The sizes and styles come from the constructors below. A later change to the
        /// system font setting is not picked up, because the fields are readonly.
        /// </summary>
        public static readonly FontFamily DefaultFontFamily = SystemFonts.CaptionFont.FontFamily;
           
        /// <summary>
        /// These constructors have no unit argument, so GDI+ treats the size as points. The number
        /// in each name times 0.75 gives its point size: for example, Font6 is 6 × 0.75 = 4.5 pt.
        /// At 96 DPI a point is 96/72 pixels, so 4.5 pt draws about 6 px tall.
        /// </summary>
        public static readonly Font Font6 = new Font(DefaultFontFamily, 4.50f);
        public static readonly Font Font7 = new Font(DefaultFontFamily, 5.25f);
        public static readonly Font Font8 = new Font(DefaultFontFamily, 6.00f);
        public static readonly Font Font9 = new Font(DefaultFontFamily, 6.75f);
        public static readonly Font Font10 = new Font(DefaultFontFamily, 7.50f);
        public static readonly Font Font11 = new Font(DefaultFontFamily, 8.25f);

        /// <summary>
        /// Font12 is 12 × 0.75 = 9 pt. A new size added to this group should keep the same 0.75
        /// ratio so that its name matches the others.
        /// </summary>
        public static readonly Font Font12 = new Font(DefaultFontFamily, 9.00f);
        /// <summary>
        /// Each bold or italic variant repeats the size of its plain sibling exactly and changes
        /// only the style.
        /// </summary>
        public static readonly Font Font12Bold = new Font(DefaultFontFamily, 9.00f, FontStyle.Bold);
        public static readonly Font Font12Italic = new Font(DefaultFontFamily, 9.00f, FontStyle.Italic);

        public static readonly Font Font13 = new Font(DefaultFontFamily, 9.75f);
        public static readonly Font Font13Bold = new Font(DefaultFontFamily, 9.75f, FontStyle.Bold);

        public static readonly Font Font14 = new Font(DefaultFontFamily, 10.50f);
        public static readonly Font Font14Bold = new Font(DefaultFontFamily, 10.50f, FontStyle.Bold);

        public static readonly Font Font15 = new Font(DefaultFontFamily, 11.25f);
        public static readonly Font Font15Bold = new Font(DefaultFontFamily, 11.25f, FontStyle.Bold);

        public static readonly Font Font16 = new Font(DefaultFontFamily, 12.00f);
        public static readonly Font Font16Bold = new Font(DefaultFontFamily, 12.00f, FontStyle.Bold);

        public static readonly Font Font17 = new Font(DefaultFontFamily, 12.75f);
        public static readonly Font Font17Bold = new Font(DefaultFontFamily, 12.75f, FontStyle.Bold);

        public static readonly Font Font18 = new Font(DefaultFontFamily, 13.50f);
        public static readonly Font Font18Bold = new Font(DefaultFontFamily, 13.50f, FontStyle.Bold);

        /// <summary>
        /// From here on the names skip some numbers, such as 19, 21 to 23 and 25, so only the sizes
        /// listed exist. Font20 is 20 × 0.75 = 15 pt.
        /// </summary>
        public static readonly Font Font20 = new Font(DefaultFontFamily, 15.00f);
        public static readonly Font Font20Bold = new Font(DefaultFontFamily, 15.00f, FontStyle.Bold);

        public static readonly Font Font24 = new Font(DefaultFontFamily, 18.00f);
        public static readonly Font Font24Bold = new Font(DefaultFontFamily, 18.00f, FontStyle.Bold);

        public static readonly Font Font26 = new Font(DefaultFontFamily, 19.50f);
        public static readonly Font Font26Bold = new Font(DefaultFontFamily, 19.50f, FontStyle.Bold);

        public static readonly Font Font28 = new Font(DefaultFontFamily, 21.00f);
        public static readonly Font Font28Bold = new Font(DefaultFontFamily, 21.00f, FontStyle.Bold);
        public static readonly Font Font28Italic = new Font(DefaultFontFamily, 21.00f, FontStyle.Italic);

        public static readonly Font Font32 = new Font(DefaultFontFamily, 24.00f);
        public static readonly Font Font32Bold = new Font(DefaultFontFamily, 24.00f, FontStyle.Bold);

        /// <summary>
        /// Font72 is 72 × 0.75 = 54 pt, the largest font here.
        /// </summary>
        public static readonly Font Font72 = new Font(DefaultFontFamily, 54.00f);
        public static readonly Font Font72Bold = new Font(DefaultFontFamily, 54.00f, FontStyle.Bold);

        /// <summary>
        /// GraphicsUnit.Pixel makes the size a literal pixel count, so these fonts keep the same
        /// pixel height at any DPI. The point-sized fonts above scale with DPI instead. Font10Fixed
        /// at 10 px matches Font10 at 7.5 pt only at 96 DPI.
        /// </summary>
        public static readonly Font Font10Fixed = new Font(DefaultFontFamily, 10f, GraphicsUnit.Pixel);
        public static readonly Font Font10BoldFixed = new Font(DefaultFontFamily, 10f, FontStyle.Bold, GraphicsUnit.Pixel);

        public static readonly Font Font11Fixed = new Font(DefaultFontFamily, 11f, GraphicsUnit.Pixel);
        public static readonly Font Font11BoldFixed = new Font(DefaultFontFamily, 11f, FontStyle.Bold, GraphicsUnit.Pixel);

        public static readonly Font Font12Fixed = new Font(DefaultFontFamily, 12f, GraphicsUnit.Pixel);
        public static readonly Font Font12BoldFixed = new Font(DefaultFontFamily, 12f, FontStyle.Bold, GraphicsUnit.Pixel);

        public static readonly Font Font16Fixed = new Font(DefaultFontFamily, 16f, GraphicsUnit.Pixel);
        public static readonly Font Font16BoldFixed = new Font(DefaultFontFamily, 16f, FontStyle.Bold, GraphicsUnit.Pixel);

        public static readonly Font Font17Fixed = new Font(DefaultFontFamily, 17f, GraphicsUnit.Pixel);
        public static readonly Font Font17BoldFixed = new Font(DefaultFontFamily, 17f, FontStyle.Bold, GraphicsUnit.Pixel);

        public static readonly Font Font18Fixed = new Font(DefaultFontFamily, 18f, GraphicsUnit.Pixel);
        public static readonly Font Font18BoldFixed = new Font(DefaultFontFamily, 18f, FontStyle.Bold, GraphicsUnit.Pixel);
          
        public static readonly Font Font28Fixed = new Font(DefaultFontFamily, 28f, GraphicsUnit.Pixel);
        public static readonly Font Font28BoldFixed = new Font(DefaultFontFamily, 28f, FontStyle.Bold, GraphicsUnit.Pixel);
        /// <summary>
        /// Italic is available only for the 28-pixel size in this pixel-sized group. Among the
        /// point-sized fonts, only Font12 and Font28 have an italic variant.
        /// </summary>
        public static readonly Font Font28ItalicFixed = new Font(DefaultFontFamily, 28f, FontStyle.Italic, GraphicsUnit.Pixel);
    }
}
