using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace Zenvitor.Media.Editing.Extension
{
    public static class FileExt
    {
        /// <summary>
        /// MD5 of the text as 32 hex digits, used to name cache files after a path.
        /// </summary>
        public static string GetMD5HashString(this string text, bool upperCase = false, bool noDash = true)
        {
            using (var md5 = MD5.Create())
            {
                var sb = new StringBuilder();
                foreach (var b in md5.ComputeHash(Encoding.UTF8.GetBytes(text ?? "")))
                {
                    if (!noDash && sb.Length > 0)
                    {
                        sb.Append('-');
                    }
                    sb.Append(b.ToString(upperCase ? "X2" : "x2"));
                }
                return sb.ToString();
            }
        }

        /// <summary>
        /// MD5 over the file's full name, length and write time, without reading its content.
        /// </summary>
        public static string GetMD5HashStringSimple(this FileInfo fileInfo)
        {
            return (fileInfo.FullName + "|" + fileInfo.Length + "|" + fileInfo.LastWriteTimeUtc.Ticks).GetMD5HashString();
        }
    }
}
