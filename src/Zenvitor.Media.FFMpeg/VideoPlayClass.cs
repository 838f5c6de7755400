using System;
using System.Drawing;
using System.Threading;

namespace Zenvitor.Media.FFMpeg
{
    /// <summary>
    /// Plays a task as a sequence of frames: a clock advances the position while playing, and
    /// each tick grabs the frame at that position with the task's edits applied. There is no
    /// sound output; Volume is only kept.
    /// </summary>
    public class VideoPlayClass : IDisposable
    {
        private readonly Timer _timer;
        private DateTime _lastTick;
        private int _grabbing;
        private double _position;

        public VideoPlayClass()
        {
            _timer = new Timer(OnTick, null, Timeout.Infinite, Timeout.Infinite);
        }

        /// <summary>
        /// Raised on every clock tick and after a seek, with times in seconds.
        /// </summary>
        public event ProgressEventHandler VideoPlayProgressEvent;

        /// <summary>
        /// Raised with each grabbed frame, on a worker thread.
        /// </summary>
        public event Action<Bitmap> FrameReady;

        public ConvertTask Task { get; private set; }

        public bool IsPlaying { get; private set; }

        public bool Loop { get; set; }

        public int Volume { get; set; } = 100;

        public Size FrameSize { get; set; }

        public double Duration => Task == null ? 0 : Task.duration / 1000000d;

        public double Position => _position;

        /// <summary>
        /// Shows another task; with keepPosition (for changed edits of the same source) playback
        /// goes on where it is.
        /// </summary>
        public void Open(ConvertTask task, bool keepPosition = false)
        {
            if (!keepPosition) Stop();
            Task = task;
            if (!keepPosition) _position = 0;
            Refresh();
        }

        public void Play()
        {
            if (Task == null) return;
            if (_position >= Duration) _position = 0;
            IsPlaying = true;
            _lastTick = DateTime.UtcNow;
            _timer.Change(0, 200);
        }

        public void Pause()
        {
            IsPlaying = false;
            _timer.Change(Timeout.Infinite, Timeout.Infinite);
        }

        public void Stop()
        {
            Pause();
            _position = 0;
            RaiseProgress(Taskstate.Stopped);
        }

        /// <summary>
        /// Moves to a fraction of the duration, e.g. 0.25 of a 120 s video is 30 s.
        /// </summary>
        public void Seek_Bar(double fraction)
        {
            _position = Math.Max(0, Math.Min(1, fraction)) * Duration;
            Refresh();
        }

        /// <summary>
        /// Grabs the frame at the current position again, e.g. after the task's edits changed.
        /// </summary>
        public void Refresh()
        {
            RaiseProgress(IsPlaying ? Taskstate.Running : Taskstate.None);
            GrabFrame();
        }

        private void OnTick(object state)
        {
            var now = DateTime.UtcNow;
            _position += (now - _lastTick).TotalSeconds * (Task?.pts_rate ?? 1);
            _lastTick = now;
            if (_position >= Duration)
            {
                if (Loop)
                    _position = 0;
                else
                {
                    _position = Duration;
                    Pause();
                    RaiseProgress(Taskstate.Finish);
                    return;
                }
            }
            RaiseProgress(Taskstate.Running);
            GrabFrame();
        }

        private void GrabFrame()
        {
            var task = Task;
            if (task == null || FrameReady == null || Interlocked.Exchange(ref _grabbing, 1) == 1) return;
            ThreadPool.QueueUserWorkItem(_ =>
            {
                try
                {
                    var frame = CommonClass.GetFrame(task, TimeSpan.FromSeconds(_position), FrameSize);
                    if (frame != null) FrameReady?.Invoke(frame);
                }
                finally
                {
                    Interlocked.Exchange(ref _grabbing, 0);
                }
            });
        }

        private void RaiseProgress(Taskstate state)
        {
            VideoPlayProgressEvent?.Invoke(new Progress_EventData { currentTime = _position, duration = Duration, taskstate = state }, EventArgs.Empty);
        }

        public void Dispose()
        {
            Pause();
            _timer.Dispose();
        }
    }
}
