using System.IO;
using System.Linq;
using System;
using System.Collections.Generic;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Threading;
using System.Runtime.CompilerServices;
using System.Drawing;
using Zenvitor.Media.Editing.Model;
using Zenvitor.Media.Editing.Profiles;
using System.Drawing.Imaging;
using System.Xml.Serialization;

namespace Zenvitor.Media.Editing
{
    public class OutputMedia
    {
        /// <summary>
        /// Returns the current OutputMedia instance
        /// </summary>
        public static OutputMedia Current { get; private set; }
        static OutputMedia()
        {
        }
        /// <summary>
        /// Gets or sets the frame rate of the OutputVideo.
        /// </summary>
        public decimal FrameRate { get; set; } = 20M;
        /// <summary>
        /// Create an OutputMedia instance and initializes it.
        /// </summary>
        public OutputMedia()
        {
            // The most recently constructed instance replaces Current.
            OutputMedia.Current = this;
            this.MediaEditor = new MediaEditor(MediaType.VideoAudio, new ConvertTask());
            AudioTrack = new Model.AudioTrack();
            VideoTrack = new VideoTrack();
        }

        /// <summary>
        /// Gets or sets the size of the VideoTrack.
        /// </summary>
        public System.Windows.Size FrameSize { get; set; }

        /// <summary>
        /// Gets or sets  the output format info ;
        /// </summary>
        public OutputFormatInfo FormatInfo { get; set; }

        /// <summary>
        /// Gets or sets the video track.
        /// </summary>
        public VideoTrack VideoTrack { get; set; }
        
        /// <summary>
        /// Gets or sets the audio track.
        /// </summary>
        public Model.AudioTrack AudioTrack { get; set; }

        /// <summary>
        /// Gets the media editor
        /// </summary>
        public MediaEditor MediaEditor { get; }

        /// <summary>
        /// Gets or sets the subtitlelist
        /// </summary>
        public List<SubtitleInfo> SubtitleInfos { get; set; }


        /// <summary>
        /// Gets or sets the output video bitrate(Kbps)
        /// </summary>
        public long OutVbitrate { get; set; }

        /// <summary>
        /// Gets or sets the output audio bitrate (Kbps); 0 keeps the format's.
        /// </summary>
        public int OutAbitrate { get; set; }

        /// <summary>
        /// Gets or sets the ouput quality
        /// </summary>
        public int Quality { get; set; }

        /// <summary>
        /// Get the time line of the media editor for preview.
        /// </summary>
        /// <returns></returns>
        public TimeLine ToPreviewTimeLine()
        {
            return ToTimeLine(FrameSize, false);
        }

        /// <summary>
        /// Get the time line of the media editor for export.
        /// </summary>
        /// <returns></returns>
        public TimeLine ToExportTimeLine()
        {
            return ToTimeLine(FrameSize, true);
        }

        /// <summary>
        /// Play the video.
        /// </summary>
        public ConvertTask Preview()
        {
            // This returns null without touching the timeline when there is no editor or task.
            var task = MediaEditor?.Out_Convert_task;
            if (task != null)
            {
                // Fractional sizes are rounded up, so 639.5 becomes 640, and the frame never ends
                // up smaller than FrameSize. Preview always uses 44100 Hz and ignores the format's
                // sample rate.
                task.out_reso_w = Convert.ToInt32(Math.Ceiling(FrameSize.Width));
                task.out_reso_h = Convert.ToInt32(Math.Ceiling(FrameSize.Height));
                task.out_framerate = Convert.ToDouble(FrameRate);
                task.out_samplerate = 44100;

                // The source has to be reinitialised before the timeline is built and loaded.
                MediaEditor.Init_Source(true);
                Log.Info("ToPreviewTimeLine...");
                TimeLine tl = this.ToPreviewTimeLine();
                Log.Info("Track preview LoadTimeLine");
                TimelineBuilder.LoadTimeLine(tl);
                Log.Info("Track preview LoadedTimeLine");
            }

            return task;
        }

        public void MakeTimeLineEmpty()
        {
            TimelineBuilder.LoadTimeLine(new TimeLine());
        }

