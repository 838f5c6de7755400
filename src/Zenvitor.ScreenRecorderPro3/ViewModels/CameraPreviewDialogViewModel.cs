/*
 * Backs the webcam preview dialog: it holds the window size, shape and button bindings, and starts
 * or stops the selected device's preview as IsVisible changes. The constructor picks a 320x240, 30
 * fps format when the device offers one, sizes the window from the selected format, and subscribes
 * to AppSettings, UIRecOptions, WebcamModel and RecordManager events. Frames raised by
 * WebcamModel's SelectedDeviceNewFrame are passed on to CameraDeviceNewFrameHandler, which the
 * view assigns. Setting changes recompute PreviewShape, and the start of a recording re-applies
 * the window's display state.
 */
using System;
using System.Collections.Concurrent;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Recording;
using Zenvitor.Utils.Record;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight.Messaging;
using log4net;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class CameraPreviewDialogViewModel : ViewModelBase
    {
        /// <summary>
        /// Assigned from outside; when set, OnRecStarted hands it to each WebcamRecord that starts.
        /// </summary>
        public Action NotifyScreenshotSuccessHandler;
        public Action<double,double> UpdateImageSizeByFrameHandler;
        /// <summary>
        /// Receives every frame forwarded by OnWebcamModelSelectedDeviceNewFrame; the last argument
        /// is passed as false there.
        /// </summary>
        public Action<IntPtr, int, int,bool> CameraDeviceNewFrameHandler;

        private ILog log = LogManager.GetLogger(typeof (CameraPreviewDialogViewModel));

        #region Private Variables

        private bool isVisible;
        private bool isBorderVisible = true;
        private bool showMinButton;

        private ImageSource cameraFrame;

        private Window cameraPreviewDialogWindow;

        /// <summary>
        /// Keeps 360 when webcam recording is off or no device is selected; otherwise the
        /// constructor replaces it with the selected frame height.
        /// </summary>
        private double windowHeight = 360;

        private double windowWidth = 360;
        private string previewShape;

        #endregion

        #region Properties

        public bool IsVisible
        {
            get { return isVisible; }
            set
            {
                Set(() => IsVisible, ref isVisible, value);
            }
        }

        public bool IsBorderVisible
        {
            get { return isBorderVisible; }
            set
            {
                Set(() => IsBorderVisible, ref isBorderVisible, value);
            }
        }

        public bool ShowMinButton
        {
            get { return showMinButton; }
            set
            {
                Set(() => ShowMinButton, ref showMinButton, value);
            }
        }

        public ImageSource CameraFrame
        {
            get { return cameraFrame; }
            set
            {
                if (cameraFrame != value)
                {
                    cameraFrame = value;
                    RaisePropertyChanged(() => CameraFrame);
                }
            }
        }

        public Window CameraPreviewDialogWindow
        {
            get { return cameraPreviewDialogWindow; }
            set { cameraPreviewDialogWindow = value; }
        }

        public double WindowHeight
        {
            get { return windowHeight; }
            set
            {
                Set(() => WindowHeight, ref windowHeight, value);
            }
        }

        public double WindowWidth
        {
            get { return windowWidth; }
            set
            {
                Set(() => WindowWidth, ref windowWidth, value);
            }
        }

        public string PreviewShape
        {
            get { return previewShape; }
            set
            {
                Set(() => PreviewShape, ref previewShape, value);
            }
        }

        /// <summary>
        /// Window bounds converted with CoordinateHelper.ToDeviceDependent. The height is reduced
        /// by 10 before conversion, and the result is a zero-sized rectangle while no window has
        /// been attached.
        /// </summary>
        public Rectangle DialogRegion
        {
            get
            {
                if (CameraPreviewDialogWindow == null)
                {
                    return new Rectangle(0, 0, 0, 0);
                }
                return new Rectangle((int)CoordinateHelper.ToDeviceDependent(CameraPreviewDialogWindow.Left),
                    (int)CoordinateHelper.ToDeviceDependent(CameraPreviewDialogWindow.Top),
                    (int)CoordinateHelper.ToDeviceDependent(CameraPreviewDialogWindow.Width),
                    (int)CoordinateHelper.ToDeviceDependent(CameraPreviewDialogWindow.Height-10));
            }
        }

        /// <summary>
        /// Reads and writes the shared UIRecOptions value; OnUIRecOptionsPropertyChanged re-raises
        /// its change under this name.
        /// </summary>
        public CameraPostion WebcamPostion
        {
            get { return UIRecOptions.Instance.WebcamPostion; }
            set
            {
                UIRecOptions.Instance.WebcamPostion = value;
            }
        }

        #endregion

        public UIRecOptions UIRecOptions
        {
            get
            {
                return UIRecOptions.Instance;
            }
        }

        public WebcamModel WebcamModel{
             get
             {
                 return WebcamModel.Instance;
             }
        }

        #region Commands

        public ICommand CloseCommand { get; private set; }

        public ICommand LefRightFlipCommand { get; private set; }

        #endregion

        public CameraPreviewDialogViewModel()
        {
            if (UIRecOptions.Instance.SelectedWebCamDevice != null)
            {
                // Uses the 320x240 at 30 fps property only when the device lists one; otherwise
                // SelectedProperty keeps its current value.
                if (UIRecOptions.Instance.SelectedWebCamDevice.DeviceProperties.Any(o => o.FrameSize.Width == 320 && o.FrameSize.Height == 240 && o.AverageFPS == 30))
                {
                    UIRecOptions.Instance.SelectedWebCamDevice.SelectedProperty = UIRecOptions.Instance.SelectedWebCamDevice.DeviceProperties.FirstOrDefault(o => o.FrameSize.Width == 320 && o.FrameSize.Height == 240 && o.AverageFPS == 30);
                }
            }
            // Window size follows the chosen frame size, e.g. 320 wide and 240 high for the
            // preferred format.
            if (UIRecOptions.Instance.CanRecordWebcam && UIRecOptions.Instance.SelectedWebCamDevice!=null)
            {
                WindowHeight = UIRecOptions.Instance.SelectedWebCamDevice.SelectedProperty.FrameSize.Height;
                WindowWidth = UIRecOptions.Instance.SelectedWebCamDevice.SelectedProperty.FrameSize.Width;
            }
            // Circle only when the shape setting is 0 and educate mode is off, the same rule
            // OnAppSettingsPropertyChanged applies later.
            PreviewShape = AppSettings.PreviewWebcamShape == 0 && !AppSettings.IsUsingEducateMode ? "Circle" : "Rectangle";
            if (PreviewShape == "Circle")
            {
                // A circle needs a square window, so the width takes the height: a 320x240 format
                // gives a 240x240 window.
                WindowWidth = WindowHeight;
            }
            ShowMinButton = AppSettings.IsUsingEducateMode ;
            
            // Closing turns off webcam recording and lets RecordManager apply the camera
            // behaviour; IsVisible is not changed here.
            CloseCommand = new RelayCommand(() =>
                                            {
                                                UIRecOptions.Instance.RecordWebcamEnabled = false;
                                                RecordManager.SetRecordingCameraBehavior();
                                                
                                            });
            LefRightFlipCommand = new RelayCommand(() =>
                                                          {
                                                              SetLefRightFlip();
                                                          });


            // Listening to its own PropertyChanged is what ties IsVisible to starting and stopping
            // the device preview.
            PropertyChanged += OnPropertyChanged;

            AppSettings.PropertyChanged += OnAppSettingsPropertyChanged;
            WebcamModel.Instance.SelectedDeviceNewFrame += OnWebcamModelSelectedDeviceNewFrame;
            UIRecOptions.Instance.PropertyChanged += OnUIRecOptionsPropertyChanged;

            // Asks for detail events on "SelectedWebCamDevice", the only name
            // OnWebcamModelPropertyChangedDetail acts on.
            WebcamModel.Instance.RequireChangedDetail("SelectedWebCamDevice");
            WebcamModel.Instance.PropertyChangedDetail += OnWebcamModelPropertyChangedDetail;

            RecordManager.RecStarted += OnRecStarted;
        }
        /// <summary>
        /// Flips the selected device to the opposite of the stored setting, then stores that new
        /// value. When the index is -1 or past the device array, neither the device nor the setting
        /// changes.
        /// </summary>
        public void SetLefRightFlip()
        {
            WebCamDevice[] devices = WebcamModel.WebcamDevices;
            int currWebcamIndex = WebcamModel.Instance.SelectedWebcamIndex;
            if (currWebcamIndex >= 0 && currWebcamIndex < devices.Length)
            {
                devices[currWebcamIndex].SetHorizontalFlip(!AppSettings.IsWebcamLefRightFlip);
                AppSettings.IsWebcamLefRightFlip = !AppSettings.IsWebcamLefRightFlip;
            }
        }
        /// <summary>
        /// Returns the selected region when region recording is on and the mode is FixedSize,
        /// Custom or Fullscreen. Any other mode, or region recording off, gives Rectangle.Empty.
        /// </summary>
        public System.Drawing.Rectangle CheckNeedDock()
        {
           if( UIRecOptions.RecordRegionEnabled)
           {
               switch (UIRecOptions.RegionMode)
               {
                   case RecordModel.SupportedRegionMode.FixedSize:
                   case RecordModel.SupportedRegionMode.Custom:
                   case RecordModel.SupportedRegionMode.Fullscreen:
                       return UIRecOptions.SelectedRegion;
                   default:
                       break;
               }
           }
            return System.Drawing.Rectangle.Empty;
        }
        /// <summary>
        /// A change to the shape setting recomputes the full rule. Turning educate mode on forces
        /// Rectangle, and turning it off lets the shape setting decide.
        /// </summary>
        private void OnAppSettingsPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "PreviewWebcamShape")
            {
                PreviewShape = AppSettings.PreviewWebcamShape == 0 && !AppSettings.IsUsingEducateMode ? "Circle" : "Rectangle";
            }
            else if (e.PropertyName == "IsUsingEducateMode")
            {
                if (AppSettings.IsUsingEducateMode)
                {
                    PreviewShape = "Rectangle";
                }
                else
                {
                    PreviewShape = AppSettings.PreviewWebcamShape == 0 ? "Circle" : "Rectangle";
                }
            }
        }
        /// <summary>
        /// When a recording starts, the window display state is re-applied with the educate-mode
        /// flag, and the minimize button shows only in educate mode. The CameraPreviewDialogWindow
        /// check skips both when no window is attached.
        /// </summary>
        private void OnRecStarted(IRecord record)
        {
            if (CameraPreviewDialogWindow != null)
            {
                Helpers.WindowHelper.SetWindowSetDisplay(WindowExt.GetHandle(CameraPreviewDialogWindow), AppSettings.IsUsingEducateMode);
                ShowMinButton = AppSettings.IsUsingEducateMode;
            }
            // Only webcam recordings receive the screenshot callback, and only when one is
            // assigned.
            if (record is WebcamRecord && NotifyScreenshotSuccessHandler != null)
            {
                record.NotifyScreenshotSuccessHandler = NotifyScreenshotSuccessHandler ;
            }
        }
        private void OnUIRecOptionsPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "WebcamPostion")
            {
                // Re-raised so bindings on this view model's WebcamPostion refresh.
                RaisePropertyChanged("WebcamPostion");
            }
            else if (e.PropertyName == "SelectedRegion")
            {
                // A SelectedRegion change is announced under the name "RecRegion".
                RaisePropertyChanged("RecRegion");
            }
        }

        private void OnWebcamModelPropertyChangedDetail(object sender, string propertyName, object oldValue,
                                                        object newValue)
        {
            // The preview is switched only while the dialog is visible: the old device is stopped
            // before the new one starts, both with this instance as owner. While hidden, the next
            // show starts whichever device is then selected.
            if (propertyName == "SelectedWebCamDevice" && IsVisible)
            {
                WebcamModel.Instance.StopWebcamDevicePreview(oldValue as WebCamDevice, this);
                WebcamModel.Instance.StartWebcamDevicePreview(newValue as WebCamDevice, IntPtr.Zero, this);
            }
        }

        private void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "IsVisible")
            {
                if (IsVisible)
                {
                    // The minimize button appears only during an educate-mode recording.
                    ShowMinButton = AppSettings.IsUsingEducateMode && RecordManager.IsRecording;
                    WebcamModel.Instance.StartWebcamDevicePreview(WebcamModel.Instance.SelectedWebCamDevice, IntPtr.Zero, this);
                    // During an educate-mode recording the display setting is set false and then
                    // true; otherwise it is only set false.
                    if (RecordManager.IsRecording && UIRecOptions.Instance.CurrIsUsingEducateMode)
                    {
                        IntPtr hwnd = WindowExt.GetHandle(CameraPreviewDialogWindow);
                        WindowHelper.SetWindowSetDisplay(hwnd, false);
                        WindowHelper.SetWindowSetDisplay(hwnd, true);
                    }
                    else
                    {
                        WindowHelper.SetWindowSetDisplay(WindowExt.GetHandle(CameraPreviewDialogWindow), false);
                    }
                    
                }
                else
                {
                    // Hiding stops the preview and clears the last frame, so a reopened dialog
                    // does not show a stale image.
                    WebcamModel.Instance.StopWebcamDevicePreview(WebcamModel.Instance.SelectedWebCamDevice, this);
                    CameraFrame = null;
                }
            }
        }
        /// <summary>
        /// Forwards the buffer, width and height when a handler is set; frames are dropped
        /// otherwise.
        /// </summary>
        private void OnWebcamModelSelectedDeviceNewFrame(IntPtr buff, int width, int height, bool sizeChange)
        {
            if (CameraDeviceNewFrameHandler != null)
            {
                CameraDeviceNewFrameHandler(buff, width, height, false);
            }
        }
    }
}
