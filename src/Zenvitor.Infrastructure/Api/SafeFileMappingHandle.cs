/*
 * Wraps a Win32 file-mapping handle so the runtime closes it with CloseHandle on dispose or
 * finalization; zero and -1 count as invalid and are never released.
 */
using System;
using System.Security;
using Microsoft.Win32.SafeHandles;

namespace Zenvitor.Infrastructure.Api
{
    [SecurityCritical]
    public sealed class SafeFileMappingHandle : SafeHandleZeroOrMinusOneIsInvalid
    {

        /// <summary>
        /// The parameterless form lets P/Invoke marshaling create the wrapper and set the handle
        /// itself.
        /// </summary>
        private SafeFileMappingHandle() : base(ownsHandle: true)
        {
        }

        public SafeFileMappingHandle(IntPtr handle, bool ownsHandle) :
            base(ownsHandle)
        {
            SetHandle(handle);
        }

        /// <summary>
        /// Release the handle.
        /// </summary>
        /// <returns>true if the handle was closed</returns>
        protected override bool ReleaseHandle()
        {
            return NativeMethods.CloseHandle(handle);
        }
    }
}
