/*
 * Wraps one native MediaLib playback handle and exposes its state as bindable properties for a WPF
 * view. A caller passes a PlayContext to SetToPlayTask, and NewPlay then stops any current media
 * and opens the new one on a pool thread. It registers a render callback that draws frames into a
 * DirectImage. While media is open, a 20 ms timer drives MediaLib.Play and copies MediaInfo into
 * Duration, InnerProgress, Playing and InnerVolume, on the dispatcher when one is set. User edits
 * go the other way: a Progress change seeks the player, and volume reaches MediaLib only while
 * ChangingVolume is set. The playID handle is shared by the timer, pool and UI threads, so each
 * method reads it once into a local.
 */
using System.Collections.Concurrent;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Path = System.IO.Path;

namespace Zenvitor.Media.Editing
{
    using Zenvitor.Infrastructure.Extension;
    using Zenvitor.Media.Editing.Extension;
    using Zenvitor.Media.Editing.Model;

    using System;
    
    using System.Threading;
    using System.Threading.Tasks;
    using System.Timers;
    using System.Windows.Threading;

    /// <summary>
    /// Marshalled from native code; channel_layout, language, title and codec_name map to fixed
    /// 256-element inline buffers.
    /// </summary>
    [Serializable]
    public struct Stream_Info
    {
        public int index;
        public AVMediaType codec_type;
        public int SampleRate;

        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
        public string channel_layout;

        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
        public string language;

        /// <summary>
        /// Kept as raw bytes, which TitleStr decodes as UTF-8.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 256)]
        public byte[] title;

        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
        public string codec_name;

        public long BitRate;
        public double FrameRate;
        public int width;
        public int height;

        /// <summary>
        /// Decodes all 256 bytes and strips the trailing NUL padding; Encoding.GetString throws if
        /// title is null.
        /// </summary>
        public string TitleStr => System.Text.Encoding.UTF8.GetString(title).TrimEnd('\0');
    }

    public class PlayerServer : NotifyModelBase
    {
        /// <summary>
        /// Receives the name of Playing, Progress, ChangingProgressOnPlayer or
        /// ChangingProgress2OnRuler after each change; it is invoked without a null check, so it
        /// must be assigned before those properties change.
        /// </summary>
        public Action<string> ServerPropertyChanged;
        /// <summary>
        /// Static, so one lock serialises the stop-and-start sequences of every PlayerServer
        /// instance.
        /// </summary>
        public static object newplaylock = new object();
        /// <summary>
        /// When false, StartPlay opens media with audio disabled unless the caller passes an
        /// explicit audiodisable value.
        /// </summary>
        private readonly bool needAudio;
        private readonly DirectImage directSource;

        /// <summary>
        /// Held in a field so the delegate handed to native code stays reachable and is not
        /// garbage-collected while MediaLib can still call it.
        /// </summary>
        [MarshalAs(UnmanagedType.FunctionPtr)]
        private readonly RenderCallback renderingCallback;

        /// <summary>
        /// Native handle of the open media, or IntPtr.Zero when nothing is open; volatile because
        /// the timer thread, pool threads and UI thread all read or replace it.
        /// </summary>
        private volatile IntPtr playID;
        private System.Timers.Timer RenderTimer { get; set; }
        public PlayContext ToPlayTask { get; private set; }
        public double OffsetBottomSlider { get; set; }
        /// <summary>
        /// Countdown of UpdateMediaInfo calls to skip; SeekTo sets it to 4, StopPlay to 5 and
        /// ResetInfo to 0, and each skipped call lowers it by one.
        /// </summary>
        private int SeekFlag;
        /// <summary>
        /// Volume saved by StopPlay; StartPlay applies it to newly opened media and ResetInfo
        /// copies it back into Volume.
        /// </summary>
        public int FrontVolume { get; set; } = 100;
        private int volume = 100;
        public int Volume
        {
            get
            {
                return volume;
            }
            set
            {
                Set(nameof(Volume), ref volume, value);
            }
        }
        /// <summary>
        /// Volume as last reported by the player; UpdateMediaInfo refreshes it only while
        /// ChangingVolume is false.
        /// </summary>
        private int innerVolume;

