using Zenvitor.Media.Editing.Profiles;
using System;
using System.Globalization;
using System.Linq;
using System.Windows;

namespace Zenvitor.Media.Editing
{
    /// <summary>
    /// 描述输出格式参数信息的类
    /// </summary>
    public class OutputFormatInfo
    {
        /// <summary>
        /// 参数信息类
        /// </summary>
        public Profile Profile { get; private set; }

        /// <summary>
        /// 输出的文件扩展名
        /// </summary>
        public string Extension { get; set; }

        /// <summary>
        /// 输出格式的类型
        /// </summary>
        public FormatType FormatType { get; set; }

        /// <summary>
        /// 输出格式的视频编码器
        /// </summary>
        public string VideoEncoder { get; set; }

        /// <summary>
        /// 输出格式的视频帧率
        /// </summary>
        public decimal VideoFrameRate { get; set; }

        /// <summary>
        /// 输出格式的视频帧尺寸
        /// </summary>
        public Size VideoFrameSize { get; set; }

        /// <summary>
        /// 输出格式的视频比特率
        /// </summary>
        public int VideoBitRate { get; set; }

        /// <summary>
        /// 输出格式的音频编码器
        /// </summary>
        public string AudioEncoder { get; set; }

        /// <summary>
        /// 输出格式的音频采样率
        /// </summary>
        public int AudioSampleRate { get; set; }

        /// <summary>
        /// 输出格式的音频通道
        /// </summary>
        public string AudioChannel { get; set; }

        /// <summary>
        /// 输出格式的音频比特率
        /// </summary>
        public int AudioBitRate { get; set; }


        /// <summary>
        /// 输出格式的质量
        /// </summary>
        public int Quality { get; set; }


        /// <summary>
        /// 默认构造函数
        /// </summary>
        public OutputFormatInfo()
        {
        }


        /// <summary>
        /// 输出格式信息参数的构造函数
        /// </summary>
        /// <param name="profile">输出参数信息类</param>
        public OutputFormatInfo(Profile profile)
        {
            Profile = profile;
            Quality = 0;

            // Profile is dereferenced here with no null check, so the later null-conditional
            // accesses on Profile never take effect; a null profile throws before them.
            Extension = profile.Extension;
            FormatType = profile.Type;

            if (Profile.Type != FormatType.Audio)
            {
                // When the preset is marked default, its own video entry wins and the first listed
                // video is only the fallback; otherwise the preset is ignored.
                var videoProfile = Profile?.Preset?.Default == true ? Profile.Preset.Video ?? Profile.Videos?.FirstOrDefault() : Profile?.Videos?.FirstOrDefault();
                // The codec name is matched case-insensitively against the known video codecs; no
                // match leaves the encoder on its default.
                var videoCodec = videoProfile != null ? XmlProfiles.Instance.VideoCodecs.FirstOrDefault(info => info.Type == FormatType.Video && string.Equals(info.Name, videoProfile.Codec, StringComparison.OrdinalIgnoreCase)) : null;
                VideoEncoder = videoCodec?.Value ?? "libx264";
                // Each profile field is a string; the frame rate is parsed with the invariant culture,
                // so a value such as "29.97" parses the same under every locale.
                VideoFrameRate = Convert.ToDecimal(videoProfile?.FrameRate ?? "25", CultureInfo.InvariantCulture);
                VideoBitRate = Convert.ToInt32(videoProfile?.BitRate ?? "5451");
                // The frame size is always 1280x720 and is not taken from the profile.
                VideoFrameSize = new Size(1280, 720);

            }
            // Audio settings are filled for every format type, including video formats, using the
            // same preset-first rule as video.
            var audioProfile = Profile?.Preset?.Default == true ? Profile.Preset.Audio ?? Profile.Audios?.FirstOrDefault() : Profile?.Audios?.FirstOrDefault();
            var audioCodec = audioProfile != null ? XmlProfiles.Instance.AudioCodecs.FirstOrDefault(info => info.Type == FormatType.Audio && string.Equals(info.Name, audioProfile.Codec, StringComparison.OrdinalIgnoreCase)) : null;
            // Channels are matched only by name, with no type filter, unlike the codec lookups.
            var audioChannel = audioProfile != null ? XmlProfiles.Instance.Channels.FirstOrDefault(info => string.Equals(info.Name, audioProfile.Channels, StringComparison.OrdinalIgnoreCase)) :null ;
            AudioEncoder = audioCodec?.Value ?? "mp3";
            AudioSampleRate = Convert.ToInt32(audioProfile?.SampleRate ?? "44100");
            AudioChannel = audioChannel?.Value ?? "stereo";
            AudioBitRate = Convert.ToInt32(audioProfile?.BitRate ?? "256");
        
         }
    }
}
