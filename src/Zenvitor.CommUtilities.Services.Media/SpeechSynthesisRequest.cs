namespace Zenvitor.CommUtilities.Services.Media
{
    /// <summary>
    /// JSON body for a text-to-speech task. Property names match the service's field names.
    /// </summary>
    public class SpeechSynthesisRequest
    {
        /// <summary>
        /// xiaoyun,xiaogang,ruilin,siqi,sijia,donna,annie
        /// </summary>
        public string voice { get; set; } = "xiaoyun";

        /// <summary>
        /// 声量
        /// </summary>
        public int volume { get; set; } = 50;

        /// <summary>
        /// 语速
        /// </summary>
        public int speech_rate { get; set; }

        /// <summary>
        /// 音调
        /// </summary>
        public int pitch_rate { get; set; }

        /// <summary>
        /// mp3,wav
        /// </summary>
        public string format { get; set; } = "mp3";

        /// <summary>
        /// 采样率
        /// </summary>
        public int sample_rate { get; set; } = 16000;

        /// <summary>
        /// 文本
        /// </summary>
        public string text { get; set; }

        /// <summary>
        /// 文件名称
        /// </summary>
        public string filename { get; set; }

        /// <summary>
        /// Only the text is required. Every other field keeps its default.
        /// </summary>
        public SpeechSynthesisRequest(string text)
        {
            this.text = text;
        }
    }
}
