/*
 * Stream helpers that copy a stream into memory or a byte array, and that write a marshalable
 * struct as raw bytes. Each works from the stream's current or requested position, and only
 * ToMemoryStream puts a seekable stream's position back afterwards.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Extension {
    internal static class StreamExt {
        /// <summary>
        /// Null or unreadable input gives null. A seekable stream is copied from offsetFromBegin to
        /// its end and then restored to the caller's position; on a non-seekable one the offset is
        /// ignored and copying starts at the current position. The copy is rewound to 0.
        /// </summary>
        public static MemoryStream ToMemoryStream(this Stream stream, long offsetFromBegin = 0) {
            if (stream == null || !stream.CanRead)
                return null;

            var originalPos = 0L;
            if (stream.CanSeek) {
                originalPos = stream.Position;
                stream.Seek(offsetFromBegin, SeekOrigin.Begin);
            }

            var rtn = new MemoryStream();
            stream.CopyTo(rtn);
            rtn.Seek(0, SeekOrigin.Begin);

            if (stream.CanSeek)
                stream.Seek(originalPos, SeekOrigin.Begin);
            return rtn;
        }

        public static byte[] ToBytes(this Stream stream) {
            // Length is cast to int and reading starts at the current position, so fewer bytes
            // come back when the stream is not at its start.
            return ToBytes(stream, (int) stream.Length);
        }

        public static byte[] ToBytes(this Stream stream, int count) {
            // Disposing the BinaryReader also closes the stream passed in.
            using (var br = new BinaryReader(stream))
                return br.ReadBytes(count);
        }

        [Obsolete]
        public static byte[] ToBytesOneByOne(this Stream stream, int count) {
            var bytes = new byte[count];
            int readBytesCountTotal = 0, readBytesCount = -1;
            // Stops once count bytes are read or Read returns 0; e.g. count 4 on a stream with 3
            // bytes left gives a 3-byte array, and count 0 gives an empty one.
            while (readBytesCount != 0 && count > 0) {
                readBytesCount = stream.Read(bytes, readBytesCountTotal, 1);
                count -= readBytesCount;
                readBytesCountTotal += readBytesCount;
            }

            if (readBytesCountTotal != bytes.Length)
                Array.Resize(ref bytes, readBytesCountTotal);
            return bytes;
        }

        public static void WriteStructure<T>(this Stream outputStream, T structure) where T : struct {
            // A read-only stream gets nothing written and no error.
            if (!outputStream.CanWrite)
                return;

            var size = Marshal.SizeOf(typeof (T));
            var bytes = new byte[size];

            var ptr = Marshal.AllocHGlobal(size);
            try {
                // fDeleteOld is false because the block is fresh and holds no earlier structure;
                // finally frees it even when marshalling throws.
                Marshal.StructureToPtr(structure, ptr, false);
                Marshal.Copy(ptr, bytes, 0, size);
            }
            finally {
                Marshal.FreeHGlobal(ptr);
            }

            outputStream.Write(bytes, 0, size);
        }
    }
}
