using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using log4net;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Models.WXFFMPEG;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    /// <summary>
    /// The file jobs of the file list (export, compression, merge, repair), each one ffmpeg run
    /// through FFmpegConvert, which reports the output time as progress.
    /// </summary>
    abstract class VideoJob : IDisposable
    {
        protected readonly ILog log;
        private FFmpegConvert ffmpeg;
        private bool stopped;

        protected VideoJob()
        {
            log = LogManager.GetLogger(GetType());
        }

        public ConvertState State { get; private set; } = ConvertState.None;
        public string LastError { get; protected set; } = "";
        /// <summary>The output is sound only: ffmpeg's progress lines then begin with "size=".</summary>
        protected bool AudioOnly { get; set; }

        protected abstract void OnStateChanged();

        /// <summary>Percent done, 0 to 100.</summary>
        protected abstract void OnProgress(int percent);

        protected void SetState(ConvertState state)
        {
            State = state;
            OnStateChanged();
        }

        /// <summary>
        /// Runs ffmpeg with arguments for an output of totalSeconds into dstFile: Completed when
        /// the file was made, Errored otherwise, nothing more when Stop was called.
        /// </summary>
        protected bool Run(string arguments, double totalSeconds, string dstFile)
        {
            log.InfoFormat("ffmpeg {0}", arguments);
            ffmpeg = new FFmpegConvert { ConvertSource = AudioOnly ? "audioExtract" : "videoConvert" };
            bool ran = ffmpeg.StartConvert(arguments, 0, totalSeconds > 0 ? 100 / totalSeconds : 0,
                percent => OnProgress(Math.Min(100, Math.Max(0, percent))));
            ffmpeg = null;
            if (stopped)
                return false;
            if (ran && File.Exists(dstFile) && new FileInfo(dstFile).Length > 0)
            {
                // ffmpeg's last progress line is the last frame's time, short of the end.
                OnProgress(100);
                return true;
            }
            LastError = FFmpegConvert.FFpegLog.Trim().Split('\n').LastOrDefault() ?? "";
            return false;
        }

        protected void RunAsync(Func<bool> job)
        {
            stopped = false;
            SetState(ConvertState.Coverting);
            Task.Factory.StartNew(() =>
            {
                bool ok = false;
                try
                {
                    ok = job();
                }
                catch (Exception e)
                {
                    LastError = e.Message;
                    log.Error("Video job failed.", e);
                }
                if (!stopped)
                    SetState(ok ? ConvertState.Completed : ConvertState.Errored);
            });
        }

        protected void Stop()
        {
            stopped = true;
            ffmpeg?.CloseConvert();
            SetState(ConvertState.None);
        }

        public virtual void Dispose()
        {
            if (State == ConvertState.Coverting)
                Stop();
        }

        protected static string Quote(string path)
        {
            return "\"" + path + "\"";
        }

        protected static string FormatNumber(double value)
        {
            return value.ToString("0.###", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Input i's sound in a filter graph: its own, or, for a file without sound (a recording
        /// made without), silence as long as the file, from a chain added to silence.
        /// </summary>
        protected static string Sound(string file, int i, ref string silence)
        {
            var media = Zenvitor.Media.FFMpeg.CommonClass.Analyse(file);
            if (media == null || media.audioList.Count > 0)
                return "[" + i + ":a]";
            silence += "anullsrc=r=44100:cl=stereo,atrim=duration=" + FormatNumber(media.duration / 1e6) + "[s" + i + "];";
            return "[s" + i + "]";
        }
    }

    /// <summary>
    /// Exports SrcFile between StartTime and EndTime (ms) to DstFile at the player's speed, with
    /// the bitrate and frame rate, the watermark image (the edit view's watermark layer, at the
    /// size it is shown) stretched over the video, the removed-watermark area
    /// (RemoveRound, "left,top,width,height" as fractions) blurred out, and the title and credit
    /// images before and after.
    /// </summary>
    class VideoConverter : VideoJob
    {
        public string SrcFile { get; set; }
        public string DstFile { get; set; }
        public long StartTime { get; set; }
        public long EndTime { get; set; }
        /// <summary>Kilobits per second.</summary>
        public long VideoBitrate { get; set; }
        public float VideoFps { get; set; }
        public int VideoWidth { get; set; }
        public int VideoHeight { get; set; }
        public MemoryStream WatermarkImageStream { get; set; }
        public string RemoveRound { get; set; }
        public string HeadImagePath { get; set; } = "";
        public string TailImagePath { get; set; } = "";

        /// <summary>The playback speed in percent (125 for 1.25x).</summary>
        public event Func<int> GetVedioSpeed;
        /// <summary>Percent done.</summary>
        public event Action<long> ConvertTick = a => { };
        /// <summary>Done and total, for sound-only exports.</summary>
        public event Action<long, long> ConvertAudioTick = (a, b) => { };
        public event Action ConvertStateChanged = () => { };
        /// <summary>Asked when the watermark cannot be added: true exports without it.</summary>
        public Func<bool> WatermarkFailedCallback { get; set; }

        /// <summary>Seconds each title or credit image is shown.</summary>
        private const int ImageSeconds = 3;

        protected override void OnStateChanged()
        {
            ConvertStateChanged();
        }

        protected override void OnProgress(int percent)
        {
            if (!AudioOnly)
                ConvertTick(percent);
            else
                ConvertAudioTick(percent, 100);
        }

        public void StartConvert()
        {
            RunAsync(Convert);
        }

        public void StopConvert()
        {
            Stop();
        }

        private bool Convert()
        {
            double speed = (GetVedioSpeed?.Invoke() ?? 100) / 100.0;
            if (speed <= 0) speed = 1;
            double seconds = (EndTime - StartTime) / 1000.0 / speed;
            // The list's sound export gives the video's size with an .mp3 name.
            AudioOnly = VideoWidth <= 0 || VideoHeight <= 0 || Path.GetExtension(DstFile).ToLower() == ".mp3";
            bool hasVideo = !AudioOnly;

            string watermark = null;
            if (hasVideo && WatermarkImageStream != null && WatermarkImageStream.Length > 0)
            {
                try
                {
                    watermark = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".png");
                    File.WriteAllBytes(watermark, WatermarkImageStream.ToArray());
                }
                catch (Exception e)
                {
                    log.Error("Watermark image not written.", e);
                    watermark = null;
                    if (WatermarkFailedCallback == null || !WatermarkFailedCallback())
                    {
                        LastError = e.Message;
                        return false;
                    }
                }
            }

            var filters = new List<string>();
            if (hasVideo && TryParseRound(RemoveRound, out double l, out double t, out double w, out double h))
            {
                // delogo takes only an area inside the frame's outer pixels: one at an edge is cut to it.
                int x = Math.Max(1, (int)(l * VideoWidth)), y = Math.Max(1, (int)(t * VideoHeight));
                filters.Add(string.Format(CultureInfo.InvariantCulture, "delogo=x={0}:y={1}:w={2}:h={3}", x, y,
                    Math.Max(1, Math.Min((int)(w * VideoWidth), VideoWidth - 1 - x)), Math.Max(1, Math.Min((int)(h * VideoHeight), VideoHeight - 1 - y))));
            }
            if (Math.Abs(speed - 1) > 0.001)
                filters.Add("setpts=PTS/" + FormatNumber(speed));
            string video = string.Join(",", filters);

            bool withImages = hasVideo && (File.Exists(HeadImagePath) || File.Exists(TailImagePath));
            string main = withImages ? Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + Path.GetExtension(DstFile)) : DstFile;
            string args = "-ss " + FormatNumber(StartTime / 1000.0) + " -t " + FormatNumber((EndTime - StartTime) / 1000.0) + " -i " + Quote(SrcFile);
            if (watermark != null)
                args += " -i " + Quote(watermark) + " -filter_complex " + Quote("[0:v]" + (video.Length > 0 ? video : "null") + "[v];[1:v]scale=" + VideoWidth + ":" + VideoHeight + "[w];[v][w]overlay=0:0");
            else if (video.Length > 0)
                args += " -vf " + Quote(video);
            if (Math.Abs(speed - 1) > 0.001)
                args += " -af " + Quote("atempo=" + FormatNumber(speed));
            if (hasVideo && VideoBitrate > 0)
                args += " -b:v " + VideoBitrate + "k";
            if (hasVideo && VideoFps > 0)
                args += " -r " + FormatNumber(VideoFps);
            args += " " + Quote(main) + " -y";

            bool ok = Run(args, seconds, main);
            if (watermark != null)
                FileDirectoryHelper.TryDelFile(watermark);
            if (!ok || !withImages)
                return ok;

            var parts = new List<string>();
            if (File.Exists(HeadImagePath)) parts.Add(MakeImageClip(HeadImagePath, main));
            parts.Add(main);
            if (File.Exists(TailImagePath)) parts.Add(MakeImageClip(TailImagePath, main));
            ok = !parts.Contains(null) && Concat(parts, DstFile, seconds + ImageSeconds * (parts.Count - 1));
            parts.ForEach(p => FileDirectoryHelper.TryDelFile(p));
            return ok;
        }

        /// <summary>A clip of the image, the size and format of the exported video, with silence.</summary>
        private string MakeImageClip(string image, string like)
        {
            string clip = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + Path.GetExtension(like));
            string args = "-loop 1 -t " + ImageSeconds + " -i " + Quote(image) + " -f lavfi -t " + ImageSeconds + " -i anullsrc=r=44100:cl=stereo"
                + " -vf " + Quote(string.Format("scale={0}:{1},setsar=1", VideoWidth / 2 * 2, VideoHeight / 2 * 2))
                + (VideoFps > 0 ? " -r " + FormatNumber(VideoFps) : "") + " -pix_fmt yuv420p -shortest " + Quote(clip) + " -y";
            return Run(args, ImageSeconds, clip) ? clip : null;
        }

        /// <summary>Joins the parts one after another (re-encoded, so their formats may differ a little).</summary>
        internal bool Concat(List<string> parts, string dstFile, double seconds)
        {
            string inputs = string.Join(" ", parts.Select(p => "-i " + Quote(p)));
            string silence = "";
            string streams = string.Concat(parts.Select((p, i) => "[" + i + ":v]" + Sound(p, i, ref silence)));
            string args = inputs + " -filter_complex " + Quote(silence + streams + "concat=n=" + parts.Count + ":v=1:a=1[v][a]") + " -map [v] -map [a] " + Quote(dstFile) + " -y";
            return Run(args, seconds, dstFile);
        }

        private static bool TryParseRound(string round, out double l, out double t, out double w, out double h)
        {
            l = t = w = h = 0;
            var parts = (round ?? "").Split(',');
            return parts.Length == 4
                && double.TryParse(parts[0], NumberStyles.Float, CultureInfo.InvariantCulture, out l) && double.TryParse(parts[1], NumberStyles.Float, CultureInfo.InvariantCulture, out t)
                && double.TryParse(parts[2], NumberStyles.Float, CultureInfo.InvariantCulture, out w) && double.TryParse(parts[3], NumberStyles.Float, CultureInfo.InvariantCulture, out h)
                && w > 0 && h > 0;
        }
    }

    /// <summary>
    /// Compresses SrcFile at one of three qualities (VideoCompressQuality: high, middle, low),
    /// which lower the video bitrate to 70, 50 or 30 percent of the source's.
    /// </summary>
    class VideoCompressor : VideoJob
    {
        private static readonly double[] QualityRates = { 0.7, 0.5, 0.3 };
        private readonly int recMode;
        private readonly int bitrate;
        private readonly long duration;
        /// <summary>Seconds to compress from the start; 0 for the whole file.</summary>
        private int time;

        /// <param name="recMode">how the file was recorded (AppSettings.RecPriority's index)</param>
        /// <param name="bitrate">the source's video bitrate in kilobits per second (the list entry's)</param>
        /// <param name="duration">the source's duration in milliseconds</param>
        public VideoCompressor(string srcFile, int recMode, int fps, int bitrate, long duration)
        {
            SrcFile = srcFile;
            SrcFileFps = fps;
            this.recMode = recMode;
            this.bitrate = bitrate;
            this.duration = duration;
        }

        public string SrcFile { get; }
        public int SrcFileFps { get; }
        /// <summary>The user went on with the trial: only the trial part of the file is compressed.</summary>
        public bool IsTrialRecContinue { get; set; }
        public event Action CompressStateChanged = () => { };
        public event Action<int> ConvertTick = a => { };

        protected override void OnStateChanged()
        {
            CompressStateChanged();
        }

        protected override void OnProgress(int percent)
        {
            ConvertTick(percent);
        }

        /// <summary>The expected sizes in bytes of the three qualities.</summary>
        public void CalcCompressSize(out long highSize, out long middleSize, out long lowSize)
        {
            long size = File.Exists(SrcFile) ? new FileInfo(SrcFile).Length : 0;
            highSize = (long)(size * QualityRates[0]);
            middleSize = (long)(size * QualityRates[1]);
            lowSize = (long)(size * QualityRates[2]);
        }

        public void SetTime(int seconds)
        {
            time = seconds;
        }

        public void StartCompress(string dstFile, int mode)
        {
            Compress(dstFile, mode, IsTrialRecContinue && !RegisterMgr.IsRegistered ? RegisterMgr.TrialRecMinutes : 0);
        }

        /// <summary>With trialMinutes above 0, only the trial part of the file is compressed.</summary>
        internal void Compress(string dstFile, int mode, int trialMinutes)
        {
            double rate = QualityRates[Math.Max(0, Math.Min(QualityRates.Length - 1, mode))];
            // The main list gives no duration (0): it is read from the file; where it cannot be,
            // the trial limit still holds.
            long length = duration > 0 ? duration / 1000 : Zenvitor.Media.FFMpeg.CommonClass.GetMediaDuration(SrcFile, false) / 1000000;
            long seconds = time > 0 && (length <= 0 || time < length) ? time : length;
            if (trialMinutes > 0)
                seconds = seconds > 0 ? Math.Min(seconds, trialMinutes * 60) : trialMinutes * 60;
            long videoBitrate = (long)(bitrate * rate);
            string args = "-i " + Quote(SrcFile) + (seconds > 0 && (length <= 0 || seconds < length) ? " -t " + seconds : "")
                + (videoBitrate > 0 ? " -b:v " + videoBitrate + "k" : " -crf " + (23 + 5 * mode))
                + " " + Quote(dstFile) + " -y";
            log.InfoFormat("Compress {0}, rec mode {1}.", SrcFile, recMode);
            RunAsync(() => Run(args, seconds, dstFile));
        }

        public void StopCompress()
        {
            Stop();
        }
    }

    /// <summary>Joins the files of the list, in order, at the given size ("WxH", or the first file's).</summary>
    class VideoMerge : VideoJob
    {
        private readonly string resolution;

        public VideoMerge(List<RecordAVFile> fileList, string resolution)
        {
            FileList = fileList;
            this.resolution = resolution;
        }

        public List<RecordAVFile> FileList { get; }
        public string dstFilePath;
        /// <summary>The file that was missing when the merge failed for it.</summary>
        public string ErrorPath { get; private set; }
        public event Action MergeStateChanged = () => { };
        public event Action<int> ConvertTick = a => { };

        protected override void OnStateChanged()
        {
            MergeStateChanged();
        }

        protected override void OnProgress(int percent)
        {
            ConvertTick(percent);
        }

        public void StartCompress(string dstFile)
        {
            dstFilePath = dstFile;
            ErrorPath = FileList.FirstOrDefault(f => !File.Exists(f.FullPath))?.FullPath;
            if (ErrorPath != null)
            {
                LastError = Localization.Localization.Get("FileNotFound");
                SetState(ConvertState.Errored);
                return;
            }
            var files = FileList.Select(f => f.FullPath).ToList();
            double seconds = FileList.Sum(f => double.TryParse(f.Duration, out double d) ? d : 0);
            RunAsync(() => Merge(files, dstFile, seconds));
        }

        /// <summary>Joins the files (paths) into dstFile, an output of seconds.</summary>
        internal bool Merge(List<string> files, string dstFile, double seconds)
        {
            var first = string.IsNullOrEmpty(resolution) ? Zenvitor.Media.FFMpeg.CommonClass.Analyse(files[0]) : null;
            string size = first != null ? first.in_reso_w + ":" + first.in_reso_h : (resolution ?? "").Replace('x', ':');
            string inputs = string.Join(" ", files.Select(f => "-i " + Quote(f)));
            string scaled = string.Concat(files.Select((f, i) => "[" + i + ":v]" + (size.Length > 0 ? "scale=" + size + "," : "") + "setsar=1[v" + i + "];"));
            string silence = "";
            string streams = string.Concat(files.Select((f, i) => "[v" + i + "]" + Sound(f, i, ref silence)));
            string args = inputs + " -filter_complex " + Quote(silence + scaled + streams + "concat=n=" + files.Count + ":v=1:a=1[v][a]") + " -map [v] -map [a] " + Quote(dstFile) + " -y";
            return Run(args, seconds, dstFile);
        }

        public void StopMerge()
        {
            Stop();
        }
    }

    /// <summary>Rewrites a recording that was not finished (BrokenFilePath) as a playable file.</summary>
    class VideoRepair
    {
        public string BrokenFilePath { get; set; }
        public string RepairFilePath { get; set; }
        public bool Result { get; private set; }

        public bool DoRepair()
        {
            Result = File.Exists(BrokenFilePath)
                && new FFmpegConvert().StartConvert("-i \"" + BrokenFilePath + "\" -c copy \"" + RepairFilePath + "\" -y", 0, 0, null)
                && File.Exists(RepairFilePath) && new FileInfo(RepairFilePath).Length > 0;
            return Result;
        }
    }

    /// <summary>
    /// The protected copy (.xws) a trial recording is kept as until it is renewed. The protected
    /// format is the native engine's, which is not here: DoEncryption makes nothing and says so.
    /// </summary>
    class VideoEncryption
    {
        public string OriginalFilePath { get; set; }
        public string EncryptionFilePath { get; set; }

        public bool DoEncryption()
        {
            return false;
        }
    }

    /// <summary>What the computer does after a recording when the user chose it.</summary>
    static class SystemOperation
    {
        public static bool ShutDown()
        {
            return Start("shutdown", "/s /t 30");
        }

        public static bool GoSleep()
        {
            return Start("rundll32.exe", "powrprof.dll,SetSuspendState 0,1,0");
        }

        private static bool Start(string file, string args)
        {
            try
            {
                Process.Start(new ProcessStartInfo(file, args) { CreateNoWindow = true, UseShellExecute = false });
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
