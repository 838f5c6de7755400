/*
 * Models a media clip on the timeline: its source description, a clip window into the source, and
 * its width in frames at EditeOperate.Instance.FrameRate. InnerClipTime holds microseconds,
 * SetClipTime takes milliseconds and Duration is in seconds; SetDuration and FrameRateChanged
 * convert between these and track widths, and each clip change refreshes TimeStr.
 * ToSourcePreviewTask builds a preview conversion task through overridable hooks, and
 * CreateTrackItem picks the subclass for a file.
 */
using Newtonsoft.Json;
using System;
using Log = Zenvitor.Media.Editing.Log;
using System.Windows;
using System.IO;

namespace Zenvitor.Media.Editing.Model
{
    public class TrackItem : TrackBaseItem
    {
        public ClipTime InnerClipTime;

        public int Splitindex { get; set; }

        public string FileName => this.DescriptionBase?.FileInfo?.FullName;

        public ConvertTask Task { get; set; }
        public ConvertTask OriginalTask { get; set; }

        public bool IsMuted { get; set; }

        public double Speed { get; set; } = 1;

        public int Volume { get; set; } = 100;

        public decimal FrameRate => 20;

        public DescriptionVideo DescriptionBase { get; set; }
        public string TimeStr
        {
            get { return timeStr; }
            set { Set("TimeStr", ref timeStr, value); }
        }

        string timeStr = string.Empty;

        /// <summary>
        /// Kept out of JSON; File.Exists gives false for a null path, so a missing description
        /// reads as no file.
        /// </summary>
        [JsonIgnore]
        public bool HasFile => File.Exists(DescriptionBase?.FullPath);

        public TrackItem()
        {
        }

        public TrackItem(DescriptionVideo descriptionFile) : this()
        {

        }
        public virtual TimeLine ToTimeLine(Size size, TimeLine timeLine, bool isTrackMuted = false, bool isOutput = false)
        {
            return timeLine;
        }

        /// <summary>
        /// Rescales after a frame rate change: Duration 4 s at 30 fps gives TrackWidth 120, and
        /// MaxTrackWidth becomes the whole source length in frames; DescriptionBase must be set.
        /// </summary>
        public override void FrameRateChanged()
        {
            TrackWidth = Duration * EditeOperate.Instance.FrameRate;
            MaxTrackWidth = DescriptionBase.DurationValue.TotalSeconds * EditeOperate.Instance.FrameRate;
        }

        /// <summary>
        /// startTime and duration are milliseconds: startTime 1500 stores Start_time 1,500,000, and
        /// duration 4000 gives Duration 4 s and, at 25 fps, TrackWidth 100.
        /// </summary>
        public void SetClipTime(double startTime, double duration)
        {
            InnerClipTime.Start_time = (long)(startTime * 1000);
            InnerClipTime.Clip_duration = (long)(duration * 1000);
            Duration = duration / 1000.0;
            TrackWidth = duration / 1000.0 * EditeOperate.Instance.FrameRate;
            InnerClipTimeChanged();
        }

        public void SetClipTime(double duration)
        {
            this.InnerClipTime.Clip_duration = (long)(duration * 1000);
            Duration = duration / 1000.0;
            TrackWidth = duration / 1000.0 * EditeOperate.Instance.FrameRate;
            InnerClipTimeChanged();
        }

        /// <summary>
        /// Resizes the clip in track units. With fromLeftEdge set, the left edge moves and the source point
        /// at the right edge stays fixed. Otherwise, the right edge moves and cannot pass the end
        /// of the source.
        /// </summary>
        public override void SetDuration(double trackwidth, double trackRight = -1, bool fromLeftEdge = false)
        {
            trackwidth = Math.Min(trackwidth, MaxTrackWidth);
            // Start_time in microseconds to frames: 2,000,000 at 25 fps is frame 50.
            var startframe = InnerClipTime.Start_time / 1000.0 / 1000.0 * EditeOperate.Instance.FrameRate;
            if (fromLeftEdge)
            {
                // Width is capped at start plus current width so the left edge cannot pass the
                // source start; with start 50, width 100 and a request of 200, width becomes 150,
                // start 0, and the right edge stays at source frame 150.
                trackwidth = Math.Min(trackwidth, startframe + TrackWidth);
                startframe = startframe + TrackWidth - trackwidth;
                StretchTrackLeft = trackRight - trackwidth;
            }
            else
            {
                // With MaxTrackWidth 250 and start 50, width is capped at 200.
                var maxwidth = MaxTrackWidth - startframe;
                trackwidth = Math.Min(trackwidth, maxwidth);
            }
            InnerClipTime.Start_time = (long)(startframe * 1000 * 1000 / EditeOperate.Instance.FrameRate);
            SetClipTime(startframe * 1000 / EditeOperate.Instance.FrameRate, trackwidth * 1000 / EditeOperate.Instance.FrameRate);
        }

