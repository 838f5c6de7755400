using System;

namespace Zenvitor.Infrastructure.Helper
{
    /// <summary>
    /// 包含基本信息的自定义 <see cref="EventArgs"/>。
    /// <para>返回一个值，则调用 Create&lt;TData&gt;()。</para>
    /// </summary>
    public static class DataEventArgs
    {
        /// <summary>
        /// Returns arguments that carry a single value. The constructor is internal, so code
        /// outside this assembly must use this factory.
        /// </summary>
        public static DataEventArgs<TData> Create<TData>(TData data = default(TData))
        {
            return new DataEventArgs<TData>(data);
        }
    }

    /// <summary>
    /// 描述带有单一数据的自定义 <see cref="EventArgs"/>。
    /// 返回一个值，则调用 Create&lt;TData&gt;()。
    /// </summary>
    public class DataEventArgs<TData> : EventArgs
    {
        /// <summary>
        /// Data stays settable, so a handler can replace the value for the code that raised the
        /// event.
        /// </summary>
        internal DataEventArgs(TData data = default(TData))
        {
            Data = data;
        }

        public TData Data { get; set; }
    }
}
