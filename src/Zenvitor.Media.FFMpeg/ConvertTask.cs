using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using FFMpegCore;

namespace Zenvitor.Media.FFMpeg
{
    /// <summary>
    /// How a task's output is prepared for joining with the others of a merge run.
    /// </summary>
    public enum ConcatType
    {
        COVERT_NONE,
        COVERT_NULLVIDEO,
        COVERT_ONLYVIDEO,
        COVERT_AUDIOVIDEO
    }

    public enum Taskstate
    {
        None,
        Running,
        Finish,
        Failed,
        Stopped
    }

    /// <summary>
    /// Progress of a conversion or of playback; times in seconds.
    /// </summary>
    public class Progress_EventData
    {
        public double currentTime;
        public double duration;
        public Taskstate taskstate;
    }

    public delegate void ProgressEventHandler(Progress_EventData data, EventArgs eventArgs);

    /// <summary>
    /// ASS style overrides for burnt-in subtitles; null fields keep the subtitle's own style.
    /// </summary>
    [Serializable]
    public class FontParam
    {
        public string pFontname;
        public string pFontSize;
        public string pPrimaryColour;
        public string pOutlineColour;
        public string pBackColour;
        public string pBold;
        public string pItalic;
        public string pUnderline;
        public string pStrikeOut;
        public string pBorderStyle;
        public string pOutLine;
        public string pShadow;
        public string pAlignment;
        public string pMarginV;

        /// <summary>
        /// The libass force_style value, e.g. "Fontname=Arial,Bold=-1".
        /// </summary>
        public string ToForceStyle()
        {
            var styles = new[]
            {
                Tuple.Create("Fontname", pFontname), Tuple.Create("Fontsize", pFontSize), Tuple.Create("PrimaryColour", pPrimaryColour),
                Tuple.Create("OutlineColour", pOutlineColour), Tuple.Create("BackColour", pBackColour), Tuple.Create("Bold", pBold),
                Tuple.Create("Italic", pItalic), Tuple.Create("Underline", pUnderline), Tuple.Create("StrikeOut", pStrikeOut),
                Tuple.Create("BorderStyle", pBorderStyle), Tuple.Create("Outline", pOutLine), Tuple.Create("Shadow", pShadow),
                Tuple.Create("Alignment", pAlignment), Tuple.Create("MarginV", pMarginV)
            };
            return string.Join(",", styles.Where(style => !string.IsNullOrEmpty(style.Item2)).Select(style => style.Item1 + "=" + style.Item2));
        }
    }

    /// <summary>
    /// An external subtitle file burnt into the video.
    /// </summary>
    [Serializable]
    public class SubtitleInfo
    {
        public string subtitles_path;
        public int codec_page = -1;
        public FontParam subtitle_params = new FontParam();
    }

    /// <summary>
    /// An external audio file that replaces the source's audio; duration in microseconds.
    /// </summary>
    [Serializable]
    public class ExternalAudioInfo
    {
        public string audio_path;
        public long duration;
    }

    /// <summary>
    /// An audio or subtitle stream of the input; stream_index is the index within the file.
    /// </summary>
    [Serializable]
    public class Stream_Info
    {
        public int stream_index;
        public string codec_name;
        public string language;
        public int channels;
        public int sample_rate;
    }

    /// <summary>
    /// A part of the input that is kept, in microseconds.
    /// </summary>
    [Serializable]
    public class ClipInfo
    {
        public long clip_start;
        public long clip_duration;
    }

    /// <summary>
    /// One conversion: the probed input (in_*) and the output settings (out_* and the edits).
    /// Durations and delays are in microseconds, bitrates in bits per second. The converter
    /// (Zenvitor.Utils.VideoConverter) probes with CommonClass.Analyse and converts with
    /// GetOutputArguments; the editor (Zenvitor.Media.Editing) probes with CheckInputMedia and
    /// exports with GetCmdargv.
    /// </summary>
    [Serializable]
    public class ConvertTask
    {
        public string in_file;
        public string in_format;
        public int in_reso_w;
        public int in_reso_h;
        public double in_framerate;
        public string in_vcname;
        public string in_acname;
        public long in_bitrate;
        public long in_vbitrate;
        public long in_abitrate;
        public int in_samplerate;
        public string in_channel_layout;
        public RotateFlipType in_rotate_flip = RotateFlipType.RotateNoneFlipNone;
        public int VideoCount;
        public int AudioCount;
        public long duration;
        public List<Stream_Info> audioList = new List<Stream_Info>();
        public List<Stream_Info> subList = new List<Stream_Info>();

