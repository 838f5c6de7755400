using System;
using System.Runtime.InteropServices;

namespace Zenvitor.Utils.WinAPI
{
    public static class GDI32
    {
        [DllImport("gdi32.dll", SetLastError = true)]
        public static extern bool DeleteObject(IntPtr hObject);
    }
}
