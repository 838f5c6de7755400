/*
 * Gartaren resource description that also carries OssVideoInfo measurements.
 */
namespace Zenvitor.CommUtilities.Services.RecCloud.Models
{
    internal class GartarenVideoOssResourceData : GartarenOssResourceData
    {
        public OssVideoInfo file_info { get; set; }

    }
}
