using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using FFMpegCore;

namespace Zenvitor.Media.Editing
{
    /// <summary>
    /// One FFmpeg job: what the input holds (in_*) and what to write (out_*). duration is in
    /// microseconds, bitrates in bits per second.
    /// </summary>
    public class ConvertTask
    {
        public string in_file;
        public int in_reso_w;
        public int in_reso_h;
        public double in_framerate;
        public long in_vbitrate;
        public long in_abitrate;
        public string in_acname;
        public int in_samplerate;
        public string in_channel_layout;
        public RotateFlipType in_rotate_flip = RotateFlipType.RotateNoneFlipNone;
        public int VideoCount;
        public int AudioCount;
        public long duration;

        public string out_file;
        public int out_reso_w;
        public int out_reso_h;
        public double out_framerate;
        public string out_vcname;
        public string out_acname;
        public long out_vbitrate;
        public long out_abitrate;
        public int out_samplerate = 44100;
        public string out_channel_layout = "stereo";
        public bool highquality;
        public int qscale;
        public string h264_profile;
        public string h264_profile_level;
        public string warter_img_path;
        public Rectangle Water_rect;

        public ConvertTask()
        {
        }

        public ConvertTask(string file) : this()
        {
            in_file = file;
        }

        /// <summary>
        /// The ffmpeg argument vector for this task, program name first. A watermark is laid over
        /// the video at Water_rect when both the image path and a positive rect are set.
        /// </summary>
        public string[] GetCmdargv()
        {
            var argv = new List<string> { "ffmpeg.exe", "-i", in_file };
            bool water = !string.IsNullOrEmpty(warter_img_path) && Water_rect.Width > 0 && Water_rect.Height > 0;
            if (VideoCount == 0 || string.IsNullOrEmpty(out_vcname))
            {
                argv.Add("-vn");
            }
            else
            {
                if (water)
                {
                    argv.AddRange(new[] { "-i", warter_img_path, "-filter_complex", $"[1:v]scale={Water_rect.Width}:{Water_rect.Height}[wm];[0:v][wm]overlay={Water_rect.X}:{Water_rect.Y}" });
                }
                argv.AddRange(new[] { "-c:v", out_vcname });
                if (out_reso_w > 0 && out_reso_h > 0)
                {
                    argv.AddRange(new[] { "-s", $"{out_reso_w}x{out_reso_h}" });
                }
                if (out_framerate > 0)
                {
                    argv.AddRange(new[] { "-r", out_framerate.ToString(CultureInfo.InvariantCulture) });
                }
                if (out_vbitrate > 0)
                {
                    argv.AddRange(new[] { "-b:v", out_vbitrate.ToString() });
                }
                if (out_vcname == "libx264" && !string.IsNullOrEmpty(h264_profile))
                {
                    argv.AddRange(new[] { "-profile:v", h264_profile, "-level", h264_profile_level });
                }
                if (highquality)
                {
                    argv.AddRange(new[] { "-preset", "slow" });
                }
            }
            if (AudioCount == 0 || string.IsNullOrEmpty(out_acname))
            {
                argv.Add("-an");
            }
            else
            {
                argv.AddRange(new[] { "-c:a", out_acname, "-ar", out_samplerate.ToString(), "-ac", out_channel_layout == "mono" ? "1" : "2" });
                if (out_abitrate > 0)
                {
                    argv.AddRange(new[] { "-b:a", out_abitrate.ToString() });
                }
            }
            argv.Add(out_file);
            argv.Add("-y");
            return argv.ToArray();
        }

        /// <summary>
        /// Probes task.in_file and fills the input fields and stream counts. Returns 0, or -1 when
        /// the file cannot be read as media.
        /// </summary>
        public static int CheckInputMedia(ConvertTask task)
        {
            try
            {
                var info = FFProbe.Analyse(task.in_file);
                task.VideoCount = info.VideoStreams.Count;
                task.AudioCount = info.AudioStreams.Count;
                if (task.VideoCount == 0 && task.AudioCount == 0)
                {
                    return -1;
                }
                task.duration = (long)(info.Duration.TotalMilliseconds * 1000);
                var video = info.PrimaryVideoStream;
                if (video != null)
                {
                    task.in_reso_w = video.Width ?? 0;
                    task.in_reso_h = video.Height ?? 0;
                    task.in_framerate = video.AverageFrameRate;
                    task.in_vbitrate = video.BitRate ?? 0;
                    var turns = ((video.Rotation % 360) + 360) % 360 / 90;
                    task.in_rotate_flip = new[] { RotateFlipType.RotateNoneFlipNone, RotateFlipType.Rotate90FlipNone, RotateFlipType.Rotate180FlipNone, RotateFlipType.Rotate270FlipNone }[turns];
                }
                var audio = info.PrimaryAudioStream;
                if (audio != null)
                {
                    task.in_acname = audio.CodecName;
                    task.in_samplerate = audio.SampleRateHz ?? 0;
                    task.in_channel_layout = audio.ChannelLayout;
                    task.in_abitrate = audio.BitRate ?? 0;
                }
                return 0;
            }
            catch (Exception ex)
            {
                Log.Error("CheckInputMedia " + task.in_file + ": " + ex.Message);
                return -1;
            }
        }
    }
}
