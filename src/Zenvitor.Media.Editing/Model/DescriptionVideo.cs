/*
 * Describes one imported media file: its probed size, duration, rotation, media and track type,
 * and a cached thumbnail. Both file constructors wrap the path in a ConvertTask and call Init.
 * Init probes the file on the dispatcher when the task reports no streams, then builds a media
 * index if streams are present. AnalyzeFile copies the probe results into the properties and
 * classifies the file by duration and stream counts. SetThumbnail must be called separately; it
 * loads or captures a PNG named after the file's path and modification time.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Runtime.ExceptionServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;
using Zenvitor.Media.Editing.Extension;
using Newtonsoft.Json;
using ImageSource = System.Windows.Media.ImageSource;
using Task = System.Threading.Tasks.Task;

namespace Zenvitor.Media.Editing.Model
{
    public class DescriptionVideo : NotifyModelBase
    {
        /// <summary>
        /// Backing field for Thumbnail, whose setter raises change notification through Set.
        /// </summary>
        [JsonIgnore] private ImageSource thumbnail;

        public double Width { get; set; }
        public double Height { get; set; }

        /// <summary>
        /// 媒体类型
        /// </summary>
        public MediaType MediaType { get; set; }

        public TrackType TrackType { get; set; }

        public ConvertTask Task { get; set; }

        public FileInfo FileInfo { get; set; }
        /// <summary>
        /// 视频时长
        /// </summary>
        public TimeSpan DurationValue { get; set; }

        public string Name { get; set; }

        /// <summary>
        /// Null while no FileInfo is set.
        /// </summary>
        public string FullPath => FileInfo?.FullName;

        public RotateFlipType RotateFlip { get; set; }

        public MediaTip MediaTip { get; set; }

        public ImageSource Thumbnail
        {
            get { return thumbnail; }
            set { Set(nameof(Thumbnail), ref thumbnail, value); }
        }

        public DescriptionVideo()
        {
        }

        public DescriptionVideo(string filename) : this()
        {
            Task =  new ConvertTask(filename);
            FileInfo = new FileInfo(filename);
            Name = FileInfo.Name;
            Init();
        }

        public DescriptionVideo(ConvertTask convertTask) : this()
        {
            Task = convertTask;
            FileInfo = new FileInfo(convertTask.in_file);
            Name = FileInfo.Name;
            Init();
        }

        protected virtual void Init()
        {
            Action action = () =>
            {
                // Probing is skipped when the task already reports a video or audio stream.
                if (Task.VideoCount == 0 && Task.AudioCount == 0)
                {
                    AnalyzeFile(FileInfo.FullName);
                }

            };
            Lib.CurrentDispatcher.Invoke((System.Action)(() => action.Invoke()));
            // The counts are checked again after the probe, so the index is built only for a file
            // with at least one stream.
            if (!(Task.VideoCount == 0 && Task.AudioCount == 0))
            {
                MediaLib.BuildIndex(FileInfo.FullName);
            }
        }

        protected bool AnalyzeFile(string filename, bool noThumbnail = false, string md5Filename = "")
        {
            // Returns false without changing any property when the file is missing or the input
            // check returns -1; an empty md5Filename falls back to filename.
            if (!File.Exists(filename))
            {
                return false;
            }
            Console.WriteLine("Begin AnalyzeFile" + filename);
            if (md5Filename == "")
                md5Filename = filename;
            if (ConvertTask.CheckInputMedia(Task) == -1)
            {
                return false;
            }
            Console.WriteLine("End AnalyzeFile");

            // Task.duration counts microseconds, and one microsecond is 10 ticks, so 5,000,000
            // becomes 5 seconds; checked makes an overflowing value throw OverflowException
            // instead of wrapping.
            DurationValue = TimeSpan.FromTicks(checked(Task.duration * 10));
            RotateFlip = Task.in_rotate_flip;
            Width = Task.in_reso_w;
            Height = Task.in_reso_h;
            var fileInfo = new FileInfo(md5Filename);
            string entityThumbnail = Path.Combine(EditeOperate.Instance.TempDir, (Path.GetFullPath(fileInfo.FullName) + fileInfo.LastWriteTime.ToString("yyMMddHHmmssfff")).GetMD5HashString(true, true));//截图
            // Anything of 0.1 second (100,000 µs) or less counts as a still image, whatever
            // streams it has.
            if (Task.duration <= 100000)
            {
                MediaType = MediaType.Image;
                TrackType = TrackType.Image;
            }
            else
            {
                if (Task.VideoCount != 0)
                {
                    MediaType = MediaType.Video;
                    // A track type that is already set is kept for video, while audio-only files
                    // are forced to Audio; a longer file with neither stream keeps its previous
                    // types.
                    TrackType = TrackType == default(TrackType) ? TrackType.Video : TrackType;
                }
                else if (Task.AudioCount != 0)
                {
                    MediaType = MediaType.Audio;
                    TrackType = TrackType.Audio;
                }
            }
            MediaTip = new MediaTip(Task);
            Console.WriteLine("end AnalyzeFile");
            return true;
        }

        public void SetThumbnail(string dir)
        {
            if (!Directory.Exists(dir))
            {
                Directory.CreateDirectory(dir);
            }
            // The name hashes the full path plus the last-write time to the millisecond, so a
            // modified file gets a new thumbnail.
            string entityThumbnail = Path.Combine(dir, (Path.GetFullPath(FileInfo.FullName) + FileInfo.LastWriteTime.ToString("yyMMddHHmmssfff")).GetMD5HashString(true, true)) + "_Thumbnail.png";
            entityThumbnail += "_Thumbnail"; //1.第二个文件名；2.归类方便清理
            entityThumbnail += ".png";
            // A cached image is loaded on the dispatcher; otherwise the capture runs on a
            // background task and the property is set on the dispatcher after the capture call
            // returns.
            if (File.Exists(entityThumbnail))
            {
                Lib.CurrentDispatcher.Invoke(() =>
                {
                    Thumbnail = entityThumbnail.GetThumImage();
                });
            }
            else
            {
                // The capture second is the duration in whole seconds minus one, clamped to 0..1:
                // a 5 s file captures at 1 s, while a 1.5 s file gives 1 - 1 = 0.
                long capturesecond = Math.Max(0, Math.Min(Task.duration / 1000000 - 1, 1)); //截图时间
                System.Threading.Tasks.Task.Run(() =>
                {
                    MediaLib.CapturePicture(FileInfo.FullName, entityThumbnail, capturesecond, 150);
                    Lib.CurrentDispatcher.Invoke(() =>
                    {
                        Thumbnail = entityThumbnail.GetThumImage();
                    });
                });
            }
        }
    }
}
