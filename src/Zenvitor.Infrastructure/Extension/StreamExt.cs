using System.IO;
using System.Text;
using Ude;

namespace Zenvitor.Infrastructure.Extension
{
    public static class StreamExt
    {
        /// <summary>
        /// Guesses the text encoding of the rest of the stream with the universal charset
        /// detector (byte order marks included). An undetected or unknown charset gives
        /// defaultEncoding.
        /// </summary>
        public static Encoding GuessTextEncoding(this Stream stream, Encoding defaultEncoding)
        {
            var detector = new CharsetDetector();
            detector.Feed(stream);
            detector.DataEnd();
            if (detector.Charset != null)
            {
                try
                {
                    return Encoding.GetEncoding(detector.Charset);
                }
                catch (System.ArgumentException) { }
            }
            return defaultEncoding;
        }

        public static byte[] ToBytes(this Stream stream)
        {
            return ToBytes(stream, (int)stream.Length);
        }

        public static byte[] ToBytes(this Stream stream, int count)
        {
            using (var br = new BinaryReader(stream))
                return br.ReadBytes(count);
        }
    }
}
