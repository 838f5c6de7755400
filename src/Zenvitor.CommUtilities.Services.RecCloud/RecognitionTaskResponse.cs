/*
 * Response shapes for a recognition task: its state, progress and file details, and a result split
 * into timed segments. Each segment carries its text, start and end values, and per-word entries
 * with their own start and end. RecognitionResponseData holds only the task_id, which can be used
 * to look up a submitted task later.
 */
using Zenvitor.CommUtilities.Services.Base;
using Newtonsoft.Json;
using System.Collections.Generic;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    public class RecognitionTaskResponse : ITaskResponse
    {
        public int state { get; set; }
        public uint type { get; set; }
        public string task_id { get; set; }
        public uint duration { get; set; }
        public int progress { get; set; }
        public string file { get; set; }
        public string filename { get; set; }
        public uint quota { get; set; }
        /// <summary>
        /// Each ResultDetail is one timed segment. Its words list breaks that segment into
        /// word-level timings.
        /// </summary>
        public List<ResultDetail> result { get; set; }
    }

    public class ResultDetail
    {
        public int end { get; set; }
        public string text { get; set; }
        public int start { get; set; }

        public List<WordDetiel> words { get; set; }
    }

    public class WordDetiel
    {
        public int end { get; set; }
        public string text { get; set; }
        public int start { get; set; }
    }

    public class RecognitionResponseData
    {
        public string task_id { get; set; }
    }
}
