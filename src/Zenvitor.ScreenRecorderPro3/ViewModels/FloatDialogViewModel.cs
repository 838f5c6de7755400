/*
 * Drives the floating toolbar shown during recording: its visibility, chrome, opacity, and the
 * edit and show-main-window actions. The constructor subscribes to the static AppSettings and
 * RecordManager events, so settings and recording-state changes update the local mirrors and show
 * or hide the window through FloatDialogViewModelHelper. A per-recording "hidden this time" flag
 * overrides the automatic show rules until the window is shown again or the recording ends. The
 * view supplies the SetDisplay and UpdateWindowLocationToRecRegion delegates that move or display
 * the actual window.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using System.Drawing;
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight;
using Zenvitor.Utils.Record;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Helpers;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class FloatDialogViewModel : ViewModelBase
    {
        #region Models
        public UIRecOptions UIRecOptions
        {
            get
            {
                return UIRecOptions.Instance;
            }
        }

        /// <summary>
        /// Exposes the shared view models so the toolbar can bind to recording controls and stop
        /// settings without its own copies.
        /// </summary>
        public MainRecControlViewModel MainRecControlVM
        {
            get
            {
                return ViewModelLocator.Instance.Main.MainRecControl;
            }
        }

        public RecordingStopSettingDialogViewModel RecordingStopSettingVM
        {
            get
            {
                return RecordingStopSettingDialogViewModel.Instance;
            }
        }

        public Window FloatDialogWindow { get; set; }
        #endregion

        #region ViewModels
        /// <summary>
        /// These defaults are for Windows 10; the constructor switches to rounded corners with no
        /// padding on other systems.
        /// </summary>
        private CornerRadius winChromeRadius = new CornerRadius(0);
        public CornerRadius WinChromeRadius
        {
            get { return winChromeRadius; }
            set { Set(ref winChromeRadius, value); }
        }

        private Thickness winChromePadding = new Thickness(10);
        public Thickness WinChromePadding
        {
            get { return winChromePadding; }
            set { Set(ref winChromePadding, value); }
        }

        private bool visible = true;                                                        //悬浮窗可见性
        public bool WindowVisible                                                           //悬浮窗是否显示
        {
            get
            {
                return visible;
            }
            set
            {
                // When hiding, the view is told before the field changes; when showing, the field
                // is set first. The delegate is called even when the value is unchanged.
                if (value == false)
                {
                    SetDisplay?.Invoke(false);
                }
                Set(ref visible, value);
                if (value == true)
                {
                    // Showing the window ends any manual hide for this recording.
                    this.IsHidedOnThisTime = false;
                    SetDisplay?.Invoke(true);
                }
            }
        }                                            
        private bool isHidedOnThisTime;
        public bool IsHidedOnThisTime                                                       //悬浮窗在这一次录制中是否隐藏过
        {
            get
            {
                return isHidedOnThisTime;
            }
            set
            {
                Set(ref isHidedOnThisTime, value);
            }
        }                                   
        /// <summary>
        /// A snapshot of the setting, kept in sync by OnHideFloatWhenRecChanged.
        /// </summary>
        private bool floatHideWhenRec = AppSettings.HideFloatWhenRec;                       //录制时悬浮窗是否隐藏
        public bool FloatHideWhenRec                                                        
        {
            get
            {
                return floatHideWhenRec;
            }
            set
            {
                Set(ref floatHideWhenRec, value);
            }
        }

        /// <summary>
        /// Kept in sync by OnHideFloatWhenMinimizeChanged.
        /// </summary>
        private bool floatHideWhenMin = AppSettings.HideFloatWhenMinimize;                  //主窗口最小化时悬浮窗是否隐藏
        public bool FloatHideWhenMin
        {
            get
            {
                return floatHideWhenMin;
            }
            set
            {
                Set(ref floatHideWhenMin, value);
            }
        }

        private bool isRecording;
        public bool IsRecording
        {
            get
            {
                return isRecording;
            }
            set
            {
                Set(ref isRecording, value);
            }
        }

        private string resumeToolTip = App.IsWPS ? Localization.Localization.Get("Resume") : Localization.Localization.Get("Resume");
        public string ResumeToolTip
        {
            get 
            {
                return resumeToolTip;
            }
            set
            {
                Set(ref resumeToolTip, value); 
            }
        }

        /// <summary>
        /// A new array on each read: ten-percent steps from 1 down to 0.2, the same range
        /// LoadFloatOpacity clamps to.
        /// </summary>
        public double[] Opacities { get { return new double[] { 1, 0.9, 0.8, 0.7, 0.6, 0.5, 0.4, 0.3, 0.2 }; } }

        /// <summary>
        /// Static, so it is read once when the type is first used and shared by later instances.
        /// SetOpacityCommandImp refreshes it.
        /// </summary>
        public static double DefaultOpacity { get; private set; } = LoadFloatOpacity();
        private double opacity = DefaultOpacity;
        public double Opacity
        {
            get
            {
                return opacity;
            }

            set
            {
                Set(ref opacity, value);
            }
        }

        /// <summary>
        /// Starts false and changes only when AppSettings raises IsAutoStopRecording.
        /// </summary>
        private bool isAutoStopRecording = false;
        public bool IsAutoStopRecording
        {
            get
            {
                return isAutoStopRecording;
            }
            set
            {
                Set(ref isAutoStopRecording, value);
            }
        }

        private bool isHided;
        public bool IsHided
        {
            get
            {
                return isHided;
            }
            set
            {
                Set(ref isHided, value);
            }
        }
        #endregion

        #region ViewModelCommands
        public ICommand SetFloatWindowCommand { get; private set; }
        public ICommand ShowMainWindowCommand { get; private set; }
        public ICommand EditRecCommand { get; private set; }            // 点击编辑HANDLE的Command
        public ICommand SetOpacityCommand { get; private set; }      // 点击设置透明度
        #endregion


        #region 相关事件
        /// <summary>
        /// The bool tells the view whether to show a reset button; the rectangle is the recording's
        /// region.
        /// </summary>
        public System.Action<bool,Rectangle> UpdateWindowLocationToRecRegion;
        public System.Action<bool> SetDisplay;
        #endregion

        #region 构造函数
        public FloatDialogViewModel()
        {
            // Takes string codes; see SetFloatWindowCommandImpl.
            SetFloatWindowCommand = new RelayCommand<string>((string param) =>
            {
                SetFloatWindowCommandImpl(param);
            });

            ShowMainWindowCommand = new RelayCommand(() =>
            {
                ShowMainWindowCommandImp();
            });

            EditRecCommand = new RelayCommand<object>((object param) =>
            {
                EditRecCommandImp(param);
            });

            SetOpacityCommand = new RelayCommand<object>(param =>
            {
                SetOpacityCommandImp(param);
            });


            AppSettings.PropertyChanged += OnAppSettingsPropertyChanged;
            // Reads the current state from RecordManager, because the event carries no value.
            RecordManager.IsRecordingChanged += () =>
            {
                IsRecording = RecordManager.IsRecording;
            };
            RecordManager.PostRec += (RecPostEventArgs e) =>
            {
                // Each finished recording ends the manual hide, so the next one follows the
                // automatic rules again.
                this.IsHidedOnThisTime = false;
            };

            if (!AppSettings.IsWin10)
            {
                this.WinChromeRadius = new CornerRadius(12);
                this.WinChromePadding = new Thickness(0);
            }
        }
        #endregion

        #region Event
        public void HideOnThisTime()
        {
            IsHidedOnThisTime = true;
            FloatDialogViewModelHelper.Hide();
        }                                                       //将悬浮窗隐藏（只优先于“按下录制后悬浮窗是否隐藏”的设置）

        public void UpdateWindowLocation()
        {
            // Acts only at the start of a new recording; otherwise the window stays where it is.
            if (RecordManager.CurRecord != null && RecordManager.IsNewBegin)
            {
                // The reset button is hidden for Region and FullScreen recordings and shown for
                // every other record type.
                var showResetBtn = !(RecordManager.CurRecord.RecOptions.RecordType == enumRecType.Region 
                    || RecordManager.CurRecord.RecOptions.RecordType == enumRecType.FullScreen);
                UpdateWindowLocationToRecRegion?.Invoke(showResetBtn, RecordManager.CurRecord.RecOptions.RecordRect);
            }
        }

        private void SetFloatWindowCommandImpl(string param)
        {
            // "1" and "2" toggle the stored settings, and "0" toggles the manual hide; any other
            // string does nothing. The local mirrors are updated in OnAppSettingsPropertyChanged,
            // not here.
            if (param == "1")
            {
                AppSettings.HideFloatWhenRec = !AppSettings.HideFloatWhenRec;
            }
            else if (param == "2")
            {
                AppSettings.HideFloatWhenMinimize = !AppSettings.HideFloatWhenMinimize;
            }
            else if (param == "0")
            {
                if (this.IsHidedOnThisTime)
                {
                    // Only clears the flag; it does not show the window.
                    this.IsHidedOnThisTime = false;
                }
                else
                {
                    this.HideOnThisTime();
                }
            }
        }

        private void ShowMainWindowCommandImp()
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_show_mainpanel_recording", 1);
            // The activation delegate may be unset, in which case only the location update runs.
            ViewModelLocator.Instance.Main.ActivateWindow?.Invoke();
            ViewModelLocator.Instance.Main.UpdateMainLocation();
        }

        private void EditRecCommandImp(object param)                                       // 编辑HANDLE
        {                                                                                    
            // This makes the command a toggle. When not editing and the record supports editing,
            // Editing becomes true; a second click finds Editing true, so it becomes false.
            var isImageOpen = !UIRecOptions.Editing && RecordManager.CurRecord != null && RecordManager.CurRecord.SupportEdit;
            if (isImageOpen)
            {
                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_graf_recording", 1);
                ViewModelLocator.Instance.RecEdit.Opener = param as Window;
            }
            UIRecOptions.Editing = isImageOpen;
        }

        private void SetOpacityCommandImp(object param)
        {
            // The unboxing cast requires a boxed double, such as an item of Opacities; a string
            // parameter throws InvalidCastException.
            Opacity = (double)param;
            AppSettings.FloatOpacity = Opacity.ToString();
            // Reloading runs the stored text through the same parse and clamp that startup uses.
            DefaultOpacity = LoadFloatOpacity();
        }

        /// <summary>
        /// Dispatches by property name; other AppSettings changes are ignored.
        /// </summary>
        private void OnAppSettingsPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case "HideFloatWhenRec":
                    OnHideFloatWhenRecChanged();
                    break;
                case "HideFloatWhenMinimize":
                    OnHideFloatWhenMinimizeChanged();
                    break;
                case "IsAutoStopRecording":
                    IsAutoStopRecording = AppSettings.IsAutoStopRecording;

                    break;
            }
        }

        private void OnHideFloatWhenRecChanged()
        {
            FloatHideWhenRec = AppSettings.HideFloatWhenRec;
            // Acts only while a new recording is running. Example: with the setting turned off,
            // the window is shown only if it was not hidden by hand and the main window is hidden
            // or minimized.
            if (RecordManager.IsRecording && RecordManager.IsNewBegin)
            {
                if (AppSettings.HideFloatWhenRec)
                {
                    FloatDialogViewModelHelper.Hide();
                }
                else if(!IsHidedOnThisTime)
                {
                    var windowVisibility = ViewModelLocator.Instance.Main.WindowVisibility;
                    var windowState = ViewModelLocator.Instance.Main.WindowState;
                    if((windowVisibility != Visibility.Visible || windowState == WindowState.Minimized))
                    {
                        FloatDialogViewModelHelper.Show();
                    }
                }
            }
        }

        /// <summary>
        /// Acts only when the main window is hidden or minimized. Showing also requires a recording
        /// in progress and no manual hide.
        /// </summary>
        private void OnHideFloatWhenMinimizeChanged()
        {
            FloatHideWhenMin = AppSettings.HideFloatWhenMinimize;
            var windowVisibility = ViewModelLocator.Instance.Main.WindowVisibility;
            var windowState = ViewModelLocator.Instance.Main.WindowState;
            if((windowVisibility != Visibility.Visible) || windowState == WindowState.Minimized)
            {
                if (AppSettings.HideFloatWhenMinimize)
                {
                    FloatDialogViewModelHelper.Hide();
                }
                else if (!IsHidedOnThisTime)
                {
                    if (RecordManager.IsRecording)
                    {
                        FloatDialogViewModelHelper.Show();
                    }
                }
            }
        }

        /// <summary>
        /// Examples: "1.5" gives 1, "0.1" gives 0.2, and empty or unparsable text gives 1. Parsing
        /// and the ToString in SetOpacityCommandImp both use the current culture, so the saved text
        /// reads back the same way.
        /// </summary>
        private static double LoadFloatOpacity()
        {
            double d;
            if (!string.IsNullOrEmpty(AppSettings.FloatOpacity) &&
                double.TryParse(AppSettings.FloatOpacity, out d))
            {
                if (d > 1) return 1;
                if (d < 0.2) return 0.2;
                return d;
            }
            return 1;
        }
        #endregion

    }
}
