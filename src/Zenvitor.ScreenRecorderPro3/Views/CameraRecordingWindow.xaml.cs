/*
 * Shows a live camera preview and an audio level meter for a recording dialog, each drawn on its
 * own STA thread with its own dispatcher and bridged into the window through a HostVisual. On
 * Loaded the window wires itself into the view model, then starts both render threads and waits
 * until each has built its visual. Camera frames from the view model are handed to the preview
 * thread either as a copied Bgra32 buffer or as a raw buffer rendered by FFMpegImageSource. Volume
 * changes are smoothed and pushed to the meter thread, and closing shuts both dispatchers down.
 */
using Zenvitor.ScreenRecorderPro3.Components;
using Zenvitor.ScreenRecorderPro3.Controls;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Windows;
using Zenvitor.LightEditorPro.Windows;
using log4net;
using System;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Threading;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    public partial class CameraRecordingWindow : DialogOwnerWindow
    {
        /// <summary>
        /// Errors from the render threads and handlers are logged here rather than rethrown.
        /// </summary>
        private ILog log = LogManager.GetLogger(typeof(CameraRecordingWindow));

        public CameraRecordingWindow()
        {
            InitializeComponent();

            this.Loaded += CameraRecordingWindow_Loaded;
            // Registered before Loaded runs, so ActivateMe may be called while dvm is still null;
            // it checks for that.
            CameraRecordingViewModel.Instance.ActiveWindow = ActivateMe;
        }

        /// <summary>
        /// Owns cameraImage; touch cameraImage only through this thread's dispatcher, never from
        /// the window thread.
        /// </summary>
        Thread cameraThread = null;
        Image cameraImage = null;

        /// <summary>
        /// Ring buffer of the last ten volume samples; audioVolumeIndex counts every sample ever
        /// written, and its value mod 10 is the next slot.
        /// </summary>
        double[] audioVolumes = new double[10];
        CameraRecordingViewModel dvm;
        Thread spectrumThread;
        AudioSpectrum spectrumCamera = null;
        /// <summary>
        /// Created and written on the camera thread inside UpdateWriteableBitmap, and reused until
        /// the frame size changes.
        /// </summary>
        WriteableBitmap writableBitmap = null;
        int audioVolumeIndex = 0;

        void CameraRecordingWindow_Loaded(object sender, RoutedEventArgs e)
        {
            // If the DataContext is not this view model, the render threads are still created, but
            // no frames or volume changes are ever delivered.
            dvm = this.DataContext as CameraRecordingViewModel;
            if (dvm != null)
            {
                dvm.ShowingDialogWindow = new WindowInteropHelper(this).Handle;
                dvm.CameraDeviceNewFrameHandler = OnWebcamModelSelectedDeviceNewFrame;
                dvm.SetBoundedWindowCommand.Execute(this);
                dvm.PropertyChanged += OnVMPropertyChanged;
                dvm.Handle = this.GetHandle();
            }
            
            // Each call blocks until its worker thread has assigned cameraImage or spectrumCamera,
            // so both exist once Loaded returns.
            cameraWrapper.Child = CreatCameraThreadOnWorkThread();
            spectrum1Wrapper.Child = CreateSpectrumElement1OnWorkerThread();
            Localization.Localization.LanguageChanged += OnLanguageChanged;
        }

        private void OnVMPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            try
            {
                if (e.PropertyName == "CurAudioVolume")
                {
                    OnCurAudioVolumeChanged();
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("OnVMPropertyChanged :{0}", ex.ToString());
            }
        }

        private void OnCurAudioVolumeChanged()
        {
            double times = 1f;
            var volume = dvm.UIRecOptions.CurAudioVolume * times;
            // Each sample adds one tenth of itself, so the mean is smaller until ten samples
            // exist: after the samples 0.5 and 0.7 it is (0.5 + 0.7) / 10 = 0.12.
            audioVolumes[audioVolumeIndex++ % 10] = volume;
            double averageVolume = 0;
            for (int i = 0; i < audioVolumeIndex && i < 10; i++)
            {
                averageVolume += audioVolumes[i] / 10;
            }
            // Invoke is synchronous, so the caller waits for the meter thread. If that thread has
            // no dispatcher, FromThread returns null and the update is skipped.
            Dispatcher.FromThread(spectrumThread)?.Invoke(new Action(() =>
            {
                if (spectrumCamera.IsVisible)
                {
                    // The same average is sent three times, once for each of the three values
                    // SetData receives here.
                    spectrumCamera.SetData(new double[] { averageVolume, averageVolume, averageVolume });
                }
            }));
        }

        private System.Windows.Media.Visual CreatCameraThreadOnWorkThread()
        {
            HostVisual visualHost = new HostVisual();

            try
            {
                AutoResetEvent resetEvent = new AutoResetEvent(false);
                cameraThread = new Thread(() => PreviewWorkerThreadProc(visualHost, resetEvent));
                cameraThread.SetApartmentState(ApartmentState.STA);
                cameraThread.IsBackground = true;
                cameraThread.Start();
                // Blocks the window thread until the worker calls notify.Set after setting its
                // RootVisual.
                resetEvent.WaitOne();
            }
            catch (Exception ex)
            {
                log.ErrorFormat("OnVMPropertyChanged :{0}", ex.ToString());
            }

            return visualHost;
        }

        private System.Windows.Media.Visual CreateSpectrumElement1OnWorkerThread()
        {
            HostVisual visualHost = new HostVisual();

            try
            {
                AutoResetEvent resetEvent = new AutoResetEvent(false);
                spectrumThread = new Thread(() => SpectrumWorker1ThreadProc(visualHost, resetEvent));
                spectrumThread.SetApartmentState(ApartmentState.STA);
                spectrumThread.IsBackground = true;
                spectrumThread.Start();
                resetEvent.WaitOne();
            }
            catch (Exception ex)
            {
                log.ErrorFormat("OnVMPropertyChanged :{0}", ex.ToString());
            }
            return visualHost;
        }

        private void SpectrumWorker1ThreadProc(HostVisual hostVisual, AutoResetEvent notify)
        {
            try
            {
                // The presentation source is created on the worker thread, so the spectrum visual
                // belongs to this thread's dispatcher.
                VisualTargetPresentationSource presentationSource = new VisualTargetPresentationSource(hostVisual);
                spectrumCamera = new AudioSpectrum();
                spectrumCamera.IsDefaultWay = false;
                spectrumCamera.InitLayout(9, 3);
                presentationSource.RootVisual = spectrumCamera;
                // Signalled after RootVisual is set; Dispatcher.Run then keeps this thread alive
                // to service SetData calls until the window closes.
                notify.Set();
                Dispatcher.Run();
            }
            catch (Exception ex)
            {
                log.ErrorFormat("OnVMPropertyChanged :{0}", ex.ToString());
            }
        }

        private void PreviewWorkerThreadProc(HostVisual hostVisual, AutoResetEvent notify)
        {
            try
            {
                VisualTargetPresentationSource presentationSource = new VisualTargetPresentationSource(hostVisual);
                cameraImage = new Image()
                {
                    Stretch = Stretch.Uniform,
                    Clip = null
                };
                presentationSource.RootVisual = cameraImage;
                notify.Set();
                // Runs this thread's message loop until OnClosing calls BeginInvokeShutdown; frame
                // updates arrive as Invoke calls on this loop.
                Dispatcher.Run();
            }
            catch (Exception ex)
            {
                log.ErrorFormat("OnVMPropertyChanged :{0}", ex.ToString());
            }
        }

        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            // Cleanup runs only after base handlers have had the chance to cancel the close.
            base.OnClosing(e);

            if (!e.Cancel)
            {
                if (dvm != null)
                {
                    // Clearing this handle makes later ActivateMe calls do nothing for this closed
                    // window.
                    dvm.ShowingDialogWindow = IntPtr.Zero;

                    if (!dvm.IsOnClose)
                    {
                        dvm.CloseWindow.Invoke(e);
                    }
                    dvm.Clear();
                }

                // Shutting down each dispatcher ends its Dispatcher.Run loop, so the worker thread
                // procedure returns.
                Dispatcher.FromThread(cameraThread)?.BeginInvokeShutdown(DispatcherPriority.Normal);
                Dispatcher.FromThread(spectrumThread)?.BeginInvokeShutdown(DispatcherPriority.Normal);

                writableBitmap = null;
            }
        }

        private void OnWebcamModelSelectedDeviceNewFrame(IntPtr buff, int width, int height, bool sizeChange)
        {
            if (AppSettings.RecWebcamType == "rgb")
            {
                if (buff == IntPtr.Zero)
                {
                    return;
                }
                // Bgra32 uses 4 bytes per pixel, so a 640x480 frame is 640 * 480 * 4 = 1,228,800
                // bytes.
                int size = width * height * 4;
                byte[] buffByte = new byte[size];
                // The frame is copied into managed memory on the calling thread before it is
                // marshalled to the camera thread.
                Marshal.Copy(buff, buffByte, 0, buffByte.Length);

                try
                {
                    Dispatcher.FromThread(cameraThread)?.Invoke(new Action(() =>
                    {
                        UpdateWriteableBitmap(buffByte, width, height);
                        cameraImage.Source = writableBitmap;
                        // The on-screen size follows the view model's FrameWidth and FrameHeight,
                        // not the pixel size of the incoming frame.
                        if (cameraImage.Height != dvm.FrameHeight || cameraImage.Width != dvm.FrameWidth)
                        {
                            cameraImage.Height = dvm.FrameHeight;
                            cameraImage.Width = dvm.FrameWidth;
                        }
                    }));
                }
                catch (Exception)
                {
                }
            }
            else
            {
                try
                {
                    // Invoke blocks the caller until Render has read buff, so the raw buffer is
                    // consumed before this handler returns.
                    Dispatcher.FromThread(cameraThread)?.Invoke(new Action(() =>
                {
                    if (cameraImage.Source == null)
                    {
                        // Created once on the first frame; later frames reuse it and only
                        // reallocate its surface when the frame size changes.
                        cameraImage.Source = new FFMpegImageSource();
                    }
                    if (cameraImage.Height != dvm.FrameHeight || cameraImage.Width != dvm.FrameWidth)
                    {
                        cameraImage.Height = dvm.FrameHeight;
                        cameraImage.Width = dvm.FrameWidth;
                    }

                    cameraImage.Clip = null;

                    FFMpegImageSource ffMpegImageSource = cameraImage.Source as FFMpegImageSource;
                    if (ffMpegImageSource != null)
                    {
                        if (ffMpegImageSource.YWidth != width || ffMpegImageSource.YHeight != height)
                        {
                            // A frame whose size differs from the current surface, for example
                            // 1280x720 after 640x480, reallocates the surface before rendering.
                            ffMpegImageSource.SetupSurface(width, height);
                        }

                        // Render reads the frame straight from the native buffer, without the
                        // managed copy used on the rgb path.
                        ffMpegImageSource.Render(buff);
                    }
                }));
                }
                catch (Exception ex)
                {
                    log.ErrorFormat("Error in render camera image: {0}.", ex.ToString());
                }
            }
        }

        /// <summary>
        /// 更新WriteableBitmap
        /// </summary>
        private void UpdateWriteableBitmap(byte[] buffByte, int width, int height)
        {
            try
            {
                // At 96 DPI, Width and Height in device-independent units equal the pixel size, so
                // a 640x480 bitmap reports 640 and 480 and is rebuilt only when the frame size
                // changes.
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

                // Lock gives access to BackBuffer; AddDirtyRect over the whole frame makes the new
                // pixels show after Unlock, which finally always runs.
                writableBitmap.Lock();

                Marshal.Copy(buffByte, 0, writableBitmap.BackBuffer, buffByte.Length);
                // The copy fills the whole back buffer only because buffByte is exactly width *
                // height * 4 bytes with no row padding.
                writableBitmap.AddDirtyRect(new Int32Rect(0, 0, width, height));
            }
            finally
            {
                writableBitmap.Unlock();
            }
        }

        #region Change Language
        private void ActivateMe()
        {
            if (App.Exiting)
                return;
            log.Info("Init ActivateMe...");
            // Does nothing before Loaded has set dvm or after OnClosing has cleared
            // ShowingDialogWindow.
            if (dvm != null && dvm.ShowingDialogWindow != IntPtr.Zero)
            {
                // The call is marshalled to the application dispatcher, so ActivateMe can be
                // called from any thread.
                System.Windows.Application.Current.Dispatcher.Invoke(new Action(() =>
                {
                    this.Visibility = Visibility.Visible;
                    this.WindowState = WindowState.Normal;

                // Restores the window to a fixed width each time it is brought back.
                this.Width = 741;

                this.Activate();
                }));
            }
            log.Info("Init ActivateMe end...");
        }

        private void OnLanguageChanged()
        {
            // Subscribed in Loaded; copies the current language flag into the view model on every
            // language change.
            dvm.IsChineseLang = Localization.Localization.Instance.IsCHS;
        }
        #endregion
    }
}
