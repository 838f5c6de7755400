/*
 * Gartaren resource description on top of OssResourceDataBase, with name, size, a string type and
 * url.
 */
using Zenvitor.CommUtilities.Services.Oss.Models;
using System;

namespace Zenvitor.CommUtilities.Services.RecCloud.Models
{
    /// <summary>
    /// Resource description for the Gartaren interface.
    /// </summary>
    internal class GartarenOssResourceData : OssResourceDataBase
    {
        /// <summary>
        /// Obsolete without the error flag, so code using file_name still builds, with a warning.
        /// </summary>
        [Obsolete("兼容老技术中台的接口参数，之后会废弃")] 
        public string file_name { get; set; }
        public string filename { get; set; }
        public ulong size { get; set; }
        public string type { get; set; }
        public string url { get; set; }
    }
}
