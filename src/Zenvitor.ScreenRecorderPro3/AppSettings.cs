/*
 * Holds the recorder's settings as static properties and persists them to Config.ini in the user
 * app-data folder, grouped into sections such as Main, HotKey, Output, Recording, Upload,
 * AutoStop, AutoCut, WaterMark and Keybord. LoadConfig reads each setting it covers through the
 * Ini helper with a fallback value and assigns it through the property setter, so most settings
 * raise the static PropertyChanged event when the loaded value differs from the current one.
 * SaveConfig first raises BeforeSaving and then writes the values back, while ResetToDefault
 * reassigns a subset in memory only. Static field initializers run in textual order, so paths and
 * OS probes are ready before the fields that read them.
 */
using Zenvitor.CommUtilities.Native;
using static Zenvitor.CommUtilities.Utils;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Utilities;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Management;
using System.Linq;
using System.Windows;

namespace Zenvitor.ScreenRecorderPro3
{
    /// <summary>
    /// 软件设置管理类
    /// </summary>
    internal static class AppSettings
    {
        /// <summary>
        /// Copied from Config once, at type initialization. It is declared above FileConfig and
        /// OutOfMemorLogFile so that it already holds its value when their Path.Combine
        /// initializers run; moving it below them would make those paths start from null.
        /// </summary>
        public static readonly string UserAppDataPath = Config.UserAppDataPath;
        public static readonly string UserAppDataDir = Config.UserAppDataDir;

        /// <summary>
        /// The one settings file every Ini instance in this class opens: LoadConfig, SaveConfig,
        /// GetMainWindowHandle and SaveMainWindowHandle all build a fresh Ini on this path, so they
        /// read and write the same sections and keys.
        /// </summary>
        private static readonly string FileConfig = Path.Combine(UserAppDataPath, "Config.ini");

        /// <summary>
        /// Starts with an empty handler, so SetValue can invoke it without a null check even when
        /// nobody has subscribed. The sender passed is always null because the class is static;
        /// subscribers tell settings apart only by PropertyChangedEventArgs.PropertyName.
        /// </summary>
        public static event PropertyChangedEventHandler PropertyChanged = (s, e) => { };

        /// <summary>
        /// Raised at the start of SaveConfig, so that settings kept elsewhere are put back first.
        /// </summary>
        public static event Action BeforeSaving = () => { };

        /// <summary>The values of AutoCutRecord.</summary>
        public enum AutoCutRecordOption
        {
            /// <summary>
            /// The implicit values are 0, 1 and 2, which are the ints AutoCutRecord stores and that
            /// SaveConfig writes under AutoCut/AutoCutValue; the default 0 corresponds to None.
            /// </summary>
            None,
            StopByTimer,
            StopBySize,
        }

        /// <summary>
        /// InstalledUICulture is the UI language Windows was installed with, not the current user's
        /// or thread's culture, so changing the display language in settings does not affect this.
        /// Any Chinese variant yields "zh", for example zh-CN and zh-TW both return true. The value
        /// is recomputed on every read.
        /// </summary>
        public static bool SysLangIsChinese => System.Globalization.CultureInfo.InstalledUICulture.TwoLetterISOLanguageName == "zh";

        /// <summary>
        /// Read-only and fixed at true; nothing in this class changes it.
        /// </summary>
        public static readonly bool IsCallSystemPlayer = true;

        /// <summary>
        /// Evaluated once, when the class is first touched, by calling GetVersion, which runs a WMI
        /// query; the result then stays fixed for the process. It is true only for a reported major
        /// version of 10 or more with build number at least 19041. recDisplay reads it in its own
        /// initializer, which works because this field is declared earlier.
        /// </summary>
        public static readonly bool IsWin10 = GetVersion();

        /// <summary>
        /// A path under a log subfolder of UserAppDataPath; this class only builds the path and
        /// does not create the folder or the file.
        /// </summary>
        public static readonly string OutOfMemorLogFile = System.IO.Path.Combine(UserAppDataPath, "log\\OutOfMemory.txt");

        public static readonly string EncryptionExtension = ".xws";

        /// <summary>
        /// Set only by LoadConfig, from Main/AppType or, when that returns null, from Main/Type; it
        /// is never written back by SaveConfig. LoadConfig uses it right away to derive
        /// IsActivationCodePage.
        /// </summary>
        public static string AppType { get; private set; } = "";

        //GAID
        public static string Wxga { get; private set; } = "";

        //如果是专业版，标记版类型
        public static string PackageType { get; private set; } = "";

        //标记专业版类型
        public static string Purchasetype { get; private set; } = "";

        /// <summary>
        /// Only LoadConfig assigns it, from Main/UseTestEndPoint with false as fallback; SaveConfig
        /// leaves the key as it is in the file.
        /// </summary>
        public static bool UseTestEndPoint { get; private set; } = false;

        /// <summary>
        /// 记录checkregin返回值 CNishere，是否是中国区
        /// </summary>
        public static bool IsMandCnRegion { get; set; } = false;

        #region  Main Form Handle

        /// <summary>
        /// 保存录制软件的句柄
        /// </summary>
        public static int MainWindowHandle { get; private set; } = 0;

        #endregion

        #region 程序设置
        /// <summary>
        /// Has no initializer, so it is null until LoadConfig runs; after loading it is the string
        /// from Main/CommonType, or "0" when the key is absent.
        /// </summary>
        public static string CommonType { get; private set; }

        /// <summary>
        /// 落款提示
        /// </summary>
        public static string LastPopPromoteId { get; set; } = "0" ;

        /// <summary>
        /// A plain auto-property with no change notification; it round-trips through Main/IsRunning
        /// in LoadConfig and SaveConfig.
        /// </summary>
        public static bool IsRunning { get; set; } = false;

        private static string font = "";
        /// <summary>
        /// Uses the common pattern of this class: the getter returns the backing field and the
        /// setter calls SetValue, which stores the value and raises PropertyChanged with "Font"
        /// only when the new value differs. The string passed must match the property name for
        /// listeners that react to it.
        /// </summary>
        public static string Font
        {
            get { return font; }
            set { SetValue(ref font, value, "Font"); }
        }
        /// <summary>
        /// Language Selection
        /// </summary>
        private static string language = "English";
        /// <summary>
        /// Starts as "English" and LoadConfig falls back to the same value when Main/Language is
        /// missing, so the in-memory and file defaults agree.
        /// </summary>
        public static string Language
        {
            get { return language; }
            set { SetValue(ref language, value, "Language"); }
        }
        /// <summary>
        /// Hide Float When Start Record
        /// </summary>
        private static bool hideFloatWhenRec = false;
        public static bool HideFloatWhenRec
        {
            get { return hideFloatWhenRec; }
            set { SetValue(ref hideFloatWhenRec, value, "HideFloatWhenRec"); }
        }
        /// <summary>
        /// Hide Float Until Minimize
        /// </summary>
        private static bool hideFloatWhenMinimize = false;
        public static bool HideFloatWhenMinimize
        {
            get { return hideFloatWhenMinimize; }
            set
            {
            }
        }
        /// <summary>
        /// Check a confirm dialog before exit program
        /// </summary>
        private static bool exitConfirm = true;
        public static bool ExitConfirm
        {
            get { return exitConfirm; }
            set { SetValue(ref exitConfirm, value, "ExitConfirm"); }
        }
        /// <summary>
        /// 关闭时最小化到系统托盘
        /// </summary>
        private static bool closeToTray = true;
        public static bool CloseToTray
        {
            get { return closeToTray; }
            set { SetValue(ref closeToTray, value, "CloseToTray"); }
        }
        /// <summary>
        /// 是否在瀑布流视频上显示过提示
        /// </summary>
        private static bool showedListTip = false;
        public static bool ShowedListTip
        {
            get { return showedListTip; }
            set { SetValue(ref showedListTip, value, "ShowedListTip"); }
        }
        /// <summary>
        /// 是否在浮窗中显示过软件正在录制视频的提示
        /// </summary>
        private static bool showedRecordTip = false;
        public static bool ShowedRecordTip
        {
            get { return showedRecordTip; }
            set { SetValue(ref showedRecordTip, value, "ShowedRecordTip"); }
        }

        //变窗透明度
        private static string floatOpacity = "";
        /// <summary>
        /// Kept as a string rather than a number, with an empty default; any parsing into an
        /// opacity value happens outside this class.
        /// </summary>
        public static string FloatOpacity
        {
            get { return floatOpacity; }
            set { SetValue(ref floatOpacity, value, "FloatOpacity"); }
        }
        /// <summary>
        /// 显示过区域选择提示
        /// </summary>
        private static bool showedSelRegionTip = false;
        /// <summary>
        /// Unlike the SetValue-backed properties, this setter assigns the field directly, so
        /// changes raise no PropertyChanged event; SaveConfig still writes it to
        /// Main/ShowedSelRegionTip.
        /// </summary>
        public static bool ShowedSelRegionTip
        {
            get { return showedSelRegionTip; }
            set { showedSelRegionTip = value; }
        }
        /// <summary>
        /// 显示过区域选择提示
        /// </summary>
        private static bool showRegionCursorAlways = false;
        /// <summary>
        /// Direct assignment without change notification. LoadConfig reads it from
        /// Main/ShowRegionCursorAlways with false as fallback.
        /// </summary>
        public static bool ShowRegionCursorAlways
        {
            get { return showRegionCursorAlways; }
            set { showRegionCursorAlways = value; }
        }

        /// <summary>
        /// Private setter: only LoadConfig assigns it, from Main/DetailedTrialTip, and SaveConfig
        /// does not write it.
        /// </summary>
        public static bool DetailedTrialTip
        {
            get;
            private set;
        } = false;

        /// <summary>
        /// Private setter, assigned only by LoadConfig from Main/DisableLang; SaveConfig does not
        /// write this key.
        /// </summary>
        public static bool DisableLang
        {
            get;
            private set;
        } = false;

        /// <summary>
        /// 从硬盘删除文件
        /// </summary>
        private static bool deleteFromDisk = false;
        /// <summary>
        /// Plain setter without PropertyChanged; persisted under Main/DeleteFromDisk and set back
        /// to false by ResetToDefault.
        /// </summary>
        public static bool DeleteFromDisk
        {
            get { return deleteFromDisk; }
            set { deleteFromDisk = value; }
        }

        private static bool gameModeNomoreWaring = false;
        /// <summary>
        /// Plain setter without notification, persisted under the key spelled GameModeNomoreWaring;
        /// the spelling must stay identical in LoadConfig and SaveConfig or the stored value is
        /// lost.
        /// </summary>
        public static bool GameModeNomoreWaring
        {
            get { return gameModeNomoreWaring; }
            set { gameModeNomoreWaring = value; }
        }

        private static bool enoughSpaceTipShow = true;
        /// <summary>
        /// Starts true and falls back to true on load; changes are not announced through
        /// PropertyChanged.
        /// </summary>
        public static bool EnoughSpaceTipShow
        {
            get { return enoughSpaceTipShow; }
            set { enoughSpaceTipShow = value; }
        }

        /// <summary>
        /// An int rather than a bool, starting and falling back to 1; it can only be changed by
        /// LoadConfig, yet SaveConfig writes it back to Main/AutoDump each time.
        /// </summary>
        public static int AutoDump
        {
            get;
            private set;
        } = 1;

        private static bool isGenerateTampData = true;
        /// <summary>
        /// Plain setter; round-trips through Main/IsGenerateTampData with true as the fallback.
        /// </summary>
        public static bool IsGenerateTampData
        {
            get { return isGenerateTampData; }
            set { isGenerateTampData = value; }
        }

        /// <summary>
        /// 是否显示编辑弹框
        /// </summary>
        public static bool ShowEditorMask
        { get; set; } = false;

        /// <summary>
        /// A plain auto-property that LoadConfig and SaveConfig both carry under
        /// Main/IsEditVisibility with false as the default.
        /// </summary>
        public static bool IsEditVisibility
        { get; set; } = false;

        /// <summary>
        /// 是否显示上传弹框
        /// </summary>
        public static bool ShowUploadMask
        { get; set; } = true;

        /// <summary>
        /// 是否显示变窗提示
        /// </summary>
        public static bool ShowRecZoomTip
        { get; set; } = true;

        private static bool isActivationCodePage = false;
        /// <summary>
        /// Not read from its own key: LoadConfig derives it from AppType and Purchasetype, and
        /// SaveConfig does not write it. The recDXGI initializer reads it during type
        /// initialization, when this field (declared earlier) is still false, while the DXGI
        /// fallback in LoadConfig sees the derived value.
        /// </summary>
        public static bool IsActivationCodePage
        {
            get { return isActivationCodePage; }
            set { isActivationCodePage = value; }
        }

        /// <summary>
        /// 是否是一屏
        /// </summary>
        public static bool IsOneScreen
        {
            // Recomputed on every access by enumerating the screens, so plugging in or removing a
            // monitor changes the result; a single display gives a count of 1 and returns true.
            get { return System.Windows.Forms.Screen.AllScreens.Count() < 2; }
        }

