using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using Zenvitor.Media.Editing.Overlay;

namespace Zenvitor.Media.Editing
{
    /// <summary>
    /// Hands a TimeLine to MediaLib.dll, which previews or exports it as the "custom" source.
    /// </summary>
    public static class TimelineBuilder
    {
        [DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int SetTimeLine(VideoContext[] videoTrack, int videoCount, AudioContext[] audioTrack, int audioCount,
            SubVideoContext[] subVideoTrack, int subVideoCount, TextVideoContext[] textVideoTrack, int textVideoCount,
            FilterContext[] filterTrack, int filterCount, SubVideoContext[] overlayTrack, int overlayCount,
            AssContext[] assTrack, int assCount, uint backColor);

        /// <summary>
        /// Replaces the engine's timeline; an empty TimeLine clears it.
        /// </summary>
        public static int LoadTimeLine(TimeLine timeLine)
        {
            return SetTimeLine(timeLine.VideoTrack, timeLine.VideoTrack?.Length ?? 0, timeLine.AudioTrack, timeLine.AudioTrack?.Length ?? 0,
                timeLine.SubVideoTrack, timeLine.SubVideoTrack?.Length ?? 0, timeLine.TextVideoTrack, timeLine.TextVideoTrack?.Length ?? 0,
                timeLine.FilterTrack, timeLine.FilterTrack?.Length ?? 0, timeLine.OverlayTrack, timeLine.OverlayTrack?.Length ?? 0,
                timeLine.AssTrack, timeLine.AssTrack?.Length ?? 0, timeLine.BackColor);
        }

        /// <summary>
        /// True when some video or audio clip lasts longer than zero, so there is something to
        /// export. A placeholder spanning 0 to 0 counts as empty.
        /// </summary>
        public static bool IfNotEmpty(TimeLine timeLine)
        {
            return (timeLine.VideoTrack ?? new VideoContext[0]).Any(o => o.header.end > o.header.start)
                || (timeLine.AudioTrack ?? new AudioContext[0]).Any(o => o.header.end > o.header.start)
                || (timeLine.SubVideoTrack ?? new SubVideoContext[0]).Any(o => o.header.end > o.header.start)
                || (timeLine.OverlayTrack ?? new SubVideoContext[0]).Any(o => o.header.end > o.header.start);
        }

        /// <summary>
        /// Copies the text as NUL-terminated UTF-8 to unmanaged memory for the engine to read.
        /// </summary>
        public static IntPtr UTF8Byte2Value(string value)
        {
            var bytes = Encoding.UTF8.GetBytes((value ?? "") + "\0");
            var ptr = Marshal.AllocHGlobal(bytes.Length);
            Marshal.Copy(bytes, 0, ptr, bytes.Length);
            return ptr;
        }
    }
}
