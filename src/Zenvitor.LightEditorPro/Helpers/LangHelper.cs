/*
 * Turns a language code into a localization key and returns the localized text for that key.
 */
using System;
using Zenvitor.LightEditorPro.Localization;


namespace Zenvitor.LightEditorPro.Helpers
{
    public static class LangHelper
    {
        public static string GetConvertName(string lang)
        {
            // "origin" and "" map to convertSource, and other codes become convert plus the
            // upper-cased code, so "fr" gives convertFR; a null code reaches the default branch,
            // where ToUpper throws.
            switch (lang)
            {
                case "origin":
                case "":
                    lang = "convertSource";
                    break;
                case "cn":
                    lang = "convertZH";
                    break;
                case "en":
                    lang = "convertEN";
                    break;
                default:
                    lang = "convert" + lang.ToUpper();
                    break;
            }

            return Localization.Localization.Get(lang);
        }
    }
}