        public static bool IsVersionGreaterThanWin8
        {
            get
            {
                Version version = Environment.OSVersion.Version;
                // Accepts 6.2 and above: for example 6.1 gives false, 6.2 and 6.3 give true, and
                // 10.0 passes through the Major > 6 branch. The outcome depends on the version
                // Environment.OSVersion reports to this process.
                return (version.Major == 6 && version.Minor > 1) || version.Major > 6;
            }
        }

        /// <summary>
        /// 是否以管理员身份运行
        /// </summary>
        private static bool runAsAdminAlways = false;
        /// <summary>
        /// The setter neither compares nor raises PropertyChanged: every assignment, including the
        /// ones made by LoadConfig and ResetToDefault, stores the value and then calls
        /// ProgramRunHelper.setTaskAutoRun with it.
        /// </summary>
        public static bool RunAsAdminAlways
        {
            get { return runAsAdminAlways; }
            set
            {
                runAsAdminAlways = value;
                // Called even when the value has not changed, so loading the settings repeats this
                // call with the stored value each time.
                ProgramRunHelper.setTaskAutoRun(value);
            }
        }
        /// <summary>
        /// 差量升级失败，显示标致
        /// </summary>
        public static bool DiffUnBuy { get; private set; } = false;

        /// <summary>
        /// 升级VIP时 结束时间
        /// </summary>
        public static string VIPLeftTipTime { get; set; } = "";

        /// <summary>
        /// 显示聚光灯提示
        /// </summary>
        public static bool ShowSpotLightTip { get; set; } = true;
        /// <summary>
        /// A second independent flag next to ShowSpotLightTip; both default to true and round-trip
        /// through separate Main keys.
        /// </summary>
        public static bool ShowSpotLightTip2 { get; set; } = true;

        /// <summary>
        /// 上次升级VIP提示时间
        /// </summary>
        private static string lastVipRemindTime = "";
        /// <summary>
        /// Kept as an opaque string, empty by default; its format is decided by whatever code
        /// assigns and reads it, not here.
        /// </summary>
        public static string LastVipRemindTime
        {
            get { return lastVipRemindTime; }
            set { lastVipRemindTime = value; }
        }
        /// <summary>
        /// 是否上传崩溃
        /// </summary>
        public static bool ShouldCrashReport { get; private set; } = true;

        #region 首次启动配置
        /// <summary>
        /// 是否首次启动
        /// </summary>
        public static bool FirstSetUp { get; set; } = true;

        /// <summary>
        /// 上传系统信息
        /// </summary>
        public static bool DealedComputerInfo { get; set; } = false;

        /// <summary>
        /// 导出文件太大提示
        /// </summary>
        public static bool ShowFileLarge { get; set; } = true;

        /// <summary>
        /// 游戏模式，首次启动时使用
        /// </summary>
        public static bool FirstGameModel { get; set; } = true;

        #endregion


        #region 快捷键设置项
        /// <summary>
        /// Settings under HotKey are stored with shorter key names than the properties, for example
        /// this one under HotKey/Enabled; LoadConfig and SaveConfig must use the same key.
        /// </summary>
        private static bool hotkeyEnabled = true;
        public static bool HotkeyEnabled
        {
            get { return hotkeyEnabled; }
            set { SetValue(ref hotkeyEnabled, value, "HotkeyEnabled"); }
        }
        private static bool hotkeyErrorTip = true;
        /// <summary>
        /// Persisted under HotKey/ErrorTip and reset to true by ResetToDefault.
        /// </summary>
        public static bool HotkeyErrorTip
        {
            get { return hotkeyErrorTip; }
            set { SetValue(ref hotkeyErrorTip, value, "HotkeyErrorTip"); }
        }
        /// <summary>
        /// Each DefaultHotkey constant is used in three places: the field initializer, the fallback
        /// in LoadConfig and the value ResetToDefault restores, so editing a default here changes
        /// all three consistently.
        /// </summary>
        public static readonly string DefaultHotkeyScreenshot = "Ctrl+Q";
        public static readonly string DefaultHotkeyRecStartStop = "F7";
        private static string hotkeyRecStartStop = DefaultHotkeyRecStartStop;
        /// <summary>
        /// Hotkeys are stored as display strings such as "F7" or "Ctrl+Q"; this class only stores
        /// and compares them as strings, so any parsing or conflict checking happens where they are
        /// registered.
        /// </summary>
        public static string HotkeyRecStartStop
        {
            get { return hotkeyRecStartStop; }
            set { SetValue(ref hotkeyRecStartStop, value, "HotkeyRecStartStop"); }
        }
        public static readonly string DefaultHotkeyRecPauseResume = "F8";
        private static string hotkeyRecPauseResume = DefaultHotkeyRecPauseResume;
        /// <summary>
        /// Stored under HotKey/RecPauseResume with "F8" as its fallback.
        /// </summary>
        public static string HotkeyRecPauseResume
        {
            get { return hotkeyRecPauseResume; }
            set { SetValue(ref hotkeyRecPauseResume, value, "HotkeyRecPauseResume"); }
        }
        public static readonly string DefaultHotkeyRecCustomRegion = "F6";
        private static string hotkeyRecCustomRegion = DefaultHotkeyRecCustomRegion;
        /// <summary>
        /// Stored under HotKey/RecCustomRegion; the default is "F6".
        /// </summary>
        public static string HotkeyRecCustomRegion
        {
            get { return hotkeyRecCustomRegion; }
            set { SetValue(ref hotkeyRecCustomRegion, value, "HotkeyRecCustomRegion"); }
        }
        private static string hotkeyScreenshot = DefaultHotkeyScreenshot;
        /// <summary>
        /// Stored under HotKey/Screenshot; its default constant is declared further up with the
        /// start/stop default.
        /// </summary>
        public static string HotkeyScreenshot
        {
            get { return hotkeyScreenshot; }
            set { SetValue(ref hotkeyScreenshot, value, "HotkeyScreenshot"); }
        }
        public static readonly string DefaultHotkeySpotLight = "F4";
        private static string hotkeySpotLight = DefaultHotkeySpotLight;
        /// <summary>
        /// Stored under HotKey/SpotLight with "F4" as the fallback and reset value.
        /// </summary>
        public static string HotkeySpotLight
        {
            get { return hotkeySpotLight; }
            set { SetValue(ref hotkeySpotLight, value, "HotkeySpotLight"); }
        }
        public static readonly string DefaultHotkeyWebCam = "F3";
        private static string hotkeyWebcam = DefaultHotkeyWebCam;
        /// <summary>
        /// Stored under HotKey/Webcam; the constant's name spells WebCam while the property spells
        /// Webcam.
        /// </summary>
        public static string HotkeyWebcam
        {
            get { return hotkeyWebcam; }
            set { SetValue(ref hotkeyWebcam, value, "HotkeyWebcam"); }
        }

        public static readonly string DefaultHotkeyRecEdit = "F9";
        private static string hotkeyRecEdit = DefaultHotkeyRecEdit;
        /// <summary>
        /// Round-trips through HotKey/RecEdit, falling back to "F9".
        /// </summary>
        public static string HotkeyRecEdit
        {
            get { return hotkeyRecEdit; }
            set { SetValue(ref hotkeyRecEdit, value, "HotkeyRecEdit"); }
        }

        public static readonly string DefaultHotkeyRecZoom = "F10";
        private static string hotkeyRecZoom = DefaultHotkeyRecZoom;
        /// <summary>
        /// Round-trips through HotKey/RecZoom with "F10" as the fallback.
        /// </summary>
        public static string HotkeyRecZoom
        {
            get { return hotkeyRecZoom; }
            set { SetValue(ref hotkeyRecZoom, value, "HotkeyRecZoom"); }
        }

        public static readonly string DefaultHotKeyRecZoomFrozen = "F11";
        /// <summary>
        /// The backing field and its default constant spell HotKey with a capital K, while the
        /// property and the notification name use Hotkey; listeners must use "HotkeyRecZoomFrozen".
        /// </summary>
        private static string hotKeyRecZoomFrozen = DefaultHotKeyRecZoomFrozen;
        public static string HotkeyRecZoomFrozen
        {
            get { return hotKeyRecZoomFrozen; }
            set { SetValue(ref hotKeyRecZoomFrozen, value, "HotkeyRecZoomFrozen"); }
        }

        public static readonly string DefaultHotkeyTeleprompterPlay = "Ctrl+M";
        private static string hotkeyTeleprompterPlay = DefaultHotkeyTeleprompterPlay;
        /// <summary>
        /// Stored under HotKey/TeleprompterPlay, defaulting to "Ctrl+M".
        /// </summary>
        public static string HotkeyTeleprompterPlay
        {
            get { return hotkeyTeleprompterPlay; }
            set { SetValue(ref hotkeyTeleprompterPlay, value, "HotkeyTeleprompterPlay"); }
        }
        private static bool hotkeyHook = false;
        /// <summary>
        /// Stored under HotKey/Hook, false by default, and set back to false by ResetToDefault.
        /// </summary>
        public static bool HotkeyHook
        {
            get { return hotkeyHook; }
            set { SetValue(ref hotkeyHook, value, "HotkeyHook"); }
        }
        private static bool hotKeyConflictTip = false;
        /// <summary>
        /// Persisted under HotKey/HotKeyConflictTip, the one HotKey entry whose key repeats the
        /// property name.
        /// </summary>
        public static bool HotKeyConflictTip
        {
            get { return hotKeyConflictTip; }
            set { SetValue(ref hotKeyConflictTip, value, "HotKeyConflictTip"); }
        }
        #endregion

        #region 编辑设置项
        /// <summary>
        /// The edit widths have private setters and are only read from the Edit section by
        /// LoadConfig (5, 8 and 12 when absent); SaveConfig does not write them, so they change
        /// only by editing the file.
        /// </summary>
        public static int EditThinLineWidth { get; private set; } = 5;
        public static int EditMiddleLineWidth { get; private set; } = 8;
        public static int EditThickLineWidth { get; private set; } = 12;

        /// <summary>
        /// Read from Edit/HighlightBrushWidth, with the key spelled differently from the property;
        /// 12 when the key is missing.
        /// </summary>
        public static int EditHightlightBrushWidth { get; private set; } = 12;

        /// <summary>
        /// Loaded from Edit/SeekAccuracy with a fallback of 500; like the line widths it has a
        /// private setter and is not saved.
        /// </summary>
        public static int EditSeekAccuracy { get; private set; } = 500;

        #endregion
        #region 输出设置项
        private static string exportSaveDir = "";
        /// <summary>
        /// Kept in memory as a plain path but written to Output/ExportSaveDir as Base64 by
        /// SaveConfig; LoadConfig decodes it with DecodeDirString and falls back to
        /// FileDirectoryHelper.DefaultOutputDirectory when that yields null.
        /// </summary>
        public static string ExportSaveDir
        {
            get { return exportSaveDir; }
            set { SetValue(ref exportSaveDir, value, "ExportSaveDir"); }
        }
        private static string outputSaveDir = "";
        /// <summary>
        /// Same storage as ExportSaveDir, under Output/SaveDir: Base64 in the file, plain path in
        /// memory, and the default output directory when the stored folder no longer exists.
        /// </summary>
        public static string OutputSaveDir
        {
            get { return outputSaveDir; }
            set { SetValue(ref outputSaveDir, value, "OutputSaveDir"); }
        }
        private static string outputVideoFileFormat = "mp4";
        /// <summary>
        /// LoadConfig lower-cases the stored value, so "MP4" in the file becomes "mp4"; assignments
        /// from other code go through SetValue unchanged, and string comparison there is
        /// case-sensitive.
        /// </summary>
        public static string OutputVideoFileFormat
        {
            get { return outputVideoFileFormat; }
            set { SetValue(ref outputVideoFileFormat, value, "OutputVideoFileFormat"); }
        }

        private static string normalStagingFileFormat = "mp4";
        /// <summary>
        /// The staging formats for normal and game recording are lower-cased on load just like the
        /// output format, and both start as "mp4".
        /// </summary>
        public static string NormalStagingFileFormat
        {
            get { return normalStagingFileFormat; }
            set { SetValue(ref normalStagingFileFormat, value, "NormalStagingFileFormat"); }
        }

        private static string gameStagingFileFormat = "mp4";
        public static string GameStagingFileFormat
        {
            get { return gameStagingFileFormat; }
            set { SetValue(ref gameStagingFileFormat, value, "GameStagingFileFormat"); }
        }

