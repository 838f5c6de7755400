using System.Windows.Media;
using Zenvitor.UI.Prompts.Localization;

namespace Zenvitor.UI.Prompts
{
    /// <summary>
    /// Default font family for the prompts' language.
    /// </summary>
    internal static class MediaFonts
    {
        public static FontFamily FontFamilyDefault
        {
            get
            {
                switch (L10N.CurLanguage)
                {
                    case "ChineseSimplified":
                    case "ChineseTraditional":
                        return new FontFamily("Microsoft Yahei");
                    case "Japanese":
                        return new FontFamily("Meiryo");
                    default:
                        return new FontFamily("Arial");
                }
            }
        }
    }
}
