using System;
using System.IO;

namespace Zenvitor.CommUtilities.Services.Oss.Models
{
    /// <summary>
    /// 上传结果返回
    /// </summary>
    public class AliyunUploadResult
    {
        /// <summary>
        /// http请求返回码
        /// </summary>
        public int Code { get; set; }
        /// <summary>
        /// HTTP返回结果
        /// </summary>
        public string JsonStr { get; set; }
        /// <summary>
        /// 描述
        /// </summary>
        public string Error { get; set; }
        /// <summary>
        /// 返回的原始流
        /// </summary>
        public Stream Stream { get; set; }

        /// <summary>
        /// Set only when a non-OSS exception stops the upload; the caller includes it in the
        /// failure it throws.
        /// </summary>
        public Exception Exception { get; set; }
    }
}
