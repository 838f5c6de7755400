using System;
using System.Runtime.InteropServices;

namespace Zenvitor.Utils.WinAPI
{
    public static class PsAPI
    {
        /// <summary>
        /// PERFORMANCE_INFORMATION; the memory figures are counted in pages of PageSize bytes.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct PerformanceInformation
        {
            public int Size;
            public IntPtr CommitTotal;
            public IntPtr CommitLimit;
            public IntPtr CommitPeak;
            public IntPtr PhysicalTotal;
            public IntPtr PhysicalAvailable;
            public IntPtr SystemCache;
            public IntPtr KernelTotal;
            public IntPtr KernelPaged;
            public IntPtr KernelNonPaged;
            public IntPtr PageSize;
            public int HandlesCount;
            public int ProcessCount;
            public int ThreadCount;
        }

        [DllImport("psapi.dll", SetLastError = true)]
        public static extern bool GetPerformanceInfo(out PerformanceInformation PerformanceInformation, [In] int Size);
    }
}
