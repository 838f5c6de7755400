/*
 * A webcam recording dialog's view model that snapshots the app's recording state when it is built
 * and puts that state back when the dialog closes. The constructor builds localized audio-input
 * labels, subscribes to WebcamModel and UIRecOptions events, and selects the webcam whose GUID
 * matches AppSettings.CameraDevice, which can start its preview. While the dialog is open, changes
 * to this view model's properties are written through to WebcamModel and UIRecOptions. Each
 * incoming frame is scaled to a fixed display height and forwarded to CameraDeviceNewFrameHandler.
 * Closing during a recording asks for confirmation; a confirmed stop discards the output, and
 * OnAfterClose then restores the snapshot and returns the main window to its previous record mode.
 */
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Views;
using Zenvitor.Utils.Record;
using GalaSoft.MvvmLight.Command;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.ComponentModel;
using Zenvitor.ScreenRecorderPro3.Converters;
using Zenvitor.ScreenRecorderPro3.Helpers;
using System.Windows.Media;
using System.Windows;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class CameraRecordingViewModel : DialogViewModel
    {
        /// <summary>
        /// These initializers run when the instance is built, so they capture the state from before
        /// the dialog changes anything; OnAfterClose reads them to put that state back.
        /// </summary>
        bool IsGameTemple = App.IsGame;
        RecordType RecordTypeTemple = RecordManager.RecordingType;
        System.Windows.Visibility mainWindowVisibility = ViewModelLocator.Instance.Main.WindowVisibility;
        int cacheSelectedWebcamIndex = WebcamModel.Instance.SelectedWebcamIndex;
        string cacheSelectedAudioInput = UIRecOptions.Instance.SelectedAudioInput;
        bool cacheIsLefRightFlip = AppSettings.IsWebcamLefRightFlip;
        int cacheSelectedPropertyIndex = WebcamModel.Instance.SelectedPropertyIndex;
        /// <summary>
        /// Assigned at the end of the constructor, after the webcam selection, so it holds the
        /// property of the device chosen there.
        /// </summary>
        WebCamDevice.DeviceProperty cacheSelectedProperty;
        bool showCameraPreview = UIRecOptions.Instance.RecordWebcamEnabled;
        int previewShapeIndex = AppSettings.PreviewWebcamShape;
        bool preIsModeSelectPage = AppSettings.IsModeSelectPage;
        /// <summary>
        /// Receives each frame's buffer pointer, width, height and a size-changed flag from
        /// OnWebcamModelSelectedDeviceNewFrame.
        /// </summary>
        public Action<IntPtr, int, int, bool> CameraDeviceNewFrameHandler = null;
        /// <summary>
        /// The constructor attaches CloseWindowChange, which sets Cancel on the passed arguments
        /// when the user declines to stop an active recording.
        /// </summary>
        public Action<CancelEventArgs> CloseWindow = null;
        public Action ActiveWindow = null;
        public SynchronizationContext _synchronizationContext = SynchronizationContext.Current;
        /// <summary>
        /// When false, closing skips the stop-recording confirmation even while a recording runs.
        /// </summary>
        public bool IsShowDialog = true;
        /// <summary>
        /// Compared with each new frame's dimensions to detect a resolution change; both start at
        /// 0.
        /// </summary>
        private int lastFrameHeight = 0;
        private int lastFrameWidth = 0;
        public IntPtr ShowingDialogWindow { get; set; }
        public IntPtr Handle { get; set; }
        public override object param { get; set; }

        bool isChineseLang = Localization.Localization.Instance.IsCHS;
        public bool IsChineseLang
        {
            get { return isChineseLang; }
            set { Set("IsChineseLang", ref isChineseLang, value); }
        }

        private static readonly ImageSource logo = ImageResFileHelper.GetSvgImage("cameraPopTop");
        /// <summary>
        /// Maps each localized label shown in AudioInputs to the raw input name; the
        /// "NotRecordAudio" label maps to "None". Filled by AudioInitialize.
        /// </summary>
        public Dictionary<string, string> AudioInputsByLabel = new Dictionary<string, string>();

        public UIRecOptions UIRecOptions { get { return UIRecOptions.Instance; } }

        /// <summary>
        /// Fixed display height for the preview; FrameWidth is derived from it using each frame's
        /// aspect ratio.
        /// </summary>
        public double MaxFrameHeight { get { return 394d; } }

        public WebcamModel WebcamModel
        {
            get
            {
                return WebcamModel.Instance;
            }
        }

        public override ImageSource Logo
        {
            get
            {
                return ImageResFileHelper.GetSvgImage("camera-normal");
            }
        }

        private static CameraRecordingViewModel _instance;
        /// <summary>
        /// Lazily creates an instance, but the constructor also assigns _instance, so this returns
        /// the most recently constructed view model.
        /// </summary>
        public static CameraRecordingViewModel Instance
        {
            get
            {
                if (_instance == null)
                {
                    _instance = new CameraRecordingViewModel();
                }
                return _instance;
            }
        }

        bool maskShow = false;
        public bool MaskShow
        {
            get { return maskShow; }
            // True while the confirmation message box is shown over the dialog.
            protected set { Set("MaskShow", ref maskShow, value); }
        }
        public List<string> AudioInputs
        {
            get { return audioInputs; }
            set { Set("AudioInputs", ref audioInputs, value); }
        }
        public double FrameWidth
        {
            get { return frameWidth; }
            set { Set("FrameWidth", ref frameWidth, value); }
        }

        Visibility cameraRecordingVisibility;
        public Visibility CameraRecordingVisibility
        {
            get { return cameraRecordingVisibility; }
            set { Set("CameraRecordingVisibility", ref cameraRecordingVisibility, value); }
        }

        public double FrameHeight
        {
            get { return frameHeight; }
            set { Set("FrameHeight", ref frameHeight, value); }
        }

        int selectedWebcamIndex = WebcamModel.Instance.SelectedWebcamIndex;
        public int SelectedWebcamIndex
        {
            get { return selectedWebcamIndex; }
            set
            {
                // Only a real change stops the old preview and starts the new one. If the
                // constructor's lookup returns the index already held, no preview is started
                // through this path.
                if (selectedWebcamIndex != value)
                {
                    int oldIndex = selectedWebcamIndex;
                    Set("SelectedWebcamIndex", ref selectedWebcamIndex, value);
                    OnSelectedWebcamIndexChanged(oldIndex, selectedWebcamIndex);
                }
            }
        }

        String selectedAudioInput = UIRecOptions.Instance.SelectedAudioInput;
        public String SelectedAudioInput
        {
            get { return selectedAudioInput; }
            set { Set("SelectedAudioInput", ref selectedAudioInput, value); }
        }

        bool isLefRightFlip = AppSettings.IsWebcamLefRightFlip;
        public bool IsLefRightFlip
        {
            get { return isLefRightFlip; }
            set { Set("IsLefRightFlip", ref isLefRightFlip, value); }
        }

        int selectedPropertyIndex;
        public int SelectedPropertyIndex
        {
            get { return selectedPropertyIndex; }
            set { Set("SelectedPropertyIndex", ref selectedPropertyIndex, value); }
        }

        /// <summary>
        /// Shows "-" until UIRecOptions first reports RecDataSize or FreeSpaceSize.
        /// </summary>
        string recDataSizeShow = "-";
        public string RecDataSizeShow
        {
            get { return recDataSizeShow; }
            set { Set("RecDataSizeShow", ref recDataSizeShow, value); }
        }

        public ICommand StartRecCommand { get; private set; }
        public ICommand SetRecCommand { get; private set; }
        public bool IsOnClose;

        private List<string> audioInputs = new List<string>();
        /// <summary>
        /// Placeholder preview size used until the first frame arrives.
        /// </summary>
        private double frameWidth = 100d;
        private double frameHeight = 100d;

        public CameraRecordingViewModel()
        {
            // Runs before OnPropertyChanged is attached, so its initial SelectedAudioInput
            // assignment is not written back to UIRecOptions.
            AudioInitialize();

            WebcamModel.Instance.PropertyChanged += OnWebcamModelPropertyChanged;
            WebcamModel.Instance.SelectedDeviceNewFrame += OnWebcamModelSelectedDeviceNewFrame;
            this.UIRecOptions.PropertyChanged += OnUIRecOptionsChanged;
            this.PropertyChanged += OnPropertyChanged;
            this.CloseWindow += CloseWindowChange;
            StartRecCommand = new RelayCommand(StartRecCommandImpl);
            SetRecCommand = new RelayCommand(SetRecCommandImpl);

            // Runs after the handlers are attached, so the chosen index is also pushed to
            // WebcamModel.Instance.SelectedPropertyIndex; the earlier snapshot in
            // cacheSelectedPropertyIndex is what gets restored on close.
            GetCameraPropertyIndex();
            IsOnClose = false;
            _instance = this;

            // FindIndex returns -1 when no webcam GUID matches AppSettings.CameraDevice. This
            // result also replaces the initializer value of cacheSelectedWebcamIndex, so it is the
            // index restored on close.
            UIRecOptions.Instance.SelectedWebcamIndex = cacheSelectedWebcamIndex = UIRecOptions.Instance.WebcamList.ToList().FindIndex(c => c.GUID.Equals(AppSettings.CameraDevice));
            // Goes through the setter, which starts the preview when the index is in range.
            SelectedWebcamIndex = UIRecOptions.Instance.SelectedWebcamIndex;
            cacheSelectedProperty = UIRecOptions.Instance.SelectedWebCamDevice?.SelectedProperty;
        }

        private void StartRecCommandImpl()
        {
            UIRecOptions.RecordWebcam();
        }

        /// <summary>
        /// Opens the selected device's own property page, passing the bound window's handle;
        /// nothing happens when no device is selected.
        /// </summary>
        private void SetRecCommandImpl()
        {
            if (UIRecOptions.Instance.SelectedWebCamDevice != null)
            {
                UIRecOptions.Instance.SelectedWebCamDevice.DisplayPropertyPage(this.BoundedWindow.GetHandle());
            }
        }

        /// <summary>
        /// Returning false keeps the dialog open. A confirmed stop returns true without calling
        /// base.OnClose. IsOnClose is set first so that the webcam index restore in OnAfterClose
        /// does not start a new preview.
        /// </summary>
        protected override bool OnClose()
        {
            if (RecordManager.IsRecording && IsShowDialog)
            {
                MaskShow = true;
                MessageBoxResult result = MessageBoxDialogHelper.Show(this, string.Format("{0}\n{1}", Localization.Localization.Get("SureStopRecording"), Localization.Localization.Get("RecordingWillNotSave")), Localization.Localization.Get("Confirm"), MessageBoxButton.YesNo, MessageBoxImage.Question);
                if (result == MessageBoxResult.Yes)
                {
                    // Removing before adding keeps exactly one subscription even if closing is
                    // attempted more than once.
                    Rec.onStopped -= OnRecStoppedDeleteOutput;
                    Rec.onStopped += OnRecStoppedDeleteOutput;

                    // Marks the recording as not to be saved before the stop command runs;
                    // OnRecStoppedDeleteOutput then removes the output file.
                    RecordManager.IsSaveFile = false;
                    UIRecOptions.StopRecCommand.Execute(null);
                    IsOnClose = true;
                    return true;
                }
                else
                {
                    MaskShow = false;
                    return false;
                }
            }
            IsOnClose = true;
            return base.OnClose();
        }

        protected override void OnAfterClose()
        {
            // Frames are detached first so that nothing is forwarded while the device selection is
            // being restored.
            WebcamModel.Instance.SelectedDeviceNewFrame -= OnWebcamModelSelectedDeviceNewFrame;
            WebcamModel.Instance.StopWebcamDevicePreview(WebcamModel.Instance.SelectedWebCamDevice, this);
            // Goes through the setter: it stops the current preview and writes the index back to
            // WebcamModel, and it starts no new preview while IsOnClose is set.
            SelectedWebcamIndex = cacheSelectedWebcamIndex;
            if (UIRecOptions.Instance.SelectedWebCamDevice != null)
            {
                UIRecOptions.Instance.SelectedWebCamDevice.SelectedProperty = cacheSelectedProperty;
            }
            WebcamModel.Instance.SelectedPropertyIndex = cacheSelectedPropertyIndex;
            // Raises OnPropertyChanged, which applies the cached flip to the device at
            // WebcamModel's now-restored index.
            IsLefRightFlip = cacheIsLefRightFlip;
            // Setting the label raises OnPropertyChanged, which writes the matching raw input back
            // to UIRecOptions or turns audio off for "None". When the cached input is no longer
            // listed, the current label stays.
            SelectedAudioInput = AudioInputsByLabel.Where(q => q.Value == cacheSelectedAudioInput).FirstOrDefault().Key ?? SelectedAudioInput;
            RecordManager.RecordingType = RecordTypeTemple;
            UIRecOptions.Instance.RecordWebcamEnabled = showCameraPreview;

            // Runs on the UI thread. A "ScheduleTaskCloseWin" param leaves the main window's
            // visibility unchanged.
            Application.Current.Dispatcher.Invoke(() =>
            {
                if (param == null || param.ToString() != "ScheduleTaskCloseWin")
                {
                    ViewModelLocator.Instance.Main.WindowVisibility = mainWindowVisibility;
                }
            });

            AppSettings.PreviewWebcamShape = previewShapeIndex;

            // Only when the mode-select page was not showing at open. Audio, Game, and
            // Screen-in-Window-region types reopen that mode; the window case also unlocks the
            // window and passes "Window". Any other type uses raw menu index 3 when a game was
            // active at open, otherwise 0.
            if (!preIsModeSelectPage)
            {
                string windowMode = "";
                if (RecordManager.RecordingType == RecordType.Audio || RecordManager.RecordingType == RecordType.Game ||
                    (RecordManager.RecordingType == RecordType.Screen && this.UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.Window))
                {
                    if (RecordManager.RecordingType == RecordType.Screen && this.UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.Window)
                    {
                        ViewModelLocator.Instance.Main.MainRecControl.IsNotLockWindow = true;
                        windowMode = RecordModel.SupportedRegionMode.Window.ToString();
                    }
                    ViewModelLocator.Instance.Main.MainRecControl.RecordMenuItemAction((int)(IsGameTemple ? RecordType.Game : RecordManager.RecordingType), windowMode);
                }
                else
                {
                    ViewModelLocator.Instance.Main.MainRecControl.RecordMenuItemAction(IsGameTemple ? 3 : 0, "");
                }
            }
        }
        /// <summary>
        /// A change to either size value recomputes the combined size text. CurAudioVolume is
        /// re-raised under the same name for this view model's listeners.
        /// </summary>
        private void OnUIRecOptionsChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case "RecDataSize":
                case "FreeSpaceSize":
                    this.RecDataSizeShow = RecDataSizeConverter.ConvertDataFreeSpace(UIRecOptions.RecDataSize, UIRecOptions.FreeSpaceSize);
                    break;
                case "CurAudioVolume":
                    RaisePropertyChanged(e.PropertyName);
                    break;
                default:
                    break;
            }
        }

        private void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case "SelectedPropertyIndex":
                    {
                        WebcamModel.Instance.SelectedPropertyIndex = SelectedPropertyIndex;
                        break;
                    }
                // Uses WebcamModel's selected index rather than this view model's, with a range
                // check so that -1 or a stale index is ignored.
                case "IsLefRightFlip":
                    {
                        WebCamDevice[] webCamDevices = WebcamModel.WebcamDevices;
                        int selectedWebcamIndex = WebcamModel.Instance.SelectedWebcamIndex;
                        if (selectedWebcamIndex >= 0 && selectedWebcamIndex < webCamDevices.Length)
                        {
                            webCamDevices[selectedWebcamIndex].SetHorizontalFlip(IsLefRightFlip);
                        }
                        break;
                    }
                case "SelectedAudioInput":
                    {
                        // AudioInputsByLabel maps a localized label to the raw input name. Choosing
                        // "None" (case-insensitive) only disables audio and keeps the previously
                        // selected input.
                        string device = AudioInputsByLabel[SelectedAudioInput];
                        if (device.ToUpper() != "None".ToUpper())
                        {
                            this.UIRecOptions.SelectedAudioInput = device;
                            this.UIRecOptions.RecordAudioEnabled = true;
                        }
                        else
                        {
                            this.UIRecOptions.RecordAudioEnabled = false;
                        }
                        break;
                    }
            }


        }

        /// <summary>
        /// The old device's preview is stopped only if its index is in range. The new index is
        /// written to WebcamModel even when it is -1. Flip is applied before the preview starts,
        /// and the start is skipped once closing has begun. The preferred capture property is then
        /// recomputed for the new device.
        /// </summary>
        private void OnSelectedWebcamIndexChanged(int oldIndex, int newIndex)
        {
            WebCamDevice[] webCamDevices = WebcamModel.WebcamDevices;
            if (oldIndex >= 0 && oldIndex < webCamDevices.Length)
            {
                WebcamModel.Instance.StopWebcamDevicePreview(webCamDevices[oldIndex], this);
            }

            WebcamModel.Instance.SelectedWebcamIndex = newIndex;

            if (newIndex >= 0 && newIndex < webCamDevices.Length)
            {
                if (!IsOnClose)
                {
                    webCamDevices[newIndex].SetHorizontalFlip(IsLefRightFlip);
                    WebcamModel.Instance.StartWebcamDevicePreview(webCamDevices[newIndex], IntPtr.Zero, this);
                }
            }
            GetCameraPropertyIndex();
        }

        private void OnWebcamModelPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "SelectedPropertyIndex")
            {
                // Writes the backing field directly, without Set, so no PropertyChanged fires and
                // the value is not pushed back into WebcamModel.
                this.selectedPropertyIndex = WebcamModel.Instance.SelectedPropertyIndex;
            }
        }

        private void OnWebcamModelSelectedDeviceNewFrame(IntPtr buff, int width, int height, bool sizeChange)
        {
            // Forces the flag when the dimensions differ from the previous frame; since both start
            // at 0, the first frame always counts as changed.
            if (lastFrameHeight != height || lastFrameWidth != width)
            {
                sizeChange = true;
            }
            this.FrameHeight = this.MaxFrameHeight;
            // For example, a 1280x720 frame gives FrameHeight 394 and FrameWidth 394*1280/720 ≈
            // 700.44.
            this.FrameWidth = this.FrameHeight * width / height;
            lastFrameHeight = height;
            lastFrameWidth = width;
            CameraDeviceNewFrameHandler?.Invoke(buff, width, height, sizeChange);
        }

        /// <summary>
        /// Asks the same confirmation as OnClose but reports a refusal through e.Cancel. Otherwise
        /// it calls OnAfterClose directly, without setting IsOnClose.
        /// </summary>
        private void CloseWindowChange(CancelEventArgs e)
        {
            if (RecordManager.IsRecording && IsShowDialog)
            {
                MaskShow = true;
                MessageBoxResult result = MessageBoxDialogHelper.Show(this, string.Format("{0}\n{1}", Localization.Localization.Get("SureStopRecording"), Localization.Localization.Get("RecordingWillNotSave")), Localization.Localization.Get("Confirm"), MessageBoxButton.YesNo, MessageBoxImage.Question);
                if (result == MessageBoxResult.Yes)
                {
                    Rec.onStopped -= OnRecStoppedDeleteOutput;
                    Rec.onStopped += OnRecStoppedDeleteOutput;
                    RecordManager.IsSaveFile = false;
                    UIRecOptions.StopRecCommand.Execute(null);
                }
                else
                {
                    e.Cancel = true;
                    MaskShow = false;
                    return;
                }
            }
            this.OnAfterClose();
        }

        private void OnRecStoppedDeleteOutput(string sessionID, enumRecStopType stopType, string outputFile)
        {
            // Acts once: it unsubscribes on the first stop event of any kind. It deletes the file
            // only for a webcam stop while the record type is Camera.
            Rec.onStopped -= OnRecStoppedDeleteOutput;
            if (stopType == enumRecStopType.WebCam && RecordManager.RecordingType == RecordType.Camera)
            {
                Helpers.FileDirectoryHelper.TryDelFile(outputFile);
            }
        }

        /// <summary>
        /// Each raw input except "None" gets its localized label. "None" is appended last under the
        /// "NotRecordAudio" label, and only when the recorder lists it.
        /// </summary>
        public void AudioInitialize()
        {
            if (Zenvitor.Utils.Record.RecAudio.AudioInputs != null)
            {
                Zenvitor.Utils.Record.RecAudio.AudioInputs.ToList().ForEach((o) =>
                {
                    if (o != "None")
                    {
                        AudioInputsByLabel.Add(Zenvitor.ScreenRecorderPro3.Localization.Localization.Get(o), o);
                        AudioInputs.Add(Zenvitor.ScreenRecorderPro3.Localization.Localization.Get(o));
                    }
                });

                if (Zenvitor.Utils.Record.RecAudio.AudioInputs.ToList().Any(o => o == "None"))
                {
                    AudioInputsByLabel.Add(Zenvitor.ScreenRecorderPro3.Localization.Localization.Get("NotRecordAudio"), "None");
                    AudioInputs.Add(Zenvitor.ScreenRecorderPro3.Localization.Localization.Get("NotRecordAudio"));
                }

            }
            // When the cached input is not listed, FirstOrDefault yields a default pair whose Key
            // is null, so SelectedAudioInput becomes null.
            SelectedAudioInput = AudioInputsByLabel.Where(q => q.Value == cacheSelectedAudioInput).FirstOrDefault().Key;
        }

        public void GetCameraPropertyIndex()
        {
            try
            {
                // Picks the widest frame size, breaking ties by highest average FPS. For example,
                // 1920 at 30, 1920 at 60 and 1280 at 60 selects 1920 at 60. Any exception is
                // swallowed, leaving SelectedPropertyIndex unchanged.
                SelectedPropertyIndex = WebcamModel.DeviceProperties.ToList().OrderByDescending(o => o.FrameSize.Width).ThenByDescending(o => o.AverageFPS).FirstOrDefault().Index;
            }
            catch
            {
            }
        }
    }
}
