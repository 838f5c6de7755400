/*
 * Video measurements held as doubles, so a width of 1920 reads as 1920.0.
 */
namespace Zenvitor.CommUtilities.Services.RecCloud.Models
{
    internal class OssVideoInfo
    {
        public double width { get; set; }
        public double height { get; set; }
        public double duration { get; set; }
        public double fps { get; set; }
        public double bitrate { get; set; }

    }
}
