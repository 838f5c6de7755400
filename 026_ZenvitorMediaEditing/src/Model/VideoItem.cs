namespace Zenvitor.Media.Editing.Model
{
    using System;
    using System.IO;
    using System.Linq;
    using System.Threading;
    using System.Windows;
    using System.Windows.Media;
    using Newtonsoft.Json;
    using Zenvitor.Media.Editing.Extension;

    /// <summary>
    /// A video clip on the video track. It is placed like an image clip, and plays the trimmed
    /// part of its source at Speed, with the source's sound unless muted.
    /// </summary>
    public class VideoItem : VideoImageItem
    {
        private bool isMark;
        private bool isDownMark;
        private bool isRightMark;

        /// <summary>
        /// Drop marks shown while clips are dragged: before, below or after this clip.
        /// </summary>
        public bool IsMark { get => this.isMark; set => this.Set("IsMark", ref this.isMark, value); }

        public bool IsDownMark { get => this.isDownMark; set => this.Set("IsDownMark", ref this.isDownMark, value); }

        public bool IsRightMark { get => this.isRightMark; set => this.Set("IsRightMark", ref this.isRightMark, value); }

        private Rect cropRect = Rect.Empty;

        /// <summary>
        /// The part of the frame kept, set by the crop and watermark-removal tools.
        /// </summary>
        public Rect CropRect { get => this.cropRect; set => this.Set("CropRect", ref this.cropRect, value); }

        /// <summary>
        /// Frames captured along the source, keyed by the times asked for.
        /// </summary>
        [JsonIgnore]
        public ObservableDictionary<long, ImageSource> ElementThumbnails { get; } = new ObservableDictionary<long, ImageSource>();

        public VideoItem()
        {
        }

        /// <summary>
        /// Starts with the whole file selected, like AudioItem.
        /// </summary>
        public VideoItem(DescriptionVideo descriptionFile)
            : base(descriptionFile)
        {
            this.InnerClipTime = new ClipTime();
            this.Task = descriptionFile.Task;
            this.SetClipTime(0, descriptionFile.DurationValue.TotalMilliseconds);
            this.Duration = descriptionFile.DurationValue.TotalSeconds;
            this.MaxTrackWidth = this.TrackWidth;
        }

        public override TimeLine ToTimeLine(Size size, TimeLine timeLine, bool isTrackMuted = false, bool isOutput = false)
        {
            return this.SetClip(this.GenerateTimeLine(PreviewType.Full, size, timeLine, isTrackMuted), isTrackMuted);
        }

        /// <summary>
        /// This clip alone, at its pixel size kept within the rendering size.
        /// </summary>
        public override TimeLine SetPreview()
        {
            var size = CommonExt.Scale2(this.PixelSize, EditeOperate.Instance.RenderingSize);
            return this.SetClip(this.GenerateTimeLine(PreviewType.Single, size, new TimeLine()), false);
        }

        /// <summary>
        /// Clip times are microseconds and the header takes seconds: start 2,500,000 with duration
        /// 4,000,000 plays 2.5 to 6.5.
        /// </summary>
        private TimeLine SetClip(TimeLine timeLine, bool isTrackMuted)
        {
            this.VideoContext.header.start = this.InnerClipTime.Start_time / 1000000f;
            this.VideoContext.header.end = (this.InnerClipTime.Start_time + this.InnerClipTime.Clip_duration) / 1000000f;
            this.VideoContext.header.speed = Convert.ToSingle(this.Speed);
            this.VideoContext.header.volume = isTrackMuted || this.IsMuted ? 0 : this.Volume;
            timeLine.VideoTrack = new[] { this.VideoContext };
            return timeLine;
        }

        /// <summary>
        /// Drops the captured frames and asks the views to request them again.
        /// </summary>
        public void RefreshThumbnails()
        {
            this.ElementThumbnails.Clear();
            this.RaisePropertyChanged("RefreshThumbnail");
        }

        /// <summary>
        /// Captures the frames at the given times that are not held yet, reusing files cached under
        /// TempDir, and adds them on the dispatcher.
        /// </summary>
        public System.Threading.Tasks.Task RequestGenThumbnails(long[] times, CancellationToken token)
        {
            return System.Threading.Tasks.Task.Run(() =>
            {
                var need = times.Where(time => !this.ElementThumbnails.ContainsKey(time)).ToArray();
                if (need.Length == 0 || token.IsCancellationRequested)
                {
                    return;
                }
                var dir = Path.Combine(EditeOperate.Instance.TempDir, "Thumbnails", this.FileName.GetMD5HashString());
                var files = MediaLib.CaptureImages(this.FileName, need, dir);
                var images = files.Select(file => file.GetThumImage()).ToArray();
                Lib.CurrentDispatcher.Invoke(() =>
                {
                    for (int i = 0; i < need.Length; i++)
                    {
                        this.ElementThumbnails[need[i]] = images[i];
                    }
                });
            }, token);
        }
    }
}
