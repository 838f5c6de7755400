/*
 * Runs actions on a stored SynchronizationContext, either synchronously with Send or queued with
 * Post. When no context is set, it falls back to calling the action directly on the current
 * thread.
 */
using System.Threading;

namespace Zenvitor.Utils.VideoGrabber.Infrastructure.Helper
{
    internal class SynchronizationContextBase : ISynchronizationContext
    {
        /// <summary>
        /// Captures the context of the constructing thread, which can be null, for example on a
        /// thread-pool thread.
        /// </summary>
        public SynchronizationContextBase() : this(SynchronizationContext.Current)
        {
        }

        public SynchronizationContextBase(SynchronizationContext synchronizationContext)
        {
            SynchronizationContext = synchronizationContext;
        }

        public SynchronizationContext SynchronizationContext { get; set; }

        public void ExecuteSend(System.Action action)
        {
            if (SynchronizationContext == null)
            {
                action();
                return;
            }
            SynchronizationContext.Send(d => { action(); }, null);
        }

        /// <summary>
        /// With no context, the action runs at once and blocks the caller, so Post behaves like
        /// Send in that case.
        /// </summary>
        public void ExecutePost(System.Action action)
        {
            if (SynchronizationContext == null)
            {
                action();
                return;
            }
            SynchronizationContext.Post(d => { action(); }, null);
        }

        public void ExecuteSend<T>(System.Action<T> action, T state = default(T))
        {
            if (SynchronizationContext == null)
            {
                action(state);
                return;
            }
            // The state is passed as object and cast back to T inside the context callback.
            SynchronizationContext.Send(d => { action((T)d); }, state);
        }

        public void ExecutePost<T>(System.Action<T> action, T state = default(T))
        {
            if (SynchronizationContext == null)
            {
                action(state);
                return;
            }
            SynchronizationContext.Post(d => { action((T) d); }, state);
        }
    }
}
