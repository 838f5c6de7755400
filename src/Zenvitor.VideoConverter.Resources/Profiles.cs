using System;
using System.Linq;
using System.Xml.Serialization;

namespace Zenvitor.VideoConverter.Resources
{
    /// <summary>
    /// The built-in output profiles, read from <see cref="Documents.profile"/>.
    /// </summary>
    [XmlRoot("Profiles")]
    public class XmlProfiles
    {
        [XmlElement("Profile")]
        public Profile[] Profiles { get; set; }
    }

    /// <summary>
    /// An output format: its container extension, the presets offered and the codecs allowed.
    /// A source file's own streams are described the same way.
    /// </summary>
    [Serializable]
    public class Profile
    {
        public Profile()
        {
        }

        public Profile(Profile profile)
        {
            Name = profile.Name;
            Extension = profile.Extension;
            Presets = profile.Presets?.ToArray();
            Videos = profile.Videos?.ToArray();
            Audios = profile.Audios?.ToArray();
            Subtitles = profile.Subtitles?.ToArray();
        }

        [XmlAttribute] public string Name { get; set; }

        [XmlAttribute] public string Extension { get; set; }

        [XmlArrayItem("Preset")] public ProfilePreset[] Presets { get; set; }

        [XmlArrayItem("Video")] public ProfileVideo[] Videos { get; set; }

        [XmlArrayItem("Audio")] public ProfileAudio[] Audios { get; set; }

        [XmlIgnore] public ProfileSubtitle[] Subtitles { get; set; }

        public override bool Equals(object obj) => obj is Profile other && string.Equals(Name, other.Name, StringComparison.OrdinalIgnoreCase);

        public override int GetHashCode() => (Name ?? string.Empty).ToLowerInvariant().GetHashCode();

        public override string ToString() => Name;
    }

    [Serializable]
    public class ProfilePreset
    {
        public ProfilePreset()
        {
        }

        public ProfilePreset(ProfilePreset preset)
        {
            Guid = preset.Guid;
            Key = preset.Key;
            Name = preset.Name;
            Video = preset.Video;
            Audio = preset.Audio;
            Videos = preset.Videos?.ToArray();
            Audios = preset.Audios?.ToArray();
        }

        [XmlAttribute] public Guid Guid { get; set; }

        [XmlAttribute] public string Key { get; set; }

        [XmlAttribute] public string Name { get; set; }

        public ProfileVideo Video { get; set; }

        public ProfileAudio Audio { get; set; }

        [XmlArrayItem("Video")] public ProfileVideo[] Videos { get; set; }

        [XmlArrayItem("Audio")] public ProfileAudio[] Audios { get; set; }

        /// <summary>
        /// Presets are the same when their names and their video and audio settings match.
        /// </summary>
        public override bool Equals(object obj) => obj is ProfilePreset other && string.Equals(Name, other.Name, StringComparison.OrdinalIgnoreCase) &&
                                                   Equals(Video, other.Video) && Video?.Same(other.Video) != false && Equals(Audio, other.Audio) && Audio?.Same(other.Audio) != false;

        public override int GetHashCode() => (Name ?? string.Empty).ToLowerInvariant().GetHashCode();

        public override string ToString() => string.IsNullOrEmpty(Key) ? Name : Languages.Get(Key, false);
    }

    /// <summary>
    /// Video settings. Values are text: a number, or a comma list of the choices offered.
    /// Entries are equal when their codecs are.
    /// </summary>
    [Serializable]
    public class ProfileVideo
    {
        public ProfileVideo()
        {
        }

        public ProfileVideo(ProfileVideo video)
        {
            Codec = video.Codec;
            BitRate = video.BitRate;
            FrameRate = video.FrameRate;
            Width = video.Width;
            Height = video.Height;
            FrameSize = video.FrameSize;
        }

        [XmlAttribute] public string Codec { get; set; }

        [XmlAttribute] public string BitRate { get; set; }

        [XmlAttribute] public string FrameRate { get; set; }

        [XmlAttribute] public string Width { get; set; }

        [XmlAttribute] public string Height { get; set; }

        [XmlAttribute] public string FrameSize { get; set; }

        internal bool Same(ProfileVideo other) => BitRate == other.BitRate && FrameRate == other.FrameRate && Width == other.Width && Height == other.Height;

        public override bool Equals(object obj) => obj is ProfileVideo other && string.Equals(Codec, other.Codec, StringComparison.OrdinalIgnoreCase);

