/*
 * Runs the recording list and player editor window: it shows decoded frames, lays out watermark
 * overlays, resizes and toggles maximized or full-play modes, and maps mouse and keyboard input
 * onto the view model. The frame image lives on its own STA thread and appears in this window
 * through a HostVisual. Every frame and initial-image callback therefore marshals onto that
 * thread's dispatcher, while view-model property changes are handled on the UI thread. Watermark
 * controls share the watermarkCanvas, and the selected and copied controls are tracked in fields.
 * OnLoaded must start the frame thread before frames arrive, OnClosing tears down overlays and
 * playback, and OnClosed stops the frame dispatcher.
 */
#region

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using System.Xml.Linq;
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Services.RecCloud;
using Zenvitor.LightEditorPro;
using Zenvitor.ScreenRecorderPro3.Components;
using Zenvitor.ScreenRecorderPro3.Controls;
using Zenvitor.ScreenRecorderPro3.Globals;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Models.EditImp;
using Zenvitor.ScreenRecorderPro3.Utilities;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Windows;
using Zenvitor.Utils.WinAPI;
using log4net;
using Microsoft.Win32;
using System.Timers;

#endregion

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    ///     Interaction logic for VideoEditWindow.xaml
    /// </summary>
    public partial class VideoEditWindow : VideoPlayBaseWindow
    {
        /// <summary>
        /// Logger used for render, decode and file-open errors; failures are logged and then
        /// swallowed, not rethrown.
        /// </summary>
        private readonly ILog log = LogManager.GetLogger(typeof(VideoEditWindow));

        /// <summary>
        /// A static lock object, so every window instance shares it; it keeps the EditSource-change
        /// path and the rename-refresh path from running RefreashLeftVideoUI at the same time.
        /// </summary>
        private static object _recRefresh = new object();

        /// <summary>
        /// Set in OnLoaded from DataContext and null before that, which is why the input and
        /// property handlers check it before use.
        /// </summary>
        private VideoEditWindowViewModel vm;

        /// <summary>
        /// Element placed inside the player presenter. ScreenFullOperating moves it between the
        /// editor presenter and the full-play presenter.
        /// </summary>
        private VisualWrapper frameWrapper;
        /// <summary>
        /// STA thread that owns frameImg; OnClosed shuts down its dispatcher.
        /// </summary>
        private Thread frameThread;
        /// <summary>
        /// Created on frameThread, so it may only be read or changed through that thread's
        /// dispatcher, as every sizing and frame method here does.
        /// </summary>
        private Image frameImg;
        /// <summary>
        /// Used to show frames when FFMpegImageSource.YuvSupport is false; it is disposed in
        /// OnClosing.
        /// </summary>
        private WriteableBitmapSource writeableBitmapSource;

        /// <summary>
        /// Window bounds taken just before an automatic resize to the video size; OnSizeChanged
        /// re-centres the window around this rectangle.
        /// </summary>
        private Rect boundsBeforeResize = Rect.Empty;
        /// <summary>
        /// Where the last right click landed on the empty play area, in gridPlay coordinates; the
        /// context-menu Paste puts the copy there.
        /// </summary>
        private Point rightClickedPos;
        /// <summary>
        /// Holds a reference to a live control, not a snapshot; the paste code builds a new control
        /// from its current text or image, and deleting the control clears this field.
        /// </summary>
        private WatermarkControl copiedWatermarkCtrl;
        private WatermarkControl selectedWatermarkCtrl;

        /// <summary>
        /// True only while UpdateBoardFromFrameImageSize runs, so only size changes caused by a new
        /// video size re-centre the window.
        /// </summary>
        private bool autoSizing;
        /// <summary>
        /// One-shot flag set when a remove-watermark box is rebuilt with known bounds; the next
        /// Loaded event clears it and skips default placement.
        /// </summary>
        private bool addRemoveWatermark;

        /// <summary>
        /// Set on a left press outside full play and cleared on any mouse-up; while it is set,
        /// mouse moves resize the window instead of updating the cursor.
        /// </summary>
        private bool mouseIsDown;
        private Point mouseDownPos;
        /// <summary>
        /// Window bounds at the moment of the press; each resize step is computed from these and
        /// the press point, not from the last move, so rounding does not build up.
        /// </summary>
        private System.Drawing.Rectangle mouseDownBounds;
        /// <summary>
        /// 9 means the press hit the bottom-right resize corner and 5 means anywhere else (see
        /// GetMovingType); 0 after mouse-up.
        /// </summary>
        private int mouseMovingType;
        private System.Drawing.Rectangle mouseDownScreenBounds;
        /// <summary>
        /// Side length of the square corner hit zone, 15 pixels scaled by the DPI X factor.
        /// </summary>
        private readonly int borderSize = DpiHelper.GetScaledValue(15, ScaleXY.X);
        /// <summary>
        /// Stays true while a single click on the full-play surface waits to see whether a second
        /// click follows.
        /// </summary>
        private bool readyChangeState;
        /// <summary>
        /// Flipped on each tip so the two visual states alternate and the animation replays even
        /// when the text repeats.
        /// </summary>
        private bool showAnimotion;
        /// <summary>
        /// System double-click interval in milliseconds; a single full-play click waits this long
        /// before acting.
        /// </summary>
        private static readonly uint DoubleClickDiff = User32.GetDoubleClickTime();
        /// <summary>
        /// Window state saved when entering full play and restored on leaving it.
        /// </summary>
        private WindowState frontFullState;
        /// <summary>
        /// mouseClick and mouseClickDiff hold MouseEventArgs timestamps in milliseconds, used to
        /// tell a rename single click from a double click.
        /// </summary>
        private int mouseClick;
        private int mouseClickDiff;
        private bool isSingleClick;
        /// <summary>
        /// Cleared when a guarded key acts and set again on key-up, so holding a key down triggers
        /// its action only once.
        /// </summary>
        private bool isKeyContinuous = true;
        /// <summary>
        /// Last time the pointer moved over the play grid; the timer compares it with now to hide
        /// floating controls.
        /// </summary>
        private DateTime mouseMoveTime;
        private System.Timers.Timer autoFloatTimer;
        /// <summary>
        /// Cached native window handle, filled on first use by the Handle property.
        /// </summary>
        private nint handle = IntPtr.Zero;

        /// <summary>
        /// The order matters: InitializeComponent creates the named elements that the later calls
        /// touch, and the wrapper goes into the editor presenter before OnLoaded gives it a child.
        /// Calling OnLanguageChanged once fills the shortcut labels before any language event.
        /// </summary>
        public VideoEditWindow()
        {
            InitializeComponent();
            InitFrameWrapper();
            InitBitmapSource();
            Instance = this;
            Loaded += OnLoaded;
            SizeChanged += OnSizeChanged;

            OnLanguageChanged();
            Localization.Localization.LanguageChanged += OnLanguageChanged;
            // Other parts of the program get this window's handle through this delegate; the
            // Closing handler swaps it for one that returns zero.
            Account.CurrentWindoHandle = GetWindowHandle;
            Closing += VideoEditWindow_Closing;
            recListbox.DelectAction += RecListBox_DelectAction;
        }

        /// <summary>
        /// Stretch alignment makes the wrapper fill the presenter; the frame image placed in it
        /// later sizes itself from UpdateFrameImageSize.
        /// </summary>
        private void InitFrameWrapper()
        {
            frameWrapper = new VisualWrapper();
            frameWrapper.SetValue(HorizontalAlignmentProperty, HorizontalAlignment.Stretch);
            frameWrapper.SetValue(VerticalAlignmentProperty, VerticalAlignment.Stretch);
            part_EditorPlayer.SetValue(ContentProperty, frameWrapper);
        }

        private void InitBitmapSource()
        {
            writeableBitmapSource = new WriteableBitmapSource();
        }

        /// <summary>
        /// Points to the most recently constructed window and is not cleared on close; check
        /// IsClosed before using it.
        /// </summary>
        public static VideoEditWindow Instance { get; private set; }

        public bool IsClosed { get; private set; }

        /// <summary>
        /// Wpf Window handle
        /// </summary>
        public nint Handle
        {
            get
            {
                if (handle == IntPtr.Zero)
                {
                    handle = this.GetHandle();
                }
                return handle;
            }
        }

        /// <summary>
        /// base.OnClosing runs first so a Closing handler can cancel, and the teardown only runs
        /// when nothing cancelled. Overlays are disposed before the canvas is cleared, the list is
        /// detached, the frame bitmap is disposed, and then playback is stopped.
        /// </summary>
        protected override void OnClosing(CancelEventArgs e)
        {
            base.OnClosing(e);
            if (!e.Cancel)
            {
                foreach (var item in watermarkCanvas.Children)
                {
                    (item as WatermarkControl)?.Dispose();
                }
                watermarkCanvas.Children.Clear();
                recListbox.ItemsSource = null;
                writeableBitmapSource.Dispose();
                if (autoFloatTimer != null)
                {
                    autoFloatTimer.Stop();
                }

                if (vm != null)
                {
                    // FreeAfterStopped is set before StopCommand so the stop that follows also
                    // frees the player.
                    vm.FreeAfterStopped = true;
                    vm.StopCommand?.Execute(null);
                    ViewModelLocator.Instance.Main.ActivateWindow?.Invoke();
                    vm.DeleteLastInfo();
                    vm.PropertyChanged -= OnVMPropertyChanged;
                }

                Localization.Localization.LanguageChanged -= OnLanguageChanged;
            }
        }

        /// <summary>
        /// InvokeShutdown ends the Dispatcher.Run loop in FrameWorkerThreadProc, which lets the
        /// frame thread exit; GC.Collect then frees the large frame buffers right away.
        /// </summary>
        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);
            if (frameThread != null)
            {
                Dispatcher.FromThread(frameThread)?.InvokeShutdown();
            }
            IsClosed = true;
            GC.Collect();
        }



        /// <summary>
        /// Runs after the first render, when list items exist. It locates FirstLocateFile if the
        /// list contains it, otherwise the first item, and then copies the list's selection into
        /// the view model.
        /// </summary>
        protected override void OnContentRendered(EventArgs e)
        {
            base.OnContentRendered(e);
            if (vm != null)
            {
                if (vm.FirstLocateFile != null && recListbox.Items.Contains(vm.FirstLocateFile))
                {
                    vm?.LocateMaterial(vm.FirstLocateFile);
                }
                else if (recListbox.Items.Count > 0)
                {
                    vm?.LocateMaterial(recListbox.Items[0] as RecordAVFile);
                }
                vm.SelectedItems = recListbox.SelectedItems.OfType<RecordAVFile>().ToList();
            }
            UIRecOptions.Instance.Editing = false;
            ViewModelLocator.Instance.Main.CloseToTray();
            // Clearing Owner detaches this window from whatever window opened it, after the main
            // window has gone to the tray.
            Owner = null;
            // Shows the upload tip mask once, then the large-recording tip; both are one-time
            // prompts.
            OnEditMaskInitialized();
            ShowRecordFileLargeTip();
        }


        /// <summary>
        /// CreatFrameImgOnWorkerThread blocks until frameImg exists, so the frame callbacks
        /// registered below always find the frame thread's dispatcher.
        /// </summary>
        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            frameWrapper.Child = CreatFrameImgOnWorkerThread();

            vm = DataContext as VideoEditWindowViewModel;
            if (vm != null)
            {
                recListbox.ContextMenu.DataContext = vm;
                vm.PropertyChanged += OnVMPropertyChanged;
                vm.StartingConvert += OnVMStartingConvert;
                vm.StaringFileCompression += OnMainVMStaringFileCompression;
                vm.GetWatermarkImageCallback = OnGetWatermarkImageCallback;
                vm.StaringFileRenew += OnMainVMStaringFileRenew;
                vm.GetRemoveWaterMarkRound = OnGetRemoveWaterMarkRound;
                vm.VideoPlayerVideoDataHandle = OnVideoPlayerVideoData;
                // Both initial-image handlers point at OnVideoPlayerVideoInitialImage; the
                // compiler picks the MemoryStream or BitmapImage overload from each delegate's
                // parameter types.
                vm.VideoPlayerVideoInitialImageHandler = OnVideoPlayerVideoInitialImage;
                vm.VideoPlayerVideoInitialBitmapHandler = OnVideoPlayerVideoInitialImage;
                vm.RenameRefresh += OnRenameRefresh;
                vm.LocateFile += LocateFile;
                vm.BeginDeleted += BeginDeleted;
                vm.EndDeleted += EndDeleted;
                vm.SetTipAnimotion += SetTipAnimotion;
                vm.RefreashLeftVideoUI += RefreashLeftVideoUI;
            }

            // A System.Timers.Timer raises Elapsed on a thread-pool thread every 500 ms. It is
            // stopped in OnClosing.
            autoFloatTimer = new System.Timers.Timer()
            {
                Interval = 500
            };
            autoFloatTimer.Elapsed += OnAutoFloatTimerElapsed;
            mouseMoveTime = DateTime.Now;
            autoFloatTimer.Start();

            AddOpacityItems();

            // Each player border re-fits the frame whenever its own size changes: the editor
            // border for normal view and the second border for full play.
            playBorder.SizeChanged += (o, se) =>
            {
                UpdateFrameImageSize();
            };
            playBorder2.SizeChanged += (o, se) =>
            {
                UpdateFullPlayFrameImageSize();
            };

            // The trial-state check runs off the UI thread; the warning dialog is marshalled back
            // with Dispatcher.Invoke because it creates UI.
            Task.Factory.StartNew(() =>
            {
                if (RecordManager.IsTrialRecStop)
                {
                    Application.Current.Dispatcher.Invoke(() =>
                        RegisterMgr.WarnTrial(false));
                }
            });
        }

        /// <summary>
        /// Keeps an automatic resize centred on the bounds from before the resize. For example,
        /// Left 100 and Width 800 resized to 1000 gives Left = 100 + (800 - 1000) / 2 = 0. Top is
        /// clamped so it never goes above minus GridRoot's top margin.
        /// </summary>
        private void OnSizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (autoSizing && !IsFullscreen && WindowState == WindowState.Normal && boundsBeforeResize != Rect.Empty)
            {
                Left = boundsBeforeResize.Left + (boundsBeforeResize.Width - e.NewSize.Width) / 2;
                var topFix = boundsBeforeResize.Top + (boundsBeforeResize.Height - e.NewSize.Height) / 2;
                if (GridRoot != null)
                {
                    if (topFix < -GridRoot.Margin.Top)
                    {
                        topFix = -GridRoot.Margin.Top;
                    }
                }
                Top = topFix;
            }
        }

        /// <summary>
        /// After closing starts, consumers of the handle delegate get zero instead of a handle to a
        /// window that is going away.
        /// </summary>
        private void VideoEditWindow_Closing(object sender, CancelEventArgs e)
        {
            Account.CurrentWindoHandle = () =>
            {
                return IntPtr.Zero;
            };
        }


        public nint GetWindowHandle()
        {
            return this.GetHandle();
        }

        /// <summary>
        /// Each Staring/Starting handler gives the child view model this window's handle as host,
        /// binds the overlay control to it and shows it. A null view model leaves the overlay
        /// unchanged.
        /// </summary>
        private void OnVMStartingConvert(VideoExportControlViewModel vm)
        {
            if (vm != null)
            {
                vm.HostWindowHandle = this.GetHandle();
                exportCtrl.DataContext = vm;
                exportCtrl.Visibility = Visibility.Visible;
            }
        }

        private void OnMainVMStaringFileCompression(VideoCompressingControlViewModel vccvw)
        {
            if (vccvw != null)
            {
                vccvw.HostWindowHandle = this.GetHandle();

                compressCtrl.DataContext = vccvw;
                compressCtrl.Visibility = Visibility.Visible;
            }
        }

        private void OnMainVMStaringFileRenew(VideoRenewControlViewModel vccvw)
        {
            if (vccvw != null)
            {
                vccvw.HostWindowHandle = this.GetHandle();
                renewCtrl.DataContext = vccvw;
                renewCtrl.Visibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// Playback properties may change on other threads, so those branches marshal with
        /// Dispatcher.Invoke. The EditSource, selection and select-all branches touch controls
        /// directly and so run on whatever thread raised the event.
        /// </summary>
        private void OnVMPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (vm == null)
            {
                return;
            }

            if (e.PropertyName == "CurrentTime")
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    UpdatePlayProgress();
                });
            }
            else if (e.PropertyName == "IsPlaying" || e.PropertyName == "IsPaused")
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    UpdatePlayPause();
                });
            }
            else if (e.PropertyName == "VideoInitialized" || e.PropertyName == "IsAudio" || e.PropertyName == "HasSelection")
            {
                // Audio files need only a selection to enable speed, edit and volume; video files
                // also need VideoInitialized, because those tools depend on decoded frame data.
                if (e.PropertyName == "VideoInitialized" || e.PropertyName == "IsAudio")
                {
                    Application.Current.Dispatcher.Invoke(OnVideoInitialized);
                }
                Application.Current.Dispatcher.Invoke(() =>
                {
                    if (vm.IsAudio)
                    {
                        btnSpeed.IsEnabled = btnEdit.IsEnabled = btnAudioVolumn.IsEnabled = vm.HasSelection;
                    }
                    else
                    {
                        btnSpeed.IsEnabled = btnEdit.IsEnabled = btnAudioVolumn.IsEnabled = vm.VideoInitialized && vm.HasSelection;
                    }
                });
            }
            else if (e.PropertyName == "VideoSize")
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    UpdateBoardFromFrameImageSize(vm.VideoSize);
                });
            }
            else if (e.PropertyName == "EditSource")
            {
                // Resets the list actions and the right panel under the shared lock; when the
                // source is cleared, a zero frame pointer with the last known size is pushed
                // through the frame callback.
                lock (_recRefresh)
                {
                    RefreashLeftVideoUI();
                }
                if (vm.EditSource == null)
                {
                    OnVideoPlayerVideoData(IntPtr.Zero, vm.VideoSize.Width, vm.VideoSize.Height);

                }
                // The per-button rules: most tools need a video source, while AI chat, upload and
                // share also accept audio. Sort and delete only need the list to be non-empty.
                btnScreenshot.IsEnabled = vm.EditSource != null && vm.EditSource.FileType == MaterialType.Video;
                btnExtractAudio.IsEnabled = vm.EditSource != null && vm.EditSource.FileType == MaterialType.Video;
                btnHD.IsEnabled = vm.EditSource != null && vm.EditSource.FileType == MaterialType.Video;
                btnSort.IsEnabled = btnRecDelete.IsEnabled = vm.RecFileList.Count > 0;
                btnAISubtitle.IsEnabled = vm.EditSource != null && vm.EditSource.FileType == MaterialType.Video;
                btnAIChatVideo.IsEnabled = vm.EditSource != null && (vm.EditSource.FileType == MaterialType.Video || vm.EditSource.FileType == MaterialType.Audio);
                btnSpeetchToText.IsEnabled = vm.EditSource != null && vm.EditSource.FileType == MaterialType.Video;
                btnVideoUpload.IsEnabled = vm.EditSource != null && (vm.EditSource.FileType == MaterialType.Video || vm.EditSource.FileType == MaterialType.Audio);
                btnVideoShare.IsEnabled = vm.EditSource != null && (vm.EditSource.FileType == MaterialType.Video || vm.EditSource.FileType == MaterialType.Audio);
                btnVideoTrim.IsEnabled = vm.EditSource != null && vm.EditSource.FileType == MaterialType.Video;
                btnVideoCrop.IsEnabled = vm.EditSource != null && vm.EditSource.FileType == MaterialType.Video;
                btnVideoMerge.IsEnabled = vm.EditSource != null && vm.EditSource.FileType == MaterialType.Video;
                btnAudioExtract.IsEnabled = vm.EditSource != null && vm.EditSource.FileType == MaterialType.Video;
                btnTitleAndCredit.IsEnabled = vm.EditSource != null && vm.EditSource.FileType == MaterialType.Video;
                btnVideoNormal.IsEnabled = vm.EditSource != null && vm.EditSource.FileType == MaterialType.Video;
            }
            else if (e.PropertyName == "IsSelectedAllDataItems")
            {
                recSelectAll.Header = vm.IsSelectedAllDataItems ? Localization.Localization.Get("DeselectAll") : Localization.Localization.Get("SelectAll");
            }
            else if (e.PropertyName == "SelectedItems")
            {
                UpdateRecOperable();
            }
        }

        /// <summary>
        /// Renders the ordinary watermarks into a PNG stream and returns null when there are none;
        /// a remove box alone does not count. Every control is deselected first so no selection
        /// chrome is drawn. A remove box is taken off the canvas before rendering so it is not in
        /// the image, and it is rebuilt afterwards. The returned stream's position is left at the
        /// end of the PNG, so readers must rewind it.
        /// </summary>
        private MemoryStream OnGetWatermarkImageCallback()
        {
            int cnt = 0;
            bool hasRemoveWatermark = false;
            string round = "";
            foreach (var item in watermarkCanvas.Children)
            {
                var wmc = item as WatermarkControl;
                if (wmc != null && !wmc.IsRemoveWaterMark)
                {
                    wmc.IsSelected = false;
                    cnt++;
                }
                if (wmc.IsRemoveWaterMark)
                {
                    wmc.IsSelected = false;
                    hasRemoveWatermark = true;
                }
            }
            if (cnt == 0)
            {
                return null;
            }
            if (hasRemoveWatermark)
            {
                foreach (var item in watermarkCanvas.Children)
                {
                    var wmc = item as WatermarkControl;
                    if (wmc.IsRemoveWaterMark)
                    {
                        var bounds = wmc.StretchSelfBounds;
                        // Stores absolute canvas pixels in left,top,width,height order, for
                        // example "40,30,120,60", with the invariant culture so
                        // CreatRemoveWatermark can split on commas even where the decimal
                        // separator is a comma.
                        round = string.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3}", bounds.Left, bounds.Top, wmc.Width, wmc.Height);
                        watermarkCanvas.Children.Remove(wmc);
                        break;
                    }
                }
            }
            var transform = watermarkCanvas.LayoutTransform;

            // The layout transform is cleared so the canvas renders at its unscaled actual size;
            // the finally block puts it back.
            watermarkCanvas.LayoutTransform = null;
            try
            {
                var size = new Size(watermarkCanvas.ActualWidth, watermarkCanvas.ActualHeight);

                watermarkCanvas.Measure(size);
                watermarkCanvas.Arrange(new Rect(size));

                // At 96 DPI one pixel equals one device-independent unit; sizes are truncated, so
                // a 639.6-wide canvas gives a 639-pixel image.
                var bmp = new RenderTargetBitmap((int)size.Width, (int)size.Height, 96, 96, PixelFormats.Pbgra32);

                bmp.Render(watermarkCanvas);

                var ms = new MemoryStream();
                var encoder = new PngBitmapEncoder { Frames = { BitmapFrame.Create(bmp) } };
                encoder.Save(ms);
                if (hasRemoveWatermark)
                {
                    // The remove box is rebuilt only after encoding, so the exported image leaves
                    // it out while the editor still shows it with the same bounds.
                    CreatRemoveWatermark(round);
                }
                return ms;
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error getting render image: {0}.", ex.Message);
            }
            finally
            {
                // Forces a fresh arrange pass so the canvas is laid out again under its restored
                // transform.
                gridPlay.InvalidateArrange();
                watermarkCanvas.LayoutTransform = transform;
            }
            return null;
        }

        /// <summary>
        /// Returns the remove-watermark box as fractions of the canvas, "x,y,width,height". For
        /// example, a 160x90 box at (320,180) on a 640x360 canvas gives "0.5,0.5,0.25,0.25". It
        /// returns an empty string when there is no such box. The numbers are formatted with the
        /// invariant culture, like the round string in OnGetWatermarkImageCallback.
        /// </summary>
        private string OnGetRemoveWaterMarkRound()
        {
            foreach (var item in watermarkCanvas.Children)
            {
                var wmc = item as WatermarkControl;
                if (wmc != null && wmc.IsRemoveWaterMark)
                {
                    var bound = wmc.StretchSelfBounds;
                    double width = wmc.Width / watermarkCanvas.ActualWidth;
                    double height = wmc.Height / watermarkCanvas.ActualHeight;
                    double x = bound.Left / watermarkCanvas.ActualWidth;
                    double y = bound.Top / watermarkCanvas.ActualHeight;
                    return string.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3}", x, y, width, height);
                }
            }
            return "";
        }

        /// <summary>
        /// Invoke is synchronous, so the frame behind ptrbuf has been consumed before this callback
        /// returns to the producer. With YUV support the surface is rebuilt only when the frame
        /// size changes; otherwise every frame is copied into the writeable bitmap and VideoSize is
        /// reposted each time.
        /// </summary>
        private void OnVideoPlayerVideoData(IntPtr ptrbuf, int width, int height)
        {
            var dispatcher = Dispatcher.FromThread(frameThread);
            if (dispatcher != null)
            {
                dispatcher.Invoke(() =>
                {
                    if (FFMpegImageSource.YuvSupport)
                    {
                        if (!(frameImg.Source is FFMpegImageSource))
                        {
                            frameImg.Source = new FFMpegImageSource();
                        }
                        try
                        {
                            var source = frameImg.Source as FFMpegImageSource;
                            vm.VideoFrame = frameImg.Source;
                            vm.Ptrbuf = ptrbuf;
                            if (source != null)
                            {
                                // For example, a first 1920x1080 frame sets up the surface and
                                // publishes the size; later frames of the same size only render; a
                                // 1280x720 frame rebuilds it, and the new VideoSize then re-fits
                                // the board through OnVMPropertyChanged.
                                if (source.YWidth != width || source.YHeight != height)
                                {
                                    source.SetupSurface(width, height);
                                    vm.VideoSize = new System.Drawing.Size(width, height);
                                    vm.VideoInitialized = true;
                                }
                                source.Render(ptrbuf);
                            }
                        }
                        catch (Exception ex)
                        {
                            log.ErrorFormat("Error in render camera image: {0}.", ex.ToString());
                        }
                    }
                    else
                    {
                        writeableBitmapSource?.UpdateWriteableBitmap(ptrbuf, width, height, width, height);
                        frameImg.Source = vm.VideoFrame = writeableBitmapSource?.GetWriteableBitmapSource();
                        vm.Ptrbuf = ptrbuf;
                        vm.VideoSize = new System.Drawing.Size(width, height);
                        vm.VideoInitialized = true;
                    }
                });
            }
        }

        /// <summary>
        /// Shows a still first frame from an encoded stream. The stream is rewound because the
        /// producer may have left it at the end. Size and VideoInitialized are set even when the
        /// stream is null or fails to decode.
        /// </summary>
        private void OnVideoPlayerVideoInitialImage(MemoryStream ms, int width, int height)
        {
            var dispatcher = Dispatcher.FromThread(frameThread);
            if (dispatcher != null)
            {
                dispatcher.Invoke(() =>
                {
                    if (ms != null)
                    {
                        try
                        {
                            ms.Position = 0;
                            frameImg.Source = vm.VideoFrame = BitmapFrame.Create(ms);
                        }
                        catch (Exception ex)
                        {
                            log.ErrorFormat("Error in create initial frame, {0}.", ex.ToString());
                        }
                    }
                    vm.VideoSize = new System.Drawing.Size(width, height);
                    vm.VideoInitialized = true;
                });
            }
        }

        /// <summary>
        /// Same as the stream overload but for an existing BitmapImage; no rewind is needed.
        /// </summary>
        private void OnVideoPlayerVideoInitialImage(System.Windows.Media.Imaging.BitmapImage ms, int width, int height)
        {
            var dispatcher = Dispatcher.FromThread(frameThread);
            if (dispatcher != null)
            {
                dispatcher.Invoke(() =>
                {
                    if (ms != null)
                    {
                        try
                        {
                            frameImg.Source = vm.VideoFrame = BitmapFrame.Create(ms);
                        }
                        catch (Exception ex)
                        {
                            log.ErrorFormat("Error in create initial frame, {0}.", ex.ToString());
                        }
                    }
                    vm.VideoSize = new System.Drawing.Size(width, height);
                    vm.VideoInitialized = true;
                });
            }
        }

        /// <summary>
        /// Sizes and places a new watermark once it has an actual size. StartupSize (from paste)
        /// wins; otherwise text is narrowed to the canvas width, and images get a third of the
        /// canvas height at their aspect ratio. On a 900x480 canvas a ratio of 2 gives 320x160,
        /// while a ratio of 8 would give 1280 wide, so it is clamped to 900x112.5.
        /// </summary>
        private void OnWatermarkControlLoaded(object sender, RoutedEventArgs e)
        {
            var currentWMC = sender as WatermarkControl;
            if (currentWMC == null)
            {
                return;
            }
            // Bounds were already restored by CreatRemoveWatermark, so default placement is
            // skipped and the one-shot flag is cleared.
            if (addRemoveWatermark)
            {
                addRemoveWatermark = false;
                return;
            }
            var w = currentWMC.ActualWidth;
            var h = currentWMC.ActualHeight;
            if (currentWMC.StartupSize != null)
            {
                w = currentWMC.StartupSize.Value.Width;
                h = currentWMC.StartupSize.Value.Height;
            }
            else if (currentWMC.IsText)
            {
                if (currentWMC.ActualWidth > watermarkCanvas.ActualWidth)
                {
                    currentWMC.Width = watermarkCanvas.ActualWidth;
                    w = currentWMC.Width;
                }
            }
            else
            {
                h = watermarkCanvas.ActualHeight / 3;
                w = currentWMC.ImageRatio * h;
                if (w > watermarkCanvas.ActualWidth)
                {
                    w = watermarkCanvas.ActualWidth;
                    h = w / currentWMC.ImageRatio;
                }
            }
            currentWMC.Width = w;
            currentWMC.Height = h;
            var location = currentWMC.StartupPos;
            // Without a startup position the control is centred; for the 320x160 example on
            // 900x480 that is (290, 160).
            var x = location != null ? location.Value.X : (watermarkCanvas.ActualWidth - w) / 2;
            Canvas.SetLeft(currentWMC, x);
            var y = location != null ? location.Value.Y : (watermarkCanvas.ActualHeight - h) / 2;
            Canvas.SetTop(currentWMC, y);
            // The bounds and container size stored here are the reference that Stretch scales from
            // when the canvas is resized.
            currentWMC.StretchSelfBounds = new Rect(x, y, w, h);
            currentWMC.StretchContainerSize = new Size(watermarkCanvas.ActualWidth, watermarkCanvas.ActualHeight);
        }

        /// <summary>
        /// Remembers the sender and deselects every other child, so at most one watermark stays
        /// selected.
        /// </summary>
        private void OnWatermarkControlSelected(object sender, EventArgs e)
        {
            if (sender is WatermarkControl)
            {
                selectedWatermarkCtrl = sender as WatermarkControl;

                foreach (var item in watermarkCanvas.Children)
                {
                    var ctrl = item as WatermarkControl;
                    if (ctrl != sender)
                    {
                        ctrl.IsSelected = false;
                    }
                }
            }
        }

        private void OnCloseWaterMark(object sender, EventArgs e)
        {
            if (sender != null)
                watermarkCanvas.Children.Remove((WatermarkControl)sender);
        }

        /// <summary>
        /// Tag holds the boxed double set in AddOpacityItems, so the cast works only for those
        /// items.
        /// </summary>
        private void OnWatermarkControlOpacityMenuItemClick(object sender, RoutedEventArgs e)
        {
            var wmc = GetSelectedWatermarkControl();

            if (wmc != null)
            {
                var exportCtrl = (sender as MenuItem)?.Tag;
                if (exportCtrl != null)
                {
                    wmc.Opacity = (double)exportCtrl;
                }
            }
        }

        /// <summary>
        /// Updates the movement limits to the new canvas size, then lets each control rescale
        /// itself from its stored bounds.
        /// </summary>
        private void watermarkCanvas_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            foreach (var child in watermarkCanvas.Children)
            {
                var wmc = child as WatermarkControl;
                if (wmc != null)
                {
                    SetWatermarkMax(wmc);
                    wmc.Stretch(watermarkCanvas.ActualWidth, watermarkCanvas.ActualHeight);
                }
            }
        }

        /// <summary>
        /// Suppresses the menu on the empty play area when there is nothing to paste. Item states
        /// follow the selected control. Opacity items are checked only on an exact double match, so
        /// only opacities set through these items show a check.
        /// </summary>
        private void gridPlay_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            if (copiedWatermarkCtrl == null && e.OriginalSource == gridPlay)
            {
                e.Handled = true;
                return;
            }

            var wmc = GetSelectedWatermarkControl();

            miCopy.IsEnabled = miPutOnTop.IsEnabled = miOpacity.IsEnabled = miDelete.IsEnabled = (wmc != null);
            miPaste.IsEnabled = (copiedWatermarkCtrl != null);
            miEdit.IsEnabled = (wmc != null && wmc.IsText);

            if (miOpacity.IsEnabled)
            {
                foreach (var item in miOpacity.Items)
                {
                    var menuItem = item as MenuItem;
                    if (menuItem != null && menuItem.Tag != null)
                    {
                        menuItem.IsChecked = wmc.Opacity == (double)menuItem.Tag;
                    }
                }
            }
        }

        /// <summary>
        /// The shortcut hints are added after the localized words and are not themselves
        /// translated.
        /// </summary>
        private void OnLanguageChanged()
        {
            miCopy.Header = Localization.Localization.Get("Copy") + " (Ctrl+C)";
            miPaste.Header = Localization.Localization.Get("Paste") + " (Ctrl+V)";
            tipPlay.Content = Localization.Localization.Get("Play") + " (Space)";
            tipPause.Content = Localization.Localization.Get("Pause") + " (Space)";
            tipFullPlay.Content = Localization.Localization.Get("Play") + " (Space)";
            tipFullPause.Content = Localization.Localization.Get("Pause") + " (Space)";
            tipVolumn.Content = Localization.Localization.Get("Volume") + " (Up/Down)";
            tipSpeed.Content = Localization.Localization.Get("SpeedSet") + " (+/-)";
        }

        /// <summary>
        /// Watermark tools need decoded video frames, so audio files and sources that are not yet
        /// initialized disable them.
        /// </summary>
        private void OnVideoInitialized()
        {
            btnRemoveWatermark.IsEnabled = btnWatermark.IsEnabled = vm.VideoInitialized && !vm.IsAudio;
        }

        /// <summary>
        /// Shown once: the setting is cleared and saved right after the modal mask closes, so it
        /// will not appear again.
        /// </summary>
        private void OnMaskInitialized()
        {
            if (AppSettings.ShowEditorMask)
            {

                Application.Current.Dispatcher.Invoke(() =>
                {
                    ShowTipsMask();
                    AppSettings.ShowEditorMask = false;
                    AppSettings.SaveConfig();
                });
            }

        }

        /// <summary>
        /// Same one-shot pattern for the upload tip, which also needs the upload button to be
        /// enabled.
        /// </summary>
        private void OnEditMaskInitialized()
        {
            if (AppSettings.ShowUploadMask && btnRecUpload.IsEnabled)
            {

                Application.Current.Dispatcher.Invoke(() =>
                {
                    ShowUploadTipsMask();
                    AppSettings.ShowUploadMask = false;
                    AppSettings.SaveConfig();
                });
            }

        }
        #region frame image


        /// <summary>
        /// HostVisual lets a visual tree owned by another thread appear inside this window. WPF UI
        /// objects need an STA thread, and a background thread does not keep the process alive.
        /// WaitOne blocks until the worker has built frameImg, so frameImg is set when this
        /// returns.
        /// </summary>
        private Visual CreatFrameImgOnWorkerThread()
        {
            var hostVisual = new HostVisual();

            var notify = new AutoResetEvent(false);
            frameThread = new Thread(() =>
            {
                FrameWorkerThreadProc(hostVisual, notify);
            })
            {
                IsBackground = true
            };
            frameThread.SetApartmentState(ApartmentState.STA);
            frameThread.Start();
            notify.WaitOne();

            return hostVisual;
        }

        #endregion

        #region mp: seeking
        /// <summary>
        /// Seeks only while ChangingProgress is set (the user is dragging), so value updates from
        /// UpdatePlayProgress do not start seek loops. During playback it also lets the view model
        /// stop once ShouldBeStop is set.
        /// </summary>
        private void sldProgress_ValueChanged(object sender, RoutedPropertyChangedEventArgs<double> e)
        {
            if (vm != null && vm.ChangingProgress)
            {
                vm.CurrentTime = (long)sldProgress.Value;
                vm.SeekTo((long)sldProgress.Value);
            }

            if (vm != null && !vm.IsPaused && vm.ShouldBeStop)
            {
                vm.CheckToStop();
            }
        }
        #endregion

        /// <summary>
        /// The full-play twin of the main slider handler, with the same seek and stop rules.
        /// </summary>
        private void sldProgress2_ValueChanged(object sender, RoutedPropertyChangedEventArgs<double> e)
        {
            if (vm != null && vm.ChangingProgress)
            {
                vm.CurrentTime = (long)sldProgress2.Value;
                vm.SeekTo((long)sldProgress2.Value);
            }

            if (vm != null && !vm.IsPaused && vm.ShouldBeStop)
            {
                vm.CheckToStop();
            }
        }
        /// <summary>
        /// Skipped while a corner resize is running. Otherwise, a press in the top 32-unit strip of
        /// VideoEditWindow2 drags the window; DragMove returns on release, after which the resize
        /// state is cleared.
        /// </summary>
        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            if (mouseMovingType != 9)
            {
                base.OnMouseLeftButtonDown(e);
                if (Mouse.LeftButton == MouseButtonState.Pressed)
                {
                    var pt = e.GetPosition(VideoEditWindow2);
                    if (pt.Y < 32)
                    {
                        DragMove();
                    }
                }
                ReleaseMouseCapture();
                mouseIsDown = false;
            }

        }

        /// <summary>
        /// The checks run in order. A right click on the empty play area stores the paste point. A
        /// left click there that hits no watermark box deselects them all. Any left press outside
        /// full play starts a possible resize, and the mouse is captured only for the corner, so
        /// moves outside the window still arrive.
        /// </summary>
        protected override void OnPreviewMouseDown(MouseButtonEventArgs e)
        {
            base.OnPreviewMouseDown(e);
            if (Mouse.RightButton == MouseButtonState.Pressed && e.OriginalSource == gridPlay)
            {
                rightClickedPos = e.GetPosition(gridPlay);
            }
            if (Mouse.LeftButton == MouseButtonState.Pressed && e.OriginalSource == gridPlay)
            {
                if (!CheckMouseEventInWatermark(ref e))
                {
                    foreach (var child in watermarkCanvas.Children)
                    {
                        (child as WatermarkControl)?.Deselect();
                    }
                }
            }
            if (Mouse.LeftButton == MouseButtonState.Pressed && !IsFullPlay)
            {
                mouseIsDown = true;
                mouseDownPos = e.GetPosition(this);
                mouseDownBounds = Bounds;
                mouseMovingType = GetMovingType(e.GetPosition(this));
                mouseDownScreenBounds = Helpers.ScreenHelper.GetAllScreenBounds();
                if (mouseMovingType == 9)
                {
                    CaptureMouse();
                }
            }

        }

        /// <summary>
        /// A double click on the empty left area or the top strip toggles maximize. On the empty
        /// play area it enters full play when not editing and toggles maximize when editing.
        /// </summary>
        protected override void OnMouseDoubleClick(MouseButtonEventArgs e)
        {
            base.OnMouseDoubleClick(e);
            if (((e.OriginalSource == gridLeft && !CheckMouseEventInWatermark(ref e))
                || (Mouse.LeftButton == MouseButtonState.Pressed && e.GetPosition(VideoEditWindow2).Y < 32))
                )
            {
                ScreenMaxOperating();
            }
            else if (e.OriginalSource == gridPlay && !CheckMouseEventInWatermark(ref e))
            {
                if (vm.IsEditShow == false)
                {
                    ScreenFullOperating();
                }
                else
                {
                    ScreenMaxOperating();
                }
            }

        }


        /// <summary>
        /// Escape leaves full play, or restores a maximized window. Left and Right widen the
        /// selection by 500 in Duration units: a start of 300 becomes 0, and the change is applied
        /// only if the start stays before the end (or the end after the start).
        /// </summary>
        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (e.Key == Key.Escape)
            {
                if (this.WindowState == WindowState.Maximized)
                {
                    if (IsFullPlay)
                    {
                        ScreenFullOperating();
                    }
                    else
                    {
                        this.WindowState = WindowState.Normal;
                    }
                }
            }
            else if (e.Key == Key.Delete)
            {
                DeleteWatermarkControl(GetSelectedWatermarkControl());
            }
            else if (e.Key == Key.C)
            {
                if ((Keyboard.Modifiers & ModifierKeys.Control) == ModifierKeys.Control)
                {
                    CopyWatermarkControl(GetSelectedWatermarkControl());
                }
            }
            else if (e.Key == Key.V)
            {
                if ((Keyboard.Modifiers & ModifierKeys.Control) == ModifierKeys.Control)
                {
                    PasteWatermarkControl(copiedWatermarkCtrl);
                }
            }
            else if (e.Key == Key.Left)
            {
                if (vm != null)
                {
                    double startValue = vm.SelectionStart - 500;
                    if (startValue < 0)
                    {
                        startValue = 0;
                    }
                    if (startValue < vm.SelectionEnd)
                    {
                        vm.SelectionStart = startValue;
                    }
                }
            }
            else if (e.Key == Key.Right)
            {
                if (vm != null)
                {
                    double endValue = vm.SelectionEnd + 500;
                    if (endValue > vm.Duration)
                    {
                        endValue = vm.Duration;
                    }
                    if (endValue > vm.SelectionStart)
                    {
                        vm.SelectionEnd = endValue;
                    }
                }
            }
        }

        /// <summary>
        /// Moves focus to the export button that exists for the current App.IsWPS mode, which takes
        /// focus away from an open rename box and so triggers its LostFocus commit.
        /// </summary>
        private void VideoPlayBaseWindow_MouseDown(object sender, MouseButtonEventArgs e)
        {
            if (App.IsWPS)
            {
                btnExport1.Focus();
            }
            else
            {
                btnExport.Focus();
            }
        }

        /// <summary>
        /// Outside full play it either shows the resize cursor or resizes the window. In full play
        /// the control bar shows only while the pointer is below Height minus the bar height minus
        /// 56; for example, 1080 - 80 - 56 puts the threshold at 944.
        /// </summary>
        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);

            if (!IsFullPlay)
            {
                if (!mouseIsDown)
                {
                    UpdateCursor(e.GetPosition(this));
                }
                else
                {
                    UpdateBoundsForPersent(e.GetPosition(this));
                }
            }
            else
            {
                var curpoint = e.GetPosition(null).Y;
                if (curpoint > this.Height - gridControl.Height - 56)
                {
                    VisualStateManager.GoToElementState(gridControl, "ShowState", true);
                }
                else
                {
                    VisualStateManager.GoToElementState(gridControl, "HideState", true);
                }
            }
        }

        /// <summary>
        /// Any button release ends a resize and resets the moving type to 0.
        /// </summary>
        protected override void OnPreviewMouseUp(MouseButtonEventArgs e)
        {
            base.OnPreviewMouseUp(e);
            mouseIsDown = false;
            ReleaseMouseCapture();
            mouseMovingType = 0;
        }

        /// <summary>
        /// A watermark is added only when the dialog is accepted with non-empty text. Loaded is
        /// raised after layout, so subscribing right after Add still catches it.
        /// </summary>
        private void miWMText_Click(object sender, RoutedEventArgs e)
        {
            var watermarkInputDialogViewModel = new TextWatermarkInputDialogViewModel();
            if (TextWatermarkInputWindowHelper.Show(vm, watermarkInputDialogViewModel))
            {
                if (!string.IsNullOrEmpty(watermarkInputDialogViewModel.WatermarkText))
                {
                    var wmc = new WatermarkControl(watermarkInputDialogViewModel.WatermarkText,
                        watermarkInputDialogViewModel.ChosenFont, watermarkInputDialogViewModel.TextColor);
                    wmc.IsShowClose = true;
                    wmc.SetCloseVisibility();
                    watermarkCanvas.Children.Add(wmc);
                    InitiaWatermark(wmc);
                }
            }
        }

        private void videoTitleAndCredit_Click(object sender, RoutedEventArgs e)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_add_credits_titles_editer", 1);
            CreatTitleAndCredit();
        }

        /// <summary>
        /// Saves a copy of the current title and credit info before the dialog, which edits the
        /// view model's object. Accepting stores the dialog's result and exports, while cancelling
        /// puts the saved copy back.
        /// </summary>
        private void CreatTitleAndCredit()
        {
            if (vm != null)
            {
                vm.TitlesAndCreditsCommand.Execute(null);
            }
            EditInfo cloneEditInfo = null;

            var backupEditInfo = new EditInfo(vm.EditTitleCreditsInfo);

            var tiltlesAndCreditsViewModel = new TiltlesAndCreditsViewModel(vm.EditTitleCreditsInfo);
            if (TiltlesAndCreditsDialogHelper.Show(vm, tiltlesAndCreditsViewModel, out cloneEditInfo))
            {
                vm.EditTitleCreditsInfo = cloneEditInfo; ;
                vm.ExportCommand.Execute(null);
            }
            else
            {
                vm.EditTitleCreditsInfo = backupEditInfo;
            }
        }

        /// <summary>
        /// The menu item is disabled while the file loads, so only one image loads at a time. A
        /// background task copies the file into memory, reads its orientation from the same stream,
        /// rotates when the orientation is above 0, and builds the bitmap on the UI thread. Every
        /// path re-enables the item.
        /// </summary>
        private void miWMImage_Click(object sender, RoutedEventArgs e)
        {
            var dlg = new OpenFileDialog();
            dlg.Filter = "Image Files|*.bmp;*.jpg;*.jpeg;*.png;*.gif;*.emf;*.wmf;*.exif;*.ico;*.tiff";
            dlg.CheckFileExists = true;
            dlg.Multiselect = false;

            if (dlg.ShowDialog() == true)
            {
                miWMImage.IsEnabled = false;
                Task.Factory.StartNew((filePath) =>
                {
                    var orientation = 0;
                    MemoryStream ms = new MemoryStream();
                    try
                    {
                        // FileShare.ReadWrite lets the image be read even while another process
                        // has it open for writing.
                        using (var fs = File.Open(filePath as string, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                        {
                            fs.CopyTo(ms);
                            fs.Position = 0;
                            orientation = ImageHelper.GetOrientation(fs);
                            fs.Dispose();
                        }
                        ms.Position = 0;
                    }
                    catch (Exception ex)
                    {
                        log.ErrorFormat("Error while opening image file: {0}, {1}.", filePath, ex.Message);
                        Dispatcher.Invoke(() => miWMImage.IsEnabled = true);
                        return;
                    }
                    if (orientation > 0)
                    {
                        ms = ImageHelper.TransformImage(ms, orientation) as MemoryStream;
                    }
                    // The BitmapImage and control are built through the dispatcher because they
                    // must belong to the UI thread.
                    Dispatcher.Invoke(() =>
                    {
                        try
                        {
                            var bmi = new BitmapImage();
                            bmi.BeginInit();
                            bmi.StreamSource = ms;
                            bmi.EndInit();
                            var wmc = new WatermarkControl(bmi);
                            wmc.IsShowClose = true;
                            wmc.SetCloseVisibility();
                            watermarkCanvas.Children.Add(wmc);
                            InitiaWatermark(wmc);
                        }
                        catch (Exception ex)
                        {
                            log.ErrorFormat("Error while creating image watermark, {0}.", ex.Message);
                        }
                        miWMImage.IsEnabled = true;
                    });
                    ms = null;
                }, dlg.FileName);
            }
        }

        private void miPutOnTop_Click(object sender, RoutedEventArgs e)
        {
            var wmc = GetSelectedWatermarkControl();
            if (wmc != null)
            {
                wmc.BringToFront();
            }
        }

        private void miDelete_Click(object sender, RoutedEventArgs e)
        {
            DeleteWatermarkControl(GetSelectedWatermarkControl());
        }

        private void miCopy_Click(object sender, RoutedEventArgs e)
        {
            CopyWatermarkControl(GetSelectedWatermarkControl());
        }

        private void miPaste_Click(object sender, RoutedEventArgs e)
        {
            // A context-menu paste goes to the right-click point; the Ctrl+V path passes no point,
            // so the copy is centred on load.
            PasteWatermarkControl(copiedWatermarkCtrl, rightClickedPos);

        }

        /// <summary>
        /// Only text watermarks can be edited. The dialog is filled from the control, and the
        /// changes are applied only when accepted with non-empty text.
        /// </summary>
        private void miEdit_Click(object sender, RoutedEventArgs e)
        {
            var wmc = GetSelectedWatermarkControl();
            if (wmc == null || !wmc.IsText)
            {
                return;
            }
            var watermarkInputDialogViewModel = new TextWatermarkInputDialogViewModel
            {
                WatermarkText = wmc.Text,
                TextColor = wmc.TextColor,
                ChosenFont = wmc.TextFont
            };
            if (TextWatermarkInputWindowHelper.Show(vm, watermarkInputDialogViewModel))
            {
                if (!string.IsNullOrEmpty(watermarkInputDialogViewModel.WatermarkText))
                {
                    wmc.Text = watermarkInputDialogViewModel.WatermarkText;
                    wmc.SetFont(watermarkInputDialogViewModel.ChosenFont);
                    wmc.SetTextColor(watermarkInputDialogViewModel.TextColor);
                }
            }
        }

        private void btnExport_Click(object sender, RoutedEventArgs e)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_export_editer", 1);
        }

        /// <summary>
        /// The remove-watermark button toggles: CreatRemoveWatermark removes an existing box or
        /// adds a new one.
        /// </summary>
        private void btnButton_Click(object sender, RoutedEventArgs e)
        {
            var button = sender as Control;
            if (button != null)
            {
                switch (button.Name)
                {
                    case "btnRemoveWatermark":
                        CreatRemoveWatermark();
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_remove_water_mark_editer", 1);
                        break;
                    case "btnWatermark":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_add_water_mark_editer", 1);
                        break;
                }
            }
        }

        private void VideoEditing_Click(object sender, RoutedEventArgs e)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_more_part_edit_editer", 1);
        }

        /// <summary>
        /// A one-shot tip for game recordings: it needs the flag, a just-finished recording and
        /// App.IsGame. LastRecordFile is cleared in every case, so the tip applies only to the
        /// recording that just ended.
        /// </summary>
        public void ShowRecordFileLargeTip()
        {
            if (AppSettings.ShowFileLarge && MainWindowViewModel.LastRecordFile != null && App.IsGame)
            {
                AppSettings.ShowFileLarge = false;
                var isInformDelete = false;

                if (MessageBoxDialogHelper.Show(vm, Localization.Localization.Get("FileSizeAdjustTip"), App.Name, Localization.Localization.Get("Tutorial"), MessageBoxImage.Asterisk, ref isInformDelete) == MessageBoxResult.OK)
                {
                    FileManager.OpenWebUrl(Urls.FileLargeTutorial);
                    BehaviorStatistics.RealTimeSetDataNew("size_definition_tutorial_click", "1");
                }
            }
            MainWindowViewModel.LastRecordFile = null;
        }

        /// <summary>
        /// Picks the item to show after a delete: the nearest remaining index after the current
        /// source, or else the nearest before it. For example, with 5 items, current 2, and {1,2}
        /// deleted, the remaining {4,3,0} give 3; deleting {2,3,4} gives 1; deleting everything
        /// returns null.
        /// </summary>
        private RecordAVFile BeginDeleted(List<RecordAVFile> recordAVFiles)
        {
            var allIndexs = new List<int>();
            for (int i = recListbox.Items.Count - 1; i >= 0; i--)
            {
                allIndexs.Add(i);
            }
            recordAVFiles.ForEach(file =>
            {
                // IndexOf returns -1 for a file that is not in the list, and removing -1 changes
                // nothing.
                allIndexs.Remove(recListbox.Items.IndexOf(file));
            });
            if (allIndexs.Count > 0)
            {
                var currentIndex = recListbox.Items.IndexOf(vm.EditSource);
                var maxNext = -1;
                if (allIndexs.Any(o => o > currentIndex))
                {
                    maxNext = allIndexs.Where(o => o > currentIndex).OrderBy(o => o).FirstOrDefault();
                }
                else if (allIndexs.Any(o => o < currentIndex))
                {
                    maxNext = allIndexs.Where(o => o < currentIndex).OrderByDescending(o => o).FirstOrDefault();
                }
                if (maxNext != -1)
                {
                    return recListbox.Items[maxNext] as RecordAVFile;
                }
            }
            return null;
        }

        /// <summary>
        /// Selects and scrolls to the chosen file and makes it the source; a null file skips the
        /// selection but still clears EditSource.
        /// </summary>
        private void EndDeleted(RecordAVFile recordAVFile)
        {
            LocateFile(recordAVFile);
            vm.EditSource = recordAVFile;
        }

        /// <summary>
        /// The resize cursor appears only inside the bottom-right corner square of borderSize.
        /// </summary>
        private void UpdateCursor(Point pt)
        {
            Cursor = Cursors.Arrow;
            if (pt.X > Width - borderSize && pt.Y > Height - borderSize)
            {
                Cursor = Cursors.SizeNWSE;
            }

        }

        /// <summary>
        /// Only corner drags (type 9) resize: left and top stay fixed and the size grows by the
        /// pointer's offset from the press point, clamped to MinWidth and MinHeight. For example,
        /// 1000x600 pressed at (990,590) and moved to (1040,560) becomes 1050x570. Other types give
        /// a zero size, which is not applied.
        /// </summary>
        private void UpdateBoundsForPersent(Point pt)
        {
            if (pt.X == 0 && pt.Y == 0)
            {
                return;
            }

            System.Drawing.Rectangle bounds = mouseDownBounds;
            Point downPt = mouseDownPos;
            System.Drawing.Rectangle screenBounds = mouseDownScreenBounds;
            double dMinWidth = MinWidth;
            double dMinHeight = MinHeight;

            double l, t, w, h;
            if (mouseMovingType == 9)
            {
                l = bounds.Left;
                t = bounds.Top;
                w = bounds.Width;
                h = bounds.Height;

                var dx = pt.X - downPt.X;
                var dy = pt.Y - downPt.Y;

                if (dx != 0 || dy != 0)
                {
                    var nw = bounds.Width + dx;
                    var nh = bounds.Height + dy;
                    w = nw < dMinWidth ? dMinWidth : nw;
                    h = nh < dMinHeight ? dMinHeight : nh;
                }
            }
            else
            {
                l = t = w = h = 0;
            }

            if (w > 0 && h > 0)
            {
                System.Drawing.Rectangle preciseBounds = new System.Drawing.Rectangle((int)l, (int)t, (int)w, (int)h);
                preciseBounds.Intersect(screenBounds);

                SetWindowSize(l, t, w, h);
            }


        }
        private void SetWindowSize(double left, double top, double width, double height)
        {
            Left = left;
            Top = top;
            Width = width;
            Height = height;
        }

        /// <summary>
        /// Returns 9 for the bottom-right corner zone and 5 elsewhere; only 9 is acted on by the
        /// resize code.
        /// </summary>
        private int GetMovingType(Point pt)
        {
            if (pt.X > Width - borderSize && pt.Y > Height - borderSize)
            {
                return 9;
            }
            return 5;
        }

        /// <summary>
        /// Window bounds truncated to whole units, used as the baseline for corner resizes.
        /// </summary>
        private System.Drawing.Rectangle Bounds
        {
            get
            {
                return new System.Drawing.Rectangle((int)Left, (int)Top, (int)Width, (int)Height);
            }
            set
            {
                Left = value.Left;
                Top = value.Top;
                Width = value.Width;
                Height = value.Height;
            }
        }

        /// <summary>
        /// UpdateLayout runs first so positions and sizes are current. Each target is in window
        /// coordinates, and the slider target is a zero-size point one unit below the slider's
        /// vertical middle. ShowDialog blocks until the mask closes.
        /// </summary>
        private void ShowTipsMask()
        {
            UpdateLayout();
            var pt = btnTitleAndCredit.TransformToAncestor(this).Transform(new Point(0, 0));
            var rect1 = new Rect(pt.X, pt.Y, btnTitleAndCredit.ActualWidth, btnTitleAndCredit.ActualHeight);
            pt = btnWatermark.TransformToAncestor(this).Transform(new Point(0, 0));
            var rect2 = new Rect(pt.X, pt.Y, btnWatermark.ActualWidth, btnWatermark.ActualHeight);
            pt = btnRemoveWatermark.TransformToAncestor(this).Transform(new Point(0, 0));
            var rect3 = new Rect(pt.X, pt.Y, btnRemoveWatermark.ActualWidth, btnRemoveWatermark.ActualHeight);
            pt = sldProgress.TransformToAncestor(this).Transform(new Point(0, 0));
            var rect4 = new Rect(pt.X, pt.Y + sldProgress.ActualHeight / 2 + 1, 0, 0);
            VideoEditMaskWindow maskWindow = new VideoEditMaskWindow();
            maskWindow.TargetWindow = new Rect(Left, Top, ActualWidth, ActualHeight);
            maskWindow.TargetTitleTail = rect1;
            maskWindow.TargetWatermark = rect2;
            maskWindow.Topmost = true;
            maskWindow.TargetJump = rect4;
            maskWindow.TargetRemoveWatermark = rect3;
            maskWindow.WindowStartupLocation = WindowStartupLocation.CenterScreen;
            maskWindow.ShowDialog();
        }

        /// <summary>
        /// Same approach for the upload tip. The targets are zero-size points beside the upload and
        /// HD buttons, and the window rectangle spans only the editor panel's width.
        /// </summary>
        private void ShowUploadTipsMask()
        {
            UpdateLayout();
            var pt = btnTitleAndCredit.TransformToAncestor(this).Transform(new Point(0, 0));
            pt = btnRecUpload.TransformToAncestor(this).Transform(new Point(0, 0));
            var rect1 = new Rect(pt.X, pt.Y + btnRecUpload.ActualHeight / 2 + 1, 0, 0);
            pt = btnHD.TransformToAncestor(this).Transform(new Point(0, 0));
            var rect2 = new Rect(pt.X, pt.Y + btnHD.ActualHeight / 2 + 1, 0, 0);
            CommonMaskWindow maskWindow = new CommonMaskWindow();
            maskWindow.TargetWindow = new Rect(this.Left, this.Top, this.part_editor.ActualWidth, this.ActualHeight);
            maskWindow.TargetUpload = rect1;
            maskWindow.TargetHD = rect2;
            maskWindow.Topmost = true;
            maskWindow.WindowStartupLocation = WindowStartupLocation.CenterScreen;
            maskWindow.ShowDialog();
        }
        /// <summary>
        /// Builds 100% down to 20% in steps of 10; each Tag holds the double that the click and
        /// check code compare with, and the header truncates it, so 0.5 shows as 50%.
        /// </summary>
        private void AddOpacityItems()
        {
            miOpacity.Items.Clear();
            foreach (var d in new double[] { 1, 0.9, 0.8, 0.7, 0.6, 0.5, 0.4, 0.3, 0.2 })
            {
                var item = new MenuItem()
                {
                    Header = ((int)(d * 100)).ToString() + "%",
                    Tag = d
                };
                item.Click += OnWatermarkControlOpacityMenuItemClick;
                miOpacity.Items.Add(item);
            }

        }

        /// <summary>
        /// Hit-tests by geometry: a point counts as inside when it falls within a control's own
        /// 0..ActualWidth by 0..ActualHeight box.
        /// </summary>
        private bool CheckMouseEventInWatermark(ref MouseButtonEventArgs e)
        {
            foreach (var child in watermarkCanvas.Children)
            {
                var wmc = child as WatermarkControl;
                if (wmc != null)
                {
                    var p0 = e.GetPosition(wmc);
                    if (p0.X >= 0 && p0.Y >= 0 && p0.X < wmc.ActualWidth && p0.Y < wmc.ActualHeight)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Zero sizes are ignored. The bounds snapshot and the autoSizing flag around the re-fit
        /// let OnSizeChanged re-centre the window, and finally clears the flag even if the re-fit
        /// throws.
        /// </summary>
        private void UpdateBoardFromFrameImageSize(System.Drawing.Size videoSize)
        {
            if (videoSize.Width == 0 || videoSize.Height == 0)
            {
                return;
            }
            boundsBeforeResize = this.GetBounds();

            try
            {
                autoSizing = true;
                UpdateFrameImageSize();
            }
            finally
            {
                autoSizing = false;
            }
        }

        /// <summary>
        /// Fits the video into the editor border while keeping its aspect ratio. A 1920x1080 video
        /// in an 800x600 border is wider, so it becomes 800x450; a 1080x1920 one becomes 337.5x600.
        /// The frame image is sized on its own thread, and the watermark canvas gets the same size
        /// so overlay coordinates match the picture.
        /// </summary>
        private void UpdateFrameImageSize()
        {
            if (vm == null || vm.VideoSize.Width == 0 || vm.VideoSize.Height == 0)
            {
                return;
            }
            var displaySize = new Size
            {
                Width = vm.VideoSize.Width,
                Height = vm.VideoSize.Height
            };

            var currentHeight = playBorder.ActualHeight;
            var currentWidth = playBorder.ActualWidth;

            double width;
            double height;
            if (displaySize.Width / displaySize.Height > currentWidth / currentHeight)
            {
                width = currentWidth;
                height = (width * displaySize.Height / displaySize.Width);
            }
            else
            {
                height = currentHeight;
                width = (height * displaySize.Width / displaySize.Height);
            }
            if (width != 0 && height != 0 && part_editor.Visibility == Visibility.Visible)
            {
                gridFrame.Width = width;
                gridFrame.Height = height;

                if (part_editor.Visibility == Visibility.Visible)
                {
                    var dispatcher = Dispatcher.FromThread(frameThread);
                    if (dispatcher != null)
                    {
                        dispatcher.BeginInvoke(DispatcherPriority.Normal, new Action(() =>
                        {
                            frameImg.Width = width;
                            frameImg.Height = height;
                        }));
                    }
                }
                watermarkCanvas.Width = width;
                watermarkCanvas.Height = height;
            }
        }

        /// <summary>
        /// The full-play version of the same fit, used only while the editor panel is hidden; it
        /// has no watermark canvas to resize.
        /// </summary>
        private void UpdateFullPlayFrameImageSize()
        {
            if (vm == null || vm.VideoSize.Width == 0 || vm.VideoSize.Height == 0)
            {
                return;
            }
            var displaySize = new Size
            {
                Width = vm.VideoSize.Width,
                Height = vm.VideoSize.Height
            };

            var currentHeight = playBorder2.ActualHeight;
            var currentWidth = playBorder2.ActualWidth;

            double width;
            double height;
            if (displaySize.Width / displaySize.Height > currentWidth / currentHeight)
            {
                width = currentWidth;
                height = (width * displaySize.Height / displaySize.Width);
            }
            else
            {
                height = currentHeight;
                width = (height * displaySize.Width / displaySize.Height);
            }
            if (width != 0 && height != 0 && part_editor.Visibility != Visibility.Visible)
            {
                gridFrame2.Width = width;
                gridFrame2.Height = height;

                var dispatcher = Dispatcher.FromThread(frameThread);
                if (dispatcher != null)
                {
                    dispatcher.BeginInvoke(DispatcherPriority.Normal, new Action(() =>
                    {
                        frameImg.Width = width;
                        frameImg.Height = height;
                    }));
                }
            }
        }

        #region worker thread proc
        /// <summary>
        /// Builds the frame image on this thread, makes it the root of the presentation source tied
        /// to hostVisual, and then signals the waiting UI thread. Dispatcher.Run pumps messages
        /// until OnClosed shuts it down.
        /// </summary>
        private void FrameWorkerThreadProc(HostVisual hostVisual, AutoResetEvent notify)
        {
            VisualTargetPresentationSource vtps = new VisualTargetPresentationSource(hostVisual);

            frameImg = new Image();
            frameImg.Stretch = Stretch.Uniform;

            vtps.RootVisual = frameImg;

            notify.Set();

            System.Windows.Threading.Dispatcher.Run();
        }
        #endregion

        /// <summary>
        /// Slider values are left alone while the user drags; otherwise both sliders follow
        /// CurrentTime.
        /// </summary>
        private void UpdatePlayProgress()
        {
            if (vm != null && !vm.ChangingProgress)
            {
                sldProgress.Value = sldProgress2.Value = vm.CurrentTime;
            }
            if (vm != null && !vm.ChangingProgress && vm.CurrentTime == 0)
            {
                if (sldProgress.Value != 0 || sldProgress2.Value != 0)
                    sldProgress.Value = sldProgress2.Value = 0;
            }
        }

        /// <summary>
        /// The play button shows when not playing or when paused, and pause shows otherwise; the
        /// slider's selection-following flags track IsPlaying.
        /// </summary>
        private void UpdatePlayPause()
        {
            if (vm != null)
            {
                bool toShowPlay = (!vm.IsPlaying || vm.IsPaused);
                btnPlay.Visibility = btnPlay2.Visibility = toShowPlay ? Visibility.Visible : Visibility.Collapsed;
                btnPause.Visibility = btnPause2.Visibility = toShowPlay ? Visibility.Collapsed : Visibility.Visible;
                sldProgress.ChangeValueToSelectionEnd = vm.IsPlaying;
                sldProgress.ChangeValueToSelectionStart = vm.IsPlaying;
            }
        }

        #region Watermark

        /// <summary>
        /// Limits how far a watermark can move: to the canvas's current right and bottom edges.
        /// </summary>
        private void SetWatermarkMax(WatermarkControl wmc)
        {
            wmc.MaxMoveRight = watermarkCanvas.ActualWidth;
            wmc.MaxMoveBottom = watermarkCanvas.ActualHeight;
        }
        /// <summary>
        /// Call once per control after adding it to the canvas. Each call adds the handlers again,
        /// and the new control starts selected.
        /// </summary>
        private void InitiaWatermark(WatermarkControl wmc, Point? location = null)
        {
            wmc.StartupPos = location;
            wmc.Loaded += OnWatermarkControlLoaded;
            wmc.Selected += OnWatermarkControlSelected;
            wmc.CloseWaterMark += OnCloseWaterMark;
            wmc.IsSelected = true;
            SetWatermarkMax(wmc);
        }

        /// <summary>
        /// Clears the copied reference when it points at the deleted control, so a later paste
        /// cannot clone a removed overlay.
        /// </summary>
        private void DeleteWatermarkControl(WatermarkControl wmc)
        {
            if (wmc != null)
            {
                if (copiedWatermarkCtrl == wmc)
                {
                    copiedWatermarkCtrl = null;
                }
                watermarkCanvas.Children.Remove(wmc);
            }
        }

        private void CopyWatermarkControl(WatermarkControl wmc)
        {
            if (wmc != null)
            {
                copiedWatermarkCtrl = wmc;
            }
        }

        /// <summary>
        /// Builds a new control from the copied text or a cloned image; a control with neither
        /// produces nothing. StartupSize and opacity are set before Loaded fires, so the copy keeps
        /// the source's size.
        /// </summary>
        private void PasteWatermarkControl(WatermarkControl wmc, Point? location = null)
        {
            if (wmc == null)
            {
                return;
            }

            WatermarkControl newWmc = null;

            if (wmc.IsText)
            {
                newWmc = new WatermarkControl(wmc.Text, wmc.TextFont, wmc.TextColor);
            }
            else if (wmc.Image != null)
            {
                newWmc = new WatermarkControl(wmc.Image.Clone());
            }

            if (newWmc != null)
            {
                watermarkCanvas.Children.Add(newWmc);
                InitiaWatermark(newWmc, location);
                newWmc.StartupSize = new Size(wmc.Width, wmc.Height);
                newWmc.Opacity = wmc.Opacity;
                newWmc.IsSelected = true;
            }
        }

        /// <summary>
        /// Reuses the cached selection while it is still selected; otherwise it scans for the first
        /// selected child, or returns null.
        /// </summary>
        private WatermarkControl GetSelectedWatermarkControl()
        {
            if (selectedWatermarkCtrl == null || !selectedWatermarkCtrl.IsSelected)
            {
                selectedWatermarkCtrl = null;
                foreach (var item in watermarkCanvas.Children)
                {
                    var wmc = item as WatermarkControl;
                    if (wmc != null && wmc.IsSelected)
                    {
                        selectedWatermarkCtrl = wmc;
                        break;
                    }
                }
            }
            return selectedWatermarkCtrl;
        }

        /// <summary>
        /// Works as a toggle: if a remove box exists it is removed and nothing is added. A round
        /// string restores a box at its saved absolute bounds and sets addRemoveWatermark so the
        /// load handler keeps them.
        /// </summary>
        private void CreatRemoveWatermark(string round = "")
        {
            foreach (var item in watermarkCanvas.Children)
            {
                var existWmc = item as WatermarkControl;
                if (existWmc != null && existWmc.IsRemoveWaterMark)
                {
                    watermarkCanvas.Children.Remove(existWmc);
                    return;
                }
            }
            var wmc = new WatermarkControl(true);
            wmc.IsShowClose = true;
            wmc.SetCloseVisibility();
            //制作撤回状态的渲染画面
            if (!string.IsNullOrEmpty(round))
            {
                // The parts are left,top,width,height, for example "40,30,120,60", parsed with the
                // same invariant culture used when formatting.
                string[] rounds = round.Split(',');
                wmc.Width = double.Parse(rounds[2], CultureInfo.InvariantCulture);
                wmc.Height = double.Parse(rounds[3], CultureInfo.InvariantCulture);
                Canvas.SetLeft(wmc, double.Parse(rounds[0], CultureInfo.InvariantCulture));
                Canvas.SetTop(wmc, double.Parse(rounds[1], CultureInfo.InvariantCulture));
                wmc.StretchSelfBounds = new Rect(double.Parse(rounds[0], CultureInfo.InvariantCulture), double.Parse(rounds[1], CultureInfo.InvariantCulture), double.Parse(rounds[2], CultureInfo.InvariantCulture), double.Parse(rounds[3], CultureInfo.InvariantCulture));
                wmc.StretchContainerSize = new Size(watermarkCanvas.ActualWidth, watermarkCanvas.ActualHeight);
                addRemoveWatermark = true;
            }
            watermarkCanvas.Children.Add(wmc);
            InitiaWatermark(wmc);
        }

        #endregion
        private void OnRenameRefresh()
        {
            lock (_recRefresh)
            {
                RefreashLeftVideoUI();
            }
        }
        /// <summary>
        /// Recomputes which list actions are allowed, then resets the playback and edit panel for
        /// the new state.
        /// </summary>
        public void RefreashLeftVideoUI()
        {
            UpdateRecOperable();
            UpdateRightView();
        }

        /// <summary>
        /// Ignores null; otherwise selects the file and scrolls it into view.
        /// </summary>
        private void LocateFile(RecordAVFile recordAVFile)
        {
            if (recordAVFile == null)
            {
                return;
            }
            recListbox.SelectedItem = recordAVFile;
            recListbox.ScrollIntoView(recordAVFile);
        }

        /// <summary>
        ///在线压缩 上传删除
        /// </summary>
        private void UpdateRecOperable()
        {
            // 先取得当前选中的视频
            RecordAVFile recordAVFile = recListbox.SelectedItems.Count > 0 ? recListbox.SelectedItems[0] as RecordAVFile : null;

            // 各种默认状态
            bool canEdit = false, canOperate = false;
            bool canDelete = false;
            bool hasReneCloudLink = false;
            bool renameCurrentfile = false;
            // With no source, delete needs only a selection, and duration, view and playing state
            // are reset.
            if (vm.EditSource == null)
            {
                canDelete = (recListbox.SelectedItems.Count > 0);
                vm.Duration = 0;
                vm.ViewEnabled = false;
                vm.IsPlaying = false;
            }
            // Edit and operate rights come from the first selected video alone, but delete needs
            // every selected video file to have CanOperate. For example, one locked file among
            // three turns delete off.
            if (recordAVFile != null && recordAVFile.FileProperties == enumFilePropertity.VideoFiles)
            {
                // 可编辑
                canEdit = vm.IsSingleItemSelected && recordAVFile.CanOperate;

                // 可操作: 移动、删除、“压缩”菜单项
                canOperate = vm.IsSingleItemSelected && recordAVFile.CanOperate && (recordAVFile.FileType == MaterialType.Video || recordAVFile.FileType == MaterialType.Audio);

                renameCurrentfile = vm.IsSingleItemSelected && recordAVFile.CanOperate;

                // The cloud-link flag is set when ShowMoreUrl contains the fixed substring; it
                // decides which upload button is visible below.
                hasReneCloudLink = !string.IsNullOrEmpty(recordAVFile.ShowMoreUrl) && recordAVFile.ShowMoreUrl.Contains("reccloud");

                canDelete = true;
                if (canDelete) // init params as true
                {
                    foreach (var selectItem in recListbox.SelectedItems)
                    {
                        RecordAVFile selectedRecFile = selectItem as RecordAVFile;
                        if (selectedRecFile != null && selectedRecFile.FileProperties == enumFilePropertity.VideoFiles)
                        {
                            canDelete &= selectedRecFile.CanOperate;
                            if (!canDelete)
                            {
                                break;
                            }
                        }
                    }
                }
            }
            else if (recordAVFile != null && recordAVFile.FileProperties == enumFilePropertity.ScreenShotFiles)
            {
                renameCurrentfile = vm.IsSingleItemSelected;
                canDelete = true;
            }
            // Applies the computed rights: compress and edit follow canEdit, upload and
            // open-upload follow canOperate, and rename and delete follow their own flags.
            miRecCompress.IsEnabled = canEdit;
            btnRecUpload.IsEnabled = miRecUpload.IsEnabled = canOperate;
            btnRecOpenUpload.IsEnabled = miRecOpenUpload.IsEnabled = canOperate;
            miRecRename.IsEnabled = renameCurrentfile;
            miRecDelete.IsEnabled = canDelete;
            miRecEdit.IsEnabled = canEdit;
            miAdvancedRecEdit.IsEnabled = canEdit;
            // 菜单--“上传”项
            btnRecUpload.Visibility = miRecUpload.Visibility = !hasReneCloudLink && App.ShowLuka ? Visibility.Visible : Visibility.Collapsed;
            // 菜单--“打开上传链接”项
            btnRecOpenUpload.Visibility = miRecOpenUpload.Visibility = btnRecUpload.Visibility != Visibility.Visible && App.ShowLuka ? Visibility.Visible : Visibility.Collapsed;
        }

        /// <summary>
        /// 更新右侧界面刷新
        /// </summary>
        private void UpdateRightView()
        {
            // Leaves edit mode, rewinds, and selects the whole duration. Clearing the canvas and
            // the title info means overlay edits do not carry over to another file.
            vm.IsEditShow = false;
            vm.SelectionStart = 0;
            vm.CurrentTime = 0;
            vm.SelectionEnd = vm.Duration;
            sldProgress.Value = 0;
            vm.ThumbVisibility = Visibility.Collapsed;
            watermarkCanvas.Children.Clear();
            vm.EditTitleCreditsInfo = null;
        }

        /// <summary>
        /// Dispatches on the control's XAML name, so renaming a control in markup silently breaks
        /// its case. Most cases only report statistics; the view, compress, merge, upload, delete,
        /// folder, HD and edit cases also act on the view model.
        /// </summary>
        private void btnContextMenu_Click(object sender, RoutedEventArgs e)
        {
            var exportCtrl = sender as Control;
            if (exportCtrl != null)
            {
                switch (exportCtrl.Name)
                {
                    case "miRecView":
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>()
                        {
                            new WpsSendData(WPSSendEvent.apowerrec_filelist,WpsSendKey.click,"rightclick_menu"),
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.rightclick_menu, "preview")
                        });
                        break;
                    case "miRecCompress":
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>()
                        {
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "rightclick_menu"),
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.rightclick_menu, "compress")
                        });
                        break;
                    case "miRecEdit":
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>()
                        {
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "rightclick_menu"),
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.rightclick_menu, "edit")
                        });
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_edit_mainlist", 1);
                        // Entering edit mode turns on the thumbnail strip and may show the
                        // one-time editor tip mask.
                        vm.IsEditShow = true;
                        vm.ThumbVisibility = Visibility.Visible;
                        OnMaskInitialized();
                        break;
                    case "miAdvancedRecEdit":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_advance_edit_mainlist", 1);
                        BehaviorStatistics.VideoEditingBehavior(vm.FilePath, vm);
                        break;
                    case "miRecDelete":
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>()
                        {
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "rightclick_menu"),
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.rightclick_menu, "delete")
                        });
                        break;
                    case "miOpenRecFolder":
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>()
                        {
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "rightclick_menu"),
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.rightclick_menu, "open")
                        });
                        break;
                    case "miRecRename":
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>()
                        {
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "rightclick_menu"),
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.rightclick_menu, "rename")
                        });
                        break;
                    case "miRecUpload":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_upload_right_mainlist", 1);
                        break;
                    case "miRecOpenUpload":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_openurl_right_mainlist", 1);
                        break;
                    case "miRecCopy":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_copyfile_right_mainlist", 1);
                        break;
                    case "btnRecView":
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>()
                        {
                            new WpsSendData(WPSSendEvent.apowerrec_filelist,WpsSendKey.click,"bottom_bar"),
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.bottom_bar, "preview")
                        });
                        var view = new Tuple<System.Collections.IList, string>(new RecordAVFile[] { exportCtrl.DataContext as RecordAVFile }, "preview");
                        vm.ViewRecFileCommand.Execute(view);
                        break;
                    case "btnScreenProView":
                        var viewpro = new Tuple<System.Collections.IList, string>(new RecordAVFile[] { exportCtrl.DataContext as RecordAVFile }, "preview");
                        vm.ViewRecFileCommand.Execute(viewpro);
                        break;
                    case "btnRecCompress":
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>()
                        {
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "bottom_bar"),
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.bottom_bar, "compress")
                        });
                        var sels = new RecordAVFile[] { exportCtrl.DataContext as RecordAVFile };
                        vm.CompressRecFileCommand.Execute(sels);
                        break;
                    case "btnMergeVideo":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_merge_mainlist", 1);
                        vm.MergeVideoCommand.Execute(vm.SelectedItems);
                        break;
                    case "btnRecEdit":
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>()
                        {
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "bottom_bar"),
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.bottom_bar, "edit")
                        });
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_edit_mainlist", 1);
                        vm.IsEditShow = true;
                        vm.ThumbVisibility = Visibility.Visible;
                        OnMaskInitialized();
                        break;
                    case "btnRecUpload":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_upload_mainlist", 1);
                        var selecteds1 = vm.SelectedItems;
                        vm.UploadCommand.Execute(selecteds1);
                        break;
                    case "btnRecOpenUpload":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_openurl_mainlist", 1);
                        var selecteds2 = vm.SelectedItems;
                        vm.UploadCommand.Execute(selecteds2);
                        break;
                    case "btnRecDelete":
                        RecordAVFile file = vm.SelectedItems.Count > 0 ? vm.SelectedItems[0] : null;
                        if (file != null && file.FileProperties == enumFilePropertity.VideoFiles)
                        {
                            WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>()
                            {
                                new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "bottom_bar"),
                                new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.bottom_bar, "delete")
                            });
                        }
                        var selecteds = vm.SelectedItems;
                        vm.DeleteRecFileCommand.Execute(selecteds);
                        break;
                    case "btnRecOpenFolder":
                        RecordAVFile rec = exportCtrl.DataContext as RecordAVFile;
                        if (rec.FileProperties == enumFilePropertity.VideoFiles)
                        {
                            WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>()
                            {
                                new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "bottom_bar"),
                                new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.bottom_bar, "open")
                            });
                        }
                        var selecteds3 = new RecordAVFile[] { exportCtrl.DataContext as RecordAVFile };
                        vm.OpenRecFolderCommand.Execute(selecteds3);
                        break;
                    case "btnEdit":
                        RecordAVFile file2 = vm.SelectedItems.Count > 0 ? vm.SelectedItems[0] : null;
                        if (file2 != null && file2.FileProperties == enumFilePropertity.VideoFiles)
                        {
                            WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>()
                            {
                                new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "bottom_bar"),
                                new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.bottom_bar, "edit")
                            });
                        }
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_edit_mainlist", 1);
                        // This edit entry also rewinds the player and slider to 0 before the tip
                        // mask.
                        vm.IsEditShow = true;
                        vm.ThumbVisibility = Visibility.Visible;
                        vm.SeekTo(0);
                        sldProgress.Value = 0;
                        OnMaskInitialized();
                        break;
                    case "btnCancel":
                        // Cancel resets the edit panel, dropping overlays and title info, and
                        // seeks back to the start.
                        UpdateRightView();
                        vm.SeekTo(0);
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_cancel_edit_editer", 1);
                        break;
                    case "btnSort":
                        vm.IsChoosingSort = true;
                        break;
                    case "btnAudioVolumn":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_audio_Volumn_editer", 1);
                        break;
                    case "recMerge":
                        var selecteds4 = vm.SelectedItems;
                        vm.MergeVideoCommand.Execute(selecteds4);
                        break;
                    case "btnExtractAudio":
                        BehaviorStatistics.RealTimeSetDataNew("clicks_of_export_audio", "1");
                        vm.ExportAudioCommand.Execute(null);
                        break;
                    case "btnHD":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_hdplay_mainlist", 1);
                        vm.HDPlayCommand.Execute(null);
                        break;
                }
            }
        }

        /// <summary>
        /// Toggles select-all. On deselect it also clears each item's own IsSelected flag, so the
        /// items agree with the list box.
        /// </summary>
        private void RecSelectAll_Click(object sender, RoutedEventArgs e)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_select_all_mainlist", 1);
            WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>()
            {
                new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "rightclick_menu"),
                new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.rightclick_menu, "select_all")
            });
            if (vm.IsSelectedAllDataItems)
            {
                recListbox.UnselectAll();
                recListbox.Items.OfType<RecordAVFile>().Where(file => file.IsSelected).ToList().ForEach(file => file.IsSelected = false);
            }
            else
            {
                recListbox.SelectAll();
            }
        }

        private void btnTabcontrol_Click(object sender, RoutedEventArgs e)
        {
            Control btn = sender as Control;
            if (btn != null)
            {
                switch (btn.Name)
                {
                    case "btnRadio_FileAll":
                        BehaviorStatistics.RealTimeSetDataNew("clicks_of_switch_videoclass_editer", "all");
                        break;
                    case "btnRadio_Video":
                        BehaviorStatistics.RealTimeSetDataNew("clicks_of_switch_videoclass_editer", "video");
                        break;
                    case "btnRadio_Audio":
                        BehaviorStatistics.RealTimeSetDataNew("clicks_of_switch_videoclass_editer", "audio");
                        break;
                    case "btnRadio_Shot":
                        BehaviorStatistics.RealTimeSetDataNew("clicks_of_switch_videoclass_editer", "screenshot");
                        break;
                }

                // Tag holds the material filter as a number. The selection and select-all state
                // are recomputed for the filtered list, and the current source is located again.
                vm.MaterialType = Convert.ToInt32(btn.Tag);
                vm.SelectedItems = recListbox.SelectedItems.OfType<RecordAVFile>().ToList();
                vm.IsSelectedAllDataItems = recListbox.Items.OfType<RecordAVFile>().Count() == vm.SelectedItems.Count;
                recSelectAll.Header = vm.IsSelectedAllDataItems ? Localization.Localization.Get("DeselectAll") : Localization.Localization.Get("SelectAll");
                LocateFile(vm.EditSource);
            }
        }

        private void MergeVideo_Click(object sender, RoutedEventArgs e)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_merge_mainlist", 1);
            vm.MergeVideoCommand.Execute(recListbox.SelectedItems);
        }

        private void btnRenewFile_Click(object sender, RoutedEventArgs e)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_RenewFile_mainlist", 1);
            vm.RenewFileCommand.Execute(recListbox.SelectedItems);
        }

        /// <summary>
        /// Toggles between normal and maximized; maximizing also makes sure the editor panel is
        /// visible. A minimized window is left alone.
        /// </summary>
        public void ScreenMaxOperating()
        {
            if (WindowState == WindowState.Normal)
            {
                WindowState = WindowState.Maximized;
                part_editor.Visibility = Visibility.Visible;
            }
            else if (WindowState == WindowState.Maximized)
            {
                WindowState = WindowState.Normal;
            }

        }

        /// <summary>
        /// A visual can have only one parent, so the frame wrapper is detached from one presenter
        /// before being attached to the other. When the window was already maximized, setting
        /// Maximized does not change its size, so the frame is re-fitted explicitly. The two
        /// sliders copy each other's value on each switch.
        /// </summary>
        public void ScreenFullOperating()
        {
            if (!IsFullPlay)
            {
                frontFullState = WindowState;
                BehaviorStatistics.RealTimeSetDataNew("set_player_full", "1");
                part_EditorPlayer.SetValue(ContentProperty, null);
                part_FullPlayer.SetValue(ContentProperty, frameWrapper);
                part_editor.Visibility = Visibility.Collapsed;
                if (frontFullState == WindowState.Maximized)
                {
                    UpdateFullPlayFrameImageSize();
                }
                WindowState = WindowState.Maximized;
                IsFullPlay = true;
                sldProgress2.Value = sldProgress.Value;
            }
            else if (IsFullPlay)
            {
                part_FullPlayer.SetValue(ContentProperty, null);
                part_EditorPlayer.SetValue(ContentProperty, frameWrapper);
                part_editor.Visibility = Visibility.Visible;
                if (frontFullState == WindowState.Maximized)
                {
                    UpdateFrameImageSize();
                }
                IsFullPlay = false;
                WindowState = frontFullState;
                sldProgress.Value = sldProgress2.Value;
            }
        }

        private void Row_DoubleClick(object sender, MouseButtonEventArgs e)
        {
            vm.DoubleClickCommand.Execute((sender as DataGridRow)?.DataContext);
        }

        /// <summary>
        /// Puts keyboard focus into the rename box as soon as it appears.
        /// </summary>
        private void PartFileNameBox1_Loaded(object sender, RoutedEventArgs e) => (sender as TextBox).Focus();
        private void BtnScreen_Click(object sender, RoutedEventArgs e)
        {
            ScreenFullOperating();
        }

        private void playBorder2_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            ScreenChange(e.ClickCount == 2);
        }

        /// <summary>
        /// A double click toggles full play at once. A single click is delayed by the system
        /// double-click time, and a second click clears readyChangeState so the delayed action is
        /// dropped. With a 500 ms interval, clicks at 0 and 200 ms only toggle the screen.
        /// </summary>
        public void ScreenChange(bool isTwoClick)
        {
            if (isTwoClick)
            {
                readyChangeState = false;
                ScreenFullOperating();
                this.Cursor = Cursors.Arrow;
            }
            else
            {
                readyChangeState = true;
                DelayClick();
            }
        }

        /// <summary>
        /// 执行单击后相应的点击事件
        /// </summary>
        private void DelayClick()
        {
            // The wait happens on a pool thread; the state change is marshalled back to the UI
            // thread.
            Task.Factory.StartNew(() =>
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

        /// <summary>
        /// Picks the action from whichever full-play button is visible and enabled, checking play,
        /// then resume, then pause.
        /// </summary>
        private void ChangeState()
        {
            if (btnPlay2.Visibility == Visibility.Visible && btnPlay2.IsEnabled)
            {
                vm?.StartCommand?.Execute(null);
            }
            else if (btnResume2.Visibility == Visibility.Visible && btnResume2.IsEnabled)
            {
                vm?.ResumeCommand?.Execute(null);
            }
            else if (btnPause2.Visibility == Visibility.Visible && btnPause2.IsEnabled)
            {
                vm?.PauseCommand?.Execute(null);
            }
        }

        private void RecListBox_DelectAction(ListBoxEx obj)
        {
            vm.DeleteRecFileCommand.Execute(vm.SelectedItems);
        }

        private void RecListbox_MouseMove(object sender, MouseEventArgs e)
        {

        }


        /// <summary>
        /// Keeps the view model's selection and select-all flag in step with the list, then
        /// refreshes its view.
        /// </summary>
        private void RecListbox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (vm != null)
            {
                vm.SelectedItems = (sender as ListBox).SelectedItems.OfType<RecordAVFile>().ToList();
                vm.IsSelectedAllDataItems = (sender as ListBox).Items.OfType<RecordAVFile>().Count() == vm.SelectedItems.Count;
                vm.ViewRefresh();
            }
        }




        /// <summary>
        /// Makes the right-clicked item the source before the context menu opens. In App.IsWPS mode
        /// a video whose name contains ".gif" hides the edit item; nothing here shows it again.
        /// </summary>
        private void ListboxItem_MouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            var grid = sender as Grid;
            var file = grid.DataContext as RecordAVFile;
            if (file != null)
            {
                vm.EditSource = file;
                vm.CheckFileExist(vm.EditSource);
            }

            if (App.IsWPS && grid != null && grid.DataContext != null && file != null && file.FileProperties == enumFilePropertity.VideoFiles &&
                file.FileName.Contains(".gif"))
            {
                miRecEdit.Visibility = Visibility.Collapsed;
            }
        }

        /// <summary>
        /// A plain click, or a Ctrl-click on an unselected item, makes that item the source. A
        /// Ctrl-click that deselects an item moves the source to the highest-index other selected
        /// item: with 1, 3 and 5 selected, Ctrl-clicking 5 picks 3.
        /// </summary>
        private void ListboxItem_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var fileName = (sender as Grid)?.DataContext as RecordAVFile;
            if (fileName == null)
            {
                return;
            }
            if ((Keyboard.Modifiers & ModifierKeys.Control) == 0 || !fileName.IsSelected)
            {
                vm.EditSource = fileName;
                vm.CheckFileExist(vm.EditSource);
            }
            else
            {
                var allSelectIndexs = new List<int>();
                vm.SelectedItems.ForEach(o =>
                {
                    allSelectIndexs.Add(recListbox.Items.IndexOf(o));
                });
                allSelectIndexs.Remove(recListbox.Items.IndexOf(fileName));
                if (allSelectIndexs.Count > 0)
                {
                    vm.EditSource = recListbox.Items[allSelectIndexs.Max()] as RecordAVFile;
                }
            }
        }

        private void ListboxItem_MouseRightButtonUp(object sender, MouseButtonEventArgs e)
        {
            recListbox.ContextMenu.IsOpen = true;
        }

        /// <summary>
        /// Leaving the rename box commits the name through the view model.
        /// </summary>
        private void partInputFileName_LostFocus(object sender, RoutedEventArgs e)
        {
            vm?.ReNameFile();
        }

        /// <summary>
        /// Return ends input mode; the rename commit happens through LostFocus.
        /// </summary>
        private void partInputFileName_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                vm.EditSource.IsInput = false;
            }
        }

        /// <summary>
        /// Copies the typed text into the item on every change, so the commit reads the latest
        /// text.
        /// </summary>
        private void partInputFileName_TextChanged(object sender, TextChangedEventArgs e)
        {
            var text = sender as TextBox;
            (text.DataContext as RecordAVFile).InputFileName = text.Text;
        }

        private void partInputFileName_Loaded(object sender, RoutedEventArgs e)
        {
            var text = sender as TextBox;
            (text.DataContext as RecordAVFile).InputTextbox = text;
        }

        /// <summary>
        /// Key release re-arms the guarded keys, ending the one-action-per-press block.
        /// </summary>
        protected override void OnPreviewKeyUp(KeyEventArgs e)
        {
            base.OnPreviewKeyUp(e);
            isKeyContinuous = true;
        }
        protected override void OnPreviewKeyDown(KeyEventArgs e)
        {
            base.OnPreviewKeyDown(e);
            // When keyDown returns true the key is marked handled, which stops further routing,
            // including to focused controls.
            e.Handled = keyDown(e);
        }

        /// <summary>
        /// F2 renames only with a single selection in editor view. PageDown and PageUp step through
        /// the list and wrap: with 4 items, PageDown from index 3 goes to 0 and PageUp from 0 goes
        /// to 3. While a name is being typed, the keys after that point are left to the text box.
        /// </summary>
        private bool keyDown(KeyEventArgs e)
        {
            if (e.Key == Key.F2)
            {
                if (vm.IsSingleItemSelected && part_editor.Visibility == Visibility.Visible)
                {
                    vm.BeginRecEditNameCommand.Execute(null);
                    return true;
                }
            }
            if (e.Key == Key.Next && isKeyContinuous)
            {
                isKeyContinuous = false;
                if (vm.EditSource != null)
                {
                    var endIndex = recListbox.Items.Count - 1;
                    var currentIndex = recListbox.Items.IndexOf(vm.EditSource);
                    var next = new Func<int>(() =>
                    {
                        if(endIndex <= currentIndex)
                        {
                            return 0;
                        }
                        else
                        {
                            return currentIndex + 1;
                        }
                    })();

                    vm.EditSource = recListbox.Items[next] as RecordAVFile;
                    LocateFile(vm.EditSource);
                }


                return true;
            }
            else if (e.Key == Key.Prior && isKeyContinuous)
            {
                isKeyContinuous = false;
                if(vm.EditSource != null)
                {
                    var endIndex = recListbox.Items.Count - 1;
                    var currentIndex = recListbox.Items.IndexOf(vm.EditSource);
                    var next = new Func<int>(() =>
                    {
                        if (currentIndex <= 0)
                        {
                            return endIndex;
                        }else
                        {
                            return currentIndex - 1;
                        }
                    })();

                    vm.EditSource = recListbox.Items[next] as RecordAVFile;
                    LocateFile(vm.EditSource);
                }


                return true;
            }
            if (vm.EditSource?.IsInput == true)
            {
                return false;
            }
            // Space starts or resumes playback in edit mode, or pauses it. Repeats while the key
            // is held are not handled.
            if (e.Key == Key.Space)
            {
                if (isKeyContinuous)
                {
                    isKeyContinuous = false;
                    if (!vm.IsPlaying || vm.IsPaused)
                    {
                        vm.StartEditCommand.Execute(null);
                    }
                    else
                    {
                        vm.PauseCommand.Execute(null);
                    }
                    return true;
                }
            }
            else if (e.Key == Key.Add || e.Key == Key.OemPlus)
            {
                if (isKeyContinuous)
                {
                    isKeyContinuous = false;
                    // Steps to the next listed speed, clamped at the last. If the current speed is
                    // not in the list, IndexOf gives -1 and the first speed is chosen. The tip
                    // adds ".0" to whole numbers, so 2 shows as "2.0X"; in edit mode it always
                    // shows 1.0X.
                    var endSpeed = vm.PlayingSpeeds.Count - 1;
                    var currentSpeed = vm.PlayingSpeeds.IndexOf(vm.PlayingSpeed);
                    var nowSpeed = Math.Min(currentSpeed + 1, endSpeed);
                    var nextSpeed = vm.PlayingSpeeds[nowSpeed];
                    if (nowSpeed != currentSpeed)
                    {
                        vm.SetPlaySpeedCommand.Execute($"{nextSpeed}");
                    }
                    if (vm.IsEditShow == false)
                    {
                        SetTipAnimotion(CommUtilities.Native.Lang.Get("SpeedSet") +  " : " + (vm.PlayingSpeed == (int)vm.PlayingSpeed ? vm.PlayingSpeed + ".0" : vm.PlayingSpeed.ToString()) + "X");
                    }
                    else
                    {
                        SetTipAnimotion(CommUtilities.Native.Lang.Get("SpeedSet") + " : 1.0X");
                    }
                    return true;
                }
            }
            else if (e.Key == Key.Subtract || e.Key == Key.OemMinus)
            {
                if (isKeyContinuous)
                {
                    isKeyContinuous = false;
                    // Steps down one listed speed, clamped at the first; the same -1 case also
                    // lands on the first speed.
                    var currentSpeed = vm.PlayingSpeeds.IndexOf(vm.PlayingSpeed);
                    var nowSpeed = Math.Max(currentSpeed - 1, 0);
                    var nextSpeed = vm.PlayingSpeeds[nowSpeed];
                    if (nowSpeed != currentSpeed)
                    {
                        vm.SetPlaySpeedCommand.Execute($"{nextSpeed}");
                    }
                    if (vm.IsEditShow == false)
                    {
                        SetTipAnimotion(CommUtilities.Native.Lang.Get("SpeedSet") + " : " + (vm.PlayingSpeed == (int)vm.PlayingSpeed ? vm.PlayingSpeed + ".0" : vm.PlayingSpeed.ToString()) + "X");
                    }
                    else
                    {
                        SetTipAnimotion(CommUtilities.Native.Lang.Get("SpeedSet") + " : 1.0X");
                    }
                    return true;
                }
            }
            else if (e.Key == Key.Right)
            {
                // Seeks by 5000 in Duration units and clamps to 0..Duration; for example, 3000
                // with Left becomes 0. An unchanged value does not seek, but the key is still
                // handled.
                var duraiton = (long)sldProgress.Value + 5 * 1000;
                duraiton = Math.Min(duraiton, vm.Duration);
                duraiton = Math.Max(duraiton, 0);
                if(duraiton != sldProgress.Value)
                {
                    sldProgress.Value = duraiton;
                    vm.CurrentTime = (long)sldProgress.Value;
                    vm.SeekTo((long)sldProgress.Value);
                }

                return true;
            }
            else if (e.Key == Key.Left)
            {
                var duraiton = (long)sldProgress.Value - 5 * 1000;
                duraiton = Math.Min(duraiton, vm.Duration);
                duraiton = Math.Max(duraiton, 0);
                if (duraiton != sldProgress.Value)
                {
                    sldProgress.Value = duraiton;
                    vm.CurrentTime = (long)sldProgress.Value;
                    vm.SeekTo((long)sldProgress.Value);
                }
                return true;
            }
            else if (e.Key == Key.Up)
            {
                if (vm != null)
                {
                    // Volume moves in steps of 10 and is clamped to 0..100, with a tip each time.
                    var value = vm.Volume + 10;
                    vm.Volume = value >= 100 ? 100 : value;
                    SetTipAnimotion($"{CommUtilities.Native.Lang.Get("Volume")} : {vm.Volume}");
                }
                return true;
            }
            else if (e.Key == Key.Down)
            {
                if (vm != null)
                {
                    var value = vm.Volume - 10;
                    vm.Volume = (value <= 0 ? 0 : value);
                    SetTipAnimotion($"{CommUtilities.Native.Lang.Get("Volume")} : {vm.Volume}");
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// Going to the state an element is already in does nothing, so alternating between two
        /// states replays the tip animation on every call.
        /// </summary>
        public void SetTipAnimotion(string tipText)
        {
            partTipText.Text = tipText;
            showAnimotion = !showAnimotion;
            VisualStateManager.GoToElementState(PartTip, showAnimotion ? "Tip" : "Tip2", true);
        }

        /// <summary>
        /// Timestamps are in milliseconds. A click within 400 ms of the previous one, and more than
        /// 1000 ms after the last double, counts as a double and cancels a pending rename.
        /// Otherwise a click on the current source schedules a rename. For example, clicks at 10000
        /// and 10250 rename nothing.
        /// </summary>
        private void partFileName_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (e.LeftButton == MouseButtonState.Pressed && e.RightButton != MouseButtonState.Pressed)
            {
                if (e.Timestamp - mouseClick <= 400 && e.Timestamp - mouseClickDiff > 1000)
                {
                    isSingleClick = false;
                    mouseClickDiff = e.Timestamp;
                    mouseClick = e.Timestamp;
                }
                else if (vm.EditSource != null && vm.EditSource.FullPath == ((sender as TextBlock).DataContext as RecordAVFile).FullPath)
                {
                    isSingleClick = true;
                    ExecuteRename();
                }
                mouseClick = e.Timestamp;
            }
        }

        /// <summary>
        /// Waits 401 ms, just past the 400 ms double-click window, and renames only if no second
        /// click cleared isSingleClick.
        /// </summary>
        private void ExecuteRename()
        {
            Task.Factory.StartNew(() =>
            {
                Thread.Sleep(401);
                if (isSingleClick)
                {
                    Application.Current.Dispatcher.Invoke(() =>
                    {
                        vm.BeginRecEditNameCommand.Execute(null);
                    });
                }
            });
        }

        private void btnScreenshot_Click(object sender, RoutedEventArgs e)
        {
            vm.TakeCurrentScreenshot();
        }


        /// <summary>
        /// Runs on a pool thread; after 3 seconds without movement over the play grid it clears
        /// IsStretch2, and the grid's mouse-move handler sets it again.
        /// </summary>
        private void OnAutoFloatTimerElapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            if ((DateTime.Now - mouseMoveTime).TotalMilliseconds > 3 * 1000)
            {
                vm.IsStretch2 = false;
            }
        }

        private void gridPlay_MouseMove(object sender, MouseEventArgs e)
        {
            base.OnMouseMove(e);
            mouseMoveTime = DateTime.Now;
            vm.IsStretch2 = true;
        }

        /// <summary>
        /// AI chat requires a login. The dialog is parented to this window by pointing
        /// CommWindowInfo.Handle at it, and the handle is then set back to the main window. Each
        /// button name sets the statistics, EditType and editor function; the light editor opens
        /// only when editorID is not None, after pausing playback.
        /// </summary>
        private void btnRightEditing_Click(object sender, RoutedEventArgs e)
        {
            var exportCtrl = sender as Control;
            var editType = EditType.VideoTrim;
            if (exportCtrl != null)
            {
                if (exportCtrl.Name == "btnAIChatVideo")
                {
                    if (!Account.IsLogged || string.IsNullOrEmpty(Account.Uid) || Account.Uid == "0")
                    {
                        CommNative.CommWindowInfo.Handle = Account.CurrentWindoHandle();
                        Account.DisplayLogin();
                        CommNative.CommWindowInfo.Handle = MainWindow.Instance.Handle;
                    }
                    if (!Account.IsLogged)
                    {
                        MessageBoxDialogHelper.Show(vm, Localization.Localization.Get("LoginToUploadShowMore"), "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                        return;
                    }
                }
                var file = vm.EditSource;
                var chatUniqId = "";
                var editorID = new EditorFuncionID();
                switch (exportCtrl.Name)
                {
                    case "btnAIChatVideo":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_add_chatvideo_editer", 1);
                        editType = EditType.AIChat;
                        break;
                    case "btnAISubtitle":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_add_subtitle_editer", 1);
                        editType = EditType.AISubtitles;
                        editorID = EditorFuncionID.Subtitles;
                        break;
                    case "btnSpeetchToText":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_add_speetchtotext_editer", 1);
                        editType = EditType.SpeetchToText;
                        editorID = EditorFuncionID.SpeetchToText;
                        break;
                    case "btnVideoTranslate":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_add_translate_editer", 1);
                        break;
                    case "btnVideoTrim":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_add_videotrim_editer", 1);
                        editType = EditType.VideoTrim;
                        editorID = EditorFuncionID.VideoTrim;
                        break;
                    case "btnVideoCrop":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_add_videocrop_editer", 1);
                        editType = EditType.VideoCrop;
                        editorID = EditorFuncionID.VideoCrop;
                        break;
                    case "btnVideoMerge":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_merge_mainlist", 1);
                        editType = EditType.VideoMerge;
                        editorID = EditorFuncionID.VideoMerge;
                        break;
                    case "btnAudioExtract":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_export_audio", 1);
                        editorID = EditorFuncionID.AudioExtract;
                        break;
                    case "btnTitleAndCredit":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_add_credits_titles_editer", 1);
                        break;
                    case "btnVideoNormal":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_add_videonormal_editer", 1);
                        editType = EditType.VideoCompress;
                        editorID = EditorFuncionID.VideoCompress;
                        break;
                }
                if (exportCtrl.Name == "btnAIChatVideo")
                {
                    if (editType != EditType.VideoCompress)
                    {
                        chatUniqId = vm.GetUniqId(vm.EditSource.ShowMoreUrl);
                    }
                    // The size is sent in megabytes rounded to four places; for example, 5,242,880
                    // bytes gives 5.
                    double size = Math.Round((file.Size * 1.0) / 1024 / 1024, 4);
                    var videoWebEditUploadVM = new VideoWebEditUploadViewModel(editType, file.FullPath, size, Convert.ToInt64(file.Duration), chatUniqId);
                    VideoWebEditDialogHelper.Show(vm, videoWebEditUploadVM);
                }
                else if (exportCtrl.Name == "btnTitleAndCredit")
                {
                    // Titles and credits need a registered copy, or a trial that the warning
                    // allows to continue.
                    if (!RegisterMgr.IsRegistered)
                    {
                        CommNative.CommWindowInfo.Handle = Account.CurrentWindoHandle();
                        RegisterMgr.WarnTrial(false, vm);
                        CommNative.CommWindowInfo.Handle = MainWindow.Instance.Handle;
                        if (!RegisterMgr.TrialRecContinue)
                        {
                            return;
                        }
                    }
                    CreatTitleAndCredit();
                }
                if (editorID != EditorFuncionID.None)
                {
                    if (vm.IsPlaying)
                    {
                        vm.PauseCommand.Execute(null);
                    }
                    LightEditorOperate.Show(vm.EditSource?.FullPath ?? "", editorID);
                }
            }
        }

        /// <summary>
        /// Both actions require a login, using the same handle switch as AI chat. Share sets
        /// IsShare before running the same upload command.
        /// </summary>
        private void btnRightEditingUpload_Click(object sender, RoutedEventArgs e)
        {
            var exportCtrl = sender as Control;
            if (exportCtrl != null)
            {
                if (!Account.IsLogged || string.IsNullOrEmpty(Account.Uid) || Account.Uid == "0")
                {
                    CommNative.CommWindowInfo.Handle = Account.CurrentWindoHandle();
                    Account.DisplayLogin();
                    CommNative.CommWindowInfo.Handle = MainWindow.Instance.Handle;
                }
                if (!Account.IsLogged)
                {
                    MessageBoxDialogHelper.Show(vm, Localization.Localization.Get("LoginToUploadShowMore"), "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    return;
                }
                switch (exportCtrl.Name)
                {
                    case "btnVideoUpload":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_upload_editer", 1);
                        var selecteds5 = vm.SelectedItems;
                        vm.UploadCommand.Execute(selecteds5);
                        break;
                    case "btnVideoShare":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_uploadshare_editer", 1);
                        var selecteds3 = vm.SelectedItems;
                        vm.IsShare = true;
                        vm.UploadCommand.Execute(selecteds3);
                        break;
                }
            }
        }

        /// <summary>
        /// Exports directly only when App.ShowLuka is false, and then clears the flag for choosing
        /// an export file.
        /// </summary>
        private void btnExport_Click_1(object sender, RoutedEventArgs e)
        {
            if (!App.ShowLuka)
            {
                vm.ExportCommand?.Execute(null);
                vm.IsChoosingExportFile = false;

            }
        }
    }
}
