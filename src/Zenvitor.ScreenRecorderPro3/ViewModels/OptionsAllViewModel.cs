/*
 * Backs the application's options dialog, holding an editable copy of the settings in AppSettings
 * and writing them back when Save is called. The constructor runs Load, which reads each stored
 * setting into a bound property. For list settings it finds the stored value's position in the
 * choices shown, falls back to a default when it is not found, and writes that corrected value
 * back to AppSettings. Save turns each property and list position back into a setting, and then
 * pushes the codec choices gathered per video format into CodecHelper. A one-second
 * DispatcherTimer hides the fixed-frame-rate tip after about two ticks.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Utilities;
using Zenvitor.Utils.Record;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    /// <summary>
    /// Each property setter goes through the MVVM Light Set call, so the view is notified of
    /// changes. Nothing reaches AppSettings until Save runs, except the values that Load corrects
    /// and a codec that UpdateCodec has to replace.
    /// </summary>
    internal class OptionsAllViewModel : ViewModelBase
    {
        #region 字段/属性
        /// <summary>
        /// Load sets this timer to a one-second interval and attaches OnTimerTipHideTick. The
        /// FramerateIndexOptions setter restarts it whenever the tip is shown.
        /// </summary>
        private DispatcherTimer timerTipHide = new DispatcherTimer();
        /// <summary>
        /// Counts timer ticks since the tip was shown. OnTimerTipHideTick hides the tip and resets
        /// this count to zero once it goes past one.
        /// </summary>
        private int countTipTime;
        /// <summary>
        /// Set by Load just before it selects the fixed frame rate option, so that the tip does not
        /// pop up while the dialog is loading. The FramerateIndexOptions setter clears it again
        /// right away.
        /// </summary>
        public bool IsLoad = false;
        /// <summary>
        /// Only the constructor that takes a DialogViewModel assigns this. The parameterless
        /// constructor leaves it null.
        /// </summary>
        public DialogViewModel OwnerDialogVM { get; private set; }
        /// <summary>
        /// Load creates this sub-view-model after all other settings are read, and Save runs its
        /// OKCommand first so the auto-cut settings are stored along with the rest.
        /// </summary>
        public AutoCutSettingDialogViewModel AutoCutSettingVM { get; set; }
        /// <summary>
        /// 全局热键key列表
        /// </summary>
        private static string[] allHotkeyMainKeys;
        /// <summary>
        /// The array is static, so it is built once for the whole process. The localized "None"
        /// text it holds is whatever language was active at the first read.
        /// </summary>
        public string[] AllHotkeyMainKeys
        {
            get
            {
                if (allHotkeyMainKeys == null)
                {
                    // Replaces only the literal "None" entry with its localized text and keeps
                    // every other key name as it is.
                    allHotkeyMainKeys = HotkeyInfo.MainKeys.
                        Select(key => (key == "None") ? Localization.Localization.Get("None") : key).
                        ToArray();
                }
                return allHotkeyMainKeys;
            }
        }

        /// <summary>
        /// 是否显示Wps组件选项
        /// </summary>
        private bool isNotWpsVisib = !App.IsWPS;
        /// <summary>
        /// Starts as the opposite of App.IsWPS, and nothing in this class changes it after that.
        /// </summary>
        public bool IsNotWpsVisib
        {
            get
            {
                return isNotWpsVisib;
            }
            set
            {
                Set("IsNotWpsVisib", ref isNotWpsVisib, value);
            }
        }
        /// <summary>
        /// 系统启动自启动
        /// </summary>
        private bool startWithWindows = ProgramRunHelper.IsAutoRun();
        /// <summary>
        /// The field reads the live auto-run state when the object is built. Load does not refresh
        /// it, and Save applies it through ProgramRunHelper.SetAutoRun.
        /// </summary>
        public bool StartWithWindows
        {
            get
            {
                return startWithWindows;
            }
            set
            {
                Set("StartWithWindows", ref startWithWindows, value);
            }
        }
        /// <summary>
        /// 以管理员身份运行
        /// </summary>
        private bool runAsAdmin = AppSettings.RunAsAdminAlways;
        /// <summary>
        /// Written back to AppSettings.RunAsAdminAlways in Save. Load does not re-read it, so the
        /// value comes only from the field initializer.
        /// </summary>
        public bool RunAsAdmin
        {
            get
            {
                return runAsAdmin;
            }
            set
            {
                Set("RunAsAdmin", ref runAsAdmin, value);
            }
        }

        /// <summary>
        /// 截图或录制时隐藏程序界面
        /// </summary>
        private bool hideWhenScreenshot = AppSettings.ScreenshotHideUI;
        public bool HideWhenScreenshot
        {
            get
            {
                return hideWhenScreenshot;
            }
            set
            {
                Set("HideWhenScreenshot", ref hideWhenScreenshot, value);
            }
        }

        /// <summary>
        /// 关闭隐藏到系统托盘
        /// </summary>
        private bool closeToTray = AppSettings.CloseToTray;
        public bool CloseToTray
        {
            get
            {
                return closeToTray;
            }
            set
            {
                Set("CloseToTray", ref closeToTray, value);
            }
        }

        /// <summary>
        /// 录制时隐藏浮动工具条
        /// </summary>
        private bool hideFloatBoxWhenRec = AppSettings.HideFloatWhenRec;
        public bool HideFloatBoxWhenRec
        {
            get
            {
                return hideFloatBoxWhenRec;
            }
            set
            {
                Set("HideFloatBoxWhenRec", ref hideFloatBoxWhenRec, value);
            }
        }

        /// <summary>
        /// 最小化时隐藏浮动工具条
        /// </summary>
        private bool hideFloatBoxWhenMinimize = AppSettings.HideFloatWhenMinimize;
        public bool HideFloatBoxWhenMinimize
        {
            get
            {
                return hideFloatBoxWhenMinimize;
            }
            set
            {
                Set("HideFloatBoxWhenMinimize", ref hideFloatBoxWhenMinimize, value);
            }
        }

        /// <summary>
        /// 处理本地媒体时用内置编辑器打开
        /// </summary>
        private bool outputOpenWithEditor = AppSettings.OutputOpenWithEditor;
        public bool OutputOpenWithEditor
        {
            get
            {
                return outputOpenWithEditor;
            }
            set
            {
                Set("OutputOpenWithEditor", ref outputOpenWithEditor, value);
            }
        }

        /// <summary>
        /// 放大/缩小快捷键缩放比例
        /// </summary>
        private string[] zoomRatios;
        /// <summary>
        /// Built once for each instance from RecordModel.ZoomRatios. Each ratio is scaled by 100
        /// and cut to an int, so 0.5 shows as "50%" and 1.25 as "125%".
        /// </summary>
        public string[] ZoomRatios
        {
            get
            {
                if (zoomRatios == null)
                {
                    // The int cast truncates the value instead of rounding it. The list position,
                    // not this text, is what Save maps back to a ratio.
                    zoomRatios = RecordModel.ZoomRatios.Select(r => string.Format("{0}%", (int)(r * 100)))
                        .ToArray();
                }
                return zoomRatios;
            }
        }
        /// <summary>
        /// 聚光灯快捷键
        /// </summary>
        private string[] spotLightRatios;
        /// <summary>
        /// RecordModel.SpotLightRatios already holds percentages, so 40 is shown as "40%" without
        /// any scaling.
        /// </summary>
        public string[] SpotLightRatios
        {
            get
            {
                if (spotLightRatios == null)
                {
                    spotLightRatios = RecordModel.SpotLightRatios.Select(r => string.Format("{0}%", r))
                        .ToArray();
                }
                return spotLightRatios;
            }
        }
        /// <summary>
        /// 当前选中的放大/缩小快捷键缩放比例
        /// </summary>
        private int zoomRatioSelectedIndex = -1;
        /// <summary>
        /// This is a position in RecordModel.ZoomRatios, which has the same order as ZoomRatios.
        /// Save falls back to 0.5 when the position is out of range.
        /// </summary>
        public int ZoomRatioSelectedIndex
        {
            get
            {
                return zoomRatioSelectedIndex;
            }
            set
            {
                Set("ZoomRatioSelectedIndex", ref zoomRatioSelectedIndex, value);
            }
        }
        /// <summary>
        /// 当前选中的聚光灯快捷键
        /// </summary>
        private int spotLightRatioSelectedIndex = -1;
        /// <summary>
        /// This is a position in RecordModel.SpotLightRatios. Save falls back to 40 when the
        /// position is out of range.
        /// </summary>
        public int SpotLightRatioSelectedIndex
        {
            get
            {
                return spotLightRatioSelectedIndex;
            }
            set
            {
                Set("SpotLightRatioSelectedIndex", ref spotLightRatioSelectedIndex, value);
            }
        }

        /// <summary>
        /// 视频输出格式
        /// </summary>
        public string[] VideoFormats
        {
            get
            {
                return RecordModel.VideoFileFormats;
            }
        }

        /// <summary>
        /// 当前选中的视频输出格式
        /// </summary>
        private int videoFormatSelectedIndex = -1;
        /// <summary>
        /// Framerates reads this position to decide whether the GIF frame rate list applies, so it
        /// has to be set before SelectedVideoFormat changes.
        /// </summary>
        public int VideoFormatSelectedIndex
        {
            get
            {
                return videoFormatSelectedIndex;
            }
            set
            {
                Set("VideoFormatSelectedIndex", ref videoFormatSelectedIndex, value);
            }
        }

        /// <summary>
        /// 音频输出格式
        /// </summary>
        public string[] AudioFormats
        {
            get
            {
                return RecordModel.AudioFileFormats;
            }
        }
        /// <summary>
        /// 当前选中的音频输出格式
        /// </summary>
        private int audioFormatSelectedIndex = -1;
        public int AudioFormatSelectedIndex
        {
            get
            {
                return audioFormatSelectedIndex;
            }
            set
            {
                Set("AudioFormatSelectedIndex", ref audioFormatSelectedIndex, value);
            }
        }
        /// <summary>
        /// 截图输出格式
        /// </summary>
        public string[] ScreenshotFormats
        {
            get
            {
                return ScreenshotModel.FileFormats;
            }
        }
        /// <summary>
        /// 当前选中的截图输出格式
        /// </summary>
        private int screenshotFormatSelectedIndex = -1;
        public int ScreenshotFormatSelectedIndex
        {
            get
            {
                return screenshotFormatSelectedIndex;
            }
            set
            {
                Set("ScreenshotFormatSelectedIndex", ref screenshotFormatSelectedIndex, value);
            }
        }

        /// <summary>
        /// 保存目录
        /// </summary>
        private string outputSaveDir = AppSettings.OutputSaveDir;
        /// <summary>
        /// Save copies this directory back to AppSettings.OutputSaveDir. SelectPathCommandImp
        /// changes it only when the dialog returns a path that is not empty.
        /// </summary>
        public string OutputSaveDir
        {
            get
            {
                return outputSaveDir;
            }
            set
            {
                Set("OutputSaveDir", ref outputSaveDir, value);
            }
        }

        /// <summary>
        /// 截图、录像上传后打开对应的网页
        /// </summary>
        private bool openAfterUpload = AppSettings.UploadOpenWeb;
        public bool OpenAfterUpload
        {
            get
            {
                return openAfterUpload;
            }
            set
            {
                Set("OpenAfterUpload", ref openAfterUpload, value);
            }
        }

        /// <summary>
        /// 鼠标悬浮响应区域宽度
        /// </summary>
        private int mouseAreaWidth = 50;
        /// <summary>
        /// Load keeps the stored hotspot size between 20 and 50 before it assigns this property.
        /// The setter itself does no clamping.
        /// </summary>
        public int MouseAreaWidth
        {
            get
            {
                return mouseAreaWidth;
            }
            set
            {
                Set("MouseAreaWidth", ref mouseAreaWidth, value);
            }
        }

        /// <summary>
        /// 快捷键
        /// </summary>
        public List<HotkeyInfo> HotkeyList { get; private set; }
        /// <summary>
        /// Starts at -1, so Load's assignment of 0 always counts as a change and raises the
        /// notification for SelectedHotkeyInfo.
        /// </summary>
        private int hotkeySelectedIndex = -1;
        public int HotkeySelectedIndex
        {
            get
            {
                return hotkeySelectedIndex;
            }
            set
            {
                // The equality check stops a repeated assignment from raising SelectedHotkeyInfo
                // again, because Set would skip its own notification but the extra raise would
                // still fire.
                if (hotkeySelectedIndex != value)
                {
                    Set("HotkeySelectedIndex", ref hotkeySelectedIndex, value);
                    // SelectedHotkeyInfo is computed from the index, so the view has to be told
                    // that it changed as well.
                    RaisePropertyChanged("SelectedHotkeyInfo");
                }
            }
        }
        /// <summary>
        /// 当前选中的快捷键
        /// </summary>
        public HotkeyInfo SelectedHotkeyInfo
        {
            get
            {
                // Returns null when no entry is selected (-1) or the index is past the end of
                // HotkeyList, so bindings get nothing rather than an exception.
                int index = HotkeySelectedIndex;
                if (index < 0 || index >= HotkeyList.Count)
                    return null;

                return HotkeyList[index];
            }
        }
        /// <summary>
        /// 语言
        /// </summary>
        public LangInfoEx[] LangItems
        {
            get
            {
                // When App.IsEvviria is set, the list is cut down to the ChineseSimplified entry.
                // LanguageSelectedIndex then indexes into that shorter list.
                if (App.IsEvviria)
                {
                    //福昕只支持简体中文
                    return Localization.Localization.Instance.LangInfos.Where(i => i.LanguageName == "ChineseSimplified").ToArray();
                }
                else
                {
                    return Localization.Localization.Instance.LangInfos;
                }
            }
        }
        /// <summary>
        /// This array is rebuilt on every read from LangItems. Load and Save both match the stored
        /// language against these names by position.
        /// </summary>
        public string[] LanguageNameItems
        {
            get
            {
                return LangItems.Select(item => item.LanguageName).ToArray();
            }
        }

        private int languageSelectedIndex = -1;
        public int LanguageSelectedIndex
        {
            get
            {
                return languageSelectedIndex;
            }
            set
            {
                Set("LanguageSelectedIndex", ref languageSelectedIndex, value);
            }
        }
        /// <summary>
        /// 编码格式的临时选择列表
        /// </summary>
        Dictionary<string, string> tempPreferedCodecs = new Dictionary<string, string>();
        /// <summary>
        /// 视频质量设置
        /// </summary>
        public bool SupportDXGI { get; } = AppSettings.IsVersionGreaterThanWin8;
        /// <summary>
        /// Save stores UseDisPlay only when this flag is true, so on other systems RecDisplay is
        /// always saved as false.
        /// </summary>
        public bool SupportDisplay { get; } = AppSettings.IsWin10;

        private string selectedVideoFormat = "";
        public string SelectedVideoFormat
        {
            get
            {
                return selectedVideoFormat;
            }
            set
            {
                // The order matters here. Framerates is raised and UpdateFramerates runs while the
                // old format is still stored, because UpdateFramerates needs the old value to see
                // a change away from GIF. The field is then updated before Codecs and UpdateCodec,
                // because both read SelectedVideoFormat.
                if (selectedVideoFormat != value)
                {
                    this.RaisePropertyChanged("Framerates");
                    // The frame rate list used here comes from VideoFormatSelectedIndex, not from
                    // this property, so that index should already point at the new format.
                    UpdateFramerates(value, selectedVideoFormat);
                    selectedVideoFormat = value;
                    // Codecs is worked out again from SelectedVideoFormat, and UpdateCodec then
                    // picks a codec index that is valid for the new format.
                    this.RaisePropertyChanged("Codecs");
                    UpdateCodec();
                }
            }
        }

        public bool ShowMouse
        {
            get
            {
                return showMouse;
            }
            set
            {
                Set("ShowMouse", ref showMouse, value);
            }
        }
        
        public bool MouseClick
        {
            get
            {
                return mouseClick;
            }
            set
            {
                Set("MouseClick", ref mouseClick, value);
            }
        }

        private System.Windows.Media.Color clickColorLeft;
        public System.Windows.Media.Color ClickColorLeft
        {
            get
            {
                return clickColorLeft;
            }
            set
            {
                Set("ClickColorLeft", ref clickColorLeft, value);
            }
        }

        private System.Windows.Media.Color clickColorRight;
        public System.Windows.Media.Color ClickColorRight
        {
            get
            {
                return clickColorRight;
            }
            set
            {
                Set("ClickColorRight", ref clickColorRight, value);
            }
        }

        public bool MouseAround
        {
            get
            {
                return mouseAround;
            }
            set
            {
                Set("MouseAround", ref mouseAround, value);
            }
        }

        private System.Windows.Media.Color aroundColor;
        public System.Windows.Media.Color AroundColor
        {
            get
            {
                return aroundColor;
            }
            set
            {
                Set("AroundColor", ref aroundColor, value);
            }
        }

        public int CountDown
        {
            get
            {
                return countDown;
            }
            set
            {
                // Keeps the countdown between 1 and 10 seconds. For example, 15 is stored as 10
                // and 0 is stored as 1, on every assignment including the one in Load.
                if (value > 10)
                {
                    value = 10;
                }
                else if (value < 1)
                {
                    value = 1;
                }
                Set("CountDown", ref countDown, value);
            }
        }

        public bool ShowCountDown
        {
            get
            {
                return showCountDown;
            }
            set
            {
                Set("ShowCountDown", ref showCountDown, value);
            }
        }

        public bool SoundPrompt
        {
            get
            {
                return soundPrompt;
            }
            set
            {
                Set("SoundPrompt", ref soundPrompt, value);
            }
        }

        public bool ShowRecBorder
        {
            get
            {
                return showRecBorder;
            }
            set
            {
                Set("ShowRecBorder", ref showRecBorder, value);
            }
        }

        public bool ChangeRecArea
        {
            get
            {
                return changeRecArea;
            }
            set
            {
                Set("ChangeRecArea", ref changeRecArea, value);
            }
        }

        public bool RecordAfterStart
        {
            get
            {
                return recordAfterStart;
            }
            set
            {
                Set("RecordAfterStart", ref recordAfterStart, value);
            }
        }

        public bool HideDesktopIcon
        {
            get
            {
                return hideDesktopIcon;
            }
            set
            {
                Set("HideDesktopIcon", ref hideDesktopIcon, value);
            }
        }

        public bool HideTaskbar
        {
            get
            {
                return hideTaskbar;
            }
            set
            {
                Set("HideTaskbar", ref hideTaskbar, value);
            }
        }

        public bool TranslucentWindow
        {
            get
            {
                return translucentWindow;
            }
            set
            {
                Set("TranslucentWindow", ref translucentWindow, value);
            }
        }

        public bool PreventFrozen
        {
            get
            {
                return preventFrozen;
            }
            set
            {
                Set("PreventFrozen", ref preventFrozen, value);
            }
        }

        public bool UseHardCode
        {
            get
            {
                return useHardCode;
            }
            set
            {
                Set("UseHardCode", ref useHardCode, value);
            }
        }

        public bool UseDXGI
        {
            get
            {
                return useDXGI;
            }
            set
            {
                Set("UseDXGI", ref useDXGI, value);
            }
        }
        public bool UseDisPlay
        {
            get
            {
                return useDisPlay;
            }
            set
            {
                Set("UseDisPlay", ref useDisPlay, value);
            }
        }
        public bool UseHistoryEdit
        {
            get
            {
                return useHistoryEdit;
            }
            set
            {
                Set("UseHistoryEdit", ref useHistoryEdit, value);
            }
        }
        /// <summary>
        /// These backing fields start from AppSettings, and Load assigns the same settings again
        /// through the public setters so that change notifications are raised.
        /// </summary>
        private bool useHardCode = AppSettings.RecHardCode;
        private bool showMouse = AppSettings.RecIncludeMouse;
        private bool mouseClick = AppSettings.RecAnimateClickEnabled;
        private bool mouseAround = AppSettings.RecHotspotEnabled;
        private int countDown = AppSettings.RecCountDown;
        private bool showCountDown = AppSettings.RecShowCountdown;
        private bool soundPrompt = AppSettings.RecBeepOnStartStop;
        private bool showRecBorder = AppSettings.RecShowBoundary;
        private bool changeRecArea = AppSettings.RecEnableMoveRegion;
        private bool recordAfterStart = AppSettings.RecRecordOnStart;
        private bool hideDesktopIcon = AppSettings.RecHideDesktopIcons;
        private bool hideTaskbar = AppSettings.RecHideSystemTaskbar;
        private bool translucentWindow = AppSettings.RecCaptureBlt;
        private bool preventFrozen = AppSettings.RecForceHDC;
        /// <summary>
        /// Load clears AppSettings.RecDXGI on systems below the version check before it reads this
        /// value.
        /// </summary>
        private bool useDXGI = AppSettings.RecDXGI;
        private bool useDisPlay = AppSettings.RecDisplay;
        /// <summary>
        /// Load does not re-read this setting, so it comes only from this initializer. Save writes
        /// it to AppSettings.IsEditVisibility.
        /// </summary>
        private bool useHistoryEdit = AppSettings.IsEditVisibility;

        private int performanceModeIndex = -1;
        /// <summary>
        /// This is a position in RecordModel.VideoPrioritys. Save maps it with a fallback of
        /// "Balance".
        /// </summary>
        public int PerformanceModeIndex
        {
            get
            {
                return performanceModeIndex;
            }
            set
            {
                Set("PerformanceModeIndex", ref performanceModeIndex, value);
            }
        }
        /// <summary>
        /// There are three labels, and they are paired by position with RecordModel.VideoPrioritys
        /// through PerformanceModeIndex. Changing their order changes which priority gets saved.
        /// </summary>
        public string[] PerformanceModes { get; } = new string[] { Localization.Localization.Get("VideoQuality3"),
            Localization.Localization.Get("VideoQuality"), Localization.Localization.Get("VideoQuality2") };
        
        private int framerateIndex = -1;
        /// <summary>
        /// For video formats, 0 means the automatic entry and any other value n means
        /// RecordModel.FrameRates[n-1]. For GIF, n points directly into RecordModel.GifFrameRates.
        /// </summary>
        public int FramerateIndex
        {
            get
            {
                return framerateIndex;
            }
            set
            {
                Set("FramerateIndex", ref framerateIndex, value);
            }
        }
        private int framerateIndexOptions = -1;
        /// <summary>
        /// 0 means variable frame rate and 1 means fixed. Save turns any value other than 0 into
        /// RecForceFps = true.
        /// </summary>
        public int FramerateIndexOptions
        {
            get
            {
                return framerateIndexOptions;
            }
            set
            {
                Set("FramerateIndexOptions", ref framerateIndexOptions, value);
                // Only a choice of 1 (fixed) shows the tip. When Load has set IsLoad, that one
                // assignment is skipped and the flag is cleared, so later choices made by the user
                // do show the tip.
                if (value == 1)
                {
                    if (!IsLoad)
                    {
                        AlreadyTip = Localization.Localization.Get("FixedFrameRateTip");
                        AlreadyTipVisibility = Visibility.Visible;
                        // Stopping and starting again resets the one-second interval, so the first
                        // tick comes a full second after the tip appears.
                        timerTipHide.Stop();
                        timerTipHide.Start();
                    }
                    else { IsLoad = false; }
                }
            }
        }
        public string[] Framerates
        {
            get
            {
                // Looks up the selected format by position and treats an invalid position as
                // "MP4". The comparison with "GIF" is exact and case-sensitive.
                if(GetValueOfArrary(VideoFormats, VideoFormatSelectedIndex, "MP4") == "GIF")
                {
                    return DefaultGifFramerates.ToArray();
                }
                else
                {
                    // Adds the localized automatic entry at position 0. This is why the rest of
                    // the class adds or subtracts one when it moves between FramerateIndex and
                    // RecordModel.FrameRates.
                    List<string> strAllRates = new List<string>() { Localization.Localization.Get("AutoAdapt") };
                    strAllRates.AddRange(RecordModel.FrameRates.Select(v => v.ToString()));
                    return strAllRates.ToArray();
                }
            }
        }
        /// <summary>
        /// The two entries line up with FramerateIndexOptions: 0 is variable and 1 is fixed.
        /// </summary>
        public string[] FrameratesOptions
        {
            get
            {
                return new List<string> {
                    Localization.Localization.Get("VariableFrameRate"),
                    Localization.Localization.Get("FixedFrameRate")
                }.ToArray();
            }
        }
        /// <summary>
        /// These labels fill the list shown for GIF, while Save reads its numbers from
        /// RecordModel.GifFrameRates at the same position. The two lists are meant to line up one
        /// to one.
        /// </summary>
        public string[] DefaultGifFramerates
        {
            get
            {
                return new string[] { "3","5","8","10" };
            }
        }
        /// <summary>
        /// The GIF rate that UpdateFramerates selects when the format changes to GIF, found by
        /// looking up its text in the list shown.
        /// </summary>
        public string DefaultGifFramerate
        {
            get
            {
                return "5";
            }
        }

        private int videoBitrateIndex = -1;
        /// <summary>
        /// This is a position in RecordModel.Bitrates. Save maps it with a fallback of 4000.
        /// </summary>
        public int VideoBitrateIndex
        {
            get
            {
                return videoBitrateIndex;
            }
            set
            {
                Set("VideoBitrateIndex", ref videoBitrateIndex, value);
            }
        }
        public List<string> VideoBitrates
        {
            get {
                        
                // A bitrate of 0 is shown as the localized automatic text, and every other value
                // is shown as its number.
                return RecordModel.Bitrates.ConvertAll(x =>
                x == 0 ? Localization.Localization.Get("AutoAdapt") : x.ToString()); 
            }
        }

        private int audioFrequencyIndex = -1;
        public int AudioFrequencyIndex
        {
            get
            {
                return audioFrequencyIndex;
            }
            set
            {
                Set("AudioFrequencyIndex", ref audioFrequencyIndex, value);
            }
        }
        /// <summary>
        /// Load matches RecAudioFrequency against these values with 44100 as the default, and
        /// AudioFrequencyIndex stores the position found.
        /// </summary>
        public int[] AudioFrequencys
        {
            get
            {
                return RecordModel.AudioFrequencys;
            }
        }

        private int codecIndex = -1;
        public int CodecIndex
        {
            get
            {
                return codecIndex;
            }
            // Every assignment also records the codec for the current format in
            // tempPreferedCodecs, so that a choice survives a switch to another format and back.
            set
            {
                Set("CodecIndex", ref codecIndex, value);

                SaveTempCodec();
            }
        }

        public string[] Codecs
        {
            get
            {
                // The list depends on SelectedVideoFormat, so UpdateCodec and SaveTempCodec read
                // it again each time instead of caching it.
                return RecordModel.GetVideoCodecs(SelectedVideoFormat);
            }
        }

        private bool hasCodecs = true;
        /// <summary>
        /// UpdateCodec sets this to false when the codec list is null, empty, or starts with an
        /// empty entry.
        /// </summary>
        public bool HasCodecs
        {
            get
            {
                return hasCodecs;
            }
            set
            {
                Set("HasCodecs", ref hasCodecs, value);
            }
        }
        /// <summary>
        /// Starts at 3, which is 64 in AudioBitrates. Load then replaces it with the position of
        /// the stored bitrate, or of 128 when the stored value is not in the list.
        /// </summary>
        private int audioBitrateIndex = 3;
        public int AudioBitrateIndex
        {
            get
            {
                return audioBitrateIndex;
            }
            set
            {
                Set("AudioBitrateIndex", ref audioBitrateIndex, value);
            }
        }

        /// <summary>
        /// Kept as a List, so Load and Save use the List overloads of LoadWithFix and
        /// GetValueOfArrary.
        /// </summary>
        public List<int> AudioBitrates { get; } = new List<int>()
        {
            12, 16, 32, 64, 128, 192, 256
        };
        
        private int systemAudioDeviceIndex;
        public int SystemAudioDeviceIndex
        {
            get
            {
                return systemAudioDeviceIndex;
            }
            set
            {
                Set("SystemAudioDeviceIndex", ref systemAudioDeviceIndex, value);
            }
        }
        private int microphoneDeviceIndex;
        public int MicrophoneDeviceIndex
        {
            get
            {
                return microphoneDeviceIndex;
            }
            set
            {
                Set("MicrophoneDeviceIndex", ref microphoneDeviceIndex, value);
            }
        }
        private bool audioNoiseReduction;
        public bool AudioNoiseReduction
        {
            get
            {
                return audioNoiseReduction;
            }
            set
            {
                Set("AudioNoiseReduction", ref audioNoiseReduction, value);
            }
        }
        private bool audioStronger;
        public bool AudioStronger
        {
            get
            {
                return audioStronger;
            }
            set
            {
                Set("AudioStronger", ref audioStronger, value);
            }
        }
        private bool audioCollectStronger;
        public bool AudioCollectStronger
        {
            get
            {
                return audioCollectStronger;
            }
            set
            {
                Set("AudioCollectStronger", ref audioCollectStronger, value);
            }
        }
        private int audioQualityIndex = -1;
        /// <summary>
        /// This is a position in RecordModel.AudioQualities. Save maps it with a fallback of
        /// "Standard".
        /// </summary>
        public int AudioQualityIndex
        {
            get
            {
                return audioQualityIndex;
            }
            set
            {
                Set("AudioQualityIndex", ref audioQualityIndex, value);
            }
        }
        /// <summary>
        /// The three localized labels are paired by position with RecordModel.AudioQualities
        /// through AudioQualityIndex.
        /// </summary>
        private string[] audioQulities =  new string[] { Localization.Localization.Get("AudioQualityHigh"),
            Localization.Localization.Get("AudioQualityStandard"), Localization.Localization.Get("AudioQualityLow") };
        public string[] AudioQulities
        {
            get
            {
                return audioQulities;
            }
        }

        private string alreadyTip = "";
        /// <summary>
        /// The FramerateIndexOptions setter fills this with the fixed-frame-rate tip text.
        /// </summary>
        public string AlreadyTip
        {
            get
            {
                return alreadyTip;
            }
            set
            {
                Set("AlreadyTip", ref alreadyTip, value);
            }
        }
        private Visibility alreadyTipVisibility = Visibility.Collapsed;
        /// <summary>
        /// Shown by the FramerateIndexOptions setter and collapsed again by OnTimerTipHideTick.
        /// </summary>
        public Visibility AlreadyTipVisibility
        {
            get
            {
                return alreadyTipVisibility;
            }
            set
            {
                Set("AlreadyTipVisibility", ref alreadyTipVisibility, value);
            }
        }

        public ICommand SelectPathCommand
        {
            get;
            private set;
        }

        public ICommand OpenPathCommand
        {
            get;
            private set;
        }

        public ICommand ResetHotkeysCommand
        {
            get;
            private set;
        }

        public ICommand OpenSoundDialogCommand
        {
            get;
            private set;
        }

        public ICommand OpenHotkeyHelpWebCommand
        {
            get;
            private set;
        }
        #endregion
        #region 构造函数
        /// <summary>
        /// All settings are read here, so a new instance always shows the current AppSettings
        /// values.
        /// </summary>
        public OptionsAllViewModel()
        {
            Load();
        }

        /// <summary>
        /// Load has already run through the chained constructor by the time the owner is stored.
        /// </summary>
        public OptionsAllViewModel(DialogViewModel dialogVM)
            : this()
        {
            OwnerDialogVM = dialogVM;
        }

        /// <summary>
        /// Reads every setting into the view-model. For list-backed settings it also writes the
        /// corrected value back to AppSettings, so a stored value that is no longer offered is
        /// replaced by the default at this point.
        /// </summary>
        public void Load()
        {
            timerTipHide.Interval = TimeSpan.FromMilliseconds(1000);
            // The handler is attached each time Load runs.
            timerTipHide.Tick += OnTimerTipHideTick;
            #region ***加载配置选项
            //------------------------------
            //---截屏选项
            //
            HideWhenScreenshot = AppSettings.ScreenshotHideUI;

            //------------------------------
            //---录制选项
            CloseToTray = AppSettings.CloseToTray;
            HideFloatBoxWhenRec = AppSettings.HideFloatWhenRec;
            HideFloatBoxWhenMinimize = AppSettings.HideFloatWhenMinimize;
            OutputOpenWithEditor = AppSettings.OutputOpenWithEditor;

            //------------------------------
            //---输出选项
            OutputSaveDir = AppSettings.OutputSaveDir;
            OpenAfterUpload = AppSettings.UploadOpenWeb;

            // Clamps the stored hotspot size to the range 20 to 50. For example, 80 becomes 50, 10
            // becomes 20, and 35 stays 35.
            MouseAreaWidth = Math.Max(Math.Min(AppSettings.RecHotspotSize, 50), 20);     //20-50

            // One index variable is shared by all the GetSelectedIndex and LoadWithFix calls
            // below. When neither the stored value nor the default is found, it keeps the position
            // from the previous lookup.
            int index = -1;
            // The string overload matches without regard to case. The result is then lowercased
            // before it is stored, so later code in this class compares the video format with
            // "gif".
            AppSettings.OutputVideoFileFormat = GetSelectedIndex(VideoFormats,
                AppSettings.OutputVideoFileFormat, ref index, "MP4").ToLower();
            // This is assigned before SelectedVideoFormat is set further down, because Framerates
            // reads this position to decide between the GIF list and the normal list.
            VideoFormatSelectedIndex = index;
            // Uses the generic overload with int equality, so the stored frequency has to equal a
            // listed value exactly, or 44100 is used.
            AppSettings.RecAudioFrequency = GetSelectedIndex(AudioFrequencys,
                AppSettings.RecAudioFrequency, ref index, 44100);
            AudioFrequencyIndex = index;

            AppSettings.OutputAudioFileFormat = GetSelectedIndex(AudioFormats,
                AppSettings.OutputAudioFileFormat, ref index, "MP3").ToLower();
            AudioFormatSelectedIndex = index;
            // Raises the notification again on purpose. Set skips its own notification when the
            // value is unchanged, and this raise still makes the view refresh.
            RaisePropertyChanged("AudioFormatSelectedIndex");

            AppSettings.OutputScreenshotFormat = GetSelectedIndex(ScreenshotFormats,
                AppSettings.OutputScreenshotFormat, ref index, "JPG").ToLower();
            ScreenshotFormatSelectedIndex = index;

            // Float equality is exact here, so the stored ratio must be the very value in
            // RecordModel.ZoomRatios to keep its selection. Otherwise 0.5 is used.
            AppSettings.RecZoomRatio = GetSelectedIndex(RecordModel.ZoomRatios,
                AppSettings.RecZoomRatio, ref index, (float)0.5);
            ZoomRatioSelectedIndex = index;
            AppSettings.RecSpotLightRatio = GetSelectedIndex(RecordModel.SpotLightRatios,
                AppSettings.RecSpotLightRatio, ref index, 40);
            SpotLightRatioSelectedIndex = index;

            SelectPathCommand = new RelayCommand<string>(param => SelectPathCommandImp(param));
            OpenPathCommand = new RelayCommand<string>(param => OpenPathCommandImp(param));

            // These lambdas call the private methods below. Building the commands inside Load
            // means each call to Load replaces them.
            ResetHotkeysCommand = new RelayCommand(() => ResetHotkeys());
            OpenSoundDialogCommand = new RelayCommand(() => OpenSoundDialogCommandImp());
            
            OpenHotkeyHelpWebCommand = new RelayCommand(OpenHotkeyHelpWebCommandImp);
            // The ten hotkeys are kept in a fixed order. Save and ResetHotkeys address them by
            // position 0 to 9, so an entry added here has to be added at the same position in
            // those two methods.
            if (HotkeyList == null)
            {
                HotkeyList = new List<HotkeyInfo>()
                {
                    new HotkeyInfo("RecCustomRegion", Localization.Localization.Get("HotkeyRecCustomRegion"), AppSettings.HotkeyRecCustomRegion),
                    new HotkeyInfo("RecStartStop", Localization.Localization.Instance["HotkeyRecStartStop"], AppSettings.HotkeyRecStartStop),
                    new HotkeyInfo("RecPauseResume", Localization.Localization.Instance["HotkeyRecPauseResume"], AppSettings.HotkeyRecPauseResume),
                    new HotkeyInfo("RecEdit", Localization.Localization.Get("HotkeyRecEdit"), AppSettings.HotkeyRecEdit),
                    new HotkeyInfo("RecZoom", Localization.Localization.Instance["HotkeyRecZoom"], AppSettings.HotkeyRecZoom),
                    new HotkeyInfo("RecZoomFrozen", Localization.Localization.Instance["HotkeyRecZoomFrozen"], AppSettings.HotkeyRecZoomFrozen),
                    new HotkeyInfo("Screenshot", Localization.Localization.Instance["HotkeyScreenshot"], AppSettings.HotkeyScreenshot),
                    new HotkeyInfo("SpotLight", Localization.Localization.Instance["HotkeySpotLight"], AppSettings.HotkeySpotLight),
                    new HotkeyInfo("Webcam", Localization.Localization.Instance["HotkeyWebcam"], AppSettings.HotkeyWebcam),
                    new HotkeyInfo("TeleprompterPlay", Localization.Localization.Instance["HotkeyTeleprompterPlay"], AppSettings.HotkeyTeleprompterPlay),
                };
            }
            else
            {
                // When Load runs again, the existing HotkeyInfo objects are kept and only their
                // key text is refreshed from AppSettings.
                HotkeyList[0].AllKeys = AppSettings.HotkeyRecCustomRegion;
                HotkeyList[1].AllKeys = AppSettings.HotkeyRecStartStop;
                HotkeyList[2].AllKeys = AppSettings.HotkeyRecPauseResume;
                HotkeyList[3].AllKeys = AppSettings.HotkeyRecEdit;
                HotkeyList[4].AllKeys = AppSettings.HotkeyRecZoom;
                HotkeyList[5].AllKeys = AppSettings.HotkeyRecZoomFrozen;
                HotkeyList[6].AllKeys = AppSettings.HotkeyScreenshot;
                HotkeyList[7].AllKeys = AppSettings.HotkeySpotLight;
                HotkeyList[8].AllKeys = AppSettings.HotkeyWebcam;
                HotkeyList[9].AllKeys = AppSettings.HotkeyTeleprompterPlay;
            }
            // Selects the first hotkey so the editor always has something to show.
            HotkeySelectedIndex = 0;

            // Language names are compared without regard to case. "English" is the fallback when
            // the stored language is not among LanguageNameItems.
            AppSettings.Language = GetSelectedIndex(LanguageNameItems,
                AppSettings.Language, ref index, "English");
            LanguageSelectedIndex = index;
            //------------------------------
            //---录制选项 
            ShowMouse = AppSettings.RecIncludeMouse;
            MouseClick = AppSettings.RecAnimateClickEnabled;
            MouseAround = AppSettings.RecHotspotEnabled;
            ShowCountDown = AppSettings.RecShowCountdown;
            SoundPrompt = AppSettings.RecBeepOnStartStop;            
            ShowRecBorder = AppSettings.RecShowBoundary;
            ChangeRecArea = AppSettings.RecEnableMoveRegion;
            RecordAfterStart = AppSettings.RecRecordOnStart;
            HideDesktopIcon = AppSettings.RecHideDesktopIcons;
            HideTaskbar = AppSettings.RecHideSystemTaskbar;
            TranslucentWindow = AppSettings.RecCaptureBlt;
            PreventFrozen = AppSettings.RecForceHDC;
            AudioNoiseReduction = AppSettings.RecAudioNoiseReduction;
            AudioStronger = AppSettings.RecAudioStronger;
            AudioCollectStronger = AppSettings.AudioCollectStronger;
            // Turns off hardware encoding in AppSettings when UIRecOptions reports no support, so
            // the check box cannot load as checked.
            if (!UIRecOptions.SupportHardCode)
            {
                AppSettings.RecHardCode = false;
            }
            UseHardCode = AppSettings.RecHardCode;
            // Turns off DXGI capture in AppSettings when the version check fails.
            if (!AppSettings.IsVersionGreaterThanWin8)
            {
                AppSettings.RecDXGI = false;
            }
            UseDXGI = AppSettings.RecDXGI;
            // IsLoad has to be set before FramerateIndexOptions becomes 1, because that setter
            // shows the tip unless the flag is set.
            if (AppSettings.RecForceFps)
            {
                IsLoad = true;
                FramerateIndexOptions = 1;
            }
            else
            {
                FramerateIndexOptions = 0;
            }

            // The stored format is lowercase by this point, and it is uppercased so that the "GIF"
            // checks in the setter and in UpdateFramerates match. Because the field starts as an
            // empty string, this assignment nearly always runs the setter.
            SelectedVideoFormat = AppSettings.OutputVideoFileFormat.ToUpper();
            //加载质量性能,优先级
            AppSettings.RecPriority = LoadWithFix(RecordModel.VideoPrioritys,
                ref index, AppSettings.RecPriority, "Balance");
            PerformanceModeIndex = index;

            //加载视频比特率
            //加载码率
            AppSettings.RecVideoBitrate = LoadWithFix(RecordModel.Bitrates,
                ref index, AppSettings.RecVideoBitrate, 4000);
            VideoBitrateIndex = index;
            //加载音频质量
            AppSettings.RecAudioQuality = LoadWithFix(RecordModel.AudioQualities,
                ref index, AppSettings.RecAudioQuality, RecAudio.DefaultOptions.Quality.ToString());
            AudioQualityIndex = index;
            //加载音频比特率
            AppSettings.RecAudioBitrate = LoadWithFix(AudioBitrates,
                ref index, AppSettings.RecAudioBitrate, 128);
            AudioBitrateIndex = index;

            // Goes through the CountDown setter, so a stored value outside 1 to 10 is clamped
            // here. The clamped value reaches AppSettings only when Save runs.
            CountDown = AppSettings.RecCountDown;

            LoadColors();
            // This has to run after SelectedVideoFormat is set, because it can overwrite the
            // FramerateIndex that UpdateFramerates chose.
            LoadFramerate();
            // UpdateCodec also runs from the SelectedVideoFormat setter. Running it here as well
            // makes sure the codec index is set even when the format did not change.
            UpdateCodec();

            #endregion
            AutoCutSettingVM = new AutoCutSettingDialogViewModel(false);
        }
        #endregion
        #region 方法

        /// <summary>
        /// 保存选项
        /// </summary>
        public void Save()
        {
            // Runs first, so the auto-cut sub-dialog stores its settings before the main options
            // are written.
            AutoCutSettingVM.OKCommand.Execute(null);
            ProgramRunHelper.SetAutoRun(StartWithWindows);
            //------------------------------
            //---截屏选项   
            AppSettings.ScreenshotHideUI = HideWhenScreenshot;

            //------------------------------
            //---录制选项
            AppSettings.CloseToTray = CloseToTray;
            AppSettings.HideFloatWhenRec = HideFloatBoxWhenRec;
            AppSettings.HideFloatWhenMinimize = HideFloatBoxWhenMinimize;
            AppSettings.OutputOpenWithEditor = OutputOpenWithEditor;
            AppSettings.RunAsAdminAlways = RunAsAdmin;
            AppSettings.RecHotspotSize = MouseAreaWidth;

            int index = VideoFormatSelectedIndex;
            // The format is stored with the spelling it has in VideoFormats. The "mp4" fallback is
            // used only when no valid position is selected.
            AppSettings.OutputVideoFileFormat = (index >= 0 && index < VideoFormats.Length) ? VideoFormats[index] : "mp4";
            index = AudioFormatSelectedIndex;
            AppSettings.OutputAudioFileFormat = (index >= 0 && index < AudioFormats.Length) ? AudioFormats[index] : "mp3";
            index = ScreenshotFormatSelectedIndex;
            AppSettings.OutputScreenshotFormat = (index >= 0 && index < ScreenshotFormats.Length) ? ScreenshotFormats[index] : "png";
            index = ZoomRatioSelectedIndex;
            AppSettings.RecZoomRatio = (index >= 0 && index < RecordModel.ZoomRatios.Length) ? RecordModel.ZoomRatios[index] : (float)0.5;
            index = SpotLightRatioSelectedIndex;
            AppSettings.RecSpotLightRatio = (index >= 0 && index < RecordModel.SpotLightRatios.Length) ? RecordModel.SpotLightRatios[index] : 40;
            index = AudioFrequencyIndex;
            AppSettings.RecAudioFrequency = (index >= 0 && index < AudioFrequencys.Length) ? AudioFrequencys[index] : 11400;

            AppSettings.OutputSaveDir = OutputSaveDir;
            AppSettings.UploadOpenWeb = OpenAfterUpload;
            // Positions 0 to 9 have to match the order in which Load builds HotkeyList.
            AppSettings.HotkeyRecCustomRegion = HotkeyList[0].AllKeys;
            AppSettings.HotkeyRecStartStop = HotkeyList[1].AllKeys;
            AppSettings.HotkeyRecPauseResume = HotkeyList[2].AllKeys;
            AppSettings.HotkeyRecEdit = HotkeyList[3].AllKeys;
            AppSettings.HotkeyRecZoom = HotkeyList[4].AllKeys;
            AppSettings.HotkeyRecZoomFrozen = HotkeyList[5].AllKeys;
            AppSettings.HotkeyScreenshot = HotkeyList[6].AllKeys;
            AppSettings.HotkeySpotLight = HotkeyList[7].AllKeys;
            AppSettings.HotkeyWebcam = HotkeyList[8].AllKeys;
            AppSettings.HotkeyTeleprompterPlay = HotkeyList[9].AllKeys;

            index = languageSelectedIndex;
            // Uses the field directly and falls back to "English" for an invalid position. The new
            // language is applied at once through ChangeLanguage.
            AppSettings.Language = (index >= 0 && index < LanguageNameItems.Length) ? LanguageNameItems[index] : "English";
            Localization.Localization.Instance.ChangeLanguage(AppSettings.Language);

            //------------------------------
            //---录制选项
            AppSettings.RecIncludeMouse = ShowMouse;
            AppSettings.RecAnimateClickEnabled = MouseClick;
            // Only the red, green and blue channels are copied. The three-argument
            // System.Drawing.Color.FromArgb makes the result fully opaque.
            AppSettings.RecAnimateLeftColor = System.Drawing.Color.FromArgb(clickColorLeft.R, clickColorLeft.G, clickColorLeft.B);
            AppSettings.RecAnimateRightColor = System.Drawing.Color.FromArgb(clickColorRight.R, clickColorRight.G, clickColorRight.B);
            AppSettings.RecHotspotEnabled = MouseAround;
            AppSettings.RecHotspotColor = System.Drawing.Color.FromArgb(aroundColor.R, aroundColor.G, aroundColor.B);
            AppSettings.RecShowCountdown = ShowCountDown;
            AppSettings.RecBeepOnStartStop = SoundPrompt;
            AppSettings.RecShowBoundary = ShowRecBorder;
            AppSettings.RecEnableMoveRegion = ChangeRecArea;
            AppSettings.RecRecordOnStart = RecordAfterStart;
            AppSettings.RecHideDesktopIcons = HideDesktopIcon;
            AppSettings.RecHideSystemTaskbar = HideTaskbar;
            AppSettings.RecCaptureBlt = TranslucentWindow;
            AppSettings.RecForceHDC = PreventFrozen;
            // Each capture option is saved only when the platform check passes. For example, if
            // UseDXGI is true but the version check fails, RecDXGI is still saved as false.
            AppSettings.RecHardCode = UIRecOptions.SupportHardCode && UseHardCode;
            AppSettings.RecDXGI = AppSettings.IsVersionGreaterThanWin8 && UseDXGI;
            AppSettings.RecDisplay = AppSettings.IsWin10 && UseDisPlay;
            AppSettings.IsEditVisibility = UseHistoryEdit;
            AppSettings.RecAudioNoiseReduction = AudioNoiseReduction;
            AppSettings.RecAudioStronger = AudioStronger;
            AppSettings.AudioCollectStronger = AudioCollectStronger;
            AppSettings.RecPriority = GetValueOfArrary(RecordModel.VideoPrioritys, PerformanceModeIndex, "Balance");
            // Compares the stored format exactly with "GIF". When it matches, FramerateIndex
            // points directly into GifFrameRates. Otherwise it is offset by one to account for the
            // automatic entry.
            if(AppSettings.OutputVideoFileFormat == "GIF"){
                AppSettings.RecVideoFrameRate = GetValueOfArrary(RecordModel.GifFrameRates, FramerateIndex, 0f);
            }else{
                // Position 0 is the automatic entry and is stored as 0. For example,
                // FramerateIndex 2 selects RecordModel.FrameRates[1].
                if (FramerateIndex == 0)
                {
                    AppSettings.RecVideoFrameRate = 0;
                }
                else
                {
                    AppSettings.RecVideoFrameRate = GetValueOfArrary(RecordModel.FrameRates, FramerateIndex - 1, 0f);
                }
            }
            // The chosen frame rate and format are also copied to a separate pair of settings, one
            // pair for game mode and one for normal mode.
            if (App.IsGame)
            {
                AppSettings.GameStagingFrameRate = AppSettings.RecVideoFrameRate;
                AppSettings.GameStagingFileFormat = AppSettings.OutputVideoFileFormat;
            }
            else
            {
                AppSettings.NormalStagingFrameRate = AppSettings.RecVideoFrameRate;
                AppSettings.NormalStagingFileFormat = AppSettings.OutputVideoFileFormat;
            }
            if (FramerateIndexOptions == 0)
            {
                AppSettings.RecForceFps = false;
            }
            else
            {
                AppSettings.RecForceFps = true;
            }
            
            // Reads the field rather than the property, which gives the same value. The fallback
            // is 4000.
            AppSettings.RecVideoBitrate = GetValueOfArrary(RecordModel.Bitrates, videoBitrateIndex, 4000);
            AppSettings.RecAudioQuality = GetValueOfArrary(RecordModel.AudioQualities, AudioQualityIndex, "Standard");
            AppSettings.RecAudioBitrate = GetValueOfArrary(AudioBitrates, AudioBitrateIndex, 128);

            AppSettings.RecCountDown = CountDown;

            // Writes every codec chosen during this session, one per video format, to CodecHelper.
            // Formats that were never visited keep their stored preference.
            foreach (var codec in tempPreferedCodecs)
            {
                CodecHelper.SetPreferredCodec(codec.Key, codec.Value);
            }
        }

        /// <summary>
        /// Only the in-memory key text is replaced with the AppSettings defaults. The defaults are
        /// stored only if the user then saves.
        /// </summary>
        private void ResetHotkeys()
        {
            HotkeyList[0].AllKeys = AppSettings.DefaultHotkeyRecCustomRegion;
            HotkeyList[1].AllKeys = AppSettings.DefaultHotkeyRecStartStop;
            HotkeyList[2].AllKeys = AppSettings.DefaultHotkeyRecPauseResume;
            HotkeyList[3].AllKeys = AppSettings.DefaultHotkeyRecEdit;
            HotkeyList[4].AllKeys = AppSettings.DefaultHotkeyRecZoom;
            HotkeyList[5].AllKeys = AppSettings.DefaultHotKeyRecZoomFrozen;
            HotkeyList[6].AllKeys = AppSettings.DefaultHotkeyScreenshot;
            HotkeyList[7].AllKeys = AppSettings.DefaultHotkeySpotLight;
            HotkeyList[8].AllKeys = AppSettings.DefaultHotkeyWebCam;
            HotkeyList[9].AllKeys = AppSettings.DefaultHotkeyTeleprompterPlay;
        }

        /// <summary>
        /// Looks for selectedItem first and then for defaultItem, and sets the ref index to the
        /// first match. If neither is found it returns defaultItem and leaves the index unchanged.
        /// </summary>
        private T GetSelectedIndex<T>(T[] items, T selectedItem, ref int selectedItemIndex, T defaultItem)
        {
            for (int index = 0; index < items.Length; ++index)
            {
                if (EqualityComparer<T>.Default.Equals(items[index], selectedItem))
                {
                    selectedItemIndex = index;
                    // Returns the requested value as passed in, not the array element, which
                    // matters for the case-insensitive string overload.
                    return selectedItem;
                }
            }

            for (int index = 0; index < items.Length; ++index)
            {
                if (EqualityComparer<T>.Default.Equals(items[index], defaultItem))
                {
                    selectedItemIndex = index;
                    return defaultItem;
                }
            }

            return defaultItem;
        }

        /// <summary>
        /// For string arrays the compiler picks this overload over the generic one, so matching
        /// ignores case. For example, with "MP4" in the list, a stored "mp4" matches, and "mp4" is
        /// returned with the spelling it was given.
        /// </summary>
        private string GetSelectedIndex(string[] items, string selectedItem, ref int selectedItemIndex, string defaultItem)
        {
            for (int index = 0; index < items.Length; ++index)
            {
                if (String.Equals(items[index], selectedItem, StringComparison.OrdinalIgnoreCase))
                {
                    selectedItemIndex = index;
                    return selectedItem;
                }
            }

            for (int index = 0; index < items.Length; ++index)
            {
                if (String.Equals(items[index], defaultItem, StringComparison.OrdinalIgnoreCase))
                {
                    selectedItemIndex = index;
                    return defaultItem;
                }
            }

            return defaultItem;
        }

        /// <summary>
        /// Opens a WinForms folder picker that starts at the current save directory if it exists.
        /// The result is applied only when param is "Save".
        /// </summary>
        private void SelectPathCommandImp(string param)
        {
            string outputSaveDir = OutputSaveDir;

            System.Windows.Forms.FolderBrowserDialog fb = new System.Windows.Forms.FolderBrowserDialog();
            fb.Description = Localization.Localization.Instance["ChooseFolder"];
            fb.ShowNewFolderButton = true;
            fb.RootFolder = Environment.SpecialFolder.Desktop;
            // A missing directory gives an empty starting path, so the picker opens at its root
            // folder instead.
            fb.SelectedPath = System.IO.Directory.Exists(outputSaveDir) ? outputSaveDir : "";

            // A cancelled dialog or an empty selection leaves OutputSaveDir unchanged.
            if (fb.ShowDialog() != System.Windows.Forms.DialogResult.OK || string.IsNullOrEmpty(fb.SelectedPath))
            {
                return;
            }
            else if (param == "Save")
            {
                OutputSaveDir = fb.SelectedPath;
            }
        }
        /// <summary>
        /// Only the "Save" parameter is handled. Any other value does nothing.
        /// </summary>
        private void OpenPathCommandImp(string param)
        {
            if (param == "Save")
            {
                FileManager.OpenLocalUrl(OutputSaveDir);
            }

        }
        /// <summary>
        /// Picks one of two help pages based on App.IsDrateVan and opens it through FileManager.
        /// </summary>
        private void OpenHotkeyHelpWebCommandImp()
        {
            string displayUrl = "";
            if (App.IsDrateVan)
            {
                displayUrl = Urls.DrateVanHotKeys;
            }
            else
            {
                displayUrl = Urls.DormemexRecHotKeys;
            }
            FileManager.OpenWebUrl(displayUrl);
        }
        /// <summary>
        /// Turns the stored System.Drawing colours into WPF colours. FromRgb makes them fully
        /// opaque, so any stored alpha value is dropped.
        /// </summary>
        private void LoadColors()
        {
            var lcolor = AppSettings.RecAnimateLeftColor;
            ClickColorLeft = System.Windows.Media.Color.FromRgb(lcolor.R, lcolor.G, lcolor.B);

            var rcolor = AppSettings.RecAnimateRightColor;
            ClickColorRight = System.Windows.Media.Color.FromRgb(rcolor.R, rcolor.G, rcolor.B);

            var acolor = AppSettings.RecHotspotColor;
            AroundColor = System.Windows.Media.Color.FromRgb(acolor.R, acolor.G, acolor.B);
        }

        /// <summary>
        /// Same search as GetSelectedIndex but always with exact equality. The return value differs
        /// too: on a miss it returns defaultValue even when that value is absent, and the index is
        /// then left as it was.
        /// </summary>
        private T LoadWithFix<T>(T[] values, ref int index, T curValue, T defaultValue)
        {
            for (int i = 0; i < values.Length; i++)
            {
                if (EqualityComparer<T>.Default.Equals(values[i], curValue))
                {
                    index = i;
                    return curValue;
                }
            }

            for (int i = 0; i < values.Length; i++)
            {
                if (EqualityComparer<T>.Default.Equals(values[i], defaultValue))
                {
                    index = i;
                    break;
                }
            }
            return defaultValue;
        }

        /// <summary>
        /// The List version of the lookup, used by the AudioBitrates list.
        /// </summary>
        private T LoadWithFix<T>(List<T> values, ref int index, T curValue, T defaultValue)
        {
            for (int i = 0; i < values.Count; i++)
            {
                if (EqualityComparer<T>.Default.Equals(values[i], curValue))
                {
                    index = i;
                    return curValue;
                }
            }

            for (int i = 0; i < values.Count; i++)
            {
                if (EqualityComparer<T>.Default.Equals(values[i], defaultValue))
                {
                    index = i;
                    break;
                }
            }
            return defaultValue;
        }

        /// <summary>
        /// Returns the element at index, or defaultValue for a negative or too-large index. Save
        /// uses it to turn list positions back into setting values.
        /// </summary>
        private T GetValueOfArrary<T>(T[] values, int index, T defaultValue)
        {
            if (index >= 0 && index < values.Length)
            {
                return values[index];
            }

            return defaultValue;
        }

        private T GetValueOfArrary<T>(List<T> values, int index, T defaultValue)
        {
            if (index >= 0 && index < values.Count)
            {
                return values[index];
            }

            return defaultValue;
        }

        /// <summary>
        /// Turns the stored frame rate into FramerateIndex for the current format. It expects
        /// OutputVideoFileFormat to have been lowercased already, as Load does.
        /// </summary>
        private void LoadFramerate()
        {
            if (AppSettings.OutputVideoFileFormat != "gif")
            {
                // A positive stored rate that is found at FrameRates[i] maps to i + 1 because of
                // the automatic entry. For example, if FrameRates began {15, 24}, a rate of 24
                // gives index 2.
                if (AppSettings.RecVideoFrameRate > 0)
                {
                    for (int i = 0; i < RecordModel.FrameRates.Length; i++)
                    {
                        if (AppSettings.RecVideoFrameRate == RecordModel.FrameRates[i])
                        {
                            FramerateIndex = i + 1;
                            return;
                        }
                    }
                }
                else
                {
                    // A zero or negative rate is normalized to 0 and selects the automatic entry.
                    // A positive rate that is not in the list leaves FramerateIndex as it was.
                    AppSettings.RecVideoFrameRate = 0;
                    FramerateIndex = 0;
                }
            }
            if(AppSettings.OutputVideoFileFormat == "gif")
            {
                if (AppSettings.RecVideoFrameRate >= 0)
                {
                    // For GIF, position i in GifFrameRates is used directly as the index.
                    for (int i = 0; i < RecordModel.GifFrameRates.Length; i++)
                    {
                        if (AppSettings.RecVideoFrameRate == RecordModel.GifFrameRates[i])
                        {
                            FramerateIndex = i;
                            return;
                        }
                    }
                }
                // An unmatched GIF rate is reset to 5 and the "5" label is looked up in the list
                // shown. With the labels {"3","5","8","10"} that gives index 1.
                AppSettings.RecVideoFrameRate = 5;
                int index =0 ;
                GetSelectedIndex(Framerates,
                  "5", ref index, "5");
                FramerateIndex = index;
            }
        }

        /// <summary>
        /// Picks the codec index for the current format, preferring this session's choice, then the
        /// choice stored in CodecHelper, and finally the first codec in the list.
        /// </summary>
        private void UpdateCodec()
        {
            string format = SelectedVideoFormat;
            var codecs = Codecs;
            if (codecs != null && codecs.Length > 0)
            {
                var defaultCodec = codecs[0];
                string prefered = "";
                if (tempPreferedCodecs.ContainsKey(format))
                {
                    prefered = tempPreferedCodecs[format];
                }

                if (string.IsNullOrEmpty(prefered))
                {
                    prefered = CodecHelper.GetPreferredCodec(format);
                }

                // Passes the backing field by ref. This skips the CodecIndex setter, so
                // SaveTempCodec is not triggered, and the notification is raised by hand on the
                // next line.
                var curCodec = LoadWithFix(codecs,
                ref codecIndex, prefered, defaultCodec);
                RaisePropertyChanged("CodecIndex");
                // When the preferred codec is not offered for this format, the fallback is written
                // to CodecHelper straight away, without waiting for Save.
                if (curCodec != prefered)
                {
                    CodecHelper.SetPreferredCodec(format, curCodec);
                }

            }
            // Runs even when the codec list is null or empty, and in that case it turns the codec
            // option off.
            HasCodecs = codecs != null && codecs.Length > 0 && codecs[0] != "";
        }

        /// <summary>
        /// Moves the frame rate selection only when the format switches to GIF (to
        /// DefaultGifFramerate) or away from GIF (to "24"). A switch between two other formats
        /// keeps the current index.
        /// </summary>
        private void UpdateFramerates(string value,string oldValue)
        {
            // Framerates is read from VideoFormatSelectedIndex, so this list belongs to whatever
            // format that position names, not to value.
            string[] formats = Framerates;
            int index = 0;
            if(value == "GIF"){
                GetSelectedIndex(formats, DefaultGifFramerate, ref index, DefaultGifFramerate);
                FramerateIndex =  index;
            }else if(oldValue == "GIF"){
                // When "24" is not in the list, index stays at 0, which selects the automatic
                // entry.
                GetSelectedIndex(formats, "24", ref index, "24");
                FramerateIndex = index;
            }
        }

        /// <summary>
        /// Records the selected codec under the current format and overwrites any earlier choice
        /// for that format. An out-of-range index records nothing.
        /// </summary>
        private void SaveTempCodec()
        {
            string[] codecs = Codecs;
            int index = CodecIndex;
            if (index >= 0 && index < codecs.Length)
            {
                string format = SelectedVideoFormat;
                string codec = codecs[index];
                if (tempPreferedCodecs.ContainsKey(format))
                {
                    tempPreferedCodecs[format] = codec;
                }
                else
                {
                    tempPreferedCodecs.Add(format, codec);
                }
            }
        }
        /// <summary>
        /// Opens the Windows Sound control panel through rundll32. The trailing argument selects
        /// which page it opens on.
        /// </summary>
        private void OpenSoundDialogCommandImp()
        {
            System.Diagnostics.Process.Start("rundll32.exe", "shell32.dll,Control_RunDLL mmsys.cpl @1");
        }
        /// <summary>
        /// The first tick after a restart only increments the counter. The second tick collapses
        /// the tip, stops the timer and resets the counter, so the tip stays visible for about two
        /// seconds.
        /// </summary>
        private void OnTimerTipHideTick(object sender, EventArgs e)
        {
            countTipTime++;
            if (countTipTime > 1)
            {
                if (AlreadyTipVisibility == Visibility.Visible)
                {
                    AlreadyTipVisibility = Visibility.Collapsed;
                }
                timerTipHide.Stop();
                countTipTime = 0;
            }
        }
        #endregion
    }
}
