/*
 * Tells whether a window can be recorded and finds its screen rectangle, using the DWM frame
 * bounds for top-level windows when DWM is enabled.
 */
using Zenvitor.Utils.WinAPI;
using System;
using System.Drawing;
using System.Runtime.InteropServices;

namespace Zenvitor.LightEditorPro.Helpers
{
    public static class WindowHelper
    {
        public static bool IsWindowValidForRecording(IntPtr hwnd)
        {
            // A window qualifies only if the handle is a window, is visible and is not minimized.
            return User32.IsWindow(hwnd) && User32.IsWindowVisible(hwnd) && !User32.IsIconic(hwnd);
        }

        public static Rectangle GetWindowRect(IntPtr hwnd)
        {
            if (!User32.IsWindow(hwnd))
                return Rectangle.Empty;

            // Child windows and systems without DWM skip the DWM bounds and use the plain window
            // rectangle.
            if (!HasParent(hwnd) && DWM.isDWMEnabled())
            {
                if (GetExtendedFrameBounds(hwnd, out Rectangle rect))
                {
                    return rect;
                }
            }

            // Fallback when the DWM query fails or is skipped.
            RECT r = new RECT();
            User32.GetWindowRect(hwnd, ref r);
            return new Rectangle(r.Location, r.Size);
        }

        private static bool GetExtendedFrameBounds(IntPtr hwnd, out Rectangle rectangle)
        {
            int res = DWM.DwmGetWindowAttribute(hwnd, DWM.DWMWINDOWATTRIBUTE.DWMWA_EXTENDED_FRAME_BOUNDS,
                out RECT rect, Marshal.SizeOf(typeof(RECT)));
            // A result of 0 or more is a success HRESULT; a failure yields an empty rectangle and
            // false.
            if (res >= 0)
            {
                rectangle = rect.ToRectangle();
                return true;
            }
            else
            {
                rectangle = Rectangle.Empty;
                return false;
            }
        }

        private static bool HasParent(IntPtr hwnd)
        {
            // Any nonzero parent or owner handle counts as having a parent.
            return User32.GetParent(hwnd) != IntPtr.Zero;
        }
    }
}
