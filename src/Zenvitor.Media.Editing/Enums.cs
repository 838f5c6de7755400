using System;

namespace Zenvitor.Media.Editing
{
    /// <summary>
    /// Streams a media file or an output holds. VideoAudio is both flags.
    /// </summary>
    [Flags]
    public enum MediaType
    {
        None = 0,
        Video = 1,
        Audio = 2,
        VideoAudio = Video | Audio,
        Image = 4
    }

    public enum TrackType
    {
        Video,
        Audio,
        Image
    }

    /// <summary>
    /// Single previews one clip alone; Full builds the item into the whole timeline.
    /// </summary>
    public enum PreviewType
    {
        Single,
        Full
    }

    public enum AudioEffectType
    {
        AE_None
    }

    /// <summary>
    /// Stream kinds as the native engine reports them.
    /// </summary>
    public enum AVMediaType
    {
        AVMEDIA_TYPE_UNKNOWN = -1,
        AVMEDIA_TYPE_VIDEO,
        AVMEDIA_TYPE_AUDIO,
        AVMEDIA_TYPE_DATA,
        AVMEDIA_TYPE_SUBTITLE,
        AVMEDIA_TYPE_ATTACHMENT
    }

    public class BaseEditor
    {
        /// <summary>
        /// States passed to MediaLib.SetConvertState.
        /// </summary>
        public enum convert_pause_state
        {
            PAUSE_STATE_NONE,
            PAUSE_STATE_PAUSE,
            PAUSE_STATE_STOP
        }
    }
}
