using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using Zenvitor.Utils.WinAPI;
using log4net;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    /// <summary>
    /// Registers global hotkeys on a window and, as an alternative, a low-level keyboard hook.
    /// </summary>
    static class HotkeyManager
    {
        #region const define

        public const int WH_KEYBOARD_LL = 13;

        #endregion

        private static IntPtr hotkeyHwnd = IntPtr.Zero;
        /// <summary>
        /// Ids only grow and are never reset, so each registration gets a new id, even after
        /// UnRegisterHotkeys.
        /// </summary>
        private static int hotKeyCounter = 1;

        private static List<string> failedKeys = new List<string>();
        private static bool HasFailedKeys
        {
            get { return failedKeys.Count > 0; }
        }

        private static Dictionary<int, HotKeyHandler> keyHandlers = new Dictionary<int, HotKeyHandler>();

        private static ILog log = LogManager.GetLogger(typeof(HotkeyManager));

        #region Hotkeys
        /// <summary>
        /// Wraps each failed key in quotes with one key per line, e.g. "\" Ctrl+F9 \"".
        /// </summary>
        public static string GetFailedKeyNames()
        {
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < failedKeys.Count; i++)
            {
                sb.Append("\" ");
                sb.Append(failedKeys[i]);
                sb.Append(" \"");
                if (i != failedKeys.Count - 1)
                {
                    sb.Append("\n");
                }
            }

            return sb.ToString();
        }

        /// <summary>
        /// Keys that are empty or "None" are skipped; keys that fail to register are collected for
        /// GetFailedKeyNames.
        /// </summary>
        public static bool RegisterHotkeys(IntPtr hwnd, List<HotkeyInfo> hotkeyInfoList)
        {
            hotkeyHwnd = hwnd;
            failedKeys.Clear();
            bool allOk = true;
            foreach (var keyInfo in hotkeyInfoList)
            {
                if (string.IsNullOrEmpty(keyInfo.AllKeys) || keyInfo.AllKeys == "None")
                {
                    continue;
                }

                try
                {
                    if (!RegisterHotKey(GetHotkeyModifiersFromString(keyInfo.AllKeys), GetHotkeyFromString(keyInfo.AllKeys), keyInfo.Handler))
                    {
                        failedKeys.Add(keyInfo.AllKeys);
                        allOk = false;
                    }
                }
                catch (System.Exception e)
                {
                    log.ErrorFormat("Failed while regis hotkey, {0}, {1}.", keyInfo.AllKeys, e.Message);
                }
            }

            return allOk;
        }

        /// <summary>
        /// Registers the key with no modifiers, whatever modifiers its string holds.
        /// </summary>
        public static bool RegisterHotkey(HotkeyInfo keyInfo)
        {
            bool allOk = true;
            try
            {
                if (!RegisterHotKey(Keys.None, GetHotkeyFromString(keyInfo.AllKeys), keyInfo.Handler))
                {
                    allOk = false;
                    log.ErrorFormat("Failed while regis hotkey, {0}, {1}.", keyInfo.AllKeys);
                }
            }
            catch (System.Exception e)
            {
                log.ErrorFormat("Failed while regis hotkey, {0}, {1}.", keyInfo.AllKeys, e.Message);
            }

            return allOk;
        }

        public static void UnRegisterHotkeys()
        {
            try
            {
                foreach (KeyValuePair<int, HotKeyHandler> pair in keyHandlers)
                {
                    User32.UnregisterHotKey(hotkeyHwnd, pair.Key);
                }
            }
            catch (System.Exception we)
            {
                log.ErrorFormat("Failed while unregister hotkey, " + we.Message);
            }
            keyHandlers.Clear();
            hotkeyHwnd = IntPtr.Zero;
        }

        /// <summary>
        /// Returns true for every WM_HOTKEY, even one whose id has no handler, so the message
        /// counts as handled.
        /// </summary>
        public static bool HandleMessages(int msg, IntPtr wParam)
        {
            if (msg == 0x0312) // WM_HOTKEY
            {
                lock (keyHandlers)
                {
                    int key = wParam.ToInt32();
                    if (keyHandlers.ContainsKey(key) && keyHandlers[key] != null)
                    {
                        keyHandlers[key].Invoke();
                    }
                }
                return true;
            }

            return false;
        }

        /// <summary>
        /// Matching is by substring without case, so any name holding "win", "alt", "ctrl" or
        /// "shift" adds that modifier.
        /// </summary>
        public static Keys GetHotkeyModifiersFromString(string modifiersString)
        {
            Keys keys = Keys.None;
            if (!string.IsNullOrEmpty(modifiersString))
            {
                if (modifiersString.ToLower().Contains("alt")) { keys |= Keys.Alt; }
                if (modifiersString.ToLower().Contains("ctrl")) { keys |= Keys.Control; }
                if (modifiersString.ToLower().Contains("shift")) { keys |= Keys.Shift; }
                if (modifiersString.ToLower().Contains("win")) { keys |= Keys.LWin; }
            }
            return keys;
        }

        /// <summary>
        /// Takes the text after the last '+', e.g. "Ctrl + F9" gives F9; a name Enum.Parse rejects
        /// gives Keys.None.
        /// </summary>
        public static Keys GetHotkeyFromString(string hotkey)
        {
            Keys keys = Keys.None;
            if (!string.IsNullOrEmpty(hotkey))
            {
                if (hotkey.LastIndexOf('+') > 0)
                {
                    hotkey = hotkey.Remove(0, hotkey.LastIndexOf('+') + 1).Trim();
                }

                try
                {
                    keys = (Keys)Enum.Parse(typeof(Keys), hotkey);
                }
                catch (System.Exception e)
                {
                    log.ErrorFormat("Failed to parse hotkey, {0}, {1}.", hotkey, e.Message);
                    keys = Keys.None;
                }
            }

            return keys;
        }

        /// <summary>
        /// Make this hotkey global for all windows and insert it to the global Hotkeys-Collection
        /// </summary>
        /// <param name="modifierKeyCode">The Modifiers-Flag which are needed for this Shortcut</param>
        /// <param name="virtualKeyCode">A valid Key-code (see http://msdn2.microsoft.com/en-us/library/ms927178.aspx )</param>
        /// <param name="handler">The handler invoked when the hotkey is pressed</param>
        /// <returns>Whether the hotkey was registered</returns>
        private static bool RegisterHotKey(Keys modifierKeyCode, Keys virtualKeyCode, HotKeyHandler handler)
        {
            // Keys.None means parsing failed, so nothing is registered.
            if (virtualKeyCode == Keys.None)
            {
                return false;
            }

            uint modifiers = 0;

            if ((modifierKeyCode & Keys.Alt) > 0) { modifiers |= (uint)Modifiers.MOD_ALT; }
            if ((modifierKeyCode & Keys.Control) > 0) { modifiers |= (uint)Modifiers.MOD_CONTROL; }
            if ((modifierKeyCode & Keys.Shift) > 0) { modifiers |= (uint)Modifiers.MOD_SHIFT; }
            // Win counts only when it is the sole modifier, since the whole value is compared for
            // equality.
            if (modifierKeyCode == Keys.LWin || modifierKeyCode == Keys.RWin) { modifiers |= (uint)Modifiers.MOD_WIN; }

            // Register the hotkey.
            if (!User32.RegisterHotKey(hotkeyHwnd, hotKeyCounter, modifiers, (uint)virtualKeyCode))
            {
                log.WarnFormat("Couldn't register hotkey modifier {0} virtualKeyCode {1}", modifierKeyCode, virtualKeyCode);
                return false;
            }

            log.DebugFormat("Hotkey registered, window {0}, modifiers {1}, key {2}.", hotkeyHwnd.ToString(), modifiers.ToString(), virtualKeyCode.ToString());

            // The handler is stored under the same id passed to RegisterHotKey, which WM_HOTKEY
            // reports in wParam.
            keyHandlers.Add(hotKeyCounter, handler);

            hotKeyCounter++;

            return true;
        }

        #endregion

        #region Hotkey hook

        private static List<HotkeyInfo> hotkeyInfoList;

        [StructLayout(LayoutKind.Sequential)]
        public class KeyBoardHookStruct
        {
            public int vkCode;
            public int scanCode;
            public int flags;
            public int time;
            public int dwExtraInfo;
        }

        /// <summary>
        /// Held in a static field so the delegate given to native code stays alive for the life of
        /// the hook.
        /// </summary>
        public static HookProc KeyBoardHookProcedure;

        private static int hHook = 0;
        // mask
        private enum Modifiers
        {
            MOD_ALT = 0x1,
            MOD_CONTROL = 0x2,
            MOD_SHIFT = 0x4,
            MOD_WIN = 0x8,
        }

        /// <summary>
        /// Does nothing if a hook already exists, so the first list of hotkeys stays in use.
        /// </summary>
        public static bool HookStart(IntPtr hwnd, List<HotkeyInfo> hotkeyInfoList)
        {
            if (hHook == 0)
            {
                HotkeyManager.hotkeyInfoList = hotkeyInfoList;
                KeyBoardHookProcedure = new HookProc(KeyBoardHookProc);
                IntPtr hInstance = User32.GetModuleHandle(Process.GetCurrentProcess().MainModule.ModuleName);
                hHook = User32.SetWindowsHookEx(WH_KEYBOARD_LL, KeyBoardHookProcedure, hInstance, 0);
                log.Info("UseHotKey Game!" + hInstance.ToString());
                if (hHook == 0)
                {
                    HookClear();
                    return false;
                }
            }

            return true;
        }

        public static void HookClear()
        {
            if (hHook != 0)
            {
                User32.UnhookWindowsHookEx(hHook);
                hHook = 0;
            }
        }

        public static int KeyBoardHookProc(int nCode, Int32 wParam, IntPtr lParam)
        {
            // 0x0101 is WM_KEYUP; all other key messages are checked, so a held key can fire the
            // handler again.
            if ((nCode >= 0) && wParam != 0x0101)
            {
                KeyBoardHookStruct vKeyInfo = (KeyBoardHookStruct)Marshal.PtrToStructure(lParam, typeof(KeyBoardHookStruct));
                if (hotkeyInfoList != null)
                {
                    foreach (var hotkeyInfo in hotkeyInfoList)
                    {
                        if (hotkeyInfo.AllKeys == "None")
                        {
                            continue;
                        }
                        // These values are the Keys.Alt, Keys.Control and Keys.Shift flags; the
                        // current modifiers must match exactly, so an extra modifier blocks the
                        // match.
                        int modifierKeyCode = 0;
                        modifierKeyCode = hotkeyInfo.IsAlt ? modifierKeyCode + 0x040000 : modifierKeyCode;
                        modifierKeyCode = hotkeyInfo.IsCtrl ? modifierKeyCode + 0x020000 : modifierKeyCode;
                        modifierKeyCode = hotkeyInfo.IsShift ? modifierKeyCode + 0x010000 : modifierKeyCode;
                        if (vKeyInfo.vkCode == (int)GetHotkeyFromString(hotkeyInfo.AllKeys)
                            && System.Windows.Forms.Control.ModifierKeys == (Keys)modifierKeyCode)
                        {
                            hotkeyInfo.Handler();
                        }
                    }
                }
            }

            // Always passes the key on, so other apps still get it.
            return User32.CallNextHookEx(hHook, nCode, wParam, lParam);
        }

        #endregion
    }
}
