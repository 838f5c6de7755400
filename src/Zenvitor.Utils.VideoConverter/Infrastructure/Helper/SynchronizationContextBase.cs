/*
 * Runs actions through a stored SynchronizationContext, by default the one current on the
 * constructing thread. Send variants block until the action has run on that context. Post variants
 * queue it and return at once. When no context is stored, every variant runs the action directly
 * on the calling thread. The generic variants carry their argument through the context's object
 * state and cast it back to T.
 */
using System.Threading;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Helper
{
    internal class SynchronizationContextBase : ISynchronizationContext
    {
        /// <summary>
        /// Construct on the UI thread to capture its context. Where Current is null, every call
        /// runs inline on the caller.
        /// </summary>
        public SynchronizationContextBase()
            : this(SynchronizationContext.Current)
        {
        }

        public SynchronizationContextBase(SynchronizationContext synchronizationContext)
        {
            //载入一个包含当前线程的上下文副本的new SynchronizationContext对象
            //当前情景需要在非当前线程创建的SynchronizationContext中执行方法则必须传入一个SynchronizationContext            
            SynchronizationContext = synchronizationContext;
        }

        public SynchronizationContext SynchronizationContext { get; set; }

        //同步消息回发委托对应的调用函数
        //以下发布消息方法是异步消息和同步消息，可以通过委托调用执行了，也可直接调用执行
        public void ExecuteSend(System.Action action)
        {
            // Without a context, the action runs synchronously on the caller's thread.
            if(SynchronizationContext == null)
            {
                action.Invoke();
                return;
            }
            //Send:同步方法。（阻塞等待进程，等待send执行完后再继续下面程序）
            SynchronizationContext.Send(d => action.Invoke(), null);
        }

        public void ExecutePost(System.Action action)
        {
            // Without a context there is nothing to post to, so the action runs inline before this
            // method returns.
            if(SynchronizationContext == null)
            {
                action.Invoke();
                return;
            }
            //Post:不用等待进程执行完就可以继续下面的了，异步的。

            SynchronizationContext.Post(d => action.Invoke(), null);
        }

        /// <summary>
        /// The state travels as the context's object argument and is cast back to T inside the
        /// callback.
        /// </summary>
        public void ExecuteSend<T>(System.Action<T> action, T state = default(T))
        {
            if(SynchronizationContext == null)
            {
                action.Invoke(state);
                return;
            }
            //这里会执行不在这个线程上下文里的action方法，并传递参数状态
            //Send:同步方法。(阻塞等待进程，等待send执行完后再继续下面程序)
            SynchronizationContext.Send(d => action.Invoke((T) d), state);
        }

        /// <summary>
        /// Like the generic Send, but the caller does not wait; state must stay valid until the
        /// queued callback runs.
        /// </summary>
        public void ExecutePost<T>(System.Action<T> action, T state = default(T))
        {
            if(SynchronizationContext == null)
            {
                action.Invoke(state);
                return;
            }
            //这里会执行不在这个线程上下文里的action方法，并传递参数状态
            //Post:不用等待进程执行完就可以继续下面的了，异步的。
            SynchronizationContext.Post(d => action.Invoke((T) d), state);
        }
    }
}