        private static string outputAudioFileFormat = "mp3";
        /// <summary>
        /// Lower-cased on load; "mp3" is the initial, fallback and reset value.
        /// </summary>
        public static string OutputAudioFileFormat
        {
            get { return outputAudioFileFormat; }
            set { SetValue(ref outputAudioFileFormat, value, "OutputAudioFileFormat"); }
        }
        private static string outputScreenshotFormat = "jpg";
        /// <summary>
        /// Lower-cased on load, with "jpg" as the default.
        /// </summary>
        public static string OutputScreenshotFormat
        {
            get { return outputScreenshotFormat; }
            set { SetValue(ref outputScreenshotFormat, value, "OutputScreenshotFormat"); }
        }
        private static string outputVideoCodecs = "";
        /// <summary>
        /// Empty by default; the Output/VideoCodecs value is stored as written, with no
        /// lower-casing.
        /// </summary>
        public static string OutputVideoCodecs
        {
            get { return outputVideoCodecs; }
            set { SetValue(ref outputVideoCodecs, value, "OutputVideoCodecs"); }
        }
        private static bool outputOpenWithEditor = false;
        public static bool OutputOpenWithEditor
        {
            get { return outputOpenWithEditor; }
            set { SetValue(ref outputOpenWithEditor, value, "OutputOpenWithEditor"); }
        }
        #endregion
        #region 截图设置项
        private static bool screenshotHideUI = true;
        /// <summary>
        /// Hide screenshot UI
        /// </summary>
        public static bool ScreenshotHideUI
        {
            get { return screenshotHideUI; }
            set { SetValue(ref screenshotHideUI, value, "ScreenshotHideUI"); }
        }
        private static bool screenshotConfirmUpload = true;
        /// <summary>
        /// Persisted under Screenshot/ConfirmUpload and restored to true by ResetToDefault.
        /// </summary>
        public static bool ScreenshotConfirmUpload
        {
            get { return screenshotConfirmUpload; }
            set { SetValue(ref screenshotConfirmUpload, value, "ScreenshotConfirmUpload"); }
        }
        private static bool screenshotLockedRatio = false;
        /// <summary>
        /// LoadConfig reads Screenshot/LockedRatio with false as fallback.
        /// </summary>
        public static bool ScreenshotLockedRatio
        {
            get { return screenshotLockedRatio; }
            set { SetValue(ref screenshotLockedRatio, value, "ScreenshotLockedRatio"); }
        }
        #endregion
        #region 录制设置项

        /// <summary>
        /// A plain auto-property, no notification; LoadConfig reads it from Recording/AsycInit.
        /// </summary>
        public static bool RecAsycInit { get; set; } = false;

        private static bool recHideUI = true;
        /// <summary>
        /// Recording settings are stored in the Recording section under keys without the Rec
        /// prefix, here Recording/HideUI.
        /// </summary>
        public static bool RecHideUI
        {
            get { return recHideUI; }
            set { SetValue(ref recHideUI, value, "RecHideUI"); }
        }
        private static bool recShowHotkeyReminder = true;
        public static bool RecShowHotkeyReminder
        {
            get { return recShowHotkeyReminder; }
            set { SetValue(ref recShowHotkeyReminder, value, "RecShowHotkeyReminder"); }
        }
        private static bool recShowCountdown = true;
        public static bool RecShowCountdown
        {
            get { return recShowCountdown; }
            set { SetValue(ref recShowCountdown, value, "RecShowCountdown"); }
        }
        private static int recCountDown = 3;
        /// <summary>
        /// Read from Recording/CountDown with a fallback of 3; ResetToDefault restores 3 as its
        /// final step.
        /// </summary>
        public static int RecCountDown
        {
            get { return recCountDown; }
            set { SetValue(ref recCountDown, value, "RecCountDown"); }
        }
        private static bool recBeepOnStartStop = false;
        public static bool RecBeepOnStartStop
        {
            get { return recBeepOnStartStop; }
            set { SetValue(ref recBeepOnStartStop, value, "RecBeepOnStartStop"); }
        }
        private static bool recShowBoundary = true;
        public static bool RecShowBoundary
        {
            get { return recShowBoundary; }
            set { SetValue(ref recShowBoundary, value, "RecShowBoundary"); }
        }

        /// <summary>
        /// Starts at 50 and falls back to 50 on load; every assignment goes through the clamp in
        /// the setter below.
        /// </summary>
        private static int recBoundShowDelay = 50;
        /// <summary>
        /// delay milliseconds before showing boundary widget
        /// 在区域选中显示区域时的延时（在usewm时无效，不使用wm时使用延时）
        /// </summary>
        public static int RecBoundShowDelay
        {
            get { return recBoundShowDelay; }
            // Clamps into 0..1000 instead of calling SetValue, so no PropertyChanged is raised:
            // 1500 becomes 1000, -20 becomes 0, and 300 is kept.
            set { recBoundShowDelay = Math.Max(0, Math.Min(1000, value)); }
        }

        private static bool recIncludeMouse = true;
        public static bool RecIncludeMouse
        {
            get { return recIncludeMouse; }
            // Recording/IncludeMouse, default true.
            set { SetValue(ref recIncludeMouse, value, "RecIncludeMouse"); }
        }

        private static bool recAnimateButtonEnabled = false;
        public static bool RecAnimateButtonEnabled
        {
            get { return recAnimateButtonEnabled; }
            set { SetValue(ref recAnimateButtonEnabled, value, "RecAnimateButtonEnabled"); }
        }


        /// <summary>
        /// FromArgb with three components sets alpha to 255, so this default is fully opaque; it
        /// serves as initializer, load fallback and reset value for the left-button color.
        /// </summary>
        private static readonly Color DefaultMouseAnimateColorLeft = Color.FromArgb(0xF9, 0x14, 0x1B);
        private static Color recAnimateLeftColor = DefaultMouseAnimateColorLeft;
        public static Color RecAnimateLeftColor
        {
            get { return recAnimateLeftColor; }
            set { SetValue(ref recAnimateLeftColor, value, "RecAnimateLeftColor"); }
        }
        /// <summary>
        /// The opaque default for the right-button animation color, used in the same three places
        /// as the left one.
        /// </summary>
        private static readonly Color DefaultMouseAnimateColorRight = Color.FromArgb(0x18, 0x9A, 0xFB);
        private static Color recAnimateRightColor = DefaultMouseAnimateColorRight;
        public static Color RecAnimateRightColor
        {
            get { return recAnimateRightColor; }
            set { SetValue(ref recAnimateRightColor, value, "RecAnimateRightColor"); }
        }
        /// <summary>
        /// Has no initializer, so it holds default(Color) until LoadConfig assigns the fallback
        /// FromArgb(0, 0, 0, 0), a fully transparent black.
        /// </summary>
        private static Color recAnimateCustomColor;

        private static bool recAnimateClickEnabled = true;
        /// <summary>
        /// Recording/AnimateClickEnabled, default true, restored by ResetToDefault.
        /// </summary>
        public static bool RecAnimateClickEnabled
        {
            get { return recAnimateClickEnabled; }
            set { SetValue(ref recAnimateClickEnabled, value, "RecAnimateClickEnabled"); }
        }

        public static Color RecAnimateCustomColor
        {
            get { return recAnimateCustomColor; }
            set { SetValue(ref recAnimateCustomColor, value, "RecAnimateCustomColor"); }
        }

        private static int recAnimateDuration = 800;
        /// <summary>
        /// Starts at 800 and falls back to 800; ResetToDefault does not touch it.
        /// </summary>
        public static int RecAnimateDuration
        {
            get { return recAnimateDuration; }
            set { SetValue(ref recAnimateDuration, value, "RecAnimateDuration"); }
        }


        private static bool recHotspotEnabled = false;
        public static bool RecHotspotEnabled
        {
            get { return recHotspotEnabled; }
            set { SetValue(ref recHotspotEnabled, value, "RecHotspotEnabled"); }
        }

        /// <summary>
        /// The opaque default hotspot color, used by the initializer, the LoadConfig fallback and
        /// ResetToDefault.
        /// </summary>
        private static readonly Color DefaultMouseSpotColor = Color.FromArgb(0xFF, 0xFC, 0x38);
        private static Color recHotspotColor = DefaultMouseSpotColor;

        public static Color RecHotspotColor
        {
            get { return recHotspotColor; }
            set { SetValue(ref recHotspotColor, value, "RecHotspotColor"); }
        }

        private static Color recHotspotCustomColor;
        /// <summary>
        /// Like recAnimateCustomColor it is default(Color) until loading, when the fallback is a
        /// fully transparent color.
        /// </summary>
        public static Color RecHotspotCustomColor
        {
            get { return recHotspotCustomColor; }
            set { SetValue(ref recHotspotCustomColor, value, "RecHotspotCustomColor"); }
        }

        private static int recHotspotSize = 50;
        /// <summary>
        /// Recording/HotspotSize, 50 by default; no range check is applied here.
        /// </summary>
        public static int RecHotspotSize
        {
            get { return recHotspotSize; }
            set { SetValue(ref recHotspotSize, value, "RecHotspotSize"); }
        }

        private static float recHotspotOpacity = 0.7f;
        /// <summary>
        /// A float opacity starting at 0.7f; the setter stores any float, and SetValue compares
        /// floats exactly.
        /// </summary>
        public static float RecHotspotOpacity
        {
            get { return recHotspotOpacity; }
            set { SetValue(ref recHotspotOpacity, value, "RecHotspotOpacity"); }
        }

        private static int recAnimationRadius = 22;
        /// <summary>
        /// Recording/AnimationRadius with 22 as fallback and reset value.
        /// </summary>
        public static int RecAnimationRadius
        {
            get { return recAnimationRadius; }
            set { SetValue(ref recAnimationRadius, value, "RecAnimationRadius"); }
        }

        private static float recAnimationOpacity = 0.5f;
        /// <summary>
        /// Recording/AnimationOpacity, 0.5f by default and on reset; no range is enforced in this
        /// class.
        /// </summary>
        public static float RecAnimationOpacity
        {
            get { return recAnimationOpacity; }
            set { SetValue(ref recAnimationOpacity, value, "RecAnimationOpacity"); }
        }


        private static bool recDisableScreenSaver = true;
        /// <summary>
        /// Recording/DisableScreenSaver, true by default and on reset.
        /// </summary>
        public static bool RecDisableScreenSaver
        {
            get { return recDisableScreenSaver; }
            set { SetValue(ref recDisableScreenSaver, value, "RecDisableScreenSaver"); }
        }
        private static bool recHideDesktopIcons = false;
        public static bool RecHideDesktopIcons
        {
            get { return recHideDesktopIcons; }
            set { SetValue(ref recHideDesktopIcons, value, "RecHideDesktopIcons"); }
        }
        private static bool recHideSystemTaskbar = false;
        public static bool RecHideSystemTaskbar
        {
            get { return recHideSystemTaskbar; }
            set { SetValue(ref recHideSystemTaskbar, value, "RecHideSystemTaskbar"); }
        }
        private static int recVideoBitrate = 0;
        /// <summary>
        /// Starts at 0 and ResetToDefault sets 0 again; how 0 is interpreted is left to the code
        /// that reads it.
        /// </summary>
        public static int RecVideoBitrate
        {
            get { return recVideoBitrate; }
            set { SetValue(ref recVideoBitrate, value, "RecVideoBitrate"); }
        }
        private static float recVideoFrameRate = 24;
        /// <summary>
        /// A float frame rate starting at 24, persisted as Recording/VideoFrameRate.
        /// </summary>
        public static float RecVideoFrameRate
        {
            get { return recVideoFrameRate; }
            set { SetValue(ref recVideoFrameRate, value, "RecVideoFrameRate"); }
        }

        private static float normalStagingFrameRate = 24;
        /// <summary>
        /// The normal staging frame rate starts at 24, the game one below at 60; ResetToDefault
        /// restores only the normal one.
        /// </summary>
        public static float NormalStagingFrameRate
        {
            get { return normalStagingFrameRate; }
            set { SetValue(ref normalStagingFrameRate, value, "NormalStagingFrameRate"); }
        }

        private static float gameStagingFrameRate = 60;
        public static float GameStagingFrameRate
        {
            get { return gameStagingFrameRate; }
            set { SetValue(ref gameStagingFrameRate, value, "GameStagingFrameRate"); }
        }


        private static bool recAudioNoiseReduction = false;
        public static bool RecAudioNoiseReduction
        {
            get { return recAudioNoiseReduction; }
            set { SetValue(ref recAudioNoiseReduction, value, "RecAudioNoiseReduction"); }
        }

        private static bool audioCollectStronger = false;
        public static bool AudioCollectStronger
        {
            get { return audioCollectStronger; }
            set { SetValue(ref audioCollectStronger, value, "AudioCollectStronger"); }
        }

        private static bool recAudioStronger = false;
        public static bool RecAudioStronger
        {
            get { return recAudioStronger; }
            set { SetValue(ref recAudioStronger, value, "RecAudioStronger"); }
        }

