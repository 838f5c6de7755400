using System;
using System.Runtime.InteropServices;

namespace Zenvitor.Utils.WinAPI
{
    public static class DWM
    {
        public enum DWMWINDOWATTRIBUTE
        {
            DWMWA_EXTENDED_FRAME_BOUNDS = 9,
        }

        [DllImport("dwmapi.dll")]
        private static extern int DwmIsCompositionEnabled(out bool enabled);

        [DllImport("dwmapi.dll")]
        public static extern int DwmGetWindowAttribute(IntPtr hwnd, int dwAttribute, out RECT pvAttribute, int cbAttribute);

        [DllImport("dwmapi.dll")]
        public static extern int DwmGetWindowAttribute(IntPtr hwnd, DWMWINDOWATTRIBUTE dwAttribute, out RECT pvAttribute, int cbAttribute);

        /// <summary>
        /// True when desktop composition is on; a failed query counts as off.
        /// </summary>
        public static bool isDWMEnabled()
        {
            return DwmIsCompositionEnabled(out bool enabled) >= 0 && enabled;
        }
    }
}
