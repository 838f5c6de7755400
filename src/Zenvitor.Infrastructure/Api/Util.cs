using System;
using System.Runtime.InteropServices;

using System.ComponentModel;

namespace Zenvitor.Infrastructure.Api
{
    /// <summary>
    /// Faster Marhsal.StringLength alternative
    /// </summary>
    public static class Util
    {
        [DllImport("kernel32.dll", CharSet = CharSet.Auto)]
        static extern int lstrlen(String s);

        public static int GetPInvokeStringLength(this string s)
        {
            if (s == null)
                return 0;

            // Two-byte default chars map one-to-one to native units, so Length is exact.
            if (Marshal.SystemDefaultCharSize == 2) // Unicode default
                return s.Length;

            // Avoids a native call for the empty string.
            if (s.Length == 0)
                return 0;

            // Slow path for strings with embedded nulls
            // Embedded null will result in truncated string length.
            if (s.IndexOf((Char)0) > -1)
                return GetEmbeddedNullStringLengthAnsi(s);

            // lstrlen stops at the first null, which is why embedded nulls take the path above.
            return lstrlen(s);
        }

        // recursive so the lengths of the null-separated parts are summed
        static int GetEmbeddedNullStringLengthAnsi(this string s)
        {
            int nullCharIndex = s.IndexOf((char)0);
            // For "ab\0c" with single-byte chars this gives 2 + 1 + 1 = 4; the +1 counts each
            // null.
            if (nullCharIndex > -1)
                return GetPInvokeStringLength(s.Substring(0, nullCharIndex)) + GetEmbeddedNullStringLengthAnsi(s.Substring(nullCharIndex + 1)) + 1;
            return GetPInvokeStringLength(s);
        }

        public static void RestoreIconsAndTray()
        {
            try
            {
                // Windows 7 needs this to restore the desktop icons after being minimized.
                // From the comments at
                //    http://superuser.com/questions/205084/windows-7-shortcut-issue
                // Note that DO NOT USE LISTBOX, it takes a long long time to find listbox window handle.
                var wHandle = NativeMethods.FindWindow("Progman", "Program Manager");
                // The list view is first sought under Progman; the loop below only runs when that
                // chain fails.
                if (wHandle != IntPtr.Zero)
                {
                    wHandle = NativeMethods.FindWindowEx(wHandle, IntPtr.Zero, "SHELLDLL_DefView", null);
                    if (wHandle != IntPtr.Zero)
                    {
                        wHandle = NativeMethods.FindWindowEx(wHandle, IntPtr.Zero, "SysListView32", null);
                    }
                }

                var preWHandle = IntPtr.Zero;
                // Walks each top-level WorkerW in turn, ending when a list view is found or none
                // remain.
                while (wHandle == IntPtr.Zero)
                {
                    preWHandle = NativeMethods.FindWindowEx(IntPtr.Zero, preWHandle, "WorkerW", null);
                    if (preWHandle == IntPtr.Zero)
                        break;

                    wHandle = NativeMethods.FindWindowEx(preWHandle, IntPtr.Zero, "SHELLDLL_DefView", null);
                    if (wHandle != IntPtr.Zero)
                    {
                        wHandle = NativeMethods.FindWindowEx(wHandle, IntPtr.Zero, "SysListView32", null);
                    }
                }

                if (wHandle != IntPtr.Zero)
                {
                    NativeMethods.ShowWindow(wHandle, NativeMethods.ShowWindowCommands.Restore);
                }
            }
            catch { }

            //after restoring the icons, the taskbar is not restored
            //we should restore it either
            try
            {
                // This has its own try, so a failure on the icons still lets the taskbar be
                // restored.
                var hw = NativeMethods.FindWindow("Shell_TrayWnd", null);
                if (hw != IntPtr.Zero)
                    NativeMethods.ShowWindow(hw, NativeMethods.ShowWindowCommands.Restore);
            }
            catch { }
        }

        /// <summary>
        /// converts command line to string[] array
        /// </summary>
        public static string[] CommandLineToArgv(string cmdLine)
        {
            var ptrsToArgs = IntPtr.Zero;
            try
            {
                int argCount;
                ptrsToArgs = NativeMethods.CommandLineToArgv(cmdLine, out argCount);
                // A zero result means failure; Win32Exception picks up the last Win32 error.
                if (ptrsToArgs == IntPtr.Zero)
                    throw new Win32Exception();

                var returnArgs = new string[argCount];
                for (int ii = 0; ii < argCount; ii++)
                {
                    // The result is an array of pointers, so the offset steps by 4 or 8 bytes.
                    var currPtr = Marshal.ReadIntPtr(ptrsToArgs, ii * Marshal.SizeOf(typeof(IntPtr)));
                    returnArgs[ii] = Marshal.PtrToStringUni(currPtr);
                }
                return returnArgs;
            }
            finally
            {
                // Runs even if reading fails; the strings are already copied to managed memory.
                NativeMethods.LocalFree(ptrsToArgs);
            }
        }
    }
}
