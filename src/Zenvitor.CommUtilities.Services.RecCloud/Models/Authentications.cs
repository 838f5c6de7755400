/*
 * Shapes for the account payload that GetAccountInfo deserializes from the authentication reply:
 * profile, membership, quotas and points. AccountInfo is built from AuthenticationsResponseData,
 * so renaming a property here changes which JSON key fills it.
 */
namespace Zenvitor.CommUtilities.Services.RecCloud.Models
{
    #region Authentications

    public class AuthenticationsResponseData
    {
        public UserInfo user_info { get; set; }

        public MemberInfo member_info { get; set; }

        public Quota quota { get; set; }

        public string extra { get; set; }

        public UserPoint points { get; set; }
    }

    public class UserInfo
    {
        public long user_id { get; set; }

        public string telephone { get; set; }

        public string nickname { get; set; }

        public string email { get; set; }

        public string avatar_url { get; set; }

        public string region { get; set; }
    }

    public class MemberInfo
    {
        /// <summary>
        /// 账户类型   0普通用户  1专业版
        /// </summary>
        public int type { get; set; }

        /// <summary>
        /// 账户类型描述 free   premium
        /// </summary>
        public string license_type { get; set; }

        /// <summary>
        /// 时间戳
        /// </summary>
        public long expired_at { get; set; }

        public int vip_type { get; set; }
    }

    /// <summary>
    /// Each quota kind is reported as its own limit/used pair, so a key absent from the JSON leaves
    /// its DataInfo null.
    /// </summary>
    public class Quota
    {
        public DataInfo storage { get; set; }
        public DataInfo traffic { get; set; }
        public DataInfo quantity { get; set; }
        public DataInfo download_amount { get; set; }
        public DataInfo audit_duration { get; set; }
        public DataInfo subtitle_audio_duration { get; set; }
    }

    /// <summary>
    /// Both fields are ulong, so a negative number in the JSON cannot be stored. The deserializer
    /// throws, and GetAccountInfo catches that and returns null.
    /// </summary>
    public class DataInfo
    {
        public ulong limit { get; set; }
        public ulong used { get; set; }
    }

    public class UserPoint
    {
        /// <summary>
        /// 永久点数
        /// </summary>
        public int permanent { get; set; }

        /// <summary>
        /// 临时点数
        /// </summary>
        public int bonus { get; set; }
    }




    #endregion Authentications
}
