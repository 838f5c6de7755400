using System.Threading;

namespace Zenvitor.Infrastructure.Helper
{
    /// <summary>
    /// a wrapper for the WPF Dispatcher and the WinForms Invoker
    /// </summary>
    public interface ISynchronizationContext
    {
        SynchronizationContext SynchronizationContext { get; set; }

        void ExecuteSend(System.Action action);

        /// <summary>
        /// State may be omitted; the action then receives default(T), such as null or zero.
        /// </summary>
        void ExecuteSend<T>(System.Action<T> action, T state = default(T));

        void ExecutePost(System.Action action);

        void ExecutePost<T>(System.Action<T> action, T state = default(T));
    }
}