        public string out_file;
        public int out_reso_w;
        public int out_reso_h;
        public string out_vcname;
        public string out_acname;
        public int out_vbitrate;
        public int out_abitrate;
        public double out_framerate;
        /// <summary>
        /// 0 keeps the source's sample rate.
        /// </summary>
        public int out_samplerate = 44100;
        public int out_channels;
        public string out_channel_layout = "stereo";
        /// <summary>
        /// -1 encodes at out_vbitrate; 0 and above is a quality scale instead.
        /// </summary>
        public int qscale = -1;
        public bool highquality;
        public string h264_profile;
        public string h264_profile_level;
        public string aspect_ratio;
        public Rectangle crop_rect;
        public int transpose;
        public bool hflip;
        public bool vflip;
        public int brightness;
        public int contrast;
        public int saturation;
        public int volume = 100;
        public double pts_rate = 1;
        public long adelay;
        public int audio_stream = -1;
        public ExternalAudioInfo external_audioinfo;
        public int subtitle_stream = -1;
        public SubtitleInfo sub_info;
        public ConcatType concat_type;
        public List<ClipInfo> clip_time_list = new List<ClipInfo>();
        public string warter_img_path;
        public Rectangle Water_rect;
        /// <summary>
        /// When above zero, the output stops after this many microseconds.
        /// </summary>
        public long max_duration;

        public ConvertTask()
        {
        }

        public ConvertTask(string file)
        {
            in_file = file;
        }

        public bool HasVideo => in_reso_w > 0 && in_reso_h > 0;

        /// <summary>
        /// Length of the output: the kept clips, or the whole input, at the playback speed.
        /// </summary>
        public TimeSpan OutDuration => TimeSpan.FromTicks(Convert.ToInt64((clip_time_list == null || clip_time_list.Count == 0 ? duration : clip_time_list.Sum(clip => clip.clip_duration)) * 10 / pts_rate));

        /// <summary>
        /// The video filter chain for the edits, e.g. "crop=320:240:0:0,hflip,scale=160:120".
        /// </summary>
        public string GetVideoFilters(bool forPreview = false)
        {
            var filters = new List<string>();
            if (crop_rect.Width > 0 && crop_rect.Height > 0)
                filters.Add($"crop={crop_rect.Width}:{crop_rect.Height}:{crop_rect.X}:{crop_rect.Y}");
            switch ((transpose % 4 + 4) % 4)
            {
                case 1: filters.Add("transpose=1"); break;
                case 2: filters.Add("transpose=1,transpose=1"); break;
                case 3: filters.Add("transpose=2"); break;
            }
            if (hflip) filters.Add("hflip");
            if (vflip) filters.Add("vflip");
            if (brightness != 0 || contrast != 0 || saturation != 0)
                filters.Add(string.Format(CultureInfo.InvariantCulture, "eq=brightness={0}:contrast={1}:saturation={2}", brightness / 100d, 1 + contrast / 100d, 1 + saturation / 100d));
            if (out_reso_w > 0 && out_reso_h > 0)
                filters.Add($"scale={out_reso_w / 2 * 2}:{out_reso_h / 2 * 2},setsar=1");
            if (!string.IsNullOrEmpty(aspect_ratio))
                filters.Add("setdar=" + aspect_ratio);
            if (sub_info != null && !string.IsNullOrEmpty(sub_info.subtitles_path))
            {
                var style = sub_info.subtitle_params?.ToForceStyle();
                filters.Add($"subtitles='{Escape(sub_info.subtitles_path)}'" + (sub_info.codec_page > 0 ? ":charenc=CP" + sub_info.codec_page : string.Empty) + (string.IsNullOrEmpty(style) ? string.Empty : $":force_style='{style}'"));
            }
            else if (subtitle_stream >= 0 && subList != null && subList.Any(info => info.stream_index == subtitle_stream))
                filters.Add($"subtitles='{Escape(in_file)}':si={subList.FindIndex(info => info.stream_index == subtitle_stream)}");
            // The kept parts are selected after the subtitles, which are timed on the source.
            if (!forPreview && clip_time_list != null && clip_time_list.Count > 0)
                filters.Add($"select='{ClipExpression()}',setpts=N/FRAME_RATE/TB");
            if (!forPreview && Math.Abs(pts_rate - 1) > 0.001)
                filters.Add(string.Format(CultureInfo.InvariantCulture, "setpts=PTS/{0}", pts_rate));
            var chain = string.Join(",", filters);
            if (!string.IsNullOrEmpty(warter_img_path))
                chain = $"{(chain.Length == 0 ? "null" : chain)}[base];movie='{Escape(warter_img_path)}'[mark];[base][mark]overlay=0:0";
            return chain;
        }

