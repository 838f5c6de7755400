/*
 * Win32 P/Invoke declarations for the shell app bar API, window-message registration and window
 * handles, plus a GetWindowRect overload that returns a System.Drawing.Rectangle.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;

// ReSharper disable InconsistentNaming
namespace Zenvitor.ScreenRecorderPro3.Wrapper
{
    public class APIWrapper
    {
        /// <summary>
        /// Sends an app bar message such as New or Remove with the given APPBARDATA; what the
        /// return value means depends on the message.
        /// </summary>
        [DllImport("SHELL32", CallingConvention = CallingConvention.StdCall)]
        public static extern uint SHAppBarMessage(int dwMessage, ref APPBARDATA pData);

        /// <summary>
        /// Returns the same message id for the same string in every process, and 0 on failure.
        /// </summary>
        [DllImport("User32.dll", CharSet = CharSet.Auto)]
        public static extern int RegisterWindowMessage(string msg);

        [System.Runtime.InteropServices.DllImport("user32.dll", CharSet = System.Runtime.InteropServices.CharSet.Auto)]
        public static extern IntPtr GetShellWindow();

        [System.Runtime.InteropServices.DllImport("user32.dll", CharSet = System.Runtime.InteropServices.CharSet.Auto)]
        public static extern IntPtr GetDesktopWindow();

        [System.Runtime.InteropServices.DllImport("user32.dll", CharSet = System.Runtime.InteropServices.CharSet.Auto)]
        public static extern IntPtr GetForegroundWindow();

        /// <summary>
        /// Returns the id of the thread that created the window and writes its process id to ID.
        /// </summary>
        [DllImport("User32.dll", CharSet = CharSet.Auto)]
        public static extern int GetWindowThreadProcessId(IntPtr hwnd, out int ID);

        [System.Runtime.InteropServices.DllImport("user32.dll", CharSet = System.Runtime.InteropServices.CharSet.Auto)]
        public static extern bool SetForegroundWindow(IntPtr hWnd);

        [System.Runtime.InteropServices.DllImport("user32.dll", CharSet = System.Runtime.InteropServices.CharSet.Auto)]
        public static extern int GetWindowRect(IntPtr hwnd, out RECT lpRect);

        /// <summary>
        /// Converts edge coordinates into an origin plus a size: left 10, top 20, right 110, bottom
        /// 70 gives a rectangle at (10, 20) that is 100 wide and 50 high. The native call's return
        /// value is not checked.
        /// </summary>
        public static Rectangle GetWindowRect(IntPtr hwnd)
        {
            RECT rect = new RECT();
            GetWindowRect(hwnd, out rect);
            return new Rectangle(rect.left, rect.top, rect.right - rect.left, rect.bottom - rect.top);
        }

        /// <summary>SHAppBarMessage's messages (ABM_NEW, ABM_REMOVE).</summary>
        public enum AppBarMessages
        {
            New = 0,
            Remove = 1,
        }

        /// <summary>The notifications an app bar gets through its callback message (ABN_FULLSCREENAPP).</summary>
        public enum AppBarNotifications
        {
            FullScreenApp = 2,
        }


    }
}
