/*
 * Resolves a localization key, taken from the second binding value, into display text. The static
 * sets choose the route. Direct tags become product names, and special tags get composed text such
 * as a label followed by its current hotkey. Keys in innerTags are localized and then have their
 * placeholders replaced, and any other key goes straight to Localization.Get. values[0] is never
 * read, but a change in it still makes WPF call Convert again, so settings and language are read
 * afresh.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Data;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;

namespace Zenvitor.ScreenRecorderPro3.Converters
{
    class LangTextLocalizationMultiConverter:IMultiValueConverter
    {
        /// <summary>
        /// Keys that GetDirectTagValue maps to a product name.
        /// </summary>
        private static HashSet<string> directTags = new HashSet<string>();
        /// <summary>
        /// Keys whose text GetSpecialTagValue builds.
        /// </summary>
        private static HashSet<string> specialTags = new HashSet<string>();

        /// <summary>
        /// Maps a key to the placeholders that must be substituted into its localized text.
        /// </summary>
        private static Dictionary<string, List<string>> innerTags = new Dictionary<string, List<string>>();

        /// <summary>
        /// Filled once, before first use. If a key were in several sets, Convert would take the
        /// first route: direct, then special, then inner.
        /// </summary>
        static LangTextLocalizationMultiConverter()
        {
            directTags.Add("[*DormemexEdit*]");
            directTags.Add("[*DormemexMirror*]");
            specialTags.Add("RecZoom-Ex");
            specialTags.Add("Message-Ex");
            specialTags.Add("TakeScreenshot-Ex");


            innerTags.Add("OpenMainWindow",new List<string>()
            {
                "[#AppName#]"
            });
            innerTags.Add("RecordedVia", new List<string>
            {
                 "[#AppName#]",
                 "[#HomePage#]",
            });
            specialTags.Add("SpotLight-Ex");
            specialTags.Add("Painting-Ex");

            specialTags.Add("RecordingHistory-Ex");
        }

        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // ElementAtOrDefault stops a null array, or one with fewer than two values, from
            // throwing. Both cases give a null tag and so an empty string.
            var tag = System.Convert.ToString(values?.ElementAtOrDefault(1));
            if (string.IsNullOrEmpty(tag)) return "";
            try
            {
                if (directTags.Contains(tag)) return GetDirectTagValue(tag);

                if (specialTags.Contains(tag)) return GetSpecialTagValue(tag);

                if (!innerTags.ContainsKey(tag)) return Localization.Localization.Get(tag);

                var tags = innerTags[tag];
                var result = Localization.Localization.Get(tag);
                // Each placeholder is replaced in turn. For RecordedVia, any [#AppName#] and
                // [#HomePage#] in the localized text become App.Name and Urls.HomePage.
                foreach (var t in tags) result = result.Replace(t, GetInnerTagValue(t));

                return result;
            }
            catch
            {
                
            }
            // Reached only after an exception, e.g. from a lookup. The key wrapped as #key# shows
            // in the UI in place of the text.
            return "#"+tag+"#";
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }

        private static string GetDirectTagValue(string tag)
        {
            switch (tag)
            {
                case "[*DormemexEdit*]":
                    return ProductHelper.GetProductName(Zenvitor.CommUtilities.Native.Common.enumProductID.Edit);
                case "[*DormemexMirror*]":
                    return ProductHelper.GetProductName(Zenvitor.CommUtilities.Native.Common.enumProductID.Android);
                default:
                    // Unknown tags come back unchanged; Convert only passes keys found in
                    // directTags.
                    return tag;
            }
        }

        private static string GetSpecialTagValue(string tag)
        {
            switch (tag)
            {
                case "RecordingHistory-Ex":
                    // Prefixes one space to the localized RecordingHistory text.
                    return " "+Localization.Localization.Get("RecordingHistory");
                case "SpotLight-Ex":
                    {
                        var hk = AppSettings.HotkeySpotLight;
                        // A hotkey that is null, empty or the literal None leaves the bare label.
                        // Otherwise, e.g. with F9, the result is the localized SpotLight text
                        // followed by " (F9)".
                        if (!string.IsNullOrEmpty(hk) && hk != "None") return Localization.Localization.Get("SpotLight") + " (" + hk + ")";
                        return Localization.Localization.Get("SpotLight");

                    }
                case "Painting-Ex":
                    {
                        var hk = AppSettings.HotkeyRecEdit;
                        // Same pattern, but the lookup key is HotkeyRecEdit, not the tag's stem
                        // Painting.
                        if (!string.IsNullOrEmpty(hk) && hk != "None") return Localization.Localization.Get("HotkeyRecEdit") + " (" + hk + ")";
                        return Localization.Localization.Get("HotkeyRecEdit");
                    }

                case "RecZoom-Ex":
                    {
                        var hk = AppSettings.HotkeyRecZoom;
                        // The label for this tag comes from the localized key RecZoom1.
                        if (!string.IsNullOrEmpty(hk) && hk != "None") return Localization.Localization.Get("RecZoom1") + " (" + hk + ")";
                        return Localization.Localization.Get("RecZoom1");
                    }
                case "TakeScreenshot-Ex":
                    {
                        var hk = AppSettings.HotkeyScreenshot;
                        if (!string.IsNullOrEmpty(hk) && hk != "None") return Localization.Localization.Get("TakeScreenshot") + " (" + hk + ")";
                        return Localization.Localization.Get("TakeScreenshot");
                    }
                case "Message-Ex":
                    {
                        // Simplified Chinese gets a fixed literal in place of the localized
                        // Message entry.
                        if (AppSettings.Language == "ChineseSimplified")
                        {
                            return "用户交流";
                        }
                        else
                        {
                            return Localization.Localization.Get("Message");
                        }
                    }
                default:
                    return tag;
            }
        }

        private static string GetInnerTagValue(string tag)
        {
            switch (tag)
            {
                case "[#AppName#]":
                    return App.Name;
                case "[#HomePage#]":
                    return Urls.HomePage;
                default:
                    return tag;
            }
        }
    }
}
