/*
 * Keeps a table of named hotkeys as text such as "Ctrl+S", stores it in the "HotKey" section of an
 * INI file in the user's app-data folder, and converts WPF key events into the same text.
 * LoadConfig only replaces values for names already in HotKeys, so defaults have to be put in the
 * dictionary before it runs. KeysStr produces the event text, OtherKey rewrites such text for
 * display with arrows, brackets and localized words, and KeyOperate compares an event's text with
 * the stored values.
 */
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Properties;
using Zenvitor.LightEditorPro.ViewModels;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Input;

namespace Zenvitor.LightEditorPro.Helpers
{
    public static class KeyHelper
    {
        /// <summary>
        /// Path fixed when the class is first used, under AppSettings.UserAppDataPath.
        /// </summary>
        private static readonly string HotKeyConfig = Path.Combine(AppSettings.UserAppDataPath, "HotKeyConfig.ini");
        /// <summary>
        /// Maps each hotkey name, which is also its INI key, to key text such as "Ctrl+S".
        /// </summary>
        public static Dictionary<string, string> HotKeys { get; set; } = new Dictionary<string, string>();

        private static MainWindowViewModel mainVM
        {

            get { return ViewModelLocator.Instance.Main; }
        }

        public static void LoadConfig()
        {
            Ini iniConifg = new Ini(HotKeyConfig);
            string hotKeyValue = "";
            // Keys are copied to a list first because the loop writes into the same dictionary it
            // would otherwise enumerate; a name not already in HotKeys is never read from the
            // file.
            HotKeys.Keys.ToList().ForEach(key =>
            {
                // The null default lets a missing entry keep the current value; a saved "None" is
                // read back as "None", not "".
                hotKeyValue = iniConifg.Get("HotKey", key, null);
                if (hotKeyValue != null)
                {
                    HotKeys[key] = hotKeyValue;
                }
            });
        }

        public static void SaveConfig()
        {
            Ini iniConifg = new Ini(HotKeyConfig);
            foreach (var item in HotKeys)
            {
                // An empty value is written as "None", the same text KeysStr gives when there is
                // no usable key.
                iniConifg.Write("HotKey", item.Key, item.Value == "" ? "None" : item.Value);
            }
        }

        public static string KeysStr(this KeyEventArgs args)
        {
            string keys = "";
            string key = "";
            string[] disableKeys = new string[] { "Ctrl", "Shift", "Alt" };
            // Modifiers are compared with ==, so only a single modifier on its own yields a
            // prefix; Ctrl+Shift+S gives just "S".
            if (args.KeyboardDevice.Modifiers == ModifierKeys.Control)
            {
                keys = "Ctrl";
            }
            else if (args.KeyboardDevice.Modifiers == ModifierKeys.Shift)
            {
                keys = "Shift";
            }
            else if (args.KeyboardDevice.Modifiers == ModifierKeys.Alt)
            {
                keys = "Alt";
            }
            // A modifier pressed on its own sets key to its name, which the disableKeys check then
            // turns into "None".
            if (args.Key == Key.LeftCtrl || args.Key == Key.RightCtrl)
            {
                key = "Ctrl";
            }
            else if (args.Key == Key.LeftShift || args.Key == Key.RightShift)
            {
                key = "Shift";
            }
            else if (args.Key == Key.LeftAlt || args.Key == Key.RightAlt)
            {
                key = "Alt";
            }
            else
            {
                key = args.Key.ToString();
                // Key.PageDown and Key.Next share one value and ToString gives "Next", so it is
                // renamed here.
                if (key =="Next")
                {
                    key = "PageDown";
                }
                switch (key)
                {
                    // These become "None"; with no modifier that is the result, but with one, e.g.
                    // Ctrl+Back, the result is "Ctrl+None".
                    case "Back":
                    case "ImeProcessed":
                        key = "None";
                        break;
                }
            }
            if (disableKeys.Contains(key))
            {
                return "None";
            }
            if (String.IsNullOrEmpty(key))
            {
                return "None";
            }
            if (String.IsNullOrEmpty(keys))
            {
                return key;
            }
            // E.g. Ctrl held while pressing S gives "Ctrl+S".
            return string.Format("{0}+{1}", keys, key);
        }

        /// <summary>
        /// Only the first matching rule applies, in this order, so "Ctrl+Left" becomes "Ctrl+←"
        /// while "PageUp" and "PageDown" stay as they are; a null key throws.
        /// </summary>
        public static string OtherKey(this string key)
        {
            string content = key;
            if (key.Contains("Left"))
            {
               content = key.Replace("Left", "←");
            }
            else if (key.Contains("Right"))
            {
               content = key.Replace("Right", "→");
            }
            else if (key.Contains("Up") && !key.Contains("PageUp"))
            {
                content = key.Replace("Up", "↑");
            }
            else if (key.Contains("Down") && !key.Contains("PageDown"))
            {
                content = key.Replace("Down", "↓");
            }
            else if (key.Contains("Oem6"))
            {
                content = key.Replace("Oem6", "]");
            }
            else if (key.Contains("OemOpenBrackets"))
            {
                content = key.Replace("OemOpenBrackets", "[");
            }
            else if (key.Contains("Enter"))
            {
                content = key.Replace("Enter", Localization.Localization.Get("Enter"));
            }
            else if (key.Contains("Space"))
            {
                content = key.Replace("Space", Localization.Localization.Get("Background"));
            }
            else if (key.Contains("None") || key =="")
            {
                content = Localization.Localization.Get("Non");
            }
            return content;
        }

        public static void KeyOperate(this KeyEventArgs args)
        {
            var keys = KeysStr(args);
            if (String.IsNullOrEmpty(keys) || keys =="None")
            {
                return;
            }
            // Matching is on exact text; if several names share it, FirstOrDefault takes the first
            // in the dictionary's enumeration order.
            if (HotKeys.Values.Contains(keys))
            {
                var key = HotKeys.FirstOrDefault(x => x.Value == keys).Key;
            }
        }
    }
}
