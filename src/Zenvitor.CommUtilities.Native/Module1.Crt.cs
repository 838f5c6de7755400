using System;
using System.Runtime.InteropServices;

/// <summary>
/// What Module1.CommonSdkApi.cs takes from the C runtime of the native half (left out of the build): its
/// heap calls, done on the process heap, and the SDK's global state.
/// </summary>
internal unsafe partial class Module1
{
    internal static bool g_bInit;

    internal static bool g_bPassportInfoLoaded;

    internal static CommonSDK* g_instance;

    internal static void* g_OnChangedAccountInfoCallback;

    internal static void* AllocateMemory(uint size)
    {
        return (void*)Marshal.AllocHGlobal((int)size);
    }

    internal static void ReleaseMemory(void* block)
    {
        Marshal.FreeHGlobal((IntPtr)block);
    }

    internal static void* @new(uint size)
    {
        return AllocateMemory(size);
    }

    internal static void delete(void* block, uint size)
    {
        ReleaseMemory(block);
    }

    internal static void* memmove(void* destination, void* source, uint count)
    {
        Buffer.MemoryCopy(source, destination, count, count);
        return destination;
    }
}

/// <summary>
/// The native blocks of the SDK's C API, read and written through int slots (32-bit layout).
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 1)]
internal struct CommonSDK
{
}

[StructLayout(LayoutKind.Sequential, Size = 7 * 4)]
internal struct ProductInfo
{
}

[StructLayout(LayoutKind.Sequential, Size = 19 * 4)]
internal struct AppInfo
{
}

[StructLayout(LayoutKind.Sequential, Size = 11 * 4)]
internal struct AccountInfo
{
}

[StructLayout(LayoutKind.Sequential, Size = 12 * 4)]
internal struct PromoteInfo
{
}

namespace std
{
    /// <summary>
    /// A 32-bit std::string: a 16-byte buffer, then the size and the capacity.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Size = 24)]
    internal struct basic_string
    {
    }
}
