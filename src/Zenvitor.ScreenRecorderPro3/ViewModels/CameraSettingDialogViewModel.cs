/*
 * Lets the user pick a webcam, its preview position and shape, mirroring and the educate mode, and
 * shows a live preview while the dialog is open. The fields start from a snapshot of WebcamModel,
 * UIRecOptions and AppSettings. Changing the selected index stops the old device's preview and
 * starts the new one at once. Local property changes are sent to the model or to the view's
 * delegates through OnPropertyChanged. OnOK is the only place that writes the choices back to the
 * settings, and Clear must be called to detach from the singleton WebcamModel's events and free
 * the frame source.
 */
using Zenvitor.Utils.Record;
using Zenvitor.ScreenRecorderPro3.Components;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using GalaSoft.MvvmLight.Command;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class CameraSettingDialogViewModel : DialogViewModel
    {
        #region Public
        public Action<IntPtr, int, int, bool> CameraDeviceNewFrameHandler;              //摄像头预览窗口的新的刷新事件
        public Action<bool> EducateModeChanged;                                         //摄影模式切换
        public Action<CameraPostion> CameraPostionChanged;                              //摄像头位置变更
        #endregion

        #region Models
        /// <summary>
        /// Static, so the SVG is loaded once and shared by every instance of this dialog.
        /// </summary>
        private static readonly ImageSource logo = ImageResFileHelper.GetSvgImage("cameraPopTop");
        public override ImageSource Logo
        {
            get
            {
                return logo;
            }
        }

        public WebcamModel WebcamModel
        {
            get
            {
                return WebcamModel.Instance;
            }
        }
        private ImageSource cameraFrame;
        public ImageSource CameraFrame
        {
            get
            {
                return cameraFrame;
            }

            set
            {
                // Raises the change only when the reference actually changes, so assigning the
                // same source again does not cause a rebind.
                if (cameraFrame != value)
                {
                    cameraFrame = value;
                    RaisePropertyChanged("CameraFrame");
                }
            }
        }

        private CornerRadius previewBorderCornerRadius;
        public CornerRadius PreviewBorderCornerRadius
        {
            get 
            {
                return previewBorderCornerRadius;
            }
            set
            {
                Set(ref previewBorderCornerRadius, value);
            }
        }
        #endregion

        #region ViewModels
        /// <summary>
        /// Seeded from the model so the setter can tell which device's preview to stop when the
        /// selection first changes.
        /// </summary>
        private int selectedWebcamIndex = WebcamModel.Instance.SelectedWebcamIndex;
        public int SelectedWebcamIndex
        {
            get
            {
                return selectedWebcamIndex;
            }

            set
            {
                // Set already raises PropertyChanged; the old index is captured first because
                // OnSelectedWebcamIndexChanged needs both values to stop one preview and start the
                // other.
                if (selectedWebcamIndex != value)
                {
                    int oldIndex = selectedWebcamIndex;
                    Set(ref selectedWebcamIndex, value);
                    OnSelectedWebcamIndexChanged(oldIndex, selectedWebcamIndex);
                }
            }
        }

        private int selectedPropertyIndex = WebcamModel.Instance.SelectedPropertyIndex;
        public int SelectedPropertyIndex
        {
            get
            {
                return selectedPropertyIndex;
            }
            set
            {
                Set(ref selectedPropertyIndex, value);
            }
        }
        /// <summary>
        /// Localized once per instance. The array index is cast straight to CameraPostion in
        /// OnPropertyChanged and OnOK, so the order here must follow the enum's numeric values.
        /// </summary>
        private string[] webcamPositions = new[]
        {
            Localization.Localization.Get("Center"),
            Localization.Localization.Get("BottomRight"),
            Localization.Localization.Get("TopRight"),
            Localization.Localization.Get("LeftBottom"),
            Localization.Localization.Get("LeftTop"),
        };
        public string[] WebcamPositions { get { return webcamPositions; } }
        /// <summary>
        /// The enum is stored as its integer value, so it works as an index into WebcamPositions.
        /// </summary>
        private int webcamPositionIndex = (int)UIRecOptions.Instance.WebcamPostion;
        public int WebcamPositionIndex
        {
            get
            {
                return webcamPositionIndex;
            }
            set
            {
                Set(ref webcamPositionIndex, value);
            }
        }

        private string[] previewShapes = new[]
        {
            Localization.Localization.Get("Circle"),
            Localization.Localization.Get("Rectangle"),
        };               //预览样式
        public string[] PreviewShapes { get { return previewShapes; } }
        /// <summary>
        /// Stored as an index into PreviewShapes: 0 is Circle and 1 is Rectangle.
        /// </summary>
        private int previewShapeIndex = AppSettings.PreviewWebcamShape;
        public int PreviewShapeIndex
        {
            get
            {
                return previewShapeIndex;
            }
            set
            {
                Set(ref previewShapeIndex, value);
            }
        }

        private bool isLefRightFlip = AppSettings.IsWebcamLefRightFlip;
        public bool IsLefRightFlip
        {
            get
            {
                return isLefRightFlip;
            }
            set
            {
                Set(ref isLefRightFlip, value);
            }
        }

        private bool isEducate = AppSettings.IsUsingEducateMode;
        public bool IsEducate
        {
            get
            {
                return isEducate;
            }
            set
            {
                Set(ref isEducate, value);
            }
        }

        /// <summary>
        /// True only when AppSettings reports Windows 10; the view can use it to offer or hide the
        /// educate mode option.
        /// </summary>
        public bool SupportWebcamUseEducate
        {
            get
            {
                return AppSettings.IsWin10;
            }
        }

        public IntPtr Handle { get; set; }
        /// <summary>
        /// Used as the owner window of the device's property page opened by
        /// DisplayCameraOptionsCommand.
        /// </summary>
        public IntPtr ShowingDialogWindow { get; set; }
        public ICommand DisplayCameraOptionsCommand { get; private set; }

        public CameraSettingDialogViewModel()
        {
            DisplayCameraOptionsCommand = new RelayCommand(() =>
            {
                // The null-conditional call makes the command do nothing when no device is
                // selected.
                Models.WebcamModel.Instance.SelectedWebCamDevice?.DisplayPropertyPage(ShowingDialogWindow);
            });
            
            // WebcamModel.Instance outlives this dialog, so these subscriptions keep the view
            // model reachable until Clear removes them.
            WebcamModel.Instance.PropertyChanged += OnWebcamModelPropertyChanged;
            WebcamModel.Instance.SelectedDeviceNewFrame += OnWebcamModelSelectedDeviceNewFrame;

            this.PropertyChanged += OnPropertyChanged;

            // Starts from the camera chosen in the main record control. If this index equals the
            // model's current index, the setter does nothing, so no preview is stopped or started
            // here.
            var selectedIndex = ViewModelLocator.Instance.Main.MainRecControl.FullRecControl.CameraOptions.IndexOf(ViewModelLocator.Instance.Main.MainRecControl.FullRecControl.SelectedCameraOption);
            SelectedWebcamIndex = selectedIndex;
        }
        /// <summary>
        /// Turns the view model's own property changes into live effects. Nothing is saved to
        /// AppSettings here, so cancelling leaves the settings as they were.
        /// </summary>
        private void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case "SelectedPropertyIndex":
                    {
                        // Pushes the choice to the model. The model's echo in
                        // OnWebcamModelPropertyChanged writes the field directly, so no second
                        // PropertyChanged and no loop follow.
                        WebcamModel.Instance.SelectedPropertyIndex = SelectedPropertyIndex;
                        break;
                    }
                case "WebcamPositionIndex":
                    {
                        // Example: index 1 (BottomRight) is passed on as (CameraPostion)1.
                        CameraPostionChanged?.Invoke((CameraPostion)WebcamPositionIndex);
                        break;
                    }
                case "IsLefRightFlip":
                    {
                        WebCamDevice[] webcamDevices = WebcamModel.WebcamDevices;
                        int selectedWebcamIndex = WebcamModel.Instance.SelectedWebcamIndex;
                        // The bounds check skips the flip when nothing is selected (index -1) or
                        // the device list has shrunk.
                        if (selectedWebcamIndex >= 0 && selectedWebcamIndex < webcamDevices.Length)
                        {
                            // Flips the running preview at once; the choice is persisted only in
                            // OnOK.
                            webcamDevices[selectedWebcamIndex].SetHorizontalFlip(IsLefRightFlip);
                        }
                        break;
                    }
                case "IsEducate":
                    {
                        EducateModeChanged?.Invoke(IsEducate);
                        break;
                    }
            }
        }
        #endregion

        #region 事件响应
        /// <summary>
        /// Clears the bound property before disposing, so the view stops using the frame source
        /// before its resources are released.
        /// </summary>
        public override void Clear()
        {
            WebcamModel.Instance.PropertyChanged -= OnWebcamModelPropertyChanged;
            WebcamModel.Instance.SelectedDeviceNewFrame -= OnWebcamModelSelectedDeviceNewFrame;

            if (cameraFrame is FFMpegImageSource source)
            {
                CameraFrame = null;

                source.Dispose();
                source = null;
            }
        }

        protected override bool OnOK()
        {
            base.OnOK();

            // Enum.TryParse accepts a numeric string, so index 2 is parsed to the member whose
            // value is 2.
            if (Enum.TryParse(WebcamPositionIndex.ToString(), out CameraPostion webcamPostion))
            {
                UIRecOptions.Instance.WebcamPostion = webcamPostion;
            }

            AppSettings.PreviewWebcamShape = PreviewShapeIndex;
            AppSettings.IsWebcamLefRightFlip = isLefRightFlip;
            WebCamDevice[] webcamDevices = WebcamModel.WebcamDevices;
            // When the index is out of range, such as -1 with no camera, the stored CameraDevice
            // keeps its previous value.
            if (SelectedWebcamIndex >= 0 && SelectedWebcamIndex < webcamDevices.Length)
            {
                AppSettings.CameraDevice = webcamDevices[SelectedWebcamIndex]?.GUID;
            }

            //额外统计摄像头教育模式
            if (AppSettings.IsUsingEducateMode != this.IsEducate && this.IsEducate)
            {
                BehaviorStatistics.RealTimeSetDataNew(AppSettings.SysLangIsChinese ? "camera_setting_educatemode" : "camera_setting_educatemode", "1");
            }
            AppSettings.IsUsingEducateMode = this.IsEducate;

            return true;
        }

        private void OnWebcamModelPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Writes the field instead of the property, so the change is taken in without raising
            // PropertyChanged again.
            if (e.PropertyName == "SelectedPropertyIndex")
            {
                this.selectedPropertyIndex = WebcamModel.Instance.SelectedPropertyIndex;
            }
        }

        private void OnWebcamModelSelectedDeviceNewFrame(IntPtr buff, int width, int height, bool sizeChange)
        {
            // Passes the raw frame buffer and its size straight to the view; frames are dropped
            // when no handler is attached.
            CameraDeviceNewFrameHandler?.Invoke(buff, width, height, sizeChange);
        }

        /// <summary>
        /// The order matters: the old preview is stopped before the model's index changes, and the
        /// flip is applied before the new preview starts, so its first frames are already mirrored.
        /// </summary>
        private void OnSelectedWebcamIndexChanged(int oldIndex, int newIndex)
        {
            WebCamDevice[] webcamDevices = WebcamModel.WebcamDevices;

            if (oldIndex >= 0 && oldIndex < webcamDevices.Length)
            {
                WebcamModel.Instance.StopWebcamDevicePreview(webcamDevices[oldIndex], this);
            }
           
            // Set even when newIndex is out of range, so the model records a "none selected" index
            // such as -1.
            WebcamModel.Instance.SelectedWebcamIndex = newIndex;

            if (newIndex >= 0 && newIndex < webcamDevices.Length)
            {
                webcamDevices[newIndex].SetHorizontalFlip(IsLefRightFlip);
                WebcamModel.Instance.StartWebcamDevicePreview(webcamDevices[newIndex], IntPtr.Zero, this);
            }
        }
        #endregion
    }
}
