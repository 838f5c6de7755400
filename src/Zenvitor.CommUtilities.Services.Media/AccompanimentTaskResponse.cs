/*
 * Polling reply for an accompaniment-extraction task: a state code, the task id, a progress value
 * and the list of produced audio files.
 */
using System.Collections.Generic;
using Zenvitor.CommUtilities.Services.Base;

namespace Zenvitor.CommUtilities.Services.Media
{
    public class AccompanimentTaskResponse : ITaskResponse
    {
        //0 失败，1 成功， 2 进行中
        public int state { get; set; }

        public string task_id { get; set; }

        public int progress { get; set; }
        public List<AudioInfo> files { get; set; }
    }
}
