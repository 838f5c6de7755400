/*
 * OSS resource description extending OssResourceDataBase with file name, cover url, duration,
 * size, type code, uniqid, url and uri.
 */
using Zenvitor.CommUtilities.Services.Oss.Models;

namespace Zenvitor.CommUtilities.Services.RecCloud.Models
{
    internal class ReccloudOssResourceData : OssResourceDataBase
    {
        public string filename
        {
            get;
            set;
        }

        public string cover_url
        {
            get;
            set;
        }
        /// <summary>
        /// Unsigned, so it cannot hold a negative duration.
        /// </summary>
        public ulong duration
        {
            get;
            set;
        }

        public ulong size
        {
            get;
            set;
        }

        /// <summary>
        /// An int here, whereas GartarenOssResourceData keeps type as a string.
        /// </summary>
        public int type
        {
            get;
            set;
        }

        public string uniqid
        {
            get;
            set;
        }

        public string url
        {
            get;
            set;
        }

        public string uri
        {
            get;
            set;
        }
    }
}
