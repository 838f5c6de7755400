/*
 * One entry of an accompaniment task's output: file and filename strings.
 */
namespace Zenvitor.CommUtilities.Services.Media
{
    public class AudioInfo
    {
        public string file { get; set; }
        public string filename { get; set; }
    }
}
