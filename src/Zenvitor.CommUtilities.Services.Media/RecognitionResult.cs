using System.Collections.Generic;
using Zenvitor.CommUtilities.Services.Base;

namespace Zenvitor.CommUtilities.Services.Media
{
    /// <summary>
    /// Reply to a recognition upload. The task_id is used to poll the task.
    /// </summary>
    public class RecognitionResponseData
    {
        public string task_id { get; set; }
    }

    /// <summary>
    /// Polled status of a recognition task. Property names match the service's JSON fields.
    /// </summary>
    public class RecognitionTaskResponse : ITaskResponse
    {
        //0 失败，1 成功， 2 进行中
        public int state { get; set; }

        /// <summary>
        /// 0 音频 1 字幕 2 多语字幕
        /// </summary>
        public uint type { get; set; }

        public string task_id { get; set; }

        /// <summary>
        /// 0 - 3000000 ms
        /// </summary>
        public uint duration { get; set; }

        public int progress { get; set; }

        /// <summary>
        /// 当 symbol 为空的时候，存储文本或者 srt 文件地址，否则是导出文件的地址
        /// </summary>
        public string file { get; set; }

        /// <summary>
        /// 当 symbol 为空的时候，存储文本或者 srt 文件名，否则是导出文件的文件名
        /// </summary>
        public string filename { get; set; }

        /// <summary>
        /// 转换后的总字数
        /// </summary>
        public uint quota { get; set; }

        /// <summary>
        /// 详细结果
        /// </summary>
        public List<ResultDetail> result { get; set; }
    }

    /// <summary>
    /// One recognized segment. The start and end values are in milliseconds, for example start 1500
    /// and end 3200 for a 1.7 s segment.
    /// </summary>
    public class ResultDetail
    {
        /// <summary>
        /// 结束时间戳  miliscond
        /// </summary>
        public int end { get; set; }

        /// <summary>
        /// 识别出的文本
        /// </summary>
        public string text { get; set; }

        /// <summary>
        /// 起始时间戳 miliscond
        /// </summary>
        public int start { get; set; }

        /// <summary>
        /// 关键词详细情况
        /// </summary>
        public List<WordDetiel> words { get; set; }
    }

    /// <summary>
    /// Timing for a single keyword inside a segment, in milliseconds.
    /// </summary>
    public class WordDetiel
    {
        /// <summary>
        /// 结束时间戳 miliscond
        /// </summary>
        public int end { get; set; }

        /// <summary>
        /// 识别出的文本
        /// </summary>
        public string text { get; set; }

        /// <summary>
        /// 开始时间戳 miliscond
        /// </summary>
        public int start { get; set; }
    }
}
