using System.IO;
using System.Web;

namespace Zenvitor.CommUtilities.Services.Http.Helpers
{
    public static class HttpMimeHelper
    {
        /// <summary>
        /// Content type of an extension given with or without its dot, e.g. ".mp4" gives "video/mp4".
        /// </summary>
        public static string GetMimeType(string extension)
        {
            return MimeMapping.GetMimeMapping("file." + (extension ?? string.Empty).TrimStart('.'));
        }

        /// <summary>
        /// Lower-case extension with its dot, e.g. "a.MP4" gives ".mp4".
        /// </summary>
        public static string GetFileExtention(string fileName)
        {
            return Path.GetExtension(fileName).ToLowerInvariant();
        }
    }
}
