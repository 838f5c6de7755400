using System;
using System.Threading;

namespace Zenvitor.Media.Editing.Extension
{
    /// <summary>
    /// Runs only the last action handed in during each interval, once the interval has passed.
    /// </summary>
    public class Throttler
    {
        private readonly TimeSpan interval;
        private readonly object locker = new object();
        private readonly Timer timer;
        private Action pending;

        public Throttler(TimeSpan interval)
        {
            this.interval = interval;
            this.timer = new Timer(_ => this.Run());
        }

        public void Throttle(Action action)
        {
            lock (this.locker)
            {
                bool idle = this.pending == null;
                this.pending = action;
                if (idle)
                {
                    this.timer.Change(this.interval, Timeout.InfiniteTimeSpan);
                }
            }
        }

        private void Run()
        {
            Action action;
            lock (this.locker)
            {
                action = this.pending;
                this.pending = null;
            }
            try
            {
                action?.Invoke();
            }
            catch (Exception ex)
            {
                Log.Error("Throttler: " + ex);
            }
        }
    }
}
