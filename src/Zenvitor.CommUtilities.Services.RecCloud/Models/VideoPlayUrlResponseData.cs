/*
 * Response payload with a single field, video_url.
 */
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.Http;

namespace Zenvitor.CommUtilities.Services.RecCloud.Models
{
    internal class VideoPlayUrlResponseData
    {
        public string video_url { get; set; }
    }
}
