using System;
using System.Collections.Concurrent;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reactive.Subjects;
using System.Threading;
using System.Windows.Forms;
using Zenvitor.Media.FFMpeg;
using Zenvitor.Utils.VideoConverter.Component;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Utilities;
using Zenvitor.VideoConverter.Resources;

namespace Zenvitor.Utils.VideoConverter.Model
{
    /// <summary>
    /// One file of the conversion list: the probed source, the output profile applied to the
    /// engine task, the user's edits and the state of its conversion. Conversions run one at a
    /// time in the order they are started, so a merge joins them in list order.
    /// </summary>
    public class ConversionTask : BindableBase, IDisposable
    {
        public enum TaskState
        {
            None,
            Waiting,
            Converting,
            ConvertSuspend
        }

        /// <summary>
        /// Unregistered copies convert 30% of the length, at most one minute
        /// (see FormTrialReminder); one minute where the length is unknown.
        /// </summary>
        private const double TrialPart = 0.3;
        private static readonly TimeSpan TrialMaximum = TimeSpan.FromMinutes(1);
        private static readonly object QueueLock = new object();
        private static System.Threading.Tasks.Task _convertQueue = System.Threading.Tasks.Task.FromResult(0);

        private Profile _outProfile;
        private int _quality;
        private TaskState _state;
        private double _progress;
        private TimeSpan _elapsedTime;
        private TimeSpan _remainingTime;
        private CancellationTokenSource _cancel;

        public static readonly ConcurrentDictionary<ConversionTask, object> Instances = new ConcurrentDictionary<ConversionTask, object>();

        private ConversionTask(string file)
        {
            FileInfo = new FileInfo(file);
            Task = CommonClass.Analyse(file);
            WatermarksSource = new SyncBindingSource { DataSource = new BindingList<Watermark>() };
            if (Task == null) return;
            InProfile = new Profile
            {
                Name = InFormat,
                Extension = FileInfo.Extension.TrimStart('.'),
                Videos = Task.HasVideo ? new[] { new ProfileVideo { Codec = Task.in_vcname, Width = Convert.ToString(Task.in_reso_w), Height = Convert.ToString(Task.in_reso_h), FrameRate = Task.in_framerate.ToString(CultureInfo.InvariantCulture) } } : new ProfileVideo[0],
                Audios = new[] { new ProfileAudio { Codec = Task.in_acname, StreamInfos = Task.audioList.Select((info, index) => new StreamInfo { Index = info.stream_index, Text = $"{index + 1}: {info.codec_name} {info.language}".Trim() }).ToArray() } },
                Subtitles = new[] { new ProfileSubtitle { StreamInfos = Task.subList.Select((info, index) => new StreamInfo { Index = info.stream_index, Text = $"{index + 1}: {info.codec_name} {info.language}".Trim() }).ToArray() } }
            };
        }

        /// <summary>
        /// Probes the file and, when it is media, registers the task with the current profile and
        /// quality. An unreadable file gives a task without Task; see IsValidMedia.
        /// </summary>
        public static ConversionTask Create(string file, bool loadThumbnail)
        {
            var conversionTask = new ConversionTask(file);
            if (!conversionTask.IsValidMedia()) return conversionTask;
            if (loadThumbnail)
                conversionTask.Thumbnail = conversionTask.IsAudio
                    ? Zenvitor.VideoConverter.Resources.Images.music_pic
                    : CommonClass.GetFrame(conversionTask.Task, TimeSpan.FromTicks(Math.Min(conversionTask.Task.duration * 10 / 2, TimeSpan.TicksPerSecond)), new Size(160, 90));
            var parameters = Singleton<ConversionParameters>.Instance;
            conversionTask.OutProfile = parameters.CurrentProfile;
            conversionTask.Quality = parameters.CurrentQuality;
            Instances[conversionTask] = null;
            return conversionTask;
        }

        public ConvertTask Task { get; }

        public FileInfo FileInfo { get; }

        public Image Thumbnail { get; private set; }

        /// <summary>
        /// The source's own format and streams, described as a profile.
        /// </summary>
        public Profile InProfile { get; }

        public Profile OutProfile
        {
            get { return _outProfile; }
            set
            {
                _outProfile = value;
                ApplyOutProfile();
                OnPropertyChanged(() => OutProfile);
            }
        }

