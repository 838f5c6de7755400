using System;
using System.Collections.Generic;

namespace Zenvitor.VideoConverter.Resources
{
    /// <summary>
    /// A subtitle file chosen by the user; it wraps the engine's subtitle settings, so a cast
    /// either way hands on the same settings.
    /// </summary>
    [Serializable]
    public class SubtitleInfo
    {
        private readonly Media.FFMpeg.SubtitleInfo _info;

        public SubtitleInfo() : this(new Media.FFMpeg.SubtitleInfo())
        {
        }

        private SubtitleInfo(Media.FFMpeg.SubtitleInfo info)
        {
            _info = info;
        }

        public string SubtitlesPath
        {
            get { return _info.subtitles_path; }
            set { _info.subtitles_path = value; }
        }

        public Media.FFMpeg.FontParam SubtitleParams => _info.subtitle_params ?? (_info.subtitle_params = new Media.FFMpeg.FontParam());

        public static explicit operator Media.FFMpeg.SubtitleInfo(SubtitleInfo info) => info?._info;

        public static explicit operator SubtitleInfo(Media.FFMpeg.SubtitleInfo info) => info == null ? null : new SubtitleInfo(info);
    }

    /// <summary>
    /// An audio file chosen to replace the source's audio; Duration in microseconds.
    /// </summary>
    [Serializable]
    public class ExternalAudioInfo
    {
        private readonly Media.FFMpeg.ExternalAudioInfo _info;

        public ExternalAudioInfo() : this(new Media.FFMpeg.ExternalAudioInfo())
        {
        }

        private ExternalAudioInfo(Media.FFMpeg.ExternalAudioInfo info)
        {
            _info = info;
        }

        public string AudioPath
        {
            get { return _info.audio_path; }
            set { _info.audio_path = value; }
        }

        public long Duration
        {
            get { return _info.duration; }
            set { _info.duration = value; }
        }

        public static explicit operator Media.FFMpeg.ExternalAudioInfo(ExternalAudioInfo info) => info?._info;

        public static explicit operator ExternalAudioInfo(Media.FFMpeg.ExternalAudioInfo info) => info == null ? null : new ExternalAudioInfo(info);
    }

    /// <summary>
    /// An audio or subtitle stream of a source file, as listed for choosing.
    /// </summary>
    [Serializable]
    public class StreamInfo
    {
        public int Index { get; set; }

        public string Text { get; set; }

        public override string ToString() => Text;
    }

    /// <summary>
    /// A stored value shown through its localized text.
    /// </summary>
    [Serializable]
    public class DisplayString
    {
        public DisplayString(string value)
        {
            Value = value;
        }

        public string Value { get; }

        public override string ToString() => Languages.Get(Value);

        public override bool Equals(object obj) => obj is DisplayString other && string.Equals(Value, other.Value, StringComparison.OrdinalIgnoreCase);

        public override int GetHashCode() => (Value ?? string.Empty).ToLowerInvariant().GetHashCode();
    }

    public class SubtitleEncoding
    {
        public string Name { get; set; }

        public string CodecPage { get; set; }
    }

    /// <summary>
    /// Subtitle text encodings grouped by script; CodecPage is the Windows code page.
    /// </summary>
    public class SubtitleCharSet
    {
        public string Key { get; set; }

        public SubtitleEncoding[] Encodings { get; set; }

        public static ICollection<SubtitleCharSet> CharSets { get; } = new[]
        {
            new SubtitleCharSet { Key = "Unicode", Encodings = new[] { new SubtitleEncoding { Name = "UTF-8", CodecPage = "65001" } } },
            new SubtitleCharSet { Key = "Western", Encodings = new[] { new SubtitleEncoding { Name = "Western European (1252)", CodecPage = "1252" } } },
            new SubtitleCharSet { Key = "Chinese", Encodings = new[] { new SubtitleEncoding { Name = "Simplified Chinese (936)", CodecPage = "936" }, new SubtitleEncoding { Name = "Traditional Chinese (950)", CodecPage = "950" } } },
            new SubtitleCharSet { Key = "Japanese", Encodings = new[] { new SubtitleEncoding { Name = "Japanese (932)", CodecPage = "932" } } },
            new SubtitleCharSet { Key = "Cyrillic", Encodings = new[] { new SubtitleEncoding { Name = "Cyrillic (1251)", CodecPage = "1251" } } }
        };
    }

    /// <summary>
    /// The codecs a profile may name: Name as shown, Value the encoder, FK "1" where the codec
    /// suits 4K output.
    /// </summary>
    public class CodecInfo
    {
        public string Type { get; set; }

        public string Name { get; set; }

        public string Value { get; set; }

        public string FK { get; set; }

        public static CodecInfo[] Codecs { get; } =
        {
            new CodecInfo { Type = "Video", Name = "H.264", Value = "libx264", FK = "1" },
            new CodecInfo { Type = "Video", Name = "MPEG-4", Value = "mpeg4", FK = "0" },
            new CodecInfo { Type = "Video", Name = "VP8", Value = "libvpx", FK = "0" },
            new CodecInfo { Type = "Video", Name = "WMV2", Value = "wmv2", FK = "0" },
            new CodecInfo { Type = "Video", Name = "GIF", Value = "gif", FK = "0" },
            new CodecInfo { Type = "Audio", Name = "AAC", Value = "aac", FK = "0" },
            new CodecInfo { Type = "Audio", Name = "MP3", Value = "libmp3lame", FK = "0" },
            new CodecInfo { Type = "Audio", Name = "MP2", Value = "mp2", FK = "0" },
            new CodecInfo { Type = "Audio", Name = "Vorbis", Value = "libvorbis", FK = "0" },
            new CodecInfo { Type = "Audio", Name = "WMA", Value = "wmav2", FK = "0" },
            new CodecInfo { Type = "Audio", Name = "FLAC", Value = "flac", FK = "0" },
            new CodecInfo { Type = "Audio", Name = "PCM", Value = "pcm_s16le", FK = "0" }
        };
    }
}
