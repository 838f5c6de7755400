using System.Linq;
using Zenvitor.Utils.WinAPI;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    /// <summary>
    /// One hotkey: its name, the text shown for it, its keys as "Ctrl+Alt+Shift+Key" ("None" for
    /// none) and its handler. The options page edits the modifiers and MainKey.
    /// </summary>
    class HotkeyInfo : NotifyPropertyChangedObject
    {
        /// <summary>The keys a hotkey can end with, named as System.Windows.Forms.Keys.</summary>
        public static readonly string[] MainKeys = new[] { "None" }
            .Concat(Enumerable.Range(1, 12).Select(i => "F" + i))
            .Concat(Enumerable.Range('A', 26).Select(c => ((char)c).ToString()))
            .Concat(Enumerable.Range(0, 10).Select(i => "D" + i))
            .ToArray();

        public HotkeyInfo(string name, string showingText, string allKeys, HotKeyHandler handler = null)
        {
            Name = name;
            ShowingText = showingText;
            this.allKeys = allKeys;
            Handler = handler;
        }

        public string Name { get; }
        public string ShowingText { get; }
        public HotKeyHandler Handler { get; }

        private string allKeys;
        public string AllKeys
        {
            get { return allKeys; }
            set
            {
                if (Set(ref allKeys, value))
                {
                    RaisePropertyChanged(nameof(IsAlt));
                    RaisePropertyChanged(nameof(IsCtrl));
                    RaisePropertyChanged(nameof(IsShift));
                    RaisePropertyChanged(nameof(MainKey));
                }
            }
        }

        public bool IsCtrl
        {
            get { return HasModifier("Ctrl"); }
            set { Compose(value, IsAlt, IsShift, MainKey); }
        }

        public bool IsAlt
        {
            get { return HasModifier("Alt"); }
            set { Compose(IsCtrl, value, IsShift, MainKey); }
        }

        public bool IsShift
        {
            get { return HasModifier("Shift"); }
            set { Compose(IsCtrl, IsAlt, value, MainKey); }
        }

        /// <summary>The key after the last '+', "None" when there is none.</summary>
        public string MainKey
        {
            get { return string.IsNullOrEmpty(allKeys) ? "None" : allKeys.Split('+').Last().Trim(); }
            set { Compose(IsCtrl, IsAlt, IsShift, value); }
        }

        private bool HasModifier(string modifier)
        {
            return !string.IsNullOrEmpty(allKeys) && allKeys.Split('+').Take(allKeys.Split('+').Length - 1).Any(k => k.Trim() == modifier);
        }

        private void Compose(bool ctrl, bool alt, bool shift, string mainKey)
        {
            if (string.IsNullOrEmpty(mainKey) || mainKey == "None")
            {
                AllKeys = "None";
                return;
            }
            AllKeys = (ctrl ? "Ctrl+" : "") + (alt ? "Alt+" : "") + (shift ? "Shift+" : "") + mainKey;
        }
    }
}
