/*
 * Backs the main recording panel, with its screen, record-mode, speaker, microphone and camera
 * pickers and its full-screen, custom-area, window, audio and camera commands. LoadCommand runs
 * InitOptions once RecordModel is initialized, and InitOptions builds the option lists, restores
 * saved selections from AppSettings, then sets optInited. Until then, the setters only store
 * values, and ChangeAudio, ChangeCamera and the full-screen command return at once. After that,
 * each selection or toggle is pushed into the shared UIRecOptions singleton, RecordModel and
 * AppSettings. Events from UIRecOptions, the main window, the camera window and the language
 * service feed back into these same properties.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using GalaSoft.MvvmLight;
using System.Collections.ObjectModel;
using static Zenvitor.ScreenRecorderPro3.Models.RecordModel;
using Zenvitor.ScreenRecorderPro3.Models.Option;
using GalaSoft.MvvmLight.Command;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Localization;
using System.Windows;
using System.Windows.Controls;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.Utils.Record;
using log4net;
using Zenvitor.ScreenRecorderPro3.Properties;
using System.Windows.Interop;
using System.ComponentModel;
using System.Web.UI;

namespace Zenvitor.ScreenRecorderPro3.ViewModels.UserControls
{
    //录制大控件（左上角，右上角，中间）ViewModel
    class FullRecControlViewModel : ViewModelBase
    {
        #region 成员列表
        /// <summary>
        /// Set to true only at the end of InitOptions. While it is false, ChangeAudio, ChangeCamera
        /// and FullScreenRecordCommand do nothing. Once it is true, InitOptions returns at once, so
        /// the lists are built at most once.
        /// </summary>
        private bool optInited = false;//option组件是否加载完毕     

        /// <summary>
        /// 用于线程锁
        /// </summary>
        private readonly object _thumbnailLock = new object();//lock对象

        /// <summary>
        /// Used only by FullScreenRecordCommand, to log the region that results from a full-screen
        /// switch.
        /// </summary>
        private log4net.ILog log = log4net.LogManager.GetLogger(typeof(FullRecControlViewModel));

        #endregion

        #region 事件处理
        /// <summary>
        /// Subscribes to Application.Current.MainWindow, so the main window must already exist when
        /// this view model is constructed.
        /// </summary>
        public FullRecControlViewModel()
        {
            // UIRecOptions returns the UIRecOptions singleton. The handler reacts to its
            // RegionMode and RecordWebcamEnabled changes.
            UIRecOptions.PropertyChanged += UIRecOptions_PropertyChanged;
            Localization.Localization.LanguageChanged += Localization_LanguageChanged;

            Helpers.CameraRecordingWindowHelper.OnClosed += Camera_Closed;

            //需要监听的是主窗体是否在显示
            //主窗体的最小化和激活
            Application.Current.MainWindow.IsVisibleChanged += MainWindow_IsVisibleChanged;
            // Both window handlers refresh the selected screen's thumbnail, so the preview is
            // current whenever the main window becomes visible or leaves the minimized state.
            Application.Current.MainWindow.StateChanged += MainWindow_StateChanged;
        }


        /// <summary>
        /// Fires on any state change; Normal and Maximized both lead to a refresh, while Minimized
        /// is ignored.
        /// </summary>
        private void MainWindow_StateChanged(object sender, EventArgs e)
        {
            //当前设备所在窗体的状态发生变更
            if (Application.Current.MainWindow.WindowState != WindowState.Minimized)
            {
                RefreshScreenThumbail();
            }
        }

        /// <summary>
        /// The new value arrives boxed as object, so it is type-checked before being compared to
        /// true; hiding the window does nothing.
        /// </summary>
        private void MainWindow_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (e.NewValue is bool && (bool)e.NewValue == true)
            {
                RefreshScreenThumbail();
            }
        }

        /// <summary>
        /// 刷新当前所选屏幕的缩略图
        /// </summary>
        private async void RefreshScreenThumbail()
        {
            // The thumbnail is read and replaced inside the lock, so two refreshes through this
            // method cannot interleave their writes to the same option.
            lock (_thumbnailLock)
            {
                if (SelectedScreenOption != null)
                {
                    // The thumbnail is fetched by the selected option's Id, which is the screen
                    // device string stored by InitOptions.
                    var image = Zenvitor.ScreenRecorderPro3.Helpers.ScreenHelper.GetThumbnail(SelectedScreenOption.Id);

                    if (image != null)
                    {
                        // A null image leaves the previous thumbnail in place rather than clearing
                        // it.
                        SelectedScreenOption.Thumbnail = image;
                    }
                }
            }
        }


        //关闭摄像头预览
        private void Camera_Closed()
        {
            // Realigns the panel's tab and record option with the current region mode once the
            // camera window closes. For example, Custom or FixedSize selects tab 1 and the first
            // more-option, and any other mode falls to tab 0.
            var region = UIRecOptions.Instance.RegionMode;

            if (region == SupportedRegionMode.Custom || region == SupportedRegionMode.FixedSize)
            {
                SelectedIndex = 1;
                SelectedRecOption = MoreRecOptions[0];
            }
            else if (region == SupportedRegionMode.Window)
            {
                // Index 2 is the window tab, matching the mapping in InitOptions.
                SelectedIndex = 2;
                SelectedRecOption = MoreRecOptions[1];
            }
            else
            {
                // Assigning 0 runs FullScreenRecordCommand through the SelectedIndex setter, so
                // closing the camera in full-screen mode re-applies full-screen recording.
                SelectedIndex = 0;
                SelectedRecOption = MoreRecOptions[0];
            }
        }
        #endregion

        #region 属性列表
        /// <summary>
        /// Always the shared singleton, the same object that other code reaches as
        /// UIRecOptions.Instance.
        /// </summary>
        public UIRecOptions UIRecOptions
        {
            get { return Models.UIRecOptions.Instance; }
        }

        public ObservableCollection<ScreenOption> ScreenOptions
        {
            get { return screenOptions; }
            set { Set(ref screenOptions, value); }
        }
        public ObservableCollection<MoreRecOption> MoreRecOptions
        {
            get { return moreRecOptions; }
            set { Set(ref moreRecOptions, value); }
        }
        public ObservableCollection<SoundOption> SoundOutputOptions
        {
            get { return soundOutputOptions; }
            set { Set(ref soundOutputOptions, value); }
        }
        public ObservableCollection<SoundOption> SoundInputOptions
        {
            get { return soundInputOptions; }
            set { Set(ref soundInputOptions, value); }
        }
        public ObservableCollection<CameraOption> CameraOptions
        {
            get { return cameraOptions; }
            set { Set(ref cameraOptions, value); }
        }

        /// <summary>
        /// The Set result is ignored, so reassigning the same option still rewrites
        /// UIRecOptions.SelectedScreen and refreshes the thumbnail.
        /// </summary>
        public ScreenOption SelectedScreenOption
        {
            get { return selectedScreenOption; }
            set
            {
                Set(ref selectedScreenOption, value);
                UIRecOptions.SelectedScreen = value.Id;
                RefreshScreenThumbail();
            }
        }
        public MoreRecOption SelectedRecOption
        {
            get { return selectedRecOption; }
            set { Set(ref selectedRecOption, value); }
        }
        /// <summary>
        /// A null assignment is stored but neither persisted nor applied. A non-null one saves the
        /// device Id to AppSettings and reapplies audio, which is skipped until optInited is set.
        /// </summary>
        public SoundOption SelectedSoundInputOption
        {
            get { return selectedSoundInputOption; }
            set
            {
                Set(ref selectedSoundInputOption, value);
                if (SelectedSoundInputOption != null)
                {
                    AppSettings.RecMicrophoneDevice = SelectedSoundInputOption.Id;
                    ChangeAudio();
                }
            }
        }
        /// <summary>
        /// Mirrors the microphone setter, writing the speaker Id to AppSettings.RecAudioDevice.
        /// </summary>
        public SoundOption SelectedSoundOutputOption
        {
            get { return selectedSoundOutputOption; }
            set
            {
                Set(ref selectedSoundOutputOption, value);
                if (SelectedSoundOutputOption != null)
                {
                    AppSettings.RecAudioDevice = SelectedSoundOutputOption.Id;
                    ChangeAudio();
                }
            }
        }
        /// <summary>
        /// Only a non-null camera is applied; ChangeCamera then persists it when the camera is
        /// enabled.
        /// </summary>
        public CameraOption SelectedCameraOption
        {
            get { return selectedCameraOption; }
            set
            {
                Set(ref selectedCameraOption, value);
                if (value != null)
                {
                    ChangeCamera();
                }
            }
        }

        /// <summary>
        /// The flag is saved to AppSettings immediately, even before initialization. Audio is
        /// reapplied only when a microphone option is selected.
        /// </summary>
        public bool SoundInputEnabled
        {
            get { return soundInputEnabled; }
            set
            {
                Set(ref soundInputEnabled, value);
                AppSettings.SoundInputEnabled = value;
                if (SelectedSoundInputOption != null)
                {
                    ChangeAudio();
                }
            }
        }
        /// <summary>
        /// The same pattern as SoundInputEnabled, but for system sound.
        /// </summary>
        public bool SoundOutputEnabled
        {
            get { return soundOutputEnabled; }
            set
            {
                Set(ref soundOutputEnabled, value);
                AppSettings.SoundOutputEnabled = value;
                if (SelectedSoundOutputOption != null)
                {
                    ChangeAudio();
                }
            }
        }
        /// <summary>
        /// The chained assignment writes one value to both AppSettings.CameraEnabled and
        /// UIRecOptions.RecordWebcamEnabled. UIRecOptions_PropertyChanged copies
        /// RecordWebcamEnabled back into CameraEnabled when that property change is raised.
        /// </summary>
        public bool CameraEnabled
        {
            get { return cameraEnabled; }
            set
            {
                Set(ref cameraEnabled, value);

                UIRecOptions.RecordWebcamEnabled = AppSettings.CameraEnabled = CameraEnabled;

                if (SelectedCameraOption != null)
                {
                    ChangeCamera();
                }
            }
        }
        /// <summary>
        /// Index 0 is the full-screen tab. Every assignment of 0, including a repeated 0, executes
        /// FullScreenRecordCommand, which does nothing before optInited is set.
        /// </summary>
        public int SelectedIndex
        {
            get { return selectedIndex; }
            set
            {
                Set(ref selectedIndex, value);
                if (value == 0)
                {
                    FullScreenRecordCommand.Execute(null);
                }
            }
        }
        #endregion

        #region 命令集

        /// <summary>
        /// 设置声音命令
        /// </summary>
        public RelayCommand SettingAudioCommand
        {
            get
            {
                // The command is created lazily on first access and cached in its backing field,
                // so bindings always receive the same instance.
                return this.settingAudioCommand ?? (this.settingAudioCommand = new RelayCommand(
                                                                               () =>
                                                                               {
                                                                                   BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_sound_option_mainpanel");
                                                                                   WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.sound_drop, "options");

                                                                                   // All three level-recording flags are switched on
                                                                                   // before the volume dialog opens.
                                                                                   UIRecOptions.SystemAudioLevelRecord = true;
                                                                                   UIRecOptions.MicrophoneLevelRecord = true;
                                                                                   UIRecOptions.VolumeLevelRecord = true;

                                                                                   // The dialog receives the audio input that
                                                                                   // RecordModel.ConvertAudioInput derives from the
                                                                                   // current SelectedAudioInput string, such as "Both"
                                                                                   // or "None".
                                                                                   VolumeSettingDialogHelper.Show(ViewModelLocator.Instance.Main, RecordModel.ConvertAudioInput(UIRecOptions.SelectedAudioInput));

                                                                                   // After the dialog closes, both selections are
                                                                                   // re-read from the device Ids saved in AppSettings.
                                                                                   // An Id with no matching option yields null, which
                                                                                   // the setters accept without applying.
                                                                                   SelectedSoundInputOption = SoundInputOptions.FirstOrDefault(i => i.Id.Equals(AppSettings.RecMicrophoneDevice));
                                                                                   SelectedSoundOutputOption = SoundOutputOptions.FirstOrDefault(i => i.Id.Equals(AppSettings.RecAudioDevice));
                                                                               }));
            }
        }

        //设置摄像头
        public RelayCommand SettingCameraCommand
        {
            get
            {
                return this.settingCameraCommand ?? (this.settingCameraCommand = new RelayCommand(
                                                                               () =>
                                                                               {
                                                                                   BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_camera_option_mainpanel");
                                                                                   // The current webcam flag is saved here and restored
                                                                                   // at the end, so the main camera output is paused
                                                                                   // only while the settings dialog previews.
                                                                                   var cameraPriviledEnable = UIRecOptions.Instance.RecordWebcamEnabled;
                                                                                   //预览状态下先暂停摄像头的画面
                                                                                   UIRecOptions.Instance.RecordWebcamEnabled = false;

                                                                                   // The dialog view model is passed to the preview
                                                                                   // call and the stop call, so both refer to the same
                                                                                   // preview session; IntPtr.Zero is given as the
                                                                                   // window handle.
                                                                                   var vm = new CameraSettingDialogViewModel();
                                                                                   //开始预览  
                                                                                   WebcamModel.Instance.StartWebcamDevicePreview(WebcamModel.Instance.SelectedWebCamDevice, IntPtr.Zero, vm);


                                                                                   // Changes are applied only when Show returns true.
                                                                                   // The webcam index, the position (cast from an int
                                                                                   // to CameraPostion) and the camera option all come
                                                                                   // from the dialog.
                                                                                   if (CameraSettingDialogHelper.Show(ViewModelLocator.Instance.Main, vm))
                                                                                   {
                                                                                       UIRecOptions.Instance.SelectedWebcamIndex = vm.SelectedWebcamIndex;
                                                                                       UIRecOptions.Instance.WebcamPostion = (CameraPostion)vm.WebcamPositionIndex;
                                                                                       // Indexing CameraOptions by the webcam index relies
                                                                                       // on CameraOptions being built from WebcamList in
                                                                                       // the same order.
                                                                                       SelectedCameraOption = CameraOptions[vm.SelectedWebcamIndex];
                                                                                   }

                                                                                   //停止预览  
                                                                                   WebcamModel.Instance.StopWebcamDevicePreview(WebcamModel.Instance.SelectedWebCamDevice, vm);
                                                                                   // After the preview stops, the selection is re-read
                                                                                   // from AppSettings.CameraDevice, so the picker ends
                                                                                   // on whichever device Id was last persisted.
                                                                                   SelectedCameraOption = CameraOptions.FirstOrDefault(i => i.Id.Equals(AppSettings.CameraDevice));
                                                                                   // Restores the webcam flag captured before the
                                                                                   // dialog opened.
                                                                                   UIRecOptions.Instance.RecordWebcamEnabled = cameraPriviledEnable;
                                                                               }));
            }
        }


        /// <summary>
        /// 全屏录制命令
        /// </summary>
        public RelayCommand FullScreenRecordCommand
        {
            get
            {
                // Switches recording to the selected screen in full screen, or only highlights the
                // region frame when that screen is already the full-screen target.
                return this.fullScreenRecordCommand ?? (this.fullScreenRecordCommand = new RelayCommand(
                                                                               () =>
                                                                               {
                                                                                   // Ignored until InitOptions has finished;
                                                                                   // InitOptions itself sets SelectedIndex to 0 before
                                                                                   // optInited is true.
                                                                                   if (!optInited) { return; }

                                                                                   var selectedScreen = UIRecOptions.SelectedScreen;
                                                                                   var regionMode = UIRecOptions.RegionMode;

                                                                                   RecordManager.RecordingType = RecordType.Vedio;

                                                                                   var main = ViewModelLocator.Instance.Main;

                                                                                   main.ListVisibility = System.Windows.Visibility.Collapsed;

                                                                                   //全屏录制就关闭游戏录制
                                                                                   var gameMode = UIRecOptions.GameModeOn;
                                                                                   // Game mode is captured before being turned off, so
                                                                                   // the branch below can still see whether it was on.
                                                                                   UIRecOptions.GameModeOn = false;

                                                                                   // The frame is only shown or flickered when all
                                                                                   // three hold: Fullscreen mode, the same screen Id
                                                                                   // and game mode off. If game mode was on for the
                                                                                   // same full-screen target, full screen is applied
                                                                                   // again.
                                                                                   if (UIRecOptions.RegionMode == SupportedRegionMode.Fullscreen && UIRecOptions.SelectedScreen == SelectedScreenOption.Id
                                                                                       && !gameMode)
                                                                                   {
                                                                                       // A visible frame is flickered to draw attention; a
                                                                                       // hidden one is made visible.
                                                                                       if (main.RecRegin.Visible)
                                                                                       {
                                                                                           main.RecRegin.Flicker();
                                                                                       }
                                                                                       else
                                                                                       {
                                                                                           main.RecRegin.UpdateVisible();
                                                                                       }
                                                                                   }
                                                                                   else
                                                                                   {
                                                                                       // The selected screen's Id is handed to the
                                                                                       // UIRecOptions full-screen command. The main window
                                                                                       // is then repositioned for the new region.
                                                                                       UIRecOptions.Instance.SetFullscreenCommand.Execute(SelectedScreenOption.Id);
                                                                                       ViewModelLocator.Instance.Main.UpdateMainLocation();

                                                                                       // Logs the new region as left, top, width and
                                                                                       // height, together with the selected camera option's
                                                                                       // name.
                                                                                       log.InfoFormat("Full Screen Switch Name:{4}, SIze:{0}*{1}*{2}*{3}", UIRecOptions.Instance.SelectedRegion.Left,
                                                                                        UIRecOptions.Instance.SelectedRegion.Top, UIRecOptions.Instance.SelectedRegion.Width,
                                                                                        UIRecOptions.Instance.SelectedRegion.Height, SelectedCameraOption.Name);

                                                                                       // Dispatcher.Invoke runs the frame update on the UI
                                                                                       // thread and waits for it to finish.
                                                                                       Application.Current.Dispatcher.Invoke(() =>
                                                                                       {
                                                                                           main.RecRegin.UpdateVisible();
                                                                                       });
                                                                                   }

                                                                                   // The recording type is persisted as its integer
                                                                                   // value after either branch.
                                                                                   AppSettings.RecordingType = (int)RecordManager.RecordingType;
                                                                               }));
            }
        }

        //自定义录制
        public RelayCommand CustomeSizeRecordCommand
        {
            get
            {
                // Hides the main window while the user drags out an area, then applies it as a
                // Custom region unless the selection was cancelled.
                return this.customeSizeRecordCommand ?? (this.customeSizeRecordCommand = new RelayCommand(
                                                                               () =>
                                                                               {
                                                                                   RecordManager.RecordingType = RecordType.Vedio;
                                                                                   WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.area_drop, "select_area");
                                                                                   // Turns off reuse of a saved region, so this
                                                                                   // selection starts from the current region.
                                                                                   UIRecOptions.Instance.IsUseHistoryRegion = false;

                                                                                   var main = ViewModelLocator.Instance.Main;

                                                                                   main.ListVisibility = System.Windows.Visibility.Collapsed;
                                                                                   // The main window's visibility is saved here and
                                                                                   // restored on both the cancel path and the success
                                                                                   // path.
                                                                                   var oldVisi = ViewModelLocator.Instance.Main.WindowVisibility;
                                                                                   ViewModelLocator.Instance.Main.WindowVisibility = System.Windows.Visibility.Hidden;
                                                                                   ViewModelLocator.Instance.Main.WindowState = System.Windows.WindowState.Normal;
                                                                                   // BeginSelectRegion is always paired with an
                                                                                   // EndSelectRegion event, whether the selection
                                                                                   // succeeds or is cancelled.
                                                                                   UIRecOptions.RaiseEvent("BeginSelectRegion");

                                                                                   // The current SelectedRegion is passed as the
                                                                                   // starting region, along with the literal arguments
                                                                                   // 100 and 30.
                                                                                   var region = SelectRegionModel.SelectRegion(main, UIRecOptions.SelectedRegion, 100, 30);

                                                                                   // A zero width or height is treated as a cancel: the
                                                                                   // window is restored and the region mode and
                                                                                   // RecordingType are left unchanged.
                                                                                   if (region.Width == 0 || region.Height == 0)
                                                                                   {
                                                                                       ViewModelLocator.Instance.Main.WindowVisibility = oldVisi;
                                                                                       UIRecOptions.RaiseEvent("EndSelectRegion");
                                                                                       return;
                                                                                   }

                                                                                   // A valid area turns off game mode, enables region
                                                                                   // recording and switches to Custom mode with the new
                                                                                   // rectangle.
                                                                                   UIRecOptions.GameModeOn = false;
                                                                                   UIRecOptions.RecordRegionEnabled = true;
                                                                                   UIRecOptions.RegionMode = SupportedRegionMode.Custom;
                                                                                   UIRecOptions.SelectedRegion = region;

                                                                                   ViewModelLocator.Instance.Main.WindowVisibility = oldVisi;
                                                                                   UIRecOptions.RaiseEvent("EndSelectRegion");

                                                                                   // The main window is repositioned only after its
                                                                                   // visibility is restored and the end event is
                                                                                   // raised.
                                                                                   ViewModelLocator.Instance.Main.UpdateMainLocation();
                                                                                   UIRecOptions.LockSizeRatio = false;

                                                                                   ViewModelLocator.Instance.Main.RecRegin.UpdateVisible();

                                                                                   // The recording type is persisted only on the
                                                                                   // success path; the cancel path returns before this.
                                                                                   AppSettings.RecordingType = (int)RecordManager.RecordingType;
                                                                               }));
            }
        }

        //窗口和音频，摄像头会弹出框。具有特殊性，所以要重载。
        public RelayCommand<SelectionChangedEventArgs> MoreOptionChangedCommand
        {
            get
            {
                // Bound to a selection change, it acts on the first newly selected item; only the
                // Window, Audio and Camera Ids start the main view model's record commands.
                return this.moreOptionChangedCommand ?? (this.moreOptionChangedCommand = new RelayCommand<SelectionChangedEventArgs>(
                                                                             (args) =>
                                                                             {
                                                                                 // AddedItems[0] is the first item added by the
                                                                                 // selection change. The as-cast yields null for any
                                                                                 // other type, and then nothing runs.
                                                                                 var arg = args.AddedItems[0] as MoreRecOption;
                                                                                 if (arg != null)
                                                                                 {
                                                                                     switch (arg.Id)
                                                                                     {
                                                                                         case "Window":
                                                                                             ViewModelLocator.Instance.Main.RecordVedioWindowCommand.Execute(null);
                                                                                             break;
                                                                                         case "Audio":
                                                                                             ViewModelLocator.Instance.Main.RecordAudioCommand.Execute(null);
                                                                                             break;
                                                                                         case "Camera":
                                                                                             // When the camera is off and a real device is
                                                                                             // chosen, the webcam index is synced by GUID first,
                                                                                             // so the camera command uses that device; FindIndex
                                                                                             // gives -1 if no webcam GUID matches.
                                                                                             if (!CameraEnabled && SelectedCameraOption != null && SelectedCameraOption.CamDevice != null)
                                                                                             {
                                                                                                 UIRecOptions.SelectedWebcamIndex = UIRecOptions.WebcamList.ToList().FindIndex(c => c.GUID.Equals(SelectedCameraOption.Id));
                                                                                             }
                                                                                             ViewModelLocator.Instance.Main.RecordWebcamCommand.Execute(null);
                                                                                             break;
                                                                                     }
                                                                                     // Runs for any option that was not null, so an
                                                                                     // unmatched Id still persists the current
                                                                                     // RecordingType.
                                                                                     AppSettings.RecordingType = (int)RecordManager.RecordingType;
                                                                                 }
                                                                             }));
            }
        }

        //更多选项的选择按钮命令（前面<之后>）
        public RelayCommand MoreOptionCommand
        {
            get
            {
                // Re-runs the record command for the option already in SelectedRecOption. Unlike
                // the selection-change command, it does not sync the webcam index.
                return this.moreOptionCommand ?? (this.moreOptionCommand = new RelayCommand(
                                                                             () =>
                                                                             {
                                                                                 // SelectedRecOption is dereferenced without a check,
                                                                                 // so it must be set (InitOptions does this) before
                                                                                 // the command runs.
                                                                                 switch (SelectedRecOption.Id)
                                                                                 {
                                                                                     case "Window":
                                                                                         ViewModelLocator.Instance.Main.RecordVedioWindowCommand.Execute(null);
                                                                                         break;
                                                                                     case "Audio":
                                                                                         ViewModelLocator.Instance.Main.RecordAudioCommand.Execute(null);
                                                                                         break;
                                                                                     case "Camera":
                                                                                         ViewModelLocator.Instance.Main.RecordWebcamCommand.Execute(null);
                                                                                         break;
                                                                                 }
                                                                                 // Persisted whatever Id matched, including none.
                                                                                 AppSettings.RecordingType = (int)RecordManager.RecordingType;
                                                                             }));
            }
        }

        public RelayCommand LoadCommand
        {
            get
            {
                // If RecordModel is already initialized, the lists are built now. Otherwise
                // InitOptions waits for InitializeDone.
                return this.loadCommand ?? (this.loadCommand = new RelayCommand(
                                                               async () =>
                                                               {
                                                                   if (RecordModel.IsInitialized)
                                                                   {
                                                                       InitOptions();
                                                                   }
                                                                   else
                                                                   {
                                                                       // Each load before initialization adds one more
                                                                       // handler. The optInited guard in InitOptions makes
                                                                       // every run after the first return immediately.
                                                                       RecordModel.InitializeDone += RecordModel_InitializeDone;
                                                                   }
                                                               }));
            }
        }

        #endregion
        #region 命令处理

        #endregion

        #region 相应事件

        /// <summary>
        /// Runs InitOptions once RecordModel reports it has finished initializing.
        /// </summary>
        private void RecordModel_InitializeDone()
        {
            InitOptions();
        }

        /// <summary>
        /// Tells each option in all five lists to refresh its localized text; the collections
        /// themselves are not rebuilt.
        /// </summary>
        private void Localization_LanguageChanged()
        {
            foreach (var camera in CameraOptions)
            {
                camera.UpdateLanguage();
            }

            foreach (var screen in ScreenOptions)
            {
                screen.UpdateLanguage();
            }

            foreach (var rec in MoreRecOptions)
            {
                rec.UpdateLanguage();
            }

            foreach (var input in SoundInputOptions)
            {
                input.UpdateLanguage();
            }

            foreach (var output in SoundOutputOptions)
            {
                output.UpdateLanguage();
            }
        }

        #endregion

        #region 方法列表
        /// <summary>
        /// 初始化设备列表
        /// </summary>
        private void InitOptions()
        {
            // Guarded both ways: no device data yet, or already built, returns without touching
            // anything.
            if (!RecordModel.IsInitialized || optInited)
            {
                return;
            }

            // Each screen device string serves as two constructor arguments, with its array
            // position as the third. For devices ["A","B"] the indices are 0 and 1; a duplicate
            // string gets its first index.
            ScreenOptions = new ObservableCollection<ScreenOption>(UIRecOptions.AllScreenDevices.Select(d => new ScreenOption(d, d, Array.IndexOf(UIRecOptions.AllScreenDevices, d))).ToList());

            // The first screen becomes the selection, which also writes
            // UIRecOptions.SelectedScreen and loads its thumbnail.
            SelectedScreenOption = ScreenOptions.FirstOrDefault();

            // The order matters: other code picks MoreRecOptions[0] for area and full-screen modes
            // and MoreRecOptions[1] for window mode.
            MoreRecOptions = new ObservableCollection<MoreRecOption>(new List<MoreRecOption>() {
                new MoreRecOption("More","More","More"),
                new MoreRecOption("Window","Window","Window"),
                new MoreRecOption("TaskRecOnlyAudio","Audio","Audio"),
                new MoreRecOption("OnlyCamera","Camera","Camera")});

            // Speaker-type devices become the output list and microphone-type devices the input
            // list, each keyed by its GUID.
            SoundOutputOptions = new ObservableCollection<SoundOption>(RecordModel.AudioDevices.Where(a => a.Type == enumAudioDeviceType.Speaker).
                                    Select(a => new SoundOption(a.Name, a.GUID, a)).ToList());
            SoundInputOptions = new ObservableCollection<SoundOption>(RecordModel.AudioDevices.Where(a => a.Type == enumAudioDeviceType.Microphone).
                                                            Select(a => new SoundOption(a.Name, a.GUID, a)).ToList());

            // Built from WebcamList in its order; the settings dialog and the GUID lookups rely on
            // that alignment.
            CameraOptions = new ObservableCollection<CameraOption>(UIRecOptions.WebcamList.Select(w => new CameraOption(w.Name, w.GUID, w)).ToList());


            // An empty list gets a single "None" entry with a null device, so each list always has
            // at least one item and [0] is valid below.
            if (!SoundOutputOptions.Any())
            {
                SoundOutputOptions.Add(new SoundOption("None", "None", null));
            }
            else
            {
                // With devices present, a "Default" entry with Id "default" is put first. Two
                // speakers, for example, give [Default, S1, S2].
                SoundOutputOptions.Insert(0, new SoundOption("Default", "default", RecordModel.DefaultOutputAudioDevice));
            }

            if (!SoundInputOptions.Any())
            {
                SoundInputOptions.Add(new SoundOption("None", "None", null));
            }
            else
            {
                SoundInputOptions.Insert(0, new SoundOption("Default", "default", RecordModel.DefaultInputAudioDevice));
            }

            // Cameras get no "Default" entry, only "None" when the list is empty.
            if (!CameraOptions.Any())
            {
                CameraOptions.Add(new CameraOption("None", "None", null));
            }

            // Set before the switch, so every region mode except Window keeps the first
            // more-option.
            SelectedRecOption = MoreRecOptions[0];

            // Maps the saved region mode to the panel tab. Assigning 0 here runs the full-screen
            // command, which returns early because optInited is still false.
            switch (Models.UIRecOptions.Instance.RegionMode)
            {
                case SupportedRegionMode.Custom:
                case SupportedRegionMode.FixedSize:
                    SelectedIndex = 1;
                    break;
                case SupportedRegionMode.Window:
                    SelectedIndex = 2;
                    SelectedRecOption = MoreRecOptions[1];
                    break;
                default:
                    SelectedIndex = 0;
                    break;
            }

            //设备Id
            if (string.IsNullOrEmpty(AppSettings.RecMicrophoneDevice))
            {
                // An unset microphone Id falls back to an option flagged IsDefault, or else to the
                // first entry. With no microphones this stores "None".
                AppSettings.RecMicrophoneDevice = SoundInputOptions.FirstOrDefault(i => i.IsDefault)?.Id ?? SoundInputOptions[0].Id;
            }

            if (string.IsNullOrEmpty(AppSettings.RecAudioDevice))
            {
                AppSettings.RecAudioDevice = SoundOutputOptions.FirstOrDefault(i => i.IsDefault)?.Id ?? SoundOutputOptions[0].Id;
            }

            if (string.IsNullOrEmpty(AppSettings.CameraDevice))
            {
                // Always valid, because the camera list has at least one entry.
                AppSettings.CameraDevice = CameraOptions[0].Id;
            }

            // Saved Ids are matched exactly. A device that is no longer present gives null, and
            // the fallbacks below then pick the first entry.
            SelectedSoundInputOption = SoundInputOptions.FirstOrDefault(i => i.Id.Equals(AppSettings.RecMicrophoneDevice));
            SelectedSoundOutputOption = SoundOutputOptions.FirstOrDefault(i => i.Id.Equals(AppSettings.RecAudioDevice));
            SelectedCameraOption = CameraOptions.FirstOrDefault(i => i.Id.Equals(AppSettings.CameraDevice));

            // Because every list has at least one entry, these fallbacks leave each selection
            // non-null.
            if (SelectedSoundInputOption == null)
            {
                SelectedSoundInputOption = SoundInputOptions.FirstOrDefault();
            }
            if (SelectedSoundOutputOption == null)
            {
                SelectedSoundOutputOption = SoundOutputOptions.FirstOrDefault();
            }
            if (SelectedCameraOption == null)
            {
                SelectedCameraOption = CameraOptions.FirstOrDefault();
            }

            //各设备是否开启
            SoundInputEnabled = AppSettings.SoundInputEnabled;
            // The enabled flags are restored after the selections, while optInited is still false,
            // so their setters only store values and nothing is applied yet.
            SoundOutputEnabled = AppSettings.SoundOutputEnabled;
            CameraEnabled = AppSettings.CameraEnabled;

            // optInited must become true before the two calls below; otherwise both would return
            // without applying anything.
            optInited = true;

            // A single pass applies the final audio and camera state once every selection and flag
            // is in place.
            ChangeAudio();
            ChangeCamera();
        }

        /// <summary>
        /// 处理声音状态变化，只改变UIRecOptions相应属性，界面绑定，相应事件
        /// </summary>
        private void ChangeAudio()
        {
            // A no-op until InitOptions has finished, so the setter calls made during
            // initialization are skipped.
            if (!optInited)
                return;

            // A source counts as active only if it is enabled and its option has a real device.
            // The "None" entry's null device therefore counts as off.
            bool isMic = SoundInputEnabled && SelectedSoundInputOption.AudioDevice != null;
            bool isSys = SoundOutputEnabled && SelectedSoundOutputOption.AudioDevice != null;

            // The two flags map to "Both", "Microphone", "System" or "None". For example,
            // microphone on with a device and system sound off gives "Microphone" and clears
            // UsingSystemSoundDevice.
            if (isMic && isSys)
            {
                UIRecOptions.SelectedAudioInput = "Both";
                RecordModel.UsingSystemSoundDevice = SelectedSoundOutputOption.AudioDevice;
                SelectedSoundInputOption.AudioDevice.Open();
                RecordModel.UsingMicrophoneDevice = SelectedSoundInputOption.AudioDevice;
                SelectedSoundOutputOption.AudioDevice.Open();
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.sound_drop, "both");
            }
            else if (isMic)
            {
                SelectedSoundInputOption.AudioDevice.Open();
                UIRecOptions.SelectedAudioInput = "Microphone";
                RecordModel.UsingSystemSoundDevice = null;
                RecordModel.UsingMicrophoneDevice = SelectedSoundInputOption.AudioDevice;
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.sound_drop, "mic");
            }
            else if (isSys)
            {
                SelectedSoundOutputOption.AudioDevice.Open();
                UIRecOptions.SelectedAudioInput = "System";
                RecordModel.UsingSystemSoundDevice = SelectedSoundOutputOption.AudioDevice;
                RecordModel.UsingMicrophoneDevice = null;
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.sound_drop, "system");
            }
            else
            {
                //没有开声音
                UIRecOptions.SelectedAudioInput = "None";
                RecordModel.UsingSystemSoundDevice = null;
                RecordModel.UsingMicrophoneDevice = null;
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.sound_drop, "none");
            }

            // Audio recording is enabled whenever at least one source is active.
            UIRecOptions.RecordAudioEnabled = (isMic || isSys);
            // Settings are saved on every call, including when no audio source is active.
            AppSettings.SaveConfig();
        }

        /// <summary>
        /// 处理设备状态变化，只改变UIRecOptions相应属性，界面绑定，相应事件
        /// </summary>
        private void ChangeCamera()
        {
            // Like ChangeAudio, skipped until initialization completes.
            if (!optInited)
                return;

            //判断是否开启了摄像头   
            if (CameraEnabled)
            {
                // Options with a null CamDevice, such as the "None" entry, show the localized
                // NoCamera tip instead of a preview.
                if (SelectedCameraOption != null && SelectedCameraOption.CamDevice != null)
                {
                    // Only a usable, enabled camera is persisted; a disabled camera leaves
                    // AppSettings.CameraDevice as it was.
                    AppSettings.CameraDevice = SelectedCameraOption.Id;
                    // The webcam index is looked up by GUID in WebcamList and is -1 when no GUID
                    // matches.
                    UIRecOptions.SelectedWebcamIndex = UIRecOptions.WebcamList.ToList().FindIndex(c => c.GUID.Equals(SelectedCameraOption.Id));
                    Helpers.CameraPreviewHelper.Show();
                }
                else
                {
                    ViewModelLocator.Instance.Main.MainRecControl.AlreadyTip = Localization.Localization.Get("NoCamera");
                    ViewModelLocator.Instance.Main.MainRecControl.AlreadyTipVisibility = Visibility.Visible;
                }
            }

            // Saved on every call after initialization, even when the camera is off.
            AppSettings.SaveConfig();
        }

        /// <summary>
        /// Keeps this view model in step with UIRecOptions changes made by other code.
        /// </summary>
        private void UIRecOptions_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            //如果屏幕选项的全屏选项发生变化
            if (e.PropertyName.Equals("RegionMode"))
            {
                if (UIRecOptions.RegionMode == SupportedRegionMode.Fullscreen)
                {
                    // Dispatcher.Invoke runs the tab switch, and the full-screen command it
                    // triggers, on the UI thread, whichever thread raised the change.
                    Application.Current.Dispatcher.Invoke(() =>
                    {
                        SelectedIndex = 0;
                    });
                }
            }

            //如果摄像头状态发生变化
            if (e.PropertyName.Equals("RecordWebcamEnabled"))
            {
                // Copies the webcam flag back into CameraEnabled, whose setter writes it again to
                // UIRecOptions and AppSettings and reapplies the camera.
                CameraEnabled = UIRecOptions.RecordWebcamEnabled;
            }
        }
        #endregion

        #region 成员列表
        /// <summary>
        /// These collections stay null until InitOptions creates them.
        /// </summary>
        private ObservableCollection<ScreenOption> screenOptions;
        private ObservableCollection<MoreRecOption> moreRecOptions;
        private ObservableCollection<SoundOption> soundOutputOptions;
        private ObservableCollection<SoundOption> soundInputOptions;
        private ObservableCollection<CameraOption> cameraOptions;
        private ScreenOption selectedScreenOption;
        private MoreRecOption selectedRecOption;
        private SoundOption selectedSoundInputOption;
        private SoundOption selectedSoundOutputOption;

        private CameraOption selectedCameraOption;

        private bool soundInputEnabled;
        private bool soundOutputEnabled;
        /// <summary>
        /// The camera starts off until InitOptions restores AppSettings.CameraEnabled.
        /// </summary>
        private bool cameraEnabled = false;

        //用于显示悬浮层
        private int selectedIndex = 0;
        #endregion
        #region 命令列表

        /// <summary>
        /// These backing fields hold the lazily created commands, each built once on first access
        /// of its property.
        /// </summary>
        private RelayCommand settingAudioCommand;
        private RelayCommand settingCameraCommand;
        private RelayCommand fullScreenRecordCommand;
        private RelayCommand customeSizeRecordCommand;
        private RelayCommand<SelectionChangedEventArgs> moreOptionChangedCommand;
        private RelayCommand moreOptionCommand;
        private RelayCommand loadCommand;
        #endregion
    }
}
