using Zenvitor.CommUtilities.Services.Base;
using System;
using Newtonsoft.Json;

namespace Zenvitor.CommUtilities.Services.Media
{
    /// <summary>
    /// Caller input for text-to-speech. The fields mirror SpeechSynthesisRequest with the same
    /// defaults, plus a local save path.
    /// </summary>
    public class SpeechSynthesisRequestArgs
    {
        /// <summary>
        /// 文件保存路径
        /// </summary>
        public string SavePath { get; set; }

        /// <summary>
        /// 文本内容
        /// </summary>
        public string Text { get; set; }

        /// <summary>
        /// xiaoyun,xiaogang,ruilin,siqi,sijia,donna,annie
        /// </summary>
        public string Voice { get; set; } = "xiaoyun";

        /// <summary>
        /// 声量
        /// </summary>
        public int Volume { get; set; } = 50;

        /// <summary>
        /// 语速
        /// </summary>
        public int SpeechRate { get; set; }

        /// <summary>
        /// 音调
        /// </summary>
        public int PitchRate { get; set; }

        /// <summary>
        /// 文件名称
        /// </summary>
        public string Filename { get; set; }

        /// <summary>
        /// mp3,wav
        /// </summary>
        public string Format { get; set; } = "mp3";

        /// <summary>
        /// 采样率
        /// </summary>
        public int SampleRate { get; set; } = 16000;

        /// <summary>
        /// Only the save path and the text are required. Every other option keeps its default.
        /// </summary>
        public SpeechSynthesisRequestArgs(string savePath, string text)
        {
            SavePath = savePath;
            Text = text;
        }
    }

    /// <summary>
    /// Outcome of a synthesis run. ResultDetiels holds a single string rather than a list.
    /// </summary>
    public class SpeechSynthesisResultArgs : EventArgs, IResultArgs
    {
        public ResultStatue ResultStatue { get; set; }

        public string Message { get; set; }

        /// <summary>
        /// 结果
        /// </summary>
        public string ResultDetiels { get; set; }
    }
}
