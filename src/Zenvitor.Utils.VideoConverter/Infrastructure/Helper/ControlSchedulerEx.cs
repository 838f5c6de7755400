using System;
using System.Reactive.Concurrency;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Helper
{
    /// <summary>
    /// Runs Rx work on a control's UI thread. Unlike ControlScheduler it drops work once the
    /// control is disposed instead of throwing.
    /// </summary>
    public class ControlSchedulerEx : LocalScheduler
    {
        private readonly Control _control;
        private readonly ControlScheduler _scheduler;

        public ControlSchedulerEx(Control control)
        {
            _control = control ?? throw new ArgumentNullException(nameof(control));
            _scheduler = new ControlScheduler(control);
        }

        public override IDisposable Schedule<TState>(TState state, TimeSpan dueTime, Func<IScheduler, TState, IDisposable> action)
        {
            try
            {
                return _scheduler.Schedule(state, dueTime, (scheduler, s) => _control.IsDisposed ? System.Reactive.Disposables.Disposable.Empty : action(this, s));
            }
            catch (InvalidOperationException) when (!_control.IsHandleCreated)
            {
                // A window being closed loses its handle before IsDisposed is set, and
                // BeginInvoke then throws on the scheduling (timer) thread.
                return System.Reactive.Disposables.Disposable.Empty;
            }
        }
    }
}
