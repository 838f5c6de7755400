using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using FFMpegCore;

namespace Zenvitor.Media.FFMpeg
{
    /// <summary>
    /// The engine's entry points. Probing, conversion, joining and frame grabs are handed to
    /// FFMpegCore, which runs the ffmpeg and ffprobe programs (found on PATH, or in the folder set
    /// by the ZENVITOR_FFMPEG_DIR environment variable).
    /// </summary>
    public static class CommonClass
    {
        /// <summary>
        /// Held while a frame is drawn into a player picture or the picture is resized.
        /// </summary>
        public static readonly object pic_lock = new object();

        private static CancellationTokenSource _quit = new CancellationTokenSource();

        public static void InitFFMpegDll(bool init)
        {
            var folder = Environment.GetEnvironmentVariable("ZENVITOR_FFMPEG_DIR");
            GlobalFFOptions.Configure(options =>
            {
                options.TemporaryFilesFolder = Path.GetTempPath();
                if (!string.IsNullOrEmpty(folder)) options.BinaryFolder = folder;
            });
            if (init && _quit.IsCancellationRequested) _quit = new CancellationTokenSource();
        }

        /// <summary>
        /// Stops every running ffmpeg started by the engine.
        /// </summary>
        public static void FFMpegQuit()
        {
            _quit.Cancel();
        }

        /// <summary>
        /// Probes a media file into a task. Returns null when ffprobe cannot read it or finds
        /// neither video nor audio.
        /// </summary>
        public static ConvertTask Analyse(string file)
        {
            IMediaAnalysis analysis;
            try
            {
                analysis = FFProbe.Analyse(file);
            }
            catch (Exception)
            {
                return null;
            }
            var video = analysis.VideoStreams.FirstOrDefault(stream => stream.Disposition == null || !stream.Disposition.TryGetValue("attached_pic", out var pic) || !pic);
            var audio = analysis.PrimaryAudioStream;
            if (video == null && audio == null) return null;
            var rotated = video != null && Math.Abs(video.Rotation) % 180 == 90;
            return new ConvertTask(file)
            {
                in_format = analysis.Format.FormatName,
                in_reso_w = video == null ? 0 : (rotated ? video.Height : video.Width) ?? 0,
                in_reso_h = video == null ? 0 : (rotated ? video.Width : video.Height) ?? 0,
                in_framerate = video == null ? 0 : Math.Round(video.AverageFrameRate, 3),
                in_vcname = video?.CodecName,
                in_acname = audio?.CodecName,
                in_bitrate = analysis.Format.BitRate ?? 0,
                duration = analysis.Duration.Ticks / 10,
                audioList = analysis.AudioStreams.Select(stream => new Stream_Info { stream_index = stream.Index, codec_name = stream.CodecName, language = stream.Language, channels = stream.Channels ?? 0, sample_rate = stream.SampleRateHz ?? 0 }).ToList(),
                subList = analysis.SubtitleStreams.Select(stream => new Stream_Info { stream_index = stream.Index, codec_name = stream.CodecName, language = stream.Language }).ToList(),
                audio_stream = audio?.Index ?? -1
            };
        }

        /// <summary>
        /// Duration in microseconds, or -1 when the file is not readable media. With audioOnly, a
        /// file without an audio stream counts as unreadable.
        /// </summary>
        public static long GetMediaDuration(string file, bool audioOnly)
        {
            var task = Analyse(file);
            return task == null || audioOnly && task.audioList.Count == 0 ? -1 : task.duration;
        }