        /// <summary>
        /// -1 custom bitrates, 0 standard, 1 high quality.
        /// </summary>
        public int Quality
        {
            get { return _quality; }
            set
            {
                _quality = value;
                ApplyOutProfile();
                OnPropertyChanged(() => Quality);
            }
        }

        public int? CustomVideoBitRate { get; set; }

        public int? CustomAudioBitRate { get; set; }

        public string DestDirectory { get; set; }

        public bool IsCrop { get; set; }

        public bool IsCropOriginal { get; set; }

        public bool IsTrimKeep { get; set; } = true;

        public BindingSource WatermarksSource { get; }

        public ConcurrentDictionary<ProfileAudio, object> AudiosHistory { get; } = new ConcurrentDictionary<ProfileAudio, object>();

        public ConcurrentDictionary<ProfileSubtitle, object> SubtitlesHistory { get; } = new ConcurrentDictionary<ProfileSubtitle, object>();

        public bool SettingTaskAudio { get; set; }

        public bool SettingTaskSubtitle { get; set; }

        public bool IsAudio => Task == null || !Task.HasVideo;

        public bool IsToAudio => OutProfile == null || OutProfile.Presets.IsNullOrEmpty() || OutProfile.Presets[0].Video == null;

        public TaskState State
        {
            get { return _state; }
            private set { SetProperty(ref _state, value, () => State); }
        }

        /// <summary>
        /// Fraction done, 0 to 1.
        /// </summary>
        public double Progress
        {
            get { return _progress; }
            private set { SetProperty(ref _progress, value, () => Progress); }
        }

        public TimeSpan ElapsedTime
        {
            get { return _elapsedTime; }
            private set { SetProperty(ref _elapsedTime, value, () => ElapsedTime); }
        }

        public TimeSpan RemainingTime
        {
            get { return _remainingTime; }
            private set { SetProperty(ref _remainingTime, value, () => RemainingTime); }
        }

        public string InFormat => FileInfo.Extension.TrimStart('.').ToUpperInvariant();

        public string OutFormat => OutProfile?.Name;

        public TimeSpan InDuration => TimeSpan.FromTicks((Task?.duration ?? 0) * 10);

        public TimeSpan OutDuration => Task?.OutDuration ?? TimeSpan.Zero;

        public long InFileSize => FileInfo.Exists ? FileInfo.Length : 0L;

        /// <summary>
        /// Size estimate from the output bitrates.
        /// </summary>
        public long OutFileSize => Task == null ? 0L : Convert.ToInt64((Task.out_vbitrate + Task.out_abitrate) * OutDuration.TotalSeconds / 8);

        public string InResolution => IsAudio ? Convert.ToString(Task?.audioList.FirstOrDefault()?.channels ?? 0) : $"{Task.in_reso_w}x{Task.in_reso_h}";

        public string OutResolution => IsToAudio ? (Task.out_channels > 0 ? Convert.ToString(Task.out_channels) : InResolution) : $"{Task.out_reso_w}x{Task.out_reso_h}";

        public bool IsValidMedia() => Task != null && (Task.HasVideo || Task.audioList.Count > 0);

