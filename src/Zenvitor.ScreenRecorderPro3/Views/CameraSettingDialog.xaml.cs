/*
 * Shows a webcam preview over a still capture of the selected recording region. On load it
 * screenshots that region into a background image, gives the view model its callbacks, and starts
 * an STA worker thread. That thread's dispatcher owns the camera Image, which is shown in the
 * dialog through a HostVisual. Each frame reaches OnWebcamModelSelectedDeviceNewFrame, which moves
 * onto the worker thread to set the image source, size and optional circular clip.
 * UpdateCameraWrapper and UpdateCameraArea resize and place the host through the application
 * dispatcher. Closing clears the view model and shuts down the worker dispatcher.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using System.Windows.Input;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;
using Zenvitor.Utils.ScreenshotLight;
using Zenvitor.ScreenRecorderPro3.Components;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Helpers;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// CameraSettingDialog.xaml 的交互逻辑
    /// </summary>
    public partial class CameraSettingDialog : LightEditorPro.Windows.DialogOwnerWindow
    {
        /// <summary>
        /// STA thread whose dispatcher owns cameraImage; that dispatcher is looked up for every
        /// frame and shut down on close.
        /// </summary>
        private Thread cameraThread;
        /// <summary>
        /// Created on cameraThread and only touched inside that thread's dispatcher.
        /// </summary>
        private Image cameraImage;
        private CameraSettingDialogViewModel dvm;
        /// <summary>
        /// Reused across RGB frames and rebuilt only when the frame size changes; set to null on
        /// close.
        /// </summary>
        private WriteableBitmap writableBitmap;
        /// <summary>
        /// Display size for cameraImage; UpdateCameraWrapper writes it on the application
        /// dispatcher, and the frame callback reads it on the camera thread.
        /// </summary>
        private double cameraWidth;
        private double cameraHeight;

        WindowDetails desktop;
        /// <summary>
        /// Desktop bounds in device-independent units; InitBackground converts the origin back to
        /// device pixels to place the screen capture.
        /// </summary>
        private Rect desktopRect = new Rect(0, 0, 0, 0);
        /// <summary>
        /// Width divided by height of the selected region; UpdateBackgroundPreview uses it to fit
        /// recBorder.
        /// </summary>
        private double rectRatio;

        public CameraSettingDialog()
        {
            InitializeComponent();
            FontFamily = MediaFonts.FontFamilyDefault;
            Loaded += OnLoaded;
            // Desktop bounds are read here, before Loaded, because InitBackground needs them.
            desktop = WindowDetails.GetDesktopWindow();
            desktopRect = CoordinateHelper.ToDeviceIndependentRect(desktop.WindowRect);
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // Runs first so rectRatio and the background exist before frames or mode changes start
            // resizing things.
            InitBackground();

            dvm = DataContext as CameraSettingDialogViewModel;
            if (dvm!=null)
            {
                // The native handle is available once the window is loaded; OnClosing resets it to
                // IntPtr.Zero.
                dvm.ShowingDialogWindow = new WindowInteropHelper(this).Handle;
                dvm.CameraDeviceNewFrameHandler = OnWebcamModelSelectedDeviceNewFrame;
                dvm.EducateModeChanged = OnEducateModeChanged;
                dvm.CameraPostionChanged = UpdateCameraArea;
            }

            this.DisableAltF4();
            WindowExt.DisableMaxmizebox(this, true);

            // Blocks until the worker thread has built its image, so the host visual is ready when
            // it becomes the child.
            cameraWrapper.Child = CreatCameraThreadOnWorkThread();
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            // A left-button press anywhere on the dialog body drags the window.
            if (e.LeftButton == MouseButtonState.Pressed)
                DragMove();
        }

        protected override void OnClosing(CancelEventArgs e)
        {
            base.OnClosing(e);

            // Base runs first so handlers can set Cancel; cleanup happens only when the close goes
            // ahead.
            if (!e.Cancel)
            {
                if (dvm != null)
                {
                    dvm.ShowingDialogWindow = IntPtr.Zero;
                    dvm.Clear();
                }

                // Makes Dispatcher.Run on the worker return so the thread can end; the
                // null-conditional covers a thread that has no dispatcher.
                Dispatcher.FromThread(cameraThread)?.BeginInvokeShutdown(DispatcherPriority.Normal);

                writableBitmap = null;
            }
        }

        private Visual CreatCameraThreadOnWorkThread()
        {
            // The worker fills hostVisual, and notify is set once the worker has attached its root
            // visual; WaitOne keeps the return from happening before that point.
            HostVisual hostVisual = new HostVisual();
            AutoResetEvent notify = new AutoResetEvent(false);

            cameraThread = new Thread(() => PreviewWorkerThreadProc(hostVisual, notify));
            // WPF visuals need an STA thread.
            cameraThread.SetApartmentState(ApartmentState.STA);
            // A background thread does not keep the process alive if its message loop is still
            // running.
            cameraThread.IsBackground = true;
            cameraThread.Start();

            notify.WaitOne();

            return hostVisual;
        }

        private void PreviewWorkerThreadProc(HostVisual hostVisual, AutoResetEvent notify)
        {
            // Runs on cameraThread and connects a presentation source to the HostVisual so
            // cameraImage renders into the dialog. The message loop below keeps running until
            // OnClosing shuts it down.
            VisualTargetPresentationSource vts = new VisualTargetPresentationSource(hostVisual);
            // Uniform stretch keeps the frame's aspect ratio; a null Clip makes the first frame in
            // circle mode build the ellipse.
            cameraImage = new Image { Stretch = Stretch.Uniform, Clip = null };

            vts.RootVisual = cameraImage;

            //  通知主线程：'"[SceneWindow]" createt complete'  
            notify.Set();

            //  开启消息处理循环  
            Dispatcher.Run();
        }

        private void OnWebcamModelSelectedDeviceNewFrame(IntPtr buff, int width, int height, bool sizeChange)
        {
            // The "rgb" path copies raw BGRA bytes into a WriteableBitmap. The other path passes
            // buff straight to an FFMpegImageSource. Both paths then size the image and clip it to
            // a circle when PreviewShapeIndex is 0 and educate mode is off.
            if (AppSettings.RecWebcamType == "rgb")
            {
                try
                {
                    if (buff == IntPtr.Zero)
                        return;

                    // Four bytes per pixel, so a 640x480 frame copies 1,228,800 bytes on the
                    // calling thread before the invoke.
                    int len = width * height * 4;
                    byte[] buffByte = new byte[len];
                    Marshal.Copy(buff, buffByte, 0, buffByte.Length);

                    // Invoke is synchronous, so the frame source waits until this frame has been
                    // applied.
                    Dispatcher.FromThread(cameraThread)?.Invoke(new Action(() =>
                    {
                        UpdateWriteableBitmap(buffByte, width, height);
                        cameraImage.Source = writableBitmap;

                        // UpdateCameraWrapper invokes onto the application dispatcher, so the
                        // camera thread also waits on the UI thread here.
                        UpdateCameraWrapper(dvm.IsEducate, width, height);

                        // A size change forces sizeChange so the clip is rebuilt for the new
                        // dimensions.
                        if (cameraImage.Height != cameraHeight || cameraImage.Width != cameraWidth)
                        {
                            cameraImage.Height = cameraHeight;
                            cameraImage.Width = cameraWidth;
                            sizeChange = true;
                        }

                        if (dvm.PreviewShapeIndex == 0 && !dvm.IsEducate)
                        {
                            // The ellipse is rebuilt only when none exists or the size has
                            // changed, not on every frame.
                            if (cameraImage.Clip == null || sizeChange)
                            {
                                double radius, margin;
                                // The circle's diameter is the shorter side, centred along the
                                // longer one. For a 320x240 image, radius is 120, margin is 40 and
                                // the centre is (160,120).
                                if (cameraImage.Width >= cameraImage.Height)
                                {
                                    radius = cameraImage.Height / 2;
                                    margin = (cameraImage.Width - cameraImage.Height) > 0 ? (cameraImage.Width - cameraImage.Height) / 2 : 0;
                                    cameraImage.Clip = new EllipseGeometry(new Point(radius + margin, radius), radius, radius);
                                }
                                else
                                {
                                    radius = cameraImage.Width / 2;
                                    margin = (cameraImage.Height - cameraImage.Width) > 0 ? (cameraImage.Height - cameraImage.Width) / 2 : 0;
                                    cameraImage.Clip = new EllipseGeometry(new Point(radius, radius + margin), radius, radius);
                                }
                            }
                        }
                        else
                        {
                            cameraImage.Clip = null;
                        }
                    }));
                }
                catch { }
            }
            else
            {
                // With no dispatcher on the worker thread the frame is dropped.
                var dispatcher = Dispatcher.FromThread(cameraThread);
                if (dispatcher == null)
                    return;
                dispatcher.Invoke(new Action(() =>
                {
                    // The FFmpeg source is created once, on the first frame.
                    if (cameraImage.Source == null)
                        cameraImage.Source = new FFMpegImageSource();

                    UpdateCameraWrapper(dvm.IsEducate, width, height);

                    if (cameraImage.Height != cameraHeight || cameraImage.Width != cameraWidth)
                    {
                        cameraImage.Height = cameraHeight;
                        cameraImage.Width = cameraWidth;
                        sizeChange = true;
                    }

                    if (dvm.PreviewShapeIndex == 0 && !dvm.IsEducate)
                    {
                        if (cameraImage.Clip == null || sizeChange)
                        {
                            if (cameraImage.Width >= cameraImage.Height)
                            {
                                double radius = cameraImage.Height / 2;
                                double margin = (cameraImage.Width - cameraImage.Height) > 0 ? (cameraImage.Width - cameraImage.Height) / 2 : 0;
                                cameraImage.Clip = new EllipseGeometry(new Point(radius + margin, radius), radius, radius);
                            }
                            else
                            {
                                double radius = cameraImage.Width / 2;
                                double margin = (cameraImage.Height - cameraImage.Width) > 0 ? (cameraImage.Height - cameraImage.Width) / 2 : 0;
                                cameraImage.Clip = new EllipseGeometry(new Point(radius, radius + margin), radius, radius);
                            }
                        }
                    }
                    else
                    {
                        cameraImage.Clip = null;
                    }

                    if (cameraImage.Source is FFMpegImageSource ffmCameraSource)
                    {
                        // The surface is rebuilt only when the incoming frame dimensions change;
                        // Render then draws directly from buff with no managed copy.
                        if (ffmCameraSource.YWidth != width || ffmCameraSource.YHeight != height)
                        {
                            ffmCameraSource.SetupSurface(width, height);
                        }
                        ffmCameraSource.Render(buff);
                    }
                }));
            }
        }

        //写入预览区域同时计算摄像头显示区域大小位置
        private void UpdateWriteableBitmap(byte[] buffByte, int width, int height)
        {
            try
            {
                // At 96 DPI, Width and Height in device-independent units equal pixels, so they
                // can be compared with the frame size.
                if (writableBitmap == null || writableBitmap.Width != width || writableBitmap.Height != height)
                {
                    writableBitmap = new WriteableBitmap(
                        width,
                        height,
                        96,
                        96,
                        PixelFormats.Bgra32,
                        null);
                }
                // Lock exposes BackBuffer, and AddDirtyRect marks the whole frame for display at
                // Unlock; Unlock in finally releases the lock even if the copy throws.
                writableBitmap.Lock();
                Marshal.Copy(buffByte, 0, writableBitmap.BackBuffer, buffByte.Length);
                writableBitmap.AddDirtyRect(new Int32Rect(0, 0, width, height));
            }
            finally
            {
                writableBitmap.Unlock();
            }
        }

        private void OnEducateModeChanged(bool isEducate)
        {
            // Reuses the current wrapper size as the aspect source, because no frame size is at
            // hand here.
            UpdateCameraWrapper(isEducate, cameraWrapper.Width, cameraWrapper.Height);
            UpdateBackgroundPreview(isEducate);
        }

        private void UpdateCameraWrapper(bool isEducate, double cameraWidth, double cameraHeight)
        {
            // Parameters shadow the fields, hence the this. prefix below. The width is a quarter
            // of areaBorder in educate mode and a third otherwise, with height kept in frame
            // proportion. For example, with an area 900 wide and a 640x480 frame in normal mode
            // the result is 300x225.
            if (isEducate)
            { //教育模式
                Application.Current.Dispatcher.Invoke(() =>
                {
                    cameraWrapper.Width = areaBorder.ActualWidth / 4;
                    cameraWrapper.Height = cameraHeight / cameraWidth * cameraWrapper.Width;
                    cameraWrapper.VerticalAlignment = VerticalAlignment.Top;
                    cameraWrapper.HorizontalAlignment = HorizontalAlignment.Right;
                    // Educate mode moves the camera into grid column 1; normal mode puts it back
                    // in column 0.
                    Grid.SetColumn(cameraWrapper, 1);
                    //resize Image
                    this.cameraWidth = cameraWrapper.Width;
                    this.cameraHeight = cameraWrapper.Height;
                });
            }
            else
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    cameraWrapper.Width = areaBorder.ActualWidth / 3;
                    cameraWrapper.Height = cameraHeight / cameraWidth * cameraWrapper.Width;
                    Grid.SetColumn(cameraWrapper, 0);
                    //resize Image
                    this.cameraWidth = cameraWrapper.Width;
                    this.cameraHeight = cameraWrapper.Height;

                    // Only normal mode reapplies the user's chosen position after resizing.
                    UpdateCameraArea((CameraPostion)dvm.WebcamPositionIndex);
                });
            } 
        }

        private void UpdateCameraMargin(bool isEducate)
        {
        }

        private void UpdateBackgroundPreview(bool isEducate)
        {
            // Fits recBorder to the region's aspect inside areaBorder, limited by height or width,
            // whichever runs out first. Educate mode leaves three quarters of the width for it.
            // For example, a 800x400 area with a 16:9 region in normal mode gives 2 > 1.78, so the
            // height is 400 and the width is about 711.
            if (isEducate)
            {
                if ((areaBorder.ActualWidth/4*3)/areaBorder.ActualHeight > rectRatio)
                {
                    recBorder.Height = areaBorder.ActualHeight;
                    recBorder.Width = recBorder.Height * rectRatio;
                }
                else
                {
                    recBorder.Width = areaBorder.ActualWidth / 4 * 3;
                    recBorder.Height = recBorder.Width / rectRatio;
                }
            }
            else
            {
                if ((areaBorder.ActualWidth) / areaBorder.ActualHeight > rectRatio)
                {
                    recBorder.Height = areaBorder.ActualHeight;
                    recBorder.Width = recBorder.Height * rectRatio;
                }
                else
                {
                    recBorder.Width = areaBorder.ActualWidth;
                    recBorder.Height = recBorder.Width / rectRatio;
                }
            }
        }

        private void UpdateCameraArea(CameraPostion cameraPostion)
        {
            // Educate mode always pins the camera top-right. Other modes align by CameraPostion,
            // and corners add a vertical margin equal to how much the wrapper exceeds the
            // background image's height. When that condition fails, the current margin is kept.
            if (dvm.IsEducate)
            { //教育模式
                Application.Current.Dispatcher.Invoke(() =>
                {
                    cameraWrapper.VerticalAlignment = VerticalAlignment.Top;
                    cameraWrapper.HorizontalAlignment = HorizontalAlignment.Right;
                });
            }
            else
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    switch (cameraPostion)
                    {
                        case CameraPostion.Center:
                            cameraWrapper.VerticalAlignment = VerticalAlignment.Center;
                            cameraWrapper.HorizontalAlignment = HorizontalAlignment.Center;
                            cameraWrapper.Margin = new Thickness(0, 0, 0, 0);
                            break;
                        case CameraPostion.BottomRight:
                            cameraWrapper.VerticalAlignment = VerticalAlignment.Bottom;
                            cameraWrapper.HorizontalAlignment = HorizontalAlignment.Right;
                            if (cameraWrapper.ActualHeight > recBorderBack.ActualHeight)
                            {
                                cameraWrapper.Margin = new Thickness(
                                0,
                                0,
                                0,
                                cameraWrapper.ActualHeight - recBorderBack.ActualHeight);
                            }

                            break;
                        case CameraPostion.LeftBottom:
                            cameraWrapper.VerticalAlignment = VerticalAlignment.Bottom;
                            cameraWrapper.HorizontalAlignment = HorizontalAlignment.Left;
                            if (cameraWrapper.ActualHeight > recBorderBack.ActualHeight)
                            {
                                cameraWrapper.Margin = new Thickness(
                                0,
                                0,
                                0,
                                cameraWrapper.ActualHeight - recBorderBack.ActualHeight);
                            }
                            break;
                        case CameraPostion.TopRight:
                            cameraWrapper.VerticalAlignment = VerticalAlignment.Top;
                            cameraWrapper.HorizontalAlignment = HorizontalAlignment.Right;
                            if (cameraWrapper.ActualHeight > recBorderBack.ActualHeight)
                            {
                                cameraWrapper.Margin = new Thickness(
                                0,
                                cameraWrapper.ActualHeight - recBorderBack.ActualHeight,
                                0,
                                0);
                            }

                            break;
                        case CameraPostion.LeftTop:
                            cameraWrapper.VerticalAlignment = VerticalAlignment.Top;
                            cameraWrapper.HorizontalAlignment = HorizontalAlignment.Left;
                            if (cameraWrapper.ActualHeight > recBorderBack.ActualHeight)
                            {
                                cameraWrapper.Margin = new Thickness(
                                0,
                                cameraWrapper.ActualHeight - recBorderBack.ActualHeight,
                                0,
                                0);
                            }
                            break;
                    }
                });
            }
        }


        private void InitBackground()
        {
            // Subtracting the desktop origin in device pixels turns the region's position into
            // coordinates relative to the desktop for the screen capture.
            double left = UIRecOptions.Instance.SelectedRegion.X - CoordinateHelper.ToDeviceDependent(desktopRect.X);
            double top = UIRecOptions.Instance.SelectedRegion.Y - CoordinateHelper.ToDeviceDependent(desktopRect.Y);

            int width = UIRecOptions.Instance.SelectedRegion.Width;
            int height = UIRecOptions.Instance.SelectedRegion.Height;
            rectRatio = (double)UIRecOptions.Instance.SelectedRegion.Width / UIRecOptions.Instance.SelectedRegion.Height;

            System.Drawing.Rectangle rect = new System.Drawing.Rectangle((int)left, (int)top, width, height);

            var imgBitmap = ScreenCaptor.CaptureRectangle(rect);
            var image = new BitmapImage();
            using (var stream = new MemoryStream())
            {
                // The capture is encoded as PNG so BitmapImage can decode it; DecodePixelWidth 640
                // limits the decoded size.
                imgBitmap.Save(stream, ImageFormat.Png);
                stream.Position = 0;

                image.BeginInit();
                image.StreamSource = stream;
                image.CacheOption = BitmapCacheOption.OnLoad; // 这样才能在 BeginInit-EndInit 之外访问流
                image.DecodePixelWidth = 640;
                image.EndInit();
                // Freezing makes the image read-only so it can be used across threads.
                image.Freeze();
            }

            recBorderBack.Source = image;
            // The first layout follows the stored setting, because dvm has not been read from
            // DataContext yet.
            UpdateBackgroundPreview(AppSettings.IsUsingEducateMode);
        }
    }
}
