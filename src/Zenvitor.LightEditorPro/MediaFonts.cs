/*
 * Provides a WPF FontFamily picked from the UI language, created on first read and cached. Unlike
 * DrawingFonts it does not listen for language changes, so the family stays as first computed. An
 * empty name, or a failed construction, falls back to the system caption font family.
 */
using System.Windows.Media;

namespace Zenvitor.LightEditorPro
{
    internal static class MediaFonts
    {
        /// <summary>
        /// Null until FontFamilyDefault is first read.
        /// </summary>
        private static FontFamily fontFamilyDefault;

        public static FontFamily FontFamilyDefault
        {
            get
            {
                if(fontFamilyDefault == null)
                {
                    fontFamilyDefault = CreateFontFamily(GetFontFamilyName());
                }

                return fontFamilyDefault;
            }
        }

        private static FontFamily CreateFontFamily(string fontFamilyName)
        {
            try
            {
                // An empty name skips construction and takes the caption-family fallback below, as
                // does any exception.
                if(!string.IsNullOrEmpty(fontFamilyName))
                {
                    return new FontFamily(fontFamilyName);
                }
            }
            catch { }

            
            return System.Windows.SystemFonts.CaptionFontFamily;
        }

        private static string GetFontFamilyName()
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
    }
}
