/*
 * Holds the screen recorder's settings as static fields with built-in defaults and exposes each
 * through a static property whose setter stores the value and raises the shared PropertyChanged
 * event when it differs from the current one. LoadConfig reads settings from an INI file in the
 * user's application-data folder and assigns them through these setters, so subscribers are told
 * about each value that actually changes. SaveConfig writes values back under the same section and
 * key names. Both first point the static Ini.IniFilePath at FileConfig before any Get or Write
 * call.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.ComponentModel;

namespace Zenvitor.Utils.ScreenRecorder
{
    /// <summary>
    /// 录屏相关配置保存
    /// </summary>
    public static class RecorderConfig
    {
        #region 配置文件地址
        /// <summary>
        /// The empty delegate lets setters invoke the event without a null check even when nobody
        /// has subscribed; every call passes null as sender, so handlers must tell settings apart
        /// by PropertyName.
        /// </summary>
        public static event PropertyChangedEventHandler PropertyChanged = delegate { };

        /// <summary>
        /// Computed once when the class is first used, as
        /// ApplicationData\CompanyName\ProductName\RecConfig.ini, with company and product names
        /// taken from the WinForms Application assembly attributes; Path.Combine only builds the
        /// string and nothing in this class creates the folders.
        /// </summary>
        public static readonly string FileConfig = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
            Application.CompanyName, Application.ProductName, "RecConfig.ini");
        #endregion
        #region 编辑配置
        /// <summary>
        /// 细线宽度
        /// </summary>
        private static int editThinLineWidth = 2;

        /// <summary>
        /// Like most properties below, the getter returns the static field and the setter assigns
        /// it and raises PropertyChanged with the property's name only when the new value differs,
        /// so repeating the same value stays silent.
        /// </summary>
        public static int EditThinLineWidth
        {
            get
            {
                // The field is the only storage, so reading a setting never touches the INI file.
                return RecorderConfig.editThinLineWidth;
            }
            set
            {
                // There is no range check: 0 or a negative width is stored and announced like any
                // other value.
                if (RecorderConfig.editThinLineWidth != value)
                {
                    // The field is updated before the event fires, so a handler reading
                    // EditThinLineWidth already sees the new value.
                    RecorderConfig.editThinLineWidth = value;
                    // The string must match the property name exactly, since it is the only thing
                    // that tells listeners which setting changed.
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("EditThinLineWidth"));
                }
            }
        }
        /// <summary>
        /// 中线宽度
        /// </summary>
        private static int editMiddleLineWidth = 5;

        public static int EditMiddleLineWidth
        {
            get
            {
                return RecorderConfig.editMiddleLineWidth;
            }
            set
            {
                if (RecorderConfig.editMiddleLineWidth != value)
                {
                    RecorderConfig.editMiddleLineWidth = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("EditMiddleLineWidth"));
                }
            }
        }
        /// <summary>
        /// 粗线宽度
        /// </summary>
        private static int editThickLineWidth = 8;

        /// <summary>
        /// Nothing keeps thin 2, middle 5 and thick 8 in ascending order; a caller may set thin
        /// above thick.
        /// </summary>
        public static int EditThickLineWidth
        {
            get
            {
                return RecorderConfig.editThickLineWidth;
            }
            set
            {
                if (RecorderConfig.editThickLineWidth != value)
                {
                    RecorderConfig.editThickLineWidth = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("EditThickLineWidth"));
                }
            }
        }
        /// <summary>
        /// 高亮宽度
        /// </summary>
        private static int editHightlightBrushWidth = 12;

        public static int EditHightlightBrushWidth
        {
            get
            {
                return RecorderConfig.editHightlightBrushWidth;
            }
            set
            {
                if (RecorderConfig.editHightlightBrushWidth != value)
                {
                    RecorderConfig.editHightlightBrushWidth = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("EditHightlightBrushWidth"));
                }
            }
        }
        #endregion

        #region 输出文件配置
        /// <summary>
        /// Starts empty; after LoadConfig it holds the stored directory or
        /// FileDirectoryProcessor.DefaultOutputDirectory instead.
        /// </summary>
        private static string outputAutoSaveDir = "";

        /// <summary>
        /// 自动保存到的目录
        /// </summary>
        public static string OutputAutoSaveDir
        {
            get
            {
                return RecorderConfig.outputAutoSaveDir;
            }
            set
            {
                // String != compares ordinally and case-sensitively, so "C:\Rec" and "c:\rec"
                // count as a change and raise the event although Windows treats them as the same
                // folder.
                if (RecorderConfig.outputAutoSaveDir != value)
                {
                    // Stored without checking that the directory exists or creating it.
                    RecorderConfig.outputAutoSaveDir = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("OutputAutoSaveDir"));
                }
            }
        }

        /// <summary>
        /// 默认的视频格式， "WMV", "MOV", "AVI", "Flash", "MP4"
        /// </summary>
        private static string outputVideoFileFormat = "MP4";

        /// <summary>
        /// The format is plain text, not checked against the listed formats, and the case-sensitive
        /// comparison reports "mp4" replacing "MP4" as a change.
        /// </summary>
        public static string OutputVideoFileFormat
        {
            get
            {
                return RecorderConfig.outputVideoFileFormat;
            }
            set
            {
                if (RecorderConfig.outputVideoFileFormat != value)
                {
                    RecorderConfig.outputVideoFileFormat = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("OutputVideoFileFormat"));
                }
            }
        }
        #endregion

        #region 录屏相关设置
        /// <summary>
        /// 录制屏幕时，自动隐藏本软件的界面
        /// </summary>
        private static bool recHideInterface = true;

        /// <summary>
        /// Boolean settings raise an event only on a real flip; assigning true to RecHideInterface
        /// while it is already true does nothing.
        /// </summary>
        public static bool RecHideInterface
        {
            get
            {
                return RecorderConfig.recHideInterface;
            }
            set
            {
                if (RecorderConfig.recHideInterface != value)
                {
                    RecorderConfig.recHideInterface = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecHideInterface"));
                }
            }
        }

        /// <summary>
        /// 录制屏幕时，显示快捷键提醒
        /// </summary>
        private static bool recShowHotkeyReminder = true;

        /// <summary>
        /// Reminder, countdown, boundary and toolbar flags all start true, and each is an
        /// independent boolean with its own event name.
        /// </summary>
        public static bool RecShowHotkeyReminder
        {
            get
            {
                return RecorderConfig.recShowHotkeyReminder;
            }
            set
            {
                if (RecorderConfig.recShowHotkeyReminder != value)
                {
                    RecorderConfig.recShowHotkeyReminder = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecShowHotkeyReminder"));
                }
            }
        }

        /// <summary>
        /// 录制屏幕时，显示倒计时
        /// </summary>
        private static bool recShowCountdown = true;

        public static bool RecShowCountdown
        {
            get
            {
                return RecorderConfig.recShowCountdown;
            }
            set
            {
                if (RecorderConfig.recShowCountdown != value)
                {
                    RecorderConfig.recShowCountdown = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecShowCountdown"));
                }
            }
        }

        /// <summary>
        /// 开始录制时有声音提示， 结束录制时有三下声音
        /// </summary>
        private static bool recBeepOnStartStop = false;

        public static bool RecBeepOnStartStop
        {
            get
            {
                return RecorderConfig.recBeepOnStartStop;
            }
            set
            {
                if (RecorderConfig.recBeepOnStartStop != value)
                {
                    RecorderConfig.recBeepOnStartStop = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecBeepOnStartStop"));
                }
            }
        }

        /// <summary>
        /// 录制时显示录制范围边界框
        /// </summary>
        private static bool recShowBoundary = true;

        public static bool RecShowBoundary
        {
            get
            {
                return RecorderConfig.recShowBoundary;
            }
            set
            {
                if (RecorderConfig.recShowBoundary != value)
                {
                    RecorderConfig.recShowBoundary = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecShowBoundary"));
                }
            }
        }

        /// <summary>
        /// 录制时显示录制工具栏
        /// </summary>
        private static bool recShowRecordingToolbar = true;

        /// <summary>
        /// Toolbar visibility is stored apart from RecShowBoundary, so hiding one leaves the other
        /// as it was.
        /// </summary>
        public static bool RecShowRecordingToolbar
        {
            get
            {
                return RecorderConfig.recShowRecordingToolbar;
            }
            set
            {
                if (RecorderConfig.recShowRecordingToolbar != value)
                {
                    RecorderConfig.recShowRecordingToolbar = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecShowRecordingToolbar"));
                }
            }
        }

        /// <summary>
        /// 录屏时包括鼠标指针
        /// </summary>
        private static bool recIncludeMouse = true;

        public static bool RecIncludeMouse
        {
            get
            {
                return RecorderConfig.recIncludeMouse;
            }
            set
            {
                if (RecorderConfig.recIncludeMouse != value)
                {
                    RecorderConfig.recIncludeMouse = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecIncludeMouse"));
                }
            }
        }

        /// <summary>
        /// 动画鼠标按键
        /// </summary>
        private static bool recAnimateButtonEnabled = false;

        /// <summary>
        /// Button animation starts off while click animation starts on; the two flags are
        /// independent and nothing here ties one to the other.
        /// </summary>
        public static bool RecAnimateButtonEnabled
        {
            get
            {
                return RecorderConfig.recAnimateButtonEnabled;
            }
            set
            {
                if (RecorderConfig.recAnimateButtonEnabled != value)
                {
                    RecorderConfig.recAnimateButtonEnabled = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecAnimateButtonEnabled"));
                }
            }
        }

        /// <summary>
        /// 录制时 左击鼠标‘指示鼠标’的颜色
        /// </summary>
        private static Color recAnimateLeftColor = Color.Red;

        /// <summary>
        /// Color's == compares the ARGB value together with whether the color is a named known
        /// color, so Color.Red and Color.FromArgb(255, 0, 0) count as different and assigning one
        /// over the other raises the event.
        /// </summary>
        public static Color RecAnimateLeftColor
        {
            get
            {
                return RecorderConfig.recAnimateLeftColor;
            }
            set
            {
                if (RecorderConfig.recAnimateLeftColor != value)
                {
                    RecorderConfig.recAnimateLeftColor = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecAnimateLeftColor"));
                }
            }
        }

        /// <summary>
        /// 录制时 右击鼠标‘指示鼠标’的颜色
        /// </summary>
        private static Color recAnimateRightColor = Color.Blue;

        /// <summary>
        /// Same comparison as RecAnimateLeftColor: swapping a named color for an equal-ARGB unnamed
        /// one is still reported.
        /// </summary>
        public static Color RecAnimateRightColor
        {
            get
            {
                return RecorderConfig.recAnimateRightColor;
            }
            set
            {
                if (RecorderConfig.recAnimateRightColor != value)
                {
                    RecorderConfig.recAnimateRightColor = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecAnimateRightColor"));
                }
            }
        }
        
        /// <summary>
        /// 动画显示点击
        /// </summary>
        private static bool recAnimateClickEnabled = true;

        public static bool RecAnimateClickEnabled
        {
            get
            {
                return RecorderConfig.recAnimateClickEnabled;
            }
            set
            {
                if (RecorderConfig.recAnimateClickEnabled != value)
                {
                    RecorderConfig.recAnimateClickEnabled = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecAnimateClickEnabled"));
                }
            }
        }

        /// <summary>
        /// 动画显示点击持续时间，单位毫秒
        /// </summary>
        private static int recAnimateDuration = 800;

        /// <summary>
        /// No bounds are applied, so 0 or a negative duration is stored and announced as given.
        /// </summary>
        public static int RecAnimateDuration
        {
            get
            {
                return RecorderConfig.recAnimateDuration;
            }
            set
            {
                if (RecorderConfig.recAnimateDuration != value)
                {
                    RecorderConfig.recAnimateDuration = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecAnimateDuration"));
                }
            }
        }

        /// <summary>
        /// 显示鼠标点击热点
        /// </summary>
        private static bool recHotspotEnabled = true;

        /// <summary>
        /// Hotspot flag, color and size are separate settings, each with its own event, so changing
        /// all three gives three notifications.
        /// </summary>
        public static bool RecHotspotEnabled
        {
            get
            {
                return RecorderConfig.recHotspotEnabled;
            }
            set
            {
                if (RecorderConfig.recHotspotEnabled != value)
                {
                    RecorderConfig.recHotspotEnabled = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecHotspotEnabled"));
                }
            }
        }

        /// <summary>
        /// 鼠标点击热点颜色
        /// </summary>
        private static Color recHotspotColor = Color.Yellow;

        /// <summary>
        /// Color.Yellow is a named color, so the equality rule noted for RecAnimateLeftColor
        /// applies here too.
        /// </summary>
        public static Color RecHotspotColor
        {
            get
            {
                return RecorderConfig.recHotspotColor;
            }
            set
            {
                if (RecorderConfig.recHotspotColor != value)
                {
                    RecorderConfig.recHotspotColor = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecHotspotColor"));
                }
            }
        }

        /// <summary>
        /// 鼠标点击热点大小
        /// </summary>
        private static int recHotspotSize = 20;

        /// <summary>
        /// Any int is accepted, including 0 or a negative size.
        /// </summary>
        public static int RecHotspotSize
        {
            get
            {
                return RecorderConfig.recHotspotSize;
            }
            set
            {
                if (RecorderConfig.recHotspotSize != value)
                {
                    RecorderConfig.recHotspotSize = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecHotspotSize"));
                }
            }
        }
        
        /// <summary>
        /// 阻止屏幕保护程序
        /// </summary>
        private static bool recDisableScreenSaver = true;

        public static bool RecDisableScreenSaver
        {
            get
            {
                return RecorderConfig.recDisableScreenSaver;
            }
            set
            {
                if (RecorderConfig.recDisableScreenSaver != value)
                {
                    RecorderConfig.recDisableScreenSaver = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecDisableScreenSaver"));
                }
            }
        }

        /// <summary>
        /// 隐藏桌面图标
        /// </summary>
        private static bool recHideDesktopIcons = false;

        public static bool RecHideDesktopIcons
        {
            get
            {
                return RecorderConfig.recHideDesktopIcons;
            }
            set
            {
                if (RecorderConfig.recHideDesktopIcons != value)
                {
                    RecorderConfig.recHideDesktopIcons = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecHideDesktopIcons"));
                }
            }
        }

        /// <summary>
        /// 隐藏系统任务栏
        /// </summary>
        private static bool recHideSystemTaskbar = false;

        public static bool RecHideSystemTaskbar
        {
            get
            {
                return RecorderConfig.recHideSystemTaskbar;
            }
            set
            {
                if (RecorderConfig.recHideSystemTaskbar != value)
                {
                    RecorderConfig.recHideSystemTaskbar = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecHideSystemTaskbar"));
                }
            }
        }

        /// <summary>
        /// 视频录制编解码器
        /// </summary>
        private static string recVideoCodec = "";

        /// <summary>
        /// An empty string is both the initial codec value and LoadConfig's fallback; the name is
        /// not checked against installed codecs here.
        /// </summary>
        public static string RecVideoCodec
        {
            get
            {
                return RecorderConfig.recVideoCodec;
            }
            set
            {
                if (RecorderConfig.recVideoCodec != value)
                {
                    RecorderConfig.recVideoCodec = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecVideoCodec"));
                }
            }
        }

        /// <summary>
        /// 视频比特率
        /// </summary>
        private static int recVideoBitrate = 8000;

        /// <summary>
        /// No limits are applied to the bitrate; 8000 is both the initial value and the value
        /// LoadConfig passes for VideoBitrate.
        /// </summary>
        public static int RecVideoBitrate
        {
            get
            {
                return RecorderConfig.recVideoBitrate;
            }
            set
            {
                if (RecorderConfig.recVideoBitrate != value)
                {
                    RecorderConfig.recVideoBitrate = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecVideoBitrate"));
                }
            }
        }

        /// <summary>
        /// 视频帧率
        /// </summary>
        private static float recVideoFrameRate = 24;

        /// <summary>
        /// The float is compared exactly, so values differing only by rounding, such as 24 and
        /// 24.000002f, still count as a change.
        /// </summary>
        public static float RecVideoFrameRate
        {
            get
            {
                return RecorderConfig.recVideoFrameRate;
            }
            set
            {
                if (RecorderConfig.recVideoFrameRate != value)
                {
                    RecorderConfig.recVideoFrameRate = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecVideoFrameRate"));
                }
            }
        }

        /// <summary>
        /// 启动兼容模式（Jpeg流获取图片编码）
        /// </summary>
        private static bool recCompatibleMode = true;

        public static bool RecCompatibleMode
        {
            get
            {
                return recCompatibleMode;
            }
            set
            {
            }
        }

        /// <summary>
        /// 音频质量 【低：24kbps Mono 】 【标准：48kbps Mono 】【高: 128kbps Stereo VBR（CBR 160/ABR 192）】【立体声：384kbps Stereo  320】
        /// </summary>
        private static string recAudioQuality = "Standard";

        /// <summary>
        /// "Standard" is both the initial value and the load fallback; the string is not checked
        /// against the quality levels listed above, and comparison is case-sensitive.
        /// </summary>
        public static string RecAudioQuality
        {
            get
            {
                return RecorderConfig.recAudioQuality;
            }
            set
            {
                if (RecorderConfig.recAudioQuality != value)
                {
                    RecorderConfig.recAudioQuality = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecAudioQuality"));
                }
            }
        }

        /// <summary>
        /// 音频采集设备
        /// </summary>
        private static string recAudioInput = "";

        /// <summary>
        /// The device is identified only by this string and is not verified here.
        /// </summary>
        public static string RecAudioInput
        {
            get
            {
                return RecorderConfig.recAudioInput;
            }
            set
            {
                if (RecorderConfig.recAudioInput != value)
                {
                    RecorderConfig.recAudioInput = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecAudioInput"));
                }
            }
        }

        /// <summary>
        /// 上次录制的类型
        /// </summary>
        private static int recLastRecordType = -1;

        /// <summary>
        /// Starts at -1, the same number LoadConfig passes for LastRecordType; any int is accepted.
        /// </summary>
        public static int RecLastRecordType
        {
            get
            {
                return RecorderConfig.recLastRecordType;
            }
            set
            {
                if (RecorderConfig.recLastRecordType != value)
                {
                    RecorderConfig.recLastRecordType = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecLastRecordType"));
                }
            }
        }

        /// <summary>
        /// 上次录制的区域
        /// </summary>
        private static string recLastRecordRegion = "";

        /// <summary>
        /// The region is kept as an opaque string; this class neither parses nor checks its format.
        /// </summary>
        public static string RecLastRecordRegion {
            get
            {
                return RecorderConfig.recLastRecordRegion;
            }
            set
            {
                if (RecorderConfig.recLastRecordRegion != value)
                {
                    RecorderConfig.recLastRecordRegion = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecLastRecordRegion"));
                }
            }
        }

        /// <summary>
        /// 上次录制的音频格式：只有音频录制时才会用到
        /// </summary>
        private static string recLastRecordAudioFormat = "";

        public static string RecLastRecordAudioFormat
        {
            get
            {
                return RecorderConfig.recLastRecordAudioFormat;
            }
            set
            {
                if (RecorderConfig.recLastRecordAudioFormat != value)
                {
                    RecorderConfig.recLastRecordAudioFormat = value;
                    RecorderConfig.PropertyChanged(null, new PropertyChangedEventArgs("RecLastRecordAudioFormat"));
                }
            }
        }

        /// <summary>
        /// 录制完成后删除录制的临时文件
        /// </summary>
        private static bool recDeleteTempFile = true;

        public static bool RecDeleteTempFile
        {
            get
            {
                return recDeleteTempFile;
            }
            set
            {
                if (recDeleteTempFile != value)
                {
                    recDeleteTempFile = value;
                    PropertyChanged(null, new PropertyChangedEventArgs("RecDeleteTempFile"));
                }
            }
        }

        private static bool recTempInOutputDir = false;

        /// <summary>
        /// 录制产生的音视频临时文件存储目录 在输出目录下
        /// </summary>
        public static bool RecTempInOutputDir
        {
            get
            {
                return recTempInOutputDir;
            }
            set
            {
                if (recTempInOutputDir != value)
                {
                    recTempInOutputDir = value;
                    PropertyChanged(null, new PropertyChangedEventArgs("RecTempInOutputDir"));
                }
            }
        }

        /// <summary>
        /// 录制产生的音视频文件存储目录
        /// </summary>
        private static string outputTempDir = "";

        /// <summary>
        /// Holds whatever LoadConfig assigned, including the RecordEnv.DefaultTempDir fallback; it
        /// is empty only before a load or when a caller sets it so.
        /// </summary>
        public static string OutputTempDir
        {
            get
            {
                return outputTempDir;
            }
            set
            {
                if (outputTempDir != value)
                {
                    outputTempDir = value;
                    PropertyChanged(null, new PropertyChangedEventArgs("OutputTempDir"));
                }
            }
        }

        /// <summary>
        /// 能移动录屏框位置
        /// </summary>
        private static bool recEnableMoveRegion = true;

        public static bool RecEnableMoveRegion
        {
            get
            {
                return recEnableMoveRegion;
            }
            set
            {
                if (recEnableMoveRegion != value)
                {
                    recEnableMoveRegion = value;
                    PropertyChanged(null, new PropertyChangedEventArgs("RecEnableMoveRegion"));
                }
            }
        }

        /// <summary>
        /// 录制优先级
        /// </summary>
        private static string recPriority = "";

        public static string RecPriority
        {
            get
            {
                return recPriority;
            }
            set
            {
                if (recPriority != value)
                {
                    recPriority = value;
                    PropertyChanged(null, new PropertyChangedEventArgs("RecPriority"));
                }
            }
        }

        /// <summary>
        /// 兼容模式的编码器
        /// </summary>
        private static string recAccessibleModeCodec = "";

        /// <summary>
        /// Null can be assigned to this and the other string settings, and null != "" makes that a
        /// change that raises the event.
        /// </summary>
        public static string RecAccessibleModeCodec
        {
            get
            {
                return recAccessibleModeCodec;
            }
            set
            {
                if (recAccessibleModeCodec != value)
                {
                    recAccessibleModeCodec = value;
                    PropertyChanged(null, new PropertyChangedEventArgs("RecAccessibleModeCodec"));
                }
            }
        }

        private static bool recEditQuick = false;
        /// <summary>
        /// Kept in memory only: neither LoadConfig nor SaveConfig touches it, so each process
        /// starts with false.
        /// </summary>
        public static bool RecEditQuick
        {
            get { return recEditQuick; }
            set
            {
                if (recEditQuick != value)
                {
                    recEditQuick = value;
                    PropertyChanged(null, new PropertyChangedEventArgs("RecEditQuick"));
                }
            }
        }
        #endregion

        #region 保存&加载配置
        /// <summary>
        /// Values go through the properties rather than the fields, so the first load after startup
        /// raises PropertyChanged for each setting whose stored value differs from its initial
        /// default.
        /// </summary>
        public static void LoadConfig()
        {
            // 编辑器配置
            Ini.IniFilePath = FileConfig;
            // Each Get call passes a section, a key and a value of the target property's type; the
            // Edit values 2, 5, 8 and 12 equal the fields' initial values, so when Get yields them
            // the setters stay silent.
            EditThinLineWidth = Ini.Get("Edit", "ThinLineWidth", 2);
            EditMiddleLineWidth = Ini.Get("Edit", "MiddleLineWidth", 5);
            EditThickLineWidth = Ini.Get("Edit", "ThickLineWidth", 8);
            // The INI key is spelled Highlight while the property is Hightlight; SaveConfig writes
            // the same key, so load and save agree.
            EditHightlightBrushWidth = Ini.Get("Edit", "HighlightBrushWidth", 12);

            // 输出配置
            OutputVideoFileFormat = Ini.Get("Output", "VideoFileFormat", "MP4");
            OutputAutoSaveDir = Ini.Get("Output", "AutoSaveDir", "");
            // The read value goes through the setter first and the default is assigned afterwards,
            // so one load can raise up to two AutoSaveDir events.
            if (OutputAutoSaveDir == "")
            {
                // SaveConfig writes OutputAutoSaveDir, so this substituted default is stored under
                // AutoSaveDir on the next save.
                OutputAutoSaveDir = FileDirectoryProcessor.DefaultOutputDirectory;
            }
            OutputTempDir = Ini.Get("Output", "TempDir", "");
            // This test also accepts null, so RecordEnv.DefaultTempDir is used whichever empty
            // form Get returns.
            if (String.IsNullOrEmpty(OutputTempDir))
            {
                // Assigned through the setter, so listeners get an OutputTempDir event for the
                // default path too.
                OutputTempDir = RecordEnv.DefaultTempDir;
            }

            // 录制配置
            RecHideInterface = Ini.Get("Recording", "HideInterface", true);
            RecShowHotkeyReminder = Ini.Get("Recording", "ShowHotkeyReminder", true);
            RecShowCountdown = Ini.Get("Recording", "ShowCountdown", true);
            RecBeepOnStartStop = Ini.Get("Recording", "BeepOnStartStop", false);
            RecShowBoundary = Ini.Get("Recording", "ShowBoundary", true);
            RecShowRecordingToolbar = Ini.Get("Recording", "ShowRecordingToolbar", true);
            RecIncludeMouse = Ini.Get("Recording", "IncludeMouse", true);
            RecAnimateButtonEnabled = Ini.Get("Recording", "AnimateButtonEnabled", false);
            // The colors passed are named ones matching the fields' initial values; if Get returns
            // an ARGB-built Color of the same shade, it still compares unequal and raises an
            // event.
            RecAnimateLeftColor = Ini.Get("Recording", "AnimateLeftColor", Color.Red);
            RecAnimateRightColor = Ini.Get("Recording", "AnimateRightColor", Color.Blue);
            RecAnimateClickEnabled = Ini.Get("Recording", "AnimateClickEnabled", true);
            // 800 equals the field's initial value, so if Get returns it the setter stays silent.
            RecAnimateDuration = Ini.Get("Recording", "AnimateDuration", 800);
            RecHotspotEnabled = Ini.Get("Recording", "HotspotEnabled", true);
            RecHotspotColor = Ini.Get("Recording", "HotspotColor", Color.Yellow);
            RecHotspotSize = Ini.Get("Recording", "HotspotSize", 50);
            RecDisableScreenSaver = Ini.Get("Recording", "DisableScreenSaver", false);
            RecHideDesktopIcons = Ini.Get("Recording", "HideDesktopIcons", false);
            RecHideSystemTaskbar = Ini.Get("Recording", "HideSystemTaskbar", false);
            RecVideoCodec = Ini.Get("Recording", "VideoCodec", "");
            RecVideoBitrate = Ini.Get("Recording", "VideoBitrate", 8000);
            RecVideoFrameRate = Ini.Get("Recording", "VideoFrameRate", 0.0f);
            RecCompatibleMode = Ini.Get("Recording", "CompatibleMode", false);
            RecAudioQuality = Ini.Get("Recording", "AudioQuality", "Standard");
            RecAudioInput = Ini.Get("Recording", "AudioInput", "");
            RecLastRecordType = Ini.Get("Recording", "LastRecordType", -1);
            RecLastRecordRegion = Ini.Get("Recording", "LastRecordRegion", "");
            RecLastRecordAudioFormat = Ini.Get("Recording", "LastRecordAudioFormat", "");
            // These three flags belong to the Recording section even though two of them concern
            // files.
            RecDeleteTempFile = Ini.Get("Recording", "DeleteTempFile", true);
            RecTempInOutputDir = Ini.Get("Recording", "TempInOutputDir", false);
            RecEnableMoveRegion = Ini.Get("Recording", "EnableMoveRegion", true);
            RecPriority = Ini.Get("Recording", "Priority", "Balance");
            // Loading ends here; no later step checks settings against each other.
            RecAccessibleModeCodec = Ini.Get("Recording", "AccessibleModeCodec", "");
        }

        /// <summary>
        /// Reads through the getters, so defaults that LoadConfig substituted are written out as
        /// real values.
        /// </summary>
        public static void SaveConfig()
        {
            // 编辑器配置
            Ini.IniFilePath = FileConfig;
            Ini.Write("Edit", "ThinLineWidth", EditThinLineWidth);
            Ini.Write("Edit", "MiddleLineWidth", EditMiddleLineWidth);
            Ini.Write("Edit", "ThickLineWidth", EditThickLineWidth);
            Ini.Write("Edit", "HighlightBrushWidth", EditHightlightBrushWidth);

            // 输出配置
            Ini.Write("Output", "AutoSaveDir", OutputAutoSaveDir);
            // Output keys are written in a different order than LoadConfig reads them, which is
            // harmless because INI entries are addressed by section and key name.
            Ini.Write("Output", "VideoFileFormat", OutputVideoFileFormat);
            // TempDir is written whatever its origin, so a default temp directory from load time
            // is saved as an explicit path.
            Ini.Write("Output", "TempDir", OutputTempDir);

            // 录制配置
            Ini.Write("Recording", "HideInterface", RecHideInterface);
            Ini.Write("Recording", "ShowHotkeyReminder", RecShowHotkeyReminder);
            Ini.Write("Recording", "ShowCountdown", RecShowCountdown);
            Ini.Write("Recording", "BeepOnStartStop", RecBeepOnStartStop);
            Ini.Write("Recording", "ShowBoundary", RecShowBoundary);
            Ini.Write("Recording", "ShowRecordingToolbar", RecShowRecordingToolbar);
            Ini.Write("Recording", "IncludeMouse", RecIncludeMouse);
            Ini.Write("Recording", "AnimateButtonEnabled", RecAnimateButtonEnabled);
            Ini.Write("Recording", "AnimateLeftColor", RecAnimateLeftColor);
            Ini.Write("Recording", "AnimateRightColor", RecAnimateRightColor);
            Ini.Write("Recording", "AnimateClickEnabled", RecAnimateClickEnabled);
            Ini.Write("Recording", "AnimateDuration", RecAnimateDuration);
            Ini.Write("Recording", "HotspotEnabled", RecHotspotEnabled);
            Ini.Write("Recording", "HotspotColor", RecHotspotColor);
            Ini.Write("Recording", "HotspotSize", RecHotspotSize);
            Ini.Write("Recording", "DisableScreenSaver", RecDisableScreenSaver);
            Ini.Write("Recording", "HideDesktopIcons", RecHideDesktopIcons);
            Ini.Write("Recording", "HideSystemTaskbar", RecHideSystemTaskbar);
            Ini.Write("Recording", "VideoCodec", RecVideoCodec);
            Ini.Write("Recording", "VideoBitrate", RecVideoBitrate);
            Ini.Write("Recording", "VideoFrameRate", RecVideoFrameRate);
            Ini.Write("Recording", "CompatibleMode", RecCompatibleMode);
            Ini.Write("Recording", "AudioQuality", RecAudioQuality);
            Ini.Write("Recording", "AudioInput", RecAudioInput);
            // LastRecordType is written as the current int, -1 included.
            Ini.Write("Recording", "LastRecordType", RecLastRecordType);
            Ini.Write("Recording", "LastRecordRegion", RecLastRecordRegion);
            Ini.Write("Recording", "LastRecordAudioFormat", RecLastRecordAudioFormat);
            Ini.Write("Recording", "EnableMoveRegion", RecEnableMoveRegion);
            Ini.Write("Recording", "Priority", RecPriority);
            // SaveConfig only reads the properties, so it raises no PropertyChanged events.
            Ini.Write("Recording", "AccessibleModeCodec", RecAccessibleModeCodec);
        }
        #endregion

    }
}
