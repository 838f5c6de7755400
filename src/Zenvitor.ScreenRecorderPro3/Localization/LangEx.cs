/*
 * Looks up localized strings by key. A null or empty key gives an empty string, and until
 * LangInitialized is set the key comes back wrapped in '#' marks.
 */
using Zenvitor.CommUtilities.Native;

namespace Zenvitor.ScreenRecorderPro3.Localization
{
    class LangEx
    {
        public static bool LangInitialized { get; set; }

        public static string Get(string key)
        {
            if (string.IsNullOrEmpty(key))
            {
                return "";
            }

            if (!LangInitialized)
            {
                return "#" + key + "#";
            }

            return Lang.Get(key, false, true);
        }
    }
}
