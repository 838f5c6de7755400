/*
 * Declares AllocateMemory, an unmanaged method returning a raw block for a byte count;
 * DuplicateString gets its copies from it.
 */
using System.Runtime.CompilerServices;
using System.Security;

internal partial class Module1
{
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity()]
    internal static extern unsafe void* AllocateMemory(uint p0);
}
