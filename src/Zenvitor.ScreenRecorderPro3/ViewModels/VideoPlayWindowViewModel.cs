/*
 * Backs a media playback window whose playback is driven by a VideoPlayer created in the
 * constructor. The player's tick, duration, state and frame events update the bindable properties
 * here, and frames are passed to handler delegates that the view assigns. Tick and duration
 * updates are marshalled onto the UI dispatcher. Commands call into the player. Free unsubscribes
 * from and disposes the player, after which every command that checks for a null player does
 * nothing. Closing the window clears MaxScreen and then runs AfterCloseAction.
 */
namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    using GalaSoft.MvvmLight;
    using GalaSoft.MvvmLight.Command;
    using Zenvitor.ScreenRecorderPro3.Components;
    using Zenvitor.ScreenRecorderPro3.Models;
    using System;
    using System.Drawing;
    using System.IO;
    using System.Windows;
    using System.Windows.Input;
    using System.Windows.Media;
    using Zenvitor.ScreenRecorderPro3.Windows;
    using System.Windows.Media.Imaging;
    using log4net;
    using System.Windows.Threading;

    /// <summary>
    /// Window-state behaviour comes from MaxableWindowViewModel: OnWindowRestoring,
    /// OnWindowClosing, BoundedWindow and CloseCommand are used from it.
    /// </summary>
    internal class VideoPlayWindowViewModel : MaxableWindowViewModel
    {
        public VideoEditWindowViewModel EditWindowVM { get; set; }        

        /// <summary>
        /// The setter only stores the value and raises no PropertyChanged, so bindings do not see
        /// changes; UpdateShowMoreEnabled reads it.
        /// </summary>
        public string FilePath
        {
            get
            {
                return this.filePath;
            }
            set
            {
                if (this.filePath != value)
                {
                    this.filePath = value;
                }
            }
        }

        public VideoPlayer VideoPlayer { get; set; }

        public VideoInfo VideoInfo { get; set; }

        public long VideoBitrate { get; set; }

        public float VideoFrameRate { get; set; }

        public bool RestoreMainUIOnClose { get; set; }
        
        public IntPtr Ptrbuf { get; set; }
        
        public bool EditEnabled
        {
            get
            {
                return this.editEnabled;
            }
            set
            {
                this.Set<bool>("EditEnabled", ref this.editEnabled, value);
            }
        }

        public bool ChangingProgress
        {
            get
            {
                return this.changingProgress;
            }
            set
            {
                this.Set<bool>("ChangingProgress", ref this.changingProgress, value);
            }
        }

        /// <summary>
        /// Set by the view to receive raw frames; OnVideoPlayerVideoData passes the buffer pointer
        /// and frame size straight through, and skips it for audio.
        /// </summary>
        public System.Action<IntPtr, int, int> VideoPlayerVideoDataHandle;
        public System.Action<MemoryStream, int, int> VideoPlayerVideoInitialImageHandler;
        public System.Action<BitmapImage, int, int> VideoPlayerVideoInitialBitmapHandler;

        /// <summary>
        /// Raises VideoFrame only when a different reference is assigned; Free clears the backing
        /// field directly, so that clear sends no notification.
        /// </summary>
        public ImageSource VideoFrame
        {
            get
            {
                return this.videoFrame;
            }
            set
            {
                if (this.videoFrame != value)
                {
                    this.videoFrame = value;
                    this.RaisePropertyChanged("VideoFrame");
                }
            }
        }

        public bool IsAudio
        {
            get
            {
                return isAudio;
            }

            set
            {
                this.Set("IsAudio", ref isAudio, value);
            }
        }

        public bool ShowMoreEnabled
        {
            get
            {
                return showMoreEnabled;
            }

            set
            {
                this.Set("ShowMoreEnabled", ref showMoreEnabled, value);
            }
        }

        public bool IsVideo
        {
            get
            {
                return isVideo;
            }

            set
            {
                this.Set("IsVideo", ref isVideo, value);
            }
        }

        public bool IsPaused
        {
            get
            {
                return this.isPaused;
            }

            set
            {
                this.Set("IsPaused", ref this.isPaused, value);
            }
        }

        public bool IsValid
        {
            get
            {
                return isValid;
            }

            set
            {
                this.Set("IsValid", ref this.isValid, value);
            }
        }

        /// <summary>
        /// True in both the Playing and Paused states (see OnVideoPlayerPlayStateChanged), so use
        /// IsPaused to tell them apart.
        /// </summary>
        public bool IsPlaying
        {
            get
            {
                return this.isPlaying;
            }

            set
            {
                this.Set("IsPlaying", ref this.isPlaying, value);
            }
        }

        public bool IsMuted
        {
            get
            {
                return this.isMuted;
            }

            set
            {
                this.Set("IsMuted", ref this.isMuted, value);
            }
        }

        public long CurrentTime
        {
            get
            {
                return this.currentTime;
            }

            // Clamps to the range 0 to Duration: with Duration 60000, 65000 is stored as 60000 and
            // -5 as 0. Setting Duration later does not re-clamp a stored value.
            set
            {
                long v = value < 0 ? 0 : (value > duration ? duration : value);
                this.Set("CurrentTime", ref this.currentTime, v);
            }
        }

        public long Duration
        {
            get
            {
                return this.duration;
            }

            set
            {
                this.Set("Duration", ref this.duration, value);
            }
        }

        public long CutDuration
        {
            get
            {
                return this.cutDuration;
            }

            set
            {
                this.Set("CutDuration", ref this.cutDuration, value);
            }
        }

        public System.Drawing.Size VideoSize
        {
            get
            {
                return this.videoSize;
            }

            set
            {
                this.Set("VideoSize", ref this.videoSize, value);
            }
        }

        public bool VideoInitialized
        {
            get
            {
                return this.videoInitialized;
            }

            set
            {
                this.Set("VideoInitialized", ref this.videoInitialized, value);
            }
        }

        public Visibility GridControlVisibility
        {
            get
            {
                return this.gridControlVisibility;
            }

            set
            {
                this.Set("GridControlVisibility", ref this.gridControlVisibility, value);
            }
        }

        /// <summary>
        /// Read-only and raises no change notification; it falls back to 1.0 once the player has
        /// been freed.
        /// </summary>
        public double PlaySpeed
        {
            get
            {
                return VideoPlayer == null ? 1.0 : VideoPlayer.Speed;
            }
        }

        /// <summary>
        /// Virtual defaults that subclasses can override to change start-up behaviour.
        /// </summary>
        public virtual bool AutoStartPlaying
        {
            get { return true; }
        }

        public virtual bool PlayerPauseOnStart
        {
            get { return false; }
        }

        /// <summary>
        /// Chosen by StopCommandImp: when true, stopping fully disposes the player through Free
        /// instead of only stopping it.
        /// </summary>
        public bool FreeAfterStopped
        {
            get;
            set;
        }

        public bool IsSupportChangeSpeed
        {
            get
            {
                return this.isSupportChangeSpeed;
            }

            set
            {
                this.Set("IsSupportChangeSpeed", ref this.isSupportChangeSpeed, value);
            }
        }

        public bool MaxScreen
        {
            get
            {
                return this.maxScreen;
            }

            set
            {
                this.Set("MaxScreen", ref this.maxScreen, value);
            }
        }

        public ICommand StartCommand { get; private set; }
        public ICommand StopCommand { get; private set; }
        public ICommand FakeStopCommand { get; private set; }
        public ICommand PauseCommand { get; private set; }
        public ICommand ResumeCommand { get; private set; }        
        public ICommand EditCommand { get; private set; }

        public ICommand FullscreenCommand { get; private set; }
        public ICommand UnFullscreenCommand { get; private set; }
        public ICommand ExitFullscreenCommand { get; private set; }

        private ILog log = LogManager.GetLogger(typeof(VideoPlayWindowViewModel));

        /// <summary>
        /// Starts as an empty lambda, so OnWindowClosing can call it without a null check;
        /// replacing it with null would make closing throw.
        /// </summary>
        public System.Action<VideoPlayWindowViewModel> AfterCloseAction = new Action<VideoPlayWindowViewModel>(a => { });

        private string filePath = "";
        private bool editEnabled = true;
        private System.Drawing.Size videoSize = System.Drawing.Size.Empty;
        private bool maxScreen = true;
        private bool changingProgress;
        private ImageSource videoFrame;
        private bool isAudio;
        private bool showMoreEnabled;
        private bool isVideo;
        private bool isPaused;
        private bool isValid;
        private bool isPlaying;
        private bool isMuted;
        private long currentTime;
        private long duration;
        private long cutDuration;
        private bool videoInitialized;
        private Visibility gridControlVisibility;
        private bool isSupportChangeSpeed;

        public VideoPlayWindowViewModel()
        {
            StartCommand = new RelayCommand(StartCommandImp);
            StopCommand = new RelayCommand(StopCommandImp);
            FakeStopCommand = new RelayCommand(FakeStopCommandImp);
            PauseCommand = new RelayCommand(() => { 
                VideoPlayer?.Pause();
            });

            ResumeCommand = new RelayCommand(() =>
            {
                VideoPlayer?.Resume();
            });

            EditCommand = new RelayCommand(EditCommandImp);

            FullscreenCommand = new RelayCommand<object>(FullscreenCommandImp);
            UnFullscreenCommand = new RelayCommand<object>(UnFullscreenCommandImp);
            ExitFullscreenCommand = new RelayCommand<object>(ExitFullscreenCommandImp);

            // The player is created here and subscribed to four events; Free removes the same four
            // handlers before disposing it.
            VideoPlayer = new VideoPlayer();
            
            VideoPlayer.PlayTick += OnVideoPlayerPlayTick;
            VideoPlayer.PlayStateChanged += OnVideoPlayerPlayStateChanged;
            VideoPlayer.DurationChanged += OnDurationChanged;            
            VideoPlayer.OnVideoData += OnVideoPlayerVideoData;
        }

        public void SeekTo(long timems)
        {
            VideoPlayer?.SeekTo(timems);
        }

        public void BringToFront()
        {
            this.BoundedWindow?.Activate();
        }

        /// <summary>
        /// Stops the player and releases the media but keeps the player and its event
        /// subscriptions, so it can be reused; Free instead tears it down.
        /// </summary>
        public void VideoPlayerFree()
        {
            if (VideoPlayer != null)
            {
                VideoPlayer?.Stop();
                FreeMedia();
            }
        }

        /// <summary>
        /// After this call VideoPlayer is null, so Start, Stop, Pause, Resume and SeekTo all become
        /// no-ops. A frame source of type FFMpegImageSource is disposed here; other image sources
        /// are only dropped.
        /// </summary>
        public virtual void Free()
        {
            VideoInfo?.Dispose();
            VideoInfo = null;
            if (VideoPlayer != null)
            {
                VideoPlayer.OnVideoData -= OnVideoPlayerVideoData;
                VideoPlayer.PlayTick -= OnVideoPlayerPlayTick;
                VideoPlayer.PlayStateChanged -= OnVideoPlayerPlayStateChanged;
                VideoPlayer.DurationChanged -= OnDurationChanged;
                VideoPlayer?.Dispose();
                VideoPlayer = null;
            }

            var ffimageSource = this.videoFrame as FFMpegImageSource;
            ffimageSource?.Dispose();

            this.videoFrame = null;
            GC.Collect();
        }

        public void FreeMedia()
        {
            VideoInfo?.Dispose();
            VideoInfo = null;
            VideoPlayer?.FreeResource();
        }

        /// <summary>
        /// Cancels a restore whenever MaxScreen is false, so a restore only proceeds while the
        /// window is in max-screen mode.
        /// </summary>
        protected override void OnWindowRestoring(ref bool canceled)
        {
            canceled = !MaxScreen;
        }

        /// <summary>
        /// MaxScreen is cleared only when the base class did not cancel the close, but
        /// AfterCloseAction runs either way, including for a close that was cancelled.
        /// </summary>
        protected override void OnWindowClosing(ref bool canceled)
        {
            base.OnWindowClosing(ref canceled);
            if (!canceled)
            {
                MaxScreen = false;
            }
            AfterCloseAction(this);
        }

        /// <summary>
        /// Takes the text after the last dot as the extension: "clip.ts" gives "ts" and disables
        /// ShowMore; "clip.mp4" enables it unless IsAudio. A name with no dot is treated as an
        /// extension as a whole. A null FilePath throws inside the try, so ShowMoreEnabled falls
        /// back to true.
        /// </summary>
        protected void UpdateShowMoreEnabled()
        {
            try
            {
                var arrPath = FilePath.Split('.');
                var arrPathLength = arrPath.Length;

                var fileExtra = (arrPath == null || arrPath.Length < 1) ? "" : arrPath[arrPathLength - 1];

                // The four comparisons cover every casing of "ts".
                ShowMoreEnabled = fileExtra != "ts" && fileExtra != "TS" && fileExtra != "tS" && fileExtra != "Ts" && !IsAudio;
            }
            catch (Exception)
            {
                ShowMoreEnabled = true;
            }
        }

        /// <summary>
        /// Raised by the player off the UI thread; Invoke blocks the player's thread until the
        /// properties are updated on the dispatcher.
        /// </summary>
        private void OnVideoPlayerPlayTick(long curTime,long totalDuration)
        {
            System.Windows.Application.Current.Dispatcher.Invoke(() =>
            {
                // While paused, an unchanged tick is skipped; otherwise both values are written.
                if (this.IsPaused == false || this.CurrentTime != curTime || this.Duration != totalDuration)
                {
                    // CurrentTime is assigned before Duration, so it is clamped against the
                    // previous duration: if Duration is still 0, a tick of 1000 ms stores 0 until
                    // the next tick.
                    this.CurrentTime = curTime;
                    this.Duration = totalDuration;    
                }
            });
        }

        /// <summary>
        /// Maps each player state onto the two flags: Stopped gives false/false and also rewinds
        /// CurrentTime to 0, Playing gives true/false and Paused gives true/true. Unlike the tick
        /// and duration handlers, it sets the properties on the calling thread.
        /// </summary>
        private void OnVideoPlayerPlayStateChanged(VideoPlayer.PlayState state)
        {
            switch (state)
            {
                case VideoPlayer.PlayState.Stopped:
                    this.CurrentTime = 0;
                    this.IsPlaying = false;
                    this.IsPaused = false;
                    break;

                case VideoPlayer.PlayState.Playing:
                    this.IsPlaying = true;
                    this.IsPaused = false;
                    break;

                case VideoPlayer.PlayState.Paused:
                    this.IsPlaying = true;
                    this.IsPaused = true;
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Reads TotalDuration from the player instead of taking it as an argument; it uses 0 if
        /// the player was freed before the dispatcher runs the lambda.
        /// </summary>
        private void OnDurationChanged()
        {
            System.Windows.Application.Current.Dispatcher.Invoke(() =>
            {
                if (VideoPlayer != null)
                {
                    Duration = VideoPlayer.TotalDuration;
                }
                else
                {
                    Duration = 0;
                }
            });          
        }        

        /// <summary>
        /// Frames arriving while IsAudio is set are dropped, so an audio file never reaches the
        /// view's frame handler.
        /// </summary>
        protected void OnVideoPlayerVideoData(IntPtr ptrbuf, int width, int height)
        {
            if (this.IsAudio)
            {
                return;
            }

            VideoPlayerVideoDataHandle?.Invoke(ptrbuf, width, height);            
        }

        /// <summary>
        /// Two overloads, one for an encoded stream and one for a decoded bitmap, each forwarding
        /// to its own delegate. A missing handler is only logged, and the frame is then discarded.
        /// </summary>
        protected void OnVideoPlayerVideoInitialImage(MemoryStream ms, int width, int height)
        {
            if (VideoPlayerVideoInitialImageHandler == null)
            {
                log.WarnFormat("Error in initial image : VideoPlayerVideoInitialImageHandle is null!");
            }
            VideoPlayerVideoInitialImageHandler?.Invoke(ms, width, height);          
        }

        protected void OnVideoPlayerVideoInitialImage(BitmapImage ms, int width, int height)
        {
            if (VideoPlayerVideoInitialBitmapHandler == null)
            {
                log.WarnFormat("Error in initial image : VideoPlayerVideoInitialImageHandle is null!");
            }
            VideoPlayerVideoInitialBitmapHandler?.Invoke(ms, width, height);          
        }

        /// <summary>
        /// A single Start command serves both cases: it resumes a paused player and otherwise
        /// starts playback.
        /// </summary>
        private void StartCommandImp()
        {
            if (VideoPlayer == null)
            {
                return;
            }

            if (this.IsPaused)
            {
                VideoPlayer.Resume();
            }
            else
            {
                VideoPlayer.Start(true);
            }              
        }

        private void StopCommandImp()
        {
            if (VideoPlayer == null)
            {
                return;
            }

            if (this.FreeAfterStopped)
            {
                Free();
            }
            else
            {
                VideoPlayer?.Stop();
            }            
        }

        private void FakeStopCommandImp()
        {
            VideoPlayer?.FakeStop();
        }

        /// <summary>
        /// Editing is done by closing this window through the base CloseCommand; the two fullscreen
        /// exits below also end here.
        /// </summary>
        private void EditCommandImp()
        {
            CloseCommand?.Execute(null);
        }

        /// <summary>
        /// Uses a VideoPlayBaseWindow passed as the parameter, or else the bound window; if neither
        /// is one, nothing changes, not even MaxScreen.
        /// </summary>
        private void FullscreenCommandImp(object param)
        {
            var boundedWindow = (param as VideoPlayBaseWindow) ?? this.BoundedWindow as VideoPlayBaseWindow;
            if(boundedWindow != null)
            {
                MaxScreen = true;
                boundedWindow.IsFullscreen = true;
            }
        }

        private void UnFullscreenCommandImp(object param)
        {           
            var boundedWindow = (param as VideoPlayBaseWindow) ?? this.BoundedWindow as VideoPlayBaseWindow;
            if (boundedWindow != null)
            {
                MaxScreen = false;
                boundedWindow.IsFullscreen = false;
            }            
            // Runs even when no window was found, so the window is always asked to close.
            EditCommandImp();
        }

        /// <summary>
        /// The window is closed before the flags are reset; OnWindowClosing has usually cleared
        /// MaxScreen already, and the second assignment covers a cancelled close.
        /// </summary>
        private void ExitFullscreenCommandImp(object param)
        {
            var boundedWindow = (param as VideoPlayBaseWindow) ?? this.BoundedWindow as VideoPlayBaseWindow;
            if (boundedWindow != null)
            {
                boundedWindow.Close();
                MaxScreen = false;
                boundedWindow.IsFullscreen = false;
            }
            EditCommandImp();
        }        
    }
}
