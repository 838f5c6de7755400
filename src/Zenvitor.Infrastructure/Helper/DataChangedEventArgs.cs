/*
 * Carries an old and a new value through an event, either of two different types or of one shared
 * type. The constructors are internal, so code outside this assembly can get instances only
 * through Create and CreateDiffTypes, which just forward their arguments.
 */
using System;


namespace Zenvitor.Infrastructure.Helper
{
    /// <summary>
    /// 创建包含数据信息和变化的自定义 <see cref="EventArgs"/>。
    /// </summary>
    public static class DataChangedEventArgs
    {
        /// <summary>
        /// Either argument may be left out and then takes its default value; if both are left out,
        /// the type arguments can't be inferred and must be written out.
        /// </summary>
        public static DataChangedEventArgs<TOld, TNew> CreateDiffTypes<TOld, TNew>(TOld oldData = default(TOld), TNew newData = default(TNew))
        {
            return new DataChangedEventArgs<TOld, TNew>(oldData, newData);
        }

        public static DataChangedEventArgs<TData> Create<TData>(TData oldData = default(TData), TData newData = default(TData))
        {
            return new DataChangedEventArgs<TData>(oldData, newData);
        }
    }

    /// <summary>
    /// Adds no members of its own; it fixes both type arguments to TData so callers need only one.
    /// </summary>
    public class DataChangedEventArgs<TData> : DataChangedEventArgs<TData, TData>
    {
        internal DataChangedEventArgs(TData oldData = default(TData), TData newData = default(TData)) : base(oldData, newData) { }
    }

    /// <summary>
    /// 描述元素发生变化的自定义 <see cref="EventArgs"/>。
    /// </summary>
    public class DataChangedEventArgs<TOld, TNew> : EventArgs
    {
        /// <summary>
        /// 初始化 <see cref="DataChangedEventArgs&lt;TOld, TNew&gt;"/> 的新实例。
        /// </summary>
        /// <param name="oldData">元素的旧值。</param>
        /// <param name="newData">元素的新值。</param>
        internal DataChangedEventArgs(TOld oldData = default(TOld), TNew newData = default(TNew))
        {
            // Both setters are private, so event handlers can't change the pair after
            // construction.
            OldData = oldData;
            NewData = newData;
        }

        /// <summary>
        /// 获取旧数据。
        /// </summary>
        /// <value>旧数据。</value>
        public TOld OldData { get; private set; }

        /// <summary>
        /// 获取新数据。
        /// </summary>
        /// <value>新数据。</value>
        public TNew NewData { get; private set; }
    }
}