        public int InnerVolume
        {
            get
            {
                return innerVolume;
            }
            set
            {
                Set(nameof(InnerVolume), ref innerVolume, value);
            }
        }
        private bool changingVolume;

        public bool ChangingVolume
        {
            get { return changingVolume; }
            set
            {
                Set(nameof(ChangingVolume), ref changingVolume, value);
            }
        }

        private TimeSpan progressDuration;

        public TimeSpan ProgressDuration
        {
            get { return progressDuration; }
            set
            {
                Set(nameof(ProgressDuration), ref progressDuration, value);
            }
        }

        private double duration;

        public double Duration
        {
            get { return duration; }
            private set
            {
                // ApproxEquals suppresses notifications for tiny floating-point differences.
                // ProgressDuration turns seconds into 100 ns ticks, e.g. 12.5 gives 125,000,000
                // ticks, which is 00:00:12.5.
                if (!duration.ApproxEquals(value))
                {
                    duration = value;
                    ProgressDuration = new TimeSpan(Convert.ToInt64(Convert.ToDecimal(duration) * 10000000));
                    RaisePropertyChanged(nameof(Duration));
                    DurationChanged?.Invoke(duration);
                }
            }
        }

        public Action<double> DurationChanged
        {
            get;
            set;
        }

        public Action<double> ProgressChanged
        {
            get;
            set;
        }

        public ImageSource AudioSource
        {
            get; set;
        }

        private ImageSource source;

        public ImageSource Source
        {
            get { return source; }
            private set
            {
                Set(nameof(Source), ref source, value);
            }
        }

        /// <summary>
        /// Holds whatever DirectImage passes through its SizeChanged event, so bindings can react
        /// when the surface size changes.
        /// </summary>
        private object needRefresh;

        public object NeedRefresh
        {
            get { return needRefresh; }
            private set
            {
                Set(nameof(NeedRefresh), ref needRefresh, value);
            }
        }

        private System.Windows.Size size;

        public System.Windows.Size Size
        {
            get { return size; }
            private set
            {
                Set(nameof(Size), ref size, value);
            }
        }

        private double frameRate;

        public double FrameRate
        {
            get { return frameRate; }
            private set
            {
                Set(nameof(FrameRate), ref frameRate, value);
            }
        }

        private bool playing;

        public bool Playing
        {
            get { return playing; }
            private set
            {
                Set(nameof(Playing), ref playing, value);
            }
        }

        /// <summary>
        /// Position reported by the player; its change handler copies it into Progress unless a
        /// drag is active.
        /// </summary>
        private double innerProgress;

        public double InnerProgress
        {
            get { return innerProgress; }
            set
            {
                Set(nameof(InnerProgress), ref innerProgress, value);
            }
        }

        /// <summary>
        /// Position chosen by the user or mirrored from InnerProgress; its change handler calls
        /// SeekTo.
        /// </summary>
        private double progress;

        public double Progress
        {
            get { return progress; }
            set
            {
                Set(nameof(Progress), ref progress, value);
            }
        }

        private bool changingProgressOnPlayer;

        public bool ChangingProgressOnPlayer
        {
            get { return changingProgressOnPlayer; }
            set
            {
                Set(nameof(ChangingProgressOnPlayer), ref changingProgressOnPlayer, value);
            }
        }

        private bool changingProgressOnRuler;

        public bool ChangingProgressOnRuler
        {
            get { return changingProgressOnRuler; }
            set
            {
                Set(nameof(ChangingProgressOnRuler), ref changingProgressOnRuler, value);
            }
        }

        private bool changingProgress2OnRuler;

        public bool ChangingProgress2OnRuler
        {
            get { return changingProgress2OnRuler; }
            set
            {
                Set(nameof(ChangingProgress2OnRuler), ref changingProgress2OnRuler, value);
            }
        }

        /// <summary>
        /// True while any of the three drag flags is set; it stops player positions from
        /// overwriting Progress and lets SeekTo act.
        /// </summary>
        public bool ChangingProgress => ChangingProgressOnPlayer || ChangingProgressOnRuler || ChangingProgress2OnRuler;

