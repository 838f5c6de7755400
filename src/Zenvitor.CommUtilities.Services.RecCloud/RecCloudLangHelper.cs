/*
 * Turns an English or native language name into a short code and passes through inputs that are
 * already two letters long.
 */
namespace Zenvitor.CommUtilities.Services.RecCloud
{
    /// <summary>
    /// 语言转换工具
    /// </summary>
    public static class RecCloudLangHelper
    {
        /// <summary>
        /// 获取转码后的language
        /// </summary>
        /// <param name="LangName"></param>
        /// <returns></returns>
        public static string GetLangCode(string LangName)
        {
            //只有二位，认定转码过
            if (LangName.Length == 2)
            {
                // Any two-character input is lowercased and returned without checking it against
                // the table, e.g. "FR" gives "fr" and "XX" gives "xx".
                return LangName.ToLower();
            }
            // Matching is exact and case-sensitive, so "french" or "French " falls to the default;
            // a null LangName throws at the Length check before reaching here.
            switch (LangName)
            {
                case "French":
                    return "fr";

                case "German":
                case "Deutsch":
                    return "de";

                case "Italian":
                    return "it";

                case "Spanish":
                    return "es";

                case "PortugueseBrazil":
                case "Portuguese":
                    return "pt";

                case "Nederlands":
                case "Dutch":
                    return "nl";

                // Both spellings listed here map to the same code. The returned codes are this
                // table's own set, e.g. Japanese gives "jp" and Danish gives "dk", not always the
                // ISO 639-1 code.
                case "Janpanese":
                case "Japanese":
                    return "jp";

                case "Chinese":
                case "ChineseSimplified":
                    return "zh";

                case "ChineseTraditional":
                    return "tw";

                case "Czech":
                    return "cz";

                case "Danish":
                    return "dk";

                case "Finnish":
                    return "fi";

                case "Greek":
                    return "gr";

                case "Hungarian":
                    return "hu";

                case "Norwegian":
                    return "no";

                case "Polish":
                    return "pl";

                case "Swedish":
                    return "se";

                case "Turkish":
                    return "tr";

                case "Slovenian":
                    return "sl";

                case "Russian":
                    return "ru";

                case "Korean":
                case "Korea":
                    return "ko";

                case "Arabic":
                    return "ar";

                case "Indonesian":
                    return "id";

                case "Malay":
                    return "ms";

                case "Vietnamese":
                    return "vi";

                // Any name not listed above yields "en".
                default:
                    return "en";
            }
        }
    }
}