        private static string recAudioQuality = "Standard";
        /// <summary>
        /// Kept as a label string, "Standard" by default; the frequency and bitrate below are
        /// stored as separate ints.
        /// </summary>
        public static string RecAudioQuality
        {
            get { return recAudioQuality; }
            set { SetValue(ref recAudioQuality, value, "RecAudioQuality"); }
        }
        private static int recAudioFrequency = 48000;
        /// <summary>
        /// Stored as given, 48000 by default and on reset; no validation happens here.
        /// </summary>
        public static int RecAudioFrequency
        {
            get { return recAudioFrequency; }
            set { SetValue(ref recAudioFrequency, value, "RecAudioFrequency"); }
        }
        private static int recAudioBitrate = 128;
        public static int RecAudioBitrate
        {
            get { return recAudioBitrate; }
            set { SetValue(ref recAudioBitrate, value, "RecAudioBitrate"); }
        }
        private static string recAudioInput = "";
        /// <summary>
        /// RecAudioInput, RecAudioDevice and RecMicrophoneDevice are strings with empty defaults;
        /// ResetToDefault clears only the device and microphone names, not the input.
        /// </summary>
        public static string RecAudioInput
        {
            get { return recAudioInput; }
            set { SetValue(ref recAudioInput, value, "RecAudioInput"); }
        }
        private static string recAudioDevice = "";
        public static string RecAudioDevice
        {
            get { return recAudioDevice; }
            set { SetValue(ref recAudioDevice, value, "RecAudioDevice"); }
        }
        private static string recMicrophoneDevice = "";
        public static string RecMicrophoneDevice
        {
            get { return recMicrophoneDevice; }
            set { SetValue(ref recMicrophoneDevice, value, "RecMicrophoneDevice"); }
        }
        /// <summary>
        /// 录屏-摄像头-选中设备
        /// </summary>
        private static string cameraDevice = "";
        /// <summary>
        /// Recording/CameraDevice, an empty string until a device name is stored.
        /// </summary>
        public static string CameraDevice
        {
            get { return cameraDevice; }
            set { SetValue(ref cameraDevice, value, "CameraDevice"); }
        }
        private static bool recRecordOnStart = false;
        public static bool RecRecordOnStart
        {
            get { return recRecordOnStart; }
            set { SetValue(ref recRecordOnStart, value, "RecRecordOnStart"); }
        }
        private static string recPriority = "";
        /// <summary>
        /// Initialized to an empty string and reset to an empty string, but LoadConfig uses
        /// "Balance" when Recording/Priority is missing.
        /// </summary>
        public static string RecPriority
        {
            get { return recPriority; }
            set { SetValue(ref recPriority, value, "RecPriority"); }
        }
        private static bool recEnableMoveRegion = true;
        public static bool RecEnableMoveRegion
        {
            get { return recEnableMoveRegion; }
            set { SetValue(ref recEnableMoveRegion, value, "RecEnableMoveRegion"); }
        }
        /// <summary>
        /// The initial value depends on the OS version: true on 6.1 and earlier, false on 6.2 and
        /// later; LoadConfig and ResetToDefault use the same expression.
        /// </summary>
        private static bool recRecHardCode = !IsVersionGreaterThanWin8;
        public static bool RecHardCode
        {
            get { return recRecHardCode; }
            set { SetValue(ref recRecHardCode, value, "RecHardCode"); }
        }
        private static bool recCaptureBlt = false;
        public static bool RecCaptureBlt
        {
            get { return recCaptureBlt; }
            set { SetValue(ref recCaptureBlt, value, "RecCaptureBlt"); }
        }
        private static bool recForceHDC = false;
        public static bool RecForceHDC
        {
            get { return recForceHDC; }
            set { SetValue(ref recForceHDC, value, "RecForceHDC"); }
        }
        private static bool recForceFps = false;
        public static bool RecForceFps
        {
            get { return recForceFps; }
            set { SetValue(ref recForceFps, value, "RecForceFps"); }
        }
        private static bool recAntiAliasing = true;
        public static bool RecAntiAliasing
        {
            get { return recAntiAliasing; }
            set { SetValue(ref recAntiAliasing, value, "RecAntiAliasing"); }
        }
        /// <summary>
        /// Evaluated during type initialization, when IsActivationCodePage is still false, so it
        /// equals IsVersionGreaterThanWin8 here; the LoadConfig fallback also requires a single
        /// screen and uses the derived activation-code value.
        /// </summary>
        private static bool recDXGI = IsVersionGreaterThanWin8 && !IsActivationCodePage;
        public static bool RecDXGI
        {
            get { return recDXGI; }
            set { SetValue(ref recDXGI, value, "RecDXGI"); }
        }
        private static bool recDisplay = IsWin10;
        /// <summary>
        /// Seeded from IsWin10, which is declared earlier, so it is already computed here;
        /// LoadConfig falls back to the same value.
        /// </summary>
        public static bool RecDisplay
        {
            get { return recDisplay; }
            set { SetValue(ref recDisplay, value, "RecDisplay"); }
        }
        private static bool recMonitorProcess = false;
        public static bool RecMonitorProcess
        {
            get { return recMonitorProcess; }
            set { SetValue(ref recMonitorProcess, value, "RecMonitorProcess"); }
        }

        private static bool recSetTempFile = true;
        /// <summary>
        /// Plain setter without notification, persisted as Recording/SetTempFile with true as
        /// fallback.
        /// </summary>
        public static bool RecSetTempFile
        {
            get { return recSetTempFile; }
            set { recSetTempFile = value; }
        }


        private static int autoStopRecord = 0;
        /// <summary>
        /// Stored as an int under AutoStop/AutoStopValue with 0 as fallback.
        /// </summary>
        public static int AutoStopRecord
        {
            get { return autoStopRecord; }
            set { SetValue(ref autoStopRecord, value, "AutoStopRecord"); }
        }
        /// <summary>
        /// 是否永久自动停止录制公用一个计时方法
        /// </summary>
        private static bool isAutoStopEverytime = false;
        public static bool IsAutoStopEverytime
        {
            get { return isAutoStopEverytime; }
            set { SetValue(ref isAutoStopEverytime, value, "IsAutoStopEverytime"); }
        }
        /// <summary>
        /// 是否永久自动进行分割录制公用一个计时方法
        /// </summary>
        private static bool isAutoCutEverytime = false;
        public static bool IsAutoCutEverytime
        {
            get { return isAutoCutEverytime; }
            set { SetValue(ref isAutoCutEverytime, value, "IsAutoCutEverytime"); }
        }
        private static int autoStopTime = 600;
        /// <summary>
        /// Persisted as AutoStop/StopTime; LoadConfig uses its own fallback for a missing key.
        /// </summary>
        public static int AutoStopTime
        {
            get { return autoStopTime; }
            set { SetValue(ref autoStopTime, value, "AutoStopTime"); }
        }
        private static int autoStopFileSize = 10;
        public static int AutoStopFileSize
        {
            get { return autoStopFileSize; }
            set { SetValue(ref autoStopFileSize, value, "AutoStopFileSize"); }
        }
        private static int autoStopCompleteOption = 0;
        /// <summary>
        /// An int option under AutoStop/CompleteOption, 0 by default; its values are interpreted
        /// elsewhere.
        /// </summary>
        public static int AutoStopCompleteOption
        {
            get { return autoStopCompleteOption; }
            set { SetValue(ref autoStopCompleteOption, value, "AutoStopCompleteOption"); }
        }

        /// <summary>
        /// 自动文件分割录制
        /// </summary>
        private static int autoCutRecord = 0;
        /// <summary>
        /// Holds the int value of an AutoCutRecordOption: 0 None, 1 StopByTimer, 2 StopBySize.
        /// ResetToDefault sets it back to 0.
        /// </summary>
        public static int AutoCutRecord
        {
            get { return autoCutRecord; }
            set { SetValue(ref autoCutRecord, value, "AutoCutRecord"); }
        }
        /// <summary>
        /// 自动文件分割时间
        /// </summary>
        private static int autoCutTime = 60;
        /// <summary>
        /// Persisted under AutoCut/CutTime, while the size below goes to AutoCut/CutFileSize.
        /// </summary>
        public static int AutoCutTime
        {
            get { return autoCutTime; }
            set { SetValue(ref autoCutTime, value, "AutoCutTime"); }
        }
        /// <summary>
        /// 文件大小
        /// </summary>
        private static int autoCutFileSize = 500;
        public static int AutoCutFileSize
        {
            get { return autoCutFileSize; }
            set { SetValue(ref autoCutFileSize, value, "AutoCutFileSize"); }
        }


        //设置预览摄像头是否是圆形的
        private static int previewWebcamShape = 0;
        /// <summary>
        /// Stored as an int shape code under Recording/PreviewWebcamShape, 0 by default.
        /// </summary>
        public static int PreviewWebcamShape
        {
            get { return previewWebcamShape; }
            set { SetValue(ref previewWebcamShape, value, "PreviewWebcamShape"); }
        }
        /// <summary>
        /// Whether left right flip camera image
        /// true: flip camera image when display
        /// false: normally display
        /// </summary>
        private static bool isWebcamLefRightFlip = false;
        public static bool IsWebcamLefRightFlip
        {
            get { return isWebcamLefRightFlip; }
            set { SetValue(ref isWebcamLefRightFlip, value, "IsWebcamLefRightFlip"); }
        }
        /// <summary>
        /// 录制——设置是否在放大的时候，是否不显示图标
        /// </summary>
        private static bool isUsingEducateMode = false;
        public static bool IsUsingEducateMode
        {
            get { return isUsingEducateMode; }
            set { SetValue(ref isUsingEducateMode, value, "IsUsingEducateMode"); }
        }
        /// <summary>
        /// 录制——设置是否在放大的时候，是否不显示图标
        /// </summary>
        private static bool isFirstUseEducateMode = true;
        public static bool IsFirstUseEducateMode
        {
            get { return isFirstUseEducateMode; }
            set { SetValue(ref isFirstUseEducateMode, value, "IsFirstUseEducateMode"); }
        }
        /// <summary>
        /// 录制——设置放大录制时的放大比例
        /// </summary>
        private static float recZoomRatio = 0.5f;
        public static float RecZoomRatio
        {
            get { return recZoomRatio; }
            set { SetValue(ref recZoomRatio, value, "RecZoomRatio"); }
        }

        /// <summary>
        /// 录制——设置聚光灯亮度设置
        /// </summary>
        private static int recSpotLightRatio = 40;
        /// <summary>
        /// Recording/SpotLightRatio, 40 by default and on reset.
        /// </summary>
        public static int RecSpotLightRatio
        {
            get { return recSpotLightRatio; }
            set { SetValue(ref recSpotLightRatio, value, "RecSpotLightRatio"); }
        }

        /// <summary>
        /// 录制-选择放大倍数-不再提示
        /// </summary>
        private static bool isNoLongerPrompt = false;
        public static bool IsNoLongerPrompt
        {
            get { return isNoLongerPrompt; }
            set { SetValue(ref isNoLongerPrompt, value, "IsNoLongerPrompt"); }
        }


        private static int recordingType = 0;
        /// <summary>
        /// Plain setter without notification; LoadConfig infers int from the default 0 when calling
        /// Get.
        /// </summary>
        public static int RecordingType
        {
            get { return recordingType; }
            set { recordingType = value; }
        }

        private static bool isRecordGame = false;
        /// <summary>
        /// Plain setter. LoadConfig falls back to App.IsGameVersion for a missing key and then
        /// copies the result into App.IsGame, so that flag follows the loaded value.
        /// </summary>
        public static bool IsRecordGame
        {
            get { return isRecordGame; }
            set { isRecordGame = value; }
        }

        /// <summary>The screens left out of a multi-screen recording, separated by ';'.</summary>
        public static string NotSelectedDeviceNames { get; set; } = "";

        /// <summary>The multi-screen tip is shown once.</summary>
        public static bool FirstShowAllSelect { get; set; } = true;

        private static bool isModeSelectPage = false;
        /// <summary>
        /// Persisted as Recording/IsModeSelectPage, false by default.
        /// </summary>
        public static bool IsModeSelectPage
        {
            get { return isModeSelectPage; }
            set { SetValue(ref isModeSelectPage, value, "IsModeSelectPage"); }
        }

        private static bool recGuide = true;
        /// <summary>
        /// RecGuide, RecGuide2, RecGuide3 and FloatGuide each round-trip through their own
        /// Recording key; LoadConfig uses true as the fallback for all four.
        /// </summary>
        public static bool RecGuide
        {
            get { return recGuide; }
            set { SetValue(ref recGuide, value, "RecGuide"); }
        }

        private static bool recGuide2 = false;
        public static bool RecGuide2
        {
            get { return recGuide2; }
            set { SetValue(ref recGuide2, value, "RecGuide2"); }
        }
        private static bool recGuide3 = true;
        public static bool RecGuide3
        {
            get { return recGuide3; }
            set { SetValue(ref recGuide3, value, "RecGuide3"); }
        }
        private static bool floatGuide = true;
        public static bool FloatGuide
        {
            get { return floatGuide; }
            set { SetValue(ref floatGuide, value, "FloatGuide"); }
        }

