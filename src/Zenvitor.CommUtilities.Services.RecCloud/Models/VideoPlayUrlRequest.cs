/*
 * Request naming a video by uniqid plus app_lang. The only constructor takes both, and setters can
 * change them later.
 */
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.Http;

namespace Zenvitor.CommUtilities.Services.RecCloud.Models
{
    internal class VideoPlayUrlRequest
    {
        public VideoPlayUrlRequest(string uniqid, string app_lang)
        {
            this.uniqid = uniqid;
            this.app_lang = app_lang;
        }
        public string uniqid { get; set; }
        public string app_lang { get; set; }
    }
}
