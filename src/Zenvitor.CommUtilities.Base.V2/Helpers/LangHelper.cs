/*
 * Maps between two-letter language codes, the fixed English language names used as identifiers,
 * and regional URL suffixes. GetAutoLanguage takes the code from the current thread's culture and
 * resolves it through GetLangName; GetLangName resolves a code through its switch, or a longer
 * name through GetCorrectLangName, which checks it against a fixed list. GetLangCode goes the
 * other way, from a name to one code. Several languages have two accepted codes, and GetLangCodes
 * returns the whole alias group. Anything unrecognised falls back to "English" or "en".
 */
using System.Threading;

namespace Zenvitor.CommUtilities.Base.V2.Helpers
{
    public class LangHelper
    {
        /// <summary>
        /// Get auto lanuage name
        /// </summary>
        public static string GetAutoLanguage()
        {
            string cultureName = Thread.CurrentThread.CurrentCulture.Name;
            if (string.IsNullOrEmpty(cultureName))
            {
                // An empty name is the invariant culture, which falls back to English.
                return "English";
            }
            // Only the two-letter language part is used, so "pt-BR" maps through "pt"; Chinese for
            // Taiwan maps through "tw", the code of Traditional Chinese.
            return GetLangName(cultureName == "zh-TW" ? "tw" : cultureName.Substring(0, 2));
        }

        /// <summary>
        /// Get lang name
        /// </summary>
        public static string GetLangName(string langCode)
        {
            if (string.IsNullOrEmpty(langCode))
            {
                // A full name such as "French" comes back, so the length check below sends it on
                // to GetCorrectLangName.
                langCode = GetAutoLanguage();
            }

            // The length is checked before Trim, so " fr " with spaces (four characters) goes to
            // GetCorrectLangName and ends as "English".
            if (langCode.Length > 2)
            {
                return GetCorrectLangName(langCode);
            }

            langCode = langCode.ToLower().Trim();
            switch (langCode)
            {
                case "fr":
                    return "French";
                case "de":
                    return "German";
                case "it":
                    return "Italian";
                case "es":
                    return "Spanish";
                case "pt":
                case "br":
                    return "PortugueseBrazil";
                case "nl":
                    return "Dutch";
                case "jp":
                case "ja":
                    return "Japanese";
                // "hk" is grouped with the Simplified Chinese codes, not with "tw".
                case "hk":
                case "zh":
                case "cn":
                    return "ChineseSimplified";
                case "tw":
                    return "ChineseTraditional";
                case "cz":
                case "cs":
                    return "Czech";
                case "dk":
                case "da":
                    return "Danish";
                case "fi":
                    return "Finnish";
                case "gr":
                case "el":
                    return "Greek";
                case "hu":
                    return "Hungarian";
                case "no":
                    return "Norwegian";
                case "pl":
                    return "Polish";
                case "se":
                case "sv":
                    return "Swedish";
                case "tr":
                    return "Turkish";
                case "sl":
                    return "Slovenian";
                case "ru":
                    return "Russian";
                // "en" and any other code not listed fall back here, as do codes longer or shorter
                // than expected after trimming.
                default:
                    return "English";
            }
        }

        /// <summary>
        /// Get correct lang name
        /// </summary>
        internal static string GetCorrectLangName(string langName)
        {
            // These aliases are rewritten before the lookup. "Nederlands" becomes "Dutch", the
            // same alias that GetLangCode accepts.
            if (langName == "Portuguese")
            {
                langName = "PortugueseBrazil";
            }
            if (langName == "Nederlands")
            {
                langName = "Dutch";
            }

            string[] strArray = {"ChineseSimplified", "ChineseTraditional", "Czech", "Danish", "Dutch", "English", "Finnish", "French", "German", "Greek", "Hungarian", "Italian", "Japanese", "Norwegian", "Polish", "PortugueseBrazil", "Spanish", "Swedish", "Turkish", "Slovenian", "Russian"};
            foreach (string langStr in strArray)
            {
                // The match ignores case, but the name is returned with the caller's casing, so
                // "french" returns "french", not "French".
                if (langStr.ToLower() == langName.ToLower())
                {
                    return langName;
                }
            }
            // Unknown names, including "Chinese" and "Deutsch", which GetLangCode accepts, resolve
            // to "English" here.
            return "English";
        }

