using System;

namespace Zenvitor.CommUtilities.Services.Oss.Models
{
    /// <summary>
    /// 服务器统一响应类
    /// </summary>
    public class Response
    {
        /// <summary>
        /// 返回的数据
        /// </summary>
        public Object data { get; set; }

        /// <summary>
        /// 返回状态
        /// </summary>
        public int status { get; set; }

        /// <summary>
        /// 消息
        /// </summary>
        public string message { get; set; }
    }

}
