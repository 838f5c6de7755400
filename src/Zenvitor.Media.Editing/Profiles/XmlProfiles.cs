using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Zenvitor.Media.Editing.Profiles
{
    public enum FormatType
    {
        Video,
        Audio
    }

    /// <summary>
    /// The output formats and the codec and channel names they use, read once from the built-in
    /// Profiles.xml.
    /// </summary>
    [XmlRoot("Profiles")]
    public class XmlProfiles
    {
        static readonly Lazy<XmlProfiles> LazyInstance = new Lazy<XmlProfiles>(() =>
        {
            using (var stream = typeof(XmlProfiles).Assembly.GetManifestResourceStream("Zenvitor.Media.Editing.Profiles.Profiles.xml"))
            {
                return (XmlProfiles)new XmlSerializer(typeof(XmlProfiles)).Deserialize(stream);
            }
        });
        public static XmlProfiles Instance => LazyInstance.Value;

        [XmlArrayItem("Codec")]
        public List<CodecInfo> VideoCodecs { get; set; } = new List<CodecInfo>();

        [XmlArrayItem("Codec")]
        public List<CodecInfo> AudioCodecs { get; set; } = new List<CodecInfo>();

        [XmlArrayItem("Channel")]
        public List<CodecInfo> Channels { get; set; } = new List<CodecInfo>();

        [XmlArray("Formats"), XmlArrayItem("Profile")]
        public List<Profile> Profiles { get; set; } = new List<Profile>();
    }

    /// <summary>
    /// Maps a display Name to the ffmpeg Value.
    /// </summary>
    public class CodecInfo
    {
        [XmlAttribute] public FormatType Type { get; set; }
        [XmlAttribute] public string Name { get; set; }
        [XmlAttribute] public string Value { get; set; }
    }

    public class Profile
    {
        [XmlAttribute] public string Extension { get; set; }
        [XmlAttribute] public FormatType Type { get; set; }
        public ProfilePreset Preset { get; set; }
        [XmlElement("Video")] public List<ProfileVideo> Videos { get; set; } = new List<ProfileVideo>();
        [XmlElement("Audio")] public List<ProfileAudio> Audios { get; set; } = new List<ProfileAudio>();
    }

    /// <summary>
    /// Used in place of the first listed entries when Default is set.
    /// </summary>
    public class ProfilePreset
    {
        [XmlAttribute] public bool Default { get; set; }
        public ProfileVideo Video { get; set; }
        public ProfileAudio Audio { get; set; }
    }

    public class ProfileVideo
    {
        [XmlAttribute] public string Codec { get; set; }
        [XmlAttribute] public string FrameRate { get; set; }
        [XmlAttribute] public string BitRate { get; set; }
    }

    public class ProfileAudio
    {
        [XmlAttribute] public string Codec { get; set; }
        [XmlAttribute] public string SampleRate { get; set; }
        [XmlAttribute] public string BitRate { get; set; }
        [XmlAttribute] public string Channels { get; set; }
    }
}
