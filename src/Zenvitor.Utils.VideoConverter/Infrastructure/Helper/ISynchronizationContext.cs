/*
 * Declares actions run through a settable SynchronizationContext, in Send and Post forms, each
 * with and without a typed state argument that defaults to default(T).
 */
#region using directives

using System;
using System.Threading;

#endregion

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Helper
{
    public interface ISynchronizationContext
    {
        SynchronizationContext SynchronizationContext { get; set; }
        void ExecuteSend(Action action);
        void ExecuteSend<T>(Action<T> action, T state = default(T));
        void ExecutePost(Action action);
        void ExecutePost<T>(Action<T> action, T state = default(T));
    }
}
