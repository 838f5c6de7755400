using System;

namespace Zenvitor.Media.Editing
{
    /// <summary>
    /// A one-line summary of a probed file, e.g. "1920x1080 | 25 fps | 00:01:05".
    /// </summary>
    public class MediaTip
    {
        public string Text { get; set; }

        public MediaTip()
        {
        }

        public MediaTip(ConvertTask task)
        {
            var time = TimeSpan.FromTicks(task.duration * 10).ToString(@"hh\:mm\:ss");
            Text = task.VideoCount > 0 ? $"{task.in_reso_w}x{task.in_reso_h} | {task.in_framerate:0.##} fps | {time}" : $"{task.in_samplerate} Hz | {time}";
        }
    }
}
