/*
 * Supplies a shared set of GDI+ fonts for drawing, all built from one family name that is picked
 * from the current UI language. The static constructor builds every font once and then subscribes
 * to AppSettings.PropertyChanged, so a change of Language rebuilds the set. UpdateFonts skips the
 * rebuild when the newly picked family equals the one stored in defaultFontFamily. Every font is
 * made through CreateFont, which logs a warning and retries with the system caption font's family
 * if construction throws. Callers read the properties directly and get the instances made by the
 * latest rebuild.
 */
using System;
using System.Drawing;

namespace Zenvitor.LightEditorPro
{
    internal static class DrawingFonts
    {
        private static log4net.ILog log = log4net.LogManager.GetLogger(typeof(DrawingFonts));

        /// <summary>
        /// Holds the family name used by the last rebuild; it stays empty until UpdateFonts first
        /// stores a name.
        /// </summary>
        private static string defaultFontFamily = "";

        public static string DefaultFontFamily
        {
            get
            {
                // While no rebuild has stored a name yet, this falls back to the system caption
                // font's family name.
                return ! string.IsNullOrEmpty(defaultFontFamily) ? defaultFontFamily : SystemFonts.CaptionFont.FontFamily.Name;
            }
        }

        /// <summary>
        /// The number in a property name is not its point size: UpdateFonts builds Font12 at 9
        /// points, for example, and Font32 at 24 points.
        /// </summary>
        public static Font Font11 { get; private set; }
        public static Font Font12 { get; private set; }
        public static Font Font12Bold { get; private set; }
        public static Font Font12Italic { get; private set; }
        public static Font Font12Underline { get; private set; }
        public static Font Font13 { get; private set; }
        public static Font Font13Bold { get; private set; }
        public static Font Font14 { get; private set; }
        public static Font Font14Italic { get; private set; }
        public static Font Font14Underline { get; private set; }
        public static Font Font14Bold { get; private set; }
        public static Font Font15 { get; private set; }
        public static Font Font15Bold { get; private set; }
        public static Font Font16 { get; private set; }
        public static Font Font16Bold { get; private set; }
        public static Font Font17Bold { get; private set; }
        public static Font Font18 { get; private set; }
        public static Font Font18Bold { get; private set; }
        public static Font Font20 { get; private set; }
        public static Font Font20Bold { get; private set; }
        public static Font Font22Bold { get; private set; }
        public static Font Font24 { get; private set; }
        public static Font Font24Bold { get; private set; }
        public static Font Font30 { get; private set; }
        public static Font Font32 { get; private set; }

        /// <summary>
        /// These use GraphicsUnit.Pixel, so unlike the point-based fonts above, the number in each
        /// name is the size passed in, e.g. FixedFont12 is 12 pixels.
        /// </summary>
        public static Font FixedFont11 { get; private set; }
        public static Font FixedFont12 { get; private set; }
        public static Font FixedFont13 { get; private set; }

        /// <summary>
        /// Both Chinese settings share one family, Japanese has its own, and any other value gets
        /// the default branch; a null Language also falls to default. MediaFonts.GetFontFamilyName
        /// repeats the same mapping.
        /// </summary>
        public static string GetFontFamilyName()
        {
            switch(AppSettings.Language)
            {
                case "ChineseSimplified":
                case "ChineseTraditional":
                    return "Microsoft Yahei";
                case "Japanese":
                    return "Meiryo";
                default:
                    return "Arial";
            }
        }
        
        static DrawingFonts()
        {
            // The fonts are built before the handler is attached, so every property is set before
            // any Language change can trigger a rebuild.
            UpdateFonts();

            AppSettings.PropertyChanged += (sender, e) =>
            {
                // Every property change other than Language is ignored.
                if (e.PropertyName == nameof(AppSettings.Language))
                {
                    UpdateFonts();
                }
            };
        }