        /// <summary>
        /// Starts as Size.Empty and follows Size whenever media info arrives or StartPlay shows the
        /// video surface.
        /// </summary>
        private System.Windows.Size playingSize = System.Windows.Size.Empty;

        public System.Windows.Size PlayingSize
        {
            get { return playingSize; }
            set
            {
                Set(nameof(PlayingSize), ref playingSize, value);
            }
        }

        /// <summary>
        /// No media is opened and the timer stays stopped until StartPlay runs.
        /// </summary>
        public PlayerServer(bool needAudioPara = true)
        {
            needAudio = needAudioPara;
            directSource = new DirectImage();
            this.Source = directSource;
            this.renderingCallback = new RenderCallback(this.onRenderingCallback);
            this.init();
        }
        private void init()
        {
            this.directSource.SizeChanged += obj => this.NeedRefresh = obj;
            // AutoReset repeats the 20 ms ticks, and Elapsed runs on a pool thread, not the UI
            // thread.
            this.RenderTimer = new System.Timers.Timer(20);
            this.RenderTimer.Elapsed += this.onRenderTimerElapsed;
            this.RenderTimer.AutoReset = true;
            this.AudioSource = EditeOperate.Instance.AudioSource;
        }

        private void onRenderTimerElapsed(object sender, ElapsedEventArgs e)
        {
            // Reads the handle once, so a concurrent StopPlay that zeroes playID cannot change it
            // between the check and the calls.
            var pid = this.playID;
            if (pid != IntPtr.Zero)
            {
                MediaLib.Play(pid);
                this.UpdateMediaInfo(pid);
            }
        }

        /// <summary>
        /// Called by MediaLib for decoded frames; a frame is drawn only when the pointer is
        /// non-null and the task has at least one video stream. The result is 0 in every case.
        /// </summary>
        private int onRenderingCallback(IntPtr frameptr, MediaInfo mi)
        {
            if (frameptr != IntPtr.Zero && this.ToPlayTask.videocount > 0)
            {
                directSource.RenderSurface(frameptr);
            }

            return 0;
        }

        public override void RaisePropertyChanged<T>([CallerMemberName]string propertyName = null, T oldValue = default(T), T newValue = default(T), bool broadcast = false)
        {
            base.RaisePropertyChanged(propertyName, oldValue, newValue, broadcast);
            switch (propertyName)
            {
                // Only mirrors while media is open and no drag is active, so playback ticks do not
                // pull a dragged slider back.
                case nameof(InnerProgress):
                    //For Server's Changing
                    if (playID != IntPtr.Zero && !ChangingProgress)
                    {
                        Progress = InnerProgress;
                        ProgressChanged?.Invoke(Progress);
                    }
                    break;
                case nameof(Playing):
                    ServerPropertyChanged.Invoke(nameof(Playing));
                    break;
                // The seek only happens when SeekTo's guard passes, so a Progress change mirrored
                // from InnerProgress does not seek back unless
                // AllowedToSeekWithoutChangingProgress is set.
                case nameof(Progress):
                    //For ServerChanged
                    SeekTo(this.Progress);
                    ServerPropertyChanged.Invoke(nameof(Progress));
                    break;
                case nameof(ChangingProgressOnPlayer):
                    ServerPropertyChanged.Invoke(nameof(ChangingProgressOnPlayer));
                    break;
                case nameof(ChangingProgress2OnRuler):
                    ServerPropertyChanged.Invoke(nameof(ChangingProgress2OnRuler));
                    break;
                default:
                    break;
            }
        }

        public void SeekTo(double value)
        {
            var pid = this.playID;
            // Seeks only while media is open and either a drag is active or seeking without one is
            // allowed.
            if (pid != IntPtr.Zero && (this.ChangingProgress || this.AllowedToSeekWithoutChangingProgress))
            {
                try
                {
                    // Clamped to the current duration, e.g. -3 becomes 0, and 200 with a 120 s
                    // duration becomes 120.
                    double position = value.Clamp(0, this.Duration);
                    // The next four UpdateMediaInfo calls return early, about 80 ms at the 20 ms
                    // tick, so the position is not read back right after the seek.
                    this.SeekFlag = 4;
                    MediaLib.Seek(pid, position);
                }
                catch (Exception ex)
                {
                    Log.Error($"MediaLib.Seek, {ex}");
                }
            }
        }

