using System;

namespace Zenvitor.Utils.WinAPI
{
    /// <summary>
    /// Callback of SetWindowsHookEx. wParam is the message id for the low level hooks.
    /// </summary>
    public delegate int HookProc(int nCode, Int32 wParam, IntPtr lParam);

    /// <summary>
    /// Called when a registered hot key is pressed.
    /// </summary>
    public delegate void HotKeyHandler();

    /// <summary>
    /// Callback of EnumChildWindows; a non-zero result continues the enumeration.
    /// </summary>
    public delegate int EnumWindowsProc(IntPtr hWnd, int lParam);
}
