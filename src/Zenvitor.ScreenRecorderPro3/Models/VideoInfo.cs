using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Threading.Tasks;
using Zenvitor.Media.FFMpeg;
using Zenvitor.ScreenRecorderPro3.Helpers;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    /// <summary>
    /// What a media file holds (streams, codecs, size, bitrate, frame rate), probed by the
    /// FFmpeg engine when Initialize is called. OnlySign tells whether the file changed since.
    /// </summary>
    class VideoInfo : IDisposable
    {
        private readonly string filePath;

        public VideoInfo(string filePath)
        {
            this.filePath = filePath;
            OnlySign = FileDirectoryHelper.GetFileOnlySign(filePath);
        }

        public string OnlySign { get; }
        public bool IsAudio { get; private set; }
        public int VideoChannelNum { get; private set; }
        public double FileWidth { get; private set; }
        public double FileHeight { get; private set; }
        public string Vcodec { get; private set; } = "";
        public string Acodec { get; private set; } = "";
        /// <summary>Kilobits per second, as a list entry's bitrate.</summary>
        public long Bitrate { get; private set; }
        public float Fps { get; private set; }
        /// <summary>Whether Initialize also takes the first picture (OnVideoInitialImage).</summary>
        public bool NeedPictureOnInitialize { get; set; } = true;

        /// <summary>Raised when the probe has found out whether the file is sound only.</summary>
        public event Action IsAudioKnown;
        /// <summary>The first picture as PNG, with its size.</summary>
        public event Action<MemoryStream, int, int> OnVideoInitialImage;

        /// <summary>Probes the file on a worker thread.</summary>
        public void Initialize()
        {
            Task.Factory.StartNew(() =>
            {
                var task = CommonClass.Analyse(filePath);
                if (task == null)
                    return;
                VideoChannelNum = task.HasVideo ? 1 : 0;
                IsAudio = !task.HasVideo && task.audioList.Count > 0;
                FileWidth = task.in_reso_w;
                FileHeight = task.in_reso_h;
                Vcodec = task.in_vcname ?? "";
                Acodec = task.in_acname ?? "";
                Bitrate = task.in_bitrate / 1000;
                Fps = (float)task.in_framerate;
                IsAudioKnown?.Invoke();
                if (NeedPictureOnInitialize && task.HasVideo)
                {
                    using (Bitmap frame = CommonClass.GetFrame(task, TimeSpan.Zero, new Size(task.in_reso_w, task.in_reso_h)))
                    {
                        if (frame == null)
                            return;
                        var stream = new MemoryStream();
                        frame.Save(stream, ImageFormat.Png);
                        stream.Position = 0;
                        OnVideoInitialImage?.Invoke(stream, frame.Width, frame.Height);
                    }
                }
            });
        }

        /// <summary>No more events after this; a probe still running ends without them.</summary>
        public void Dispose()
        {
            IsAudioKnown = null;
            OnVideoInitialImage = null;
        }

        public override string ToString()
        {
            return string.Format("VideoInfo {0}: {1}x{2}, video {3}, audio {4}, {5} kbps, {6} fps.", filePath, FileWidth, FileHeight, Vcodec, Acodec, Bitrate, Fps);
        }
    }
}
