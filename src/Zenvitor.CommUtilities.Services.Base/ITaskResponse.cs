namespace Zenvitor.CommUtilities.Services.Base
{
    /// <summary>
    /// 任务接口
    /// </summary>
    public interface ITaskResponse
    {
        /// <summary>
        /// 状态 0 正在处理 1 处理成功 -1 处理失败
        /// </summary>
        int state { get; set; }

        /// <summary>
        /// 处理进度
        /// </summary>
        int progress { get; set; }

        /// <summary>
        /// 任务ID
        /// </summary>
        string task_id { get; set; }
    }
}
