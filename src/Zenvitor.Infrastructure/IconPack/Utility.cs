/*
 * Converts structs to and from raw stream bytes by copying them through a temporary unmanaged
 * block sized to the struct's marshalled layout.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace Zenvitor.Infrastructure.IconPack
{
	public static class Utility
	{
		public static T ReadStructure<T>(Stream inputStream) where T : struct
		{
			// The marshalled size follows the struct's layout attributes, such as padding and
			// MarshalAs, and sets how many bytes are read.
			int structSize = Marshal.SizeOf(typeof(T));
			byte[] buffer = new byte[structSize];
			inputStream.Read(buffer, 0, structSize);
			IntPtr memory = Marshal.AllocHGlobal(structSize);
			Marshal.Copy(buffer, 0, memory, structSize);
			object structure = Marshal.PtrToStructure(memory, typeof(T));
			Marshal.FreeHGlobal(memory);
			return (T) structure;
		}

		public static void WriteStructure<T>(Stream outputStream, T structure) where T : struct
		{
			int structSize = Marshal.SizeOf(typeof(T));
			byte[] buffer = new byte[structSize];
			IntPtr memory = Marshal.AllocHGlobal(structSize);
			// Passing false skips freeing old contents, because the block was just allocated and
			// holds nothing to release.
			Marshal.StructureToPtr(structure, memory, false);
			Marshal.Copy(memory, buffer, 0, structSize);
			Marshal.FreeHGlobal(memory);
			outputStream.Write(buffer, 0, structSize);
		}
	}
}
