/*
 * Writes a minidump of the current process to a file and reports whether the native write
 * succeeded. The dump carries the current thread's id and the exception pointers from
 * Marshal.GetExceptionPointers.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;

using Zenvitor.Infrastructure.Api;

namespace Zenvitor.Infrastructure.Utility
{
    [CLSCompliant(false)]
    public static class MiniDump
    {
        public static bool TryDump(string dmpPath, NativeMethods.MiniDumpType dmpType)
        {
            // FileMode.Create overwrites any existing file at this path. The stream stays open
            // around the native call, so the borrowed raw handle remains valid.
            using (var stream = new FileStream(dmpPath, FileMode.Create))
            {
                var process = Process.GetCurrentProcess();
                var exceptionInfo = new NativeMethods.MinidumpExceptionInfo
                {
                    ThreadId = NativeMethods.GetCurrentThreadId(),
                    ExceptionPointers = Marshal.GetExceptionPointers(),
                    ClientPointers = true
                };
                var success = NativeMethods.MiniDumpWriteDump(process.Handle, process.Id, stream.SafeFileHandle.DangerousGetHandle(), dmpType, ref exceptionInfo, IntPtr.Zero, IntPtr.Zero);
                stream.Flush();
                return success;
            }
        }
    }
}