        /// <summary>
        /// Queues the conversion into DestDirectory. The result gets one item (source file, output
        /// file or null when it failed or was stopped, file written in DestDirectory) and completes.
        /// Unless merging, the output is then moved to the ConvertOutputDir setting.
        /// </summary>
        public void StartConvert(Subject<Tuple<string, string, string>> result)
        {
            var cancel = _cancel = new CancellationTokenSource();
            State = TaskState.Waiting;
            Progress = 0;
            ElapsedTime = RemainingTime = TimeSpan.Zero;
            var isMerging = Singleton<ConversionParameters>.Instance.IsMerging;
            var outputDir = CallbackService.AppSettingsGet<string>("ConvertOutputDir");
            var isRegistered = CallbackService.IsRegistered();
            lock (QueueLock) _convertQueue = _convertQueue.ContinueWith(_ =>
            {
                string tempFile = null, outputFile = null;
                try
                {
                    if (cancel.IsCancellationRequested) return;
                    State = TaskState.Converting;
                    var task = Task.DeepClone();
                    if (isMerging)
                    {
                        // Merged parts are joined without re-encoding, so they share one sound
                        // format: the profile's, else the one the engine gives a part with no sound.
                        if (task.out_samplerate <= 0) task.out_samplerate = 44100;
                        if (task.out_channels <= 0) task.out_channels = 2;
                    }
                    task.out_file = tempFile = DestDirectory.GetValidPath(Path.GetFileNameWithoutExtension(FileInfo.Name), "." + (OutProfile?.Extension ?? "mp4"));
                    task.warter_img_path = RenderWatermarks(task);
                    if (!isRegistered)
                        task.max_duration = (task.OutDuration > TimeSpan.Zero ? Math.Min(Convert.ToInt64(task.OutDuration.Ticks * TrialPart), TrialMaximum.Ticks) : TrialMaximum.Ticks) / 10;
                    var started = DateTime.Now;
                    var code = CommonClass.ConvertFile(task, data =>
                    {
                        var total = task.max_duration > 0 ? Math.Min(data.duration, task.max_duration / 1000000d) : data.duration;
                        Progress = total > 0 ? Math.Min(1, data.currentTime / total) : 0;
                        ElapsedTime = DateTime.Now - started;
                        RemainingTime = Progress > 0 ? TimeSpan.FromTicks(Convert.ToInt64(ElapsedTime.Ticks * (1 - Progress) / Progress)) : TimeSpan.Zero;
                    }, cancel.Token);
                    if (task.warter_img_path != null) File.Delete(task.warter_img_path);
                    if (code != 0 || !File.Exists(tempFile))
                    {
                        // A failed or stopped run leaves a partial file behind.
                        if (File.Exists(tempFile)) File.Delete(tempFile);
                        return;
                    }
                    Progress = 1;
                    outputFile = tempFile;
                    if (!isMerging && !string.IsNullOrEmpty(outputDir))
                    {
                        outputFile = outputDir.GetValidPath(Path.GetFileName(tempFile));
                        File.Move(tempFile, outputFile);
                    }
                }
                catch (Exception ex)
                {
                    AnotarLogger.Error("Convert: " + FileInfo.FullName, ex);
                    outputFile = null;
                }
                finally
                {
                    State = TaskState.None;
                    result.OnNext(Tuple.Create(FileInfo.FullName, outputFile, tempFile));
                    result.OnCompleted();
                }
            }, System.Threading.Tasks.TaskScheduler.Default);
        }

        public void StopConvert()
        {
            _cancel?.Cancel();
        }

        /// <summary>
        /// The engine cannot hold a running conversion, so pausing only marks the task.
        /// </summary>
        public void PauseConvert()
        {
            if (State == TaskState.Converting) State = TaskState.ConvertSuspend;
        }

        public void ResumeConvert()
        {
            if (State == TaskState.ConvertSuspend) State = TaskState.Converting;
        }

        public void Dispose()
        {
            StopConvert();
            Instances.TryRemove(this, out _);
            WatermarksSource.Dispose();
        }

        /// <summary>
        /// Writes the output settings of the profile's first preset into the engine task: codecs,
        /// size (fitted to the crop when IsCrop), frame rate, and either a quality scale or the
        /// custom bitrates.
        /// </summary>
        private void ApplyOutProfile()
        {
            var preset = OutProfile?.Presets?.FirstOrDefault();
            if (Task == null || preset == null) return;
            var video = preset.Video;
            var audio = preset.Audio;
            Task.out_vcname = video == null ? null : Encoder(video.Codec);
            Task.out_acname = audio == null ? null : Encoder(audio.Codec);
            var hasSize = int.TryParse(video?.Width, NumberStyles.Any, CultureInfo.InvariantCulture, out var width) & int.TryParse(video?.Height, NumberStyles.Any, CultureInfo.InvariantCulture, out var height);
            if (!hasSize)
            {
                var turned = Task.transpose % 2 != 0;
                width = turned ? Task.in_reso_h : Task.in_reso_w;
                height = turned ? Task.in_reso_w : Task.in_reso_h;
            }
            if (IsCrop && !Task.crop_rect.IsEmpty)
            {
                var rect = new Rectangle();
                CommonClass.GetCropRect(ref rect, width, height, Task.crop_rect.Width / (double)Task.crop_rect.Height);
                width = rect.Width;
                height = rect.Height;
            }
            Task.out_reso_w = width;
            Task.out_reso_h = height;
            Task.out_framerate = double.TryParse(video?.FrameRate, NumberStyles.Any, CultureInfo.InvariantCulture, out var frameRate) ? frameRate : 0;
            Task.out_samplerate = int.TryParse(audio?.SampleRate, NumberStyles.Any, CultureInfo.InvariantCulture, out var sampleRate) ? sampleRate : 0;
            Task.out_channels = ChannelCount(audio?.Channels);
            Task.qscale = Quality < 0 ? -1 : Quality == 0 ? 5 : 2;
            Task.out_vbitrate = CustomVideoBitRate ?? (int.TryParse(video?.BitRate, NumberStyles.Any, CultureInfo.InvariantCulture, out var videoBitRate) ? videoBitRate * 1000 : (int)Math.Min(int.MaxValue, Task.in_bitrate));
            Task.out_abitrate = CustomAudioBitRate ?? (int.TryParse(audio?.BitRate, NumberStyles.Any, CultureInfo.InvariantCulture, out var audioBitRate) ? audioBitRate * 1000 : 128000);
        }

