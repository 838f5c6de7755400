/*
 * Request bodies for speech recognition. The base class holds the shared options, and each
 * subclass adds where the media comes from: a file value or a URL. Every subclass constructor sets
 * language, so the "zh-CN" default applies only to base instances created directly.
 */
using Newtonsoft.Json;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    public class RecognitionRequest
    {
        public string language { get; set; } = "zh-CN";
        public int type { get; set; } = 2;
        public int words { get; set; }
        public int return_type { get; set; }
    }

    public class RecognitionFileRequest : RecognitionRequest
    {
        public string file { get; set; }

        public RecognitionFileRequest(string file, string language)
        {
            this.file = file;
            this.language = language;
        }
    }

    public class RecognitionUrlRequest : RecognitionRequest
    {
        public string url { get; set; }

        public RecognitionUrlRequest(string url, string language)
        {
            this.url = url;
            this.language = language;
        }
    }

    public class RecognitionResourceRequest : RecognitionRequest
    {
        public string url { get; set; }

        public RecognitionResourceRequest(string url, string language)
        {
            this.url = url;
            this.language = language;
        }
    }
}