        /// <summary>
        /// Negative values are ignored, and the volume reaches MediaLib only while media is open
        /// and ChangingVolume is true; in every other case the call does nothing.
        /// </summary>
        public void SetVolume(int value)
        {
            if (value < 0)
            {
                return;
            }
            var pid = this.playID;
            if (pid != IntPtr.Zero)
            {
                if (this.ChangingVolume)
                {
                    MediaLib.SetVolume(pid, value);
                }
            }
        }

        /// <summary>
        /// Lets SeekTo act on Progress changes that are not part of a drag.
        /// </summary>
        public bool AllowedToSeekWithoutChangingProgress;

        /// <summary>
        /// null toggles pause, true resumes and false pauses; without open media nothing happens.
        /// </summary>
        public void PlayOrPause(bool? play = null)
        {
            var pid = this.playID;
            if (pid != IntPtr.Zero)
            {
                if (play != null)
                {
                    if (play.Value)
                    {
                        MediaLib.Resume(pid);
                    }
                    else
                    {
                        MediaLib.Pause(pid);
                    }
                }
                else
                {
                    MediaLib.TogglePause(pid);
                }
            }
        }

        public void Pause()
        {
            var pid = this.playID;
            if (pid != IntPtr.Zero)
            {
                MediaLib.Pause(pid);
            }
        }

        public void StopPlay()
        {
            // The timer is disabled first so no tick calls Play on a handle being closed, and
            // playID is zeroed before closing so other threads see no media.
            this.RenderTimer.Enabled = false;

            // Keeps the current volume for the next StartPlay or ResetInfo.
            this.FrontVolume = this.Volume;
            var pid = this.playID;
            this.playID = IntPtr.Zero;
            if (pid != IntPtr.Zero)
            {
                MediaLib.Pause(pid);
                try
                {
                    MediaLib.CloseMedia(pid);
                    MediaLib.ClearSource();
                    // Skips the next five UpdateMediaInfo calls after the media is closed.
                    this.SeekFlag = 5;
                }
                catch (Exception ex)
                {
                    Log.Error("MediaLib.CloseMedia" + ex);
                }
            }
        }

        /// <summary>
        /// Runs under newplaylock right after StopPlay in NewPlay. A null audiodisable falls back
        /// to the constructor's needAudio setting.
        /// </summary>
        private void StartPlay(bool? audiodisable, object cover = null)
        {
            string url = this.ToPlayTask.filename;
            MediaLib.SetVolume(this.playID, Convert.ToInt32(this.Volume).Clamp(0, 100));
            float initpos = this.ToPlayTask.initPos;
            // Opens paused or playing as ToPlayTask.pause says, starting at initPos.
            this.playID = MediaLib.OpenMedia(url, audiodisable ?? !this.needAudio, this.ToPlayTask.pause, initpos);
            if (this.playID != IntPtr.Zero)
            {
                MediaLib.SetRenderCallback(this.playID, this.renderingCallback);
                MediaLib.SetVolume(this.playID, Convert.ToInt32(this.FrontVolume).Clamp(0, 100));
                this.UpdateMediaInfo(this.playID);
                this.OffsetBottomSlider = this.ToPlayTask.offsetBottomSlider;
            }
            else
            {
                this.OffsetBottomSlider = 0;
            }
            // Enabled even when opening failed; ticks then do nothing because playID is zero.
            this.RenderTimer.Enabled = true;

            // Without a cover the video surface is shown; with one, SetImage swaps in the cover
            // without stopping playback.
            if (cover == null)
            {
                this.Source = directSource;
                this.PlayingSize = this.Size;
            }
            else
            {
                this.SetImage(cover, true);
            }
        }

        /// <summary>
        /// Replaces the media with an empty source opened with audio disabled, paused and at
        /// position 0. It reads its info once with no skip, restores the saved volume and leaves
        /// the timer off so no later tick updates the properties.
        /// </summary>
        public void ResetInfo()
        {
            this.StopPlay();
            this.playID = MediaLib.OpenMedia("", true, true, 0);
            if (this.playID != IntPtr.Zero)
            {
                MediaLib.SetRenderCallback(this.playID, this.renderingCallback);
                SeekFlag = 0;
                this.UpdateMediaInfo(this.playID);
                this.Volume = this.FrontVolume;
                this.OffsetBottomSlider = 0;
                this.RenderTimer.Enabled = false;
            }
        }

