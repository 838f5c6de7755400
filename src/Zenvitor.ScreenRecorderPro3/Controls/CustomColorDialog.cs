using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Zenvitor.ScreenRecorderPro3.Controls
{
    /// <summary>The colour dialog of the drawing tools, opened centred on CenterLocation (screen pixels).</summary>
    public class CustomColorDialog : ColorDialog
    {
        private const int WM_INITDIALOG = 0x0110;
        private const uint SWP_NOSIZE = 0x0001, SWP_NOZORDER = 0x0004;

        [DllImport("user32.dll")]
        private static extern bool GetWindowRect(IntPtr hwnd, out Wrapper.RECT rect);
        [DllImport("user32.dll")]
        private static extern bool SetWindowPos(IntPtr hwnd, IntPtr after, int x, int y, int cx, int cy, uint flags);

        public CustomColorDialog()
        {
            FullOpen = true;
        }

        public Point CenterLocation { get; set; }

        protected override IntPtr HookProc(IntPtr hWnd, int msg, IntPtr wparam, IntPtr lparam)
        {
            if (msg == WM_INITDIALOG && GetWindowRect(hWnd, out Wrapper.RECT rect))
            {
                int width = rect.right - rect.left, height = rect.bottom - rect.top;
                SetWindowPos(hWnd, IntPtr.Zero, CenterLocation.X - width / 2, CenterLocation.Y - height / 2, 0, 0, SWP_NOSIZE | SWP_NOZORDER);
            }
            return base.HookProc(hWnd, msg, wparam, lparam);
        }
    }
}