        private static string recWebcamType = "yuv";
        /// <summary>
        /// A string tag, "yuv" by default, stored under Recording/RecWebcamType.
        /// </summary>
        public static string RecWebcamType
        {
            get { return recWebcamType; }
            set { SetValue(ref recWebcamType, value, "RecWebcamType"); }
        }

        private static int recGameFramerate = 24;
        /// <summary>
        /// Stored as Recording/GameFramerate, an int unlike the float frame rates above; 24 by
        /// default.
        /// </summary>
        public static int RecGameFramerate
        {
            get { return recGameFramerate; }
            set { SetValue(ref recGameFramerate, value, "RecGameFramerate"); }
        }


        private static int recGameFramerateMode = 0;
        /// <summary>
        /// An int mode under Recording/GameFramerateMode, 0 by default.
        /// </summary>
        public static int RecGameFramerateMode
        {
            get { return recGameFramerateMode; }
            set { SetValue(ref recGameFramerateMode, value, "RecGameFramerateMode"); }
        }

        /// <summary>
        /// 是否 计划录制
        /// </summary>
        private static bool isAutoStopRecording = false;
        public static bool IsAutoStopRecording
        {
            get { return isAutoStopRecording; }
            set { SetValue(ref isAutoStopRecording, value, "IsAutoStopRecording"); }
        }

        /// <summary>
        /// 计划停止录制总得时间
        /// </summary>
        private static int recorderTime = 600;
        public static int RecorderTime
        {
            get { return recorderTime; }
            set { SetValue(ref recorderTime, value, "RecorderTime"); }
        }

        private static bool cameraEnabled = false;
        /// <summary>
        /// CameraEnabled, SoundInputEnabled and SoundOutputEnabled round-trip through Recording
        /// keys with the same names and are not touched by ResetToDefault.
        /// </summary>
        public static bool CameraEnabled
        {
            get { return cameraEnabled; }
            set { SetValue(ref cameraEnabled, value, "CameraEnabled"); }
        }

        private static bool soundInputEnabled = true;
        public static bool SoundInputEnabled
        {
            get { return soundInputEnabled; }
            set { SetValue(ref soundInputEnabled, value, "SoundInputEnabled"); }
        }

        private static bool soundOutputEnabled = true;
        public static bool SoundOutputEnabled
        {
            get { return soundOutputEnabled; }
            set { SetValue(ref soundOutputEnabled, value, "SoundOutputEnabled"); }
        }
        #endregion
        #region  Save
        /// <summary>
        /// 是否默认录制时添加水印
        /// </summary>
        private static int waterMarkDefaultRecord = 0;
        /// <summary>
        /// An int, not a bool, stored as WaterMark/WaterMarkDefaultRecord with 0 as fallback.
        /// </summary>
        public static int WaterMarkDefaultRecord
        {
            get { return waterMarkDefaultRecord; }
            set { SetValue(ref waterMarkDefaultRecord, value, "WaterMarkDefaultRecord"); }
        }

        private static string waterMarkText = "";
        public static string WaterMarkText
        {
            get { return waterMarkText; }
            set { SetValue(ref waterMarkText, value, "WaterMarkText"); }
        }

        private static string waterMarkPath = "";
        /// <summary>
        /// The watermark strings are stored as written, with empty defaults, under keys equal to
        /// their property names in the WaterMark section.
        /// </summary>
        public static string WaterMarkPath
        {
            get { return waterMarkPath; }
            set { SetValue(ref waterMarkPath, value, "WaterMarkPath"); }
        }
        private static string waterMarkTextPath = "";
        public static string WaterMarkTextPath
        {
            get { return waterMarkTextPath; }
            set { SetValue(ref waterMarkTextPath, value, "WaterMarkTextPath"); }
        }
        private static string waterMarkHistoryArea = "";
        /// <summary>
        /// Stored as an opaque string; its format is decided by the code that fills it.
        /// </summary>
        public static string WaterMarkHistoryArea
        {
            get { return waterMarkHistoryArea; }
            set { SetValue(ref waterMarkHistoryArea, value, "WaterMarkHistoryArea"); }
        }


        private static string waterMarkTextHistoryArea = "";
        public static string WaterMarkTextHistoryArea
        {
            get { return waterMarkTextHistoryArea; }
            set { SetValue(ref waterMarkTextHistoryArea, value, "WaterMarkTextHistoryArea"); }
        }


        #endregion

        #region 按键操作
        private static bool showModiferKeys = true;
        /// <summary>
        /// 是否显示功能键
        /// </summary>
        public static bool ShowModiferKeys
        {
            get { return showModiferKeys; }
            // Keyboard display settings live in a section spelled Keybord; the same spelling is
            // used by LoadConfig and SaveConfig.
            set { SetValue(ref showModiferKeys, value, "ShowModiferKeys"); }
        }

        private static bool showNormalKeys = false;
        /// <summary>
        /// 是否显示普通按键
        /// </summary>
        public static bool ShowNormalKeys
        {
            get { return showNormalKeys; }
            set { SetValue(ref showNormalKeys, value, "ShowNormalKeys"); }
        }

        private static int showTime = 2;
        /// <summary>
        /// 显示按键时间
        /// </summary>
        public static int ShowTime
        {
            get { return showTime; }
            // An int, 2 by default, stored under Keybord/ShowTime.
            set { SetValue(ref showTime, value, "ShowTime"); }
        }


        private static bool openShowKeys = false;
        /// <summary>
        /// 是否录制时显示按键
        /// </summary>
        public static bool OpenShowKeys
        {
            get { return openShowKeys; }
            set { SetValue(ref openShowKeys, value, "OpenShowKeys"); }
        }


        private static bool firstOpenShowKeys =true;
        /// <summary>
        /// Persisted under Keybord/FirstOpenShowKeys, true by default.
        /// </summary>
        public static bool FirstOpenShowKeys
        {
            get { return firstOpenShowKeys; }
            set { SetValue(ref firstOpenShowKeys, value, "FirstOpenShowKeys"); }
        }
        #endregion
        #region 内容上传

        /// <summary>
        /// 上传成功后自动打开地址
        /// </summary>
        private static bool uploadOpenWeb = true;
        public static bool UploadOpenWeb
        {
            get
            {
                return uploadOpenWeb;
            }
            // Upload settings use the Upload section with shorter key names, here Upload/OpenWeb;
            // ResetToDefault restores true.
            set { SetValue(ref uploadOpenWeb, value, "UploadOpenWeb"); }
        }

        private static bool uploadShowVideoInfo = true;
        /// <summary>
        /// 上传时显示内容
        /// </summary>
        public static bool UploadShowVideoInfo
        {
            get
            {
                return uploadShowVideoInfo;
            }
            set { SetValue(ref uploadShowVideoInfo, value, "UploadShowVideoInfo"); }
        }

        private static string uploadFtpUrl = "";
        /// <summary>
        /// FTP地址
        /// </summary>
        public static string UploadFtpUrl
        {
            get
            {
                return uploadFtpUrl;
            }

            // Stored as written under Upload/FtpUrl, empty by default.
            set { SetValue(ref uploadFtpUrl, value, "UploadFtpUrl"); }
        }

        /// <summary>
        /// The port is kept as a string, "21" by default, so no numeric parsing happens in this
        /// class.
        /// </summary>
        private static string uploadFtpPort = "21";
        /// <summary>
        /// FTP端口
        /// </summary>
        public static string UploadFtpPort
        {
            get
            {
                return uploadFtpPort;
            }
            set { SetValue(ref uploadFtpPort, value, "UploadFtpPort"); }
        }

        /// <summary>
        /// The user name falls back to "anonymous" when Upload/FtpUserName is missing.
        /// </summary>
        private static string uploadFtpUserName = "anonymous";
        /// <summary>
        /// FTP用户名
        /// </summary>
        public static string UploadFtpUserName
        {
            get
            {
                return uploadFtpUserName;
            }
            set { SetValue(ref uploadFtpUserName, value, "UploadFtpUserName"); }
        }
        /// <summary>
        /// Held as plain text in memory; on disk it goes through CryptoString, decrypted by
        /// LoadConfig and encrypted again by SaveConfig.
        /// </summary>
        private static string uploadFtpPassword = "";

        /// <summary>
        /// FTP密码
        /// </summary>
        public static string UploadFtpPassword
        {
            get
            {
                return uploadFtpPassword;
            }
            set { SetValue(ref uploadFtpPassword, value, "UploadFtpPassword"); }
        }
        private static string uploadFtpRemoteDir = "";
        /// <summary>
        /// FTP远程目录，在此目录后建立日期-MAC目录
        /// </summary>
        public static string UploadFtpRemoteDir
        {
            get
            {
                return uploadFtpRemoteDir;
            }
            set { SetValue(ref uploadFtpRemoteDir, value, "UploadFtpRemoteDir"); }
        }
        private static bool uploadFirst = true;
        /// <summary>
        /// Upload/UploadFirst, true by default.
        /// </summary>
        public static bool UploadFirst
        {
            get { return uploadFirst; }
            set { SetValue(ref uploadFirst, value, "UploadFirst"); }
        }

        #endregion

        #region API提供的方

        /// <summary>
        /// Returns true only when the reported major version is at least 10 and WMI's
        /// Win32_OperatingSystem BuildNumber is at least 19041; any other path returns false.
        /// </summary>
        public static bool GetVersion()
        {
            try
            {
                // On a version below 10 the WMI query is skipped and the method falls through to
                // false.
                if (Environment.OSVersion.Version.Major >= 10)
                {
                    string BN = "";
                    using (var searcher = new ManagementObjectSearcher("select * from Win32_OperatingSystem"))
                    {
                        // Only the first object returned is read; the loop breaks right after it.
                        foreach (ManagementObject managementObject in searcher.Get())
                        {
                            // The BuildNumber property is read as a string; a missing property
                            // makes ToString throw, which the catch turns into false.
                            BN = managementObject["BuildNumber"].ToString();
                            break;
                        }
                    }
                    if (!string.IsNullOrEmpty(BN))
                    {
                        // For example "19045" gives true and "18363" gives false; a non-numeric
                        // string makes int.Parse throw and the result is false.
                        return int.Parse(BN) >= 19041;
                    }
                }
            }
            catch { }
            // Reached on any exception (WMI unavailable, parse failure) and whenever the build
            // number is empty or the version is below 10.
            return false;
        }