        /// <summary>
        /// Formats whole seconds from microseconds: Start_time 65,000,000 and Clip_duration
        /// 10,000,000 give "00:01:05 - 00:01:15".
        /// </summary>
        public void InnerClipTimeChanged()
        {
            RaisePropertyChanged("SelectionTime");
            this.TimeStr = TimeSpan.FromMilliseconds((InnerClipTime.Start_time / 1000.0)).ToString(@"hh\:mm\:ss") + " - "
                + TimeSpan.FromMilliseconds(InnerClipTime.Start_time / 1000.0 + InnerClipTime.Clip_duration / 1000.0).ToString(@"hh\:mm\:ss");
        }

        public void ClipTimeAdjust()
        {
            // The cast truncates the source length to whole seconds before scaling to
            // microseconds, so a 10.7 s source gives 10,000,000; a start that would run past it is
            // pulled back, e.g. start 8 s with duration 5 s becomes start 5 s.
            var maxDur = (long)this.DescriptionBase.DurationValue.TotalSeconds * 1000 * 1000;
            if (InnerClipTime.Clip_duration > maxDur)
            {
                InnerClipTime.Clip_duration = maxDur;
                Duration = InnerClipTime.Clip_duration / 1000.0 / 1000.0;
            }

            if (InnerClipTime.Start_time + InnerClipTime.Clip_duration > maxDur)
            {
                InnerClipTime.Start_time = maxDur - InnerClipTime.Clip_duration;
            }
        }

        public ConvertTask ToSourcePreviewTask()
        {
            return ToSourcePreviewTask(SetPreview);
        }

        public virtual TimeLine SetPreview()
        {
            return new TimeLine();
        }

        /// <summary>
        /// Starts from the stored Task if set, loads the generated timeline into TimelineBuilder,
        /// then lets InitSourcePreviewTask fill the task and report its streams. Video input copies
        /// the output size and frame rate, audio input is fixed to 32-bit float PCM at 44100 Hz
        /// stereo, and an absent stream gets count 0.
        /// </summary>
        public ConvertTask ToSourcePreviewTask(Func<TimeLine> ScriptGenerator)
        {
            var task = Task;
            if (task == null)
            {
                task = new ConvertTask();
            }

            var timeLine = ScriptGenerator();
            Log.Info("Sigle preview LoadTimeLine");
            TimelineBuilder.LoadTimeLine(timeLine);
            var type = InitSourcePreviewTask(ref task);
            if ((type & MediaType.Video) == 0)
            {
                task.VideoCount = 0;
            }
            else
            {
                task.VideoCount = 1;
                task.in_reso_h = task.out_reso_h;
                task.in_reso_w = task.out_reso_w;
                task.in_framerate = task.out_framerate;
            }

            if ((type & MediaType.Audio) == 0)
            {
                task.AudioCount = 0;
            }
            else
            {
                task.AudioCount = 1;
                task.in_acname = "pcm_f32le";
                task.in_samplerate = 44100;
                task.in_channel_layout = "stereo";
            }

            return task;
        }

        protected virtual MediaType InitSourcePreviewTask(ref ConvertTask task)
        {
            return MediaType.VideoAudio;
        }

        /// <summary>
        /// Only a media type exactly equal to Video gives a VideoItem; every other value,
        /// VideoAudio included, gives an AudioItem.
        /// </summary>
        public static TrackItem CreateTrackItem(string file)
        {
            DescriptionVideo media = new DescriptionVideo(file);
            TrackItem newTimeItem = null;
            if (media.MediaType == MediaType.Video)
            {
                newTimeItem = new VideoItem(media);
            }
            else
            {
                newTimeItem = new AudioItem(media);
            }

            return newTimeItem;
        }
    }
}
