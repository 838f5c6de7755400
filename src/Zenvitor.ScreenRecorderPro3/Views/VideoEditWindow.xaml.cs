/*
 * Code-behind for the window that lists recorded files on the left and plays, edits and exports
 * the selected one on the right. Video frames are drawn by an Image that lives on its own STA
 * thread, reached through a HostVisual. The view model calls back into this window with frame
 * data, and the window marshals each frame onto that thread. The window listens to view model
 * property changes and updates sliders, buttons and frame sizes on the application dispatcher. A
 * canvas over the frame holds the watermark controls, which this window creates, sizes, copies and
 * renders to PNG for export. Setup runs in a fixed order: the constructor builds the frame host,
 * OnLoaded starts the frame thread and wires up the view model, OnContentRendered picks the first
 * file, and OnClosing/OnClosed tear everything down.
 */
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
using Zenvitor.LightEditorPro.Windows;
using log4net;
using Newtonsoft.Json;
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;
using System.Windows.Threading;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// VideoEditWindow.xaml 的交互逻辑
    /// </summary>
    public partial class VideoEditWindow : VideoPlayBaseWindow
    {
        #region Fields

        /// <summary>
        /// Values stored in mouseMovingType. GetMovingType returns MOVING_SIZE only inside the
        /// bottom-right corner band and MOVING_TRANSLATE everywhere else. Only MOVING_SIZE is acted
        /// on: it makes UpdateBoundsForPersent resize the window and makes OnMouseLeftButtonDown
        /// skip its drag logic.
        /// </summary>
        private const int MOVING_NONE = 0;
        private const int MOVING_TRANSLATE = 5;
        private const int MOVING_SIZE = 9;

        private ILog log = LogManager.GetLogger(typeof(VideoEditWindow));

        /// <summary>
        /// Stays null until OnLoaded reads DataContext. Some handlers check for null first, but
        /// many later handlers dereference it directly, so they rely on Loaded having already run.
        /// </summary>
        private VideoEditWindowViewModel vm = null;
        /// <summary>
        /// Hosts the HostVisual built on the frame thread. ScreenFullOperating moves this one
        /// wrapper between part_EditorPlayer and part_FullPlayer, so the same frame image serves
        /// both the editor layout and full-screen play.
        /// </summary>
        private VisualWrapper frameWrapper = null;
        /// <summary>
        /// STA background thread that owns frameImg. All frame updates go through
        /// Dispatcher.FromThread(frameThread). OnClosed shuts that dispatcher down so the thread's
        /// loop ends.
        /// </summary>
        Thread frameThread = null;
        /// <summary>
        /// Created inside FrameWorkerThreadProc and owned by frameThread. Reading or setting it
        /// from the UI thread would fail the dispatcher affinity check, so every access is wrapped
        /// in that thread's dispatcher.
        /// </summary>
        private Image frameImg = null;

        // frame data processing
        private WriteableBitmapSource writeableBitmapSource = null;

        // watermark
        private Point rightClickedPos;
        /// <summary>
        /// The control captured by Ctrl+C or the Copy menu item. Pasting builds a new control from
        /// it rather than reusing it. While this is null, gridPlay_ContextMenuOpening suppresses
        /// the menu on the bare play grid.
        /// </summary>
        private WatermarkControl copiedWatermarkCtrl = null;
        /// <summary>
        /// Cache used by GetSelectedWatermarkControl. OnWatermarkControlSelected sets it, and it is
        /// checked again against IsSelected before each use.
        /// </summary>
        private WatermarkControl selectedWatermarkCtrl = null;

        // auto sizing
        private Rect boundsBeforeResize = Rect.Empty;
        /// <summary>
        /// True only inside UpdateBoardFromFrameImageSize. While it is set, OnSizeChanged recenters
        /// the window on boundsBeforeResize instead of leaving the top-left corner fixed.
        /// </summary>
        private bool autoSizing = false;
        /// <summary>
        /// Set by CreatRemoveWatermark when it restores a removal region from a saved bounds
        /// string. OnWatermarkControlLoaded clears it once and skips its default sizing, so the
        /// restored position and size are kept.
        /// </summary>
        private bool addRemoveWatermark = false;

        // mouse event
        private bool mouseIsDown = false;
        /// <summary>
        /// mouseDownPos, mouseDownBounds and mouseDownScreenBounds are captured when the button
        /// goes down. UpdateBoundsForPersent always computes from this snapshot plus the total drag
        /// offset rather than from the previous move, so small rounding errors do not add up during
        /// a drag.
        /// </summary>
        private Point mouseDownPos;
        private System.Drawing.Rectangle mouseDownBounds;
        private int mouseMovingType = MOVING_NONE;
        private System.Drawing.Rectangle mouseDownScreenBounds;
        /// <summary>
        /// The system double-click time in milliseconds. DelayClick waits this long before treating
        /// a click on the full-screen player as a single click.
        /// </summary>
        private static readonly UInt32 DoubleClickDiff = Zenvitor.Utils.WinAPI.User32.GetDoubleClickTime();
        /// <summary>
        /// Width of the bottom-right resize corner. Fifteen units are scaled by the DPI helper on
        /// the X axis, and both UpdateCursor and GetMovingType test against it.
        /// </summary>
        readonly int borderSize = DpiHelper.GetScaledValue(15, ScaleXY.X);

        /// <summary>
        /// A single click on the full player sets this to true and a double click clears it.
        /// DelayClick checks it after its wait, so the second click of a double click cancels the
        /// pending play/pause toggle.
        /// </summary>
        private bool readyChangeState = false; //ScreenMax/FullMax
        /// <summary>
        /// Flips on every SetTipAnimotion call, so the visual state alternates between "Tip" and
        /// "Tip2". Going to a different state each time restarts the tip animation even when the
        /// same text is shown twice.
        /// </summary>
        private bool showAnimotion = false;
        /// <summary>
        /// The window state before full play started. ScreenFullOperating restores it on exit and
        /// uses it to decide whether to refit the frame directly.
        /// </summary>
        private WindowState frontFullState;
        /// <summary>
        /// mouseClick and mouseClickDiff hold MouseButtonEventArgs.Timestamp values in
        /// milliseconds. They are compared only in partFileName_PreviewMouseLeftButtonDown to tell
        /// a slow second click, which starts a rename, from a double click.
        /// </summary>
        private int mouseClick = 0;     //上一次单击的时间
        private int mouseClickDiff = 0; //双击累积的时间
        private bool isSingleClick = false;     //是否单击操作

        /// <summary>
        /// gridPlay_MouseMove updates this. OnAutoFloatTimerElapsed compares it with the current
        /// time and hides the floating controls after 3000 ms without movement.
        /// </summary>
        private DateTime mouseMoveTime = DateTime.Now;
        /// <summary>
        /// A System.Timers.Timer, so Elapsed runs on a thread-pool thread, not on the UI thread.
        /// </summary>
        private System.Timers.Timer autoFloatTimer;

        /// <summary>
        /// Static, so all instances of this window share one lock. It serializes
        /// RefreashLeftVideoUI when it is triggered both by an EditSource change and by a rename
        /// refresh.
        /// </summary>
        private static object _recRefresh = new object();
        #endregion

        /// <summary>
        /// InitializeComponent must come first because every later step touches named elements. The
        /// frame wrapper is placed before Loaded, where it gets its child. OnLanguageChanged runs
        /// once to fill in the texts before the window subscribes to later language changes.
        /// </summary>
        public VideoEditWindow()
        {
            this.InitializeComponent();
            InitFrameWrapper();
            InitBitmapSource();
            Instance = this;
            this.Loaded += OnLoaded;
            this.SizeChanged += OnSizeChanged;
            OnLanguageChanged();
            Localization.Localization.LanguageChanged += OnLanguageChanged;
            // Other code reads the current window handle through this delegate.
            // VideoEditWindow_Closing replaces it with one that returns IntPtr.Zero.
            Account.CurrentWindoHandle = GetWindowHandle;
            Closing += VideoEditWindow_Closing;
            // The list box's delete action runs DeleteRecFileCommand on the view model's
            // SelectedItems; see RecListBox_DelectAction.
            recListbox.DelectAction += RecListBox_DelectAction;
        }

        /// <summary>
        /// Stretches the wrapper to fill the editor player's content area. The wrapper's child, the
        /// HostVisual, is attached later in OnLoaded.
        /// </summary>
        private void InitFrameWrapper()
        {
            frameWrapper = new VisualWrapper();
            frameWrapper.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Stretch);
            frameWrapper.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Stretch);
            part_EditorPlayer.SetValue(ContentControl.ContentProperty, frameWrapper);
        }

        /// <summary>
        /// The writeable bitmap source is used only on the non-YUV frame path in
        /// OnVideoPlayerVideoData. OnClosing disposes it.
        /// </summary>
        private void InitBitmapSource()
        {
            writeableBitmapSource = new WriteableBitmapSource();
        }

        /// <summary>
        /// The constructor sets this to the most recently constructed window. Nothing in this class
        /// clears it, so IsClosed is the way to tell that the window it points to has already
        /// closed.
        /// </summary>
        public static VideoEditWindow Instance
        {
            get;
            private set;
        }

        /// <summary>
        /// Set in OnClosed after the frame thread's dispatcher has been told to shut down.
        /// </summary>
        public bool IsClosed
        {
            get;
            private set;
        }

        /// <summary>
        /// The cached handle behind Handle. It is filled on the first read and reused after that,
        /// unlike GetWindowHandle, which asks for the handle on every call.
        /// </summary>
        IntPtr handle = IntPtr.Zero;
        public IntPtr Handle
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
        /// The base method runs first so that handlers can cancel the close. Cleanup runs only when
        /// the close goes ahead. It disposes every watermark control, unbinds the list, disposes
        /// the bitmap source, stops the float timer, and stops playback with FreeAfterStopped set.
        /// It then activates the main window, asks the view model to delete its last info, and
        /// unhooks PropertyChanged and the language event.
        /// </summary>
        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            base.OnClosing(e);
            if (!e.Cancel)
            {
                foreach (object child in watermarkCanvas.Children)
                {
                    (child as WatermarkControl)?.Dispose();
                }

                watermarkCanvas.Children.Clear();

                recListbox.ItemsSource = null;
                writeableBitmapSource.Dispose();
                if (autoFloatTimer != null)
                    autoFloatTimer.Stop();
                //真会关闭再关闭操作
                if (vm != null)
                {
                    vm.FreeAfterStopped = true;
                    vm.StopCommand?.Execute(null);
                    //激活主窗口
                    ViewModelLocator.Instance.Main.ActivateWindow?.Invoke();
                    vm.DeleteLastInfo();
                    vm.PropertyChanged -= OnVMPropertyChanged;
                }
                Localization.Localization.LanguageChanged -= OnLanguageChanged;
            }
        }
        /// <summary>
        /// InvokeShutdown ends the Dispatcher.Run loop in FrameWorkerThreadProc, which lets the
        /// background frame thread return. If the thread never got a dispatcher, FromThread yields
        /// null and nothing is shut down. A full garbage collection is then forced.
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
        /// Runs after the first render, when the list has items. It locates vm.FirstLocateFile if
        /// that file is in the list, otherwise the first item, and then copies the list's current
        /// selection into vm.SelectedItems. Setting Owner to null detaches this window from its
        /// owner before the main window goes to the tray.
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
            Owner = null;
            ShowRecordFileLargeTip();
        }

        /// <summary>
        /// The frame thread is created first. CreatFrameImgOnWorkerThread blocks until frameImg
        /// exists, so the frame callbacks registered below can never see a null image.
        /// </summary>
        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            frameWrapper.Child = CreatFrameImgOnWorkerThread();
            vm = DataContext as VideoEditWindowViewModel;
            if (vm != null)
            {
                // The list's context menu sits outside the visual tree, so it does not inherit
                // DataContext on its own. It gets the view model explicitly here.
                recListbox.ContextMenu.DataContext = vm;
                vm.PropertyChanged += OnVMPropertyChanged;
                vm.StartingConvert += OnVMStartingConvert;
                vm.StaringFileCompression += OnMainVMStaringFileCompression;
                vm.GetWatermarkImageCallback = OnGetWatermarkImageCallback;
                vm.StaringFileRenew += OnMainVMStaringFileRenew;

                // These delegates let the view model pull data from the window: the removal region
                // as relative fractions, and the watermark overlay as a PNG stream.
                vm.GetRemoveWaterMarkRound = OnGetRemoveWaterMarkRound;

                // Frame callbacks from the player. Each one marshals onto the frame thread before
                // it touches frameImg. The two initial-image handlers are overloads, one for
                // MemoryStream and one for BitmapImage.
                vm.VideoPlayerVideoDataHandle = OnVideoPlayerVideoData;
                vm.VideoPlayerVideoInitialImageHandler = OnVideoPlayerVideoInitialImage;
                vm.VideoPlayerVideoInitialBitmapHandler = OnVideoPlayerVideoInitialImage;

                vm.RenameRefresh += OnRenameRefresh;
                vm.LocateFile += LocateFile;
                vm.BeginDeleted += BeginDeleted;
                vm.EndDeleted += EndDeleted;
                vm.SetTipAnimotion += SetTipAnimotion;
                vm.RefreashLeftVideoUI += RefreashLeftVideoUI;

            }
            //播放功能区控制自动浮动
            autoFloatTimer = new System.Timers.Timer() { Interval = 500 };
            // Every 500 ms the handler checks whether the mouse has been idle for more than 3000
            // ms over the play area.
            autoFloatTimer.Elapsed += OnAutoFloatTimerElapsed;
            mouseMoveTime = DateTime.Now;
            autoFloatTimer.Start();

            // Fills the Opacity submenu once. Later context-menu openings only tick the entry that
            // matches.
            AddOpacityItems();

            // Any size change of the editor play border refits the frame, keeping the video's
            // aspect ratio; the full-play border uses UpdateFullPlayFrameImageSize instead.
            playBorder.SizeChanged += (o, se) =>
            {
                UpdateFrameImageSize();
            };
            playBorder2.SizeChanged += (o, se) =>
            {
                UpdateFullPlayFrameImageSize();
            };

            // The trial check runs off the UI thread, but the warning itself is shown through the
            // application dispatcher because it opens UI.
            Task.Factory.StartNew(() =>
            {
                if (RecordManager.IsTrialRecStop)
                {
                    Application.Current.Dispatcher.Invoke(() =>
                    {
                        RegisterMgr.WarnTrial(false);
                    });
                }
            });

            // For a logged-in account, sends an authorized GET to the AI recognition quota
            // endpoint. A region flag picks one of two host prefixes. ChatVideoTipVsibility is
            // shown when limit minus used is above 0; for example, limit 3 and used 1 give 2, so
            // the tip is shown. Any failure in the request or the parse is swallowed, and the
            // visibility stays as it was.
            System.Threading.Tasks.Task.Run(async () =>
            {
                if (Account.IsLogged)
                {
                    try
                    {
                        var headers = new CommUtilities.Services.Http.HttpHeaders();
                        headers.Add("authorization", Account.ApiToken);
                        var result = await CommUtilities.Services.Http.HttpHelper.Get($"https://{(CommUtilities.Native.Config.IsChineseRegion ? "aw" : "gw")}.api-gateway.example/app/reccloud/v2/ai/audio/recognition/automatic/equity?" +
                        $"source=web&app_lang={CommUtilities.Native.Lang.GetLangCode(AppSettings.Language)}" +
                        $"&device_id={CommUtilities.Native.CommNative.CommAppInfo.GUID}&version=1&scene=2", headers, false);

                        // Only data.equity.limit and data.equity.used from the response are read
                        // here.
                        ChatVideoEquityResponse response = JsonConvert.DeserializeObject<ChatVideoEquityResponse>(result.Html);
                        this.Dispatcher.Invoke(() =>
                        {
                            vm.ChatVideoTipVsibility = (response.data.equity.limit - response.data.equity.used > 0) ? Visibility.Visible : Visibility.Collapsed;
                        });
                    }
                    catch { }
                }
            });
        }

        /// <summary>
        /// Acts only during auto sizing, in a normal and not full-screen state, with a captured
        /// rectangle. It keeps the window centered on its old bounds. For example, an old Left of
        /// 100 and width of 800 with a new width of 600 gives Left = 100 + 200/2 = 200. The new top
        /// is never allowed above minus the root grid's top margin.
        /// </summary>
        private void OnSizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (autoSizing && !IsFullscreen && WindowState == WindowState.Normal && boundsBeforeResize != Rect.Empty)
            {
                Left = boundsBeforeResize.Left + (boundsBeforeResize.Width - e.NewSize.Width) / 2;
                var top = boundsBeforeResize.Top + (boundsBeforeResize.Height - e.NewSize.Height) / 2;
                if (GridRoot != null)
                {
                    if (top < -GridRoot.Margin.Top)
                    {
                        top = -GridRoot.Margin.Top;
                    }
                }
                Top = top;
            }
        }

        /// <summary>
        /// Once the window starts closing, callers of CurrentWindoHandle get IntPtr.Zero instead of
        /// this window's handle.
        /// </summary>
        private void VideoEditWindow_Closing(object sender, CancelEventArgs e)
        {
            Account.CurrentWindoHandle = () =>
            {
                return IntPtr.Zero;
            };
        }

        #region Public Method
        /// <summary>
        /// Uses the same GetHandle helper as Handle but without caching, so each call asks again.
        /// </summary>
        public IntPtr GetWindowHandle()
        {
            return this.GetHandle();
        }

        #endregion

        #region Event

        /// <summary>
        /// The parameter named vm hides the field of the same name, so here it is the export view
        /// model. The export control gets the host window handle, is bound to that model, and is
        /// made visible.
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
        /// <summary>
        /// Same pattern as export: hand over the host handle, bind the compression control, and
        /// show it.
        /// </summary>
        private void OnMainVMStaringFileCompression(VideoCompressingControlViewModel vccvw)
        {
            if (vccvw != null)
            {
                vccvw.HostWindowHandle = this.GetHandle();
                compressCtrl.DataContext = vccvw;
                compressCtrl.Visibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// Same pattern for the renew control.
        /// </summary>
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
        /// Changes can be raised from other threads, so most branches use a synchronous Invoke on
        /// the application dispatcher before they touch controls. The handler returns at once when
        /// vm is null, which happens after OnClosing has unhooked it.
        /// </summary>
        private void OnVMPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (vm == null)
                return;
            if (e.PropertyName == nameof(vm.CurrentTime))
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    UpdatePlayProgress();
                });
            }
            else if (e.PropertyName == nameof(vm.IsPlaying) || e.PropertyName == nameof(vm.IsPaused))
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    UpdatePlayPause();
                });
            }
            else if (e.PropertyName == nameof(vm.VideoInitialized) || e.PropertyName == nameof(vm.IsAudio) || e.PropertyName == nameof(vm.HasSelection))
            {
                if (e.PropertyName == nameof(vm.VideoInitialized) || e.PropertyName == nameof(vm.IsAudio))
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
            else if (e.PropertyName == nameof(vm.VideoSize))
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    UpdateBoardFromFrameImageSize(vm.VideoSize);
                });
            }
            else if (e.PropertyName == nameof(vm.EditSource))
            {
                lock (_recRefresh)
                {
                    RefreashLeftVideoUI();
                }

                if (vm.EditSource == null)
                {
                    OnVideoPlayerVideoData(new IntPtr(0), vm.VideoSize.Width, vm.VideoSize.Height);
                }

                btnScreenshot.IsEnabled = vm.EditSource == null ? false : vm.EditSource.FileType == MaterialType.Video;
                btnExtractAudio.IsEnabled = vm.EditSource == null ? false : vm.EditSource.FileType == MaterialType.Video;
                btnHD.IsEnabled = vm.EditSource == null ? false : vm.EditSource.FileType == MaterialType.Video;
                btnRecDelete.IsEnabled = btnSort.IsEnabled = vm.RecFileList.Count > 0;
            }
            else if (e.PropertyName == nameof(vm.IsSelectedAllDataItems))
            {
                // Switches the menu header between "DeselectAll" and "SelectAll" so it always
                // offers the opposite of the current state.
                recSelectAll.Header = vm.IsSelectedAllDataItems ? Localization.Localization.Get("DeselectAll") : Localization.Localization.Get("SelectAll");
            }
            else if (e.PropertyName == nameof(vm.SelectedItems))
            {
                UpdateRecOperable();
            }
        }

        /// <summary>
        /// Renders the watermark overlay to PNG for export. First it deselects every control so no
        /// selection chrome gets into the image, and it counts the non-removal controls. With none
        /// it returns null. A removal region is not part of the picture: its bounds are saved as
        /// "left,top,width,height" and the control is taken off the canvas, then rebuilt from that
        /// string after the PNG is saved.
        /// </summary>
        private MemoryStream OnGetWatermarkImageCallback()
        {
            // get all visible
            int visibleCount = 0; bool hasRemovalWaterMark = false;
            string removalWaterMarkRota = "";
            foreach (object child in watermarkCanvas.Children)
            {
                WatermarkControl watermarkCtrl = child as WatermarkControl;
                if (watermarkCtrl != null && !watermarkCtrl.IsRemoveWaterMark)
                {
                    watermarkCtrl.IsSelected = false;
                    visibleCount++;
                }
                if (watermarkCtrl.IsRemoveWaterMark)
                {
                    watermarkCtrl.IsSelected = false;
                    hasRemovalWaterMark = true;
                }
            }
            // Only watermark controls count here. A canvas holding nothing but a removal region
            // produces no image.
            if (visibleCount == 0)
            {
                return null;
            }
            if (hasRemovalWaterMark)
            {
                foreach (object child in watermarkCanvas.Children)
                {
                    WatermarkControl watermarkCtrl = child as WatermarkControl;
                    if (watermarkCtrl.IsRemoveWaterMark)
                    {
                        Rect bounds = watermarkCtrl.StretchSelfBounds;
                        // InvariantCulture keeps '.' as the decimal separator and ',' as the field
                        // separator, so CreatRemoveWatermark can split and parse the string under
                        // any UI culture.
                        removalWaterMarkRota = string.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3}", bounds.Left, bounds.Top, watermarkCtrl.Width, watermarkCtrl.Height);
                        watermarkCanvas.Children.Remove(watermarkCtrl);
                        break;
                    }
                }
            }

            // backup some properties value
            Transform layoutTransform = watermarkCanvas.LayoutTransform;

            // set new value
            watermarkCanvas.LayoutTransform = null;

            // get image
            try
            {
                Size oldSize = new Size(watermarkCanvas.ActualWidth, watermarkCanvas.ActualHeight);
                watermarkCanvas.Measure(oldSize);
                watermarkCanvas.Arrange(new Rect(oldSize));

                // The bitmap is the canvas's actual size in pixels at 96 DPI, so one
                // device-independent unit maps to one pixel. Pbgra32 keeps transparency, so areas
                // with no watermark stay clear.
                RenderTargetBitmap renderBitmap = new RenderTargetBitmap(
                    (int)oldSize.Width, (int)oldSize.Height,
                    96, 96, PixelFormats.Pbgra32);
                renderBitmap.Render(watermarkCanvas);

                var encoder = new PngBitmapEncoder();
                encoder.Frames.Add(BitmapFrame.Create(renderBitmap));

                // After Save, the stream's position is at the end of the PNG data, and the stream
                // is handed to the caller.
                var ms = new MemoryStream();
                encoder.Save(ms);

                if (hasRemovalWaterMark)
                {
                    CreatRemoveWatermark(removalWaterMarkRota);
                }
                return ms;
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error getting render image: {0}.", ex.Message);
            }
            finally
            {
                gridPlay.InvalidateArrange();
                watermarkCanvas.LayoutTransform = layoutTransform;
            }
            return null;
        }

        /// <summary>
        /// Returns the removal region as fractions of the canvas. For example, a 400x225 control at
        /// (200,90) on an 800x450 canvas gives "0.25,0.2,0.5,0.5". When no removal control exists,
        /// it returns an empty string.
        /// </summary>
        private string OnGetRemoveWaterMarkRound()
        {
            foreach (object child in watermarkCanvas.Children)
            {
                WatermarkControl watermarkCtrl = child as WatermarkControl;
                // The "is" test fails for a null cast result, so this also skips any child that is
                // not a WatermarkControl.
                if (watermarkCtrl is WatermarkControl && watermarkCtrl.IsRemoveWaterMark)
                {
                    Rect bounds = watermarkCtrl.StretchSelfBounds;
                    double width = watermarkCtrl.Width / watermarkCanvas.ActualWidth;
                    double height = watermarkCtrl.Height / watermarkCanvas.ActualHeight;
                    double pl = bounds.Left / watermarkCanvas.ActualWidth;
                    double pt = bounds.Top / watermarkCanvas.ActualHeight;
                    return string.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3}", pl, pt, width, height);
                }
            }
            return "";
        }

        /// <summary>
        /// Called by the player for each decoded frame. Invoke blocks the caller until the frame
        /// has been handed to the image source on the frame thread. If that thread has no
        /// dispatcher, the frame is dropped. With YUV support, an FFMpegImageSource is created
        /// once; its surface is rebuilt and the size and initialized flags are raised only when the
        /// dimensions change. Otherwise the frame is copied into the writeable bitmap, and the size
        /// and flag are set on every frame.
        /// </summary>
        private void OnVideoPlayerVideoData(IntPtr ptrbuf, int width, int height)
        {

            var dispatcher = Dispatcher.FromThread(frameThread);
            dispatcher?.Invoke(new Action(() =>
            {
                if (FFMpegImageSource.YuvSupport)
                {
                    if (!(frameImg.Source is FFMpegImageSource))
                        frameImg.Source = new FFMpegImageSource();
                    try
                    {
                        FFMpegImageSource ffmpegSource = frameImg.Source as FFMpegImageSource;
                        vm.VideoFrame = frameImg.Source;
                        vm.Ptrbuf = ptrbuf;
                        if (ffmpegSource != null)
                        {
                            // A frame with new dimensions, the first frame included, resizes the
                            // surface. That raises VideoSize, which makes OnVMPropertyChanged
                            // refit the frame area.
                            if (ffmpegSource.YWidth != width || ffmpegSource.YHeight != height)
                            {
                                ffmpegSource.SetupSurface(width, height);
                                vm.VideoSize = new System.Drawing.Size(width, height);
                                vm.VideoInitialized = true;
                            }
                            ffmpegSource.Render(ptrbuf);
                        }
                    }
                    catch (Exception ex)
                    {
                        log.ErrorFormat("Error in render camera image: {0}.", ex.ToString());
                    }
                }
                else
                {
                    // The same width and height are passed twice because this call takes the
                    // source size and the target size, and no scaling happens here.
                    writeableBitmapSource?.UpdateWriteableBitmap(ptrbuf, width, height, width, height);

                    frameImg.Source = vm.VideoFrame = writeableBitmapSource?.GetWriteableBitmapSource();
                    vm.Ptrbuf = ptrbuf;
                    vm.VideoSize = new System.Drawing.Size(width, height);
                    vm.VideoInitialized = true;
                }
            }));
        }

        /// <summary>
        /// Shows a still image before playback. The stream is rewound because it may have just been
        /// written. BitmapFrame.Create runs on the frame thread, so the frame belongs to that
        /// thread. The size and the initialized flag are set even when ms is null or decoding
        /// fails.
        /// </summary>
        private void OnVideoPlayerVideoInitialImage(MemoryStream ms, int width, int height)
        {
            var dispatcher = Dispatcher.FromThread(frameThread);
            dispatcher?.Invoke(new Action(() =>
            {
                if (ms != null)
                {
                    try
                    {
                        ms.Position = 0;
                        frameImg.Source = BitmapFrame.Create(ms);
                        vm.VideoFrame = frameImg.Source;
                    }
                    catch (Exception ex)
                    {
                        log.ErrorFormat("Error in create initial frame, {0}.", ex.ToString());
                    }
                }
                vm.VideoSize = new System.Drawing.Size(width, height);
                vm.VideoInitialized = true;
            }));
        }

        /// <summary>
        /// Same as the MemoryStream overload, but it wraps an already built BitmapImage, so there
        /// is no stream to rewind.
        /// </summary>
        private void OnVideoPlayerVideoInitialImage(BitmapImage ms, int width, int height)
        {
            var dispatcher = Dispatcher.FromThread(frameThread);
            dispatcher?.Invoke(new Action(() =>
            {
                if (ms != null)
                {
                    try
                    {
                        frameImg.Source = BitmapFrame.Create(ms);
                        vm.VideoFrame = frameImg.Source;
                    }
                    catch (Exception ex)
                    {
                        log.ErrorFormat("Error in create initial frame, {0}.", ex.ToString());
                    }
                }
                vm.VideoSize = new System.Drawing.Size(width, height);
                vm.VideoInitialized = true;
            }));
        }

        /// <summary>
        /// Gives a newly loaded watermark its first size and position. A pasted control uses its
        /// StartupSize. Text is limited to the canvas width. Images are made a third of the canvas
        /// height and then limited to the canvas width. For example, on a 900x450 canvas, ratio 2
        /// gives 300x150, and ratio 8 gives 1200, which is cut to 900x112.5. Without StartupPos,
        /// the control is centered.
        /// </summary>
        private void OnWatermarkControlLoaded(object sender, RoutedEventArgs e)
        {
            WatermarkControl watermarkCtrl = sender as WatermarkControl;
            if (watermarkCtrl == null)
                return;

            // A removal region rebuilt from a saved string already has its bounds, so the flag is
            // cleared and default sizing is skipped just this once.
            if (addRemoveWatermark)
            {
                addRemoveWatermark = false;
                return;
            }

            double width = watermarkCtrl.ActualWidth;
            double height = watermarkCtrl.ActualHeight;

            if (watermarkCtrl.StartupSize.HasValue)
            {
                width = watermarkCtrl.StartupSize.Value.Width;
                height = watermarkCtrl.StartupSize.Value.Height;
            }
            else if (watermarkCtrl.IsText)
            {
                if (watermarkCtrl.ActualWidth > watermarkCanvas.ActualWidth)
                {
                    watermarkCtrl.Width = watermarkCanvas.ActualWidth;
                    width = watermarkCtrl.Width;
                }
            }
            else
            {
                height = watermarkCanvas.ActualHeight / 3;
                width = watermarkCtrl.ImageRatio * height;
                if (width > watermarkCanvas.ActualWidth)
                {
                    width = watermarkCanvas.ActualWidth;
                    height = width / watermarkCtrl.ImageRatio;
                }
            }

            watermarkCtrl.Width = width;
            watermarkCtrl.Height = height;

            Point? iniationPos = watermarkCtrl.StartupPos;
            double left = iniationPos.HasValue ? iniationPos.Value.X : (watermarkCanvas.ActualWidth - width) / 2;
            Canvas.SetLeft(watermarkCtrl, left);
            double top = iniationPos.HasValue ? iniationPos.Value.Y : (watermarkCanvas.ActualHeight - height) / 2;
            Canvas.SetTop(watermarkCtrl, top);

            // StretchSelfBounds and StretchContainerSize are the reference Stretch uses when
            // watermarkCanvas_SizeChanged rescales the control to a new canvas size.
            watermarkCtrl.StretchSelfBounds = new Rect(left, top, width, height);
            watermarkCtrl.StretchContainerSize = new Size(watermarkCanvas.ActualWidth, watermarkCanvas.ActualHeight);
        }

        /// <summary>
        /// Keeps a single selection: the sender becomes the cached selection, and every other child
        /// is set to unselected.
        /// </summary>
        private void OnWatermarkControlSelected(object sender, EventArgs e)
        {
            if (sender is WatermarkControl)
            {
                // unselected the others
                selectedWatermarkCtrl = sender as WatermarkControl;
                foreach (object child in watermarkCanvas.Children)
                {
                    WatermarkControl watermarkCtrl = child as WatermarkControl;
                    if (watermarkCtrl != sender)
                    {
                        watermarkCtrl.IsSelected = false;
                    }
                }
            }
        }
        /// <summary>
        /// 删除水印信息
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnCloseWaterMark(object sender, EventArgs e)
        {
            // Handles a watermark's own close button. Unlike DeleteWatermarkControl, it leaves
            // copiedWatermarkCtrl unchanged, so a closed control can still be pasted.
            if (sender != null)
            {
                watermarkCanvas.Children.Remove(sender as WatermarkControl);
            }
        }

        /// <summary>
        /// The menu item's Tag holds the exact double from AddOpacityItems, and it is applied to
        /// the selected watermark as is.
        /// </summary>
        private void OnWatermarkControlOpacityMenuItemClick(object sender, RoutedEventArgs e)
        {
            WatermarkControl wc = GetSelectedWatermarkControl();
            if (wc != null)
            {
                MenuItem mi = sender as MenuItem;
                object opacity = mi?.Tag;
                if (opacity != null)
                    wc.Opacity = (double)opacity;
            }
        }

        #endregion

        #region Layout Change

        /// <summary>
        /// When the canvas is resized, for example by UpdateFrameImageSize, each watermark's move
        /// limits are updated and it is rescaled against its recorded reference bounds.
        /// </summary>
        private void watermarkCanvas_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            foreach (var child in watermarkCanvas.Children)
            {
                WatermarkControl item = child as WatermarkControl;
                if (item != null)
                {
                    SetWatermarkMax(item);
                    item.Stretch(watermarkCanvas.ActualWidth, watermarkCanvas.ActualHeight);
                }
            }
        }

        #endregion

        #region Context Menu

        /// <summary>
        /// A right click on the bare play grid opens no menu when there is nothing to paste.
        /// Otherwise, copy, put-on-top, opacity and delete need a selected watermark, paste needs a
        /// copied one, and edit needs a selected text watermark.
        /// </summary>
        private void gridPlay_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            // context menu is opened on WatermarkCanvas, do not response
            if ((copiedWatermarkCtrl == null) && (e.OriginalSource == gridPlay))
            {
                e.Handled = true;
                return;
            }

            WatermarkControl wc = GetSelectedWatermarkControl();
            miCopy.IsEnabled = miPutOnTop.IsEnabled = miOpacity.IsEnabled = miDelete.IsEnabled = (wc != null);
            miPaste.IsEnabled = (copiedWatermarkCtrl != null);
            miEdit.IsEnabled = (wc != null && wc.IsText);

            if (miOpacity.IsEnabled)
            {
                foreach (var item in miOpacity.Items)
                {
                    MenuItem mi = item as MenuItem;
                    if (mi != null && mi.Tag != null)
                    {
                        // Exact equality works because the opacity values come from the same
                        // literal array, either set through this menu or copied by paste.
                        mi.IsChecked = wc.Opacity == (double)mi.Tag;
                    }
                }
            }
        }

        #endregion



        /// <summary>
        /// Rebuilds the localized texts and appends the fixed shortcut hints to them.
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
        /// Both watermark buttons need a decoded video; audio files never get them.
        /// </summary>
        private void OnVideoInitialized()
        {
            btnRemoveWatermark.IsEnabled = btnWatermark.IsEnabled = vm.VideoInitialized && !vm.IsAudio;
        }

        /// <summary>
        /// Clears the one-time ShowEditorMask setting and saves the config on the application
        /// dispatcher. Once cleared, later calls do nothing.
        /// </summary>
        private void OnMaskInitialized()
        {
            if (AppSettings.ShowEditorMask)
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    AppSettings.ShowEditorMask = false;
                    AppSettings.SaveConfig();
                });
            }
        }

        /// <summary>
        /// Same one-time pattern for ShowUploadMask, applied only while the upload button is
        /// enabled.
        /// </summary>
        private void OnEditMaskInitialized()
        {
            if (AppSettings.ShowUploadMask && btnRecUpload.IsEnabled)
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    AppSettings.ShowUploadMask = false;
                    AppSettings.SaveConfig();
                });
            }
        }

        /// <summary>
        /// Builds a HostVisual, starts an STA background thread that creates frameImg inside it,
        /// and blocks until the thread signals. Frame rendering then runs off the UI thread while
        /// the HostVisual is shown in the UI tree through frameWrapper.
        /// </summary>
        private Visual CreatFrameImgOnWorkerThread()
        {
            HostVisual hostVisual = new HostVisual();
            AutoResetEvent notify = new AutoResetEvent(false);
            frameThread = new Thread(new ThreadStart(() => FrameWorkerThreadProc(hostVisual, notify)));
            frameThread.SetApartmentState(ApartmentState.STA);
            frameThread.IsBackground = true;
            frameThread.Start();
            notify.WaitOne(); // wait for initial rendering
            return hostVisual;
        }




        /// <summary>
        /// Seeks only while the user is dragging (ChangingProgress), because programmatic updates
        /// from UpdatePlayProgress also raise ValueChanged. During playback it also lets the view
        /// model check whether it should stop.
        /// </summary>
        private void sldProgress_ValueChanged(object sender, RoutedPropertyChangedEventArgs<double> e)
        {
            if (vm != null && vm.ChangingProgress)
            {
                vm.CurrentTime = (long)sldProgress.Value;
                vm.SeekTo((long)sldProgress.Value);
            }
            if ((vm != null && (!vm.IsPaused) && vm.ShouldBeStop))
                vm.CheckToStop();
        }
        /// <summary>
        /// Same logic for the full-screen player's slider.
        /// </summary>
        private void sldProgress2_ValueChanged(object sender, RoutedPropertyChangedEventArgs<double> e)
        {
            if (vm != null && vm.ChangingProgress)
            {
                vm.CurrentTime = (long)sldProgress2.Value;
                vm.SeekTo((long)sldProgress2.Value);
            }
            if ((vm != null && (!vm.IsPaused) && vm.ShouldBeStop))
                vm.CheckToStop();
        }

        #region Private Method

        /// <summary>
        /// Does nothing while a corner resize is in progress. A press within 32 units of the top of
        /// VideoEditWindow2 starts DragMove, which returns only after the button is released.
        /// Capture and mouseIsDown are reset afterwards because the press is over by then.
        /// </summary>
        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            if (mouseMovingType == MOVING_SIZE)
            {
                return;
            }

            base.OnMouseLeftButtonDown(e);
            //窗口移动操作
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                var envent = e.GetPosition(VideoEditWindow2);
                if (envent.Y < 32)
                {
                    //窗口移动操作
                    DragMove();
                }

            }

            this.ReleaseMouseCapture();
            mouseIsDown = false;
        }

        /// <summary>
        /// Lets Space, +/- and PageUp/PageDown act only once per physical key press: each clears
        /// this flag, and OnPreviewKeyUp sets it again. Arrow keys are not gated, so holding them
        /// repeats.
        /// </summary>
        bool isKeyContinuous = true;

        protected override void OnPreviewKeyUp(KeyEventArgs e)
        {
            base.OnPreviewKeyUp(e);
            isKeyContinuous = true;
        }

        /// <summary>
        /// When keyDown returns true, the key is marked handled and goes no further as an unhandled
        /// key event.
        /// </summary>
        protected override void OnPreviewKeyDown(KeyEventArgs e)
        {
            base.OnPreviewKeyDown(e);
            e.Handled = keyDown(e);
        }

        /// <summary>
        /// F2 starts a rename only for a single selection with the editor visible. PageDown moves
        /// to the next file and wraps around: with 5 items, index 4 goes to 0. PageUp wraps the
        /// other way: index 0 goes to 4. A source that is not in the list (index -1) moves to 0 on
        /// PageDown and to the last item on PageUp.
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
            else if (e.Key == Key.Next && isKeyContinuous)
            {
                isKeyContinuous = false;
                if (vm.EditSource != null)
                {
                    int maxIndex = recListbox.Items.Count - 1;
                    int localIndex = recListbox.Items.IndexOf(vm.EditSource);
                    int newIndex = 0;
                    if (maxIndex <= localIndex)
                    {
                        newIndex = 0;
                    }
                    else
                    {
                        newIndex = ++localIndex;
                    }
                    vm.EditSource = recListbox.Items[newIndex] as RecordAVFile;
                    LocateFile(vm.EditSource);
                }
                return true;
            }
            else if (e.Key == Key.Prior && isKeyContinuous)
            {
                isKeyContinuous = false;
                if (vm.EditSource != null)
                {
                    int maxIndex = recListbox.Items.Count - 1;
                    int localIndex = recListbox.Items.IndexOf(vm.EditSource);
                    int newIndex = 0;
                    if (localIndex <= 0)
                    {
                        newIndex = maxIndex;
                    }
                    else
                    {
                        newIndex = --localIndex;
                    }
                    vm.EditSource = recListbox.Items[newIndex] as RecordAVFile;
                    LocateFile(vm.EditSource);
                }
                return true;
            }



            // While a file name is being typed, the keys below are left to the text box.
            if (vm.EditSource?.IsInput == true)
                return false;
            if (e.Key == Key.Space && isKeyContinuous == true)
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
            if (e.Key == Key.Add || e.Key == Key.OemPlus)
            {
                if (isKeyContinuous == true)
                {
                    isKeyContinuous = false;
                    // Speed steps move through vm.PlayingSpeeds, and the command runs only if the
                    // index actually changes. A speed not in the list has index -1, so + picks
                    // index 0. The tip adds ".0" to whole numbers: 2 becomes "2.0X" and 1.5 stays
                    // "1.5X". In edit view it always shows "1.0X".
                    double maxIndex = vm.PlayingSpeeds.Count - 1;
                    double localIndex = vm.PlayingSpeeds.IndexOf(vm.PlayingSpeed);
                    double newIndex = Math.Min(localIndex + 1, maxIndex);
                    double newSpeed = vm.PlayingSpeeds[(int)newIndex];
                    if (newIndex != localIndex)
                    {
                        vm.SetPlaySpeedCommand.Execute(newSpeed.ToString());
                    }
                    if (!vm.IsEditShow)
                    {
                        SetTipAnimotion(CommUtilities.Native.Lang.Get("SpeedSet") + " : " + (vm.PlayingSpeed == (int)vm.PlayingSpeed ? vm.PlayingSpeed + ".0" : vm.PlayingSpeed + "") + "X");
                    }
                    else
                    {
                        SetTipAnimotion(CommUtilities.Native.Lang.Get("SpeedSet") + " : " + "1.0" + "X");
                    }
                    return true;
                }
            }
            if (e.Key == Key.Subtract || e.Key == Key.OemMinus)
            {
                if (isKeyContinuous == true)
                {
                    isKeyContinuous = false;
                    double localIndex = vm.PlayingSpeeds.IndexOf(vm.PlayingSpeed);
                    // Limited at index 0. A speed not in the list (-1) becomes index 0, which
                    // differs from -1, so the command selects the first speed.
                    double newIndex = Math.Max(localIndex - 1, 0);
                    double newSpeed = vm.PlayingSpeeds[(int)newIndex];
                    if (newIndex != localIndex)
                    {
                        vm.SetPlaySpeedCommand.Execute(newSpeed.ToString());
                    }
                    if (!vm.IsEditShow)
                    {
                        SetTipAnimotion(CommUtilities.Native.Lang.Get("SpeedSet") + " : " + (vm.PlayingSpeed == (int)vm.PlayingSpeed ? vm.PlayingSpeed + ".0" : vm.PlayingSpeed + "") + "X");
                    }
                    else
                    {
                        SetTipAnimotion(CommUtilities.Native.Lang.Get("SpeedSet") + " : " + "1.0" + "X");
                    }
                    return true;
                }
            }
            // Seeks 5000 slider units forward, limited to [0, Duration]. For example, with
            // Duration 8000 and value 6000, the result is 8000. When limiting leaves the value
            // unchanged, no seek happens, but the key is still handled.
            if (e.Key == Key.Right)
            {
                long newValue = (long)sldProgress.Value + 5000;
                newValue = Math.Min(newValue, vm.Duration);
                newValue = Math.Max(newValue, 0);
                if (newValue != sldProgress.Value)
                {
                    sldProgress.Value = newValue;
                    vm.CurrentTime = (long)sldProgress.Value;
                    vm.SeekTo((long)sldProgress.Value);
                }
                return true;
            }
            if (e.Key == Key.Left)
            {
                // Seeks 5000 units back, limited at 0. A value of 3000 gives 0, and a value
                // already at 0 causes no seek.
                long newValue = (long)sldProgress.Value - 5000;
                newValue = Math.Min(newValue, vm.Duration);
                newValue = Math.Max(newValue, 0);
                if (newValue != sldProgress.Value)
                {
                    sldProgress.Value = newValue;
                    vm.CurrentTime = (long)sldProgress.Value;
                    vm.SeekTo((long)sldProgress.Value);
                }
                return true;
            }
            if (e.Key == Key.Up)
            {
                // Volume moves in steps of 10 and is limited to 100, so 95 goes to 100. Down is
                // limited at 0.
                int nowValue = vm.Volume + 10;
                vm.Volume = nowValue >= 100 ? 100 : nowValue;
                SetTipAnimotion($"{CommUtilities.Native.Lang.Get("Volume")} : {vm.Volume.ToString()}");

                return true;
            }
            if (e.Key == Key.Down)
            {
                int nowValue = vm.Volume - 10;
                vm.Volume = nowValue <= 0 ? 0 : nowValue;
                SetTipAnimotion($"{CommUtilities.Native.Lang.Get("Volume")} : {vm.Volume.ToString()}");

                return true;
            }
            return false;
        }
        /// <summary>
        /// Sets the tip text and switches between the two tip states so the animation plays again;
        /// see showAnimotion.
        /// </summary>
        public void SetTipAnimotion(string tipText)
        {
            this.partTipText.Text = tipText;
            showAnimotion = !showAnimotion;
            VisualStateManager.GoToElementState(PartTip, showAnimotion ? "Tip" : "Tip2", true);
        }
        /// <summary>
        /// A right click on gridPlay stores the position used by the Paste menu item. A left click
        /// on the bare grid outside every watermark's bounds deselects all watermarks. Outside full
        /// play, the press captures the resize snapshot, and a corner press captures the mouse so
        /// moves keep arriving while the pointer leaves the window.
        /// </summary>
        protected override void OnPreviewMouseDown(MouseButtonEventArgs e)
        {
            base.OnPreviewMouseDown(e);

            if (e.RightButton == MouseButtonState.Pressed && e.OriginalSource == gridPlay)
            {
                rightClickedPos = e.GetPosition(gridPlay);
            }


            if (e.LeftButton == MouseButtonState.Pressed && e.OriginalSource == gridPlay)
            {
                bool exceptAction = CheckMouseEventInWatermark(ref e);
                if (!exceptAction)
                {
                    foreach (var child in watermarkCanvas.Children)
                    {
                        (child as WatermarkControl)?.Deselect();
                    }
                }
            }

            if (e.LeftButton == MouseButtonState.Pressed && !IsFullPlay)
            {
                mouseIsDown = true;

                mouseDownPos = e.GetPosition(this);
                mouseDownBounds = this.Bounds;
                mouseMovingType = GetMovingType(e.GetPosition(this));
                mouseDownScreenBounds = ScreenHelper.GetAllScreenBounds();
                if (mouseMovingType == MOVING_SIZE)
                {
                    //大小操作
                    this.CaptureMouse();
                }
            }
        }

        /// <summary>
        /// A double click on gridLeft outside any watermark, or a left double click in the top 32
        /// units, toggles maximize. A double click on gridPlay toggles full play, except in edit
        /// view, where it toggles maximize instead.
        /// </summary>
        protected override void OnMouseDoubleClick(MouseButtonEventArgs e)
        {
            base.OnMouseDoubleClick(e);

            if ((e.OriginalSource == gridLeft) && !CheckMouseEventInWatermark(ref e) //窗口最大化标题栏
            || (e.LeftButton == MouseButtonState.Pressed && e.GetPosition(VideoEditWindow2).Y < 32))
            {

                ScreenMaxOperating();
                return;
            }
            if (e.OriginalSource == gridPlay && !CheckMouseEventInWatermark(ref e))
            {
                if (!vm.IsEditShow)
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
        /// Escape leaves full play or restores a maximized window. Delete, Ctrl+C and Ctrl+V act on
        /// watermarks; keyboard paste passes a null location, so the copy is centered. Left and
        /// Right widen the selection by 500 at the start or end, limited to [0, Duration], and
        /// apply only while start stays before end. For example, a start of 300 becomes 0, and this
        /// is not applied if the end is also 0.
        /// </summary>
        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);

            if (e.Key == Key.Escape)
            {
                if (WindowState == WindowState.Maximized)
                {
                    if (IsFullPlay)
                    {
                        ScreenFullOperating();
                    }
                    else
                    {
                        WindowState = WindowState.Normal;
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
                    PasteWatermarkControl(copiedWatermarkCtrl, null);
                }
            }
            else if (e.Key == Key.Left)
            {
                if (vm != null)
                {
                    var newValue = vm.SelectionStart - 500;
                    if (newValue < 0)
                    {
                        newValue = 0;
                    }
                    if (newValue < vm.SelectionEnd)
                    {
                        vm.SelectionStart = newValue;
                    }
                }
            }
            else if (e.Key == Key.Right)
            {
                if (vm != null)
                {
                    var newValue = vm.SelectionEnd + 500;
                    if (newValue > vm.Duration)
                    {
                        newValue = vm.Duration;
                    }
                    if (newValue > vm.SelectionStart)
                    {
                        vm.SelectionEnd = newValue;
                    }
                }
            }

        }

        /// <summary>
        /// Focusing the export button takes keyboard focus away from any text input, such as the
        /// rename box, whose LostFocus handler then commits the name.
        /// </summary>
        private void VideoPlayBaseWindow_MouseDown(object sender, MouseButtonEventArgs e)
        {
            if (App.IsWPS)
                btnExport1.Focus();
            else
                btnExport.Focus();
        }

        /// <summary>
        /// Outside full play, a move either updates the cursor or, while the button is down,
        /// resizes the window. In full play, the control bar shows when the pointer is inside the
        /// bottom band: with a window height of 1080 and a bar height of 60, that is Y above 964.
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
                if (e.GetPosition(null).Y > (this.Height - gridControl.Height - 56))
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
        /// Any button release ends resize tracking and releases capture, whatever the press
        /// started.
        /// </summary>
        protected override void OnPreviewMouseUp(MouseButtonEventArgs e)
        {
            base.OnPreviewMouseUp(e);
            mouseIsDown = false;


            this.ReleaseMouseCapture();

            mouseMovingType = MOVING_NONE;
        }

        #endregion


        #region Watermark Related

        /// <summary>
        /// The control is added to the canvas before InitiaWatermark attaches the Loaded handler.
        /// Loaded fires later, during layout, so the handler is still in time to size the control.
        /// </summary>
        private void miWMText_Click(object sender, RoutedEventArgs e)
        {
            TextWatermarkInputDialogViewModel inputVM = new TextWatermarkInputDialogViewModel();
            if (TextWatermarkInputWindowHelper.Show(vm, inputVM))
            {
                if (!string.IsNullOrEmpty(inputVM.WatermarkText))
                {
                    WatermarkControl wmc = new WatermarkControl(
                        inputVM.WatermarkText,
                        inputVM.ChosenFont,
                        inputVM.TextColor);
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
        /// The snapshot in oldInfo lets Cancel restore the previous title and credits info. OK
        /// stores the dialog's result and runs ExportCommand at once. The methods below use vm
        /// without checking it, even though the first call is guarded.
        /// </summary>
        private void CreatTitleAndCredit()
        {
            if (vm != null)
            {
                vm.TitlesAndCreditsCommand.Execute(null);
            }
            EditInfo newInfo = null;
            EditInfo oldInfo = new EditInfo(vm.EditTitleCreditsInfo);
            TiltlesAndCreditsViewModel titadVM = new TiltlesAndCreditsViewModel(vm.EditTitleCreditsInfo);

            if (TiltlesAndCreditsDialogHelper.Show(vm, titadVM, out newInfo))
            {
                vm.EditTitleCreditsInfo = newInfo;
                vm.ExportCommand.Execute(null);
            }
            else
            {
                vm.EditTitleCreditsInfo = oldInfo;
            }
        }

        /// <summary>
        /// The menu item is disabled until loading finishes so it cannot start twice, and every
        /// path, including errors, enables it again. The file is read whole into memory on a worker
        /// task, with FileShare.ReadWrite, so files open in other programs can still be read. A
        /// positive orientation from the image data is applied by rotating the image before
        /// display.
        /// </summary>
        private void miWMImage_Click(object sender, RoutedEventArgs e)
        {
            Microsoft.Win32.OpenFileDialog dlg = new Microsoft.Win32.OpenFileDialog();
            dlg.Filter = "Image Files|*.bmp;*.jpg;*.jpeg;*.png;*.gif;*.emf;*.wmf;*.exif;*.ico;*.tiff";
            dlg.CheckFileExists = true;
            dlg.Multiselect = false;
            if (dlg.ShowDialog() == true)
            {
                miWMImage.IsEnabled = false;
                Task.Factory.StartNew((imagePath) =>
                {
                    int orientationDegree = 0;
                    MemoryStream ms = new MemoryStream();
                    try
                    {
                        using (Stream fileStream = System.IO.File.Open((string)imagePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite))
                        {
                            fileStream.CopyTo(ms);
                            // The file stream is rewound after the copy so the orientation reader
                            // starts at the beginning of the file.
                            fileStream.Position = 0;
                            orientationDegree = ImageHelper.GetOrientation(fileStream);
                            fileStream.Dispose();
                        }
                        ms.Position = 0;
                    }
                    catch (Exception ex)
                    {
                        log.ErrorFormat("Error while opening image file: {0}, {1}.", imagePath, ex.Message);
                        this.Dispatcher.Invoke(() =>
                        { return miWMImage.IsEnabled = true; });

                        return;
                    }

                    if (orientationDegree > 0)
                    {
                        ms = ImageHelper.TransformImage(ms, orientationDegree) as MemoryStream;
                    }

                    // The BitmapImage and the WatermarkControl are UI objects, so they are built
                    // on the window's dispatcher. The memory stream stays referenced as the
                    // bitmap's StreamSource.
                    this.Dispatcher.Invoke(() =>
                    {
                        try
                        {
                            BitmapImage bitmap = new BitmapImage();
                            bitmap.BeginInit();
                            bitmap.StreamSource = ms;
                            bitmap.EndInit();

                            WatermarkControl wmc = new WatermarkControl(bitmap);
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

        /// <summary>
        /// Raises the selected watermark above the others, if one is selected.
        /// </summary>
        private void miPutOnTop_Click(object sender, RoutedEventArgs e)
        {
            WatermarkControl wc = GetSelectedWatermarkControl();
            wc?.BringToFront();
        }

        private void miDelete_Click(object sender, RoutedEventArgs e)
        {
            DeleteWatermarkControl(GetSelectedWatermarkControl());
        }

        private void miCopy_Click(object sender, RoutedEventArgs e)
        {
            CopyWatermarkControl(GetSelectedWatermarkControl());
        }

        /// <summary>
        /// Pastes at the position stored by the last right click on gridPlay, unlike Ctrl+V, which
        /// centers the copy.
        /// </summary>
        private void miPaste_Click(object sender, RoutedEventArgs e)
        {
            PasteWatermarkControl(copiedWatermarkCtrl, rightClickedPos);
        }

        /// <summary>
        /// Only text watermarks can be edited. The dialog starts with the current text, color and
        /// font, and an empty result leaves the control unchanged.
        /// </summary>
        private void miEdit_Click(object sender, RoutedEventArgs e)
        {
            WatermarkControl wc = GetSelectedWatermarkControl();
            if (wc == null || !wc.IsText)
            {
                return;
            }
            TextWatermarkInputDialogViewModel inputVM = new TextWatermarkInputDialogViewModel()
            {
                WatermarkText = wc.Text,
                TextColor = wc.TextColor,
                ChosenFont = wc.TextFont
            };
            if (TextWatermarkInputWindowHelper.Show(vm, inputVM))
            {
                if (!string.IsNullOrEmpty(inputVM.WatermarkText))
                {
                    wc.Text = inputVM.WatermarkText;
                    wc.SetFont(inputVM.ChosenFont);
                    wc.SetTextColor(inputVM.TextColor);
                }
            }
        }

        private void btnExport_Click(object sender, RoutedEventArgs e)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_export_editer", 1);
        }

        /// <summary>
        /// The remove-watermark button toggles the removal region: CreatRemoveWatermark removes the
        /// one that exists or adds a default one. The watermark button only records a click here.
        /// </summary>
        private void btnButton_Click(object sender, RoutedEventArgs e)
        {
            var cbItem = sender as Control;
            if (cbItem != null)
            {
                string controlName = cbItem.Name;
                if (controlName == "btnRemoveWatermark")
                {
                    CreatRemoveWatermark("");

                    BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_remove_water_mark_editer", 1);
                }
                else if (controlName == "btnWatermark")
                {
                    BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_add_water_mark_editer", 1);
                }
            }
        }

        private void VideoEditing_Click(object sender, RoutedEventArgs e)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_more_part_edit_editer", 1);
        }

        /// <summary>
        /// A one-time tip for large recorded files in game mode. The setting is cleared before the
        /// dialog shows. OK opens the tutorial and logs the click. LastRecordFile is cleared in
        /// every case, so the tip can only follow the recording that opened this window.
        /// </summary>
        public void ShowRecordFileLargeTip()
        {
            //提示录制后文件较大
            if (AppSettings.ShowFileLarge && MainWindowViewModel.LastRecordFile != null && App.IsGame)
            {
                AppSettings.ShowFileLarge = false;
                bool noWarning = false;
                MessageBoxResult result = MessageBoxDialogHelper.Show(vm, Localization.Localization.Get("FileSizeAdjustTip"),
                    App.Name,
                    Localization.Localization.Get("Tutorial"),
                    MessageBoxImage.Asterisk,
                    ref noWarning);
                if (result == MessageBoxResult.OK)
                {
                    FileManager.OpenWebUrl(Urls.FileLargeTutorial);
                    BehaviorStatistics.RealTimeSetDataNew("size_definition_tutorial_click","1");
                }
            }

            MainWindowViewModel.LastRecordFile = null;
        }

        #endregion

        #region Data List Related

        /// <summary>
        /// Picks the file to select once the given files are deleted: the nearest remaining index
        /// after the current one, or failing that, the nearest one before it. For example, with 6
        /// items, current index 2, and items 2 and 3 deleted, the remaining indexes are {0,1,4,5},
        /// so index 4 is chosen. It returns null when nothing remains. A current file not in the
        /// list (-1) gets the first remaining item.
        /// </summary>
        private RecordAVFile BeginDeleted(List<RecordAVFile> recordAVFiles)
        {
            List<int> allIndexs = new List<int>();
            for (int i = 0; i <= recListbox.Items.Count - 1; i++)
            {
                allIndexs.Add(i);
            }

            recordAVFiles.ForEach(file =>
            {
                allIndexs.Remove(recListbox.Items.IndexOf(file));
            });

            if (allIndexs.Count > 0)
            {
                int currentIndex = recListbox.Items.IndexOf(vm.EditSource);
                int needSelectIndex = -1;
                if (allIndexs.Any(o => o > currentIndex))
                {
                    needSelectIndex = allIndexs.Where(o => o > currentIndex).OrderBy(o => o).FirstOrDefault();
                }
                else if (allIndexs.Any(o => o < currentIndex))
                {
                    needSelectIndex = allIndexs.Where(o => o < currentIndex).OrderByDescending(o => o).FirstOrDefault();
                }

                if (needSelectIndex != -1)
                {
                    return recListbox.Items[needSelectIndex] as RecordAVFile;
                }
            }

            return null;
        }

        /// <summary>
        /// Scrolls to the chosen file and makes it the edit source; a null file leaves the list
        /// selection alone.
        /// </summary>
        private void EndDeleted(RecordAVFile recordAVFile)
        {
            LocateFile(recordAVFile);
            vm.EditSource = recordAVFile;
        }

        #endregion

        #region Utilities

        /// <summary>
        /// The resize cursor shows only in the bottom-right corner band: with a width of 1000 and
        /// borderSize 15, X must be above 985, and likewise for Y.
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
        /// Resizes only when MOVING_SIZE is set. The size is the original size plus the total drag
        /// offset, never below MinWidth or MinHeight, and the position stays fixed. For example,
        /// 800x600 dragged by (+100,-50) becomes 900x550. A reported point of (0,0) is ignored. Any
        /// other moving type yields zeros, and no resize happens.
        /// </summary>
        private void UpdateBoundsForPersent(Point pt)
        {
            if (pt.X == 0 && pt.Y == 0)
                return;

            var originalRect = mouseDownBounds;
            var mp = mouseDownPos;
            var screenBounds = mouseDownScreenBounds;

            var minWidth = this.MinWidth;
            var minHeight = this.MinHeight;

            double newX = 0, newY = 0, newWidth = 0, newHeight = 0;

            switch (mouseMovingType)
            {
                case MOVING_SIZE:
                    newY = originalRect.Top;
                    newX = originalRect.Left;
                    newWidth = originalRect.Width;
                    newHeight = originalRect.Height;

                    double rightOffset = pt.X - mp.X;
                    double bottomOffset = pt.Y - mp.Y;

                    if (rightOffset != 0 || bottomOffset != 0)
                    {
                        double rw = originalRect.Width + rightOffset;
                        double rh = originalRect.Height + bottomOffset;
                        newWidth = rw < minWidth ? minWidth : rw;
                        newHeight = rh < minHeight ? minHeight : rh;
                    }
                    break;

                default:
                    newX = newY = newWidth = newHeight = 0.0;
                    break;
            }

            if (newWidth > 0 && newHeight > 0)
            {
                System.Drawing.Rectangle rect = new System.Drawing.Rectangle((int)newX, (int)newY, (int)newWidth, (int)newHeight);
                rect.Intersect(screenBounds);

                SetWindowSize(newX, newY, newWidth, newHeight);
            }
        }

        /// <summary>
        /// Sets all four bounds at once, in left, top, width, height order.
        /// </summary>
        private void SetWindowSize(double left, double top, double width, double height)
        {
            this.Left = left;
            this.Top = top;
            this.Width = width;
            this.Height = height;
        }

        /// <summary>
        /// return movement
        /// 5 moving translate
        /// 9 moving size
        /// </summary>
        /// <param name="pt"></param>
        /// <returns></returns>
        private int GetMovingType(Point pt)
        {
            // Uses the same corner test as UpdateCursor, so the cursor shape and the action taken
            // on press always agree.
            if (pt.X > Width - borderSize && pt.Y > Height - borderSize)
            {
                return MOVING_SIZE;
            }
            else
            {
                return MOVING_TRANSLATE;
            }
        }

        /// <summary>
        /// Get/Set the bounds of the window.
        /// </summary>
        private System.Drawing.Rectangle Bounds
        {
            // Truncates the window's double coordinates to whole numbers for the System.Drawing
            // snapshot taken in OnPreviewMouseDown.
            get { return new System.Drawing.Rectangle((int)this.Left, (int)this.Top, (int)this.Width, (int)this.Height); }
            set { this.Left = value.Left; this.Top = value.Top; this.Width = value.Width; this.Height = value.Height; }
        }

        /// <summary>
        /// The submenu is cleared first so calling this again does not duplicate entries. It then
        /// gets nine entries from 100% down to 20%. The header is the truncated percentage, while
        /// Tag keeps the exact double that is used for applying and comparing.
        /// </summary>
        private void AddOpacityItems()
        {
            miOpacity.Items.Clear();
            double[] opacityItems = { 1.0, 0.9, 0.8, 0.7, 0.6, 0.5, 0.4, 0.3, 0.2 };
            foreach (double op in opacityItems)
            {
                MenuItem mi = new MenuItem() { Header = ((int)((double)op * 100)).ToString() + "%", Tag = op };
                mi.Click += OnWatermarkControlOpacityMenuItemClick;
                miOpacity.Items.Add(mi);
            }
        }

        /// <summary>
        /// 在触发菜单事件之前先判断坐标系
        /// </summary>
        /// <param name="e"></param>
        private bool CheckMouseEventInWatermark(ref MouseButtonEventArgs e)
        {
            // Tests the click against each watermark's own coordinate space: inside means 0 <= x <
            // ActualWidth and 0 <= y < ActualHeight. It returns true at the first hit.
            foreach (var child in watermarkCanvas.Children)
            {
                WatermarkControl watermarkCtrl = child as WatermarkControl;
                if (watermarkCtrl != null)
                {
                    Point point = e.GetPosition(watermarkCtrl);
                    if (point.X >= 0 && point.Y >= 0 && point.X < watermarkCtrl.ActualWidth && point.Y < watermarkCtrl.ActualHeight)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Refit the frame image to the video size.
        /// </summary>
        private void UpdateBoardFromFrameImageSize(System.Drawing.Size videoSize)
        {
            // A zero dimension means no video size is known yet, so nothing is refitted. The flag
            // is reset in finally, so an exception during the refit cannot leave OnSizeChanged
            // recentering forever.
            if (videoSize.Width == 0 || videoSize.Height == 0)
                return;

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
        /// Fits the video into playBorder while keeping its aspect ratio. For example, 1920x1080 in
        /// an 800x600 border gives 800x450, and 1080x1920 gives 337.5x600. Before layout, a zero
        /// height makes the border ratio infinite (or NaN when both are zero), so the else branch
        /// yields 0 and the guard skips the update. The frame image is resized asynchronously on
        /// its own thread, while the grid and watermark canvas are resized here.
        /// </summary>
        private void UpdateFrameImageSize()
        {
            if (vm != null && vm.VideoSize.Width != 0 && vm.VideoSize.Height != 0)
            {
                Size size = new Size(vm.VideoSize.Width, vm.VideoSize.Height);
                double w, h;
                double oldWidth = playBorder.ActualWidth;
                double oldHeight = playBorder.ActualHeight;
                if (size.Width / size.Height > oldWidth / oldHeight)
                {
                    w = oldWidth;
                    h = w * size.Height / size.Width;
                }
                else
                {
                    h = oldHeight;
                    w = h * size.Width / size.Height;
                }

                if (w != 0 && h != 0 && part_editor.Visibility == Visibility.Visible)
                {
                    gridFrame.Width = w;
                    gridFrame.Height = h;
                    if (part_editor.Visibility == Visibility.Visible)
                    {
                        Dispatcher.FromThread(frameThread)?.BeginInvoke(DispatcherPriority.Normal, new Action(() =>
                        {
                            frameImg.Width = w;
                            frameImg.Height = h;
                        }));
                    }
                    watermarkCanvas.Width = w;
                    watermarkCanvas.Height = h;
                }
            }
        }

        /// <summary>
        /// The same fit against playBorder2 for full play, applied only while the editor panel is
        /// not visible. The watermark canvas is not resized in this mode.
        /// </summary>
        private void UpdateFullPlayFrameImageSize()
        {
            if (vm != null && vm.VideoSize.Width != 0 && vm.VideoSize.Height != 0)
            {
                Size size = new Size(vm.VideoSize.Width, vm.VideoSize.Height);
                double w, h;
                double oldWidth = playBorder2.ActualWidth;
                double oldHeight = playBorder2.ActualHeight;
                if (size.Width / size.Height > oldWidth / oldHeight)
                {
                    w = oldWidth;
                    h = w * size.Height / size.Width;
                }
                else
                {
                    h = oldHeight;
                    w = h * size.Width / size.Height;
                }
                if (w != 0 && h != 0 && part_editor.Visibility != Visibility.Visible)
                {
                    gridFrame2.Width = w;
                    gridFrame2.Height = h;

                    Dispatcher.FromThread(frameThread)?.BeginInvoke(DispatcherPriority.Normal, new Action(() =>
                    {
                        frameImg.Width = w;
                        frameImg.Height = h;
                    }));
                }

            }
        }

        /// <summary>
        /// Runs on frameThread. It links the HostVisual to a new Image through the presentation
        /// source, signals the waiting UI thread, and then runs this thread's dispatcher loop.
        /// Every later frameImg call is queued on that loop, until OnClosed shuts it down.
        /// </summary>
        private void FrameWorkerThreadProc(HostVisual hostVisual, AutoResetEvent notify)
        {
            VisualTargetPresentationSource targetSource =
                new VisualTargetPresentationSource(hostVisual);
            frameImg = new Image();
            frameImg.Stretch = System.Windows.Media.Stretch.Uniform;
            targetSource.RootVisual = frameImg;

            notify.Set();
            // Infinite loop, will stop when the thread's associated Dispatcher terminates.
            Dispatcher.Run();

        }

        // progress

        private void UpdatePlayProgress()
        {
            // The sliders are not moved while the user drags, because that would fight the drag. A
            // current time of 0 forces both sliders back to 0.
            if (vm != null && !vm.ChangingProgress)
            {
                sldProgress.Value = sldProgress2.Value = vm.CurrentTime;
            }
            if ((vm != null && vm.ChangingProgress == false && vm.CurrentTime == 0))
            {
                if (sldProgress.Value != 0 || sldProgress2.Value != 0)
                    sldProgress.Value = sldProgress2.Value = 0;
            }
        }

        /// <summary>
        /// The play button shows when playback is stopped or paused, and pause shows otherwise, on
        /// both player bars. While playing, the slider flags keep it tied to the selection start
        /// and end.
        /// </summary>
        private void UpdatePlayPause()
        {
            if (vm != null)
            {
                bool canPlay = !vm.IsPlaying || vm.IsPaused;
                btnPlay.Visibility = btnPlay2.Visibility = canPlay ? Visibility.Visible : Visibility.Collapsed;
                btnPause.Visibility = btnPause2.Visibility = canPlay ? Visibility.Collapsed : Visibility.Visible;

                sldProgress.ChangeValueToSelectionEnd = vm.IsPlaying;
                sldProgress.ChangeValueToSelectionStart = vm.IsPlaying;
            }
        }

        /// <summary>
        /// Limits how far a watermark can be moved: up to the canvas's current actual size.
        /// </summary>
        private void SetWatermarkMax(WatermarkControl wmc)
        {
            wmc.MaxMoveRight = this.watermarkCanvas.ActualWidth;
            wmc.MaxMoveBottom = this.watermarkCanvas.ActualHeight;
        }

        /// <summary>
        /// Hooks sizing, selection and close for a new watermark, marks it selected, and sets its
        /// move limits. StartupPos is read by OnWatermarkControlLoaded; null means centered.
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
        /// Clears the copy reference when the deleted control was the copied one, so a later paste
        /// does nothing.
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

        /// <summary>
        /// Stores only a reference. The content is read when pasting, so edits made to the source
        /// after copying are included.
        /// </summary>
        private void CopyWatermarkControl(WatermarkControl wmc)
        {
            if (wmc != null)
            {
                copiedWatermarkCtrl = wmc;
            }
        }

        /// <summary>
        /// Pastes a new control: a text copy, or an image copy with a cloned bitmap. StartupSize
        /// and Opacity are copied from the source. StartupSize is set after InitiaWatermark but
        /// before layout fires Loaded, so the pasted control keeps the source's size.
        /// </summary>
        private void PasteWatermarkControl(WatermarkControl wmc, Point? location)
        {
            if (wmc == null)
                return;

            WatermarkControl wmCtrl = null;
            if (wmc.IsText)
            {
                wmCtrl = new WatermarkControl(wmc.Text, wmc.TextFont, wmc.TextColor);
            }
            else if (wmc.Image != null)
            {
                wmCtrl = new WatermarkControl(wmc.Image.Clone());
            }

            if (wmCtrl != null)
            {
                watermarkCanvas.Children.Add(wmCtrl);
                InitiaWatermark(wmCtrl, location);
                wmCtrl.StartupSize = new Size(wmc.Width, wmc.Height);
                wmCtrl.Opacity = wmc.Opacity;
                wmCtrl.IsSelected = true;
            }
        }

        /// <summary>
        /// Uses the cache while it is still selected. Otherwise it scans the canvas and takes the
        /// first selected control, or null.
        /// </summary>
        private WatermarkControl GetSelectedWatermarkControl()
        {
            if (selectedWatermarkCtrl == null || !selectedWatermarkCtrl.IsSelected)
            {
                selectedWatermarkCtrl = null;
                foreach (var child in watermarkCanvas.Children)
                {
                    WatermarkControl ctrl = child as WatermarkControl;
                    if ((ctrl != null) && ctrl.IsSelected)
                    {
                        selectedWatermarkCtrl = ctrl;
                        break;
                    }
                }
            }
            return selectedWatermarkCtrl;
        }

        /// <summary>
        /// Works as a toggle: an existing removal region is removed and nothing is created.
        /// Otherwise a new one is added. A "left,top,width,height" string, as written by
        /// OnGetWatermarkImageCallback, restores the exact bounds and sets addRemoveWatermark so
        /// Loaded keeps them.
        /// </summary>
        private void CreatRemoveWatermark(string round = "")
        {
            foreach (object child in watermarkCanvas.Children)
            {
                WatermarkControl watermarkCtrl = child as WatermarkControl;
                if ((watermarkCtrl != null) && watermarkCtrl.IsRemoveWaterMark)
                {
                    watermarkCanvas.Children.Remove(watermarkCtrl);
                    return;
                }
            }
            WatermarkControl roundCtrl = new WatermarkControl(true);
            roundCtrl.IsShowClose = true;
            roundCtrl.SetCloseVisibility();
            if (!string.IsNullOrEmpty(round))
            {
                var pos = round.Split(',');
                roundCtrl.Width = double.Parse(pos[2], CultureInfo.InvariantCulture);
                roundCtrl.Height = double.Parse(pos[3], CultureInfo.InvariantCulture);
                Canvas.SetLeft(roundCtrl, double.Parse(pos[0], CultureInfo.InvariantCulture));
                Canvas.SetTop(roundCtrl, double.Parse(pos[1], CultureInfo.InvariantCulture));
                roundCtrl.StretchSelfBounds = new Rect(double.Parse(pos[0], CultureInfo.InvariantCulture), double.Parse(pos[1], CultureInfo.InvariantCulture), double.Parse(pos[2], CultureInfo.InvariantCulture), double.Parse(pos[3], CultureInfo.InvariantCulture));
                roundCtrl.StretchContainerSize = new Size(watermarkCanvas.ActualWidth, watermarkCanvas.ActualHeight);
                addRemoveWatermark = true;
            }
            watermarkCanvas.Children.Add(roundCtrl);
            InitiaWatermark(roundCtrl);
        }

        /// <summary>
        /// The same locked refresh as an EditSource change, triggered by the view model after a
        /// rename.
        /// </summary>
        private void OnRenameRefresh()
        {
            lock (_recRefresh)
            {
                RefreashLeftVideoUI();
            }
        }

        /// <summary>
        /// Besides updating the list buttons, this resets the right-hand view, which clears all
        /// watermarks and the title/credit info whenever the source changes or a rename finishes.
        /// </summary>
        public void RefreashLeftVideoUI()
        {
            UpdateRecOperable();
            UpdateRightView();
        }

        /// <summary>
        /// Selects and scrolls to the file; a null file is ignored.
        /// </summary>
        private void LocateFile(RecordAVFile recordAVFile)
        {
            if (recordAVFile == null)
                return;
            recListbox.SelectedItem = recordAVFile;
            recListbox.ScrollIntoView(recordAVFile);
        }

        /// <summary>
        /// Enables list actions based on the first selected file. With no edit source, delete needs
        /// only a selection, and playback state is reset. Capture files need a single selection and
        /// CanOperate for compress, edit and rename, and also video or audio for upload. Delete is
        /// allowed only if every selected capture file can be operated on. Screenshots allow rename
        /// for a single selection and allow delete.
        /// </summary>
        private void UpdateRecOperable()
        {
            var firstFile = recListbox.SelectedItems.Count > 0 ? recListbox.SelectedItems[0] as RecordAVFile : null;
            bool canConvert = false;
            bool canUpload = false;
            bool canRename = false;
            bool canShowMore = false;
            bool canDeleteMore = false;

            if (vm.EditSource == null)
            {
                //当当前是错误的文件的时候，也可以进行删除
                canDeleteMore = recListbox.SelectedItems.Count > 0;
                vm.Duration = 0;
                vm.ViewEnabled = false;
                vm.IsPlaying = false;
            }


            if (firstFile != null && firstFile.FileProperties == enumFilePropertity.ScreenCaptureFiles)
            {
                canConvert = vm.IsSingleItemSelected && firstFile.CanOperate;
                canUpload = vm.IsSingleItemSelected && firstFile.CanOperate && (firstFile.FileType == MaterialType.Video || firstFile.FileType == MaterialType.Audio);
                canRename = vm.IsSingleItemSelected && firstFile.CanOperate;
                // Show-more applies only when the file's URL contains the fixed marker. That
                // choice picks either the upload button or the open-upload button, and both stay
                // hidden unless App.ShowLuka is set.
                canShowMore = !string.IsNullOrEmpty(firstFile.ShowMoreUrl) && firstFile.ShowMoreUrl.Contains("reccloud");
                canDeleteMore = true;
                if (canDeleteMore)
                {
                    foreach (var child in recListbox.SelectedItems)
                    {
                        RecordAVFile file = child as RecordAVFile;
                        if (file != null && file.FileProperties == enumFilePropertity.ScreenCaptureFiles)
                        {
                            canDeleteMore &= file.CanOperate;
                            if (!canDeleteMore)
                            {
                                break;
                            }
                        }
                    }
                }
            }
            else if (firstFile != null && firstFile.FileProperties == enumFilePropertity.ScreenShotFiles)
            {
                canRename = vm.IsSingleItemSelected;
                canDeleteMore = true;
            }
            miRecCompress.IsEnabled = canConvert;
            btnRecUpload.IsEnabled = miRecUpload.IsEnabled = canUpload;
            btnRecOpenUpload.IsEnabled = miRecOpenUpload.IsEnabled = canUpload;
            miRecRename.IsEnabled = canRename;
            miRecDelete.IsEnabled = canDeleteMore;
            miRecEdit.IsEnabled = canConvert;
            miAdvancedRecEdit.IsEnabled = canConvert;
            btnRecUpload.Visibility = miRecUpload.Visibility = !canShowMore && App.ShowLuka ? Visibility.Visible : Visibility.Collapsed;
            btnRecOpenUpload.Visibility = miRecOpenUpload.Visibility = btnRecUpload.Visibility != Visibility.Visible && App.ShowLuka ? Visibility.Visible : Visibility.Collapsed;
        }

        /// <summary>
        /// Leaves edit view and resets the selection to the full duration, the time and slider to
        /// 0, and the thumbs to hidden. It also clears all watermarks and the title/credit info.
        /// </summary>
        private void UpdateRightView()
        {
            vm.IsEditShow = false;
            vm.SelectionStart = 0;
            vm.CurrentTime = 0;
            vm.SelectionEnd = vm.Duration;
            sldProgress.Value = 0;
            vm.ThumbVisibility = Visibility.Collapsed;
            watermarkCanvas.Children.Clear();
            vm.EditTitleCreditsInfo = null;
        }

        #endregion

        #region Record List

        /// <summary>
        /// Dispatches on the clicked control's name. Several menu entries only record usage here.
        /// The buttons act on either the clicked row's file, wrapped in a one-element array, or on
        /// vm.SelectedItems. Names not listed do nothing.
        /// </summary>
        private void btnContextMenu_Click(object sender, RoutedEventArgs e)
        {
            Control control = sender as Control;
            if (control != null)
            {
                switch (control.Name)
                {
                    case "miRecView":
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                        {
                            new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.click, "rightclick_menu"),
                            new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.rightclick_menu, "preview")
                        });
                        break;
                    case nameof(miRecCompress):
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                        {
                            new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.click, "rightclick_menu"),
                            new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.rightclick_menu, "compress")
                        });
                        break;
                    case nameof(miRecEdit):
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                        {
                            new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.click, "rightclick_menu"),
                            new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.rightclick_menu, "edit")
                        });
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, $"clicks_of_edit_mainlist", 1);
                        // Entering edit view shows the selection thumbs on the progress slider.
                        vm.IsEditShow = true;
                        vm.ThumbVisibility = Visibility.Visible;
                        break;
                    case nameof(miAdvancedRecEdit):
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_advance_edit_mainlist", 1);

                        BehaviorStatistics.VideoEditingBehavior(vm.FilePath, vm);
                        break;
                    case nameof(miRecDelete):
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                        {
                            new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.click, "rightclick_menu"),
                            new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.rightclick_menu, "delete")
                        });
                        break;
                    case nameof(miOpenRecFolder):
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                        {
                            new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.click, "rightclick_menu"),
                            new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.rightclick_menu, "open")
                        });
                        break;
                    case nameof(miRecRename):
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                        {
                            new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.click, "rightclick_menu"),
                            new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.rightclick_menu, "rename")
                        });
                        break;
                    case nameof(miRecUpload):
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, $"clicks_of_upload_right_mainlist", 1);
                        break;
                    case nameof(miRecOpenUpload):
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, $"clicks_of_openurl_right_mainlist", 1);
                        break;
                    case nameof(miRecCopy):
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, $"clicks_of_copyfile_right_mainlist", 1);
                        break;



                    case "btnRecView":
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                        {
                            new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.click, "bottom_bar"),
                            new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.bottom_bar, "preview")
                        });
                        // Row buttons act on their own row's file through DataContext, not on the
                        // list selection.
                        Tuple<IList, string> args111 = new Tuple<IList, string>(new RecordAVFile[] { control.DataContext as RecordAVFile }, "preview");
                        vm.ViewRecFileCommand.Execute(args111);
                        break;
                    case "btnScreenProView":
                        Tuple<IList, string> args112 = new Tuple<IList, string>(new RecordAVFile[] { control.DataContext as RecordAVFile }, "preview");
                        vm.ViewRecFileCommand.Execute(args112);
                        break;
                    case "btnRecCompress":
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                        {
                            new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.click, "bottom_bar"),
                            new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.bottom_bar, "compress")
                        });
                        IList args113 = new RecordAVFile[] { control.DataContext as RecordAVFile };
                        vm.CompressRecFileCommand.Execute(args113);
                        break;
                    case nameof(btnMergeVideo):
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, $"clicks_of_merge_mainlist", 1);
                        vm.MergeVideoCommand.Execute(vm.SelectedItems);
                        break;
                    case "btnRecEdit":
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                        {
                            new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.click, "bottom_bar"),
                            new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.bottom_bar, "edit")
                        });
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, $"clicks_of_edit_mainlist", 1);
                        vm.IsEditShow = true;
                        vm.ThumbVisibility = Visibility.Visible;
                        break;
                    case nameof(btnRecUpload):
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, $"clicks_of_upload_mainlist", 1);
                        List<RecordAVFile> args382 = vm.SelectedItems;
                        vm.UploadCommand.Execute(args382);
                        break;
                    case nameof(btnRecOpenUpload):
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, $"clicks_of_openurl_mainlist", 1);
                        List<RecordAVFile> args38 = vm.SelectedItems;
                        vm.UploadCommand.Execute(args38);
                        break;
                    case nameof(btnRecDelete):
                        var secondFile = vm.SelectedItems.Count > 0 ? vm.SelectedItems[0] : null;
                        if (secondFile != null && secondFile.FileProperties == enumFilePropertity.ScreenCaptureFiles)
                        {
                            WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                            {
                                new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.click, "bottom_bar"),
                                new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.bottom_bar, "delete")
                            });
                        }
                        List<RecordAVFile> args37 = vm.SelectedItems;
                        vm.DeleteRecFileCommand.Execute(args37);
                        break;
                    case "btnRecOpenFolder":
                        if ((control.DataContext as RecordAVFile).FileProperties == enumFilePropertity.ScreenCaptureFiles)
                        {
                            WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                            {
                                new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.click, "bottom_bar"),
                                new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.bottom_bar, "open")
                            });
                        }
                        IList args36 = new RecordAVFile[] { control.DataContext as RecordAVFile };

                        vm.OpenRecFolderCommand.Execute(args36);
                        break;
                    case nameof(btnEdit):
                        var thirdFile = vm.SelectedItems.Count > 0 ? vm.SelectedItems[0] : null;
                        if (thirdFile != null && thirdFile.FileProperties == enumFilePropertity.ScreenCaptureFiles)
                        {
                            WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                            {
                                new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.click, "bottom_bar"),
                                new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.bottom_bar, "edit")
                            });
                        }
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_edit_mainlist", 1);
                        vm.IsEditShow = true;
                        vm.ThumbVisibility = Visibility.Visible;
                        // The edit button also rewinds the player and slider to the start.
                        vm.SeekTo(0);
                        sldProgress.Value = 0;
                        break;
                    case nameof(btnCancel):
                        // Cancel leaves edit view, clears watermarks and titles through
                        // UpdateRightView, and rewinds.
                        UpdateRightView();
                        vm.SeekTo(0);
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, $"clicks_of_cancel_edit_editer", 1);
                        break;
                    case nameof(btnSort):
                        vm.IsChoosingSort = true;
                        break;
                    case nameof(btnAudioVolumn):
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, $"clicks_of_audio_Volumn_editer", 1);
                        break;
                    case "recMerge":
                        List<RecordAVFile> args40 = vm.SelectedItems;
                        vm.MergeVideoCommand.Execute(args40);
                        break;
                    case nameof(btnExtractAudio):
                        BehaviorStatistics.RealTimeSetDataNew("clicks_of_export_audio", "1");
                        vm.ExportAudioCommand.Execute(null);
                        break;
                    case nameof(btnHD):
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, $"clicks_of_hdplay_mainlist", 1);
                        vm.HDPlayCommand.Execute(null);
                        break;
                }
            }
        }

        /// <summary>
        /// Works as a toggle. When deselecting, it also clears each item's own IsSelected, because
        /// UnselectAll alone changes only the list's selection.
        /// </summary>
        private void RecSelectAll_Click(object sender, RoutedEventArgs e)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_select_all_mainlist", 1);
            WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
            {
                new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.click, "rightclick_menu"),
                new WpsSendData(WPSSendEvent.privevel_filelist, WpsSendKey.rightclick_menu, "select_all")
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

        /// <summary>
        /// Applies the tab's material filter from the control's Tag, then recomputes the selection.
        /// A list with no items and no selection counts as all selected, so the header then offers
        /// "DeselectAll". Finally it scrolls back to the current source.
        /// </summary>
        private void btnTabcontrol_Click(object sender, RoutedEventArgs e)
        {
            Control control = sender as Control;
            if (control != null)
            {
                switch (control.Name)
                {
                    case nameof(btnRadio_FileAll):
                        BehaviorStatistics.RealTimeSetDataNew($"clicks_of_switch_videoclass_editer", "all");
                        break;
                    case nameof(btnRadio_Video):
                        BehaviorStatistics.RealTimeSetDataNew($"clicks_of_switch_videoclass_editer", "video");
                        break;
                    case nameof(btnRadio_Audio):
                        BehaviorStatistics.RealTimeSetDataNew($"clicks_of_switch_videoclass_editer", "audio");
                        break;
                    case nameof(btnRadio_Shot):
                        BehaviorStatistics.RealTimeSetDataNew($"clicks_of_switch_videoclass_editer", "screenshot");
                        break;
                }
                vm.MaterialType = Convert.ToInt32(control.Tag);
                vm.SelectedItems = recListbox.SelectedItems.OfType<RecordAVFile>().ToList();
                vm.IsSelectedAllDataItems = recListbox.Items.OfType<RecordAVFile>().Count() == vm.SelectedItems.Count;
                recSelectAll.Header = vm.IsSelectedAllDataItems ? Localization.Localization.Get("DeselectAll") : Localization.Localization.Get("SelectAll");
                LocateFile(vm.EditSource);
            }
        }

        /// <summary>
        /// Passes the list's live SelectedItems collection, not the vm.SelectedItems copy.
        /// </summary>
        private void MergeVideo_Click(object sender, RoutedEventArgs e)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, $"clicks_of_merge_mainlist", 1);
            vm.MergeVideoCommand.Execute(recListbox.SelectedItems);
        }

        private void btnRenewFile_Click(object sender, RoutedEventArgs e)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, $"clicks_of_RenewFile_mainlist", 1);
            vm.RenewFileCommand.Execute(recListbox.SelectedItems);
        }

        #endregion


        #region 视频编辑 SET

        /// <summary>
        /// 窗口最大化切换
        /// </summary>
        public void ScreenMaxOperating()
        {
            //最大化操作
            if (WindowState == WindowState.Normal)
            {
                // Maximizing also makes the editor panel visible again.
                WindowState = WindowState.Maximized;
                part_editor.Visibility = Visibility.Visible;
            }
            else if (WindowState == WindowState.Maximized)
            {
                WindowState = WindowState.Normal;
            }
        }
        /// <summary>
        /// 播放全屏切换
        /// </summary>
        public void ScreenFullOperating()
        {
            // The wrapper is removed from one content host before it is set on the other, because
            // a WPF element can have only one parent. Entering full play saves the window state,
            // hides the editor and maximizes. When the window was already maximized, the frame is
            // refitted here directly. Leaving full play restores the saved state. The two sliders
            // copy each other's value on each switch.
            if (!IsFullPlay)
            {
                frontFullState = WindowState;
                //全屏,显示播放器控制按钮
                BehaviorStatistics.RealTimeSetDataNew("set_player_full", "1");
                part_EditorPlayer.SetValue(ContentControl.ContentProperty, null);
                part_FullPlayer.SetValue(ContentControl.ContentProperty, frameWrapper);
                part_editor.Visibility = Visibility.Hidden;

                if (frontFullState == WindowState.Maximized)
                    UpdateFullPlayFrameImageSize();

                WindowState = WindowState.Maximized;
                IsFullPlay = true;

                sldProgress2.Value = sldProgress.Value;
            }
            else if (IsFullPlay)
            {
                //退出全屏
                part_FullPlayer.SetValue(ContentControl.ContentProperty, null);
                part_EditorPlayer.SetValue(ContentControl.ContentProperty, frameWrapper);
                part_editor.Visibility = Visibility.Visible;
                if (frontFullState == WindowState.Maximized)
                    UpdateFrameImageSize();

                IsFullPlay = false;
                WindowState = frontFullState;

                sldProgress.Value = sldProgress2.Value;
            }
        }
        /// <summary>
        /// Passes the row's bound item to the view model's double-click command; a non-row sender
        /// gives null.
        /// </summary>
        private void Row_DoubleClick(object sender, MouseButtonEventArgs e)
        {
            vm.DoubleClickCommand.Execute((sender as System.Windows.Controls.DataGridRow)?.DataContext);
        }

        /// <summary>
        /// Gives the name box keyboard focus as soon as it appears.
        /// </summary>
        private void PartFileNameBox1_Loaded(object sender, RoutedEventArgs e)
        {
            TextBox partInputFileNameBox = sender as TextBox;
            partInputFileNameBox.Focus();
        }

        private void BtnScreen_Click(object sender, RoutedEventArgs e)
        {
            ScreenFullOperating();
        }
        /// <summary>
        /// ClickCount of 2 marks the second press of a double click.
        /// </summary>
        private void playBorder2_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            ScreenChange(e.ClickCount == 2);
        }
        /// <summary>
        /// A double click cancels any pending single-click toggle and switches full play. A single
        /// click starts a delayed toggle that runs only if no second click arrives within the
        /// double-click time, for example 500 ms.
        /// </summary>
        public void ScreenChange(bool isTwoClick)
        {
            if (isTwoClick)
            {
                readyChangeState = false;
                //双击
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
        /// 播放状态切换
        /// </summary>
        private void DelayClick()
        {
            // Sleeps on a pool thread, not the UI thread, so the interface stays responsive during
            // the wait.
            System.Threading.Tasks.Task.Factory.StartNew(() =>
            {
                System.Threading.Thread.Sleep((int)DoubleClickDiff);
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
        /// 播放状态改变
        /// </summary>
        private void ChangeState()
        {
            // Picks the action from whichever full-player button is visible and enabled, checked
            // in the order play, resume, pause.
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
        #endregion
        #region 录制文件列表 SET
        /// <summary>
        /// Deletes whatever vm.SelectedItems holds at that moment.
        /// </summary>
        private void RecListBox_DelectAction(ListBoxEx obj)
        {
            vm.DeleteRecFileCommand.Execute(vm.SelectedItems);
        }

        private void RecListbox_MouseMove(object sender, MouseEventArgs e)
        {

        }



        /// <summary>
        /// Copies the list's selection into the view model, recomputes the all-selected flag, and
        /// asks the view model to refresh its view.
        /// </summary>
        private void RecListbox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (vm != null)
            {
                vm.SelectedItems = (sender as System.Windows.Controls.ListBox).SelectedItems.OfType<RecordAVFile>().ToList();
                vm.IsSelectedAllDataItems = (sender as System.Windows.Controls.ListBox).Items.OfType<RecordAVFile>().Count() == vm.SelectedItems.Count;
                vm.ViewRefresh();
            }
        }



        /// <summary>
        /// A right click makes the item under the pointer the edit source before the context menu
        /// opens. The edit entry is hidden for GIF capture files under the App.IsWPS flag.
        /// </summary>
        private void ListboxItem_MouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            var itemGrid = sender as System.Windows.Controls.Grid;

            var file = itemGrid.DataContext as RecordAVFile;
            if (file != null)
            {
                vm.EditSource = file;
                vm.CheckFileExist(vm.EditSource);
            }

            if (App.IsWPS && itemGrid != null && itemGrid.DataContext != null && file != null && file.FileProperties == enumFilePropertity.ScreenCaptureFiles && file.FileName.Contains(".gif"))
            {
                miRecEdit.Visibility = Visibility.Hidden;
            }
        }

        /// <summary>
        /// A plain click, or a Ctrl-click on an unselected item, makes that item the source. A
        /// Ctrl-click on a selected item makes the source the highest-indexed other selected item;
        /// for example, with 1, 3 and 5 selected, Ctrl-clicking 5 gives 3.
        /// </summary>
        private void ListboxItem_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var itemGrid = sender as System.Windows.Controls.Grid;
            var file = itemGrid?.DataContext as RecordAVFile;
            if (file == null)
                return;
            if ((Keyboard.Modifiers & ModifierKeys.Control) == 0 || (!file.IsSelected))
            {
                vm.EditSource = file;
                vm.CheckFileExist(vm.EditSource);
            }
            else
            {
                //按住ctrl的情况下查找其他的选中项中
                List<int> allSelectIndexs = new List<int>();
                vm.SelectedItems.ForEach(o =>
                {
                    allSelectIndexs.Add(recListbox.Items.IndexOf(o));
                });
                allSelectIndexs.Remove(recListbox.Items.IndexOf(file));
                if (allSelectIndexs.Count > 0)
                    vm.EditSource = recListbox.Items[allSelectIndexs.Max()] as RecordAVFile;

            }
        }

        /// <summary>
        /// The context menu is opened by hand on release, after the right-button-down handler has
        /// already switched the source.
        /// </summary>
        private void ListboxItem_MouseRightButtonUp(object sender, MouseButtonEventArgs e)
        {
            recListbox.ContextMenu.IsOpen = true;
        }

        private void partInputFileName_LostFocus(object sender, RoutedEventArgs e)
        {
            vm?.ReNameFile();
        }

        /// <summary>
        /// Enter ends input mode. The name is committed through the view model when the box loses
        /// focus.
        /// </summary>
        private void partInputFileName_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                vm.EditSource.IsInput = false;
            }
        }

        /// <summary>
        /// Copies each keystroke into the file's InputFileName so the value is ready when the
        /// rename is committed.
        /// </summary>
        private void partInputFileName_TextChanged(object sender, TextChangedEventArgs e)
        {
            TextBox partInputFileNameBox = sender as TextBox;
            (partInputFileNameBox.DataContext as RecordAVFile).InputFileName = partInputFileNameBox.Text;
        }

        private void partInputFileName_Loaded(object sender, RoutedEventArgs e)
        {
            ((sender as TextBox).DataContext as RecordAVFile).InputTextbox = sender as TextBox;
        }

        /// <summary>
        /// A second click on the current source's name starts a rename after 401 ms unless it turns
        /// out to be a double click. For example, a click at t=1000 schedules a rename. A further
        /// click at t=1200 is within 400 ms, with the last double click more than 1000 ms ago, so
        /// it clears isSingleClick and the rename is cancelled.
        /// </summary>
        private void partFileName_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (e.LeftButton == MouseButtonState.Pressed && e.RightButton != MouseButtonState.Pressed)
            {
                if (e.Timestamp - mouseClick <= 400 && e.Timestamp - mouseClickDiff > 1000)
                {
                    this.isSingleClick = false;
                    this.mouseClickDiff = e.Timestamp;
                    this.mouseClick = e.Timestamp;
                    return;
                }

                if (vm.EditSource != null && vm.EditSource.FullPath == ((sender as TextBlock).DataContext as RecordAVFile).FullPath)
                {
                    this.isSingleClick = true;
                    ExecuteRename();
                }

                this.mouseClick = e.Timestamp;
            }
        }

        /// <summary>
        /// Waits just past the 400 ms double-click window used above, then starts the rename on the
        /// UI thread if no double click cleared the flag.
        /// </summary>
        private void ExecuteRename()
        {
            Task.Factory.StartNew(new Action(() =>
            {
                Thread.Sleep(401);
                if (isSingleClick)
                {
                    Application.Current.Dispatcher.Invoke(() =>
                    {
                        vm.BeginRecEditNameCommand.Execute(null);
                    });
                }
            }));
        }

        private void btnScreenshot_Click(object sender, RoutedEventArgs e)
        {
            vm.TakeCurrentScreenshot();
        }

        /// <summary>
        /// Runs on a timer thread every 500 ms. After more than 3000 ms without mouse movement over
        /// the player, the floating controls are collapsed.
        /// </summary>
        private void OnAutoFloatTimerElapsed(object sender, ElapsedEventArgs e)
        {
            if ((DateTime.Now - mouseMoveTime).TotalMilliseconds > 3000)
            {
                vm.IsStretch2 = false;
            }
        }

        /// <summary>
        /// Moving over the player records the time and shows the floating controls again.
        /// </summary>
        private void gridPlay_MouseMove(object sender, MouseEventArgs e)
        {
            base.OnMouseMove(e);
            mouseMoveTime = DateTime.Now;
            vm.IsStretch2 = true;
        }

        /// <summary>
        /// AI chat video needs an account. If the account is not logged in, the login dialog is
        /// shown with the shared window handle pointing at this window, then set back to the main
        /// window. Each button records its click and selects an edit type and/or an editor
        /// function. Chat video opens the web upload dialog, titles/credits first go through the
        /// registration check, and any other function pauses playback and opens the light editor on
        /// the current file. Translation only records the click.
        /// </summary>
        private void btnRightEditing_Click(object sender, RoutedEventArgs e)
        {
            Control control = sender as Control;
            CommUtilities.Services.RecCloud.EditType editType = CommUtilities.Services.RecCloud.EditType.oss_clip;
            if (control != null)
            {
                if (control.Name == "btnAIChatVideo")
                {
                    if (!Account.IsLogged || string.IsNullOrEmpty(Account.Uid) || Account.Uid == "0")
                    {
                        CommUtilities.Native.CommNative.CommWindowInfo.Handle = Account.CurrentWindoHandle.Invoke();
                        Account.DisplayLogin();
                        CommUtilities.Native.CommNative.CommWindowInfo.Handle = MainWindow.Instance.Handle;
                    }
                    if (!Account.IsLogged)
                    {
                        MessageBoxDialogHelper.Show(vm, Localization.Localization.Get("LoginToUploadShowMore"), "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                        return;
                    }
                }


                RecordAVFile editFile = vm.EditSource;
                string recid = "";
                Zenvitor.LightEditorPro.EditorFuncionID editorFuncionID = 0;
                switch (control.Name)
                {
                    case "btnAIChatVideo":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_add_chatvideo_editer", 1);
                        editType = CommUtilities.Services.RecCloud.EditType.oss_content;
                        break;
                    case "btnAISubtitle":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_add_subtitle_editer", 1);
                        editType = CommUtilities.Services.RecCloud.EditType.oss_brief;
                        editorFuncionID = Zenvitor.LightEditorPro.EditorFuncionID.VideoSubtitle;
                        break;
                    case "btnSpeetchToText":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_add_speetchtotext_editer", 1);
                        editType = CommUtilities.Services.RecCloud.EditType.oss_asr;
                        editorFuncionID = Zenvitor.LightEditorPro.EditorFuncionID.VideoSpeetchToText;
                        break;
                    case "btnVideoTranslate":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_add_translate_editer", 1);
                        break;
                    case "btnVideoTrim":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_add_videotrim_editer", 1);
                        editType = CommUtilities.Services.RecCloud.EditType.oss_clip;
                        editorFuncionID = Zenvitor.LightEditorPro.EditorFuncionID.VideoTrim;
                        break;
                    case "btnVideoCrop":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_add_videocrop_editer", 1);
                        editType = CommUtilities.Services.RecCloud.EditType.oss_crop;
                        editorFuncionID = Zenvitor.LightEditorPro.EditorFuncionID.VideoCrop;
                        break;
                    case "btnVideoMerge":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_merge_mainlist", 1);
                        editType = CommUtilities.Services.RecCloud.EditType.oss_merge;
                        editorFuncionID = Zenvitor.LightEditorPro.EditorFuncionID.VideoMerge;
                        break;
                    case "btnAudioExtract":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_export_audio", 1);
                        editorFuncionID = Zenvitor.LightEditorPro.EditorFuncionID.AudioExtract;
                        break;
                    case "btnTitleAndCredit":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_add_credits_titles_editer", 1);
                        break;
                    case "btnVideoNormal":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_add_videonormal_editer", 1);
                        editType = CommUtilities.Services.RecCloud.EditType.oss_obj;
                        editorFuncionID = Zenvitor.LightEditorPro.EditorFuncionID.VideoNormal;
                        break;
                }
                if (control.Name == "btnAIChatVideo")
                {
                    if (editType != CommUtilities.Services.RecCloud.EditType.oss_obj)
                    {
                        // editType is always oss_content for the chat button, so the condition
                        // holds and the record id is taken from the file's show-more URL.
                        recid = vm.GetUniqId(vm.EditSource.ShowMoreUrl);
                    }

                    // Converts bytes to megabytes, rounded to four decimals: 5,242,880 bytes gives
                    // 5.0.
                    double editFileSize = Math.Round(editFile.Size * 1.0 / 1024 / 1024, 4);
                    VideoWebEditUploadViewModel editInputVM = new VideoWebEditUploadViewModel(editType, editFile.FullPath, editFileSize, Convert.ToInt64(editFile.Duration), recid);
                    VideoWebEditDialogHelper.Show(vm, editInputVM);

                }
                else if (control.Name == "btnTitleAndCredit")
                {
                    // Unregistered use shows the trial warning, and titles are created only if the
                    // trial says to continue.
                    if (!RegisterMgr.IsRegistered)
                    {
                        CommUtilities.Native.CommNative.CommWindowInfo.Handle = Account.CurrentWindoHandle.Invoke();
                        RegisterMgr.WarnTrial(false, vm);
                        CommUtilities.Native.CommNative.CommWindowInfo.Handle = MainWindow.Instance.Handle;

                        if (!RegisterMgr.TrialRecContinue)
                        {
                            return;
                        }
                    }
                    CreatTitleAndCredit();
                }
                else if (editorFuncionID != 0)
                {
                    if (vm.IsPlaying)
                    {
                        vm.PauseCommand.Execute(null);
                    }
                    Globals.LightEditorOperate.Show(vm.EditSource?.FullPath ?? "", editorFuncionID);
                }
            }
        }

        /// <summary>
        /// Both upload buttons need a logged-in account and go through the same login step as the
        /// AI buttons. Share sets IsShare before running the same upload command on
        /// vm.SelectedItems.
        /// </summary>
        private void btnRightEditingUpload_Click(object sender, RoutedEventArgs e)
        {
            Control control = sender as Control;
            if (control != null)
            {
                if (!Account.IsLogged || string.IsNullOrEmpty(Account.Uid) || Account.Uid == "0")
                {
                    CommUtilities.Native.CommNative.CommWindowInfo.Handle = Account.CurrentWindoHandle.Invoke();
                    Account.DisplayLogin();
                    CommUtilities.Native.CommNative.CommWindowInfo.Handle = MainWindow.Instance.Handle;
                }
                if (!Account.IsLogged)
                {
                    MessageBoxDialogHelper.Show(vm, Localization.Localization.Get("LoginToUploadShowMore"), "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    return;
                }
                switch (control.Name)
                {
                    case "btnVideoUpload":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_upload_editer", 1);
                        List<RecordAVFile> argsUpload = vm.SelectedItems;
                        vm.UploadCommand.Execute(argsUpload);
                        break;
                    case "btnVideoShare":
                        BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_uploadshare_editer", 1);
                        List<RecordAVFile> argsUploadShare = vm.SelectedItems;
                        vm.IsShare = true;
                        vm.UploadCommand.Execute(argsUploadShare);
                        break;
                }
            }
        }

        /// <summary>
        /// Without ShowLuka, the export runs directly and the chooser stays closed; with it, only
        /// the chooser opens.
        /// </summary>
        private void btnExport_Click_1(object sender, RoutedEventArgs e)
        {
            if (!App.ShowLuka)
            {
                vm.ExportCommand?.Execute(null);
                vm.IsChoosingExportFile = false;
            }
            else
            {
                // Otherwise the choice of export video, export audio and trim online opens.
                vm.IsChoosingExportFile = true;
            }
        }


        #endregion

        /// <summary>
        /// JSON shape of the quota response. The property names match the lowercase JSON keys, and
        /// OnLoaded reads only data.equity.limit and data.equity.used.
        /// </summary>
        public class ChatVideoEquityResponse
        {
            public int status
            {
                get; set;
            }

            public string message
            {
                get; set;
            }

            public ChatVideoEquityData data
            {
                get; set;
            }

            public class ChatVideoEquityData
            {
                public ChatVideoEquity equity { get; set; }
            }
            public class ChatVideoEquity
            {
                public int limit { get; set; }
                public int used { get; set; }
                public int price { get; set; }
                public int price_polish_advanced { get; set; }
                public int price_speaker_identification_more { get; set; }
                public int limit_duration { get; set; }
                public int base_duration { get; set; }
                public int speaker_identification_limit_duration { get; set; }
            }
        }
    }
}