        /// <summary>
        /// 加载配置
        /// </summary>
        public static void LoadConfig()
        {
            // Each call opens the settings file afresh; every value below uses the fallback passed
            // to Get when its key is missing.
            Ini ini = new Ini(FileConfig);
            PackageType = ini.Get("Main", "PackageType", "");
            Purchasetype = ini.Get("Main", "Purchasetype", "");
            // Passing null as the fallback lets a missing AppType key return null, so the ?? falls
            // back to the Type key with an empty default.
            AppType = ini.Get("Main", "AppType", null) ?? ini.Get("Main", "Type", "");
            // Set from three conditions: two AppType strings or Purchasetype "3"; any other
            // combination gives false. This must stay before the DXGI line, whose fallback reads
            // it.
            IsActivationCodePage = (AppType == "chn-cmb" || AppType == "aff-melvofen" || Purchasetype == "3") ? true : false;
            Wxga = ini.Get("Main", "GAID", "");

            CommonType = ini.Get("Main", "CommonType", "0");
            UseTestEndPoint = ini.Get<bool>("Main", "UseTestEndPoint", false);
            // Read here and written back by SaveConfig, with false as fallback.
            IsRunning = ini.Get<bool>("Main", "IsRunning", false);

            Language = ini.Get("Main", "Language", "English");
            HideFloatWhenRec = ini.Get<bool>("Main", "HideFloatWhenRec", false);
            HideFloatWhenMinimize = ini.Get<bool>("Main", "HideFloatWhenMinimize", false);
            ExitConfirm = ini.Get<bool>("Main", "ExitConfirm", true);
            CloseToTray = ini.Get<bool>("Main", "CloseToTray", true);
            ShowedListTip = ini.Get<bool>("Main", "ShowedListTip", false);
            ShowedRecordTip = ini.Get<bool>("Main", "ShowedRecordTip", false);

            FloatOpacity = ini.Get("Main", "FloatOpacity", "");
            ShowedSelRegionTip = ini.Get<bool>("Main", "ShowedSelRegionTip", false);
            ShowRegionCursorAlways = ini.Get<bool>("Main", "ShowRegionCursorAlways", false);

            DetailedTrialTip = ini.Get<bool>("Main", "DetailedTrialTip", false);
            DisableLang = ini.Get<bool>("Main", "DisableLang", false);

            DeleteFromDisk = ini.Get<bool>("Main", "DeleteFromDisk", false);

            GameModeNomoreWaring = ini.Get<bool>("Main", "GameModeNomoreWaring", false);
            
            IsGenerateTampData = ini.Get<bool>("Main", "IsGenerateTampData", true);

            EnoughSpaceTipShow = ini.Get<bool>("Main", "EnoughSpaceTipShow", true);

            AutoDump = ini.Get<int>("Main", "AutoDump", 1);

            ShowEditorMask = ini.Get<bool>("Main", "ShowEditorMask", false);

            IsEditVisibility = ini.Get<bool>("Main", "IsEditVisibility", false);

            ShowUploadMask = ini.Get<bool>("Main", "ShowUploadMask", true);

            ShowRecZoomTip = ini.Get<bool>("Main", "ShowRecZoomTip", true);

            // Assigning here runs ProgramRunHelper.setTaskAutoRun with the stored value on every
            // load.
            RunAsAdminAlways = ini.Get<bool>("Main", "RunAsAdminAlways", false);

            DiffUnBuy = ini.Get<bool>("Main", "DiffUnBuy", false);

            VIPLeftTipTime = ini.Get("Main", "VIPLeftTipTime", "");
            
            ShowSpotLightTip = ini.Get<bool>("Main", "ShowSpotLightTip", true);
            ShowSpotLightTip2 = ini.Get<bool>("Main", "ShowSpotLightTip2", true);
            LastVipRemindTime = ini.Get("Main", "LastVipRemindTime", "");
            ShouldCrashReport = ini.Get<bool>("Main", "ShouldCrashReport", true);

            Font = ini.Get("Main", "Font", "");
            // Falls back to true on a first run; SaveConfig always writes false, so after one save
            // this reads false.
            FirstSetUp = ini.Get("Main", "FirstSetUp", true);
            DealedComputerInfo = ini.Get<bool>("Main", "DealedComputerInfo", false);
            ShowFileLarge = ini.Get<bool>("Main", "ShowFileLarge", true);
            FirstGameModel = ini.Get<bool>("Main", "FirstGameModel", true);

            LastPopPromoteId = ini.Get("Main", "LastPopPromoteId", "0");
            // Loaded with the other Main keys; GetMainWindowHandle re-reads the same key from the
            // file instead of using this cached copy.
            MainWindowHandle = ini.Get<int>("Main", "MainWindowHandle", 0);
            IsMandCnRegion = ini.Get<bool>("Main", "IsMandCnRegion", false);

            #region 快捷键设置项
            // Keys in this section drop the Hotkey prefix of the property names.
            HotkeyEnabled = ini.Get<bool>("HotKey", "Enabled", true);
            HotkeyErrorTip = ini.Get<bool>("HotKey", "ErrorTip", true);
            HotkeyRecStartStop = ini.Get("HotKey", "RecStartStop", DefaultHotkeyRecStartStop);
            HotkeyRecPauseResume = ini.Get("HotKey", "RecPauseResume", DefaultHotkeyRecPauseResume);
            HotkeyRecCustomRegion = ini.Get("HotKey", "RecCustomRegion", DefaultHotkeyRecCustomRegion);
            HotkeyScreenshot = ini.Get("HotKey", "Screenshot", DefaultHotkeyScreenshot);
            HotkeyRecEdit = ini.Get("HotKey", "RecEdit", DefaultHotkeyRecEdit);
            HotkeyRecZoom = ini.Get("HotKey", "RecZoom", DefaultHotkeyRecZoom);
            HotkeyRecZoomFrozen = ini.Get("HotKey", "RecZoomFrozen", DefaultHotKeyRecZoomFrozen);
            HotkeyHook = ini.Get<bool>("HotKey", "Hook", false);
            HotkeySpotLight = ini.Get("HotKey", "SpotLight", DefaultHotkeySpotLight);
            HotkeyWebcam = ini.Get("HotKey", "Webcam", DefaultHotkeyWebCam);
            HotKeyConflictTip = ini.Get<bool>("HotKey", "HotKeyConflictTip", false);
            HotkeyTeleprompterPlay = ini.Get("HotKey", "TeleprompterPlay", DefaultHotkeyTeleprompterPlay);
            #endregion
            #region 编辑设置项
            EditThinLineWidth = ini.Get<int>("Edit", "ThinLineWidth", 5);
            EditMiddleLineWidth = ini.Get<int>("Edit", "MiddleLineWidth", 8);
            EditThickLineWidth = ini.Get<int>("Edit", "ThickLineWidth", 12);
            EditHightlightBrushWidth = ini.Get<int>("Edit", "HighlightBrushWidth", 12);
            // Calls the non-generic-looking Get, with T inferred as int from the default 500.
            EditSeekAccuracy = ini.Get("Edit", "SeekAccuracy", 500);
            #endregion
            #region 输出设置项
            // DecodeDirString returns null for an empty key, an undecodable value or a folder that
            // no longer exists, and the ?? then substitutes the default output directory.
            OutputSaveDir = DecodeDirString(ini.Get("Output", "SaveDir", "")) ?? FileDirectoryHelper.DefaultOutputDirectory;
            // The ?. makes a null result stay null instead of throwing; otherwise "MP4" becomes
            // "mp4".
            OutputVideoFileFormat = ini.Get("Output", "VideoFileFormat", "mp4")?.ToLower();
            NormalStagingFileFormat = ini.Get("Output", "NormalStagingFileFormat", "mp4")?.ToLower();
            GameStagingFileFormat = ini.Get("Output", "GameStagingFileFormat", "mp4")?.ToLower();

            OutputAudioFileFormat = ini.Get("Output", "AudioFileFormat", "mp3")?.ToLower();
            OutputScreenshotFormat = ini.Get("Output", "ScreenshotFormat", "jpg")?.ToLower();
            OutputVideoCodecs = ini.Get("Output", "VideoCodecs", "");
            OutputOpenWithEditor = ini.Get<bool>("Output", "OpenWithEditor", false);
            ExportSaveDir = DecodeDirString(ini.Get("Output", "ExportSaveDir", "")) ?? FileDirectoryHelper.DefaultOutputDirectory;
            #endregion
            #region 截图设置项
            ScreenshotHideUI = ini.Get<bool>("Screenshot", "HideUI", true);
            ScreenshotConfirmUpload = ini.Get<bool>("Screenshot", "ConfirmUpload", true);
            ScreenshotLockedRatio = ini.Get<bool>("Screenshot", "LockedRatio", false);
            #endregion
            #region 录制设置项

            RecAsycInit = ini.Get<bool>("Recording", "AsycInit", false);
            RecHideUI = ini.Get<bool>("Recording", "HideUI", true);
            RecShowHotkeyReminder = ini.Get<bool>("Recording", "ShowHotkeyReminder", true);
            RecShowCountdown = ini.Get<bool>("Recording", "ShowCountdown", true);
            RecBeepOnStartStop = ini.Get<bool>("Recording", "BeepOnStartStop", false);
            RecShowBoundary = ini.Get<bool>("Recording", "ShowBoundary", true);
            // Goes through the clamping setter, so a stored 5000 loads as 1000.
            RecBoundShowDelay = ini.Get<int>("Recording", "BoundShowDelay", 50);
            RecIncludeMouse = ini.Get<bool>("Recording", "IncludeMouse", true);
            RecAnimateButtonEnabled = ini.Get<bool>("Recording", "AnimateButtonEnabled", false);
            // Colors are read through the generic Get; their text format is handled by the Ini
            // class.
            RecAnimateLeftColor = ini.Get<Color>("Recording", "AnimateLeftColor", DefaultMouseAnimateColorLeft);
            RecAnimateRightColor = ini.Get<Color>("Recording", "AnimateRightColor", DefaultMouseAnimateColorRight);
            RecAnimateClickEnabled = ini.Get<bool>("Recording", "AnimateClickEnabled", true);
            // The fallback has alpha 0, a fully transparent color.
            RecAnimateCustomColor = ini.Get<Color>("Recording", "AnimateCustomColor", Color.FromArgb(0, 0, 0, 0));
            RecAnimateDuration = ini.Get<int>("Recording", "AnimateDuration", 800);

            RecCountDown = ini.Get<int>("Recording", "CountDown", 3);

            RecHotspotEnabled = ini.Get<bool>("Recording", "HotspotEnabled", false);
            RecHotspotColor = ini.Get<Color>("Recording", "HotspotColor", DefaultMouseSpotColor);
            RecHotspotSize = ini.Get<int>("Recording", "HotspotSize", 50);
            RecHotspotOpacity = ini.Get<float>("Recording", "HotspotOpacity", 0.7f);
            RecAnimationRadius = ini.Get<int>("Recording", "AnimationRadius", 22);
            RecAnimationOpacity = ini.Get<float>("Recording", "AnimationOpacity", 0.5f);
            RecHotspotCustomColor = ini.Get<Color>("Recording", "HotspotCustomColor", Color.FromArgb(0, 0, 0, 0));

            RecDisableScreenSaver = ini.Get<bool>("Recording", "DisableScreenSaver", true);
            RecHideDesktopIcons = ini.Get<bool>("Recording", "HideDesktopIcons", false);
            RecHideSystemTaskbar = ini.Get<bool>("Recording", "HideSystemTaskbar", false);
            RecVideoBitrate = ini.Get<int>("Recording", "VideoBitrate", 0);
            RecVideoFrameRate = ini.Get<float>("Recording", "VideoFrameRate", 24f);
            NormalStagingFrameRate = ini.Get<float>("Recording", "NormalStagingFrameRate", 24f);
            GameStagingFrameRate = ini.Get<float>("Recording", "GameStagingFrameRate", 60f);
            RecAudioQuality = ini.Get("Recording", "AudioQuality", "Standard");
            RecAudioBitrate = ini.Get<int>("Recording", "AudioBitrate", 128);
            RecAudioFrequency = ini.Get<int>("Recording", "AudioFrequency", 48000);
            RecAudioInput = ini.Get("Recording", "AudioInput", "");
            RecAudioDevice = ini.Get("Recording", "AudioDevice", "");
            RecMicrophoneDevice = ini.Get("Recording", "MicrophoneDevice", "");
            CameraDevice = ini.Get("Recording", "CameraDevice", "");
            RecRecordOnStart = ini.Get<bool>("Recording", "RecordOnStart", false);
            RecEnableMoveRegion = ini.Get<bool>("Recording", "EnableMoveRegion", true);
            // Uses "Balance" as fallback, while the field initializer and ResetToDefault use an
            // empty string.
            RecPriority = ini.Get("Recording", "Priority", "Balance");
            RecHardCode = ini.Get<bool>("Recording", "HardCode", !IsVersionGreaterThanWin8);
            RecCaptureBlt = ini.Get<bool>("Recording", "CaptureBlt", false);
            RecForceHDC = ini.Get<bool>("Recording", "ForceHDC", false);
            RecForceFps = ini.Get<bool>("Recording", "ForceFps", false);
            RecAntiAliasing = ini.Get<bool>("Recording", "AntiAliasing", false);
            // The fallback combines OS version, a single screen and the derived
            // IsActivationCodePage, so the default differs between one- and multi-monitor setups,
            // for example 6.2 with two screens gives false.
            RecDXGI = ini.Get("Recording", "DXGI", IsVersionGreaterThanWin8 && IsOneScreen && !IsActivationCodePage);
            RecDisplay = ini.Get<bool>("Recording", "RecDisplay", IsWin10);
            RecMonitorProcess = ini.Get<bool>("Recording", "MonitorProcess", false);
            RecAudioNoiseReduction = ini.Get<bool>("Recording", "AudioNoiseReduction", false);
            RecAudioStronger = ini.Get<bool>("Recording", "AudioStronger", false);
            AudioCollectStronger = ini.Get<bool>("Recording", "AudioCollectStronger", false);
            RecSetTempFile = ini.Get<bool>("Recording", "SetTempFile", true);

            PreviewWebcamShape = ini.Get<int>("Recording", "PreviewWebcamShape", 0);
            IsWebcamLefRightFlip = ini.Get("Recording", "IsWebcamLefRightFlip", false);

            IsUsingEducateMode = ini.Get("Recording", "IsUsingEducateMode", false);
            IsFirstUseEducateMode = ini.Get("Recording", "IsFirstUseEducateMode", true);
            RecZoomRatio = ini.Get<float>("Recording", "ZoomRatio", 0.5f);

            RecSpotLightRatio = ini.Get<int>("Recording", "SpotLightRatio", 40);

            IsNoLongerPrompt = ini.Get("Recording", "IsNoLongerPrompt", false);
            IsModeSelectPage = ini.Get("Recording", "IsModeSelectPage", false);
            // The fallback comes from App.IsGameVersion, so a missing key picks the mode matching
            // the build.
            IsRecordGame = ini.Get("Recording", "IsRecordGame", App.IsGameVersion);
            RecordingType = ini.Get("Recording", "RecordingType", 0);
            NotSelectedDeviceNames = ini.Get("Recording", "NotSelectedDeviceNames", "");
            FirstShowAllSelect = ini.Get("Recording", "FirstShowAllSelect", true);
            // Copies the loaded flag into App.IsGame; this must follow the IsRecordGame line
            // above.
            App.IsGame = IsRecordGame;

            RecGuide = ini.Get<bool>("Recording", "RecGuide", true);
            RecGuide2 = ini.Get<bool>("Recording", "RecGuide2", true);
            RecGuide3 = ini.Get<bool>("Recording", "RecGuide3", true);
            FloatGuide = ini.Get<bool>("Recording", "FloatGuide", true);

            RecWebcamType = ini.Get("Recording", "RecWebcamType", "yuv");

            // T is inferred as int from the default 24.
            RecGameFramerate = ini.Get("Recording", "GameFramerate", 24);

            //录制帧率设置
            RecGameFramerateMode = ini.Get("Recording", "GameFramerateMode", 0);

            CameraEnabled = ini.Get("Recording", "CameraEnabled", false);
            SoundInputEnabled = ini.Get("Recording", "SoundInputEnabled", true);
            SoundOutputEnabled = ini.Get("Recording", "SoundOutputEnabled", true);
            #endregion
            #region 上传设置项
            UploadOpenWeb = ini.Get<bool>("Upload", "OpenWeb", true);
            UploadShowVideoInfo = ini.Get<bool>("Upload", "ShowVideoInfo", true);
            UploadFtpUrl = ini.Get("Upload", "FtpUrl", "");
            UploadFtpPort = ini.Get("Upload", "FtpPort", "21");
            UploadFtpUserName = ini.Get("Upload", "FtpUserName", "anonymous");
            // Decrypted before it reaches the property, so UploadFtpPassword holds plain text in
            // memory.
            UploadFtpPassword = CryptoString.Decrypt(ini.Get("Upload", "FtpPassword", ""));
            UploadFtpRemoteDir = ini.Get("Upload", "FtpRemoteDir", "");
            UploadFirst = ini.Get<bool>("Upload", "UploadFirst", true);
            #endregion
            #region 自动停止设置项
            // Auto-stop settings sit in their own AutoStop section with shortened key names such
            // as StopTime and FileSize.
            AutoStopRecord = ini.Get<int>("AutoStop", "AutoStopValue", 0);
            IsAutoStopEverytime = ini.Get<bool>("AutoStop", "IsAutoStopEverytime", false); 
            AutoStopTime = ini.Get<int>("AutoStop", "StopTime", 0);
            AutoStopFileSize = ini.Get<int>("AutoStop", "FileSize", 10);
            AutoStopCompleteOption = ini.Get<int>("AutoStop", "CompleteOption", 0);
            #endregion
            #region 自动文件分割录制
            // AutoCut/AutoCutValue yields the int stored in AutoCutRecord; 0 corresponds to
            // AutoCutRecordOption.None.
            AutoCutRecord = ini.Get<int>("AutoCut", "AutoCutValue", 0);
            IsAutoCutEverytime = ini.Get<bool>("AutoCut", "IsAutoCutEverytime", false);
            AutoCutTime = ini.Get<int>("AutoCut", "CutTime", 0);
            AutoCutFileSize = ini.Get<int>("AutoCut", "CutFileSize", 0);
            #endregion
            #region 水印设置项
            // All WaterMark keys match their property names, so this block mirrors SaveConfig key
            // for key.
            WaterMarkDefaultRecord = ini.Get<int>("WaterMark", "WaterMarkDefaultRecord", 0);
            WaterMarkText = ini.Get("WaterMark", "WaterMarkText", "");
            WaterMarkPath = ini.Get("WaterMark", "WaterMarkPath", "");
            WaterMarkHistoryArea = ini.Get("WaterMark", "WaterMarkHistoryArea", "");
            WaterMarkTextPath = ini.Get("WaterMark", "WaterMarkTextPath", "");
            WaterMarkTextHistoryArea = ini.Get("WaterMark", "WaterMarkTextHistoryArea", "");
            #endregion
            #region 按键操作
            // The section name Keybord must match the one SaveConfig writes.
            ShowModiferKeys = ini.Get("Keybord", "ShowModiferKeys", true);
            ShowNormalKeys = ini.Get("Keybord", "ShowNormalKeys", false);
            ShowTime = ini.Get("Keybord", "ShowTime", 2);
            OpenShowKeys = ini.Get("Keybord", "OpenShowKeys", false);
            FirstOpenShowKeys = ini.Get("Keybord", "FirstOpenShowKeys", true);
            #endregion
        }

