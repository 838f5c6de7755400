/*
 * Edit result: every VideoDetailModel field plus video_open_url.
 */
using Zenvitor.CommUtilities.Services.Base;

namespace Zenvitor.CommUtilities.Services.RecCloud.Models
{
    internal class VideoEditResponseData : VideoDetailModel
    {
        public string video_open_url { get; set; }
    }
}