        private static void UpdateFonts()
        {
            var familyName = GetFontFamilyName();
            
            // A Language change that maps to the same family, such as ChineseSimplified to
            // ChineseTraditional, returns here and keeps the existing font instances.
            if(!string.IsNullOrEmpty(defaultFontFamily) && defaultFontFamily == familyName)
            {
                return;
            }

            // The name is stored before any font is created, so DefaultFontFamily reports it even
            // if some CreateFont calls below fall back to the caption family.
            defaultFontFamily = familyName;

            Font11 = CreateFont(familyName, 8f, FontStyle.Regular, GraphicsUnit.Point);
            Font12 = CreateFont(familyName, 9f, FontStyle.Regular, GraphicsUnit.Point);
            Font12Bold = CreateFont(familyName, 9f, FontStyle.Bold, GraphicsUnit.Point);
            Font12Italic = CreateFont(familyName, 9f, FontStyle.Italic, GraphicsUnit.Point);
            Font12Underline = CreateFont(familyName, 9f, FontStyle.Underline, GraphicsUnit.Point);
            Font13 = CreateFont(familyName, 10f, FontStyle.Regular, GraphicsUnit.Point);
            Font13Bold = CreateFont(familyName, 10f, FontStyle.Bold, GraphicsUnit.Point);
            Font14 = CreateFont(familyName, 10.5f, FontStyle.Regular, GraphicsUnit.Point);
            Font14Italic = CreateFont(familyName, 10.5f, FontStyle.Italic, GraphicsUnit.Point);
            Font14Underline = CreateFont(familyName, 10.5f, FontStyle.Underline, GraphicsUnit.Point);
            Font14Bold = CreateFont(familyName, 10.5f, FontStyle.Bold, GraphicsUnit.Point);
            Font15 = CreateFont(familyName, 11.25f, FontStyle.Regular, GraphicsUnit.Point);
            Font15Bold = CreateFont(familyName, 11.25f, FontStyle.Bold, GraphicsUnit.Point);
            Font16 = CreateFont(familyName, 12f, FontStyle.Regular, GraphicsUnit.Point);
            Font16Bold = CreateFont(familyName, 12f, FontStyle.Bold, GraphicsUnit.Point);
            Font17Bold = CreateFont(familyName, 12.75f, FontStyle.Bold, GraphicsUnit.Point);
            Font18 = CreateFont(familyName, 13.5f, FontStyle.Regular, GraphicsUnit.Point);
            Font18Bold = CreateFont(familyName, 13.5f, FontStyle.Bold, GraphicsUnit.Point);
            Font20 = CreateFont(familyName, 15f, FontStyle.Regular, GraphicsUnit.Point);
            Font20Bold = CreateFont(familyName, 15f, FontStyle.Bold, GraphicsUnit.Point);
            Font22Bold = CreateFont(familyName, 16f, FontStyle.Bold, GraphicsUnit.Point);
            Font24 = CreateFont(familyName, 18f, FontStyle.Regular, GraphicsUnit.Point);
            Font24Bold = CreateFont(familyName, 18f, FontStyle.Bold, GraphicsUnit.Point);
            Font30 = CreateFont(familyName, 22.5f, FontStyle.Regular, GraphicsUnit.Point);
            Font32 = CreateFont(familyName, 24f, FontStyle.Regular, GraphicsUnit.Point);
            
            FixedFont11 = CreateFont(familyName, 11f, FontStyle.Regular, GraphicsUnit.Pixel);
            FixedFont12 = CreateFont(familyName, 12f, FontStyle.Regular, GraphicsUnit.Pixel);
            FixedFont13 = CreateFont(familyName, 13f, FontStyle.Regular, GraphicsUnit.Pixel);
        }

        /// <summary>
        /// On failure it logs the family, size, style, unit and exception message, then builds the
        /// font with the same size, style and unit from the system caption font's family; an
        /// exception from that second construction is not caught here.
        /// </summary>
        private static Font CreateFont(string familyName, float size, FontStyle style, GraphicsUnit unit)
        {
            try
            {
                return new Font(familyName, size, style, unit);
            }
            catch (Exception ex)
            {
                log.WarnFormat("Failed to create font, {0}, {1}, {2}, {3}, {4}.", familyName, size, style.ToString(), unit.ToString(), ex.Message);
            }

            return new Font(SystemFonts.CaptionFont.FontFamily, size, style, unit);
        }
    }
}
