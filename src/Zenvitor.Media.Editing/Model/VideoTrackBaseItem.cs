/*
 * A video-track clip that adds a VideoContext, kept out of JSON serialization, to TrackItem; both
 * constructors simply call the matching base constructor.
 */
using Newtonsoft.Json;

namespace Zenvitor.Media.Editing.Model
{
    /// <summary>
    /// 视频轨道的片段类型
    /// </summary>
    public class VideoTrackBaseItem : TrackItem
    {
        /// <summary>
        ///视频的上下文信息
        /// </summary>
        [JsonIgnore]
        public VideoContext VideoContext;

        public VideoTrackBaseItem()
            : base() { }

        public VideoTrackBaseItem(DescriptionVideo descriptionFile)
            : base(descriptionFile)
        {
        }
    }
}
