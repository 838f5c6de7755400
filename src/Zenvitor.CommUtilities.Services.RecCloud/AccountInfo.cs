/*
 * Flattens an authentication response into one account object: user identity, membership level,
 * six quota counters and the points balance. The mapping constructor reads each section of the
 * response on its own and replaces any missing section or field with an empty string or zero. The
 * parameterless constructor leaves everything at default values. The six quota classes share the
 * Total/Used pair from ConsumptionInfo and differ only by type, so callers tell them apart by
 * their class.
 */
using Zenvitor.CommUtilities.Services.RecCloud.Models;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    /// <summary>
    /// 用户信息结构体
    /// </summary>
    public class AccountInfo
    {
        public AccountInfo()
        {
        }

        /// <summary>
        /// Every section of responseData is read with null-conditional access, so a response
        /// missing user_info, member_info, quota or points still yields an object; only
        /// responseData itself must be non-null.
        /// </summary>
        public AccountInfo(AuthenticationsResponseData responseData)
        {
            // 用户信息
            var userInfo = responseData.user_info;
            // When user_info is absent, UserId becomes an empty string, but NickName and AvatarUrl
            // stay null because no fallback is applied to them.
            UserId = userInfo?.user_id.ToString()??"";
            NickName = userInfo?.nickname;
            AvatarUrl = userInfo?.avatar_url;
            // 会员信息
            var memberInfo = responseData.member_info;
            // A missing member_info gives Type 0, so HasVip is false; HasVip is true for any
            // positive value, not only 1 or 2.
            Type = memberInfo?.type ?? 0;
            // 配额信息
            var quotaInfo = responseData.quota;
            // Each quota object is created even when there is no quota section, so none of the six
            // is null after this constructor. A missing limit or used value becomes 0; for
            // example, storage with only limit 1000 gives Total 1000 and Used 0.
            StorageInfo = new StorageInfo() { Total = quotaInfo?.storage?.limit ?? 0, Used = quotaInfo?.storage?.used ?? 0 };
            TrafficInfo = new TrafficInfo() { Total = quotaInfo?.traffic?.limit ?? 0, Used = quotaInfo?.traffic?.used ?? 0 };
            QuantityInfo = new QuantityInfo() { Total = quotaInfo?.quantity?.limit ?? 0, Used = quotaInfo?.quantity?.used ?? 0 };
            DownloadAmountInfo = new DownloadAmountInfo() { Total = quotaInfo?.download_amount?.limit ?? 0, Used = quotaInfo?.download_amount?.used ?? 0 };
            AuditDurationInfo = new AuditDurationInfo() { Total = quotaInfo?.audit_duration?.limit ?? 0, Used = quotaInfo?.audit_duration?.used ?? 0 };
            SubtitleAudioDurationInfo = new SubtitleAudioDurationInfo() { Total = quotaInfo?.subtitle_audio_duration?.limit ?? 0, Used = quotaInfo?.subtitle_audio_duration?.used ?? 0 };
            // 积分情况
            var pointsInfo = responseData.points;
            Points = new Points() { Permanent = pointsInfo?.permanent ?? 0, Bonus = pointsInfo?.bonus ?? 0 };
        }
        /// <summary>
        /// 账号的id
        /// </summary>
        public string UserId { get; set; }

        /// <summary>
        /// 昵称
        /// </summary>
        public string NickName { get; set; }

        /// <summary>
        /// 头像
        /// </summary>
        public string AvatarUrl { get; set; }

        /// <summary>
        /// 会员类型，0-普通用户，1-Pro个，2-Pro家庭
        /// </summary>
        public int Type { get; set; }

        /// <summary>
        /// 标示为vip,1-Pro个，2-Pro家庭
        /// </summary>
        public bool HasVip => Type > 0;

        /// <summary>
        /// This and the other quota properties are null when the parameterless constructor is used,
        /// unlike after the mapping constructor.
        /// </summary>
        public StorageInfo StorageInfo { get; set; }

        public TrafficInfo TrafficInfo { get; set; }

        public QuantityInfo QuantityInfo { get; set; }

        public DownloadAmountInfo DownloadAmountInfo { get; set; }

        public AuditDurationInfo AuditDurationInfo { get; set; }

        public SubtitleAudioDurationInfo SubtitleAudioDurationInfo { get; set; }

        public Points Points { get; set; }
    }
    /// <summary>
    /// 资源消耗信息，引用类型，有权限时有值，免费用户为未知
    /// </summary>
    public class ConsumptionInfo
    {
        /// <summary>
        /// 资源总量
        /// </summary>
        public ulong Total { get; set; }

        /// <summary>
        /// 资源消耗量
        /// </summary>
        public ulong Used { get; set; }
    }

    /// <summary>
    /// 存储消耗信息
    /// </summary>
    public class StorageInfo : ConsumptionInfo
    {
    }

    /// <summary>
    /// 流量配额情况
    /// </summary>
    public class TrafficInfo : ConsumptionInfo
    {
    }

    /// <summary>
    ///视频数量配额情况
    /// </summary>
    public class QuantityInfo : ConsumptionInfo
    {
    }

    /// <summary>
    /// 播放过次数的
    /// </summary>
    public class DownloadAmountInfo : ConsumptionInfo
    {
    }

    /// <summary>
    /// 音频时长
    /// </summary>
    public class AuditDurationInfo : ConsumptionInfo
    {
    }

    /// <summary>
    /// 视频时长
    /// </summary>
    public class SubtitleAudioDurationInfo : ConsumptionInfo
    {
    }

    /// <summary>
    /// 积分数
    /// </summary>
    public class Points
    {
        /// <summary>
        /// 永久积分数
        /// </summary>
        public int Permanent { get; set; }

        /// <summary>
        /// 签到积分数
        /// </summary>
        public int Bonus { get; set; }
    }
}
