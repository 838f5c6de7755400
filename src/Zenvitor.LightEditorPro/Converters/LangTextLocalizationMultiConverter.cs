/*
 * Resolves a localization tag, taken from the second bound value, into display text; the first
 * bound value is not read. The static constructor fills three lookup sets once. Direct tags are
 * returned as is, special tags are mapped by GetSpecialTagValue, and inner tags have placeholders
 * in their localized text replaced through GetInnerTagValue. Any other tag goes straight to
 * Localization.Get.
 */
using Zenvitor.LightEditorPro.Localization;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Data;

namespace Zenvitor.LightEditorPro.Converters
{
    class LangTextLocalizationMultiConverter : IMultiValueConverter
    {
        private static HashSet<string> directTags = new HashSet<string>();
        private static HashSet<string> specialTags = new HashSet<string>();

        /// <summary>
        /// Maps a tag to the placeholders that may appear in its localized text.
        /// </summary>
        private static Dictionary<string, List<string>> innerTags = new Dictionary<string, List<string>>();

        static LangTextLocalizationMultiConverter()
        {
            directTags.Add("[*DormemexEdit*]");
            directTags.Add("[*DormemexMirror*]");
            specialTags.Add("RecZoom-Ex");
            specialTags.Add("Message-Ex");
            specialTags.Add("TakeScreenshot-Ex");

            innerTags.Add("OpenMainWindow", new List<string>() { "[#AppName#]"});

            innerTags.Add("RecordedVia", new List<string>() { "[#AppName#]", "[#HomePage#]" });

            specialTags.Add("SpotLight-Ex");

            specialTags.Add("Painting-Ex");
            specialTags.Add("RecordingHistory-Ex");
        }

        

        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // values[1] carries the tag. A null array or fewer than two values gives an empty tag
            // and an empty result.
            var tag = System.Convert.ToString(values?.ElementAtOrDefault(1) ?? "");
            if (string.IsNullOrEmpty(tag))
            {
                return "";
            }

            try
            {
                if (directTags.Contains(tag))
                {
                    return GetDirectTagValue(tag);
                }
                if (specialTags.Contains(tag))
                {
                    return GetSpecialTagValue(tag);
                }

                if (!innerTags.ContainsKey(tag))
                {
                    return Localization.Localization.Get(tag);
                }

                var innerItems = innerTags[tag];
                var val = Localization.Localization.Get(tag);
                // Example: for "OpenMainWindow", each "[#AppName#]" in the localized text becomes
                // App.Name.
                foreach (var item in innerItems)
                {
                    val = val.Replace(item, GetInnerTagValue(item));
                }
                return val;
            }
            catch
            {

            }

            // Reached only when a lookup throws; wrapping the tag in # marks text that could not
            // be resolved.
            return "#"+tag+"#";
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }

        /// <summary>
        /// Both cases only break, so every direct tag comes back unchanged.
        /// </summary>
        private static string GetDirectTagValue(string tag)
        {
            switch (tag)
            {
                case "[*DormemexEdit*]":
                    break;
                case "[*DormemexMirror*]":
                    break;
            }
            return tag;
        }

        /// <summary>
        /// Only RecordingHistory-Ex and Message-Ex get localized text, the former with a leading
        /// space; the other special tags are returned as written.
        /// </summary>
        private static string GetSpecialTagValue(string tag)
        {
            switch (tag)
            {
                case "RecordingHistory-Ex":
                    return " " + Localization.Localization.Get("RecordingHistory");
                case "Message-Ex":
                    return Localization.Localization.Get("Message");
                default:
                    return tag;
            }
        }

        /// <summary>
        /// Only "[#AppName#]" has a value here; "[#HomePage#]" falls to default and stays in the
        /// text as is.
        /// </summary>
        private static string GetInnerTagValue(string tag)
        {
            switch (tag)
            {
                case "[#AppName#]":
                    return App.Name;
                default:
                    return tag;
            }
        }
    }
}