        private static string Encoder(string codec) => CodecInfo.Codecs.FirstOrDefault(info => string.Equals(info.Name, codec, StringComparison.OrdinalIgnoreCase))?.Value ?? codec;

        private static int ChannelCount(string channels)
        {
            switch ((channels ?? string.Empty).ToLowerInvariant())
            {
                case "mono": return 1;
                case "stereo": case "downmix": return 2;
                case "quad": case "4.0": return 4;
                case "5.0": case "5.0(side)": return 5;
                case "5.1": case "5.1(side)": return 6;
                case "7.1": case "7.1(wide)": return 8;
                default: return 0;
            }
        }

        /// <summary>
        /// Draws the enabled watermarks over a transparent frame of the output size and saves it as
        /// a PNG for the engine; null when there is nothing to draw.
        /// </summary>
        private string RenderWatermarks(ConvertTask task)
        {
            var watermarks = WatermarksSource.OfType<Watermark>().Where(watermark => watermark.Enabled && !watermark.Rectangle.IsEmpty && watermark.Transparency < 100 &&
                                                                                     (watermark.Type == Watermark.WatermarkType.Image ? watermark.Image != null : !string.IsNullOrEmpty(watermark.Text))).Reverse().ToArray();
            if (watermarks.Length == 0 || task.out_reso_w <= 0 || task.out_reso_h <= 0) return null;
            var file = Path.Combine(Path.GetTempPath(), $"zenvitor_watermark_{Guid.NewGuid():N}.png");
            using (var bitmap = new Bitmap(task.out_reso_w / 2 * 2, task.out_reso_h / 2 * 2, PixelFormat.Format32bppArgb))
            using (var g = Graphics.FromImage(bitmap))
            {
                foreach (var watermark in watermarks)
                {
                    var frame = new RectangleF(PointF.Empty, bitmap.Size);
                    var rectangle = new RectangleF(watermark.Rectangle.Left * frame.Width, watermark.Rectangle.Top * frame.Height, watermark.Rectangle.Width * frame.Width, watermark.Rectangle.Height * frame.Height);
                    if (watermark.Type == Watermark.WatermarkType.Image)
                        g.DrawImage(watermark.Image, Rectangle.Round(rectangle), 0, 0, watermark.Image.Width, watermark.Image.Height, GraphicsUnit.Pixel, watermark.ImageAttributes);
                    else
                        using (var brush = new SolidBrush(Color.FromArgb(255 - (int)(watermark.Transparency * 2.55), watermark.TextColor)))
                        {
                            var size = g.MeasureString(watermark.Text, watermark.TextFont);
                            g.TranslateTransform(rectangle.X, rectangle.Y);
                            g.ScaleTransform(rectangle.Width / size.Width, rectangle.Height / size.Height);
                            g.DrawString(watermark.Text, watermark.TextFont, brush, PointF.Empty);
                            g.ResetTransform();
                        }
                }
                bitmap.Save(file, ImageFormat.Png);
            }
            return file;
        }

        private static log4net.ILog AnotarLogger = log4net.LogManager.GetLogger(typeof(ConversionTask));
    }
}
