/*
 * Fills a block of raw memory with one byte value by emitting a small IL method that runs the
 * initblk instruction. The method is built on first use and cached as a delegate that all three
 * MemSet overloads share: a UIntPtr address is converted and forwarded, an IntPtr passes straight
 * through, and a byte array is pinned first.
 */
using System;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Reflection.Emit;

namespace Zenvitor.Infrastructure.Extension
{
    public static class IntPtrExt
    {
        /// <summary>
        /// Null until MemsetDelegate is first read.
        /// </summary>
        private static Action<IntPtr, byte, int> _memsetDelegate;

        private static Action<IntPtr, byte, int> MemsetDelegate
        {
            get
            {
                if (_memsetDelegate == null)
                {
                    // The final true lets the emitted code skip visibility checks.
                    var method = new DynamicMethod("memset",
                        MethodAttributes.Public | MethodAttributes.Static,
                        CallingConventions.Standard,
                        null,
                        new Type[] { typeof(IntPtr), typeof(byte), typeof(int) },
                        typeof(IntPtrExt),
                        true);
                    var generator = method.GetILGenerator();
                    // Initblk pops address, fill value and byte count in that order, so these
                    // loads must keep this order.
                    generator.Emit(OpCodes.Ldarg_0);
                    generator.Emit(OpCodes.Ldarg_1);
                    generator.Emit(OpCodes.Ldarg_2);
                    generator.Emit(OpCodes.Initblk);
                    generator.Emit(OpCodes.Ret);
                    _memsetDelegate = (Action<IntPtr, byte, int>)method.CreateDelegate(typeof(Action<IntPtr, byte, int>));
                }
                return _memsetDelegate;
            }
        }

        [CLSCompliant(false)]
        public static void MemSet(this UIntPtr ptr, byte value, int length)
        {
            // Goes through ulong and long to reach IntPtr.
            MemSet((IntPtr)(long)ptr.ToUInt64(), value, length);
        }

        public static void MemSet(this IntPtr ptr, byte value, int length)
        {
            MemsetDelegate(ptr, value, length);
        }

        public static void MemSet(this byte[] array, byte value, int length)
        {
            // Pinning keeps the garbage collector from moving the array while initblk writes to
            // its address; the finally block frees the pin even if the write throws.
            GCHandle handle = GCHandle.Alloc(array, GCHandleType.Pinned);
            try
            {
                MemsetDelegate(handle.AddrOfPinnedObject(), value, length);
            }
            finally
            {
                handle.Free();
            }
        }
    }
}
