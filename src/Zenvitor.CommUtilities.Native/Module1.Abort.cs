/*
 * Declares the C runtime abort as an external cdecl call with no arguments, invoked without the
 * unmanaged-code permission stack walk.
 */
using System.Security;
using System.Runtime.InteropServices;

internal partial class Module1
{
    [System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Security.SuppressUnmanagedCodeSecurity()]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    internal static extern void abort();
}
