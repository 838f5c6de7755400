using System;

namespace Zenvitor.CommUtilities.Services.Oss.Models
{
    /// <summary>
    /// 获取Oss Token时的凭证信息
    /// </summary>
    public class CredentialInfo
    {
        /// <summary>
        /// OSS AccessKeyId
        /// </summary>
        public String access_key_id { get; set; }

        /// <summary>
        /// OSS AccessKeySecret
        /// </summary>
        public String access_key_secret { get; set; }

        /// <summary>
        /// OSS SecurityToken
        /// </summary>
        public String security_token { get; set; }

        /// <summary>
        /// 过期时间
        /// </summary>
        public int expiration { get; set; }

    }
}
