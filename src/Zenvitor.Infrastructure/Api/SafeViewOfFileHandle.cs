/*
 * Wraps the base address of a mapped file view so the runtime unmaps it with UnmapViewOfFile on
 * release; zero and -1 addresses count as invalid.
 */
using System;
using System.Security;
using Microsoft.Win32.SafeHandles;

namespace Zenvitor.Infrastructure.Api
{
    /// <summary>
    /// 视图文件句柄
    /// </summary>
    [SecurityCritical]

    public sealed class SafeViewOfFileHandle : SafeHandleZeroOrMinusOneIsInvalid
    {

        private SafeViewOfFileHandle() : base(ownsHandle: true)
        {
        }

        public SafeViewOfFileHandle(IntPtr handle, bool ownsHandle) :
            base(ownsHandle)
        {
            SetHandle(handle);
        }

        protected override bool ReleaseHandle()
        {
            // If the unmap fails, the method returns false and leaves the stored address
            // unchanged.
            if (!NativeMethods.UnmapViewOfFile(handle))
            {
                return false;
            }

            // Zeroing the address after a successful unmap makes the handle read as invalid from
            // then on.
            handle = IntPtr.Zero;
            return true;
        }
    }
}
