/*
 * Request bodies for speech recognition that differ only in how the audio is named: a file path, a
 * URL or a resource id. The shared settings default to zh-CN, type 2, and zero for words and
 * return_type.
 */
namespace Zenvitor.CommUtilities.Services.Media
{
    public class RecognitionRequest
    {
        /// <summary>
        /// zh-CN,en-US,ja-JP
        /// </summary>
        public string language { get; set; } = "zh-CN";

        /// <summary>
        /// 字数限制 0-100
        /// </summary>
        public int words { get; set; }

        /// <summary>
        /// 1 纯文本，2 srt文件
        /// </summary>
        public int return_type { get; set; }

        /// <summary>
        /// 0 语音识别 1 生成字幕 2 生成带翻译字幕 3 生成安卓字幕
        /// </summary>
        public int type { get; set; } = 2;
    }

    /// <summary>
    /// The form that SpeechRecognition.CreateTask builds.
    /// </summary>
    public class RecognitionFileRequest : RecognitionRequest
    {
        /// <summary>
        /// 文件，或者是文件路径
        /// </summary>
        public string file { get; set; }

        /// <summary>
        /// The language argument replaces the zh-CN default, even when it is null.
        /// </summary>
        public RecognitionFileRequest(string file, string language)
        {
            this.file = file;
            this.language = language;
        }
    }

    public class RecognitionUrlRequest : RecognitionRequest
    {
        /// <summary>
        /// 有资源id则不需要
        /// </summary>
        public string url { get; set; }

        /// <summary>
        /// Only url and language are set; the other settings keep the base defaults.
        /// </summary>
        public RecognitionUrlRequest(string url, string language)
        {
            this.url = url;
            this.language = language;
        }
    }

    public class RecognitionResourceRequest : RecognitionRequest
    {
        public string resource_id { get; set; }

        public RecognitionResourceRequest(string resource_id, string language)
        {
            this.resource_id = resource_id;
            this.language = language;
        }
    }
}