        /// <summary>
        /// Exceptions from stopping or opening are logged, not thrown; the task that runs this is
        /// never awaited.
        /// </summary>
        private void NewPlay(bool? audiodisable = null, object cover = null)
        {
            try
            {
                lock (newplaylock)
                {
                    this.StopPlay();
                    this.StartPlay(audiodisable, cover);
                }
            }
            catch (Exception ex)
            {
                Log.Error("NewPlay" + ex);
            }
        }

        /// <summary>
        /// Returns before the media opens, since NewPlay runs on a pool thread. An audio-only task
        /// with no cover gets the shared audio image as its cover.
        /// </summary>
        public void SetToPlayTask(PlayContext toPlayTask, object cover = null)
        {
            this.ToPlayTask = toPlayTask;
            if (this.ToPlayTask.videocount == 0 && cover == null)
            {
                cover = EditeOperate.Instance.AudioSource;
            }

            Task.Run(() => this.NewPlay(null, cover));
        }

        /// <summary>
        /// With onlySetImage true only the displayed image changes; otherwise playback stops first.
        /// A value that is not an ImageSource sets Source to null.
        /// </summary>
        public void SetImage(object image, bool onlySetImage = false)
        {
            if (!onlySetImage)
            {
                this.StopPlay();
            }
            ImageSource img;
            try
            {
                img = image as ImageSource;
            }
            catch 
            {
                img = directSource;
            }
            this.Source = img;
        }

        /// <summary>
        /// Called from each timer tick, from StartPlay and from ResetInfo; while SeekFlag is
        /// positive it only counts down.
        /// </summary>
        private void UpdateMediaInfo(IntPtr id)
        {
            if (this.SeekFlag > 0)
            {
                this.SeekFlag--;
                return;
            }
            MediaInfo mi = new MediaInfo();
            MediaLib.GetMediaInfo(id, ref mi);

            // A NaN or negative duration drops the whole update and leaves every property as it
            // was.
            if (double.IsNaN(mi.Duration) || mi.Duration < 0)
            {
                return;
            }
            // Runs on Lib.CurrentDispatcher when one is set, so change notifications come from
            // that thread; otherwise it runs on the caller's thread.
            Action action = () =>
            {
                this.Size = new System.Windows.Size(mi.Width, mi.Height);

                if (double.IsNaN(mi.Duration))
                {
                    Log.Info("Duration IsNaN");
                }
                if (double.IsNaN(mi.Position))
                {
                    Log.Info("Position IsNaN");
                }
                this.PlayingSize = this.Size;
                // A duration of exactly 0.95 is stored as 0.001; any other value passes through
                // unchanged.
                var dura = !double.IsNaN(mi.Duration)
                    ? mi.Duration == 0.95
                        ? 0.001
                        : mi.Duration
                    : 0.001;
                this.Duration = dura;

                if (!this.ChangingProgress)
                {
                    // A NaN position keeps the previous InnerProgress; the result is clamped, e.g.
                    // 130 with a 120 duration becomes 120.
                    var pos = !double.IsNaN(mi.Position) ? mi.Position : this.InnerProgress;
                    this.InnerProgress = pos.Clamp(0, this.Duration);
                }
                // A Paused value of 0 means playing, and any other value means paused.
                if (this.Playing != (mi.Paused == 0))
                {
                    this.Playing = (mi.Paused == 0);
                }

                if (!ChangingVolume)
                {
                    this.InnerVolume = mi.Volume;
                }
            };
            try
            {
                if (Lib.CurrentDispatcher != null)
                {
                    Lib.CurrentDispatcher.Invoke(action);
                }
                else
                {
                    action();
                }
            }
            catch (Exception ex)
            {
                // A failed update is written to the console, and the next tick tries again.
                System.Console.WriteLine(ex.Message);
            }
        }
    }
}
