/*
 * Declares __security_init_cookie as an unmanaged, signature-preserving method with no arguments,
 * skipping the permission stack walk.
 */
using System.Runtime.CompilerServices;
using System.Security;

internal unsafe partial class Module1
{
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity()]
    internal static extern void __security_init_cookie();
}