        /// <summary>
        /// 保存配置
        /// </summary>
        public static void SaveConfig()
        {
            // Raised before the Ini is opened, so handlers can put values back into these
            // properties and have them included in this save.
            BeforeSaving();
            // A new Ini on the same file as LoadConfig; values are written one key at a time.
            Ini ini = new Ini(FileConfig);

            ini.Write("Main", "Language", Language);
            ini.Write("Main", "HideFloatWhenRec", HideFloatWhenRec);
            ini.Write("Main", "HideFloatWhenMinimize", HideFloatWhenMinimize);
            ini.Write("Main", "ExitConfirm", ExitConfirm);
            ini.Write("Main", "CloseToTray", CloseToTray);
            ini.Write("Main", "ShowedListTip", ShowedListTip);
            ini.Write("Main", "ShowedRecordTip", ShowedRecordTip);
            ini.Write("Main", "FloatOpacity", FloatOpacity);
            ini.Write("Main", "ShowedSelRegionTip", ShowedSelRegionTip);
            
            ini.Write("Main", "DeleteFromDisk", DeleteFromDisk);

            ini.Write("Main", "GameModeNomoreWaring", GameModeNomoreWaring);

            ini.Write("Main", "IsGenerateTampData", IsGenerateTampData);

            ini.Write("Main", "EnoughSpaceTipShow", EnoughSpaceTipShow);

            ini.Write("Main", "AutoDump", AutoDump);

            ini.Write("Main", "ShowEditorMask", ShowEditorMask);

            ini.Write("Main", "IsEditVisibility", IsEditVisibility);

            ini.Write("Main", "ShowUploadMask", ShowUploadMask);

            ini.Write("Main", "ShowRecZoomTip", ShowRecZoomTip);

            ini.Write("Main", "RunAsAdminAlways", RunAsAdminAlways);

            ini.Write("Main", "VIPLeftTipTime", VIPLeftTipTime);
            ini.Write("Main", "ShowSpotLightTip", ShowSpotLightTip);
            ini.Write("Main", "ShowSpotLightTip2", ShowSpotLightTip2);
            // Not a stored setting: each save recomputes the fingerprint from HardwareInfo and
            // writes it under Main/UniqueId.
            ini.Write("Main", "UniqueId", HardwareInfo.FingerPrint());
            ini.Write("Main", "LastVipRemindTime", LastVipRemindTime);
            ini.Write("Main", "ShouldCrashReport", ShouldCrashReport);

            ini.Write("Main", "Font", Font);
            // Always writes false regardless of FirstSetUp, marking the first run as done once any
            // save happens.
            ini.Write("Main", "FirstSetUp", false);
            ini.Write("Main", "IsRunning", IsRunning);
            ini.Write("Main", "DealedComputerInfo", DealedComputerInfo);
            ini.Write("Main", "ShowFileLarge", ShowFileLarge);
            ini.Write("Main", "FirstGameModel", FirstGameModel);
            ini.Write("Main", "LastPopPromoteId", LastPopPromoteId);
            ini.Write("Main", "IsMandCnRegion", IsMandCnRegion);

            // Wrapped in its own try so an exception from RegisterMgr only skips the Extra/IsVIP
            // key, not the rest of the save.
            try
            {
                // Writes 1 or 0 rather than a bool.
                ini.Write("Extra", "IsVIP", RegisterMgr.IsRegistered ? 1 : 0);
            }
            catch { }

            #region 快捷键设置项
            ini.Write("HotKey", "Enabled", HotkeyEnabled);
            ini.Write("HotKey", "ErrorTip", HotkeyErrorTip);
            ini.Write("HotKey", "RecStartStop", HotkeyRecStartStop);
            ini.Write("HotKey", "RecPauseResume", HotkeyRecPauseResume);
            ini.Write("HotKey", "RecCustomRegion", HotkeyRecCustomRegion);
            ini.Write("HotKey", "Screenshot", HotkeyScreenshot);
            ini.Write("HotKey", "RecEdit", HotkeyRecEdit);
            ini.Write("HotKey", "RecZoom", HotkeyRecZoom);
            ini.Write("HotKey", "RecZoomFrozen", HotkeyRecZoomFrozen);
            ini.Write("HotKey", "Hook", HotkeyHook);
            ini.Write("HotKey", "SpotLight", HotkeySpotLight);
            ini.Write("HotKey", "Webcam", HotkeyWebcam);
            ini.Write("HotKey", "HotKeyConflictTip", HotKeyConflictTip);
            ini.Write("HotKey", "TeleprompterPlay", HotkeyTeleprompterPlay);
            #endregion
            #region 输出设置项
            // The save folders are written Base64-encoded; DecodeDirString in LoadConfig reverses
            // this and also accepts a plain existing path.
            ini.Write("Output", "SaveDir", Base64.Encode(OutputSaveDir));
            ini.Write("Output", "VideoFileFormat", OutputVideoFileFormat);
            ini.Write("Output", "NormalStagingFileFormat", NormalStagingFileFormat);
            ini.Write("Output", "GameStagingFileFormat", GameStagingFileFormat);
            ini.Write("Output", "AudioFileFormat", OutputAudioFileFormat);
            ini.Write("Output", "ScreenshotFormat", OutputScreenshotFormat);
            ini.Write("Output", "VideoCodecs", OutputVideoCodecs);
            ini.Write("Output", "OpenWithEditor", OutputOpenWithEditor);
            ini.Write("Output", "ExportSaveDir", Base64.Encode(ExportSaveDir));
            #endregion
            #region 截图设置项
            ini.Write("Screenshot", "HideUI", ScreenshotHideUI);
            ini.Write("Screenshot", "ConfirmUpload", ScreenshotConfirmUpload);
            ini.Write("Screenshot", "LockedRatio", ScreenshotLockedRatio);
            #endregion
            #region 录制设置项
            ini.Write("Recording", "HideUI", RecHideUI);
            ini.Write("Recording", "ShowHotkeyReminder", RecShowHotkeyReminder);
            ini.Write("Recording", "ShowCountdown", RecShowCountdown);
            ini.Write("Recording", "BeepOnStartStop", RecBeepOnStartStop);
            ini.Write("Recording", "ShowBoundary", RecShowBoundary);
            ini.Write("Recording", "IncludeMouse", RecIncludeMouse);
            ini.Write("Recording", "AnimateButtonEnabled", RecAnimateButtonEnabled);
            // Colors are passed to Write as Color values; conversion to text is left to the Ini
            // class.
            ini.Write("Recording", "AnimateLeftColor", RecAnimateLeftColor);
            ini.Write("Recording", "AnimateRightColor", RecAnimateRightColor);
            ini.Write("Recording", "AnimateClickEnabled", RecAnimateClickEnabled);
            ini.Write("Recording", "AnimateCustomColor", RecAnimateCustomColor);
            ini.Write("Recording", "AnimateDuration", RecAnimateDuration);

            ini.Write("Recording", "CountDown", RecCountDown);

            ini.Write("Recording", "HotspotEnabled", RecHotspotEnabled);
            ini.Write("Recording", "HotspotColor", RecHotspotColor);
            ini.Write("Recording", "HotspotSize", RecHotspotSize);
            ini.Write("Recording", "HotspotOpacity", RecHotspotOpacity);
            ini.Write("Recording", "AnimationRadius", RecAnimationRadius);
            ini.Write("Recording", "AnimationOpacity", RecAnimationOpacity);
            ini.Write("Recording", "HotspotCustomColor", RecHotspotCustomColor);

            ini.Write("Recording", "DisableScreenSaver", RecDisableScreenSaver);
            ini.Write("Recording", "HideDesktopIcons", RecHideDesktopIcons);
            ini.Write("Recording", "HideSystemTaskbar", RecHideSystemTaskbar);
            ini.Write("Recording", "VideoBitrate", RecVideoBitrate);
            ini.Write("Recording", "VideoFrameRate", RecVideoFrameRate);
            ini.Write("Recording", "NormalStagingFrameRate", NormalStagingFrameRate);
            ini.Write("Recording", "GameStagingFrameRate", GameStagingFrameRate);
            ini.Write("Recording", "AudioQuality", RecAudioQuality);
            ini.Write("Recording", "AudioBitrate", RecAudioBitrate);
            ini.Write("Recording", "AudioFrequency", RecAudioFrequency);
            ini.Write("Recording", "AudioInput", RecAudioInput);
            ini.Write("Recording", "AudioDevice", RecAudioDevice);
            ini.Write("Recording", "MicrophoneDevice", RecMicrophoneDevice);
            ini.Write("Recording", "CameraDevice", CameraDevice);
            ini.Write("Recording", "RecordOnStart", RecRecordOnStart);
            ini.Write("Recording", "EnableMoveRegion", RecEnableMoveRegion);
            ini.Write("Recording", "Priority", RecPriority);
            ini.Write("Recording", "HardCode", RecHardCode);
            ini.Write("Recording", "CaptureBlt", RecCaptureBlt);
            ini.Write("Recording", "ForceHDC", RecForceHDC);
            ini.Write("Recording", "ForceFps", RecForceFps);
            ini.Write("Recording", "AntiAliasing", RecAntiAliasing);
            ini.Write("Recording", "DXGI", RecDXGI);
            ini.Write("Recording", "RecDisplay", RecDisplay);
            ini.Write("Recording", "MonitorProcess", RecMonitorProcess);
            ini.Write("Recording", "AudioNoiseReduction", RecAudioNoiseReduction);
            ini.Write("Recording", "AudioStronger", RecAudioStronger);
            ini.Write("Recording", "AudioCollectStronger", AudioCollectStronger);
            ini.Write("Recording", "SetTempFile", RecSetTempFile);
            ini.Write("Recording", "PreviewWebcamShape", PreviewWebcamShape);

            ini.Write("Recording", "IsUsingEducateMode", IsUsingEducateMode);
            ini.Write("Recording", "IsFirstUseEducateMode", IsFirstUseEducateMode);
            ini.Write("Recording", "IsWebcamLefRightFlip", IsWebcamLefRightFlip);

            ini.Write("Recording", "ZoomRatio", RecZoomRatio);
            ini.Write("Recording", "SpotLightRatio", RecSpotLightRatio);
            ini.Write("Recording", "IsNoLongerPrompt", IsNoLongerPrompt);
            ini.Write("Recording", "IsModeSelectPage", IsModeSelectPage);

            ini.Write("Recording", "RecordingType", RecordingType);
            ini.Write("Recording", "NotSelectedDeviceNames", NotSelectedDeviceNames);
            ini.Write("Recording", "FirstShowAllSelect", FirstShowAllSelect);
            ini.Write("Recording", "IsRecordGame", IsRecordGame);

            ini.Write("Recording", "RecGuide", RecGuide);
            ini.Write("Recording", "RecGuide2", RecGuide2);
            ini.Write("Recording", "RecGuide3", RecGuide3);
            ini.Write("Recording", "FloatGuide", FloatGuide);

            ini.Write("Recording", "RecWebcamType", RecWebcamType);
            ini.Write("Recording", "GameFramerate", RecGameFramerate);
            //录制帧率设置
            ini.Write("Recording", "GameFramerateMode", RecGameFramerateMode);
            ini.Write("Recording", "CameraEnabled", CameraEnabled);
            ini.Write("Recording", "SoundInputEnabled", SoundInputEnabled);
            ini.Write("Recording", "SoundOutputEnabled", SoundOutputEnabled);
            #endregion
            #region 上传设置项
            ini.Write("Upload", "OpenWeb", UploadOpenWeb);
            ini.Write("Upload", "ShowVideoInfo", UploadShowVideoInfo);
            ini.Write("Upload", "FtpUrl", UploadFtpUrl);
            ini.Write("Upload", "FtpPort", UploadFtpPort);
            ini.Write("Upload", "FtpUserName", UploadFtpUserName);
            // Encrypted with CryptoString before writing, matching the Decrypt call in LoadConfig.
            ini.Write("Upload", "FtpPassword", CryptoString.Enctrypt(UploadFtpPassword));
            ini.Write("Upload", "FtpRemoteDir", UploadFtpRemoteDir);
            ini.Write("Upload", "UploadFirst", UploadFirst);
            #endregion
            #region 自动停止设置项
            // Keys here must match the AutoStop keys read in LoadConfig, for example StopTime for
            // AutoStopTime.
            ini.Write("AutoStop", "AutoStopValue", AutoStopRecord);
            ini.Write("AutoStop", "IsAutoStopEverytime", IsAutoStopEverytime);
            ini.Write("AutoStop", "StopTime", AutoStopTime);
            ini.Write("AutoStop", "FileSize", AutoStopFileSize);
            ini.Write("AutoStop", "CompleteOption", AutoStopCompleteOption);
            #endregion
            #region 自动文件分割录制
            ini.Write("AutoCut", "AutoCutValue", AutoCutRecord);
            ini.Write("AutoCut", "IsAutoCutEverytime", IsAutoCutEverytime);
            ini.Write("AutoCut", "CutTime", AutoCutTime);
            ini.Write("AutoCut", "CutFileSize", AutoCutFileSize);
            #endregion
            #region 水印设置项
            ini.Write("WaterMark", "WaterMarkDefaultRecord", WaterMarkDefaultRecord);
            ini.Write("WaterMark", "WaterMarkText", WaterMarkText);
            ini.Write("WaterMark", "WaterMarkPath", WaterMarkPath);
            ini.Write("WaterMark", "WaterMarkHistoryArea", WaterMarkHistoryArea);
            ini.Write("WaterMark", "WaterMarkTextPath", WaterMarkTextPath);
            ini.Write("WaterMark", "WaterMarkTextHistoryArea", WaterMarkTextHistoryArea);
            #endregion
            #region 按键操作
            // The Keybord section closes the save; the key names match those read in LoadConfig.
            ini.Write("Keybord", "ShowModiferKeys", ShowModiferKeys);
            ini.Write("Keybord", "ShowNormalKeys", ShowNormalKeys);
            ini.Write("Keybord", "ShowTime", ShowTime);
            ini.Write("Keybord", "OpenShowKeys", OpenShowKeys);
            ini.Write("Keybord", "FirstOpenShowKeys", FirstOpenShowKeys);
            #endregion
        }