        public override int GetHashCode() => (Codec ?? string.Empty).ToLowerInvariant().GetHashCode();

        public override string ToString() => Codec;
    }

    /// <summary>
    /// Audio settings, or an audio choice of a task: a source stream group (StreamInfos), an
    /// external file (AudioInfo), no audio (Empty) or "choose a file" (New).
    /// </summary>
    [Serializable]
    public class ProfileAudio
    {
        public static readonly ProfileAudio Empty = new ProfileAudio { IsEmpty = true };
        public static readonly ProfileAudio New = new ProfileAudio { IsNew = true };

        public ProfileAudio()
        {
        }

        public ProfileAudio(ExternalAudioInfo audioInfo)
        {
            AudioInfo = audioInfo;
        }

        [XmlAttribute] public string Codec { get; set; }

        [XmlAttribute] public string BitRate { get; set; }

        [XmlAttribute] public string Channels { get; set; }

        [XmlAttribute] public string SampleRate { get; set; }

        [XmlIgnore] public ExternalAudioInfo AudioInfo { get; set; }

        [XmlIgnore] public StreamInfo[] StreamInfos { get; set; } = new StreamInfo[0];

        [XmlIgnore] public bool IsEmpty { get; private set; }

        [XmlIgnore] public bool IsNew { get; private set; }

        internal bool Same(ProfileAudio other) => BitRate == other.BitRate && Channels == other.Channels && SampleRate == other.SampleRate;

        /// <summary>
        /// Settings are equal when their codecs are; external files when their paths are (the
        /// task's current file is left out of its history list by ==).
        /// </summary>
        public override bool Equals(object obj) => ReferenceEquals(this, obj) || obj is ProfileAudio other && (Codec != null
            ? string.Equals(Codec, other.Codec, StringComparison.OrdinalIgnoreCase)
            : other.Codec == null && AudioInfo?.AudioPath != null && string.Equals(AudioInfo.AudioPath, other.AudioInfo?.AudioPath, StringComparison.OrdinalIgnoreCase));

        public override int GetHashCode() => Codec != null ? Codec.ToLowerInvariant().GetHashCode() : AudioInfo?.AudioPath != null ? AudioInfo.AudioPath.ToLowerInvariant().GetHashCode() : base.GetHashCode();

        public static bool operator ==(ProfileAudio x, ProfileAudio y) => Equals(x, y);

        public static bool operator !=(ProfileAudio x, ProfileAudio y) => !Equals(x, y);

        public override string ToString() => IsEmpty ? Languages.Get("none") : IsNew ? Languages.Get("open") : AudioInfo != null ? System.IO.Path.GetFileName(AudioInfo.AudioPath) : Codec;
    }

    /// <summary>
    /// A subtitle choice of a task: source streams, an external file (SubInfo), none (Empty) or
    /// "choose a file" (New).
    /// </summary>
    [Serializable]
    public class ProfileSubtitle
    {
        public static readonly ProfileSubtitle Empty = new ProfileSubtitle { IsEmpty = true };
        public static readonly ProfileSubtitle New = new ProfileSubtitle { IsNew = true };

        public ProfileSubtitle()
        {
        }

        public ProfileSubtitle(SubtitleInfo subInfo)
        {
            SubInfo = subInfo;
        }

        public SubtitleInfo SubInfo { get; set; }

        public StreamInfo[] StreamInfos { get; set; } = new StreamInfo[0];

        public bool IsEmpty { get; private set; }

        public bool IsNew { get; private set; }

        /// <summary>
        /// Subtitle files are equal when their paths are (the task's current file is left out of
        /// its history list by ==).
        /// </summary>
        public override bool Equals(object obj) => ReferenceEquals(this, obj) || obj is ProfileSubtitle other && SubInfo?.SubtitlesPath != null &&
                                                   string.Equals(SubInfo.SubtitlesPath, other.SubInfo?.SubtitlesPath, StringComparison.OrdinalIgnoreCase);

        public override int GetHashCode() => SubInfo?.SubtitlesPath != null ? SubInfo.SubtitlesPath.ToLowerInvariant().GetHashCode() : base.GetHashCode();

        public static bool operator ==(ProfileSubtitle x, ProfileSubtitle y) => Equals(x, y);

        public static bool operator !=(ProfileSubtitle x, ProfileSubtitle y) => !Equals(x, y);

        public override string ToString() => IsEmpty ? Languages.Get("none") : IsNew ? Languages.Get("add_subtitle_file") : System.IO.Path.GetFileName(SubInfo?.SubtitlesPath);
    }
}
