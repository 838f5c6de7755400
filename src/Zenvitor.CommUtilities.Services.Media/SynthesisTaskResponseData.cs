/*
 * Polling reply for a speech-synthesis task. SpeechSynthesis reports its progress value and
 * downloads the audio from its file address once CheckResult finds that address non-empty.
 */
using Zenvitor.CommUtilities.Services.Base;

namespace Zenvitor.CommUtilities.Services.Media
{
    public class SynthesisTaskResponseData : ITaskResponse
    {
        //0 失败，1 成功， 2 进行中
        public int state { get; set; }

        public int progress { get; set; }

        public string task_id { get; set; }

        /// <summary>
        /// 存储文件地址
        /// </summary>
        public string file { get; set; }

        /// <summary>
        /// 存储文件名
        /// </summary>
        public string filename { get; set; }
    }
}
