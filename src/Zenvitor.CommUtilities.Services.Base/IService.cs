using System;
using System.Threading.Tasks;

namespace Zenvitor.CommUtilities.Services.Base
{
    /// <summary>
    /// Service interface
    /// </summary>
    public interface IService<RequestArgs, ResultArgs>
    {
        /// <summary>
        /// 设置API token
        /// </summary>
        string ApiToken { get; set; }

        /// <summary>
        /// 完成回调
        /// </summary>
        Action<IService<RequestArgs, ResultArgs>, ResultArgs> CompletedCallback { get; set; }

        /// <summary>
        /// 进度回调
        /// </summary>
        Action<IService<RequestArgs, ResultArgs>, int> ProgressCallback { get; set; }

        /// <summary>
        /// 开始服务
        /// </summary>
        Task<ResultArgs> DoConvertAsync(RequestArgs param, string apiToken);

        /// <summary>
        /// 对话取消
        /// </summary>
        void Cancel();
    }
}