        /// <summary>
        /// A readable summary of the file's container and streams.
        /// </summary>
        public static string GetMediaInformation(string file)
        {
            try
            {
                var analysis = FFProbe.Analyse(file);
                var text = new StringBuilder();
                text.AppendLine($"File: {file}");
                text.AppendLine($"Format: {analysis.Format.FormatLongName} ({analysis.Format.FormatName})");
                text.AppendLine($"Duration: {analysis.Duration}");
                text.AppendLine($"Bit rate: {analysis.Format.BitRate / 1000:F0} kb/s");
                foreach (var stream in analysis.VideoStreams)
                    text.AppendLine(string.Format(CultureInfo.InvariantCulture, "Stream #{0} Video: {1}, {2}x{3}, {4:0.###} fps, {5} kb/s", stream.Index, stream.CodecName, stream.Width, stream.Height, stream.AverageFrameRate, stream.BitRate / 1000));
                foreach (var stream in analysis.AudioStreams)
                    text.AppendLine($"Stream #{stream.Index} Audio: {stream.CodecName}, {stream.SampleRateHz} Hz, {stream.ChannelLayout}, {stream.BitRate / 1000} kb/s");
                foreach (var stream in analysis.SubtitleStreams)
                    text.AppendLine($"Stream #{stream.Index} Subtitle: {stream.CodecName} ({stream.Language})");
                return text.ToString();
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        /// <summary>
        /// The largest centred rectangle of the given aspect ratio inside width x height, with
        /// even sides. For example 640x480 at 16:9 gives 640x360 at (0,60).
        /// </summary>
        public static void GetCropRect(ref Rectangle rect, int width, int height, double aspectRatio)
        {
            if (width <= 0 || height <= 0 || aspectRatio <= 0 || double.IsNaN(aspectRatio) || double.IsInfinity(aspectRatio))
            {
                rect = new Rectangle(0, 0, Math.Max(width, 0), Math.Max(height, 0));
                return;
            }
            int w = width, h = height;
            if (width / (double)height > aspectRatio)
                w = Convert.ToInt32(height * aspectRatio);
            else
                h = Convert.ToInt32(width / aspectRatio);
            w = Math.Max(2, w / 2 * 2);
            h = Math.Max(2, h / 2 * 2);
            rect = new Rectangle((width - w) / 2, (height - h) / 2, w, h);
        }

        /// <summary>
        /// Converts task.in_file into task.out_file. Progress reports the output time; returns 0
        /// on success, 1 when cancelled and -1 on failure.
        /// </summary>
        public static int ConvertFile(ConvertTask task, Action<Progress_EventData> progress, CancellationToken token)
        {
            using (var linked = CancellationTokenSource.CreateLinkedTokenSource(token, _quit.Token))
            {
                var total = task.OutDuration.TotalSeconds;
                                var arguments = FFMpegArguments.FromFileInput(task.in_file);
                if (task.external_audioinfo != null)
                    arguments = arguments.AddFileInput(task.external_audioinfo.audio_path);
                else if (task.audio_stream < 0 && task.concat_type == ConcatType.COVERT_AUDIOVIDEO)
                    arguments = arguments.AddDeviceInput("anullsrc=r=44100:cl=stereo", options => options.ForceFormat("lavfi"));
                var processor = arguments
                    .OutputToFile(task.out_file, true, options => options.WithCustomArgument(string.Join(" ", task.GetOutputArguments().Select(Quote))))
                    .NotifyOnProgress(time => progress?.Invoke(new Progress_EventData { currentTime = time.TotalSeconds, duration = total, taskstate = Taskstate.Running }))
                    .CancellableThrough(linked.Token);
                try
                {
                    var result = processor.ProcessSynchronously(false);
                    return result.Success ? 0 : result.Cancelled || linked.IsCancellationRequested ? 1 : -1;
                }
                catch (OperationCanceledException)
                {
                    return 1;
                }
                catch (Exception)
                {
                    return linked.IsCancellationRequested ? 1 : -1;
                }
            }
        }

        /// <summary>
        /// Joins files that share one stream layout (made by one profile) without re-encoding.
        /// Returns 0 on success and -1 on failure.
        /// </summary>
        public static int ContactFiles(string outputFile, List<string> files)
        {
            if (files == null || files.Count == 0) return -1;
            try
            {
                return FFMpegArguments.FromConcatDemuxerInput(files)
                    .OutputToFile(outputFile, true, options => options.WithCustomArgument("-map 0 -c copy"))
                    .ProcessSynchronously(false).Success && File.Exists(outputFile) ? 0 : -1;
            }
            catch (Exception)
            {
                return -1;
            }
        }

        /// <summary>
        /// One frame of the task's output at the given input time, with the edits applied, or
        /// null when none can be made.
        /// </summary>
        public static Bitmap GetFrame(ConvertTask task, TimeSpan position, Size size)
        {
            if (task == null || !task.HasVideo) return null;
            var file = Path.Combine(Path.GetTempPath(), $"zenvitor_frame_{Guid.NewGuid():N}.png");
            try
            {
                var filters = task.GetVideoFilters(true);
                if (!size.IsEmpty) filters = (filters.Length == 0 ? string.Empty : filters + ",") + $"scale={size.Width}:{size.Height}:force_original_aspect_ratio=decrease";
                FFMpegArguments.FromFileInput(task.in_file, false, options => options.WithCustomArgument("-ss " + position.TotalSeconds.ToString(CultureInfo.InvariantCulture)))
                    .OutputToFile(file, true, options => options.WithFrameCount(1).WithCustomArgument(filters.Length == 0 ? string.Empty : "-vf " + Quote(filters)))
                    .ProcessSynchronously(false);
                if (!File.Exists(file)) return null;
                using (var image = Image.FromFile(file))
                    return new Bitmap(image);
            }
            catch (Exception)
            {
                return null;
            }
            finally
            {
                try { File.Delete(file); } catch { }
            }
        }

        private static string Quote(string arg)
        {
            return arg.Length > 0 && arg.IndexOfAny(new[] { ' ', '"', '\'', ';', '[', '|', '\\' }) < 0 ? arg : "\"" + arg.Replace("\"", "\\\"") + "\"";
        }
    }
}
