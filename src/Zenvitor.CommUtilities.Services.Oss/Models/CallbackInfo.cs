namespace Zenvitor.CommUtilities.Services.Oss.Models
{
    /// <summary>
    /// 回调信息
    /// </summary>
    public class CallbackInfo
    {
        /// <summary>
        /// 回调地址
        /// </summary>
        public string url { get; set; }

        /// <summary>
        /// 回调提交数据
        /// </summary>
        public string body { get; set; }

        /// <summary>
        /// 暂时未用
        /// </summary>
        public string type { get; set; }

    }
}
