using System;
using System.Collections.Generic;

namespace Zenvitor.CommUtilities.Services.Oss.Models
{
    /// <summary>
    /// 获取Oss token事物类
    /// </summary>
    public class OssToken
    {
        /// <summary>
        /// OSS存储的bucket名
        /// </summary>
        public String bucket { get; set; }

        /// <summary>
        /// 回调信息
        /// </summary>
        public CallbackInfo callback { get; set; }

        /// <summary>
        /// OSS凭证
        /// </summary>
        public CredentialInfo credential { get; set; }

        /// <summary>
        /// OSS服务器的地址
        /// </summary>
        public String endpoint { get; set; }
        /// <summary>
        /// region地址
        /// </summary>
        public String region { get; set; }

        /// <summary>
        /// OSS存储的文件名
        /// </summary>
        public Dictionary<string, string> objects { get; set; }

        /// <summary>
        /// 地区
        /// </summary>
        public String location { get; set; }
        /// <summary>
        /// 地区id
        /// </summary>
        public String region_id { get; set; }

        /// <summary>
        /// 当前服务器时间
        /// </summary>
        public long server_time { get; set; }

    }
}
