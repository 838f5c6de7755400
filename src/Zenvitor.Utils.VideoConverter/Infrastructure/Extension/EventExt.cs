using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Extension
{
    /// <summary>
    /// Provides a thread-safe mechanism to invoke delegates
    /// </summary>
    internal static class EventExt
    {
        #region System.Action

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:Action.Invoke"/>
        /// </summary>
        public static void Raise(this System.Action del)
        {
            // The delegate is a parameter, so the null test and the call see the same invocation
            // list even if another thread unsubscribes in between. This is the only thread-safety
            // the class gives.
            if (del != null)
            {
                // If several handlers are attached, they run in order. An exception from one stops
                // the rest and propagates to the caller.
                del();
            }
        }

        #endregion System.Action
        #region System.CrossAppDomainDelegate

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:CrossAppDomainDelegate.Invoke"/>
        /// </summary>
        public static void Raise(this System.CrossAppDomainDelegate del)
        {
            // A null delegate means no listener. The call is then a no-op and never throws.
            if (del != null)
            {
                // Runs in the current domain. This helper does not marshal the call into another
                // AppDomain.
                del();
            }
        }

        #endregion System.CrossAppDomainDelegate
        #region System.Action<T>

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:Action{T}.Invoke"/>
        /// </summary>
        public static void Raise<T>(this System.Action<T> del, T arg0)
        {
            // The argument is evaluated by the caller even when there is no listener. Compute
            // expensive arguments only after checking for subscribers.
            if (del != null)
            {
                // For a multicast delegate, each handler receives the same arg0. Mutations by one
                // handler are visible to the next.
                del(arg0);
            }
        }

        #endregion System.Action<T>
        #region System.AppDomainInitializer

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:AppDomainInitializer.Invoke"/>
        /// </summary>
        public static void Raise(this System.AppDomainInitializer del, params string[] args)
        {
            // With params, a call without arguments passes an empty array, not null.
            if (del != null)
            {
                // The array is passed as-is. A handler can modify the caller's array.
                del(args);
            }
        }

        #endregion System.AppDomainInitializer
        #region System.AsyncCallback

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:AsyncCallback.Invoke"/>
        /// </summary>
        public static void Raise(this System.AsyncCallback del, System.IAsyncResult result)
        {
            // Null results are forwarded unchanged. Handlers must handle a null IAsyncResult if
            // callers pass one.
            if (del != null)
            {
                del(result);
            }
        }

        #endregion System.AsyncCallback
        #region System.ComponentModel.RefreshEventHandler

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:System.ComponentModel.RefreshEventHandler.Invoke"/>
        /// </summary>
        public static void Raise(this System.ComponentModel.RefreshEventHandler del, System.ComponentModel.RefreshEventArgs e)
        {
            // There is no sender parameter here, because RefreshEventHandler takes only the event
            // args.
            if (del != null)
            {
                // An exception from the handler reaches the caller of Raise.
                del(e);
            }
        }

        #endregion System.ComponentModel.RefreshEventHandler
        #region System.Action<T0, T1>

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:Action{T, T1}.Invoke"/>
        /// </summary>
        public static void Raise<T0, T1>(this System.Action<T0, T1> del, T0 arg0, T1 arg1)
        {
            // Same null guard as the single-argument overload. Generic inference picks this
            // overload from the delegate type.
            if (del != null)
            {
                del(arg0, arg1);
            }
        }

        #endregion System.Action<T0, T1>
        #region System.AssemblyLoadEventHandler

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:AssemblyLoadEventHandler.Invoke"/>
        /// </summary>
        public static void Raise(this System.AssemblyLoadEventHandler del, object sender, System.AssemblyLoadEventArgs args)
        {
            // Sender and args are forwarded without validation. Null is allowed through.
            if (del != null)
            {
                del(sender, args);
            }
        }

        #endregion System.AssemblyLoadEventHandler
        #region System.ComponentModel.AddingNewEventHandler

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:System.ComponentModel.AddingNewEventHandler.Invoke"/>
        /// </summary>
        public static void Raise(this System.ComponentModel.AddingNewEventHandler del, object sender, System.ComponentModel.AddingNewEventArgs e)
        {
            // Handlers may set NewObject on the args. The caller reads it after Raise returns.
            if (del != null)
            {
                del(sender, e);
            }
        }

        #endregion System.ComponentModel.AddingNewEventHandler
        #region System.ComponentModel.AsyncCompletedEventHandler

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:System.ComponentModel.AsyncCompletedEventHandler.Invoke"/>
        /// </summary>
        public static void Raise(this System.ComponentModel.AsyncCompletedEventHandler del, object sender, System.ComponentModel.AsyncCompletedEventArgs e)
        {
            // Runs on the calling thread. No synchronisation context is used, unlike
            // AsyncOperation-based completion.
            if (del != null)
            {
                del(sender, e);
            }
        }

        #endregion System.ComponentModel.AsyncCompletedEventHandler
        #region System.ComponentModel.CancelEventHandler

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:System.ComponentModel.CancelEventHandler.Invoke"/>
        /// </summary>
        public static void Raise(this System.ComponentModel.CancelEventHandler del, object sender, System.ComponentModel.CancelEventArgs e)
        {
            // With several handlers, the last one to set Cancel decides the value the caller sees.
            if (del != null)
            {
                del(sender, e);
            }
        }

        #endregion System.ComponentModel.CancelEventHandler
        #region System.ComponentModel.CollectionChangeEventHandler

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:System.ComponentModel.CollectionChangeEventHandler.Invoke"/>
        /// </summary>
        public static void Raise(this System.ComponentModel.CollectionChangeEventHandler del, object sender, System.ComponentModel.CollectionChangeEventArgs e)
        {
            // Sender and args are forwarded unchanged.
            if (del != null)
            {
                del(sender, e);
            }
        }

        #endregion System.ComponentModel.CollectionChangeEventHandler
        #region System.ComponentModel.DoWorkEventHandler

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:System.ComponentModel.DoWorkEventHandler.Invoke"/>
        /// </summary>
        public static void Raise(this System.ComponentModel.DoWorkEventHandler del, object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            // Runs synchronously on the calling thread, not on a BackgroundWorker thread. Result
            // and Cancel set on the args are visible afterwards.
            if (del != null)
            {
                del(sender, e);
            }
        }

        #endregion System.ComponentModel.DoWorkEventHandler
        #region System.ComponentModel.HandledEventHandler

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:System.ComponentModel.HandledEventHandler.Invoke"/>
        /// </summary>
        public static void Raise(this System.ComponentModel.HandledEventHandler del, object sender, System.ComponentModel.HandledEventArgs e)
        {
            // Handlers can set Handled on the args. Later handlers still run regardless of it.
            if (del != null)
            {
                del(sender, e);
            }
        }

        #endregion System.ComponentModel.HandledEventHandler
        #region System.ComponentModel.ListChangedEventHandler

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:System.ComponentModel.ListChangedEventHandler.Invoke"/>
        /// </summary>
        public static void Raise(this System.ComponentModel.ListChangedEventHandler del, object sender, System.ComponentModel.ListChangedEventArgs e)
        {
            // Sender and args are forwarded unchanged.
            if (del != null)
            {
                del(sender, e);
            }
        }

        #endregion System.ComponentModel.ListChangedEventHandler
        #region System.ComponentModel.ProgressChangedEventHandler

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:System.ComponentModel.ProgressChangedEventHandler.Invoke"/>
        /// </summary>
        public static void Raise(this System.ComponentModel.ProgressChangedEventHandler del, object sender, System.ComponentModel.ProgressChangedEventArgs e)
        {
            // Runs on the calling thread. A handler touching Windows Forms controls must be called
            // from the UI thread, or must marshal the call itself.
            if (del != null)
            {
                del(sender, e);
            }
        }

        #endregion System.ComponentModel.ProgressChangedEventHandler
        #region System.ComponentModel.PropertyChangedEventHandler

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:System.ComponentModel.PropertyChangedEventHandler.Invoke"/>
        /// </summary>
        public static void Raise(this System.ComponentModel.PropertyChangedEventHandler del, object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Typically raised from a property setter. The caller constructs the
            // PropertyChangedEventArgs.
            if (del != null)
            {
                del(sender, e);
            }
        }

        #endregion System.ComponentModel.PropertyChangedEventHandler
        #region System.ComponentModel.PropertyChangingEventHandler

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:System.ComponentModel.PropertyChangingEventHandler.Invoke"/>
        /// </summary>
        public static void Raise(this System.ComponentModel.PropertyChangingEventHandler del, object sender, System.ComponentModel.PropertyChangingEventArgs e)
        {
            // Raised before the value changes. Handlers cannot cancel the change through these
            // args.
            if (del != null)
            {
                del(sender, e);
            }
        }

        #endregion System.ComponentModel.PropertyChangingEventHandler
        #region System.ComponentModel.RunWorkerCompletedEventHandler

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:System.ComponentModel.RunWorkerCompletedEventHandler.Invoke"/>
        /// </summary>
        public static void Raise(this System.ComponentModel.RunWorkerCompletedEventHandler del, object sender, System.ComponentModel.RunWorkerCompletedEventArgs e)
        {
            // Runs on the calling thread, not through a BackgroundWorker's synchronisation.
            if (del != null)
            {
                del(sender, e);
            }
        }

        #endregion System.ComponentModel.RunWorkerCompletedEventHandler
        #region System.ConsoleCancelEventHandler

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:ConsoleCancelEventHandler.Invoke"/>
        /// </summary>
        public static void Raise(this System.ConsoleCancelEventHandler del, object sender, System.ConsoleCancelEventArgs args)
        {
            // A handler setting Cancel affects only what the caller does with the args afterwards.
            if (del != null)
            {
                del(sender, args);
            }
        }

        #endregion System.ConsoleCancelEventHandler
        #region System.Windows.Forms.KeyEventHandler

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:KeyEventHandler.Invoke"/>
        /// </summary>
        public static void Raise(this System.Windows.Forms.KeyEventHandler del, object sender, System.Windows.Forms.KeyEventArgs e)
        {
            // Handlers can set Handled or SuppressKeyPress on the args for the caller to inspect.
            if (del != null)
            {
                del(sender, e);
            }
        }

        #endregion System.Windows.Forms.KeyEventHandler
        #region System.Windows.Forms.MouseEventHandler

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:MouseEventHandler.Invoke"/>
        /// </summary>
        public static void Raise(this System.Windows.Forms.MouseEventHandler del, object sender, System.Windows.Forms.MouseEventArgs e)
        {
            // Sender and args are forwarded unchanged.
            if (del != null)
            {
                del(sender, e);
            }
        }

        #endregion System.Windows.Forms.MouseEventHandler
        #region System.EventHandler

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:EventHandler.Invoke"/>
        /// </summary>
        public static void Raise(this System.EventHandler del, object sender, System.EventArgs e)
        {
            // Callers commonly pass EventArgs.Empty. Null is forwarded as given.
            if (del != null)
            {
                del(sender, e);
            }
        }

        #endregion System.EventHandler
        #region System.EventHandler<T>

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:EventHandler{T}.Invoke"/>
        /// </summary>
        public static void Raise<T>(this System.EventHandler<T> del, object sender, T e) where T : System.EventArgs
        {
            // The constraint limits T to EventArgs-derived types, matching EventHandler<T> on this
            // framework.
            if (del != null)
            {
                del(sender, e);
            }
        }

        #endregion System.EventHandler<T>
        #region System.ResolveEventHandler

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:ResolveEventHandler.Invoke"/>
        /// </summary>
        public static void Raise(this System.ResolveEventHandler del, object sender, System.ResolveEventArgs args)
        {
            // With several handlers, the caller sees no return value. Delegate invocation returns
            // only the last handler's Assembly, and it is discarded here.
            if (del != null)
            {
                del(sender, args);
            }
        }

        #endregion System.ResolveEventHandler
        #region System.UnhandledExceptionEventHandler

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:UnhandledExceptionEventHandler.Invoke"/>
        /// </summary>
        public static void Raise(this System.UnhandledExceptionEventHandler del, object sender, System.UnhandledExceptionEventArgs args)
        {
            // Sender and args are forwarded unchanged.
            if (del != null)
            {
                del(sender, args);
            }
        }

        #endregion System.UnhandledExceptionEventHandler
        #region System.Action<T0, T1, T2>

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:Action{T, T1, T2}.Invoke"/>
        /// </summary>
        public static void Raise<T0, T1, T2>(this System.Action<T0, T1, T2> del, T0 arg0, T1 arg1, T2 arg2)
        {
            // Same null guard as the other Action overloads.
            if (del != null)
            {
                del(arg0, arg1, arg2);
            }
        }

        #endregion System.Action<T0, T1, T2>
        #region System.Action<T, T1, T2, T3>

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="P:Action{T, T1, T2, T3}.Invoke"/>
        /// </summary>
        public static void Raise<T, T1, T2, T3>(this System.Action<T, T1, T2, T3> del, T arg0, T1 arg1, T2 arg2, T3 arg3)
        {
            // Same null guard as the other Action overloads.
            if (del != null)
            {
                del(arg0, arg1, arg2, arg3);
            }
        }

        #endregion System.Action<T, T1, T2, T3>
        #region System.Delegate

        #region Raise with arguments

        /// <summary>
        /// Raises the event (using the specified arguments) with <see cref="M:Delegate.DynamicInvoke"/>
        /// </summary>
        public static void RaiseAny(this System.Delegate del, params object[] args)
        {
            // Late-bound path for any delegate type. It is slower than the typed overloads.
            if (del != null)
            {
                // DynamicInvoke wraps handler exceptions in TargetInvocationException. A wrong
                // argument count or type throws before any handler runs.
                del.DynamicInvoke(args);
            }
        }

        #endregion Raise with arguments

        #endregion System.Delegate
    }
}