        internal static string SplicingUrlByCode(string url, string langCode)
        {
            string suffix = "";
            // The code is matched as given, with no lowercasing or trimming, so "FR" falls to the
            // default.
            switch (langCode)
            {
                case "en":
                    suffix = ".com";
                    break;
                case "fr":
                    suffix = ".fr";
                    break;
                case "de":
                    suffix = ".de";
                    break;
                case "it":
                    suffix = ".it";
                    break;
                case "es":
                    suffix = ".es";
                    break;
                case "pt":
                case "br":
                    // For example, a URL whose host ends in ".com" ends in ".com.br" for "pt" or
                    // "br".
                    suffix = ".com.br";
                    break;
                case "nl":
                    suffix = ".nl";
                    break;
                case "jp":
                case "ja":
                    suffix = ".jp";
                    break;
                case "hk":
                case "zh":
                case "cn":
                    suffix = ".cn";
                    break;
                case "tw":
                    suffix = ".tw";
                    break;
                case "cz":
                case "cs":
                    suffix = ".cz";
                    break;
                case "dk":
                case "da":
                    suffix = ".dk";
                    break;
                case "fi":
                    suffix = ".fi";
                    break;
                case "gr":
                case "el":
                    suffix = ".gr";
                    break;
                case "hu":
                    suffix = ".hu";
                    break;
                case "no":
                    // Norwegian and Turkish keep ".com" but append a suffix to the name in front
                    // of it, so "name.com" becomes "name-no.com".
                    suffix = "-no.com";
                    break;
                case "pl":
                    suffix = ".pl";
                    break;
                case "se":
                case "sv":
                    suffix = ".se";
                    break;
                case "tr":
                    suffix = "-tr.com";
                    break;
                // "sl", "ru" and every other unlisted code keep ".com", so the URL comes back
                // unchanged.
                default:
                    suffix = ".com";
                    break;
            }

            // Replace changes every ".com" in the string, not only the one in the host, and a URL
            // with no ".com" is returned as is.
            return url.Replace(".com", suffix);
        }

        /// <summary>
        /// Get lang code
        /// </summary>
        public static string GetLangCode(string LangName)
        {
            // Any two-character input is taken to be a code already and is only lowercased,
            // without checking that it is known.
            if (LangName.Length == 2)
            {
                return LangName.ToLower();
            }

            // The names are matched with case, unlike GetCorrectLangName; "french" falls to "en".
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
                case "Dutch":
                case "Nederlands":
                    return "nl";
                case "Janpanese":
                case "Japanese":
                    return "jp";
                case "ChineseSimplified":
                case "Chinese":
                    return "zh";
                case "ChineseTraditional":
                    return "tw";
                case "Czech":
                    return "cz";
                case "Danish":
                    // Danish gives "da" while Czech gives "cz"; GetLangName accepts both forms of
                    // each, so GetLangName(GetLangCode(name)) gives back the name.
                    return "da";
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
                default:
                    return "en";
            }
        }

        /// <summary>
        /// Returns every code in the same alias group as the given one, for example "cs" gives {
        /// "cz", "cs" }. The match is case-sensitive, and a code with no alias, such as "tw" or
        /// "fr", comes back as a one-element array holding the input.
        /// </summary>
        public static string[] GetLangCodes(string LangCode)
        {
            switch (LangCode)
            {
                case "jp":
                case "ja":
                    return new string[] { "jp", "ja" };
                case "hk":
                case "zh":
                case "cn":
                    return new string[] { "hk", "zh", "cn" };
                case "cz":
                case "cs":
                    return new string[] { "cz", "cs" };
                case "dk":
                case "da":
                    return new string[] { "dk", "da" };
                case "gr":
                case "el":
                    return new string[] { "gr", "el" };
                case "se":
                case "sv":
                    return new string[] { "se", "sv" };
                case "pt":
                case "br":
                    return new string[] { "pt", "br" };
                default:
                    return new string[] { LangCode };
            }
        }
    }
}
