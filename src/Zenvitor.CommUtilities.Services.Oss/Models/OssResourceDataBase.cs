using Newtonsoft.Json;

namespace Zenvitor.CommUtilities.Services.Oss.Models
{
    /// <summary>
    /// 服务端返回的URL值的基类
    /// </summary>
    public interface IOssResourceData
    {
        /// <summary>
        /// 资源ID
        /// </summary>
        [JsonProperty(PropertyName = "resource_id")]
        string ResourceId { get; set; }

        /// <summary>
        /// 获取凭证状态
        /// </summary>
        [JsonIgnore]
        int Status { get; set; }

        /// <summary>
        /// 错误提示
        /// </summary>
        [JsonIgnore]
        string Message { get; set; }
    }

    /// <summary>
    /// 服务端返回的URL值的基类实现
    /// </summary>
    public class OssResourceDataBase : IOssResourceData
    {
        /// <summary>
        /// 资源ID
        /// </summary>
        [JsonProperty(PropertyName = "resource_id")]
        public string ResourceId { get; set; }

        /// <summary>
        /// 获取凭证状态
        /// </summary>
        [JsonIgnore]
        public int Status { get; set; }

        /// <summary>
        /// 错误提示
        /// </summary>
        [JsonIgnore]
        public string Message { get; set; }
    }

}
