/*
 * Declares WinTrust's WTHelperGetProvSignerFromChain, which takes provider data, a signer index, a
 * counter-signer flag and a counter-signer index, and returns that signer's record.
 */
using System.Security;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;

internal partial class Module1
{
    [System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
    [System.Security.SuppressUnmanagedCodeSecurity()]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    internal static extern unsafe _CRYPT_PROVIDER_SGNR* WTHelperGetProvSignerFromChain(_CRYPT_PROVIDER_DATA* p0, uint p1, int p2, uint p3);
}