        public string GetAudioFilters()
        {
            var filters = new List<string>();
            if (clip_time_list != null && clip_time_list.Count > 0)
                filters.Add($"aselect='{ClipExpression()}',asetpts=N/SR/TB");
            if (volume != 100)
                filters.Add(string.Format(CultureInfo.InvariantCulture, "volume={0}", volume / 100d));
            if (Math.Abs(pts_rate - 1) > 0.001)
                filters.Add(string.Format(CultureInfo.InvariantCulture, "atempo={0}", pts_rate));
            if (adelay > 0)
                filters.Add($"adelay={adelay / 1000}|{adelay / 1000}");
            else if (adelay < 0)
                filters.Add(string.Format(CultureInfo.InvariantCulture, "atrim=start={0},asetpts=PTS-STARTPTS", -adelay / 1000000d));
            return string.Join(",", filters);
        }

        /// <summary>
        /// The output options of the ffmpeg command line, between the inputs and the output file.
        /// The external audio, when set, is the second input.
        /// </summary>
        public List<string> GetOutputArguments()
        {
            var args = new List<string>();
            var toVideo = HasVideo && !string.IsNullOrEmpty(out_vcname) && concat_type != ConcatType.COVERT_NULLVIDEO;
            var hasAudio = external_audioinfo != null || audio_stream >= 0;
            var toAudio = !string.IsNullOrEmpty(out_acname) && concat_type != ConcatType.COVERT_ONLYVIDEO;
            if (toVideo)
            {
                args.AddRange(new[] { "-map", "0:v:0", "-c:v", out_vcname });
                var filters = GetVideoFilters();
                if (filters.Length > 0) args.AddRange(new[] { "-vf", filters });
                if (qscale >= 0 && (out_vcname == "libx264" || out_vcname == "libvpx"))
                {
                    args.AddRange(new[] { "-crf", (16 + 2 * qscale).ToString(CultureInfo.InvariantCulture) });
                    if (out_vcname == "libvpx") args.AddRange(new[] { "-b:v", "0" });
                }
                else if (qscale >= 0) args.AddRange(new[] { "-q:v", qscale.ToString(CultureInfo.InvariantCulture) });
                else if (out_vbitrate > 0) args.AddRange(new[] { "-b:v", out_vbitrate.ToString(CultureInfo.InvariantCulture) });
                if (out_framerate > 0) args.AddRange(new[] { "-r", out_framerate.ToString(CultureInfo.InvariantCulture) });
                if (out_vcname == "libx264") args.AddRange(new[] { "-pix_fmt", "yuv420p" });
            }
            if (toAudio && (hasAudio || concat_type == ConcatType.COVERT_AUDIOVIDEO))
            {
                args.AddRange(new[] { "-map", external_audioinfo != null ? "1:a:0" : hasAudio ? "0:" + audio_stream : "1:a:0", "-c:a", out_acname });
                var filters = GetAudioFilters();
                if (filters.Length > 0) args.AddRange(new[] { "-af", filters });
                if (out_abitrate > 0) args.AddRange(new[] { "-b:a", out_abitrate.ToString(CultureInfo.InvariantCulture) });
                if (out_samplerate > 0) args.AddRange(new[] { "-ar", out_samplerate.ToString(CultureInfo.InvariantCulture) });
                if (out_channels > 0) args.AddRange(new[] { "-ac", out_channels.ToString(CultureInfo.InvariantCulture) });
                if (external_audioinfo != null || !hasAudio) args.Add("-shortest");
            }
            if (max_duration > 0) args.AddRange(new[] { "-t", (max_duration / 1000000d).ToString(CultureInfo.InvariantCulture) });
            args.AddRange(new[] { "-sn", "-map_metadata", "-1" });
            return args;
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
                argv.AddRange(new[] { "-c:a", out_acname });
                if (out_samplerate > 0)
                {
                    argv.AddRange(new[] { "-ar", out_samplerate.ToString() });
                }
                argv.AddRange(new[] { "-ac", out_channel_layout == "mono" ? "1" : "2" });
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
        /// the file cannot be read as media. Unlike CommonClass.Analyse, the size is the stored
        /// one and the turn is in in_rotate_flip.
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
                    // MKV and WebM give no bitrate for the stream: the container's stands for it.
                    task.in_vbitrate = (video.BitRate > 0 ? video.BitRate : info.Format.BitRate) ?? 0;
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
            catch (Exception)
            {
                return -1;
            }
        }

        private string ClipExpression()
        {
            return string.Join("+", clip_time_list.Select(clip => string.Format(CultureInfo.InvariantCulture, "between(t\\,{0}\\,{1})", clip.clip_start / 1000000d, (clip.clip_start + clip.clip_duration) / 1000000d)));
        }

        private static string Escape(string path)
        {
            return path.Replace("\\", "/").Replace(":", "\\:").Replace("'", "\\'");
        }
    }
}
