/*
 * Builds the video track of a TimeLine: it resets the context list, configures MediaLib's timeline
 * from the current output task, then has each item add its context in left-to-right order. With no
 * items, it uses a single placeholder context spanning TotalTime.
 */
using System.Collections.Generic;
using System.Linq;
using Zenvitor.Media.Editing.Model;

namespace Zenvitor.Media.Editing
{
    public class VideoTrack
    {
        public List<VideoContext> VideoContexts { get; set; }
        public List<VideoTrackBaseItem> Items { get; set; }
        public bool IsMuted { get; set; }
        public float TotalTime { get; set; }

        public TimeLine ToTimeLine(System.Windows.Size size, TimeLine timeLine, bool isTrackMuted = false,bool isOutput=false)
        {
            // The list is reused and cleared, so repeated calls never accumulate contexts from
            // earlier runs.
            if (VideoContexts == null)
                VideoContexts = new List<VideoContext>();
            else
                VideoContexts.Clear();


            // With no items, the given size is replaced by EditeOperate.Instance.AudioSize, and
            // the placeholder runs from 0 to TotalTime.
            if (Items == null)
            {
                Items = new List<VideoTrackBaseItem>();
                size=EditeOperate.Instance.AudioSize;

                VideoContext item=new VideoContext(true)
                {
                    header =new MediaHeader(true)
                    {
                        path= "|000000",
                        start=0,
                        end=TotalTime,
                        volume=100
                    }
                };
                VideoContexts.Add(item);
            }

            var lst = Items.OfType<VideoTrackBaseItem>().OrderBy(item => item.TrackLeft).ToList();

            // An output frame rate of 0 falls back to 20; channel layout "mono" gives 1 channel,
            // anything else 2.
            MediaLib.TimelineSet((int)OutputMedia.Current.MediaEditor.Out_Convert_task.out_framerate == 0 ? 20 : (int)OutputMedia.Current.MediaEditor.Out_Convert_task.out_framerate,
                             (int)size.Width,
                             (int)size.Height, OutputMedia.Current.MediaEditor.Out_Convert_task.out_samplerate,
                             OutputMedia.Current.MediaEditor.Out_Convert_task.out_channel_layout == "mono" ? 1 : 2, 0, isOutput, "");

            lst.ForEach(item =>
            {
                item.ToTimeLine(size, timeLine, isTrackMuted);
                VideoContexts.Add(item.VideoContext);
            });

            // Replaces any previous VideoTrack on the passed-in timeLine, which is also the object
            // returned.
            timeLine.VideoTrack = VideoContexts.ToArray();

            return timeLine;
        }
    }
}
