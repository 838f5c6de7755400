/*
 * Shows a video whose frames are drawn on a separate STA thread. On load the window builds an
 * Image inside a HostVisual owned by that thread, gives the view model two callbacks that pass raw
 * frame buffers or an encoded first image to that thread, and fills the primary screen. View-model
 * changes to time, play state and video size are sent to the UI dispatcher, which moves the
 * progress slider, swaps the play, resume and pause buttons, and fits the frame area to the
 * video's aspect ratio. Keys, single clicks and double clicks on the play area toggle playback or
 * fullscreen, and a timer hides the cursor in fullscreen. Closing detaches the callbacks and stops
 * the player, and once the window has closed the frame thread's dispatcher is shut down.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using Zenvitor.ScreenRecorderPro3.Components;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using log4net;
using MouseEventArgs = System.Windows.Input.MouseEventArgs;
using Point = System.Windows.Point;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// Interaction logic for VideoPlayWindow.xaml
    /// </summary>
    public partial class VideoPlayWindow
    {
        /// <summary>
        /// Read from the system once per process and used as the delay, in milliseconds, before a
        /// single click on the play area takes effect, so a second click in that time can turn it
        /// into a double click.
        /// </summary>
        private static readonly uint DoubleClickDiff = Utils.WinAPI.User32.GetDoubleClickTime();
        private readonly ILog log = LogManager.GetLogger(typeof(VideoPlayWindow));
        private VideoPlayWindowViewModel vm;
        /// <summary>
        /// STA thread that owns frameImg; every access to frameImg goes through this thread's
        /// dispatcher.
        /// </summary>
        private Thread frameThread;
        private Image frameImg;
        /// <summary>
        /// Set by a single click and cleared by a double click; the delayed task in DelayClick
        /// reads it after sleeping to decide whether the single click still counts.
        /// </summary>
        private bool readyChangeState;
        /// <summary>
        /// Restarted on each mouse move in fullscreen; if it ticks with no further movement the
        /// cursor is hidden.
        /// </summary>
        private DispatcherTimer mouseHideTimer = new DispatcherTimer();

        public VideoPlayWindow()
        {
            InitializeComponent();
            this.Loaded += VideoPlayWindow_Loaded;
        }

        private void VideoPlayWindow_Loaded(object sender, RoutedEventArgs e)
        {
            // Blocks until the worker thread has created frameImg, so the frame handlers wired
            // below never see it unset.
            frameWrapper.Child = CreatFrameImgOnWorkerThread();

            vm = this.DataContext as VideoPlayWindowViewModel;
            if (vm != null)
            {
                vm.PropertyChanged += OnVMPropertyChanged;

                // The view model calls these with player output; each one runs its work on
                // frameThread through that thread's dispatcher.
                vm.VideoPlayerVideoDataHandle = OnVideoPlayerVideoData;
                vm.VideoPlayerVideoInitialImageHandler = OnVideoPlayerVideoInitialImage;
            }

            mouseHideTimer.Interval = new TimeSpan(0, 0, 0, 3);
            mouseHideTimer.Tick += mouseHideTimerTimer_Tick;

            WindowState = WindowState.Maximized;
            ResizeMode = ResizeMode.NoResize;
            Left = 0;
            Top = 0;
            this.Width = SystemParameters.PrimaryScreenWidth;
            this.Height = SystemParameters.PrimaryScreenHeight;
            IsFullscreen = true;
            gridSubControl.Width = this.Width;
        }

        protected override void OnContentRendered(EventArgs e)
        {
            base.OnContentRendered(e);

            if (vm != null)
            {
                UpdatePlayButtons();

                UpdateBoardFromFrameImageSize(vm.VideoSize);

                // Without PauseOnStart, playback starts here and btnPlay stays disabled until
                // UpdatePlayButtons enables it again; with it, the buffer the view model already
                // holds is drawn once so a still frame shows.
                if(!vm.VideoPlayer.PauseOnStart)
                {
                    btnPlay.IsEnabled = false;
                    vm?.StartCommand?.Execute(null);
                    vm.IsPlaying = true;
                }
                else
                {
                    OnVideoPlayerVideoData(vm.Ptrbuf, vm.VideoSize.Width, vm.VideoSize.Height);
                }

            }
            else
            {
                vm?.StartCommand?.Execute(null);
            }
            UpdatePlayProgress();

            // Removing the owner means the window no longer stays above or minimizes with the
            // window that opened it.
            Owner = null;
        }

        protected override void OnClosing(CancelEventArgs e)
        {
            base.OnClosing(e);
            // Only when the close goes ahead; the handlers become no-op delegates, so frames
            // delivered while the player stops do nothing to this window.
            if (!e.Cancel && vm != null)
            {
                vm.PropertyChanged -= OnVMPropertyChanged;
                vm.VideoPlayerVideoDataHandle = (a, c, d) => { };
                vm.VideoPlayerVideoInitialImageHandler = (a, c, d) => { };
                // Set before StopCommand runs so the stop sees it.
                vm.FreeAfterStopped = true;
                vm.StopCommand?.Execute(null);
            }

            if (vm.RestoreMainUIOnClose)
                ViewModelLocator.Instance.Main.ActivateWindow?.Invoke();

            if (vm.EditWindowVM?.BoundedWindow != null)
                vm.EditWindowVM.BoundedWindow.Visibility = Visibility.Visible;
        }

        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);
            // Ends the Dispatcher.Run loop in FrameWorkerThreadProc so the frame thread can exit.
            Dispatcher.FromThread(frameThread)?.InvokeShutdown();
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            Point screen = e.GetPosition(null);

            if (vm.MaxScreen)
            {
                // The control bar appears when the pointer is in a bottom band gridControl.Height
                // plus 17 units tall; e.g. Height 1080 and a 60-unit bar give a threshold of 1003,
                // so Y = 1010 shows it and Y = 900 collapses it.
                if (screen.Y > Height - gridControl.Height - 17)
                {
                    if (vm.GridControlVisibility == Visibility.Collapsed)
                    {
                        vm.GridControlVisibility = Visibility.Visible;
                    }
                }
                else
                {
                    vm.GridControlVisibility = Visibility.Collapsed;
                }

                // Stop then Start resets the three-second countdown.
                mouseHideTimer.Stop();
                mouseHideTimer.Start();
            }

            // Any movement brings the cursor back after the timer has hidden it.
            Cursor = Cursors.Arrow;
        }

        protected override void OnMouseEnter(MouseEventArgs e)
        {
            base.OnMouseEnter(e);
            sldProgress.Visibility = Visibility.Visible;
        }

        protected override void OnMouseLeave(MouseEventArgs e)
        {
            base.OnMouseLeave(e);
            sldProgress.Visibility = Visibility.Hidden;
        }

        /// <summary>
        /// Preview handling sees the keys before a focused child control does.
        /// </summary>
        protected override void OnPreviewKeyDown(KeyEventArgs e)
        {
            base.OnPreviewKeyDown(e);
            if (e.Key == Key.Escape)
            {
                if (vm.MaxScreen)
                {
                    vm.UnFullscreenCommand.Execute(this);
                }
            }
            else if (e.Key == Key.Return)
            {
                ToFullscreenOrNot();
            }
            else if (e.Key == Key.Space)
            {
                // Space acts on the first button that is both visible and enabled, in the same
                // order as ChangeState; marking the event handled keeps the key from going
                // further.
                if (btnPlay.Visibility == Visibility.Visible && btnPlay.IsEnabled)
                {
                    vm?.StartCommand?.Execute(null);
                }
                else if (btnResume.Visibility == Visibility.Visible && btnResume.IsEnabled)
                {
                    vm?.ResumeCommand?.Execute(null);
                }
                else if (btnPause.Visibility == Visibility.Visible && btnPause.IsEnabled)
                {
                    vm?.PauseCommand?.Execute(null);
                }
                e.Handled = true;
            }
        }

        /// <summary>
        /// Property names are matched as strings; Invoke blocks the thread that raised the change
        /// until the UI update has run.
        /// </summary>
        private void OnVMPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "CurrentTime")
            {
                Application.Current.Dispatcher.Invoke(() => UpdatePlayProgress());
            }
            else if (e.PropertyName == "IsPlaying" || e.PropertyName == "IsPaused")
            {
                Application.Current.Dispatcher.Invoke(() => UpdatePlayButtons());
            }
            else if (e.PropertyName == "VideoSize")
            {
                Application.Current.Dispatcher.Invoke(() => UpdateBoardFromFrameImageSize(vm.VideoSize));
            }
        }

        /// <summary>
        /// Returns the HostVisual to place in the window; the visual tree under it belongs to
        /// frameThread.
        /// </summary>
        private Visual CreatFrameImgOnWorkerThread()
        {
            // 使frameImg在新线程上被创建并渲染。
            HostVisual frameVisual = new HostVisual();
            // Signalled by the worker once frameImg is the root visual.
            var notify = new AutoResetEvent(false);

            frameThread = new Thread(() => FrameWorkerThreadProc(frameVisual, notify));
            // WPF elements need an STA thread; as a background thread it does not keep the process
            // alive.
            frameThread.SetApartmentState(ApartmentState.STA);
            frameThread.IsBackground = true;
            frameThread.Start();

            notify.WaitOne();

            return frameVisual;
        }

        private void FrameWorkerThreadProc(HostVisual hostVisual, AutoResetEvent notify)
        {
            // Roots frameImg under hostVisual, so content rendered on this thread appears where
            // the host visual sits in the window.
            var vts = new VisualTargetPresentationSource(hostVisual);
            frameImg = new Image();
            vts.RootVisual = frameImg;
            // Signalled before Dispatcher.Run, which does not return until shutdown, so the
            // waiting UI thread can continue.
            notify.Set();

            // Keeps the worker's dispatcher alive until the window closes.
            Dispatcher.Run();
        }

        /// <summary>
        /// Runs synchronously on frameThread. A source of another type, such as the BitmapFrame
        /// from the initial image, is replaced by an FFMpegImageSource. The surface is set up again
        /// only when the frame size changes, e.g. 1280x720 to 1920x1080, and VideoSize is then
        /// updated, which refits the frame area through OnVMPropertyChanged.
        /// </summary>
        private void OnVideoPlayerVideoData(IntPtr ptrbuf, int width, int height)
        {
            Dispatcher.FromThread(frameThread)?.Invoke(() =>
            {
                if (!(frameImg.Source is FFMpegImageSource))
                {
                    frameImg.Source = new FFMpegImageSource();
                }
                try
                {
                    var ffmpegImageSource = frameImg.Source as FFMpegImageSource;
                    vm.VideoFrame = frameImg.Source;
                    if (ffmpegImageSource != null)
                    {
                        if (ffmpegImageSource.YWidth != width ||
                        ffmpegImageSource.YHeight != height)
                        {
                            ffmpegImageSource.SetupSurface(width, height);

                            vm.VideoSize = new System.Drawing.Size(width, height);
                            vm.VideoInitialized = true;
                        }
                        ffmpegImageSource.Render(ptrbuf);
                    }
                   
                }
                catch (Exception exception)
                {
                    log.ErrorFormat("Error in render camera image: {0}.", exception.ToString());
                }
            });
        }

        /// <summary>
        /// Decodes an encoded first image into a BitmapFrame; the stream is rewound because it may
        /// have been written up to its end. VideoSize and VideoInitialized are set even when ms is
        /// null or decoding fails.
        /// </summary>
        private void OnVideoPlayerVideoInitialImage(MemoryStream ms, int width, int height)
        {
            Dispatcher.FromThread(frameThread)?.Invoke(() =>
            {
                if (ms != null)
                {
                    try
                    {
                        ms.Position = 0;
                        frameImg.Source = BitmapFrame.Create(ms);
                        vm.VideoFrame = frameImg.Source;
                    }
                    catch (Exception exception)
                    {
                        log.ErrorFormat("Error in create initial frame, {0}.", exception.Message);
                    }
                }

                vm.VideoSize = new System.Drawing.Size(width, height);
                vm.VideoInitialized = true;
            });
        }

        /// <summary>
        /// Skipped while the user holds the slider, so player progress does not pull the thumb away
        /// during a drag.
        /// </summary>
        private void UpdatePlayProgress()
        {
            if (vm != null && !vm.ChangingProgress)
            {
                sldProgress.Value = vm.CurrentTime;
            }
        }

        /// <summary>
        /// Exactly one button is visible: Play when not playing, Resume when playing and paused,
        /// Pause when playing and not paused. btnPlay is enabled again here after a click or
        /// autostart disabled it.
        /// </summary>
        private void UpdatePlayButtons()
        {
            if (vm != null)
            {
                btnPlay.IsEnabled = true;
                btnPlay.Visibility = vm.IsPlaying ? Visibility.Collapsed : Visibility.Visible;
                btnResume.Visibility = (vm.IsPlaying && vm.IsPaused) ? Visibility.Visible : Visibility.Collapsed;
                btnPause.Visibility = (vm.IsPlaying && !vm.IsPaused) ? Visibility.Visible : Visibility.Collapsed;

            }
        }

        /// <summary>
        /// Letterbox fit: when the video is wider than the border it takes the full width,
        /// otherwise the full height. E.g. 1920x1080 (1.78) in a 1600x1000 border (1.6) gives 1600
        /// by 1600*1080/1920 = 900. The zero-size guard avoids dividing by zero.
        /// </summary>
        private void UpdateFrameImageSizeFormBoard()
        {
            // 根据VM的大小在板大小IMAGE大小之间的比率update

            if (vm == null || (vm.VideoSize.Width == 0 || vm.VideoSize.Height == 0)) return;

            System.Windows.Size virtualScreen = new System.Windows.Size(vm.VideoSize.Width, vm.VideoSize.Height);
            double gridWidth = playBorder.ActualWidth;
            double gridHeight = playBorder.ActualHeight;

            double borderWidth;
            double borderHeight;

            if (virtualScreen.Width / virtualScreen.Height > gridWidth / gridHeight)
            {
                borderWidth = gridWidth;
                borderHeight = borderWidth * virtualScreen.Height / virtualScreen.Width;
            }
            else
            {
                borderHeight = gridHeight;
                borderWidth = borderHeight * virtualScreen.Width / virtualScreen.Height;
            }

            gridFrame.Width = borderWidth;
            gridFrame.Height = borderHeight;

            // frameImg belongs to frameThread, so its size is set there; BeginInvoke does not
            // block the UI thread.
            Dispatcher.FromThread(frameThread)?.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal,
                new Action(() =>
                {
                    frameImg.Width = borderWidth;
                    frameImg.Height = borderHeight;
                }));

        }

        private Rect currentRect;
        private bool autoSizing;
        private Rect boundsBeforeResize = Rect.Empty;
        private void UpdateBoardFromFrameImageSize(System.Drawing.Size videoSize)
        {
            if (videoSize.Width == 0 || videoSize.Height == 0)
                return;

            boundsBeforeResize = WindowExt.GetBounds(this);

            var screen = ScreenHelper.GetHandleInsideScreenWorkingArea(WindowExt.GetHandle(this));
            int width = screen.Size.Width;
            int height = screen.Size.Height;

            double sw = CoordinateHelper.ToDeviceIndependent(width);
            double sh = CoordinateHelper.ToDeviceIndependent(height);

            try
            {
                // autoSizing is set only for the refit and is cleared in finally, even if the
                // refit throws.
                autoSizing = true;
                UpdateFrameImageSizeFormBoard();
            }
            finally
            {
                autoSizing = false;
            }
        }

        /// <summary>
        /// Runs once per restart because it stops itself; the cursor is hidden only in fullscreen.
        /// </summary>
        private void mouseHideTimerTimer_Tick(object sender, EventArgs e)
        {
            mouseHideTimer.Stop();
            if (vm.MaxScreen)
            {
                Cursor = Cursors.None;
            }
            else
            {
                Cursor = Cursors.Arrow;
            }
        }

        /// <summary>
        /// Seeks only while the slider is held, so values set by UpdatePlayProgress, which runs
        /// only when ChangingProgress is false, never seek. The value is truncated to long.
        /// </summary>
        private void sldProgress_ValueChanged(object sender, RoutedPropertyChangedEventArgs<double> e)
        {
            if (vm != null && vm.ChangingProgress)
            {
                vm.CurrentTime = (long)sldProgress.Value;
                vm.SeekTo((long)sldProgress.Value);
            }
        }

        // While the progress slider is pressed the play position follows it (sldProgress_ValueChanged)
        // and the player's own progress does not move it.
        private void sldProgress_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            if (vm != null) vm.ChangingProgress = true;
        }

        private void sldProgress_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        {
            if (vm != null) vm.ChangingProgress = false;
        }

        private void btnPlay_Click(object sender, RoutedEventArgs e)
        {
            // Disabled so repeated clicks cannot start playback twice before UpdatePlayButtons
            // runs.
            btnPlay.IsEnabled = false;
            vm?.StartCommand?.Execute(null);
        }

        private void playBorder_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // A double click arrives as a second press with ClickCount 2, after the first press
            // has already scheduled a delayed toggle.
            ScreenChange(e.ClickCount == 2);
        }

        /// <summary>
        /// E.g. one click sets readyChangeState and the task waits DoubleClickDiff (say 500 ms); a
        /// second click within that time clears the flag and toggles fullscreen, so the waking task
        /// does nothing.
        /// </summary>
        public void ScreenChange(bool isTwoClick)
        {
            if (isTwoClick)
            {
                readyChangeState = false;
                ToFullscreenOrNot();
                Cursor = Cursors.Arrow;
                return;
            }

            readyChangeState = true;
            DelayClick();
        }

        private void DelayClick()
        {
            // Sleeps on a thread-pool thread, then runs ChangeState on the UI dispatcher because
            // it touches the buttons.
            System.Threading.Tasks.Task.Factory.StartNew(() =>
            {
                Thread.Sleep((int)DoubleClickDiff);
                if (readyChangeState)
                {
                    this.Dispatcher.Invoke(() =>
                    {
                        ChangeState();
                    });
                }
            });
        }

        private void ChangeState()
        {
            if (btnPlay.Visibility == Visibility.Visible && btnPlay.IsEnabled)
            {
                vm?.StartCommand?.Execute(null);
            }
            else if (btnResume.Visibility == Visibility.Visible && btnResume.IsEnabled)
            {
                vm?.ResumeCommand?.Execute(null);
            }
            else if (btnPause.Visibility == Visibility.Visible && btnPause.IsEnabled)
            {
                vm?.PauseCommand?.Execute(null);
            }
        }

        /// <summary>
        /// Saves the window bounds before entering fullscreen and restores them with SetBounds when
        /// leaving; rectPadding is hidden only in fullscreen.
        /// </summary>
        private void ToFullscreenOrNot()
        {
            if (vm.MaxScreen)
            {
                vm.UnFullscreenCommand.Execute(this);
                rectPadding.Visibility = Visibility.Visible;

                WindowExt.SetBounds(this, currentRect);
            }
            else
            {
                currentRect = new Rect(Left, Top, Width, Height);

                vm.FullscreenCommand.Execute(this);
                rectPadding.Visibility = Visibility.Hidden;

            }
        }


    }
}
