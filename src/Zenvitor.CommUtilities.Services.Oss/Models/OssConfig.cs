/*
 * Settings for one OSS upload: credentials, endpoint, bucket, object name, callback and metadata,
 * plus part size and protocol. CreateOssConfig fills it from a token, and AliyunOss reads it.
 */
using System;
using System.Collections.Generic;

namespace Zenvitor.CommUtilities.Services.Oss.Models
{
    public class OssConfig
    {
        public string AccessKeyId { get; set; }
        public string AccessKeySecret { get; set; }
        public string BucketName { get; set; }
        public string CallbackBody { get; set; }
        public string CallbackUrl { get; set; }
        public int CreatedAt { get; set; }
        public string Endpoint { get; set; }
        public int ExpiresIn { get; set; } = 3600;
        public Dictionary<object, object> Meta { get; set; } = new Dictionary<object, object>();
        public string ObjectName { get; set; }
        /// <summary>
        /// Set by AliyunOss when the multipart upload is created, then used for parts, completion
        /// and abort.
        /// </summary>
        internal string OSSUploadId { get; set; }
        public string SecurityToken { get; set; }
        public string Type { get; set; }

        /// <summary>
        /// 1 * 1024 * 1024 * 50 = 52,428,800 bytes, so by default each part is 50 MB.
        /// </summary>
        public long UploadPartSize { get; set; } = 1 * 1024 * 1024 * 50;//Minimun Size = 100KB
        public bool UseHttps { get; set; } = true;
    }
}
