/*
 * Wraps Win32 and DWM calls for windows chosen for recording: it checks that a window can be
 * recorded, reads its on-screen bounds, and sets its display affinity so the window is shown in or
 * left out of screen captures. Affinity changes are made only when AppSettings.IsWin10 is true;
 * otherwise both setters return false without calling Windows.
 */
using System;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Zenvitor.Utils.WinAPI;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    public static class WindowHelper
    {
        private const uint WDA_NONE = 0x00;

        /// <summary>
        /// Affinity value passed to SetWindowDisplayAffinity to keep a window out of screen
        /// captures while it stays visible on screen.
        /// </summary>
        private const uint WDA_EXCLUDEFROMCAPTURE = 0x11;

        /// <summary>
        /// DWM attribute index for the window's visible frame rectangle, read by
        /// GetExtendedFrameBounds.
        /// </summary>
        private const int DWMWA_EXTENDED_FRAME_BOUNDS = 9;

        public static bool IsWindowValidForRecording(IntPtr hwnd)
        {
            // A window counts as recordable only if the handle is live, the window is visible and
            // it is not minimized.
            return User32.IsWindow(hwnd) && User32.IsWindowVisible(hwnd) && !User32.IsIconic(hwnd);
        }

        /// <summary>
        /// 得到窗口矩阵尺寸。
        /// </summary>
        /// <param name="hwnd">窗口句柄。</param>
        /// <returns>窗口矩阵大小。</returns>
        public static Rectangle GetWindowRect(IntPtr hwnd)
        {
            if (!User32.IsWindow(hwnd))
            {
                return Rectangle.Empty;
            }

            // For top-level windows with DWM on, the extended frame bounds are used because they
            // leave out the invisible resize border that GetWindowRect includes; child windows and
            // failed DWM calls fall back to GetWindowRect.
            if (!HasParent(hwnd) && DWM.isDWMEnabled() && GetExtendedFrameBounds(hwnd, out Rectangle rectangle))
            {
                return rectangle;
            }

            var rect = new RECT();
            User32.GetWindowRect(hwnd, ref rect);

            return new Rectangle(rect.Location, rect.Size);
        }

        public static bool IsWindowSetDisplay(IntPtr hwnd, bool visibility)
        {
            if (!AppSettings.IsWin10)
            {
                return false;
            }

            // With RecDisplay off, any affinity is cleared whatever visibility asks for.
            if (!AppSettings.RecDisplay)
            {
                return User32.SetWindowDisplayAffinity(hwnd, WDA_NONE);
            }

            // visibility true excludes the window from capture, and false restores normal capture.
            var affinityRes = visibility ? WDA_EXCLUDEFROMCAPTURE : WDA_NONE;
            return User32.SetWindowDisplayAffinity(hwnd, affinityRes);
        }

        /// <summary>
        /// 设置窗口防录制，如果设置防录制成功，返回true
        /// </summary>
        /// <param name="hwnd"></param>
        /// <param name="hideCaptureWindow"></param>
        /// <returns></returns>
        public static bool SetWindowSetDisplay(IntPtr hwnd, bool hideCaptureWindow)
        {
            if (!AppSettings.IsWin10)
            {
                return false;
            }

            var affinityRes = hideCaptureWindow ? WDA_EXCLUDEFROMCAPTURE : WDA_NONE;
            return User32.SetWindowDisplayAffinity(hwnd, affinityRes);
        }

        private static bool GetExtendedFrameBounds(IntPtr hwnd, out Rectangle rectangle)
        {
            // DwmGetWindowAttribute returns an HRESULT, where values of zero or above mean
            // success.
            if (DWM.DwmGetWindowAttribute(hwnd, DWMWA_EXTENDED_FRAME_BOUNDS, out RECT rect, Marshal.SizeOf(typeof(RECT))) >= 0)
            {
                rectangle = rect.ToRectangle();
                return true;
            }

            rectangle = Rectangle.Empty;
            return false;
        }

        private static bool HasParent(IntPtr hwnd)
        {
            return User32.GetParent(hwnd) != IntPtr.Zero;
        }
    }
}
