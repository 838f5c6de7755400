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
            return this.SetClip(this.GenerateTimeLine(PreviewType.Full, size, timeLine, isTrackMuted), size, isTrackMuted);
        }

        /// <summary>
        /// This clip alone, at its pixel size kept within the rendering size.
        /// </summary>
        public override TimeLine SetPreview()
        {
            var size = CommonExt.ShrinkToFit(this.PixelSize, EditeOperate.Instance.RenderingSize);
            return this.SetClip(this.GenerateTimeLine(PreviewType.Single, size, new TimeLine()), size, false);
        }

        /// <summary>
        /// Clip times are microseconds and the header takes seconds: start 2,500,000 with duration
        /// 4,000,000 plays 2.5 to 6.5. A crop places the frame so that only CropRect shows.
        /// </summary>
        private TimeLine SetClip(TimeLine timeLine, Size size, bool isTrackMuted)
        {
            if (!this.CropRect.IsEmpty)
            {
                this.VideoContext.rect = this.GetCropPlacement(size);
            }
            this.VideoContext.header.start = this.InnerClipTime.Start_time / 1000000f;
            this.VideoContext.header.end = (this.InnerClipTime.Start_time + this.InnerClipTime.Clip_duration) / 1000000f;
            this.VideoContext.header.speed = Convert.ToSingle(this.Speed);
            this.VideoContext.header.volume = isTrackMuted || this.IsMuted ? 0 : this.Volume;
            timeLine.VideoTrack = new[] { this.VideoContext };
            return timeLine;
        }

        /// <summary>
        /// Where the whole frame goes so that CropRect (source pixels), turned and flipped with the
        /// clip, fills size, fitted and centred; the frame outside 0 to 1 is cut off. Cropping
        /// 960x540 at (480, 270) out of 1920x1080 into 960x540 gives -0.5 to 1.5 on both axes.
        /// </summary>
        private RECTF GetCropPlacement(Size size)
        {
            var turn = Matrix.Identity;
            turn.Rotate(this.Angle + (int)this.RotateFlip % 4 * 90);
            if ((int)this.RotateFlip >= 4)
            {
                turn.Scale(-1, 1);
            }
            var frame = Rect.Transform(new Rect(this.PixelSize), turn);
            var crop = Rect.Transform(this.CropRect, turn);
            var place = this.GetRect(this.CropRect.Size, size, this.Angle, true);
            double scale = place.Width / crop.Width;
            return new RECTF
            {
                left = (float)((place.Left + (frame.Left - crop.Left) * scale) / size.Width),
                right = (float)((place.Left + (frame.Right - crop.Left) * scale) / size.Width),
                top = (float)((place.Top + (frame.Top - crop.Top) * scale) / size.Height),
                bottom = (float)((place.Top + (frame.Bottom - crop.Top) * scale) / size.Height)
            };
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