        /// <summary>
        /// 重置为默认值
        /// </summary>
        public static void ResetToDefault()
        {
            // Changes only the values in memory and does not save; each assignment goes through
            // its setter, so changed SetValue-backed settings raise PropertyChanged. Settings such
            // as Language, watermark, FTP and auto-stop values are left as they are.
            HideFloatWhenRec = false;
            HideFloatWhenMinimize = false;
            ExitConfirm = true;
            CloseToTray = true;
            
            DeleteFromDisk = false;

            GameModeNomoreWaring = false;
            // Assigning false calls ProgramRunHelper.setTaskAutoRun(false) through the setter,
            // even when the setting was already false.
            RunAsAdminAlways = false;
            #region 快捷键设置项
            HotkeyEnabled = true;
            HotkeyErrorTip = true;
            HotkeyRecStartStop = DefaultHotkeyRecStartStop;
            HotkeyRecPauseResume = DefaultHotkeyRecPauseResume;
            HotkeyRecCustomRegion = DefaultHotkeyRecCustomRegion;
            HotkeyScreenshot = DefaultHotkeyScreenshot;
            HotkeyRecEdit = DefaultHotkeyRecEdit;
            HotkeyRecZoom = DefaultHotkeyRecZoom;
            HotkeyRecZoomFrozen = DefaultHotKeyRecZoomFrozen;
            HotkeySpotLight = DefaultHotkeySpotLight;
            HotkeyWebcam = DefaultHotkeyWebCam;
            HotkeyTeleprompterPlay = DefaultHotkeyTeleprompterPlay;
            HotkeyHook = false;
            #endregion
            #region 输出设置项
            // Resets both folders to the default output directory directly, without the
            // DecodeDirString check used on load.
            OutputSaveDir = FileDirectoryHelper.DefaultOutputDirectory;
            OutputVideoFileFormat = "mp4";
            // A chained assignment: GameStagingFileFormat is set to "mp4" first and its result is
            // assigned to NormalStagingFileFormat.
            NormalStagingFileFormat = GameStagingFileFormat = "mp4";
            OutputAudioFileFormat = "mp3";
            OutputScreenshotFormat = "jpg";
            OutputVideoCodecs = "";
            OutputOpenWithEditor = false;
            ExportSaveDir = FileDirectoryHelper.DefaultOutputDirectory;
            #endregion
            #region 截图设置项
            ScreenshotHideUI = true;
            ScreenshotConfirmUpload = true;
            #endregion
            #region 录制设置项
            RecHideUI = true;
            RecShowHotkeyReminder = true;
            RecShowCountdown = true;
            RecBeepOnStartStop = false;
            RecShowBoundary = true;
            RecIncludeMouse = true;
            
            RecAnimateButtonEnabled = false;
            RecAnimateLeftColor = DefaultMouseAnimateColorLeft;
            RecAnimateRightColor = DefaultMouseAnimateColorRight;
            RecHotspotSize = 50;
            RecAnimationRadius = 22;
            RecAnimationOpacity = 0.5f;
            RecAnimateClickEnabled = true;

            RecHotspotEnabled = false;
            RecHotspotOpacity = 0.7f;
            RecHotspotColor = DefaultMouseSpotColor;

            RecDisableScreenSaver = true;
            RecHideSystemTaskbar = false;
            RecHideDesktopIcons = false;
            RecVideoBitrate = 0;
            RecVideoFrameRate = 24f;

            NormalStagingFrameRate = 24f;
            RecRecordOnStart = false;
            RecPriority = "";
            RecEnableMoveRegion = true;
            RecHardCode = !IsVersionGreaterThanWin8;
            RecCaptureBlt = false;
            RecForceHDC = false;
            RecForceFps = false;
            RecAudioQuality = "Standard";
            RecAudioBitrate = 128;
            RecAudioFrequency = 48000;
            RecAudioNoiseReduction = false;
            RecAudioStronger = false;
            AudioCollectStronger = false;

            RecAudioDevice = "";
            RecMicrophoneDevice = "";
            RecZoomRatio = 0.5f;
            RecSpotLightRatio = 40;
            #endregion
            #region 上传设置项
            UploadOpenWeb = true;
            UploadShowVideoInfo = true;

            // AutoCutRecord returns to 0, AutoCutRecordOption.None, while the cut time and size
            // are kept.
            AutoCutRecord = 0;
            #endregion
            // The countdown is reset last, outside the region blocks, back to 3.
            RecCountDown = 3;
        }

        /// <summary>
        /// 获取主窗口句柄
        /// </summary>
        /// <returns></returns>
        public static int GetMainWindowHandle()
        {
            // Reads straight from the file rather than from the cached property, so it sees a
            // value written by SaveMainWindowHandle after LoadConfig ran.
            Ini ini = new Ini(FileConfig);
            // Also refreshes the cached MainWindowHandle; a missing key gives 0.
            MainWindowHandle = ini.Get<int>("Main", "MainWindowHandle", 0);

            return MainWindowHandle;
        }

        /// <summary>
        /// 保存主窗口句柄
        /// </summary>
        /// <param name="handle"></param>
        public static void SaveMainWindowHandle(IntPtr handle)
        {
            // Writes only these two keys, without raising BeforeSaving or touching the other
            // settings.
            Ini ini = new Ini(FileConfig);
            // The handle is stored as a 32-bit int through an explicit IntPtr-to-int conversion.
            ini.Write("Main", "MainWindowHandle", (int)handle);
            // Persists the region flag along with the handle, so it is stored even when SaveConfig
            // is not called.
            ini.Write("Main", "IsMandCnRegion", IsMandCnRegion);
        }
        #endregion
        #region  辅助方法

        /// <summary>
        /// 设置某个属性的值
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="field"></param>
        /// <param name="value"></param>
        private static void SetValue<T>(ref T field, T value, string propertyName)
        {
            // EqualityComparer<T>.Default gives value equality for the types used here: strings
            // compare ordinally ("MP4" and "mp4" differ), floats exactly, and Color by its struct
            // equality. Assigning an equal value does nothing, not even a notification.
            if (!EqualityComparer<T>.Default.Equals(field, value))
            {
                field = value;
                // Raised only after the field is updated, so a handler reading the property sees
                // the new value; the sender is null because the class is static.
                PropertyChanged(null, new PropertyChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// Turns a stored directory string into an existing folder path, or null when that is not
        /// possible; LoadConfig replaces null with the default output directory.
        /// </summary>
        private static string DecodeDirString(string str)
        {
            try
            {
                // An empty or null string skips both checks and yields null.
                if (!string.IsNullOrEmpty(str))
                {

                    // A value that already names an existing folder is returned as is, so plain
                    // paths in the file load without decoding.
                    if (Directory.Exists(str)) return str;

                    // Otherwise the string is treated as Base64, as SaveConfig writes it; a
                    // malformed value throws and the catch turns that into null.
                    string decodeString = Base64.Decode(str, false);
                    // The decoded path is accepted only if the folder still exists, so a saved
                    // folder that has since been deleted yields null and the default is used.
                    return Directory.Exists(decodeString) ? decodeString : null;
                }
            }
            catch { }
            // Reached for empty input and for any exception during the existence checks or
            // decoding.
            return null;
        }
        #endregion
        #endregion
    }
}
