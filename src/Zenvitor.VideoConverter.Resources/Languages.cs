using System;
using System.Collections.Generic;

namespace Zenvitor.VideoConverter.Resources
{
    /// <summary>
    /// Interface strings by key. No translations ship with this checkout, so every language
    /// table is empty and a key stands for its own text.
    /// </summary>
    public static class Languages
    {
        private static readonly Dictionary<string, Dictionary<string, string>> Tables = new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase)
        {
            { "English", new Dictionary<string, string>() }
        };

        public static event EventHandler CurrentLanguageChanged;

        public static string CurrentLanguage { get; private set; } = "English";

        /// <summary>
        /// The text of the key in the current language; with fallbackToEnglish the English text
        /// is used where the current language lacks it, and finally the key itself.
        /// </summary>
        public static string Get(string key, bool fallbackToEnglish = true)
        {
            if (string.IsNullOrEmpty(key)) return string.Empty;
            if (Tables.TryGetValue(CurrentLanguage, out var table) && table.TryGetValue(key, out var text)) return text;
            if (fallbackToEnglish && Tables["English"].TryGetValue(key, out text)) return text;
            return key;
        }

        public static void SetLanguage(string languageName)
        {
            var name = string.IsNullOrEmpty(languageName) ? "English" : languageName;
            if (string.Equals(name, CurrentLanguage, StringComparison.OrdinalIgnoreCase)) return;
            CurrentLanguage = name;
            CurrentLanguageChanged?.Invoke(null, EventArgs.Empty);
        }
    }
}