        /// <summary>
        /// Get the time line of the media editor
        /// </summary>
        /// <returns></returns>
        public TimeLine ToTimeLine(System.Windows.Size size, bool isOutput)
        {
            TimeLine tl = new TimeLine();

            //添加视频轨道信息
            tl = VideoTrack.ToTimeLine(size, tl, VideoTrack.IsMuted, isOutput);
            
            //添加音频轨道信息
            tl = AudioTrack.ToTimeLine(size, tl, AudioTrack.IsMuted, isOutput);

            //添加字幕信息
            if(isOutput && SubtitleInfos!=null && SubtitleInfos.Count > 0)
            {
                // The subtitles are rendered to the ASS cache file first. It is only added as a
                // track if the file actually exists afterwards, so a failed render leaves the
                // timeline without subtitles.
                SubtitleEdit.AssCommon.SetPreviewAss(SubtitleInfos, size, !SubtitleEdit.AssCommon.segmentStyle.BackgroundDataStyle.ShowBackground,true);

                if (File.Exists(SubtitleEdit.AssCommon.CacheName))
                {
                    AssContext assContext = new AssContext();
                    assContext.path = TimelineBuilder.UTF8Byte2Value(SubtitleEdit.AssCommon.CacheName);
                    assContext.font = TimelineBuilder.UTF8Byte2Value(string.Empty);
                    assContext.offset = 0;
                    assContext.start = 0;
                    // The subtitle track spans from zero to the length of the cache file, with no
                    // offset from the timeline start.
                    assContext.end = (float)MediaLib.GetAssDuration(SubtitleEdit.AssCommon.CacheName);
                    var list = new List<AssContext>();
                    list.Add(assContext);

                    // The new subtitle track is appended after any ASS tracks the video or audio
                    // tracks already added, rather than replacing them.
                    tl.AssTrack = tl.AssTrack == null ? list.ToArray() : tl.AssTrack.Concat(list.ToArray()).ToArray();
                }
            }

            return tl;
        }

        public void SetTaskPara(FormatType formatType = FormatType.Video)
        {
            // Out_Convert_task.out_file must be set before this call, since its extension drives
            // the format lookup.
            string ext = Path.GetExtension(MediaEditor.Out_Convert_task.out_file).ToLower();
            // The format is matched first by the output file's extension, compared lower-case with
            // a leading dot. It falls back to the first format of the requested type, and when a
            // match is found its profile type replaces the argument.
            FormatInfo = EditeOperate.Instance.FormatInfos.FirstOrDefault(x => "." + x.Extension == ext);
            if (FormatInfo == null)
            {
                FormatInfo = EditeOperate.Instance.FormatInfos.FirstOrDefault(x => x.FormatType == formatType);
            }

            if (FormatInfo != null)
            {
                formatType = FormatInfo.Profile.Type;
            }

            setPara(MediaEditor, FormatInfo, formatType);
        }
        private void setPara(MediaEditor mediaEditor, OutputFormatInfo formatInfo, FormatType formatType = FormatType.Video)
        {
            var arg = mediaEditor.Out_Convert_task;
            if (formatType == FormatType.Audio)
            {
                // Video fields are cleared so that an audio-only export carries no encoder,
                // resolution or frame rate over from an earlier video setting.
                mediaEditor.Out_Media_type = MediaType.Audio;
                arg.out_vcname = null;
                arg.out_reso_w = 0;
                arg.out_reso_h = 0;
                arg.out_framerate = 0;
                arg.out_vbitrate = 0;
            }
            else
            {
                // This branch and the audio fields below dereference formatInfo, so a null
                // FormatInfo throws here unless the audio branch was taken.
                mediaEditor.Out_Media_type = MediaType.VideoAudio;
                arg.out_vcname = formatInfo.VideoEncoder;
                arg.out_reso_w = Convert.ToInt32(Math.Ceiling(FrameSize.Width));
                arg.out_reso_h = Convert.ToInt32(Math.Ceiling(FrameSize.Height));
                arg.out_framerate = Convert.ToDouble(formatInfo.VideoFrameRate);
                // Format bitrates are stored in Kbps and the task expects bps, e.g. 2000 becomes
                // 2000000. The same scaling applies to the audio bitrate below.
                arg.out_vbitrate = formatInfo.VideoBitRate * 1000;
            }

            arg.out_acname = formatInfo.AudioEncoder;
            arg.out_samplerate = formatInfo.AudioSampleRate;
            arg.out_channel_layout = formatInfo.AudioChannel;
            arg.out_abitrate = (OutAbitrate > 0 ? OutAbitrate : formatInfo.AudioBitRate) * 1000;

            //设置质量优先//视频质量优先
            if (OutVbitrate <= 0)
            {
                // Without an explicit bitrate, Quality is forced to 0, so highquality ends up
                // false and qscale 0 whatever Quality holds. Note that this writes to the shared
                // OutputFormatInfo, not to a copy.
                formatInfo.Quality = 0;
            }
            else
            {
                formatInfo.Quality = Quality;
                if (formatType != FormatType.Audio)
                {
                    // An explicit bitrate overrides the format's VideoBitRate, and unlike that one
                    // it is passed through without the *1000 scaling. Audio outputs keep their
                    // zeroed video bitrate.
                    arg.out_vbitrate = (int)OutVbitrate;
                }
            }

            arg.highquality = formatInfo.Quality == 1;
            arg.qscale = formatInfo.Quality;

            // The level tracks the profile: "high" gets 4.0 and every other value, including null,
            // gets 3.0. Both fields are written on every call, audio exports included.
            if (EditeOperate.Instance.H264Profile == "high")
            {
                arg.h264_profile_level = "4.0";
            }
            else
            {
                arg.h264_profile_level = "3.0";
            }
            arg.h264_profile = EditeOperate.Instance.H264Profile;
        }   
    }    
}
