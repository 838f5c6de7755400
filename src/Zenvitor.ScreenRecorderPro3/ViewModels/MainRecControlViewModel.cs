/*
 * Backs the main recording panel. It exposes the mode menu, the status captions and highlight
 * flags for scheduled tasks, auto stop, auto cut, watermark, key display and dual display, and the
 * commands behind the panel's buttons. State comes in from three static sources: AppSettings and
 * UIRecOptions.Instance through PropertyChanged, and RecordManager through its recording events.
 * Each handler recomputes the matching bound properties, usually by posting to the WPF dispatcher.
 * Mode switches travel from RecordMenuItemAction, ModelSelectCommand or the menu selection command
 * into RecordMenuIndex and RecordMenuItem, and from there into MainWindow's record commands, with
 * IsModeSelectPage deciding whether a selection change reaches MainWindow and whether the guide
 * overlays show.
 */
using System;
using System.Collections.Generic;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using Zenvitor.ScreenRecorderPro3.Globals;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels.UserControls;
using System.Windows;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.Utils.Record;
using System.ComponentModel;
using Zenvitor.ScreenRecorderPro3.Converters;
using System.Windows.Input;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Controls;
using Zenvitor.LightEditorPro;
using log4net;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    /// <summary>
    /// Implements IScheduleTaskNotifyObserver so that the constructor's
    /// ScheduleTaskManager.AttacthObserver(this) call can push task state into
    /// OnScheduleTaskNotify.
    /// </summary>
    class MainRecControlViewModel : ViewModelBase, IScheduleTaskNotifyObserver
    {
        /// <summary>
        /// Used only by the two catch blocks that handle menu changes; it is keyed to the
        /// MainWindowViewModel type, so its entries are logged under that name.
        /// </summary>
        private ILog log = LogManager.GetLogger(typeof(MainWindowViewModel));
        /// <summary>
        /// Returns the shared singleton, so values read here are the same ones whose changes arrive
        /// in OnUIRecOptionsChanged.
        /// </summary>
        public ScreenRecorderPro3.Models.UIRecOptions UIRecOptions
        {
            get { return ScreenRecorderPro3.Models.UIRecOptions.Instance; }
        }

        /// <summary>
        /// Resolved from the locator on every access; the mode commands use it to run the actual
        /// record switches.
        /// </summary>
        public MainWindowViewModel MainWindow
        {
            get { return ViewModelLocator.Instance.Main; }
        }

        /// <summary>
        /// Each page view model is created eagerly with its field; the constructor makes this one
        /// the initial CurrentPageViewModel.
        /// </summary>
        FullRecControlViewModel fullRecControl = new FullRecControlViewModel();
        public FullRecControlViewModel FullRecControl
        {
            get { return fullRecControl; }
            set
            {
                // This overload passes broadcast as false, so only PropertyChanged is raised and
                // no messenger message is sent.
                Set(ref fullRecControl, value, false, "FullRecControl");
            }
        }

        ScreenRecControlViewModel screenRecControl = new ScreenRecControlViewModel();
        public ScreenRecControlViewModel ScreenRecControl
        {
            get { return screenRecControl; }
            set
            {
                Set("ScreenRecControl", ref screenRecControl, value);
            }
        }

        AudioRecControlViewModel audioRecControl = new AudioRecControlViewModel();
        public AudioRecControlViewModel AudioRecControl
        {
            get { return audioRecControl; }
            set
            {
                Set("AudioRecControl", ref audioRecControl, value);
            }
        }

        GameRecControlViewModel gameRecControl = new GameRecControlViewModel();
        public GameRecControlViewModel GameRecControl
        {
            get { return gameRecControl; }
            set
            {
                Set("GameRecControl", ref gameRecControl, value);
            }
        }

        ScreenWindowRecControlViewModel screenWindowRecControl = new ScreenWindowRecControlViewModel();
        public ScreenWindowRecControlViewModel ScreenWindowRecControl
        {
            get { return screenWindowRecControl; }
            set
            {
                Set("ScreenWindowRecControl", ref screenWindowRecControl, value);
            }
        }

        /// <summary>
        /// Holds the page the view shows; within this class it is assigned only in the constructor.
        /// </summary>
        private ViewModelBase currentPageViewModel;
        public ViewModelBase CurrentPageViewModel
        {
            get { return currentPageViewModel; }
            set
            {
                Set<ViewModelBase>("CurrentPageViewModel", ref currentPageViewModel, value);
            }
        }

        /// <summary>
        /// Set to true by RecordMenuItemChange when it receives the Window region mode as its
        /// parameter.
        /// </summary>
        public bool IsNotLockWindow;
        /// <summary>
        /// Holds the last menu index other than 3, which is the camera entry in recordMenuItems;
        /// the RecordMenuIndex setter updates it.
        /// </summary>
        public int OldRecordMenuIndex;
        /// <summary>
        /// Passes RecordModel's list straight through on each read, with no caching here.
        /// </summary>
        public string[] AudioInputs
        {
            get { return RecordModel.AudioInputs; }
        }

        /// <summary>
        /// Combined system and microphone recording is offered only when both a playback device and
        /// a recording device exist; the next two properties each test one device.
        /// </summary>
        public bool CanRecordBoth
        {
            get
            {
                return RecordModel.HasAudioPlaybackDevice &&
                    RecordModel.HasAudioRecordingDevice;
            }
        }

        public bool CanRecordSystem
        {
            get { return RecordModel.HasAudioPlaybackDevice; }
        }

        public bool CanRecordMicrophone
        {
            get { return RecordModel.HasAudioRecordingDevice; }
        }

        /// <summary>
        /// Computed on every read from RecordManager.RecordingType and has no backing field, so the
        /// class raises "RecordName" itself after a recording type change and after a language
        /// change.
        /// </summary>
        public string RecordName
        {
            get
            {
                string txt;
                switch (RecordManager.RecordingType)
                {
                    case RecordType.Game:
                        txt = Localization.Localization.Get("RecordGame");
                        break;
                    case RecordType.Audio:
                        txt = Localization.Localization.Get("RecordAudio");
                        break;
                    case RecordType.Camera:
                        txt = Localization.Localization.Get("RecordCamera");
                        break;
                    // Screen and any type not listed above land here, and the region mode then
                    // separates window capture from full-screen capture. Example: type Screen with
                    // RegionMode Window gives the RecordWindowScreen text.
                    default:
                        if (UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.Window)
                        {
                            txt = Localization.Localization.Get("RecordWindowScreen");
                        }
                        else
                        {
                            txt = Localization.Localization.Get("RecordScreen");
                        }
                        break;
                }
                return txt;
            }
        }

        /// <summary>
        /// Read once when the instance is built; a later language switch does not refresh it from
        /// this class.
        /// </summary>
        private bool isChineseLang = Localization.Localization.Instance.IsCHS;
        public bool IsChineseLang
        {
            get { return isChineseLang; }
            set
            {
                Set("IsChineseLang", ref isChineseLang, value);
            }
        }

        /// <summary>
        /// Positions 0 to 4 are the indexes that RecordMenuIndex and RecordMenuChange use: 0
        /// screen, 1 window, 2 audio, 3 camera, 4 game. The texts are looked up once, in the
        /// language active at construction.
        /// </summary>
        private List<string> recordMenuItems = new List<string>()
        {
           Localization.Localization.Get("RecordScreen"),
           Localization.Localization.Get("RecordWindowScreen"),
           Localization.Localization.Get("RecordAudio"),
           Localization.Localization.Get("RecordCamera"),
           Localization.Localization.Get("RecordGame"),
        };
        public List<string> RecordMenuItems
        {
            get { return recordMenuItems; }
            set
            {
                Set("RecordMenuItems", ref recordMenuItems, value);
            }
        }

        /// <summary>
        /// Lets other code request a mode switch. The constructor subscribes RecordMenuItemChange
        /// to it, and that method uses its own index scheme, which differs from the menu positions.
        /// </summary>
        public Action<int, string> RecordMenuItemAction;
        private int recordMenuIndex = 0;
        public int RecordMenuIndex
        {
            get { return recordMenuIndex; }
            // Set raises PropertyChanged only when the value changes, but OldRecordMenuIndex is
            // refreshed on every assignment other than 3 by reading back the stored value.
            // Example: assigning 0 and then 3 leaves OldRecordMenuIndex at 0; assigning 4
            // afterwards makes it 4.
            set
            {
                Set("RecordMenuIndex", ref recordMenuIndex, value);
                if(value!=3)
                {
                    OldRecordMenuIndex = RecordMenuIndex;
                }
            }
        }

        private string recordMenuItem = "";
        public string RecordMenuItem
        {
            get { return recordMenuItem; }
            set
            {
                // While the camera entry (index 3) is selected, writes are dropped and the last
                // non-camera text stays. The callers in this class set RecordMenuIndex before
                // RecordMenuItem, so leaving index 3 lets the new text through.
                if(RecordMenuIndex!=3)
                {
                    Set("RecordMenuItem", ref recordMenuItem, value);
                }
            }
        }

        private string alreadyTip = "";
        public string AlreadyTip
        {
            get { return alreadyTip; }
            set
            {
                Set("AlreadyTip", ref alreadyTip, value);
            }
        }

        /// <summary>
        /// Numeric state written by OnScheduleTaskNotify: 0 means no task, 2 means counting down
        /// and 3 means running. This class never assigns 1.
        /// </summary>
        private int scheduleTaskStatus = 0;
        public int ScheduleTaskStatus
        {
            get { return scheduleTaskStatus; }
            set
            {
                Set("ScheduleTaskStatus", ref scheduleTaskStatus, value);
            }
        }

        /// <summary>
        /// Seconds until the next task. A notification whose task is neither running nor counting
        /// down leaves the previous value in place.
        /// </summary>
        private int scheduleTaskCountDown = 0;
        public int ScheduleTaskCountDown
        {
            get { return scheduleTaskCountDown; }
            set
            {
                Set("ScheduleTaskCountDown", ref scheduleTaskCountDown, value);
            }
        }

        private string scheduleTaskStr = "";
        public string ScheduleTaskStr
        {
            get { return scheduleTaskStr; }
            set
            {
                Set("ScheduleTaskStr", ref scheduleTaskStr, value);
            }
        }

        /// <summary>
        /// Button caption. OnScheduleTaskNotify appends the remaining time in parentheses when
        /// there is any, and restores the bare title otherwise.
        /// </summary>
        private string scheduleTaskStr1 = Localization.Localization.Get("TaskTitle");
        public string ScheduleTaskStr1
        {
            get { return scheduleTaskStr1; }
            set
            {
                Set("ScheduleTaskStr1", ref scheduleTaskStr1, value);
            }
        }

        /// <summary>
        /// Highlight flag for the schedule button; it is true only while ScheduleTaskStr1 carries a
        /// remaining time.
        /// </summary>
        private bool isScheduleTaskTextLight = false;
        public bool IsScheduleTaskTextLight
        {
            get { return isScheduleTaskTextLight; }
            set
            {
                Set("IsScheduleTaskTextLight", ref isScheduleTaskTextLight, value);
            }
        }

        /// <summary>
        /// Lights the dual-display button while UIRecOptions reports at least one display window.
        /// </summary>
        private bool isWindowDisplayTextLight = false;
        public bool IsWindowDisplayTextLight
        {
            get { return isWindowDisplayTextLight; }
            set
            {
                Set("IsWindowDisplayTextLight", ref isWindowDisplayTextLight, value);
            }
        }

        /// <summary>
        /// Stays as a dash until the first RecDataSize or FreeSpaceSize change reaches
        /// OnUIRecOptionsChanged.
        /// </summary>
        private string recDataSizeShow = "-";
        public string RecDataSizeShow
        {
            get { return recDataSizeShow; }
            set
            {
                Set("RecDataSizeShow", ref recDataSizeShow, value);
            }
        }

        /// <summary>
        /// AutoStopValueChange sets this to 0 when AppSettings.AutoStopRecord is 0 and to 1 for any
        /// other value.
        /// </summary>
        private int autoStopStatus = 0;
        public int AutoStopStatus
        {
            get { return autoStopStatus; }
            set
            {
                Set("AutoStopStatus", ref autoStopStatus, value);
            }
        }

        private int autoCutStatus = 0;
        public int AutoCutStatus
        {
            get { return autoCutStatus; }
            set
            {
                Set("AutoCutStatus", ref autoCutStatus, value);
            }
        }

        /// <summary>
        /// AutoStopValueChange writes the same key in both branches, so only the status and the
        /// highlight change with the setting.
        /// </summary>
        private string autoStopStr = Localization.Localization.Get("AutoStop1");
        public string AutoStopStr
        {
            get { return autoStopStr; }
            set
            {
                Set("AutoStopStr", ref autoStopStr, value);
            }
        }

        private string autoCutStr = Localization.Localization.Get("AutoCutStr");
        public string AutoCutStr
        {
            get { return autoCutStr; }
            set
            {
                Set("AutoCutStr", ref autoCutStr, value);
            }
        }

        private bool isAutoStopTextLight = false;
        public bool IsAutoStopTextLight
        {
            get { return isAutoStopTextLight; }
            set
            {
                Set("IsAutoStopTextLight", ref isAutoStopTextLight, value);
            }
        }

        /// <summary>
        /// The dual-display and teleprompter commands are also gated on AppSettings.IsWin10; here
        /// the flag is read once at construction.
        /// </summary>
        private bool isDisPlayShow = AppSettings.IsWin10;
        public bool IsDisPlayShow
        {
            get { return isDisPlayShow; }
            set
            {
                Set("IsDisPlayShow", ref isDisPlayShow, value);
            }
        }

        /// <summary>
        /// Mirrors AppSettings.OpenShowKeys through ShowKeysValueChange.
        /// </summary>
        private bool isKeyboardShowLight = false;
        public bool IsKeyboardShowLight
        {
            get { return isKeyboardShowLight; }
            set
            {
                Set("IsKeyboardShowLight", ref isKeyboardShowLight, value);
            }
        }

        private bool isAutoCutTextLight = false;
        public bool IsAutoCutTextLight
        {
            get { return isAutoCutTextLight; }
            set
            {
                Set("IsAutoCutTextLight", ref isAutoCutTextLight, value);
            }
        }

        private int waterMarkStatus = 0;
        public int WaterMarkStatus
        {
            get { return waterMarkStatus; }
            set
            {
                Set("waterMarkStatus", ref waterMarkStatus, value);
            }
        }

        string waterMarkStr = Localization.Localization.Get("WaterMarkDefault");
        public string WaterMarkStr
        {
            get { return waterMarkStr; }
            set
            {
                Set("WaterMarkStr", ref waterMarkStr, value);
            }
        }

        private bool isWaterMarkDefaultText = false;
        public bool IsWaterMarkDefaultText
        {
            get { return isWaterMarkDefaultText; }
            set
            {
                Set("IsWaterMarkDefaultText", ref isWaterMarkDefaultText, value);
            }
        }

        /// <summary>
        /// Reset to 46 on every recording type change and not changed elsewhere in this class.
        /// </summary>
        private double guide2Width = 0;
        public double Guide2Width
        {
            get { return guide2Width; }
            set
            {
                Set("Guide2Width", ref guide2Width, value);
            }
        }

        /// <summary>
        /// Mirrors AppSettings.IsModeSelectPage: it starts from the stored value and writes back on
        /// every set, even when Set found no change. A real change also reaches OnPropertyChanged,
        /// which recomputes the guide overlays.
        /// </summary>
        private bool isModeSelectPage = AppSettings.IsModeSelectPage;
        public bool IsModeSelectPage
        {
            get { return isModeSelectPage; }
            set
            {
                Set("IsModeSelectPage", ref isModeSelectPage, value);

                AppSettings.IsModeSelectPage = value;
            }
        }

        /// <summary>
        /// Copied from AppSettings.IsAutoStopRecording whenever that setting reports a change.
        /// </summary>
        private bool isAutoStopRecording = false;
        public bool IsAutoStopRecording
        {
            get { return isAutoStopRecording; }
            set
            {
                Set("IsAutoStopRecording", ref isAutoStopRecording, value);
            }
        }

        /// <summary>
        /// Local copy of MainWindow.ShowToolComponent; ToolShowCommand assigns both at once.
        /// </summary>
        private bool showToolComponent = false;
        public bool ShowToolComponent
        {
            get { return showToolComponent; }
            set
            {
                Set("ShowToolComponent", ref showToolComponent, value);
            }
        }

        private bool showAIToolComponent = false;
        public bool ShowAIToolComponent
        {
            get { return showAIToolComponent; }
            set
            {
                Set("ShowAIToolComponent", ref showAIToolComponent, value);
            }
        }

        /// <summary>
        /// UpdateRecGuideShow computes the three guide visibilities together, and its rules leave
        /// at most one of them visible. Change them through that method so the rules hold.
        /// </summary>
        private Visibility recGuideVisibility = Visibility.Collapsed;
        public Visibility RecGuideVisibility
        {
            get { return recGuideVisibility; }
            set
            {
                Set("RecGuideVisibility", ref recGuideVisibility, value);
            }
        }

        private Visibility recGuide2Visibility = Visibility.Collapsed;
        public Visibility RecGuide2Visibility
        {
            get { return recGuide2Visibility; }
            set
            {
                Set("RecGuide2Visibility", ref recGuide2Visibility, value);
            }
        }

        private Visibility recGuide3Visibility = Visibility.Collapsed;
        public Visibility RecGuide3Visibility
        {
            get { return recGuide3Visibility; }
            set
            {
                Set("RecGuide3Visibility", ref recGuide3Visibility, value);
            }
        }

        private Visibility alreadyTipVisibility = Visibility.Collapsed;
        public Visibility AlreadyTipVisibility
        {
            get { return alreadyTipVisibility; }
            set
            {
                Set("AlreadyTipVisibility", ref alreadyTipVisibility, value);
            }
        }

        /// <summary>
        /// 获取开启定时任务命令
        /// </summary>
        public ICommand ScheduleTaskCommand { get; private set; }

        /// <summary>
        /// 获取自动停止命令
        /// </summary>
        public ICommand AutoStopCommand { get; private set; }

        /// <summary>
        /// 获取自动分割命令
        /// </summary>
        public ICommand AutoCutCommand { get; private set; }

        /// <summary>
        /// 获取水印命令
        /// </summary>
        public ICommand WaterMarkCommand { get; private set; }

        /// <summary>
        /// 获取显示按键命令
        /// </summary>
        public ICommand KeyboardShowCommand { get; private set; }


        /// <summary>
        /// 获取显示当前视频右侧列表命令
        /// </summary>
        public ICommand ShowHideListCommand { get; private set; }

        /// <summary>
        /// 获取视频编辑命令
        /// </summary>
        public ICommand EditRecCommand { get; private set; }

        /// <summary>
        /// 获取模式选择切换命令
        /// </summary>
        public ICommand ModelSelectCommand { get; private set; }

        /// <summary>
        /// 获取模式返回上层命令
        /// </summary>
        public ICommand ReturnCommand { get; private set; }

        /// <summary>
        /// 获取设置录制清晰度
        /// </summary>
        public ICommand DefinitionSetCommand { get; private set; }

        /// <summary>
        /// 获取设置录制类型
        /// </summary>
        public ICommand RecordMenuSelectionChangedCommand { get; private set; }

        /// <summary>
        /// 获取开启双显示器
        /// </summary>
        public ICommand SetWindowDisplayCommand { get; private set; }

        /// <summary>
        /// 获取开启提词器
        /// </summary>
        public ICommand TeleprompterCommand { get; private set; }

        /// <summary>
        /// 获取打开更多视频工具
        /// </summary>
        public ICommand ToolShowCommand { get; private set; }

        /// <summary>
        /// 获取编辑
        /// </summary>
        public ICommand VideoEditeCommand { get; private set; }

        /// <summary>
        /// Steps run in a fixed order: the initial page and the commands first, then the settings
        /// subscription, the initial status refresh, the record and option subscriptions, observer
        /// registration, and finally the guide overlays, which read IsModeSelectPage, the RecGuide
        /// settings and RecordingType.
        /// </summary>
        public MainRecControlViewModel()
        {
            CurrentPageViewModel = FullRecControl;

            // Most button commands below first count the click with BehaviorStatistics and submit
            // a WpsBehavior event, and only then open their dialog or perform their action.
            ScheduleTaskCommand = new RelayCommand(() =>
            {
                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession,  "clicks_of_plan_task_at_mainpanel", 1);
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "scheduled");
                ScheduleTaskDialogHelper.Show(ViewModelLocator.Instance.Main);
            }, false);

            AutoStopCommand = new RelayCommand<object>((object param) =>
            {
                // A parameter of "1" clears auto stop directly and returns before the click is
                // counted. Any other value counts the click, then turns off an active auto stop
                // (value 1) or opens the dialog when it is off.
                string type = param.ToString() ?? "";
                if (type == "1")
                {
                    AppSettings.AutoStopRecord = 0;
                    return;
                }

                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession,  "clicks_of_auto_stop_at_mainpanel", 1);
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "auto_stop");
                // Clearing writes 0. If AppSettings reports that change, the "AutoStopRecord"
                // branch of OnAppSettingsPropertyChanged refreshes the caption and highlight.
                if (AppSettings.AutoStopRecord == 1)
                {
                    AppSettings.AutoStopRecord = 0;
                }
                else
                {
                    AutoStopDialogHelper.Show(ViewModelLocator.Instance.Main);
                }
            }, false);

            AutoCutCommand = new RelayCommand(() =>
            {
                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession,  "clicks_of_auto_cut_at_mainpanel", 1);
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "auto_cut");
                AutoCutDialogHelper.Show(ViewModelLocator.Instance.Main);
            }, false);

            WaterMarkCommand = new RelayCommand(() =>
            {
                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession,  "clicks_of_default_water_mark_at_mainpanel", 1);
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "water_mark");
                WaterMarkDialogHelper.Show(ViewModelLocator.Instance.Main, ClickWaterMarkSource.MainPanel);
            }, false);

            KeyboardShowCommand = new RelayCommand(() =>
            {
                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession,  "clicks_of_default_keyboard_show_at_mainpanel", 1);
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "keyboard_show");
                // The keyboard grab is touched only when the settings dialog returns true. A
                // controller type other than None starts the grab, and None stops any running one.
                if (KeyboardShowSettingDialogHelper.Show(ViewModelLocator.Instance.Main))
                {
                    if (KeyboardGrabProcessHelper.GetKeyControllerType() != KeyboardGrabProcessHelper.ControllerType.None)
                        KeyboardGrabProcessHelper.OpenKeyboardGrab();
                    else
                        KeyboardGrabProcessHelper.CheckAndKillKeyboardGrab();
                }
            }, false);

            SetWindowDisplayCommand = new RelayCommand(() =>
            {
                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession,  "clicks_of_window_display_at_mainpanel", 1);
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "window_display");
                // On systems where AppSettings.IsWin10 is false, an information box with the
                // IsCanNotDisPlay text is shown instead, synchronously on the UI thread.
                if (AppSettings.IsWin10)
                {
                    SetDisplayWindowHelper.Show(ViewModelLocator.Instance.Main, "");
                }
                else
                {
                    Application.Current.Dispatcher.Invoke(new Action(() =>
                    {
                        MessageBoxDialogHelper.Show(ViewModelLocator.Instance.Main, Localization.Localization.Get("IsCanNotDisPlay"), "", Localization.Localization.Get("OK"), MessageBoxImage.Information);
                    }));
                }

            }, false);

            TeleprompterCommand = new RelayCommand(() =>
            {
                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession,  "clicks_of_window_teleprompter_at_mainpanel", 1);
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "teleprompter");
                // Uses the same IsWin10 gate and the same fallback message as the dual-display
                // command.
                if (AppSettings.IsWin10)
                {
                    TeleprompterDialogHelper.Show();
                }
                else
                {
                    Application.Current.Dispatcher.Invoke(new Action(() =>
                    {
                        MessageBoxDialogHelper.Show(ViewModelLocator.Instance.Main, Localization.Localization.Get("IsCanNotDisPlay"), "", Localization.Localization.Get("OK"), MessageBoxImage.Information);
                    }));
                }

            }, false);

            // This command and the others down to DefinitionSetCommand and
            // RecordMenuSelectionChangedCommand pass their parameter unchanged to the matching
            // method in the Commands region.
            ShowHideListCommand = new RelayCommand<RecordAVFile>((RecordAVFile param) =>
            {
                ShowHideListCommandImp(param);
            }, false);

            EditRecCommand = new RelayCommand<object>((object param) =>
            {
                EditRecCommandImp(param);
            }, false);

            ModelSelectCommand = new RelayCommand<object>((object param) =>
            {
                ModelSelectCommandImp(param);
            }, false);

            ReturnCommand = new RelayCommand<object>((object param) =>
            {
                ReturnCommandImp(param);
            }, false);

            DefinitionSetCommand = new RelayCommand<string>((string param) =>
            {
                DefinitionSetCommandImp(param);
            }, false);

            RecordMenuSelectionChangedCommand = new RelayCommand<object>((object param) =>
            {
                RecordMenuSelectionChangedCommandImp(param);
            }, false);

            ToolShowCommand = new RelayCommand(() =>
            {
                // Flips the main window's flag and copies the new value into ShowToolComponent in
                // one chained assignment, so both hold the same value afterwards.
                ShowToolComponent = this.MainWindow.ShowToolComponent = !this.MainWindow.ShowToolComponent;
            }, false);

            VideoEditeCommand = new RelayCommand(() =>
            {
                // Opens the light editor with an empty path and the VideoEdit function.
                LightEditorOperate.Show("", EditorFuncionID.VideoEdit);
            }, false);


            // From here on, every AppSettings change goes through OnAppSettingsPropertyChanged.
            AppSettings.PropertyChanged += OnAppSettingsPropertyChanged;

            // Builds the initial status captions from the current settings. Each call queues its
            // work with BeginInvoke, so on the UI thread the properties change only after the
            // current work has finished.
            AutoStopValueChange();
            AutoCutValueChange();
            WaterMarkValueChange();
            ShowKeysValueChange();

            // Fills the screen page's hotkey text now; later hotkey or language changes refresh it
            // from OnAppSettingsPropertyChanged.
            ScreenRecControl.UpdateHotkeyStr();

            RecordManager.PreRec += OnRecordManagerPreRec;
            RecordManager.PostRec += OnRecordManagerPostRec;
            RecordManager.IsRecordingChanged += OnRecordManagerIsRecordingChanged;

            UIRecOptions.PropertyChanged += OnUIRecOptionsChanged;
            PropertyChanged += OnPropertyChanged;

            // Attaches the handler that serves mode changes requested through
            // RecordMenuItemAction.
            RecordMenuItemAction += RecordMenuItemChange;
            // From here ScheduleTaskManager can call OnScheduleTaskNotify, which posts to the
            // dispatcher and so can be called from any thread.
            ScheduleTaskManager.AttacthObserver(this);

            RecordManager.RecordingTypeChanged += () =>
            {
                // Starting is disabled only for the audio type while audio recording is turned
                // off. Every other combination enables it again, so leaving audio mode restores
                // the start button.
                if(UIRecOptions.RecordAudioEnabled == false && RecordManager.RecordingType==RecordType.Audio)
                {
                    UIRecOptions.StartRecordingEnabled = false;
                }
                else
                {
                    UIRecOptions.StartRecordingEnabled = true;
                }
                if(RecordManager.RecordingType == RecordType.Audio)
                {
                    RecordManager.SetListenWaveLength(154);
                }
                else
                {
                    RecordManager.SetListenWaveLength(0);
                }  
                Guide2Width = 46;
                // The guide title follows the same mapping as RecordName except for camera, which
                // falls through to the RecordScreen text here.
                if (RecordManager.RecordingType == RecordType.Audio)
                {
                    ViewModelLocator.Instance.Main.RecGuideTitle = Localization.Localization.Get("RecordAudio");
                }
                else if (RecordManager.RecordingType == RecordType.Game)
                {
                    ViewModelLocator.Instance.Main.RecGuideTitle = Localization.Localization.Get("RecordGame");
                }
                else if (RecordManager.RecordingType == RecordType.Screen && UIRecOptions.RegionMode==RecordModel.SupportedRegionMode.Window)
                {
                    ViewModelLocator.Instance.Main.RecGuideTitle = Localization.Localization.Get("RecordWindowScreen");
                }
                else
                {
                    ViewModelLocator.Instance.Main.RecGuideTitle = Localization.Localization.Get("RecordScreen");
                }
                // RecordName is computed, so bindings re-read it only when it is announced
                // explicitly.
                RaisePropertyChanged("RecordName");
            };

            UpdateRecGuideShow();
        }

        /// <summary>
        /// Posted to the dispatcher because it updates bound properties. The branches are tried in
        /// order: no task, running, then a positive countdown. Example: hasTask true, running false
        /// and countDown 90 give status 2, the countdown text with 90 seconds formatted, and
        /// ScheduleTaskCountDown 90. A task that is neither running nor has a positive countdown
        /// matches no branch, so the previous status, text and countdown stay.
        /// </summary>
        public void OnScheduleTaskNotify(bool hasTask, int countDown, string taskName, bool running)
        {
            Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
                if (!hasTask)
                {
                    ScheduleTaskStatus = 0;
                    ScheduleTaskStr = Localization.Localization.Get("TaskNoScheduleTask");
                    ScheduleTaskCountDown = 0;
                }
                else if (running)
                {
                    ScheduleTaskStatus = 3;
                    ScheduleTaskStr = Localization.Localization.Get("TaskRunning").Replace("[#name#]", taskName);
                    ScheduleTaskCountDown = 0;
                }
                else if (countDown > 0)
                {
                    ScheduleTaskStatus = 2;
                    ScheduleTaskStr = Localization.Localization.Get("TaskClosestTaskCountdown").Replace("[#time#]",
                        TimeHelper.SecondToFormattedTime(countDown));
                    ScheduleTaskCountDown = countDown;
                }

                if (hasTask)
                {
                    // Reads the property, not the countDown argument, so the no-match case above
                    // formats the previous countdown, while the running case has already set it to
                    // 0. Any result other than "0s" goes in parentheses after the title and lights
                    // the button; "0s" restores the bare title.
                    String restTimeSTR = GetTaskRestTime(ScheduleTaskCountDown);
                    if (restTimeSTR != "0s")
                    {
                        ScheduleTaskStr1 = string.Format("{0} ({1})  ", Localization.Localization.Get("TaskTitle"), restTimeSTR);
                        IsScheduleTaskTextLight = true;
                    }
                    else
                    {
                        ScheduleTaskStr1 = Localization.Localization.Get("TaskTitle");
                        IsScheduleTaskTextLight = false;
                    }
                }
                else
                {
                    ScheduleTaskStr1 = Localization.Localization.Get("TaskTitle");
                    IsScheduleTaskTextLight = false;
                }
            }), new Object[0]);

        }

        /// <summary>
        /// Guide 1 shows only off the mode-select page and while AppSettings.RecGuide is set. It
        /// also blocks guides 2 and 3, since both require RecGuide to be false.
        /// </summary>
        public void UpdateRecGuideShow()
        {
            RecGuideVisibility = ((!IsModeSelectPage) && AppSettings.RecGuide) ?
                Visibility.Visible : Visibility.Collapsed;
            // For every mode except full-screen capture, guide 2 is skipped when it is still
            // pending after guide 1, and guide 3 shows at once if it is pending. Example: audio
            // mode, RecGuide false, RecGuide2 true, RecGuide3 true, off the mode page gives guide
            // 2 collapsed and guide 3 visible; full-screen mode with the same flags shows guide 2
            // instead.
            if ((RecordManager.RecordingType != RecordType.Screen || (RecordManager.RecordingType == RecordType.Screen && UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.Window)) && AppSettings.RecGuide == false && AppSettings.RecGuide2 == true)
            {
                RecGuide2Visibility = Visibility.Collapsed;
                RecGuide3Visibility = (!IsModeSelectPage && AppSettings.RecGuide == false && AppSettings.RecGuide3 == true) ?
                   Visibility.Visible : Visibility.Collapsed;
            }
            else
            {
                // Here the guides run in sequence: guide 2 only once guide 1 is done, and guide 3
                // only once guides 1 and 2 are both done.
                RecGuide2Visibility = (!IsModeSelectPage && !AppSettings.RecGuide && AppSettings.RecGuide2) ?
                    Visibility.Visible : Visibility.Collapsed;
                RecGuide3Visibility = (!IsModeSelectPage && !AppSettings.RecGuide && !AppSettings.RecGuide2 && AppSettings.RecGuide3) ?
                    Visibility.Visible : Visibility.Collapsed;
            }
        }

        /// <summary>
        /// Turns seconds into a short rounded-up label. It splits the output of
        /// TimeHelper.SecondToFormattedTimeAddDay on colons and reads the first three fields by
        /// position as days, hours and minutes, as their suffixes show. The first nonzero field
        /// decides the label and is increased by one. Example: fields 0, 5, 30 give "6h", and
        /// fields 2, x, x give "3d" without the later fields being parsed.
        /// </summary>
        private string GetTaskRestTime(int countDown)
        {
            string[] timearr = TimeHelper.SecondToFormattedTimeAddDay(countDown).Split(':');
            try
            {
                if (timearr != null)
                {
                    if (int.Parse(timearr[0]) != 0)
                    {
                        return (int.Parse(timearr[0]) + 1) + "d";
                    }
                    else if (int.Parse(timearr[1]) != 0)
                    {
                        // An hour field of 23 would round up to "24h", so "1d" is returned
                        // instead. A minute field of 59 is handled the same way and becomes "1h".
                        if (int.Parse(timearr[1]) != 23)
                        {
                            return (int.Parse(timearr[1]) + 1) + "h";
                        }
                        else
                        {
                            return "1d";
                        }
                    }
                    else if (int.Parse(timearr[2]) != 0)
                    {
                        if (int.Parse(timearr[2]) != 59)
                        {
                            return (int.Parse(timearr[2]) + 1) + "min";
                        }
                        else
                        {
                            return "1h";
                        }
                    }
                    else
                    {
                        // With all three fields zero the raw seconds are returned: 42 gives "42s"
                        // and 0 gives "0s", which OnScheduleTaskNotify treats as no remaining
                        // time.
                        return countDown.ToString() + "s";
                    }
                }
                else
                {
                    return "0s";
                }
            }
            catch
            {
                // A reached field that is not an integer, or that is missing (index out of range),
                // ends here and yields an empty string.
                return "";
            }

        }

        /// <summary>
        /// AutoStopRecord 0 means off: status 0 and no highlight. Any other value means on: status
        /// 1 and highlighted. The caption key is the same in both branches, and the work is queued
        /// with BeginInvoke so it can be called from a settings event on any thread.
        /// </summary>
        private void AutoStopValueChange()
        {
            Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
                if (AppSettings.AutoStopRecord == 0)
                {
                    AutoStopStatus = 0;
                    AutoStopStr = Localization.Localization.Get("AutoStop1");
                    IsAutoStopTextLight = false;
                }
                else
                {
                    AutoStopStatus = 1;
                    AutoStopStr = Localization.Localization.Get("AutoStop1");
                    IsAutoStopTextLight = true;
                }
            }), new Object[0]);
        }

        /// <summary>
        /// Follows the same pattern as AutoStopValueChange, driven by AppSettings.AutoCutRecord: 0
        /// is off, anything else is on.
        /// </summary>
        private void AutoCutValueChange()
        {
            Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
                if (AppSettings.AutoCutRecord == 0)
                {
                    AutoCutStatus = 0;
                    AutoCutStr = Localization.Localization.Get("AutoCutStr");
                    IsAutoCutTextLight = false;
                }
                else
                {
                    AutoCutStatus = 1;
                    AutoCutStr = Localization.Localization.Get("AutoCutStr");
                    IsAutoCutTextLight = true;
                }
            }), new Object[0]);
        }

        /// <summary>
        /// Follows the same pattern, driven by AppSettings.WaterMarkDefaultRecord;
        /// IsWaterMarkDefaultText is the highlight flag.
        /// </summary>
        private void WaterMarkValueChange()
        {
            Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
                if (AppSettings.WaterMarkDefaultRecord == 0)
                {
                    WaterMarkStatus = 0;
                    WaterMarkStr = Localization.Localization.Get("WaterMarkDefault");
                    IsWaterMarkDefaultText = false;
                }
                else
                {
                    WaterMarkStatus = 1;
                    WaterMarkStr = Localization.Localization.Get("WaterMarkDefault");
                    IsWaterMarkDefaultText = true;
                }
            }), new Object[0]);
        }

        /// <summary>
        /// Copies the show-keys setting to the highlight flag on the dispatcher; it has no caption
        /// to rebuild, so the language branch does not call it.
        /// </summary>
        private void ShowKeysValueChange()
        {
            Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
                IsKeyboardShowLight = AppSettings.OpenShowKeys;
            }), new Object[0]);
        }

        /// <summary>
        /// Runs the MainWindow command for a menu index. Indexes 0 and 4 both use
        /// RecordVedioCommand, with parameters 0 and 3. It leaves the mode-select page first, which
        /// also stores that in AppSettings and recomputes the guides; an index outside 0 to 4 only
        /// leaves the page.
        /// </summary>
        private void RecordMenuChange(int index)
        {
            IsModeSelectPage = false;
            switch (index)
            {
                default:
                    break;
                case 0:
                    this.MainWindow.RecordVedioCommand.Execute(0);
                    break;
                case 1:
                    this.MainWindow.RecordVedioWindowCommand.Execute(null);
                    break;
                case 2:
                    this.MainWindow.RecordAudioCommand.Execute(null);
                    break;
                case 3:
                    this.MainWindow.RecordWebcamCommand.Execute(null);
                    break;
                case 4:
                    this.MainWindow.RecordVedioCommand.Execute(3);
                    break;
            }
        }

        /// <summary>
        /// Index scheme: 0 is screen, or window when param names the Window region mode; 1 is
        /// audio; 2 replays the current menu index through RecordMenuChange; 3 is game. Cases 0, 1
        /// and 3 only update the selection and never select the camera entry. Exceptions are logged
        /// and not rethrown.
        /// </summary>
        private void RecordMenuItemChange(int index, string param = "")
        {
            try
            {
                switch (index)
                {
                    default:
                        break;
                    case 0:
                        if (!string.IsNullOrEmpty(param))
                        {
                            // Compares against the enum member's name, so param must be exactly
                            // "Window", which is what ToString produces for that member.
                            if (param == RecordModel.SupportedRegionMode.Window.ToString())
                            {
                                RecordMenuIndex = 1;
                                RecordMenuItem = Localization.Localization.Get("RecordWindowScreen");
                                IsNotLockWindow = true;
                                break;
                            }
                        }
                        // Reached when param is empty or names any other region mode.
                        RecordMenuIndex = 0;
                        RecordMenuItem = Localization.Localization.Get("RecordScreen");
                        break;
                    case 1:
                        RecordMenuIndex = 2;
                        RecordMenuItem = Localization.Localization.Get("RecordAudio");
                        break;
                    case 2:
                        // RecordMenuIndex is not changed here, so this re-executes the mode that
                        // is already selected.
                        RecordMenuChange(RecordMenuIndex);
                        break;
                    case 3:
                        RecordMenuIndex = 4;
                        RecordMenuItem = Localization.Localization.Get("RecordGame");
                        break;
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("RecordMenuItemChange: {0}.", ex.Message);
            }
        }

        /// <summary>
        /// Returns true only for a non-empty path that exists on disk. A missing file opens an
        /// error box, and the entry is removed from RecordAVFileList only when the user confirms
        /// with OK; an empty path returns false without a prompt.
        /// </summary>
        private bool CheckFileExist(RecordAVFile file)
        {
            if (!string.IsNullOrEmpty(file.FullPath))
            {
                if (System.IO.File.Exists(file.FullPath))
                {
                    return true;
                }
                else
                {
                    if (MessageBoxDialogHelper.Show(ViewModelLocator.Instance.Main,
                       string.Format("{0}{1}", Localization.Localization.Get("FileNotFound"), ""), Localization.Localization.Get("Error"),
                       Localization.Localization.Get("Remove"), MessageBoxImage.Error) == MessageBoxResult.OK)
                    {
                        RecordAVFileList.Remove(file);
                    }
                }
            }

            return false;
        }

        #region Events
        /// <summary>
        /// Dispatches on the setting name. Each check is a separate if, and a name appears in only
        /// one of them, so a single event runs one block.
        /// </summary>
        private void OnAppSettingsPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "AutoStopRecord")
            {
                AutoStopValueChange();
            }
            // After a language switch, every text built here from localized strings is rebuilt:
            // the schedule notification, the three status captions, the hotkey string and
            // RecordName.
            if (e.PropertyName == "Language")
            {
                ScheduleTaskManager.NotifyTask();
                AutoStopValueChange();
                AutoCutValueChange();
                WaterMarkValueChange();
                ScreenRecControl.UpdateHotkeyStr();
                RaisePropertyChanged("RecordName");
            }
            if (e.PropertyName == "AutoCutRecord")
            {
                AutoCutValueChange();
            }

            if (e.PropertyName == "HotkeyRecStartStop")
            {
                ScreenRecControl.UpdateHotkeyStr();
            }
            if (e.PropertyName == "WaterMarkDefaultRecord")
            {
                WaterMarkValueChange();
            }
            // A change to any of the three guide completion flags recomputes all three overlays
            // together.
            if (e.PropertyName == "RecGuide"
                || e.PropertyName == "RecGuide2"
                || e.PropertyName == "RecGuide3")
            {
                UpdateRecGuideShow();
            }

            if (e.PropertyName == "IsAutoStopRecording")
            {
                IsAutoStopRecording = AppSettings.IsAutoStopRecording;
            }

            if (e.PropertyName == "OpenShowKeys")
            {
                ShowKeysValueChange();
            }
        }

        /// <summary>
        /// Recomputes the combined size text whenever either input changes, using the current
        /// values of both. Other option names are ignored.
        /// </summary>
        private void OnUIRecOptionsChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case "RecDataSize":
                case "FreeSpaceSize":
                    RecDataSizeShow = RecDataSizeConverter.ConvertDataFreeSpace(UIRecOptions.RecDataSize,
                        UIRecOptions.FreeSpaceSize);
                    break;
                case "DisPlayWindowCount":
                    if (ScreenRecorderPro3.Models.UIRecOptions.Instance.DisPlayWindowCount > 0)
                    {
                        IsWindowDisplayTextLight = true;
                    }
                    else
                    {
                        IsWindowDisplayTextLight = false;
                    }
                    break;
            }
        }

        /// <summary>
        /// Listens to this instance's own PropertyChanged, so every real change of
        /// IsModeSelectPage, from any caller, recomputes the guides.
        /// </summary>
        private void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "IsModeSelectPage")
            {
                UpdateRecGuideShow();
            }
        }

        /// <summary>
        /// Invoke blocks until the region overlay is hidden on the UI thread, so it is already
        /// hidden when RecordManager continues after raising PreRec.
        /// </summary>
        private void OnRecordManagerPreRec(RecPreEventArgs e)
        {
            Application.Current.Dispatcher.Invoke(new Action(() =>
            {
                MainWindow.RecRegin.Visible = false;
            }));
        }

        private void OnRecordManagerPostRec(RecPostEventArgs e)
        {
        }

        /// <summary>
        /// The wave-check flag is set on the thread that raised the event. While recording it is
        /// true only for the two combined AV record types, and a null CurRecord makes both
        /// comparisons false. When recording stops it is true only in audio mode. Example: stopping
        /// in Screen mode leaves it false.
        /// </summary>
        private void OnRecordManagerIsRecordingChanged()
        {
            if (RecordManager.IsRecording)
            {
                AudioRecControl.CheckingAudioWaveData = RecordManager.CurRecord?.RecOptions.RecordType == enumRecType.REC_COM_REGION_AV ||
                    RecordManager.CurRecord?.RecOptions.RecordType == enumRecType.REC_COM_CAPTURE_AV;
            }
            else
            {
                AudioRecControl.CheckingAudioWaveData = false;

                if (RecordManager.RecordingType == RecordType.Audio)
                {
                    AudioRecControl.CheckingAudioWaveData = true;
                }
            }

            // UI work runs synchronously on the dispatcher. Both blocks act only while recording:
            // the list is collapsed and the region overlay's visibility refreshed.
            Application.Current.Dispatcher.Invoke(new Action(() =>
            {
                if (RecordManager.IsRecording)
                {
                    ViewModelLocator.Instance.Main.ListVisibility = Visibility.Collapsed;
                }
                if (RecordManager.IsRecording)
                {
                    ViewModelLocator.Instance.Main.RecRegin.UpdateVisible();
                }
            }));
        }

        #region Commands

        /// <summary>
        /// With a file, sets the main window's state to Normal and opens the edit window on that
        /// file's path, bitrate and fps. With null, opens the edit window with no file.
        /// </summary>
        private void ShowHideListCommandImp(RecordAVFile param)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession,  "clicks_of_video_list_at_mainpanel", 1);
            if (param != null)
            {
                ViewModelLocator.Instance.Main.WindowState = WindowState.Normal;
                VideoEditWindowHelper.Show(ViewModelLocator.Instance.Main, param.FullPath, param.Bitrate, param.Fps, true, param);
            }
            else
            {
                VideoEditWindowHelper.Show(ViewModelLocator.Instance.Main);
            }
        }

        /// <summary>
        /// Works as a toggle. If editing is already on, editState is false and editing is switched
        /// off. Otherwise it turns on when no recording runs, or when the current record supports
        /// editing. Example: Editing false, recording, SupportEdit false gives false, so editing
        /// stays off. The opener window is stored only when editing turns on.
        /// </summary>
        private void EditRecCommandImp(object param)
        {

            bool editState = !UIRecOptions.Editing &&
                (RecordManager.CurRecord != null && RecordManager.CurRecord.SupportEdit || !RecordManager.IsRecording);

            if (editState)
            {
                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession,  "clicks_of_graf_recording", 1);
                ViewModelLocator.Instance.RecEdit.Opener = param as System.Windows.Window;
            }

            UIRecOptions.Editing = editState;
        }

        /// <summary>
        /// Leaves the mode-select page first, then returns to it for the window, camera and
        /// unrecognized tags. Screen, audio and game go through RecordMenuItemChange, which only
        /// updates the selection. Window and camera run the MainWindow command directly while
        /// IsModeSelectPage is true, and in that state RecordMenuSelectionChangedCommandImp returns
        /// early. Camera does not change RecordMenuIndex.
        /// </summary>
        private void ModelSelectCommandImp(object param)
        {
            var tag = param.ToString();
            this.IsModeSelectPage = false;
            switch (tag)
            {
                case "VideoRecord":
                    RecordMenuItemChange(0);
                    break;
                case "VideoWindowRecord":
                    this.IsModeSelectPage = true;
                    RecordMenuIndex = 1;
                    RecordMenuItem = Localization.Localization.Get("RecordWindowScreen");
                    this.MainWindow.RecordVedioWindowCommand.Execute(null);
                    break;
                case "AudioRecord":
                    RecordMenuItemChange(1);
                    break;
                case "CameraRecord":
                    this.IsModeSelectPage = true;
                    this.MainWindow.RecordWebcamCommand.Execute(null);
                    break;
                case "GameRecord":
                    RecordMenuItemChange(3);
                    break;
                default:
                    this.IsModeSelectPage = true;
                    break;
            }
        }

        /// <summary>
        /// Returns to the mode-select page: it collapses the list, sets IsModeSelectPage, which
        /// stores the value and recomputes the guides, and refreshes the region overlay's
        /// visibility.
        /// </summary>
        private void ReturnCommandImp(object param)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession,  "clicks_of_return_at_mainpanel", 1);
            ViewModelLocator.Instance.Main.ListVisibility = Visibility.Collapsed;
            this.IsModeSelectPage = true;
            ViewModelLocator.Instance.Main.RecRegin.UpdateVisible();
        }

        /// <summary>
        /// Values other than "1", "2" and "3", including null, leave AppSettings.RecPriority
        /// unchanged.
        /// </summary>
        private void DefinitionSetCommandImp(string param)
        {
            if (param == "1")
            {
                AppSettings.RecPriority = "Performance";
            }
            else if (param == "2")
            {
                AppSettings.RecPriority = "Balance";
            }
            else if (param == "3")
            {
                AppSettings.RecPriority = "Quality";
            }
        }

        /// <summary>
        /// Ignored on the mode-select page. Otherwise it replays the current RecordMenuIndex
        /// through RecordMenuChange and logs any failure instead of passing it to the view.
        /// </summary>
        private void RecordMenuSelectionChangedCommandImp(object param)
        {
            if (IsModeSelectPage) return;
            try
            {
                RecordMenuChange(RecordMenuIndex);
            }
            catch (Exception ex)
            {
                log.ErrorFormat("RecordMenuSelectionChangedCommandImp ex:{0}", ex.ToString());
            }
        }
        #endregion
        #endregion
    }
}
