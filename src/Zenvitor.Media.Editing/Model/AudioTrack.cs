/*
 * Collects the audio clips of one track and appends their render contexts to a shared TimeLine.
 * ToTimeLine filters and orders the clips and asks each one to build its AudioContext. It then
 * stamps each context with the clip's split index and concatenates the result after any contexts
 * already in the timeline. GetTotalTime reports the track length in seconds.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Newtonsoft.Json;

namespace Zenvitor.Media.Editing.Model
{
    public class AudioTrack
    {
        [JsonIgnore]
        public List<AudioContext> AudioContexts;

        public List<AudioItem> Items { get; set; }

        public bool IsMuted { get; set; }

        public TimeLine ToTimeLine(Size size, TimeLine timeLine, bool isTrackMuted = false, bool isOutput = false)
        {
            // The list is reused across calls and emptied first, so each call contributes only the
            // current clips; ToArray later gives the timeline its own array.
            if (AudioContexts == null)
            {
                AudioContexts = new List<AudioContext>();
            }
            else
            {
                AudioContexts.Clear();
            }
            // If anything inside throws, this track's contexts are not appended and the timeline
            // is returned.
            try
            {
                if (Items == null) Items = new List<AudioItem>();
                // Muted clips and clips with a negative TrackLeft are skipped, and the rest go in
                // left-to-right order.
                var items = Items.OfType<AudioItem>().Where(item => !item.IsMuted && item.TrackLeft >= 0).OrderBy(item => item.TrackLeft).Distinct().ToList();

                var idx = 0;
                if (timeLine.AudioTrack != null)
                {
                    foreach (var audioContext in timeLine.AudioTrack)
                    {
                        if (audioContext.splitindex >= idx)
                        {
                            idx = audioContext.splitindex + 1;
                        }
                    }
                }

                idx = idx > 2 ? 0 : idx;

                items.ForEach(item =>
                {
                    item.ToTimeLine(size, timeLine, isTrackMuted, false);
                    if (item.HasFile)
                    {
                        var audioContext = new AudioContext();
                        audioContext = item.AudioContext;
                        audioContext.splitindex = item.Splitindex;
                        AudioContexts.Add(audioContext);
                    }
                });

                // Contexts already in the timeline, such as those of earlier tracks, are kept, and
                // this track's contexts follow them.
                timeLine.AudioTrack = timeLine.AudioTrack == null ? AudioContexts.ToArray() : timeLine.AudioTrack.Concat(AudioContexts.ToArray()).ToArray();
            }
            catch (Exception)
            {

            }

            return timeLine;
        }


        public float GetTotalTime()
        {
            float t = 0;

            if (Items != null && Items.Any())
            {
                // Clips with the same split index are summed in seconds and the longest group
                // wins: clips of 2 s and 3 s at index 0 and one of 4 s at index 1 give 5.
                t = Items.GroupBy(o => o.Splitindex).Select(o => o.Sum(i => i.InnerClipTime.Clip_duration / 1000000f)).Max();
            }
            return t;
        }

    }
}
