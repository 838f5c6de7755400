/*
 * Declares two stdcall WinTrust and crypto calls for reading a signer's certificate.
 * WTHelperGetProvCertFromChain returns the certificate at an index in a signer's chain.
 * CertGetNameStringW writes a name from a certificate context and returns the character count
 * including the terminator; with a null buffer, it returns the size needed.
 */
using System.Security;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;

internal partial class Module1
{
    [System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
    [System.Security.SuppressUnmanagedCodeSecurity()]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    internal static extern unsafe uint CertGetNameStringW(_CERT_CONTEXT* p0, uint p1, uint p2, void* p3, char* p4, uint p5);
    [System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
    [System.Security.SuppressUnmanagedCodeSecurity()]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    internal static extern unsafe _CRYPT_PROVIDER_CERT* WTHelperGetProvCertFromChain(_CRYPT_PROVIDER_SGNR* p0, uint p1);
}
