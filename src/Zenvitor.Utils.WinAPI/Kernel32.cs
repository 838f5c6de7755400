using System;
using System.Runtime.InteropServices;

namespace Zenvitor.Utils.WinAPI
{
    public static class Kernel32
    {
        [DllImport("kernel32.dll")]
        public static extern uint GetTickCount();

        [DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern IntPtr LoadLibrary(string lpFileName);
    }
}
