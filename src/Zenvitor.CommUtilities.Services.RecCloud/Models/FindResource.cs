/*
 * Data shapes for resource lookup by hash, for paged cloud-material listings, and for material
 * download links. MaterialData and MaterialDownload are filled by RecCloudMaterialService; the
 * resource-lookup types are internal to this assembly.
 */
using System.Collections.Generic;

namespace Zenvitor.CommUtilities.Services.RecCloud.Models
{
    #region FindResource

    internal class EditorVideoInfoRequest
    {
        public string resource_id { get; set; }

        /// <summary>
        /// Nests the upload resource data that GartarenOssService is typed on, so a resource id
        /// travels together with its video details.
        /// </summary>
        public GartarenVideoOssResourceData video_info { get; set; }

    }

    internal class FindResourceRequest
    {
        public string hash { get; set; }

        public string app_lang { get; set; }
    }

    internal class FindResourceResponseData
    {
        public string video_url { get; set; }

        public string hash { get; set; }

        public string resource_id { get; set; }

        public string uniq_id { get; set; }
    }

    #endregion FindResource

    #region Materials
    public class MaterialData
    {
        public int total_count { get; set; }

        /// <summary>
        /// Newtonsoft matches property names without regard to case by default, so a lowercase
        /// items key still fills this property.
        /// </summary>
        public MaterialInfo[] Items { get; set; }
    }

    public class MaterialInfo
    {
        public string uniqid { get; set; }
        public string resource_id { get; set; }
        public string type { get; set; }
        public string filename { get; set; }
        public long size { get; set; }
        public string title { get; set; }
        /// <summary>
        /// Starts as an empty list, so a reply with no tags key leaves an empty list rather than
        /// null.
        /// </summary>
        public List<string> tags { get; set; } = new List<string>() { };
        public string cover_url { get; set; }
        public MaterialAdditional additional { get; set; }
    }

    public class MaterialAdditional
    {
        public long duration { get; set; }
    }


    #endregion

    #region Material Download

    public class MaterialDownload
    {
        public string url { get; set; }
    }

    #endregion
}
