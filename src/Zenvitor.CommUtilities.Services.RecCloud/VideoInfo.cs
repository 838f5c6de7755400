/*
 * Converts a video detail model from the multi-videos response into a flatter object with typed
 * enums and a nested category. The mapping constructor copies fields one to one, and the
 * parameterless one leaves everything unset.
 */
using Zenvitor.CommUtilities.Services.RecCloud.Models;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    /// <summary>
    /// 视频信息，对[multi-videos/:uid]接口的视频结构简化与工程化整理
    /// </summary>
    public class VideoInfo
    {
        public VideoInfo()
        {
        }

        /// <summary>
        /// Size, CreatedAt and Duration keep the source units described on the properties; no
        /// conversion is done here.
        /// </summary>
        public VideoInfo(VideoDetailModel videoDetail)
        {
            Category = new CategoryInfo(videoDetail.category);
            Size = videoDetail.size;
            Description = videoDetail.description;
            CreatedAt = videoDetail.created_at;
            // The integer casts to the enums are unchecked, so a status or permission value with
            // no named member is kept as a bare number rather than failing.
            Status = (StatueEnum)videoDetail.status;
            Permission = (PermissionEnum)videoDetail.permission;
            PlayCount = videoDetail.play_count;
            LikeCount = videoDetail.like_count;
            Duration = videoDetail.duration;
            Cover = videoDetail.cover;
            UniqId = videoDetail.uniq_id;
        }

        /// <summary>
        /// 视频分类
        /// </summary>
        public CategoryInfo Category { get; set; }

        /// <summary>
        /// 视频文件大小，单位为bytes
        /// </summary>
        public ulong Size { get; set; }

        /// <summary>
        /// 视频描述
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// 视频创建时间，时间戳，单位s
        /// </summary>
        public long CreatedAt { get; set; }

        /// <summary>
        /// 视频状态
        /// </summary>
        public StatueEnum Status { get; set; }

        /// <summary>
        /// 视频权限
        /// </summary>
        public PermissionEnum Permission { get; set; }

        /// <summary>
        /// 播放次数
        /// </summary>
        public int PlayCount { get; set; }

        /// <summary>
        /// 被喜欢次数
        /// </summary>
        public int LikeCount { get; set; }

        /// <summary>
        /// 视频时长，单位s
        /// </summary>
        public long Duration { get; set; }

        /// <summary>
        /// 视频封面地址
        /// </summary>
        public string Cover { get; set; }

        /// <summary>
        /// Not filled by the mapping constructor; like OSSUri, ResourceId and Hash, it stays null
        /// unless a caller sets it.
        /// </summary>
        public string PlayUrl { get; set; }

        /// <summary>
        /// 已废弃，请使用UniqId获取视频
        /// </summary>
        public string OSSUri { get; set; }

        /// <summary>
        /// 资源id，弃置
        /// </summary>
        public string ResourceId { get; set; }

        /// <summary>
        /// 视频查询id，将替代ResourceId
        /// </summary>
        public string UniqId { get; set; }

        public string Hash { get; set; }
    }

    /// <summary>
    /// 视频的分类对象
    /// </summary>
    public class CategoryInfo
    {
        /// <summary>
        /// There is no null check, so a null category throws NullReferenceException on the first
        /// assignment, which also makes VideoInfo's mapping constructor fail.
        /// </summary>
        public CategoryInfo(Category category)
        {
            Id = category.id;
            Title = category.title;
        }

        public string Id { get; set; }
        public string Title { get; set; }
    }
}
