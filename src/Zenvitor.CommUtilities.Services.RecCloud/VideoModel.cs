/*
 * Enums for a video's status, access permission and edit type. EditType maps many button names
 * onto six editing kinds plus None.
 */
namespace Zenvitor.CommUtilities.Services.RecCloud
{
    /// <summary>
    /// 状态 1-正常 0-禁用 -1-已删除
    /// </summary>
    public enum StatueEnum
    {
        /// <summary>
        /// Disable is 0, so default(StatueEnum) reads as Disable.
        /// </summary>
        Disable = 0,
        Normal = 1,
        Deleted = -1
    }


    /// <summary>
    /// 视频访问权限：1-受保护, 2-公开, 3-私有, 默认公开
    /// </summary>
    public enum PermissionEnum
    {
        /// <summary>
        /// No member is 0, so default(PermissionEnum) has no name.
        /// </summary>
        Protect = 1,
        Public = 2,
        Private = 3
    }

    public enum EditType
    {
        None = 0,
        Trim = 1,
        Crop = 2,
        Merge = 3,
        SpeechToText = 4,
        AiSubtitle = 5,
        ChatVideo = 6,

        // The names the recorder's editing buttons use.
        Recording = None,
        /// <summary>
        /// oss_obj and VideoCompress share 0 with None, so each tests equal to None.
        /// </summary>
        oss_obj = None,
        VideoCompress = None,
        oss_clip = Trim,
        TrimVideo = Trim,
        VideoTrim = Trim,
        oss_crop = Crop,
        VideoCrop = Crop,
        oss_merge = Merge,
        VideoMerge = Merge,
        oss_asr = SpeechToText,
        SpeetchToText = SpeechToText,
        oss_brief = AiSubtitle,
        AISubtitles = AiSubtitle,
        oss_content = ChatVideo,
        AIChat = ChatVideo,
    }
}
