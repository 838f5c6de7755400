/*
 * Shows a live webcam preview as a frameless overlay window that the user can drag, resize and
 * dock against screen edges. Frames reach it through handlers that OnLoaded registers on the view
 * model, and they are drawn on a separate STA thread that owns the preview Image; a HostVisual
 * embeds that thread's visual tree in this window, so every change to the Image is marshalled
 * through that thread's dispatcher. A left-button press records the window bounds, the pointer
 * position and the screen bounds, and classifies the press as a move or as an edge or corner
 * resize. Each later mouse move recomputes the bounds from those recorded values, keeping the
 * camera aspect ratio for the rectangle shape or a square around a fixed centre for the circle
 * shape, and releasing the button snaps the window to nearby screen edges. Initial placement
 * follows the chosen corner of the recording region, and closing only hides the window and turns
 * webcam recording off.
 */
using Zenvitor.ScreenRecorderPro3.Components;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Properties;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using System;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;
using System.Windows.Shapes;
using System.Windows.Shell;
using System.Windows.Threading;
using Zenvitor.ScreenRecorderPro3.Views;
using log4net;
using Point = System.Drawing.Point;
using Size = System.Drawing.Size;
using Rectangle = System.Drawing.Rectangle;
using Image = System.Windows.Controls.Image;
using ScreenHelper = Zenvitor.ScreenRecorderPro3.Helpers.ScreenHelper;
using Zenvitor.ScreenRecorderPro3.Controls;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// Interaction logic for CameraPreviewDialog.xaml
    /// </summary>
    public partial class CameraPreviewDialog : Window
    {
        /// <summary>
        /// Fallback preview size in WPF units, used by InitBounds and UpdateImageSizeByFrame when
        /// there is no view model.
        /// </summary>
        public static readonly double DefaultShowWidth = 360;
        public static readonly double DefaultShowHeight = 360;
        #region fields

        /// <summary>
        /// Dedicated STA thread that runs its own dispatcher loop and owns previewCtrl, so
        /// UI-thread code reaches the control only through Dispatcher.FromThread(previewThread).
        /// </summary>
        private Thread previewThread;
        /// <summary>
        /// Created on previewThread by PreviewWorkerThreadProc, so it can only be touched on that
        /// thread; it is null until that thread has run, which UpdatePreviewCtrlSize checks.
        /// </summary>
        private Image previewCtrl;

        /// <summary>
        /// Mirrors VM.IsVisible through OnDataContextPropertyChanged; while false,
        /// OnWebcamDeviceNewFrame drops every incoming frame at once.
        /// </summary>
        private bool IsVisibilile = true;
        /// <summary>
        /// Drag state recorded on left-button down: the pointer in screen terms (Left/Top plus the
        /// client point), the window bounds, the hit zone as a MouseMoveType cast to int, and the
        /// screen bounds that clamp the whole drag.
        /// </summary>
        private bool mouseIsDown;
        private Point mouseDownPos;
        private Rectangle mouseDownBounds;
        private int mouseMovingType;
        private Rectangle mouseDownScreenBounds;
        /// <summary>
        /// Width of the hit-test band along each edge: 16 passed through DpiHelper.GetScaledValue
        /// for the X axis, used by GetMovingType and UpdateCursor.
        /// </summary>
        private readonly int borderSize = DpiHelper.GetScaledValue(16, ScaleXY.X);
        /// <summary>
        /// Lower limits for a dragged width and height; in circle corner drags minWidth is used as
        /// the smallest radius instead.
        /// </summary>
        private readonly int minWidth = 100;
        private readonly int minHeight = 100;
        /// <summary>
        /// Reused across "rgb" frames and recreated only when the frame size changes; it is created
        /// and written on previewThread, which owns it.
        /// </summary>
        private WriteableBitmap writableBitmap;
        /// <summary>
        /// Both flags are raised on button down, cleared by UpdateBoundsDriect on the first move
        /// that resizes or moves respectively, and cleared on button up.
        /// </summary>
        private bool sizeChangeRecord;
        private bool locationChangeRecord;
        /// <summary>
        /// Size of the last "rgb" frame, compared with each new frame to decide whether the window
        /// must be resized.
        /// </summary>
        int rgbImageWidth;
        int rgbImageHeight;
        private ILog log = LogManager.GetLogger(typeof(CameraPreviewDialog));

        #endregion

        #region properties
        /// <summary>
        /// Null when the DataContext is not a CameraPreviewDialogViewModel; several members
        /// dereference it without a check, so they require the DataContext to be set.
        /// </summary>
        private CameraPreviewDialogViewModel VM
        {
            get { return DataContext as CameraPreviewDialogViewModel; }
        }

        /// <summary>
        /// Region the preview is placed inside by InitBounds, in device pixels (InitBounds converts
        /// it). Custom mode returns the selected region unchanged; Game mode returns it 40 pixels
        /// shorter; Fullscreen mode returns the working area of the screen named by SelectedScreen,
        /// or the shortened selected region when that screen is not found; any other case uses the
        /// screen that holds the main window.
        /// </summary>
        public Rectangle PlacementRegion
        {
            get
            {
                if (VM != null)
                {
                    if (VM.UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.Custom)
                    {
                        return VM.UIRecOptions.SelectedRegion;
                    }

                    if (VM.UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.Game)
                    {
                        return new System.Drawing.Rectangle(VM.UIRecOptions.SelectedRegion.Left, VM.UIRecOptions.SelectedRegion.Top, VM.UIRecOptions.SelectedRegion.Width, VM.UIRecOptions.SelectedRegion.Height - 40);
                    }

                    if (VM.UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.Fullscreen)
                    {
                        if (VM.UIRecOptions.SelectedScreen != null)
                        {
                            System.Windows.Forms.Screen screen = Zenvitor.ScreenRecorderPro3.Helpers.ScreenHelper.GetScreenByDeviceName(VM.UIRecOptions.SelectedScreen);
                            if (screen != null)
                            {
                                return screen.WorkingArea;
                            }
                        }

                        return new System.Drawing.Rectangle(VM.UIRecOptions.SelectedRegion.Left, VM.UIRecOptions.SelectedRegion.Top, VM.UIRecOptions.SelectedRegion.Width, VM.UIRecOptions.SelectedRegion.Height - 40);
                    }
                }
                return ScreenHelper.GetHandleInsideScreenBounds(MainWindow.Instance.Handle, false);
            }
        }
        /// <summary>
        /// Set at the end of the constructor, so it refers to the most recently constructed dialog.
        /// </summary>
        public static CameraPreviewDialog Instance
        {
            get;
            private set;
        }

        /// <summary>
        /// Window bounds truncated to ints, in the same coordinate space as GetMousePosition; the
        /// drag code records and writes bounds through it.
        /// </summary>
        private Rectangle Bounds
        {
            get
            {
                return new Rectangle((int)Left, (int)Top, (int)Width, (int)Height);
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
        /// Like the Bounds setter but keeps fractional values; the rectangle resize path writes
        /// through it so ratio-derived sizes are not truncated.
        /// </summary>
        public void SetWindowSize(double left, double top, double width, double height)
        {
            Left = left;
            Top = top;
            Width = width;
            Height = height;
        }

        #endregion

        #region methods

        #region construction
        /// <summary>
        /// Sets up the frame style, then sizes and places the window before it is first shown. VM
        /// is dereferenced here, so the DataContext must already be supplied by InitializeComponent
        /// or this throws.
        /// </summary>
        public CameraPreviewDialog()
        {
            InitializeComponent();

            // On Windows 10 a WindowChrome with a -1 glass frame and zero caption and resize
            // borders removes the system frame; elsewhere per-pixel transparency is used instead.
            // Both must be set before the window is shown.
            if (AppSettings.IsWin10)
            {
                WindowChrome.SetWindowChrome(this, new WindowChrome()
                {
                    GlassFrameThickness = new Thickness(-1),
                    CaptionHeight = 0,
                    ResizeBorderThickness = new Thickness(0)
                });
            }
            else
            {
                AllowsTransparency = true;
            }

            Loaded += OnLoaded;
            // Full initialisation: chooses a size from the view model and the placement region,
            // then places the window at the configured corner.
            InitBounds(true);
            // The border stays hidden until UpdateImageSizeByFrame receives the first frame size
            // and makes it visible.
            VM.IsBorderVisible = false;
            Icon = MainWindow.Instance.Icon;
            Instance = this;
        }

        /// <summary>
        /// Flashes the blue border once: a single 500 ms run that makes it Visible at 100 ms and
        /// Hidden at 400 ms. With the default HoldEnd fill the border stays at the last key frame's
        /// value, Hidden, after the run.
        /// </summary>
        public void AnimateBorder()
        {
            //闪烁响应
            ObjectAnimationUsingKeyFrames ani = new ObjectAnimationUsingKeyFrames();
            ani.Duration = new TimeSpan(0, 0, 0, 0, 500);
            ani.RepeatBehavior = new RepeatBehavior(1);

            DiscreteObjectKeyFrame showFrame = new DiscreteObjectKeyFrame(Visibility.Visible, KeyTime.FromTimeSpan(new TimeSpan(0, 0, 0, 0, 100)));
            DiscreteObjectKeyFrame hideFrame = new DiscreteObjectKeyFrame(Visibility.Hidden, KeyTime.FromTimeSpan(new TimeSpan(0, 0, 0, 0, 400)));

            ani.KeyFrames.Add(showFrame);
            ani.KeyFrames.Add(hideFrame);
            blueBorder.BeginAnimation(UIElement.VisibilityProperty, ani);
        }

        /// <summary>
        /// Wires the view model to this window and builds the preview thread; it runs once the
        /// window is loaded because CreatePreviewCtrlOnWorkerThread needs previewCtrlWrapper to
        /// exist.
        /// </summary>
        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // Clearing Owner makes the window unowned, so it no longer minimizes, closes or stacks
            // with another window as an owned window does.
            Owner = null;

            if (VM != null)
            {
                VM.CameraPreviewDialogWindow = this;

                // The view model calls these with frame sizes and raw frames from its own threads,
                // which is why the frame handler marshals to the preview and window dispatchers.
                VM.UpdateImageSizeByFrameHandler = new Action<double, double>(this.UpdateImageSizeByFrame);
                VM.CameraDeviceNewFrameHandler = new Action<IntPtr, int, int, bool>(this.OnWebcamDeviceNewFrame);
                VM.PropertyChanged += OnDataContextPropertyChanged;

                // The screenshot notification may arrive off the UI thread, so the flash is
                // invoked synchronously on the application dispatcher, which owns blueBorder.
                VM.NotifyScreenshotSuccessHandler = () =>
                {
                    Application.Current.Dispatcher.Invoke((Action)(() =>
                    {
                        AnimateBorder();
                    }));
                };
            }

            WindowExt.DisableAltF4(this);
            WindowExt.DisableMaxmizebox(this, true);

            // Blocks until the preview thread has built its visual tree, then places the
            // HostVisual in the layout.
            previewCtrlWrapper.Child = CreatePreviewCtrlOnWorkerThread();

            // Subscribed only after previewCtrl exists, so every later border resize reaches
            // UpdatePreviewCtrlSize.
            border.SizeChanged += Border_SizeChanged;
        }

        /// <summary>
        /// Shows either the close or the minimize button, depending on ShowMinButton, plus the flip
        /// button while the pointer is over the window.
        /// </summary>
        protected override void OnMouseEnter(MouseEventArgs e)
        {
            base.OnMouseEnter(e);
            if (!VM.ShowMinButton)
                btnClose.Visibility = Visibility.Visible;
            else
                btnMin.Visibility = Visibility.Visible;
            btnLefRightFlip.Visibility = Visibility.Visible;
        }

        /// <summary>
        /// Cancelling and hiding keeps the window, its handlers and its preview thread alive for
        /// reuse; clearing RecordWebcamEnabled records that the webcam is no longer wanted.
        /// </summary>
        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            UIRecOptions.Instance.RecordWebcamEnabled = false;
            e.Cancel = true;
            this.Hide();
        }

        protected override void OnMouseLeave(MouseEventArgs e)
        {
            base.OnMouseLeave(e);
            btnClose.Visibility = Visibility.Hidden;
            btnMin.Visibility = Visibility.Hidden;
            btnLefRightFlip.Visibility = Visibility.Hidden;
        }

        /// <summary>
        /// Starts a drag unless the press lands on the close or flip button, so their clicks are
        /// not swallowed by mouse capture.
        /// </summary>
        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);

            if (WindowExt.GetControlBounds(this, btnClose).Contains(e.GetPosition(this)))
                return;
            if (WindowExt.GetControlBounds(this, btnLefRightFlip).Contains(e.GetPosition(this)))
                return;

            mouseIsDown = true;
            sizeChangeRecord = true;
            locationChangeRecord = true;
            // Pointer and bounds are recorded in the same screen-based space so later moves can be
            // measured against them without drift.
            mouseDownPos = GetMousePosition(e);
            mouseDownBounds = this.Bounds;
            mouseMovingType = GetMovingType(e.GetPosition(this));
            mouseDownScreenBounds = ScreenHelper.GetAllScreenBounds();
            // Capture keeps mouse moves and the button-up arriving even when the pointer leaves
            // the window during the drag.
            CaptureMouse();
        }

        /// <summary>
        /// Without a pressed button only the cursor shape follows the zone under the pointer;
        /// during a drag the client point is truncated to ints and the bounds are recomputed, and
        /// the update methods add Left and Top back to it.
        /// </summary>
        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);

            if (!mouseIsDown)
            {
                UpdateCursor(e.GetPosition(this));
            }
            else
            {
                System.Windows.Point pt = e.GetPosition(this);
                UpdateBoundsDriect(new Point((int)pt.X, (int)pt.Y));
            }
        }

        /// <summary>
        /// Ends the drag, resets the hit zone to None so stray moves do nothing, releases capture
        /// and then snaps the window to a nearby screen edge.
        /// </summary>
        protected override void OnMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonUp(e);
            mouseIsDown = false;
            sizeChangeRecord = false;
            locationChangeRecord = false;
            mouseMovingType = (int)MouseMoveType.None;
            ReleaseMouseCapture();

            CheckToDock();
        }

        /// <summary>
        /// Starts the preview thread and returns a HostVisual whose content lives on that thread.
        /// The thread is a background thread, so it does not keep the process alive; WaitOne holds
        /// the UI thread until the worker has assigned previewCtrl, so callers can rely on it being
        /// set.
        /// </summary>
        private Visual CreatePreviewCtrlOnWorkerThread()
        {
            HostVisual hostVisual = new HostVisual();
            AutoResetEvent notify = new AutoResetEvent(false);

            previewThread = new Thread(() => PreviewWorkerThreadProc(hostVisual, notify));
            previewThread.SetApartmentState(ApartmentState.STA);
            previewThread.IsBackground = true;
            previewThread.Start();

            notify.WaitOne();

            return hostVisual;
        }

        /// <summary>
        /// Runs on previewThread: connects an Image to hostVisual through a
        /// VisualTargetPresentationSource, signals the UI thread, then enters the dispatcher loop.
        /// Dispatcher.Run does not return while the dispatcher is running, which keeps the thread
        /// alive to serve Invoke calls.
        /// </summary>
        private void PreviewWorkerThreadProc(HostVisual hostVisual, AutoResetEvent notify)
        {
            VisualTargetPresentationSource source = new VisualTargetPresentationSource(hostVisual);
            previewCtrl = new Image() { Stretch = Stretch.Uniform };
            source.RootVisual = previewCtrl;

            notify.Set();

            Dispatcher.Run();
        }

        private void Border_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            UpdatePreviewCtrlSize();
        }
        /// <summary>
        /// Fits previewCtrl to the border's actual size, invoking synchronously on the preview
        /// thread; nothing happens while the border has no size or previewCtrl is not yet created,
        /// and Dispatcher.FromThread yields null when the thread has no dispatcher.
        /// </summary>
        public void UpdatePreviewCtrlSize()
        {
            double w = 0;
            double h = 0;
            w = border.ActualWidth;
            h = border.ActualHeight;
            if (w > 0 && h > 0 && previewCtrl != null)
            {
                // For the circle shape the image is scaled so its shorter side matches the
                // circle's diameter; the longer side overflows, a negative margin centres it, and
                // an ellipse clip cuts the circle out of the middle.
                if (VM != null && VM.PreviewShape == "Circle")
                {
                    Dispatcher.FromThread(previewThread)?.Invoke(new System.Action(() =>
                      {
                          previewCtrl.Height = h;
                          // Without a usable webcam only the height is set, and the width and clip
                          // stay as they were.
                          if (UIRecOptions.Instance.CanRecordWebcam && UIRecOptions.Instance.SelectedWebCamDevice != null)
                          {
                              double imgHeight, imgWidth;

                              imgHeight = UIRecOptions.Instance.SelectedWebCamDevice.SelectedProperty.FrameSize.Height;
                              imgWidth = UIRecOptions.Instance.SelectedWebCamDevice.SelectedProperty.FrameSize.Width;

                              // Landscape frame. Example: border height 200 with a 640x360 frame
                              // gives width 200/360*640 ≈ 355.6, margin (355.6 - 200)/2 ≈ 77.8, a
                              // left margin of -77.8 and a clip of radius 100 centred at (177.8,
                              // 100), which is the middle of the image.
                              if (imgWidth >= imgHeight)
                              {
                                  double controlSize = previewCtrl.Height;
                                  double imgSize = (previewCtrl.Height / imgHeight) * imgWidth;
                                  previewCtrl.Width = imgSize;

                                  double radius = controlSize / 2;

                                  double margin = (imgSize - controlSize) > 0 ? ((imgSize - controlSize) / 2) : 0;
                                  previewCtrl.Margin = new Thickness(-margin, 0, 0, 0);
                                  previewCtrl.Clip = new EllipseGeometry(new System.Windows.Point(radius + margin, radius), radius, radius);
                              }
                              else
                              {

                                  // Portrait frame: the width is fixed to the border width and the
                                  // taller height overflows upward through a negative top margin,
                                  // with the clip centre moved down by the same amount.
                                  previewCtrl.Width = w;

                                  double controlSize = previewCtrl.Width;
                                  double imgSize = (previewCtrl.Width / imgWidth) * imgHeight;

                                  previewCtrl.Height = imgSize;

                                  double radius = controlSize / 2;

                                  double margin = (imgSize - controlSize) > 0 ? ((imgSize - controlSize) / 2) : 0;
                                  previewCtrl.Margin = new Thickness(0, -margin, 0, 0);
                                  previewCtrl.Clip = new EllipseGeometry(new System.Windows.Point(radius, radius + margin), radius, radius);
                              }
                          }
                      })
                    );
                }
                else
                {
                    // Rectangle shape: the image fills the border and any circle margin or clip
                    // left from an earlier shape is removed.
                    Dispatcher.FromThread(previewThread)?.Invoke(new System.Action(() =>
                    {
                        previewCtrl.Width = w;
                        previewCtrl.Height = h;
                        previewCtrl.Margin = new Thickness(0);
                        previewCtrl.Clip = null;
                    })
                  );
                }
            }
        }

        /// <summary>
        /// Renders one frame by one of two paths chosen by AppSettings.RecWebcamType, then resizes
        /// the window on the UI thread if the frame size changed.
        /// </summary>
        private void OnWebcamDeviceNewFrame(IntPtr buff, int width, int height, bool sizeChange)
        {
            bool updateSize = false;

            if (!IsVisibilile)
            {
                return;
            }

            // "rgb" path: the frame is read as 4 bytes per pixel and copied into a managed array
            // (640x480 gives 1,228,800 bytes), then written into a WriteableBitmap on the preview
            // thread.
            if (AppSettings.RecWebcamType == "rgb")
            {
                // A null buffer or a zero dimension would give an empty copy or bitmap, so such
                // frames are ignored.
                if (buff == IntPtr.Zero || width == 0 || height == 0)
                {
                    return;
                }

                // The first frame, or any size change, sets updateSize so the window is resized
                // below.
                if (rgbImageWidth != width || rgbImageHeight != height)
                {
                    rgbImageWidth = width;
                    rgbImageHeight = height;
                    updateSize = true;
                }

                var bufferLength = width * height * 4;
                byte[] buffByte = new byte[bufferLength];
                Marshal.Copy(buff, buffByte, 0, buffByte.Length);

                Dispatcher.FromThread(previewThread)?.Invoke(new System.Action(() =>
                {
                    UpdateWriteableBitmap(buffByte, width, height);
                    previewCtrl.Source = writableBitmap;
                }
                  ));
            }
            else
            {
                // Other path: frames are rendered through an FFMpegImageSource created lazily on
                // the preview thread, and only while previewCtrl is visible.
                Dispatcher.FromThread(previewThread)?.Invoke(new System.Action(() =>
                {
                    if (previewCtrl.IsVisible)
                    {
                        if (previewCtrl.Source == null)
                        {
                            previewCtrl.Source = new FFMpegImageSource();
                        }
                        try
                        {
                            FFMpegImageSource ffsource = previewCtrl.Source as FFMpegImageSource;
                            if (ffsource != null)
                            {
                                // SetupSurface is called again only when the frame size differs
                                // from the current surface, and the size change is flagged for the
                                // window resize.
                                if ((ffsource.YWidth != width || (ffsource.YHeight != height)))
                                {
                                    updateSize = true;
                                    ffsource.SetupSurface(width, height);
                                }
                                ffsource.Render(buff);
                            }
                        }
                        catch (Exception exp)
                        {
                            log.ErrorFormat("Error in render camera image: {0}.", exp.ToString());
                        }
                    }
                })); ;
            }

            // Invoke is synchronous, so a size change detected inside either preview-thread
            // callback is already in updateSize here. The resize runs on this window's own
            // dispatcher, which owns Width, Height, Left and Top.
            if (updateSize)
            {
                Dispatcher.Invoke((Action)(() =>
                {
                    UpdateImageSizeByFrame(width, height);
                    if (width != 0 && height != 0)
                    {
                        updateSize = false;
                    }
                }));
            }
        }


        /// <summary>
        /// Copies a Bgra32 frame into writableBitmap; it must run on previewThread, which owns the
        /// bitmap. The bitmap is recreated only when its size differs (at 96 dpi Width and Height
        /// equal the pixel size), and Lock, AddDirtyRect and Unlock publish the new pixels to the
        /// renderer.
        /// </summary>
        private void UpdateWriteableBitmap(byte[] buffByte, int width, int height)
        {
            try
            {
                if (writableBitmap == null || writableBitmap.Width != width || writableBitmap.Height != height)
                {
                    writableBitmap = new WriteableBitmap(width, height,
                        96d, 96d, PixelFormats.Bgra32, null);
                }

                writableBitmap.Lock();
                Marshal.Copy(buffByte, 0, writableBitmap.BackBuffer, buffByte.Length);
                writableBitmap.AddDirtyRect(new Int32Rect(0, 0, width, height));
            }
            finally
            {
                writableBitmap.Unlock();
            }
        }

        /// <summary>
        /// Snaps the window to the edges of the screen that VM.CheckNeedDock returns, or does
        /// nothing when it returns an empty rectangle. An edge inset by offset within margin of a
        /// screen edge snaps so the window overhangs by offset. Example: screen right 1920, Width
        /// 300, Left 1625 gives deltaLeftA = 1625 + 300 - 8 - 1920 = -3, inside ±10, so Left
        /// becomes 1628.
        /// </summary>
        private void CheckToDock()
        {
            Rectangle screenBounds = VM.CheckNeedDock();
            if (screenBounds.IsEmpty)
                return;

            screenBounds = CoordinateHelper.ToDeviceIndependent(screenBounds);

            double margin = 10;
            double offset = 8;
            double deltaLeftA = Left + Width - offset - screenBounds.Right;
            double deltaLeftB = Left + offset - screenBounds.Left;

            // Right edge is tested before left, so at most one horizontal snap applies; the
            // vertical pair below works the same way with bottom tested first.
            if (deltaLeftA > -margin && deltaLeftA < margin)
            {
                Left = screenBounds.Right - Width + offset;
            }
            else if (deltaLeftB > -margin && deltaLeftB < margin)
            {
                Left = screenBounds.Left - offset;
            }

            double deltaTopA = Top + Height - offset - screenBounds.Bottom;
            double deltaTopB = Top + offset - screenBounds.Top;

            if (deltaTopA > -margin && deltaTopA < margin)
            {
                Top = screenBounds.Bottom - Height + offset;
            }
            else if (deltaTopB > -margin && deltaTopB < margin)
            {
                Top = screenBounds.Top - offset;
            }
        }

        /// <summary>
        /// Reacts to view-model changes by property name string, so a renamed view-model property
        /// silently stops being handled here.
        /// </summary>
        private void OnDataContextPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // 初始化大小
            if (e.PropertyName == "WebcamPostion")
            {
                // A position change re-places the window at the new corner without changing its
                // size.
                InitBounds(false);
            }
            else if (e.PropertyName == "CameraFrame")
            {
                // The preview is hidden while there is no camera frame. The visibility is applied
                // on the preview thread.
                bool hasCameraFrame = VM?.CameraFrame != null;
                Dispatcher.FromThread(previewThread)?.Invoke(new System.Action(() =>
                {
                    previewCtrl.Visibility = hasCameraFrame ? Visibility.Visible : Visibility.Hidden;
                }));
            }
            else if (e.PropertyName == "IsVisible")
            {
                // Showing restores a minimized window; hiding only stops frame rendering through
                // IsVisibilile.
                IsVisibilile = VM.IsVisible;
                if (IsVisibilile)
                {
                    SystemCommands.RestoreWindow(this);
                }
            }
            else if (e.PropertyName == "PreviewShape")
            {
                //改变预览形状
                if (UIRecOptions.Instance.SelectedWebCamDevice != null)
                {
                    UpdateImageSizeByFrame(UIRecOptions.Instance.SelectedWebCamDevice.SelectedProperty.FrameSize.Width, UIRecOptions.Instance.SelectedWebCamDevice.SelectedProperty.FrameSize.Height);
                }
            }
        }

        #endregion

        #region resizing/moving
        /// <summary>
        /// Makes the border visible and resizes the window to the frame's aspect ratio (square for
        /// the circle shape, because w is replaced by h), keeping the corner chosen by
        /// WebcamPostion fixed and then keeping the window inside its screen. A zero dimension
        /// falls back to the view model's or the default window size.
        /// </summary>
        private void UpdateImageSizeByFrame(double w, double h)
        {
            VM.IsBorderVisible = true;
            if (VM != null && VM.PreviewShape == "Circle")
            {
                w = h;
            }
            if (w == 0 || h == 0)
            {
                if (VM != null)
                {
                    Width = VM.WindowWidth;
                    Height = VM.WindowHeight;
                }
                else
                {
                    Width = CameraPreviewDialog.DefaultShowWidth;
                    Height = CameraPreviewDialog.DefaultShowHeight;
                }
                return;
            }

            // Bounds are taken before CalculateSize changes Height, so the anchoring below
            // measures from the old edges.
            Rect currentBounds = WindowExt.GetBounds(this);
            Rectangle screenBounds = ScreenHelper.GetHandleInsideScreenBounds(WindowExt.GetHandle(this), false);
            screenBounds = CoordinateHelper.ToDeviceIndependent(screenBounds);

            CameraPostion pos = VM != null ? VM.WebcamPostion : default(CameraPostion);

            CalculateSize(Width, w, h);

            double top = 0;

            // Top positions keep the top edge, bottom positions keep the bottom edge, and any
            // other position keeps the vertical centre. Example: BottomRight with an old bottom of
            // 1000 and a new Height of 250 gives top 750.
            if (pos == CameraPostion.LeftTop || pos == CameraPostion.TopRight) // 上
            {
                top = currentBounds.Top;
            }
            else if (pos == CameraPostion.LeftBottom || pos == CameraPostion.BottomRight) // 下
            {
                top = currentBounds.Bottom - Height;
            }
            else
            {
                top = currentBounds.Top + currentBounds.Height / 2 - Height / 2;
            }

            // Clamps into the screen that holds the window; the top-edge test comes first.
            if (top < screenBounds.Top)
            {
                top = screenBounds.Top;
            }
            else if (top + Height > screenBounds.Bottom)
            {
                top = screenBounds.Bottom - Height;
            }

            Top = top;

            double left = 0;

            // Left positions keep the left edge, right positions keep the right edge, and any
            // other position keeps the horizontal centre, clamped the same way.
            if (pos == CameraPostion.LeftTop || pos == CameraPostion.LeftBottom) // 左上，左下
            {
                left = currentBounds.Left;
            }
            else if (pos == CameraPostion.TopRight || pos == CameraPostion.BottomRight) // 右上，右下
            {
                left = currentBounds.Right - Width;
            }
            else
            {
                left = currentBounds.Left + currentBounds.Width / 2 - Width / 2;
            }

            if (left < screenBounds.Left)
            {
                left = screenBounds.Left;
            }
            else if (left + Width > screenBounds.Right)
            {
                left = screenBounds.Right - Width;
            }

            Left = left;
        }

        /// <summary>
        /// Sets Height from currentWidth so the content inside the border margins keeps the frame's
        /// aspect ratio; only Height changes. Example: Width 340, horizontal margins 10+10, a
        /// 640x480 frame and vertical margins 10+10 give content 320 * 480/640 = 240 and Height
        /// 260.
        /// </summary>
        private void CalculateSize(double currentWidth, double resolutionWidth, double resolutionHeight)
        {
            double newWidth = (currentWidth - (border.Margin.Left + border.Margin.Right)) * resolutionHeight / resolutionWidth;
            Height = newWidth + border.Margin.Top + border.Margin.Bottom;
        }

        /// <summary>
        /// Places the window at the WebcamPostion corner of PlacementRegion, converted to
        /// device-independent units, and with modifySize also chooses its size first.
        /// </summary>
        private void InitBounds(bool modifySize)
        {
            CameraPostion pos = VM != null ? VM.WebcamPostion : CameraPostion.LeftTop;
            Rectangle screenBounds = PlacementRegion;
            screenBounds = CoordinateHelper.ToDeviceIndependent(screenBounds);

            if (modifySize)
            {
                // The chosen height is always either half or all of WindowHeight: half when a
                // third of the region is smaller than half of WindowHeight. Example: WindowHeight
                // 360 in a 1080-high region gives 360 >= 180, so 360; in a 300-high region 100 <
                // 180, so 180.
                double height = screenBounds.Height / 3;
                if (VM != null)
                {
                    height = height < (VM.WindowHeight / 2) ? (VM.WindowHeight / 2) : VM.WindowHeight;
                }
                else
                {
                    height = height < (CameraPreviewDialog.DefaultShowHeight / 2) ? (CameraPreviewDialog.DefaultShowHeight / 2) : CameraPreviewDialog.DefaultShowHeight;

                }

                double width = screenBounds.Width / 4;
                if (VM != null)
                {
                    width = width < (VM.WindowWidth / 2) ? (VM.WindowWidth / 2) : VM.WindowWidth;
                    // For the circle shape the width copies the chosen height, so the window
                    // starts square.
                    width = VM.PreviewShape == "Circle" ? height : width;
                }
                else
                {
                    width = width < (CameraPreviewDialog.DefaultShowWidth / 2) ? (CameraPreviewDialog.DefaultShowWidth / 2) : CameraPreviewDialog.DefaultShowWidth;

                }

                // The border margins are added on top of the content size; when PreviewWebcamShape
                // is 0 the width takes the top and bottom margins rather than the left and right
                // ones.
                if (AppSettings.PreviewWebcamShape == 0)
                {
                    Width = width + border.Margin.Top + border.Margin.Bottom;
                    Height = height + border.Margin.Top + border.Margin.Bottom;
                }
                else
                {
                    Width = width + border.Margin.Left + border.Margin.Right;
                    Height = height + border.Margin.Top + border.Margin.Bottom;
                }

            }

            double left, top;

            // Each corner aligns the matching window edges with the region edges; Center and any
            // unknown value centre the window in the region.
            switch (pos)
            {
                case CameraPostion.LeftTop:
                    left = screenBounds.Left;
                    top = screenBounds.Top;
                    break;

                case CameraPostion.TopRight:
                    left = screenBounds.Right - Width;
                    top = screenBounds.Top;
                    break;

                case CameraPostion.LeftBottom:
                    left = screenBounds.Left;
                    top = screenBounds.Bottom - Height;
                    break;

                case CameraPostion.BottomRight:
                    left = screenBounds.Right - Width;
                    top = screenBounds.Bottom - Height;
                    break;

                case CameraPostion.Center:
                default:
                    left = screenBounds.Left + (screenBounds.Width - Width) / 2;
                    top = screenBounds.Top + (screenBounds.Height - Height) / 2;
                    break;
            }

            Left = left;
            Top = top;
        }

        /// <summary>
        /// Converts a client point to the same space as Bounds by adding Left and Top, truncating
        /// to ints.
        /// </summary>
        private Point GetMousePosition(MouseEventArgs e)
        {
            System.Windows.Point pt = e.GetPosition(this);
            return new Point((int)(Left + pt.X), (int)(Top + pt.Y));
        }
        /// <summary>
        /// Classifies a client point into a MouseMoveType zone; the result drives
        /// UpdateBoundsForPersent and UpdateBoundsShift, and UpdateCursor repeats the same tests,
        /// so the two must change together. Anything outside the resize zones is Center, which
        /// means move.
        /// </summary>
        private int GetMovingType(System.Windows.Point pt)
        {
            if (VM.PreviewShape == "Circle")
            {
                // The four derived values split each axis at fractions of the half-width. Example:
                // Width 200 gives 7.6, 61.8, 138.2 and 192.4, so the top-left diagonal zone covers
                // x and y from 7.6 to 61.8.
                double weiyi = 0.924;
                double weiyi2 = 0.382;
                double weiyilen = (Width / 2) * weiyi;
                double weiyi2len = (Width / 2) * weiyi2;
                double twoweiyibian = Width / 2 - weiyilen;
                double twoweiyi2bian = Width / 2 - weiyi2len;
                double threeweiyibian = Width / 2 + weiyi2len;
                double threeweiyi2bian = Width / 2 + weiyilen;

                double corssizelen = borderSize;
                Rectangle bounds = this.Bounds;

                // The centre uses the width for both axes, so the circle is taken as Width across
                // even if Height differs; iscrossmove is true only within borderSize of the rim or
                // outside it.
                System.Windows.Point centre = new System.Windows.Point(bounds.X + bounds.Width / 2d, bounds.Y + bounds.Width / 2d);
                System.Windows.Point curpos = new System.Windows.Point(pt.X + bounds.Left, pt.Y + bounds.Top);
                double radius = bounds.Width / 2d;
                double distanceFromCentre = Math.Sqrt((centre.X - curpos.X) * (centre.X - curpos.X) + (centre.Y - curpos.Y) * (centre.Y - curpos.Y));
                bool iscrossmove = radius - distanceFromCentre <= borderSize;
                // Diagonal zones are tested before the side bands, so a point in both reports a
                // corner.
                if (twoweiyibian <= pt.X && pt.X <= twoweiyi2bian && twoweiyibian <= pt.Y && pt.Y <= twoweiyi2bian && iscrossmove) return (int)MouseMoveType.TopLeft;
                if (threeweiyibian <= pt.X && pt.X <= threeweiyi2bian && threeweiyibian <= pt.Y && pt.Y <= threeweiyi2bian && iscrossmove) return (int)MouseMoveType.BottomRight;
                if (twoweiyibian <= pt.X && pt.X <= twoweiyi2bian && threeweiyibian - corssizelen <= pt.Y && pt.Y <= threeweiyi2bian && iscrossmove) return (int)MouseMoveType.BottomLeft;
                if (threeweiyibian <= pt.X && pt.X <= threeweiyi2bian && twoweiyibian <= pt.Y && pt.Y <= twoweiyi2bian && iscrossmove) return (int)MouseMoveType.TopRight;


                if (pt.X < twoweiyibian + corssizelen && iscrossmove) return (int)MouseMoveType.LeftVertical;
                if (pt.X > threeweiyi2bian - corssizelen && iscrossmove) return (int)MouseMoveType.RightVertical;

                if (pt.Y < twoweiyibian + corssizelen && iscrossmove) return (int)MouseMoveType.TopHorizental;
                if (pt.Y > threeweiyi2bian - corssizelen && iscrossmove) return (int)MouseMoveType.BottomHorizental;
            }
            else
            {
                // Rectangle shape: bands borderSize wide along each edge, with corners where two
                // bands meet; the left band is tested first, then the right, then top and bottom.
                if (pt.X < borderSize)
                {
                    if (pt.X < borderSize && pt.Y < borderSize)
                    {
                        return (int)MouseMoveType.TopLeft;
                    }
                    else if (pt.X < borderSize && pt.Y > Height - borderSize)
                    {
                        return (int)MouseMoveType.BottomLeft;
                    }
                    else
                    {
                        return (int)MouseMoveType.LeftVertical;
                    }
                }
                else if (pt.X > Width - borderSize)
                {
                    if (pt.X > Width - borderSize && pt.Y < borderSize)
                    {
                        return (int)MouseMoveType.TopRight;
                    }
                    else if (pt.X > Width - borderSize && pt.Y > Height - borderSize)
                    {
                        return (int)MouseMoveType.BottomRight;
                    }
                    else
                    {
                        return (int)MouseMoveType.RightVertical;
                    }
                }
                else if (pt.Y < borderSize)
                {
                    return (int)MouseMoveType.TopHorizental;
                }
                else if (pt.Y > Height - borderSize)
                {
                    return (int)MouseMoveType.BottomHorizental;
                }
            }

            return (int)MouseMoveType.Center;
        }

        /// <summary>
        /// Shows an arrow over the visible buttons; the close button's bounds are tested whenever
        /// either the close or the minimize button is visible.
        /// </summary>
        private void UpdateCursor(System.Windows.Point pt)
        {
            if (((btnClose.IsVisible || btnMin.IsVisible) && WindowExt.GetControlBounds(this, btnClose).Contains(pt)) ||
                (btnLefRightFlip.IsVisible && WindowExt.GetControlBounds(this, btnLefRightFlip).Contains(pt)))
            {
                this.Cursor = Cursors.Arrow;
                return;
            }

            if (VM.PreviewShape == "Circle")
            {
                double weiyi = 0.924;
                double weiyi2 = 0.382;
                double weiyilen = (Width / 2) * weiyi;
                double weiyi2len = (Width / 2) * weiyi2;
                double twoweiyibian = Width / 2 - weiyilen;
                double twoweiyi2bian = Width / 2 - weiyi2len;
                double threeweiyibian = Width / 2 + weiyi2len;
                double threeweiyi2bian = Width / 2 + weiyilen;

                double corssizelen = borderSize;
                Rectangle bounds = this.Bounds;

                System.Windows.Point centre = new System.Windows.Point(bounds.X + bounds.Width / 2d, bounds.Y + bounds.Width / 2d);
                System.Windows.Point curpos = new System.Windows.Point(pt.X + bounds.Left, pt.Y + bounds.Top);
                double radius = bounds.Width / 2d;
                double distanceFromCentre = Math.Sqrt((centre.X - curpos.X) * (centre.X - curpos.X) + (centre.Y - curpos.Y) * (centre.Y - curpos.Y));
                bool iscrossmove = radius - distanceFromCentre <= borderSize;
                // The same zone tests as GetMovingType: top-left or bottom-right diagonal gives
                // the NW-SE cursor, the other two diagonals NE-SW, then the side bands, and the
                // rest shows the move cursor.
                if (twoweiyibian <= pt.X && pt.X <= twoweiyi2bian && twoweiyibian <= pt.Y && pt.Y <= twoweiyi2bian && iscrossmove || threeweiyibian <= pt.X && pt.X <= threeweiyi2bian && threeweiyibian <= pt.Y && pt.Y <= threeweiyi2bian && iscrossmove)
                {
                    this.Cursor = Cursors.SizeNWSE;
                    return;
                }
                else if (twoweiyibian <= pt.X && pt.X <= twoweiyi2bian && threeweiyibian - corssizelen <= pt.Y && pt.Y <= threeweiyi2bian && iscrossmove || threeweiyibian <= pt.X && pt.X <= threeweiyi2bian && twoweiyibian <= pt.Y && pt.Y <= twoweiyi2bian && iscrossmove)
                {
                    this.Cursor = Cursors.SizeNESW;
                    return;
                }
                if ((pt.X < twoweiyibian + corssizelen || pt.X > threeweiyi2bian - corssizelen) && iscrossmove)
                {
                    this.Cursor = Cursors.SizeWE;
                    return;
                }
                if ((pt.Y < twoweiyibian + corssizelen || pt.Y > threeweiyi2bian - corssizelen) && iscrossmove)
                {
                    this.Cursor = Cursors.SizeNS;
                    return;
                }
                this.Cursor = Cursors.SizeAll;
            }
            else
            {
                // Rectangle shape: corners are tested before sides, matching the order of
                // GetMovingType.
                if ((pt.X < borderSize && pt.Y < borderSize) || (pt.X > Width - borderSize && pt.Y > Height - borderSize))
                {
                    this.Cursor = Cursors.SizeNWSE;
                }
                else if ((pt.X < borderSize && pt.Y > Height - borderSize) || (pt.X > Width - borderSize && pt.Y < borderSize))
                {
                    this.Cursor = Cursors.SizeNESW;
                }
                else if (pt.X < borderSize || pt.X > Width - borderSize)
                {
                    this.Cursor = Cursors.SizeWE;
                }
                else if (pt.Y < borderSize || pt.Y > Height - borderSize)
                {
                    this.Cursor = Cursors.SizeNS;
                }
                else
                {
                    this.Cursor = Cursors.SizeAll;
                }
            }
        }

        /// <summary>
        /// Circle windows resize around their centre through UpdateBoundsShift; rectangles keep the
        /// camera ratio through UpdateBoundsForPersent.
        /// </summary>
        private void UpdateBoundsDriect(Point pt)
        {
            if (VM.PreviewShape == "Circle")
            {
                UpdateBoundsShift(pt);
            }
            else
            {
                UpdateBoundsForPersent(pt);
            }

            // Each flag is cleared on the first move of its kind, so after a drag it shows whether
            // that kind of change has happened yet.
            if (sizeChangeRecord && mouseMovingType != (int)MouseMoveType.Center)
            {
                sizeChangeRecord = false;
            }

            if (locationChangeRecord && mouseMovingType == (int)MouseMoveType.Center)
            {
                locationChangeRecord = false;
            }
        }

        /// <summary>
        /// Recomputes the rectangle bounds from the state recorded at button down rather than from
        /// the current bounds, so repeated moves do not accumulate rounding. The aspect ratio comes
        /// from the selected device's frame size, which must be non-null, or from the recorded
        /// bounds when the frame height is 0.
        /// </summary>
        private void UpdateBoundsForPersent(Point pt)
        {
            pt = new Point(pt.X + (int)Left, pt.Y + (int)Top);
            Rectangle originalBounds = mouseDownBounds;
            Rectangle newBounds = Rectangle.Empty;
            Point mouseDown = mouseDownPos;
            Rectangle mdsb = mouseDownScreenBounds;
            double x, y, w, h;
            double ratio = 0;
            if (UIRecOptions.Instance.SelectedWebCamDevice.SelectedProperty.FrameSize.Height != 0)
            {
                ratio = UIRecOptions.Instance.SelectedWebCamDevice.SelectedProperty.FrameSize.Width * 1.0 / UIRecOptions.Instance.SelectedWebCamDevice.SelectedProperty.FrameSize.Height;
            }
            if (ratio == 0)
            {
                ratio = (double)originalBounds.Width / (double)originalBounds.Height;
            }

            switch (mouseMovingType)
            {
                // Left-side drags keep the right edge fixed. Example: right edge 800 and pointer X
                // 500 give x 500 and w 300; with a 16:9 ratio and no margins h is 168.75, so y is
                // the old bottom minus 168.75.
                case (int)MouseMoveType.TopLeft:
                case (int)MouseMoveType.LeftVertical:
                    // X is kept at or right of the screen's left edge and leaves at least minWidth
                    // up to the fixed right edge.
                    x = pt.X < mdsb.Left ? mdsb.Left : (originalBounds.Right - pt.X < minWidth) ? (originalBounds.Right - minWidth) : pt.X;
                    w = originalBounds.Right - x;
                    h = GetSizeLength(false, w, ratio);
                    // When the old bottom lies below the screen, the bottom is pinned to the
                    // screen bottom instead.
                    y = (originalBounds.Bottom > mdsb.Bottom) ? (mdsb.Bottom - h) : (originalBounds.Bottom - h);

                    // If the new top would leave the screen, the top is pinned and the width is
                    // derived back from the height, so the ratio holds.
                    if (y <= mdsb.Top)
                    {
                        y = mdsb.Top;
                        h = originalBounds.Bottom - y;

                        w = GetSizeLength(true, h, ratio);

                        x = originalBounds.Right - w;
                    }

                    break;

                // The top edge follows the pointer and the right edge stays fixed; the width
                // follows the height, and hitting the screen's left edge recomputes the height
                // from the width instead.
                case (int)MouseMoveType.TopHorizental:
                    y = (pt.Y < mdsb.Top) ? mdsb.Top : (originalBounds.Bottom - pt.Y < minHeight) ? (originalBounds.Bottom - minHeight) : pt.Y;
                    h = (originalBounds.Bottom > mdsb.Bottom) ? (mdsb.Bottom - y) : (originalBounds.Bottom - y);

                    w = GetSizeLength(true, h, ratio);
                    x = originalBounds.Right - w;
                    if (x <= mdsb.Left)
                    {
                        x = mdsb.Left;
                        w = originalBounds.Right - mdsb.Left;
                        h = GetSizeLength(false, w, ratio);

                        y = originalBounds.Bottom - h;

                    }

                    break;

                // Right-side drags keep the left edge fixed; the width follows the pointer and is
                // limited to the screen's right edge and minWidth.
                case (int)MouseMoveType.TopRight:
                case (int)MouseMoveType.RightVertical:
                    x = originalBounds.Left;
                    w = pt.X > mdsb.Right ? (mdsb.Right - x) : (pt.X - x < minWidth) ? minWidth : (pt.X - x);
                    h = GetSizeLength(false, w, ratio);

                    y = (originalBounds.Bottom > mdsb.Bottom) ? (mdsb.Bottom - h) : (originalBounds.Bottom - h);
                    if (y <= mdsb.Top)
                    {
                        y = mdsb.Top;
                        h = originalBounds.Bottom - y;

                        w = GetSizeLength(true, h, ratio);
                        x = originalBounds.Left;
                    }
                    break;

                // Move keeps the size and shifts the window by the pointer offset since button
                // down, clamped onto the screen. Example: left 100, press at X 150, pointer at 180
                // gives x 130.
                case (int)MouseMoveType.Center:
                    w = originalBounds.Width;
                    h = originalBounds.Height;
                    x = CheckX(originalBounds.Left + pt.X - mouseDown.X, (int)w, mdsb);
                    y = CheckY(originalBounds.Top + pt.Y - mouseDown.Y, (int)h, mdsb);
                    break;
                // Bottom-left drags keep the top and right edges; if the derived height runs past
                // the screen bottom it is capped there and the width derived from it.
                case (int)MouseMoveType.BottomLeft:
                    x = pt.X < mdsb.Left ? mdsb.Left : (originalBounds.Right - pt.X < minWidth) ? (originalBounds.Right - minWidth) : pt.X;
                    y = originalBounds.Top;
                    w = originalBounds.Right - x;
                    h = GetSizeLength(false, w, ratio);

                    if (y + h >= mdsb.Bottom)
                    {
                        y = originalBounds.Top;
                        h = mdsb.Bottom - y;
                        w = GetSizeLength(true, h, ratio);
                        x = originalBounds.Right - w;
                    }
                    break;
                // The bottom edge follows the pointer from the fixed top; if the derived width
                // runs past the screen's right edge it is capped there and the height derived from
                // it.
                case (int)MouseMoveType.BottomHorizental:
                    x = originalBounds.Left;
                    y = originalBounds.Top;
                    h = pt.Y > mdsb.Bottom ? (mdsb.Bottom - y) : (pt.Y < y + minHeight) ? (minHeight) : (pt.Y - y);
                    w = GetSizeLength(true, h, ratio);
                    if (x + w >= mdsb.Right)
                    {
                        y = originalBounds.Top;
                        w = mdsb.Right - originalBounds.Left;
                        h = GetSizeLength(false, w, ratio);
                        x = mdsb.Right - w;
                    }

                    break;
                // Bottom-right drags keep the top-left corner; a height past the screen bottom is
                // capped and the width derived from it.
                case (int)MouseMoveType.BottomRight:
                    x = originalBounds.Left;
                    w = pt.X > mdsb.Right ? (mdsb.Right - x) : (pt.X - x < minWidth) ? minWidth : (pt.X - x);
                    y = originalBounds.Top;
                    h = GetSizeLength(false, w, ratio);

                    if (y + h >= mdsb.Bottom)
                    {
                        y = originalBounds.Top;
                        h = mdsb.Bottom - y;
                        w = GetSizeLength(true, h, ratio);
                        x = originalBounds.Left;
                    }
                    break;

                // An unknown zone yields zero size, which the check below treats as no change.
                default:
                    h = w = y = x = 0;
                    break;
            }

            // Only a positive size is applied, and SetWindowSize keeps the fractional values.
            if (w > 0 && h > 0)
            {
                Rectangle bounds = new Rectangle((int)x, (int)y, (int)w, (int)h);
                bounds.Intersect(mdsb);
                SetWindowSize(x, y, w, h);
            }
        }

        /// <summary>
        /// Converts one outer window dimension to the other so the content inside the border
        /// margins keeps ratio (width over height). Example: ratio 16/9, margins 10 on every side
        /// and a width of 340 give (340 - 20) / 1.78 + 20 = 200. With ratio 0 the selected device's
        /// frame size supplies it.
        /// </summary>
        public double GetSizeLength(bool isGetWidth, double value, double ratio = 0)
        {
            if (ratio == 0)
            {
                ratio = UIRecOptions.Instance.SelectedWebCamDevice.SelectedProperty.FrameSize.Width * 1.0 / UIRecOptions.Instance.SelectedWebCamDevice.SelectedProperty.FrameSize.Height;
            }

            if (isGetWidth)
            {
                return (value - (border.Margin.Top + border.Margin.Bottom)) * ratio + (border.Margin.Left + border.Margin.Right);
            }
            else
            {
                return (value - (border.Margin.Left + border.Margin.Right)) / ratio + (border.Margin.Top + border.Margin.Bottom);
            }
        }

        /// <summary>
        /// Circle resize in float math, from the state recorded at button down. YuanXin is the
        /// centre, taking the width for both axes, and r is its shortest distance to any edge of
        /// the screen bounds, which caps the radius so the circle stays on screen.
        /// </summary>
        private void UpdateBoundsShift(Point pt)
        {
            pt = new Point(pt.X + (int)Left, pt.Y + (int)Top);
            Rectangle originalBounds = mouseDownBounds;
            Rectangle newBounds = Rectangle.Empty;
            Point mouseDown = mouseDownPos;
            Rectangle mdsb = mouseDownScreenBounds;
            float x, y, w, h;
            float ratio = (float)originalBounds.Width / (float)originalBounds.Height;
            //圆心
            System.Windows.Point YuanXin = new System.Windows.Point(originalBounds.X + originalBounds.Width / 2d, originalBounds.Y + originalBounds.Width / 2d);
            // r measures to each edge of mdsb.
            double r = new[] { YuanXin.X - mdsb.Left, YuanXin.Y - mdsb.Top, mdsb.Right - YuanXin.X, mdsb.Bottom - YuanXin.Y }.Min();
            double distanceFromCentre = 0;
            double radius = 0;
            double newr = 0;
            switch (mouseMovingType)
            {
                // Corner drags keep the centre fixed and set the radius to the pointer's distance
                // from it, at least minWidth and at most r. Example: centre (500, 400) and pointer
                // (560, 480) give distance 100 and bounds (400, 300, 200, 200).
                case (int)MouseMoveType.TopLeft:
                    distanceFromCentre = Math.Sqrt((YuanXin.X - pt.X) * (YuanXin.X - pt.X) + (YuanXin.Y - pt.Y) * (YuanXin.Y - pt.Y));
                    radius = distanceFromCentre < minWidth ? minWidth : distanceFromCentre;
                    newr = radius < r ? radius : r;
                    x = (float)(YuanXin.X - newr);
                    y = (float)(YuanXin.Y - newr);
                    w = h = (float)(newr * 2);
                    break;

                // Side drags reuse the rectangle logic with the ratio of the recorded bounds
                // instead of the camera's frame ratio.
                case (int)MouseMoveType.LeftVertical:
                    x = pt.X < mdsb.Left ? mdsb.Left : (originalBounds.Right - pt.X < minWidth) ? (originalBounds.Right - minWidth) : pt.X;
                    w = originalBounds.Right - x;
                    h = w / ratio;
                    y = (originalBounds.Bottom > mdsb.Bottom) ? (mdsb.Bottom - h) : (originalBounds.Bottom - h);

                    if (y <= mdsb.Top)
                    {
                        y = mdsb.Top;
                        h = originalBounds.Bottom - y;
                        w = h * ratio;

                        x = originalBounds.Right - w;
                    }

                    break;

                case (int)MouseMoveType.TopHorizental:
                    y = (pt.Y < mdsb.Top) ? mdsb.Top : (originalBounds.Bottom - pt.Y < minHeight) ? (originalBounds.Bottom - minHeight) : pt.Y;
                    h = (originalBounds.Bottom > mdsb.Bottom) ? (mdsb.Bottom - y) : (originalBounds.Bottom - y);
                    w = h * ratio;
                    x = originalBounds.Right - w;
                    if (x <= mdsb.Left)
                    {
                        x = mdsb.Left;
                        w = originalBounds.Right - mdsb.Left;
                        h = w / ratio;
                        y = originalBounds.Bottom - h;
                    }

                    break;

                case (int)MouseMoveType.TopRight:
                    distanceFromCentre = Math.Sqrt((YuanXin.X - pt.X) * (YuanXin.X - pt.X) + (YuanXin.Y - pt.Y) * (YuanXin.Y - pt.Y));
                    radius = distanceFromCentre < minWidth ? minWidth : distanceFromCentre;
                    newr = radius < r ? radius : r;
                    x = (float)(YuanXin.X - newr);
                    y = (float)(YuanXin.Y - newr);
                    w = h = (float)(newr * 2);
                    break;

                case (int)MouseMoveType.RightVertical:
                    x = originalBounds.Left;
                    w = pt.X > mdsb.Right ? (mdsb.Right - x) : (pt.X - x < minWidth) ? minWidth : (pt.X - x);
                    h = w / ratio;

                    y = (originalBounds.Bottom > mdsb.Bottom) ? (mdsb.Bottom - h) : (originalBounds.Bottom - h);
                    if (y <= mdsb.Top)
                    {
                        y = mdsb.Top;
                        h = originalBounds.Bottom - y;

                        w = h * ratio;
                        x = originalBounds.Left;
                    }
                    break;

                // Move keeps the size and offsets by the pointer delta, clamped by CheckX and
                // CheckY as for rectangles.
                case (int)MouseMoveType.Center:
                    w = originalBounds.Width;
                    h = originalBounds.Height;
                    x = CheckX(originalBounds.Left + pt.X - mouseDown.X, (int)w, mdsb);
                    y = CheckY(originalBounds.Top + pt.Y - mouseDown.Y, (int)h, mdsb);
                    break;
                case (int)MouseMoveType.BottomLeft:
                    distanceFromCentre = Math.Sqrt((YuanXin.X - pt.X) * (YuanXin.X - pt.X) + (YuanXin.Y - pt.Y) * (YuanXin.Y - pt.Y));
                    radius = distanceFromCentre < minWidth ? minWidth : distanceFromCentre;
                    newr = radius < r ? radius : r;
                    x = (float)(YuanXin.X - newr);
                    y = (float)(YuanXin.Y - newr);
                    w = h = (float)(newr * 2);
                    break;
                case (int)MouseMoveType.BottomHorizental:
                    x = originalBounds.Left;
                    y = originalBounds.Top;
                    h = pt.Y > mdsb.Bottom ? (mdsb.Bottom - y) : (pt.Y < y + minHeight) ? (minHeight) : (pt.Y - y);
                    w = h * ratio;
                    if (x + w >= mdsb.Right)
                    {
                        y = originalBounds.Top;
                        w = mdsb.Right - originalBounds.Left;
                        h = w / ratio;
                        x = mdsb.Right - w;
                    }

                    break;
                case (int)MouseMoveType.BottomRight:
                    distanceFromCentre = Math.Sqrt((YuanXin.X - pt.X) * (YuanXin.X - pt.X) + (YuanXin.Y - pt.Y) * (YuanXin.Y - pt.Y));
                    radius = distanceFromCentre < minWidth ? minWidth : distanceFromCentre;
                    newr = radius < r ? radius : r;
                    x = (float)(YuanXin.X - newr);
                    y = (float)(YuanXin.Y - newr);
                    w = h = (float)(newr * 2);
                    break;

                default:
                    h = w = y = x = 0;
                    break;
            }

            // A positive size is applied through the Bounds setter, which writes integer values.
            if (w > 0 && h > 0)
            {
                Rectangle bounds = new Rectangle((int)x, (int)y, (int)w, (int)h);
                bounds.Intersect(mdsb);
                this.Bounds = bounds;
            }
        }

        /// <summary>
        /// Clamps a left coordinate so a window of width w stays within mdsb horizontally. Example:
        /// mdsb 0..1920, w 300 and x 1700 give 1620.
        /// </summary>
        private int CheckX(int x, int w, Rectangle mdsb)
        {
            if (x < mdsb.Left)
            {
                return mdsb.Left;
            }
            else if (x > mdsb.Right - w)
            {
                return mdsb.Right - w;
            }
            else
            {
                return x;
            }
        }

        /// <summary>
        /// Same clamp for the top coordinate against mdsb's top and bottom.
        /// </summary>
        private int CheckY(int y, int h, Rectangle mdsb)
        {
            if (y < mdsb.Top)
            {
                return mdsb.Top;
            }
            else if (y > mdsb.Bottom - h)
            {
                return mdsb.Bottom - h;
            }
            else
            {
                return y;
            }
        }
        #endregion

        /// <summary>
        /// Minimizes rather than closes; a later IsVisible change from the view model restores the
        /// window through RestoreWindow.
        /// </summary>
        private void btnMin_Click(object sender, RoutedEventArgs e)
        {
            SystemCommands.MinimizeWindow(this);
        }
        #endregion
    }
}
