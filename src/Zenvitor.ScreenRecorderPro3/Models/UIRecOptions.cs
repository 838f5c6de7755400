/*
 * Holds the recorder's shared UI state as one singleton view model: the capture region and mode,
 * audio and webcam choices, game mode, zoom and spotlight, and the button states and live counters
 * that views bind to. Every setter goes through Set, and the overridden OnPropertyChanged then
 * runs side effects such as refitting the region, applying device volumes or recomputing whether
 * Start is enabled. A start request flows from StartRecCommandImpl to RecordAudio or RecordVedio.
 * CreateRecord then builds the record, the disk-space and trial checks run, and
 * RecordManager.StartRecording receives it. Engine callbacks from Rec, RecordManager and RecGame
 * are subscribed in the constructor. Most of them marshal to the UI thread through UIInvoke, where
 * they update time, size, history regions and which controls are shown. Several static flags and
 * events are shared with other classes.
 */
using Zenvitor.CommUtilities;
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Services;
using Zenvitor.Evviria;
using Zenvitor.ScreenRecorderPro3.Controls;
using Zenvitor.ScreenRecorderPro3.Forms;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Models.WXFFMPEG;
using Zenvitor.ScreenRecorderPro3.Recording;
using Zenvitor.ScreenRecorderPro3.Utilities;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;
using Zenvitor.ScreenRecorderPro3.Wrapper;
using Zenvitor.UI.Prompts;
using Zenvitor.Utils.Record;
using GalaSoft.MvvmLight.Command;
using log4net;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using System.Windows.Input;
using DrawingRect = System.Drawing.Rectangle;
using Application = System.Windows.Application;
using Point = System.Drawing.Point;
using Size = System.Drawing.Size;
using TextBox = System.Windows.Controls.TextBox;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    class UIRecOptions : NotifyPropertyChangedObject
    {
        /// <summary>
        /// Logger shared by every handler in this class. OnPropertyChanged, SetAudioVolume,
        /// CreateRecord and the game-mode and recording-time handlers write their errors and state
        /// changes here.
        /// </summary>
        ILog log = LogManager.GetLogger(typeof(UIRecOptions));
        #region fields

        /// <summary>
        /// True only while RecordVedio is inside its CreateRecord call. It is reset in a finally
        /// block, so an exception thrown while building a record cannot leave later start requests
        /// blocked.
        /// </summary>
        private bool creatingRecord = false;
        /// <summary>
        /// Becomes true after OnRecordModelInitializeDone has run once. The constructor checks it
        /// before calling that handler directly when the record model was already initialized.
        /// </summary>
        private bool hasInistialized = false;
        /// <summary>
        /// Guard for the audio device error message box. It is read and written only inside the
        /// dispatcher callback queued by OnRecAudioDeviceError.
        /// </summary>
        private bool audioDeviceErrorWarning = false;
        /// <summary>
        /// Three states: null means the game-lost question has not been asked yet. True or false
        /// holds the user's answer, which every later game-lost event reuses.
        /// </summary>
        private bool? stopLostGame = null;

        /// <summary>
        /// Window handle list. Replacing it through DisPlayWindowInt also refreshes
        /// DisPlayWindowCount, while disPlayWindowInfo is kept separately and has no derived count.
        /// </summary>
        private List<IntPtr> disPlayWindowInt = new List<IntPtr>();
        private List<WindowInfo> disPlayWindowInfo = new List<WindowInfo>();

        /// <summary>
        /// Running total of MediaInfo.Duration values, each cast to int, summed across auto-cut
        /// segments. OnRecCompleted adds to it and clears it after a manual stop.
        /// </summary>
        public int RecordDuration;
        private int disPlayWindowCount;
        /// <summary>
        /// Elapsed recording time in whole seconds. OnRecRecording computes it from the engine's
        /// milliseconds by integer division, so 1999 ms reads as 1.
        /// </summary>
        private long recTime;
        /// <summary>
        /// Time value shown to the user. SetRecShowTime derives it from recTime, either as elapsed
        /// seconds or as remaining trial seconds.
        /// </summary>
        private long recShowTime;
        /// <summary>
        /// Recorded data size in bytes, because it is passed to FormatMByteFromByte for the
        /// size-based auto-stop. With auto-cut segments it includes their total size.
        /// </summary>
        private long recDataSize;
        /// <summary>
        /// Free space of the output drive, sampled once in OnRecStart from the record's output file
        /// path.
        /// </summary>
        private long freeSpaceSize;
        /// <summary>
        /// These three visibilities are normally set together by ChangeRecordingCtrlsVisibility to
        /// the opposite of RecordingCtrlsVisibility. Audio recordings override two of them
        /// afterwards.
        /// </summary>
        private Visibility nonRecordingCtrlsVisibility;
        private Visibility nonRecordingCtrlsVisibilityStart;
        private Visibility nonRecordingCtrlsVisibilityTool;
        /// <summary>
        /// Starts collapsed so the recording controls stay hidden until OnRecStart calls
        /// ChangeRecordingCtrlsVisibility(true).
        /// </summary>
        private Visibility recordingCtrlsVisibility = Visibility.Collapsed;
        private Visibility cameraRecordingCtrlsVisibility = Visibility.Collapsed;
        /// <summary>
        /// Set in OnRecStart for full-screen, fixed-area and window records. It is cleared again on
        /// error, on stopping and on stop.
        /// </summary>
        private bool isRecordRegion;
        private bool recordRegionEnabled = true;
        private bool recordWebcamEnabled = false;
        private bool initRecordingEnabled = true;
        private bool initGameRecordingEnabled = true;
        private bool recordAudioEnabled = true;
        private bool showWebcam = true;
        /// <summary>
        /// The constructor sets this to Fullscreen. Each change reaches OnPropertyChanged, which
        /// clears RecordingWithRegionFinished and runs OnRegionModeChanged.
        /// </summary>
        private RecordModel.SupportedRegionMode regionMode;
        /// <summary>
        /// Initialized from the default screen's bounds when the singleton is constructed, before
        /// any screen has been selected.
        /// </summary>
        private DrawingRect selectedRegion = ScreenHelper.DefaultScreen.Bounds;
        /// <summary>
        /// Handle of the window chosen for window mode. CreateRecord copies it into
        /// WindowHandleToRecord, and IntPtr.Zero means none has been selected.
        /// </summary>
        private IntPtr selectedWindow = IntPtr.Zero;
        private bool regionZoomOpen = false;
        /// <summary>
        /// OnRecStart compares both region sides against this value with a strict greater-than.
        /// Example: a 200x300 region gets no zoom because its width is not greater than 200.
        /// </summary>
        private readonly int minZoomWidth = 200;//制作抓取缩放区域时的小区域最小比例单位px  
        private bool canZoom;
        private bool isZoomFrozen;

        /// <summary>
        /// Three slots of recently used rectangles, where unused slots hold default rectangles.
        /// OnRecStart feeds fixed-area and full-screen rectangles into it through
        /// UpdateHistoryRegion.
        /// </summary>
        private DrawingRect[] historyRegionList = new DrawingRect[3];

		/// <summary>
		/// History entries that match one of these rectangles by position and size keep their slots
		/// when UpdateHistoryRegion or UpdateHistoryRegionByFixed reorders the history.
		/// </summary>
		private List<DrawingRect> backPressRegionList = new List<DrawingRect>();
        /// <summary>
        /// Device name of the screen used for full-screen mode. ScreenHelper.GetScreenBounds turns
        /// it into the region rectangle.
        /// </summary>
        private string selectedScreen = "";
        /// <summary>
        /// SetDefaultAudioInput writes one of the literals "System", "Microphone" or "Both".
        /// UpdateAudioInput and the level-meter handlers compare against exactly these strings.
        /// </summary>
        private string selectedAudioInput = "";
        private bool lockSizeRatio;
        /// <summary>
        /// Button states driven by the Rec events. OnRecStart enables stop and pause, pause and
        /// resume swap the other two, and error, stopping and stop clear all three.
        /// </summary>
        private bool canStop = false;
        private bool canPause = false;
        private bool canResume = false;
        private bool canScreenshot = false;
        private bool stopRecordingEnabled = false;
        private bool editing = false;
        /// <summary>
        /// Set from the record's SupportEdit in OnRecStart and cleared when recording errors, stops
        /// or is stopping.
        /// </summary>
        private bool canEdit = true;//是否可编辑
        /// <summary>
        /// Level-meter values on a 0..100 scale, written by the monitoring callbacks.
        /// curAudioVolume is the combined value for the selected input.
        /// </summary>
        private double curAudioVolume;
        private double curSystemVolume;
        private double curMicrophoneVolume;
        private CameraPostion webcamPostion = CameraPostion.BottomRight;
        #endregion

        #region properties

        /// <summary>
        /// Set by WebcamOption and cleared by a manual stop. It is true only while a region or
        /// full-screen record carries a camera overlay width.
        /// </summary>
        public bool CurrIsUsingEducateMode { get; set; }

        public DrawingRect RecordingOutputRegion { get; set; }

        /// <summary>
        /// Preset size strings for around-mouse mode, read from RecordModel on every access rather
        /// than cached.
        /// </summary>
        public string[] AroundMouseSizes
        {
            get { return RecordModel.PresetRegions; }
        }

        /// <summary>
        /// Evaluated once, when the singleton is built, from ScreenHelper.GetAllScreenBounds. Later
        /// display changes do not update this or MaxRegionHeight.
        /// </summary>
        public int MaxRegionWidth { get; } = ScreenHelper.GetAllScreenBounds().Width;

        public int MaxRegionHeight { get; } = ScreenHelper.GetAllScreenBounds().Height;

        /// <summary>
        /// Fixed 100 px lower bound for region width, exposed for binding. MinRegionHeight uses the
        /// same value.
        /// </summary>
        public int MinRegionWidth
        {
            get { return 100; }
        }

        public int MinRegionHeight
        {
            get { return 100; }
        }
        //多个窗口id
        public string[] ScreenDevices
        {
            get
            {
                var devices = ScreenHelper.GetAllScreenDevices();
                // A single display yields an empty list, so a screen picker bound here only gets
                // items on multi-monitor systems.
                if (devices.Length <= 1)
                    return new string[0];
                return devices;
            }
        }

        public string[] AllScreenDevices
        {
            get
            {
                var devices = ScreenHelper.GetAllScreenDevices();
                // Unlike ScreenDevices, a single display is kept. Only an empty result is
                // replaced, by a new empty array.
                if (devices.Length == 0)
                    return new string[0];
                return devices;
            }
        }

        public bool IsRecording
        {
            // No backing field: the value always comes from RecordManager, and
            // OnIsRecordingChanged raises the "IsRecording" notification for bindings.
            get { return RecordManager.IsRecording; }
        }

        public List<IntPtr> DisPlayWindowInt
        {
            get { return disPlayWindowInt; }
            set
            {
                Set("DisPlayWindowInt", ref disPlayWindowInt, value);
                // The count is refreshed on every assignment through this setter. Adding to the
                // existing list in place bypasses the setter and leaves DisPlayWindowCount
                // unchanged.
                this.DisPlayWindowCount = this.disPlayWindowInt.Count();
            }
        }

        public List<WindowInfo> DisPlayWindowInfo
        {
            get { return disPlayWindowInfo; }
            set
            {
                Set("DisPlayWindowInfo", ref disPlayWindowInfo, value);
            }
        }

        public int DisPlayWindowCount
        {
            get { return disPlayWindowCount; }
            set
            {
                Set("DisPlayWindowCount", ref disPlayWindowCount, value);
            }
        }

        public long RecTime
        {
            get { return recTime; }
            private set
            {
                // When this notification reaches OnPropertyChanged, SetRecShowTime runs, so
                // RecShowTime follows every RecTime update.
                Set("RecTime", ref recTime, value);
            }
        }

        public long RecShowTime
        {
            get { return recShowTime; }
            private set
            {
                Set("RecShowTime", ref recShowTime, value);
            }
        }

        public long RecDataSize
        {
            get { return recDataSize; }
            private set
            {
                Set("RecDataSize", ref recDataSize, value);
            }
        }

        public long FreeSpaceSize
        {
            get { return freeSpaceSize; }
            private set
            {
                // Written only in OnRecStart, which samples the drive once per recording start.
                Set("FreeSpaceSize", ref freeSpaceSize, value);
            }
        }

        public Visibility RecordingCtrlsVisibility
        {
            get { return recordingCtrlsVisibility; }
            set
            {
                Set("RecordingCtrlsVisibility", ref recordingCtrlsVisibility, value);
            }
        }

        public Visibility NonRecordingCtrlsVisibility
        {
            get { return nonRecordingCtrlsVisibility; }
            set
            {
                Set("NonRecordingCtrlsVisibility", ref nonRecordingCtrlsVisibility, value);
            }
        }

        public Visibility NonRecordingCtrlsVisibilityStart
        {
            get { return nonRecordingCtrlsVisibilityStart; }
            set
            {
                Set("NonRecordingCtrlsVisibilityStart", ref nonRecordingCtrlsVisibilityStart, value);
            }
        }

        public Visibility NonRecordingCtrlsVisibilityTool
        {
            get { return nonRecordingCtrlsVisibilityTool; }
            set
            {
                Set("NonRecordingCtrlsVisibilityTool", ref nonRecordingCtrlsVisibilityTool, value);
            }
        }

        public Visibility CameraRecordingCtrlsVisibility
        {
            get { return cameraRecordingCtrlsVisibility; }
            set
            {
                Set("CameraRecordingCtrlsVisibility", ref cameraRecordingCtrlsVisibility, value);
            }
        }

        /// <summary>
        /// 是否录制一个区域（当前模式为全屏、区域、窗口）
        /// </summary>
        public bool IsRecordRegion
        {
            get { return isRecordRegion; }
            set
            {
                Set("IsRecordRegion", ref isRecordRegion, value);
            }
        }

        public bool RecordRegionEnabled
        {
            get { return recordRegionEnabled; }
            set
            {
                // Each change reaches OnPropertyChanged, which recomputes StartRecordingEnabled so
                // Start reflects whether a region source exists.
                Set("RecordRegionEnabled", ref recordRegionEnabled, value);
            }
        }

        public bool InitRecordingEnabled
        {
            get { return initRecordingEnabled; }
            set
            {
                // Set to true by OnHarewareCode when the engine reports hardware encoding
                // initialized. This class sets it nowhere else.
                Set("InitRecordingEnabled", ref initRecordingEnabled, value);
            }
        }

        public bool InitGameRecordingEnabled
        {
            get { return initGameRecordingEnabled; }
            set
            {
                Set("InitGameRecordingEnabled", ref initGameRecordingEnabled, value);
            }
        }

        public bool RecordAudioEnabled
        {
            get { return recordAudioEnabled; }
            set
            {
                // Audio can only be enabled when at least one playback or recording device exists.
                // Otherwise the value is forced to false.
                Set("RecordAudioEnabled", ref recordAudioEnabled, value && CanRecordAudio);
            }
        }

        public bool CanRecordAudio
        {
            // Re-evaluated on each read from RecordModel's device flags.
            // OnRecordModelInitializeDone raises its notification once the devices are known.
            get { return RecordModel.HasAudioPlaybackDevice || RecordModel.HasAudioRecordingDevice; }
        }

        public bool RecordWebcamEnabled
        {
            // Reads as false whenever no webcam is present, even if true was stored earlier.
            get { return recordWebcamEnabled && WebcamModel.Instance.WebcamDevices.Length != 0; }
            set
            {
                Set("RecordWebcamEnabled", ref recordWebcamEnabled, value && WebcamModel.Instance.WebcamDevices.Length != 0);
            }
        }

        public bool CanRecordWebcam
        {
            get
            {
                // Reading this property also notifies CanRecordWebcamRecord, so the bindings stay
                // in sync with the device list.
                RaisePropertyChanged("CanRecordWebcamRecord");
                return WebcamModel.Instance.WebcamDevices.Length != 0;
            }
        }

        public bool CanRecordWebcamRecord
        {
            get
            {
                // Needs at least one webcam and the start controls visible. The
                // NonRecordingCtrlsVisibilityStart case in OnPropertyChanged re-raises this name,
                // so the binding updates when recording begins or ends.
                return WebcamModel.Instance.WebcamDevices.Length != 0 && NonRecordingCtrlsVisibilityStart == Visibility.Visible;
            }
        }

        public bool ShowWebcam
        {
            get { return showWebcam; }
            set
            {
                Set("ShowWebcam", ref showWebcam, value);
            }
        }

        public RecordModel.SupportedRegionMode RegionMode
        {
            get { return regionMode; }
            set
            {
                Set("RegionMode", ref regionMode, value);
            }
        }

        public bool IsUseHistoryRegion { get; set; }

        /// <summary>
        /// While true, OnSelectedRegionChanged switches a screen-sized region back to Fullscreen
        /// instead of demoting a mismatched region to Custom.
        /// </summary>
        public bool SettingFixedSize { get; set; }

        public Point RegionLocation
        {
            // RegionLocation, RegionWidth and RegionHeight read directly from selectedRegion and
            // raise no notifications of their own.
            get { return selectedRegion.Location; }
        }

        public int RegionWidth
        {
            get { return selectedRegion.Width; }
        }

        public int RegionHeight
        {
            get { return selectedRegion.Height; }
        }

        public DrawingRect SelectedRegion
        {
            get { return selectedRegion; }
            set
            {
                // Both this setter and SelectedWindow raise "SelectedRegion". Either one therefore
                // runs OnSelectedRegionChanged, fires SelectRegionChanged and, while editing,
                // fires EditRegionChanged.
                Set("SelectedRegion", ref selectedRegion, value);
            }
        }

        public IntPtr SelectedWindow
        {
            get { return selectedWindow; }
            set
            {
                // Raises the notification under "SelectedRegion", not "SelectedWindow", so
                // OnPropertyChanged runs the SelectedRegion handling when the window handle
                // changes.
                Set("SelectedRegion", ref selectedWindow, value);
            }
        }

        /// <summary>
        /// Static handle shared by all users of the class. SetFullForegroundWindow brings that
        /// window to the front when the handle is non-zero.
        /// </summary>
        public static IntPtr FullScreenAppHandle { get; set; } = IntPtr.Zero;

        public bool RegionZoomOpen
        {
            get { return regionZoomOpen; }
            set
            {
                // Closing zoom always unfreezes it, so a frozen state never outlives the zoom
                // view.
                if (!value)
                {
                    this.IsZoomFrozen = false;
                }

                Set("RegionZoomOpen", ref regionZoomOpen, value);
            }
        }

        public bool CanZoom
        {
            get { return canZoom; }
            set
            {
                Set("CanZoom", ref canZoom, value);
            }

        }

        public bool IsZoomFrozen
        {
            get { return isZoomFrozen; }
            set
            {
                // Toggled by FrozenZoomCommand and by the Editing setter, and forced to false
                // whenever RegionZoomOpen is set to false.
                Set("IsZoomFrozen", ref isZoomFrozen, value);
            }
        }


        public DrawingRect[] HistoryRegionList
        {
            get { return historyRegionList; }
            set
            {
                Set("HistoryRegionList", ref historyRegionList, value);
            }
        }

        public List<DrawingRect> BackPressRegionList
        {
            get { return backPressRegionList; }
            set
            {
                Set("BackPressRegionList", ref backPressRegionList, value);
            }
        }

        public string SelectedScreen
        {
            get { return selectedScreen; }
            set
            {
                // A change reaches OnSelectedScreenChanged, which refits SelectedRegion to the new
                // screen only in full-screen mode and only for a non-empty name.
                Set("SelectedScreen", ref selectedScreen, value);
            }
        }

        public string SelectedAudioInput
        {
            get { return selectedAudioInput; }
            set
            {
                // While recording, a change reapplies device volumes at once through
                // UpdateAudioInput. When idle, the choice takes effect when the next recording
                // starts and its volumes are set.
                Set("SelectedAudioInput", ref selectedAudioInput, value);
            }
        }

        public bool LockSizeRatio
        {
            get { return lockSizeRatio; }
            set
            {
                Set("LockSizeRatio", ref lockSizeRatio, value);
            }
        }



        public bool CanStop
        {
            get { return canStop; }
            set
            {
                Set("CanStop", ref canStop, value);
            }
        }

        public bool CanPause
        {
            get { return canPause; }
            set
            {
                Set("CanPause", ref canPause, value);
                // PauseVisibility has no setter, so its notification is raised here whenever pause
                // availability changes. CanResume does the same for ResumeVisibility.
                RaisePropertyChanged("PauseVisibility");
            }
        }

        public bool CanResume
        {
            get { return canResume; }
            set
            {
                Set("CanResume", ref canResume, value);
                RaisePropertyChanged("ResumeVisibility");
            }
        }
        //录制完成
        public bool RecordingWithRegionFinished { get; set; }

        public Visibility PauseVisibility
        {
            get
            {
                // Camera recordings check the camera control strip, and every other type checks
                // the main recording controls. Pause shows only while not paused and while that
                // strip is visible.
                if (RecordManager.RecordingType == RecordType.Camera)
                {
                    if (Rec.Status == enumRecStatus.Pausing || CameraRecordingCtrlsVisibility != Visibility.Visible)
                    {
                        return Visibility.Collapsed;
                    }
                    return Visibility.Visible;
                }
                else
                {
                    if (Rec.Status == enumRecStatus.Pausing || RecordingCtrlsVisibility != Visibility.Visible)
                    {
                        return Visibility.Collapsed;
                    }
                    return Visibility.Visible;
                }
            }
        }

        public Visibility ResumeVisibility
        {
            get
            {
                // Mirror of PauseVisibility, which is visible only while paused. For a given strip
                // at most one of the two buttons is visible at a time.
                if (RecordManager.RecordingType == RecordType.Camera)
                {
                    if (Rec.Status != enumRecStatus.Pausing || CameraRecordingCtrlsVisibility != Visibility.Visible)
                    {
                        return Visibility.Collapsed;
                    }
                    return Visibility.Visible;
                }
                else
                {
                    if (Rec.Status != enumRecStatus.Pausing || RecordingCtrlsVisibility != Visibility.Visible)
                    {
                        return Visibility.Collapsed;
                    }
                    return Visibility.Visible;
                }
            }
        }

        public bool CanEdit
        {
            get { return canEdit; }
            set
            {
                Set("CanEdit", ref canEdit, value);
            }
        }

        public bool CanScreenshot
        {
            get { return canScreenshot; }
            set
            {
                Set("CanScreenshot", ref canScreenshot, value);
            }
        }

        public WebCamDevice[] WebcamList
        {
            get
            {
                return WebcamModel.Instance.WebcamDevices;
            }
        }

        public int SelectedWebcamIndex
        {
            get
            {
                // No backing field: the index lives in WebcamModel. OnWebcamModelPropertyChanged
                // re-raises its notification here when the model changes it.
                return WebcamModel.Instance.SelectedWebcamIndex;
            }
            set
            {
                WebcamModel.Instance.SelectedWebcamIndex = value;
            }
        }

        public CameraPostion WebcamPostion
        {
            get
            {
                return webcamPostion;
            }

            set
            {
                Set("WebcamPostion", ref webcamPostion, value);
            }
        }

        public WebCamDevice SelectedWebCamDevice
        {
            get
            {
                int index = this.SelectedWebcamIndex;
                // Returns null for the constructor's initial index of -1 or for any index past the
                // list, so callers test for null. Example: index 2 with two cameras gives null.
                if (index < 0 || index >= this.WebcamList.Length)
                {
                    return null;
                }
                return this.WebcamList[index];
            }
        }

        /// <summary>
        /// Initial value is the system sound device volume, read when the singleton is constructed.
        /// microphoneLevel below is read the same way from the microphone.
        /// </summary>
        private int systemAudioLevel = RecAudio.VolumeGet(enumAudioDeviceType.SystemSound);

        public int SystemAudioLevel
        {
            get
            {
                return systemAudioLevel;
            }
            set
            {
                // Clamped to 0..100. Example: 150 is stored as 100 and -5 as 0.
                Set("SystemAudioLevel", ref systemAudioLevel, value > 100 ? 100 : (value < 0 ? 0 : value));
                // A user change clears the static "record" flags. VolumeLevelRecord is only
                // cleared while recording.
                if (SystemAudioLevelRecord)
                {
                    SystemAudioLevelRecord = false;
                }

                if (VolumeLevelRecord && RecordManager.IsRecording)
                {
                    VolumeLevelRecord = false;
                }
            }
        }

        /// <summary>
        /// Static flags that the level setters only ever clear, never set. VolumeLevelRecord is
        /// cleared by either setter, but only during a recording.
        /// </summary>
        public static bool SystemAudioLevelRecord = false;
        public static bool MicrophoneLevelRecord = false;
        public static bool VolumeLevelRecord = false;

        private int microphoneLevel = RecAudio.VolumeGet(enumAudioDeviceType.Microphone);

        public int MicrophoneLevel
        {
            get
            {
                return microphoneLevel;
            }
            set
            {
                // Same 0..100 clamp and flag reset as SystemAudioLevel.
                Set("MicrophoneLevel", ref microphoneLevel, value > 100 ? 100 : (value < 0 ? 0 : value));
                if (MicrophoneLevelRecord)
                {
                    MicrophoneLevelRecord = false;
                }

                if (VolumeLevelRecord && RecordManager.IsRecording)
                {
                    VolumeLevelRecord = false;
                }
            }
        }
        /// <summary>
        /// Cleared in OnRecStart for camera records and set again in OnRecStopped. The getter also
        /// requires at least one webcam.
        /// </summary>
        private bool canChangeWebcam = true;

        public bool CanChangeWebcam
        {
            get { return canChangeWebcam && WebcamList.Length != 0; }
            set
            {
                Set("CanChangeWebcam", ref canChangeWebcam, value);
            }
        }

        private bool startRecordingEnabled = true;

        public bool StartRecordingEnabled
        {
            get { return startRecordingEnabled; }
            set
            {
                Set("StartRecordingEnabled", ref startRecordingEnabled, value);
            }
        }

        public bool StopRecordingEnabled
        {
            // Computed by OnIsRecordingChanged and OnIsStoppingChanged as "recording and not
            // already stopping".
            get { return stopRecordingEnabled; }
            set
            {
                Set("StopRecordingEnabled", ref stopRecordingEnabled, value);
            }
        }

        /// <summary>
        /// Empty when no usable game is hooked. UpdateGameStatus fills it with file name, size and
        /// hook type, and CreateRecord treats an empty value as no game.
        /// </summary>
        private string gameStatus = "";

        public bool Editing
        {
            get { return editing; }
            set
            {
                // Starting an edit freezes an open zoom. Ending the edit during a recording
                // unfreezes it again.
                if (value && this.RegionZoomOpen)
                {
                    this.IsZoomFrozen = true;
                }
                else if (!value && this.IsRecording && RegionZoomOpen)
                {
                    this.IsZoomFrozen = false;
                }

                Set("Editing", ref editing, value);
            }
        }

        public double CurAudioVolume
        {
            get
            {
                return curAudioVolume;
            }

            set
            {
                Set("CurAudioVolume", ref curAudioVolume, value);
            }
        }

        public double CurSystemVolume
        {
            get
            {
                return curSystemVolume;
            }

            set
            {
                Set("CurSystemVolume", ref curSystemVolume, value);
            }
        }

        public double CurMicrophoneVolume
        {
            get
            {
                return curMicrophoneVolume;
            }

            set
            {
                Set("CurMicrophoneVolume", ref curMicrophoneVolume, value);
            }
        }

        public static string SysDefaultName = "";

        public static string MicDefaultName = "";

        private bool gameModeOn = false;

        public bool GameModeOn
        {
            get { return gameModeOn; }
            set
            {

                // Toggling reaches OnGameModeOnChanged, which recomputes Start availability and
                // starts or stops game monitoring.
                Set("GameModeOn", ref gameModeOn, value);
            }
        }

        public string GameStatus
        {
            get { return gameStatus; }
            set
            {
                Set("GameStatus", ref gameStatus, value);
            }
        }
        private bool isInWhiteBoard = false;

        public bool IsInWhiteBoard
        {
            get { return isInWhiteBoard; }
            // Uses the expression-based Set overload. While this is true, the zoom toggle and zoom
            // freeze commands do nothing.
            set { Set(() => IsInWhiteBoard, ref isInWhiteBoard, value); }
        }
        #endregion

        #region commands
        private bool isInSpotLight = false;

        /// <summary>
        /// 聚光灯
        /// </summary>
        public bool IsInSpotLight
        {
            get { return isInSpotLight; }
            set
            {
                // The change reaches OnIsInSpotLightChanged, which sizes and shows the spotlight
                // overlay when on and passes the off state to ShowInstance when off.
                Set(() => IsInSpotLight, ref isInSpotLight, value);
            }
        }

        /// <summary>
        /// Set from the record's SupportSpotLight in OnRecStart and cleared on stopping or error.
        /// It limits turning spotlight on during a recording.
        /// </summary>
        private bool canSpotLight = false;

        /// <summary>
        /// 是否允许使用聚光灯
        /// </summary>
        public bool CanSpotLight
        {
            get
            {
                return canSpotLight;
            }

            set
            {
                Set("CanSpotLight", ref canSpotLight, value);
            }
        }

        /// <summary>
        /// All commands are created in the constructor. The parameterized ones take a string,
        /// object or ExCommandParameter from the binding and pass it to their Impl method.
        /// </summary>
        public ICommand SetFullscreenCommand { get; private set; }

        public ICommand StartRecCommand { get; private set; }
        /// <summary>
        /// Runs the same StartRecCommandImpl as StartRecCommand, wrapped in a lambda instead of a
        /// method group.
        /// </summary>
        public ICommand StartRecCommandEx { get; private set; }

        public ICommand StopRecCommand { get; private set; }

        public ICommand PauseRecCommand { get; private set; }

        public ICommand ResumeRecCommand { get; private set; }

        public ICommand LockSizeRatioCommand { get; private set; }

        public ICommand ScreenshotRecCommand { get; private set; }

        /// <summary>
        /// Toggles the zoom view, unless whiteboard mode is on, and notifies ZoomRegion listeners
        /// with the new state.
        /// </summary>
        public ICommand ReduceDownOrRecoverUpCommand { get; private set; }

        public ICommand FrozenZoomCommand { get; private set; }

        public ICommand SpotlightCommand { get; private set; }

        public ICommand WebcamCommand { get; private set; }

        public ICommand VideoEditingCommand { get; private set; }

        public ICommand RecGduideCommand { get; private set; }

        /// <summary>
        /// Receives the lost-focus event of a size text box and forwards its text to OnCellEdit
        /// subscribers.
        /// </summary>
        public ICommand LostFocusCommond { get; private set; }
        #endregion

        #region ctors

        /// <summary>
        /// Single shared instance. The constructor is private and subscribes to static events for
        /// the app's lifetime.
        /// </summary>
        public static readonly UIRecOptions Instance = new UIRecOptions();

        private UIRecOptions()
        {
            // Engine and RecordManager events are hooked before the commands are created and
            // before any default property values are assigned.
            BindRecEvents();
            SetFullscreenCommand = new RelayCommand<string>((param) =>
            {
                SetFullscreenCommandImpl(param);
            });
            StartRecCommand = new RelayCommand(StartRecCommandImpl);

            StopRecCommand = new RelayCommand(StopRecCommandImpl);

            PauseRecCommand = new RelayCommand(() =>
            {
                PauseResumeRecCommandImpl(1);
            });

            ResumeRecCommand = new RelayCommand(() =>
            {
                PauseResumeRecCommandImpl(0);
            });

            LockSizeRatioCommand = new RelayCommand<string>((param) =>
             {
                 LockSizeRationCommandImpl(param);
             });

            ScreenshotRecCommand = new RelayCommand(() =>
            {
                ScreenshotRecCommandImp();
            });
            ReduceDownOrRecoverUpCommand = new RelayCommand(() =>
            {
                ReduceDownOrRecoverUpCommandImp();
            });
            FrozenZoomCommand = new RelayCommand(() =>
            {
                FrozenZoomCommandImp();
            });
            SpotlightCommand = new RelayCommand(() =>
            {
                SpotlightCommandImp();
            });
            WebcamCommand = new RelayCommand(() =>
            {
                WebcamCommandImp();
            });
            StartRecCommandEx = new RelayCommand(() => { StartRecCommandImpl(); });
            VideoEditingCommand = new RelayCommand<string>((path) =>
            {
                VideoEditingCommandImpl(path);
            });
            RecGduideCommand = new RelayCommand<object>((param) =>
            {
                RecGduideCommandImpl(param);
            });
            LostFocusCommond = new RelayCommand<ExCommandParameter>((param) =>
            {
                LostFocusCommondImpl(param);
            });
            // These assignments go through the property setters, so their OnPropertyChanged side
            // effects run. In full-screen mode a non-empty screen name refits SelectedRegion to
            // that screen's bounds.
            RegionMode = RecordModel.SupportedRegionMode.Fullscreen;
            SelectedScreen = ScreenHelper.DefaultScreen.DeviceName;
            // -1 means no webcam is selected yet, so SelectedWebCamDevice returns null until a
            // valid index is set.
            SelectedWebcamIndex = -1;

            // Initialization runs now if the model is already ready, otherwise when InitializeDone
            // fires.
            if (!RecordModel.IsInitialized)
            {
                RecordModel.InitializeDone += OnRecordModelInitializeDone;
            }
            else if (!hasInistialized)
            {
                OnRecordModelInitializeDone();
            }

            // StopRecAction is one of this class's own events, so RaiseEvent("StopRecAction")
            // reaches StopingRec through this subscription.
            StopRecAction += StopingRec;

            // Device callbacks feed MicrophoneLevel and the live level meters. The meter handlers
            // marshal their updates through UIInvoke.
            RecAudio.onMicrophoneVolumeChanged += OnRecAudioMicrophoneVolumeChanged;

            RecAudio.SystemSoundVolumeMonitorValueChanged += OnRecAudioMonitoringSystemDevice;

            RecAudio.MicrophoneVolumeMonitorValueChanged += OnRecAudioMonitoringMicrophoneDevice;

            // Relays the webcam model's index change as this class's own SelectedWebcamIndex
            // notification.
            WebcamModel.Instance.PropertyChanged += OnWebcamModelPropertyChanged;
            // Scheduled and follow recordings apply their audio and webcam choices before starting
            // and may turn the webcam off after stopping.
            ScheduleTaskManager.ScheduleTaskStarting += OnScheduleTaskStarting;
            ScheduleTaskManager.ScheduleTaskStopping += OnScheduleTaskStopping;
            FollowRecordManager.FollowRecordStarting += OnFollowRecordStarting;
            FollowRecordManager.FollowRecordStopping += OnFollowRecordStopping;

            // Reacts to language and start/stop hotkey changes. The hotkey case redraws the
            // in-game ready image.
            AppSettings.PropertyChanged += OnAppSettingsPropertyChanged;
        }
        #endregion
        public void OnExit()
        {
            // Saves the last-record state, clears the webcam format selection and turns the webcam
            // off. That last change goes through OnPropertyChanged like any other webcam toggle.
            LastRecord.Save();
            WebcamModel.Instance.SelectedPropertyIndex = -1;
            RecordWebcamEnabled = false;
        }

        public void SetFullForegroundWindow(bool isJudgeActived = false)
        {
            // With isJudgeActived the window is raised only for an activated account. Without it
            // any non-zero handle is raised.
            if (isJudgeActived)
            {
                if (FullScreenAppHandle != IntPtr.Zero && Account.IsActived)
                {
                    APIWrapper.SetForegroundWindow(FullScreenAppHandle);
                }
            }
            else
            {
                if (FullScreenAppHandle != IntPtr.Zero)
                {
                    APIWrapper.SetForegroundWindow(FullScreenAppHandle);
                }
            }
        }

        /// <summary>
        /// Static flags. Within this class IsInitGame and IsInitHardCode are set by engine
        /// callbacks, IsWebcamEnable short-circuits the RecordWebcamEnabled handling, and
        /// IsShowTeleprompter keeps the teleprompter on top during recording.
        /// </summary>
        public static bool IsSelectWindowShow = false;

        public static bool IsInitGame = false;

        public static bool IsInitHardCode = false;

        public static bool IsWebcamEnable = false;

        public static bool IsCutTrailTime = false;

        public static bool IsShowTeleprompter = false;

        public static bool TrialSaveFileDialogShow = false;

        public static bool IsMainWindowSetDisplay = false;

        public static int Process = 0;

        public void RaiseEvent(string eventName)
        {
            // Maps an event name string to one of this class's events. Paired names share one
            // event, and unknown names are ignored.
            switch (eventName)
            {
                case "BeginSelectRegion":
                case "BeginSelectWindow":
                    BeginSelectRegion();
                    break;
                case "EndSelectRegion":
                case "EndSelectWindow":
                    EndSelectRegion();
                    break;
                case "SaveFileAction":
                    SaveFileAction();
                    break;
                case "StopRecAction":
                    StopRecAction();
                    break;
                case "SelectWinCloseAction":
                    SelectWinCloseAction();
                    break;
                case "InitCameras":
                    InitCameras();
                    // After the InitCameras subscribers run, the initialization handler runs again
                    // so CanRecordAudio, CanRecordWebcam and Start availability reflect the new
                    // devices.
                    OnRecordModelInitializeDone();
                    break;
                case "InitAudios":
                    InitAudios();
                    // Audio devices are re-initialized by subscribers first, then RecordModel
                    // reapplies the device volumes.
                    RecordModel.InitDeviceVolume();
                    break;
                case "AdminSatrt":
                    AdminSatrt();
                    break;
                default:
                    break;
            }
        }

        public void DeleteRaiseEvent(RecordAVFile file, string newPath)
        {
            // The path is captured before the task starts, and the list entry is removed on the
            // calling thread. The list therefore changes before the background copy finishes.
            string path = file.FullPath;
            Task.Factory.StartNew(() =>
            {
                // The copy and recycle run in the background, while the list entry is removed at
                // once, even if the file is missing.
                if (File.Exists(path))
                {
                    // Overwrites an existing file at newPath. If Copy throws inside the task, the
                    // recycle step is skipped and the source stays in place.
                    File.Copy(path, newPath, true);
                    FileManager.RemoveFileToRecycleBin(path);
                }
            });
            RecordAVFileList.Remove(file, false);
        }

        public void EncryptionEvent(RecordAVFile file, string newPath, bool doDelete)
        {
            string path = file.FullPath;
            // Audio files are copied synchronously without encryption. Video files are encrypted
            // on a background task, and the list removal happens there too.
            if (file.IsAudio)
            {
                File.Copy(path, newPath, true);
                if (doDelete)
                {
                    FileManager.RemoveFileToRecycleBin(path);
                    RecordAVFileList.Remove(file, false);
                }
            }
            else
            {
                // DoEncryption's result, together with whether EncryptionFilePath exists
                // afterwards, decides whether the plain-copy fallback runs.
                var videoEncryption = new VideoEncryption() { OriginalFilePath = path, EncryptionFilePath = newPath };
                Task.Factory.StartNew(() =>
                {
                    // If encryption fails or leaves no output file, the plain file is copied to
                    // the target, so newPath always receives a file while the source still exists.
                    if (!videoEncryption.DoEncryption() || !File.Exists(newPath))
                    {
                        File.Copy(path, newPath, true);
                    }
                    if (doDelete)
                    {
                        FileManager.RemoveFileToRecycleBin(path);
                        RecordAVFileList.Remove(file, false);
                    }
                });
            }
        }

        public void VideoEditingCommandImpl(string path = "")
        {
            BehaviorStatistics.VideoEditingBehavior(path, ViewModelLocator.Instance.Main);
        }

        public void SetDefaultAudioInput(string audioInput)
        {
            var hasSystemDevice = RecordModel.HasAudioPlaybackDevice;
            var hasMicrophoneDevice = RecordModel.HasAudioRecordingDevice;
            // With no audio devices "System" is still chosen, so SelectedAudioInput is never left
            // empty by this method.
            if (!hasSystemDevice && !hasMicrophoneDevice)
            {
                SelectedAudioInput = "System";
                return;
            }

            if (hasSystemDevice && hasMicrophoneDevice)
            {
                // With both devices present, "Both" is the default for an empty or null request.
                if (audioInput == "Both" || string.IsNullOrEmpty(audioInput))
                {
                    SelectedAudioInput = "Both";
                    return;
                }
            }

            // An explicit "Microphone" request wins whenever a microphone exists, whether or not a
            // playback device is present.
            if (hasMicrophoneDevice && audioInput == "Microphone")
            {
                SelectedAudioInput = "Microphone";
                return;
            }

            // With only a microphone present, any request falls back to "Microphone".
            if (!hasSystemDevice && hasMicrophoneDevice)
            {
                SelectedAudioInput = "Microphone";
                return;
            }
            // Remaining cases. Examples: both devices with "Unknown" gives "System", and a
            // playback device alone with "Microphone" gives "System".
            SelectedAudioInput = "System";
        }

        //获取历史区域设置
        public void SetHistoryRegion(string historyArea)
        {
            // Replaces the history with up to three rectangles parsed from a ';'-separated string.
            // Unfilled slots stay default rectangles as placeholders.
            HistoryRegionList = ReFormatHistoryRegion(historyArea);
        }

        //设置取消区域
        public void SetPressHistoryRegion(string pressHistoryArea)
        {
            // Empty rectangles from the parse are dropped, so the back-press list holds only real
            // regions and may have fewer than 3 items.
            BackPressRegionList = ReFormatHistoryRegion(pressHistoryArea).Where(o => o.Width != 0 && o.Height != 0).ToList();
        }

        /// <summary>
        /// 设置值变更事件的委托
        /// </summary>
        /// <param name="propertyName"></param>
        protected override void OnPropertyChanged(string propertyName)
        {
            // Listeners are notified before the side effects below run, and the base call is
            // outside the try. Bindings therefore see the new value even if a handler throws.
            base.OnPropertyChanged(propertyName);
            try
            {
                // Runs after the base notification. Any exception is logged and swallowed, so a
                // failing side effect never breaks the property setter that raised it.
                switch (propertyName)
                {
                    case "RecordRegionEnabled":
                        UpdateStartRecordingEnabled();
                        break;
                    case "GameModeOn":
                        OnGameModeOnChanged();
                        break;
                    case "RecordAudioEnabled":
                        // Reapplies both device volumes, so turning audio off mutes both sources
                        // at once.
                        UpdateAudioInput(true, true);
                        UpdateStartRecordingEnabled();
                        // Clearing the level meter when audio is turned off keeps a stale level
                        // from showing.
                        if (!RecordAudioEnabled)
                            CurAudioVolume = 0;
                        // An audio-only recording type with audio off cannot start. Any other
                        // combination sets Start enabled here, replacing the value
                        // UpdateStartRecordingEnabled just computed.
                        if (!RecordAudioEnabled && RecordManager.RecordingType == RecordType.Audio)
                        {
                            StartRecordingEnabled = false;
                        }
                        else
                        {
                            StartRecordingEnabled = true;
                        }
                        break;
                    case "RecordWebcamEnabled":
                        // While this static flag is set, webcam toggles skip the start-button
                        // update and the stop check.
                        if (IsWebcamEnable)
                        {
                            // This return leaves OnPropertyChanged entirely, so nothing else in it
                            // runs for this change.
                            return;
                        }

                        UpdateStartRecordingEnabled();
                        if (!RecordWebcamEnabled)
                        {
                            this.CheckToStopWebcamRecording();
                        }
                        break;
                    case "SystemAudioLevel":
                        OnSystemAudioLevelChanged();
                        break;
                    case "MicrophoneLevel":
                        OnMicrophoneLevelChanged();
                        break;
                    case "RegionMode":
                        // A changed mode invalidates the finished flag that OnRecStopping set on
                        // the last stop. The SelectedRegion and SelectedScreen cases clear it the
                        // same way.
                        this.RecordingWithRegionFinished = false;
                        OnRegionModeChanged();
                        break;
                    case "SelectedRegion":
                        this.RecordingWithRegionFinished = false;
                        OnSelectedRegionChanged();
                        // EditRegionChanged fires only while editing, after the region-mode
                        // handling has run.
                        if (Editing)
                        {
                            EditRegionChanged?.Invoke();
                        }
                        break;
                    case "Editing":
                        // Nothing is done while editing starts. On edit end the region overlay is
                        // hidden when the main window is minimized and no recording runs, and the
                        // window is reactivated only when no recording runs.
                        if (Editing)
                        {
                            return;
                        }
                        if (ViewModelLocator.Instance.Main.WindowState == WindowState.Minimized && !IsRecording)
                        {
                            SelectRegionFloatDialogHelper.Hide();
                            ViewModelLocator.Instance.Main.RecRegin.Visible = false;
                        }
                        if (IsRecording)
                        {
                            return;
                        }
                        ViewModelLocator.Instance.Main.ActivateWindow?.Invoke();
                        break;
                    case "SelectedScreen":
                        this.RecordingWithRegionFinished = false;
                        OnSelectedScreenChanged();
                        break;
                    case "SelectedAudioInput":
                        if (RecordManager.IsRecording)
                        {
                            UpdateAudioInput(true, true);
                        }
                        break;
                    case "IsInSpotLight":
                        OnIsInSpotLightChanged();
                        break;
                    case "RecTime":
                        // Every RecTime change recomputes the displayed time, so the countdown or
                        // elapsed display follows each recording tick.
                        SetRecShowTime();
                        break;
                    case "NonRecordingCtrlsVisibilityStart":
                        RaisePropertyChanged("CanRecordWebcamRecord");
                        break;
                    default:
                        break;
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("OnPropertyChanged :{0}", ex.ToString());
            }
         
        }

        public void SetRecShowTime()
        {
            // Only activated, logged-in users see elapsed time. Anyone else sees the remaining
            // trial seconds, computed from TrialRecMinutes.
            if (Account.IsActived && Account.IsLogged)
            {
                RecShowTime = RecTime;
            }
            else
            {
                // For trial users the display counts down the remaining time. Example: a 3-minute
                // trial at RecTime 50 s shows 180-50 = 130.
                RecShowTime = RegisterMgr.TrialRecMinutes * 60 - RecTime;
            }
        }

        #region private methods
        /// <summary>
        /// 录制音频
        /// </summary>
        public void RecordAudio()
        {
            if (RecordManager.IsRecording || !RecordAudioEnabled)
                return;
            // For unregistered Evviria users, a true result or a logged-out user cancels the audio
            // recording.
            if (!RegisterMgr.IsRegistered && App.IsEvviria)
            {
                bool ret = RegisterMgr.WarnWpsTrial(EvviriaModel.IsLogined ? EvviriaTrialTipDialogViewModel.ContentType.NoviceExp : EvviriaTrialTipDialogViewModel.ContentType.NoLogin, "pre_tips");
                if (ret || !EvviriaModel.IsLogined)
                    return;

            }
            // Builds an audio record directly instead of going through CreateRecord, so game,
            // region and webcam settings play no part here.
            var record = RecordFactory.CreateRecord(enumRecType.Audio);
            if (record == null)
            {
                return;
            }
            IsInSpotLight = false;
            // IsCanRecord is reset to true just before WarnTrial. Recording starts only if
            // TrialRecContinue is true and IsCanRecord is still true afterwards.
            IsCanRecord = true;
            RegisterMgr.WarnTrial();
            if (!RegisterMgr.TrialRecContinue)
            {
                return;
            }
            if (IsCanRecord)
            {
                record.FileFormat = AppSettings.OutputAudioFileFormat;
                record.CreateType = RecordCreateType.Audio;
                record.RecOptions.AudioFormat = AppSettings.OutputAudioFileFormat;
                // The output name is requested with the audio format as second argument, while
                // video records pass an empty string.
                record.RecOptions.OutputFile = RecordManager.GetDefaultOutputFileName("", record.RecOptions.AudioFormat);
                record.RecOptions.AudioInput = enumAudioInput.Both;
                UpdateAudioInput(true, true);
                RecordManager.StartRecording(record);
            }
        }

        /// <summary>
        /// 录制摄像头
        /// </summary>
        public void RecordWebcam()
        {
            // Needs an idle recorder, at least one webcam and a selected device within the list.
            if (RecordManager.IsRecording || !this.CanRecordWebcam || this.SelectedWebCamDevice == null)
            {
                return;
            }
            // Unregistered WPS or Evviria builds only show the camera trial prompt and never start a
            // camera recording.
            if (!RegisterMgr.IsRegistered && App.IsWPS)
            {
                RegisterMgr.WarnWpsTrial(WpsTrialTipDialogViewModel.ContentType.Camera, "camera");
                return;
            }
            else if (!RegisterMgr.IsRegistered && App.IsEvviria)
            {
                RegisterMgr.WarnWpsTrial(EvviriaTrialTipDialogViewModel.ContentType.Camera, "camera");
                return;
            }
            var record = RecordFactory.CreateRecord(enumRecType.Camera);
            if (record == null)
            {
                return;
            }
            IsInSpotLight = false;
            record.FileFormat = AppSettings.OutputVideoFileFormat;
            record.CreateType = RecordCreateType.Camera;
            record.RecOptions.WebcamDevice = this.SelectedWebCamDevice;
            // A camera record uses the camera's frame size as its recording rectangle.
            record.RecOptions.RecordRect = new DrawingRect(Point.Empty, this.SelectedWebCamDevice.SelectedProperty.FrameSize);
            record.RecOptions.OutputFile = RecordManager.GetDefaultOutputFileName("", "");
            record.RecOptions.AudioInput = enumAudioInput.Both;
            // Shape 0 adds a mask image over the whole frame as a watermark.
            if (AppSettings.PreviewWebcamShape == 0)
            {
                record.RecOptions.WatermarkImage = ImageHelper.CreatCameraMaskToTempFile(this.SelectedWebCamDevice.SelectedProperty.FrameSize);
                record.RecOptions.WatermarkImageBounds = new DrawingRect(new Point(0, 0), this.SelectedWebCamDevice.SelectedProperty.FrameSize);
            }
            //试用处理
            if (record != null && record.CreateType != RecordCreateType.Task && record.CreateType != RecordCreateType.Follow)
            {
                // The trial check runs only when an auto-cut model exists with no segments yet; a
                // null model skips it, since null == 0 is false. WarnTrial gets the camera
                // recording view model.
                if (RecordManager.CurrentAutoCutModel?.AutoCutFileList.Count == 0)
                {
                    RegisterMgr.WarnTrial(true, CameraRecordingViewModel.Instance);
                    if (!RegisterMgr.TrialRecContinue)
                    {
                        return;
                    }
                }
            }
            // Device volumes are applied just before StartRecording, so the chosen input and
            // levels are in place when capture begins. The main window position is updated after
            // the start call.
            UpdateAudioInput(true, true);
            RecordManager.StartRecording(record);
            ViewModelLocator.Instance.Main.UpdateMainLocation();
        }

        private void SetFullscreenCommandImpl(string param)
        {
            // Order matters: the mode is set to Fullscreen before the screen.
            // OnSelectedScreenChanged then sees full-screen mode and fits the region to the new
            // screen.
            RecordRegionEnabled = true;
            RegionMode = RecordModel.SupportedRegionMode.Fullscreen;
            SelectedScreen = param;
        }

        private void RecGduideCommandImpl(object param)
        {
            // A null parameter becomes an empty string, which matches no case and only reaches the
            // final check.
            string param_str = (param ?? "").ToString();
            switch (param_str)
            {
                case "RecGuide":
                    AppSettings.RecGuide = false;
                    // Dismissing the first guide also dismisses the second when the recording type
                    // is not video or the mode is window.
                    if (RecordManager.RecordingType != RecordType.Vedio || RegionMode == RecordModel.SupportedRegionMode.Window)
                    {
                        AppSettings.RecGuide2 = false;
                    }
                    break;
                case "RecGuide2":
                    AppSettings.RecGuide2 = false;
                    break;
                case "RecGuide3":
                    AppSettings.RecGuide3 = false;
                    break;
            }
            // Once the first and third guides are dismissed, the tip counts as shown and the
            // settings are saved.
            if (!AppSettings.RecGuide && !AppSettings.RecGuide3)
            {
                AppSettings.ShowedRecordTip = true;
                AppSettings.SaveConfig();
            }
        }

        private void LostFocusCommondImpl(ExCommandParameter param)
        {
            // Only TextBox senders forward their text to OnCellEdit, and any other sender is
            // ignored.
            if (param.Sender is TextBox)
            {
                string pixel = ((TextBox)param.Sender)?.Text;
                OnCellEdit?.Invoke(pixel);
            }
        }
        private void StartRecCommandImpl()
        {
            // The start trigger is logged and the edit rectangle reset before any check. Both
            // happen even when the start is later cancelled.
            BehaviorStatistics.RealTimeSetDataNew(new Dictionary<string, string>() { { "trigger_record_event", "1" } });
            ViewModelLocator.Instance.RecEdit.RectangleEdit = new System.Windows.Rect();

            //重新检测硬编码是否可用
            if (AppSettings.RecHardCode && !UIRecOptions.IsInitHardCode)
            {
                Rec.InitHarewareCoding();
            }
            if (!RegisterMgr.IsRegistered && App.IsEvviria && EvviriaModel.IsLogined)
            {
                Zenvitor.Evviria.EvviriaDLL.Login(MainWindow.Instance.Handle);
            }

            // The audio recording type goes to RecordAudio. Every other type, including camera and
            // game, goes to RecordVedio, where CreateRecord picks the record.
            if (RecordManager.RecordingType == RecordType.Audio)
            {
                RecordAudio();
            }
            else
            {
                RecordVedio();
            }
        }

        public void RecordVedio()
        {
            if (RecordManager.IsRecording)
            {
                return;
            }

            string space = "";
            // The free-space prompt only shows while the "no longer prompt" option is off.
            // Choosing anything other than OK opens settings and cancels the start.
            if (AppSettings.EnoughSpaceTipShow && !CheckOutputDirSpace(out space))
            {
                bool noPrompt = false;
                var res = MessageBoxResult.OK;
                BehaviorStatistics.RealTimeSetDataNew("recording_enoughspace", "1");
                // Dispatcher.Invoke blocks until the dialog closes, so res and noPrompt hold the
                // user's answer when the next lines read them.
                Application.Current.Dispatcher.Invoke(() =>
                {
                    res = MessageBoxDialogHelper.Show(ViewModelLocator.Instance.Main, Localization.Localization.Get("NotEnoughSpaceTip").Replace("[#SPACE#]", space),
                     "", Localization.Localization.Get("NotEnoughSpaceContinueRec"), Localization.Localization.Get("NotEnoughSpaceChooseOut"), MessageBoxImage.Asterisk,
                     ref noPrompt, Localization.Localization.Get("NoLongerPrompt"));
                });

                // Only turns the prompt off. Leaving the checkbox empty never turns it back on.
                if (noPrompt)
                    AppSettings.EnoughSpaceTipShow = !noPrompt;
                if (res != MessageBoxResult.OK)
                {
                    ViewModelLocator.Instance.Main.SettingsCommand.Execute(null);
                    return;
                }
            }

            // When App.CheckNative is false, the notice is shown and the home page opened, and no
            // record is created.
            if (!App.CheckNative)
            {
                CommonNaviveTip();
                return;
            }
            IRecord record = null;
            // Re-entry guard. A second start request that arrives while CreateRecord runs
            // (CreateRecord can show modal prompts) returns early instead of building a second
            // record.
            if (creatingRecord)
            {
                return;
            }

            try
            {
                creatingRecord = true;
                record = CreateRecord();
            }
            finally
            {
                creatingRecord = false;
            }
            // A null record, for example with no source enabled or with game mode not ready, ends
            // the start silently.
            if (record != null)
            {
                IsInSpotLight = false;
                UpdateAudioInput(true, true);
                // For this app type with no VIP days left, the countdown dialog replaces the
                // WPS/Evviria trial checks. A null or false result cancels the start.
                if(AppSettings.AppType== "ads-gg-b"&&RegisterMgr.VIPDaysLeft<=0)
                {
                    var ret = TrialCountdownDialogHelper.Show(ViewModelLocator.Instance.Main);
                    // A null dialog result counts as cancel, because !null ?? true evaluates to
                    // true.
                    if (!ret ?? true)
                        return;
                }
                else
                {
                    //WPS试用权限监测
                    if (!RegisterMgr.IsRegistered)
                    {
                        if (App.IsWPS)
                        {
                            bool ret = RegisterMgr.WarnWpsTrial(WpsModel.IsLogined ? WpsTrialTipDialogViewModel.ContentType.NoviceExp : WpsTrialTipDialogViewModel.ContentType.NoLogin, "pre_tips");
                            if (ret || !WpsModel.IsLogined)
                                return;
                        }
                        else if (App.IsEvviria)
                        {
                            bool ret = RegisterMgr.WarnWpsTrial(EvviriaModel.IsLogined ? EvviriaTrialTipDialogViewModel.ContentType.NoviceExp : EvviriaTrialTipDialogViewModel.ContentType.NoLogin, "pre_tips");
                            if (ret || !EvviriaModel.IsLogined)
                                return;
                        }
                    }
                }
                // IsCanRecord is set to true before the trial warning runs, so it can clear the
                // flag to veto the start. Task and follow records skip the trial handling.
                IsCanRecord = true;
                if (record != null && record.CreateType != RecordCreateType.Task && record.CreateType != RecordCreateType.Follow)
                {
                    //试用处理
                    if (RecordManager.CurrentAutoCutModel?.AutoCutFileList.Count == 0)
                    {
                        RegisterMgr.WarnTrial();
                        if (!RegisterMgr.TrialRecContinue)
                        {
                            return;
                        }
                    }
                }
                if (IsCanRecord)
                {
                    // WebcamOption runs right before StartRecording, so the capture library's
                    // camera width global matches this record.
                    WebcamOption(record);
                    RecordManager.StartRecording(record);
                }
            }
        }

        /// <summary>
        /// 检测官网获取最新本地化是否正常
        /// </summary>
        public void CommonNaviveTip()
        {
            BehaviorStatistics.RealTimeSetDataNew("system_start_check_nativetip_false", "1");
            // Waits for the message box on the UI thread, then opens the home page URL whatever
            // the user chose, because the dialog result is not read.
            Application.Current.Dispatcher.Invoke(() =>
            {
                MessageBoxDialogHelper.Show(ViewModelLocator.Instance.Main, Localization.Localization.Get("PiracyTip"),
                    "", Localization.Localization.Get("OpenOfficialWebsite"), MessageBoxImage.Question);
            });
            Zenvitor.CommUtilities.Native.Utils.OpenPurcheUrl(Urls.HomePage);
        }

        /// <summary>
        /// 是否使用摄像头教育模式
        /// </summary>
        /// <param name="record"></param>
        public void WebcamOption(IRecord record)
        {
            if (RecordWebcamEnabled && AppSettings.IsUsingEducateMode)
            {
                if (record is RegionRecord || record is FullScreenRecord)
                {
                    BehaviorStatistics.RealTimeSetDataNew("recording_educatemode", "1");
                    var width = record.RecOptions.RecordRect.Width;
                    var height = record.RecOptions.RecordRect.Height;
                    // The camera width is about 2/7 of the record width, with a floor of 200 px
                    // set just below.
                    double cameraWidth = Math.Ceiling(width / 3.5);
                    if (cameraWidth <= 200)
                    {
                        cameraWidth = 200;
                    }
                    // Reads the selected camera format through SelectedPropertyIndex. This assumes
                    // that index is valid whenever the webcam and educate mode are on.
                    var pw = WebcamModel.Instance.DeviceProperties[WebcamModel.Instance.SelectedPropertyIndex].FrameSize.Width;
                    var ph = WebcamModel.Instance.DeviceProperties[WebcamModel.Instance.SelectedPropertyIndex].FrameSize.Height;
                    // Keeps the camera overlay no taller than the record area. Example: a
                    // 1920x1080 area gives a width of ceil(1920/3.5)=549; with a 640x480 camera
                    // the height is 549*0.75≈412, which is under 1080, so 549 is kept.
                    if ((cameraWidth * (ph / (double)(pw))) > height)
                    {
                        // When the overlay would be too tall, the width is recomputed from the
                        // record height and the camera aspect, which can take it below the 200 px
                        // floor. Example: a 1280x200 area gives 366 first, 366*0.75=274.5 exceeds
                        // 200, so the width becomes floor(200*640/480)=266.
                        cameraWidth = Math.Floor(height * (pw / (double)(ph)));
                    }
                    WXCaptureLibEx.WXSetGlobalValue("Capture_CameraWindowWidth", (int)cameraWidth);
                    CurrIsUsingEducateMode = true;

                    return;
                }
            }
            // Resets the capture library's camera width to 0 for every case other than a region or
            // full-screen record with educate mode on, so a value from an earlier session does not
            // carry over.
            WXCaptureLibEx.WXSetGlobalValue("Capture_CameraWindowWidth", 0);
            CurrIsUsingEducateMode = false;
        }
        /// <summary>
        /// 提前结束录制
        /// </summary>
        private void StopRecCommandImpl()
        {
            if (RecordManager.IsRecording)
            {
                // IsHandStop marks the stop as user-made. OnRecCompleted reads it to end the
                // auto-cut duration total.
                RecordManager.IsHandStop = true;
                RecordManager.StopRecording();
                // The webcam is turned off after stopping when it was on or the record was a
                // camera record. The change goes through OnPropertyChanged.
                if (RecordWebcamEnabled || RecordManager.CurRecord?.RecOptions.RecordType == enumRecType.Camera)
                {
                    RecordWebcamEnabled = false;
                }
                // Clears the educate-mode camera width on a manual stop, matching the reset done
                // at the end of WebcamOption.
                WXCaptureLibEx.WXSetGlobalValue("Capture_CameraWindowWidth", 0);
                CurrIsUsingEducateMode = false;

                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_stop_recording", 1);
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.privevel_floatmenu, WpsSendKey.click, "stop_rec");
            }
        }

        /// <summary>
        /// 开始或结束录制
        /// </summary>
        public void StartOrStopRecording()
        {
            if (RecordManager.IsRecording)
            {
                StopRecCommandImpl();
            }
            else
            {
                // Before starting, an open video editor window is minimized and closed, and the
                // main window loses Topmost.
                if (VideoEditWindowHelper.instance != null)
                {
                    VideoEditWindowHelper.instance.WindowState = WindowState.Minimized;
                    VideoEditWindowHelper.instance?.CloseCommand.Execute(null);
                }
                MainWindow.Instance.Topmost = false;

                StartRecCommandImpl();
            }
        }

        /// <summary>
        /// 暂停或恢复录制
        /// </summary>
        /// <param name="param">1:暂停，0：恢复</param>
        private void PauseResumeRecCommandImpl(int param)
        {
            // Ignored when not recording. The pause-click counter is incremented for resume as
            // well as pause.
            if (RecordManager.IsRecording)
            {
                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_pause_recording", 1);
                if (param == 0)
                {
                    RecordManager.ResumeRecording();
                }
                else
                {
                    RecordManager.PauseRecording();
                }
            }
        }

        /// <summary>
        /// 锁定或解除锁定区域宽高比
        /// </summary>
        /// <param name="param">0:解锁，1:锁定</param>
        private void LockSizeRationCommandImpl(string param)
        {
            // Any value other than "0", including null, locks the ratio.
            LockSizeRatio = param != "0";
        }

        /// <summary>
        /// 录制截图
        /// </summary>
        private void ScreenshotRecCommandImp()
        {
            RecordManager.TakeRecordingScreenshot();
        }
        private void ReduceDownOrRecoverUpCommandImp()
        {
            // Statistics are counted only when zoom is already open, that is, on the click that
            // closes it.
            if (RegionZoomOpen)
            {
                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_Zoom_in_or_out_recording", 1);
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.privevel_floatmenu, WpsSendKey.click, "zoom");
            }
            if (!IsInWhiteBoard)
            {
                // In whiteboard mode the toggle is skipped. Otherwise ZoomRegion listeners receive
                // the state after the property has changed, so closing zoom has already unfrozen
                // it.
                RegionZoomOpen = !RegionZoomOpen;
                ZoomRegion?.Invoke(RegionZoomOpen);
            }
        }
        private void FrozenZoomCommandImp()
        {
            // The freeze toggle only applies while zoom is open and whiteboard mode is off.
            if (RegionZoomOpen && !IsInWhiteBoard)
                IsZoomFrozen = !IsZoomFrozen;
        }

        private void SpotlightCommandImp()
        {
            // Statistics count every click made while spotlight is off, even when CanSpotLight
            // then keeps it off during a recording.
            if (!UIRecOptions.Instance.IsInSpotLight)
            {
                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_spot_light_recording", 1);
                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.privevel_floatmenu, WpsSendKey.click, "spotlight");
            }
            // While recording, spotlight only turns on when allowed. When not recording it simply
            // toggles.
            IsInSpotLight = ((RecordManager.IsRecording && CanSpotLight && !IsInSpotLight) || (!RecordManager.IsRecording && !IsInSpotLight));
        }

        private void WebcamCommandImp()
        {
            // The webcam toggle applies only to video recording outside window mode, or to game
            // recording. Other types ignore the command.
            if ((RecordManager.RecordingType == RecordType.Vedio && this.RegionMode != RecordModel.SupportedRegionMode.Window) || RecordManager.RecordingType == RecordType.Game)
            {
                if (this.CanRecordWebcam)
                {
                    if (!this.RecordWebcamEnabled)
                    {
                        WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.privevel_floatmenu, WpsSendKey.click, "camera");
                    }
                    // Turning the webcam on always selects the first camera.
                    if (!this.RecordWebcamEnabled)
                        this.SelectedWebcamIndex = 0;
                    this.RecordWebcamEnabled = !this.RecordWebcamEnabled;
                }
                else
                {
                    // With no cameras, a localized tip is shown on the main record control instead
                    // of toggling.
                    ViewModelLocator.Instance.Main.MainRecControl.AlreadyTip = Localization.Localization.Get("WebCamNone");
                    ViewModelLocator.Instance.Main.MainRecControl.AlreadyTipVisibility = Visibility.Visible;
                }
            }
        }
        /// <summary>
        /// 检测输出磁盘可用空间(录制前）
        /// </summary>
        public bool CheckOutputDirSpace(out string availableFreeSpaceFomatted)
        {
            // Returns true with an empty string when the drive has room or cannot be matched.
            // Otherwise it returns false with the formatted free space for the prompt text.
            bool isEnough = true;
            availableFreeSpaceFomatted = "";
            long availableFreeSpace;
            string driveName;
            // Needs more than 2 GiB (2*1024^3 = 2147483648 bytes) on the output drive. Exactly 2
            // GiB counts as not enough.
            if (!CheckIfFreeSpace(2L * 1024 * 1024 * 1024, out availableFreeSpace, out driveName))
            {
                availableFreeSpaceFomatted = CommUtilities.Utils.FormatSizeFromByte(availableFreeSpace, 2);
                isEnough = false;
            }
            return isEnough;
        }

        private static bool CheckIfFreeSpace(long requiredFreeSpace, out long availableFreeSpace, out string driveName)
        {
            availableFreeSpace = 0;
            driveName = "";
            // A zero or negative requirement always passes.
            if (requiredFreeSpace <= 0)
            {
                return true;
            }

            // Check disk space on disk of output file directory
            var outputDriveName = Path.GetPathRoot(AppSettings.OutputSaveDir).ToLower();
            // Drive names are compared in lower case against the root of the output folder. If no
            // drive matches (for example a UNC path), the check passes and the available space
            // stays 0.
            foreach (DriveInfo di in System.IO.DriveInfo.GetDrives())
            {
                if (di.Name.ToLower() == outputDriveName)
                {
                    availableFreeSpace = di.AvailableFreeSpace;
                    driveName = di.Name;
                    // Example: with 1.5 GiB free and 2 GiB required, false is returned and
                    // availableFreeSpace carries the 1.5 GiB byte count for formatting.
                    if (availableFreeSpace <= requiredFreeSpace)
                    {
                        return false;
                    }
                    else
                    {
                        return true;
                    }
                }
            }
            return true;
        }
        /// <summary>
        /// 建立鼠标周围录制Record
        /// </summary>
        /// <param name="size"></param>
        /// <returns></returns>
        private IRecord CreateAroundMouseRecord(Size size)
        {
            // Returns null unless both sides are positive. Otherwise it returns a mouse-area video
            // record with a 0,0-based rectangle and Both audio input.
            IRecord record = null;
            if (size.Width > 0 && size.Height > 0)
            {
                record = RecordFactory.CreateRecord(enumRecType.MouseArea);
                record.CreateType = RecordCreateType.Video;
                record.FileFormat = AppSettings.OutputVideoFileFormat;
                record.RecOptions.RecordRect = new DrawingRect(0, 0, size.Width, size.Height);
                record.RecOptions.OutputFile = RecordManager.GetDefaultOutputFileName("", "");
                record.RecOptions.AudioInput = enumAudioInput.Both;
            }
            return record;
        }
        #endregion
        /// <summary>
        /// 建立Record
        /// </summary>
        /// <returns></returns>
        private IRecord CreateRecord()
        {
            IRecord record = null;

            // The order sets priority: game mode, then screen region, then webcam only, then audio
            // only. With none of them enabled the method returns null and nothing starts.
            if (GameModeOn)
            {
                // Without admin rights game capture is not attempted. The user can agree to
                // restart as admin, and no record is returned.
                if (!ProgramRunHelper.IsAdminiRun)
                {
                    GameModeCreateForNonAdmin();
                }
                else if (GameStatus == "")
                {
                    InvalidGameModeCreateForAdmin();
                }
                else
                {
                    log.InfoFormat("Create recording game! Game info:{0}", GameStatus);
                    // The webcam is turned off for game capture, so a camera overlay is never
                    // combined with a game record.
                    if (RecordWebcamEnabled)
                        RecordWebcamEnabled = false;
                    record = RecordFactory.CreateRecord(enumRecType.Game);
                    record.CreateType = RecordCreateType.Video;

                    // The game record's size is the hooked game's visual size at creation time.
                    // UpdateGameStatus has already required it to be non-zero.
                    record.RecOptions.RecordRect = new DrawingRect(0, 0, RecGame.HookedGameVisualWidth, RecGame.HookedGameVisualHeight);
                    record.FileFormat = AppSettings.OutputVideoFileFormat;
                    record.RecOptions.OutputFile = RecordManager.GetDefaultOutputFileName("", "");
                }

            }
            else if (RecordRegionEnabled)
            {
                // Custom and fixed-size modes both record exactly SelectedRegion as a fixed-area
                // record.
                if (RegionMode == RecordModel.SupportedRegionMode.Custom || RegionMode == RecordModel.SupportedRegionMode.FixedSize)
                {
                    record = RecordFactory.CreateRecord(enumRecType.FixedArea);
                    record.CreateType = RecordCreateType.Video;
                    record.RecOptions.RecordRect = SelectedRegion;
                }
                else if (RegionMode == RecordModel.SupportedRegionMode.Window)
                {
                    record = RecordFactory.CreateRecord(enumRecType.Window);
                    record.CreateType = RecordCreateType.Video;
                    // Window records carry both the window handle and SelectedRegion as the
                    // rectangle to record.
                    record.RecOptions.WindowHandleToRecord = SelectedWindow;
                    record.RecOptions.RecordRect = SelectedRegion;
                }
                else if (RegionMode == RecordModel.SupportedRegionMode.AroundMouse)
                {
                    record = RecordFactory.CreateRecord(enumRecType.MouseArea);
                    record.CreateType = RecordCreateType.Video;
                    // For around-mouse mode only the size matters, so the rectangle starts at 0,0.
                    record.RecOptions.RecordRect = new DrawingRect(0, 0, RegionWidth, RegionHeight);
                }
                else
                {
                    record = RecordFactory.CreateRecord(enumRecType.FullScreen);
                    record.CreateType = RecordCreateType.Video;
                    // Falls back to the primary screen when none is selected, but the bounds below
                    // are still read with SelectedScreen as given.
                    record.ScreenDevice = !string.IsNullOrEmpty(SelectedScreen) ? SelectedScreen : Screen.PrimaryScreen.DeviceName;
                    record.RecOptions.RecordRect = ScreenHelper.GetScreenBounds(SelectedScreen);

                }
                record.FileFormat = AppSettings.OutputVideoFileFormat;
                record.RecOptions.OutputFile = RecordManager.GetDefaultOutputFileName("", "");
            }
            else if (RecordWebcamEnabled && this.SelectedWebCamDevice != null)
            {
                // Reached only with game mode off and region recording off. It builds a
                // camera-only record sized to the selected camera frame.
                record = RecordFactory.CreateRecord(enumRecType.Camera);
                record.FileFormat = AppSettings.OutputVideoFileFormat;
                record.CreateType = RecordCreateType.Camera;
                record.RecOptions.WebcamDevice = this.SelectedWebCamDevice;
                record.RecOptions.RecordRect = new DrawingRect(Point.Empty, this.SelectedWebCamDevice.SelectedProperty.FrameSize);
                record.RecOptions.OutputFile = RecordManager.GetDefaultOutputFileName("", "");
            }
            else if (RecordAudioEnabled)
            {
                // Last fallback: an audio-only record whose file format and output name follow the
                // audio format setting.
                record = RecordFactory.CreateRecord(enumRecType.Audio);
                record.FileFormat = AppSettings.OutputAudioFileFormat;
                record.CreateType = RecordCreateType.Audio;
                record.RecOptions.AudioFormat = AppSettings.OutputAudioFileFormat;
                record.RecOptions.OutputFile = RecordManager.GetDefaultOutputFileName("", record.RecOptions.AudioFormat);

            }

            if (record != null)
            {
                // Every record is created with Both as its audio input. The effective mix is then
                // set through device volumes in UpdateAudioInput, which drops an unselected source
                // to 0.
                record.RecOptions.AudioInput = enumAudioInput.Both;
            }
            return record;
        }

        private void InvalidGameModeCreateForAdmin()
        {
            // Runs when game mode is on with admin rights but no game is hooked. Yes switches back
            // to screen recording: custom and fixed-size modes are kept, any other mode becomes
            // full screen, and the screen page is shown.
            if (!AppSettings.GameModeNomoreWaring)
            {
                bool forever = false;
                if (MessageBoxDialogHelper.Show(ViewModelLocator.Instance.Main, Localization.Localization.Get("ScreenRecordMode"), "", MessageBoxButton.YesNo, MessageBoxImage.Question, ref forever, Localization.Localization.Get("DontShowAgain")) == MessageBoxResult.Yes)
                {
                    // The "don't show again" choice is saved only on Yes. Once it is set, later
                    // calls show nothing and CreateRecord returns no record.
                    AppSettings.GameModeNomoreWaring = forever;
                    GameModeOn = false;
                    ViewModelLocator.Instance.Main.MainRecControl.RecordMenuIndex = 0;
                    if (RegionMode == RecordModel.SupportedRegionMode.Custom || RegionMode == RecordModel.SupportedRegionMode.FixedSize)
                    {
                        ViewModelLocator.Instance.Main.MainRecControl.AlreadyTip = Localization.Localization.Get("SetAreaMode");
                        ViewModelLocator.Instance.Main.MainRecControl.AlreadyTipVisibility = Visibility.Visible;
                    }
                    else
                    {
                        RegionMode = RecordModel.SupportedRegionMode.Fullscreen;
                        ViewModelLocator.Instance.Main.MainRecControl.AlreadyTip = Localization.Localization.Get("SetFullScreenMode");
                        ViewModelLocator.Instance.Main.MainRecControl.AlreadyTipVisibility = Visibility.Visible;
                    }
                    RecordManager.RecordingType = RecordType.Vedio;
                    ViewModelLocator.Instance.Main.MainRecControl.CurrentPageViewModel = ViewModelLocator.Instance.Main.MainRecControl.ScreenRecControl;
                }
            }
        }

        private void GameModeCreateForNonAdmin()
        {
            bool forever = false;
            if (MessageBoxDialogHelper.Show(ViewModelLocator.Instance.Main, Localization.Localization.Get("NeedAdminForGame") + "\n" + Localization.Localization.Get("IfRunAsAdmin"), "",
                MessageBoxButton.YesNo, MessageBoxImage.Question, ref forever, Localization.Localization.Get("AlwaysRunAsAdmin")) == MessageBoxResult.Yes)
            {
                // On Yes, App.RunAsAdmin is set and LastRecord.IsGameOn marked before the main
                // exit command runs.
                AppSettings.RunAsAdminAlways = forever;
                App.RunAsAdmin = true;
                LastRecord.IsGameOn = true;
                ViewModelLocator.Instance.Main.ExitCommand?.Execute(null);
            }
        }

        private void UpdateStartRecordingEnabled()
        {
            // Start is enabled only while idle and with at least one source available. Game mode
            // also needs valid hooked-game info.
            StartRecordingEnabled = !RecordManager.IsRecording && !RecordManager.IsStarting &&
                (RecordRegionEnabled || RecordAudioEnabled || RecordWebcamEnabled ||
                (GameModeOn && RecGame.IsHookedGameInfoValid));
        }

        private void OnSystemAudioLevelChanged()
        {
            // Only while recording is the new level pushed to the device, and only the system
            // side. When idle the level is applied at the next start. The microphone handler below
            // works the same way.
            if (RecordManager.IsRecording)
            {
                UpdateAudioInput(true, false);
                BehaviorStatistics.InRecording.SystemLevelChanged = true;
            }
        }

        private void OnMicrophoneLevelChanged()
        {
            if (RecordManager.IsRecording)
            {
                UpdateAudioInput(false, true);
                BehaviorStatistics.InRecording.MicrophoneLeveChanged = true;
            }
        }

        private void OnRegionModeChanged()
        {
            if (RegionMode == RecordModel.SupportedRegionMode.Fullscreen)
            {
                // Switching to full screen fits the region to the selected screen. This sets
                // SelectedRegion, which runs OnSelectedRegionChanged in turn.
                SelectedRegion = ScreenHelper.GetScreenBounds(SelectedScreen);
            }
        }

        private void OnSelectedRegionChanged()
        {
            if (RegionMode == RecordModel.SupportedRegionMode.Fullscreen || RegionMode == RecordModel.SupportedRegionMode.FixedSize)
            {
                if (RegionWidth > 0 && RegionHeight > 0)
                {
                    var screenSize = ScreenHelper.GetScreenBounds(SelectedScreen).Size;
                    // Outside fixed-size setting, a full-screen or fixed-size region that no
                    // longer matches the screen size becomes Custom. When setting a fixed size
                    // that equals the screen, the mode switches back to Fullscreen. Zero sizes are
                    // ignored.
                    if (!SettingFixedSize)
                    {
                        if ((screenSize.Width != RegionWidth || screenSize.Height != RegionHeight) && RegionMode != RecordModel.SupportedRegionMode.Window)
                        {
                            RegionMode = RecordModel.SupportedRegionMode.Custom;
                        }
                    }
                    else
                    {
                        if (screenSize.Width == RegionWidth && screenSize.Height == RegionHeight)
                        {
                            if (RegionMode != RecordModel.SupportedRegionMode.Fullscreen)
                            {
                                RegionMode = RecordModel.SupportedRegionMode.Fullscreen;
                            }
                        }
                    }
                }
            }
            // SelectRegionChanged fires for every region change, after any mode switch made above.
            SelectRegionChanged?.Invoke();
        }

        private void OnSelectedScreenChanged()
        {
            // An empty screen name leaves the region unchanged.
            if (RegionMode == RecordModel.SupportedRegionMode.Fullscreen && !string.IsNullOrEmpty(SelectedScreen))
            {
                SelectedRegion = ScreenHelper.GetScreenBounds(SelectedScreen);
            }
        }

        private void OnIsInSpotLightChanged()
        {
            if (IsInSpotLight)
            {
                // The main window bounds, form bounds and radius are set before ShowInstance is
                // called below.
                SpotLightForm.MainWindowBound = MainWindow.Instance.CurrentScreenBound();
                var formBounds = SpotLightForm.CurRecordRegion;
                SpotLightForm.FormBounds = formBounds;
                // The spotlight radius is half of the given percentage of the shorter side.
                // Example: a 1920x1080 area at 50% gives 1080*0.5/2 = 270 px.
                SpotLightForm.SetSpotRadius((int)(Math.Min(formBounds.Width, formBounds.Height) * AppSettings.RecSpotLightRatio / 100f / 2f));
                SpotLightForm.SetShowSpotLightTipParameter();
            }
            // ShowInstance is called for both the on and the off state.
            SpotLightForm.ShowInstance(IsInSpotLight);
            if (!IsInSpotLight && !IsRecording)
            {

                // The main window is only reactivated when no video editor window is open, so it
                // does not take focus from the editor.
                if (VideoEditWindow.Instance == null || (VideoEditWindow.Instance != null && VideoEditWindow.Instance.IsClosed))
                {
                    ViewModelLocator.Instance.Main.ActivateWindow?.Invoke();
                }
            }
        }

        private void OnGameModeOnChanged()
        {
            UpdateStartRecordingEnabled();
            if (GameModeOn)
            {
                // Monitoring starts before the in-game ready image is set, and the image size is
                // logged between the two steps.
                RecGame.StartMonitorGame();
                log.DebugFormat("OnGameModeOnChanged, Size {0}x{1}", RecGame.GetImageWidth().ToString(), RecGame.GetImageHeight().ToString());
                SetGameStatusReady();
                log.InfoFormat("GameMode Open");
            }
            else
            {
                RecGame.StopMonitorGame();
                log.InfoFormat("GameMode Close");
            }
        }



        /// <summary>
        /// Every event starts with an empty handler, so RaiseEvent and the handlers can invoke them
        /// without a null check.
        /// </summary>
        public event System.Action BeginSelectRegion = delegate { };

        public event System.Action EndSelectRegion = delegate { };

        public event System.Action SelectRegionChanged = delegate { };

        public event System.Action<bool> ZoomRegion = (a) => { };

        public event System.Action<string> OnCellEdit = (a) => { };

        public event System.Action SaveFileAction = delegate { };

        public event System.Action StopRecAction = delegate { };

        public event System.Action SelectWinCloseAction = delegate { };

        public event System.Action InitCameras = delegate { };

        public event System.Action InitAudios = delegate { };

        public event System.Action AdminSatrt = delegate { };

        public event System.Action<RecordAVFile> DeleteTrialRecAction = (a) => { };

        public event System.Action EditRegionChanged = delegate { };

        private void SetAudioVolume(int volume, bool setMicrophone)
        {
            // Values outside 0..100 are ignored silently. Errors from the audio API are logged and
            // do not reach the caller.
            if (volume >= 0 && volume <= 100)
            {
                try
                {
                    RecAudio.VolumeSet(setMicrophone ? enumAudioDeviceType.Microphone : enumAudioDeviceType.SystemSound, volume);
                }
                catch (Exception ex)
                {
                    log.ErrorFormat("Error in setting volume, {0}.", ex.Message);
                }
            }
        }

        /// <summary>
        /// 更新是否开启声音以及声音大小
        /// </summary>
        /// <param name="systemAudio"></param>
        /// <param name="microphone"></param>
        private void UpdateAudioInput(bool systemAudio, bool microphone)
        {

            // Sources that are not selected, or all of them while audio is off, are set to volume
            // 0 instead of being left out of the record, because records always use Both.
            if (microphone)
            {
                // Example: with "System" selected, the microphone is set to 0 and the system
                // device to SystemAudioLevel.
                if (RecordAudioEnabled && (SelectedAudioInput == "Microphone" || SelectedAudioInput == "Both"))
                {
                    SetAudioVolume(MicrophoneLevel, true);
                }
                else
                {
                    SetAudioVolume(0, true);
                }
            }
            if (systemAudio)
            {
                if (RecordAudioEnabled && (SelectedAudioInput == "System" || SelectedAudioInput == "Both"))
                {
                    SetAudioVolume(SystemAudioLevel, false);
                }
                else
                {
                    SetAudioVolume(0, false);
                }
            }
        }


        private void ChangeRecordingCtrlsVisibility(bool visible)
        {
            if (RecordManager.RecordingType != RecordType.Camera)
            {
                // Camera recordings keep the general controls unchanged and use only
                // CameraRecordingCtrlsVisibility, set at the end.
                NonRecordingCtrlsVisibilityStart = NonRecordingCtrlsVisibility = NonRecordingCtrlsVisibilityTool = visible ? Visibility.Collapsed : Visibility.Visible;
                RecordingCtrlsVisibility = visible ? Visibility.Visible : Visibility.Collapsed;
            }
            // Audio recordings keep the tool controls visible and always hide the main
            // non-recording controls. Line 2072 overrides the value set two lines up.
            if (RecordManager.RecordingType == RecordType.Audio)
            {
                NonRecordingCtrlsVisibilityTool = visible ? Visibility.Collapsed : Visibility.Visible;
                NonRecordingCtrlsVisibility = Visibility.Collapsed;
                NonRecordingCtrlsVisibilityTool = Visibility.Visible;
                ViewModelLocator.Instance.Main.MainRecControl.RaisePropertyChanged("GameCtrlsVisibility");
            }
            // The camera strip shows only when visible is true and the type is camera. Every other
            // call hides it.
            CameraRecordingCtrlsVisibility = (visible && RecordManager.RecordingType == RecordType.Camera) ? Visibility.Visible : Visibility.Collapsed;
        }

        /// <summary>
        /// Always returns a 3-slot array. Empty ';' segments are skipped, parts past the third are
        /// ignored, and any parse failure (including a null input) leaves the remaining slots as
        /// empty rectangles.
        /// </summary>
        private DrawingRect[] ReFormatHistoryRegion(string historyRegionStr)
        {
            var newRegionList = new DrawingRect[3];
            try
            {
                string[] rgArray = historyRegionStr.Split(';');
                if (rgArray != null)
                {
                    int index = 0;
                    for (int i = 0; i < rgArray.Length; i++)
                    {
                        if (rgArray[i] != "" && index < 3)
                        {
                            // Example: three ';'-separated parts with an empty middle part fill
                            // slots 0 and 1 and leave slot 2 empty. RectangleFromString parses
                            // each part.
                            newRegionList[index] = RectangleHelper.RectangleFromString(rgArray[i]);
                            index++;
                        }
                    }
                }
            }
            catch
            { }
            return newRegionList;
        }

        /// <summary>
        /// 录制一次后更新数组
        /// </summary>
        /// <param name="rectangle"></param>
        private void UpdateHistoryRegion(DrawingRect rectangle)
        {
            if (HistoryRegionList != null)
            {
                // Skips reordering only when the rectangle is both already in the history and
                // pinned in the back-press list; a rectangle in only one of the two lists still
                // goes through the shuffle below.
                if (HistoryRegionList.Any(o => o.Width == rectangle.Width && o.Height == rectangle.Height
                && o.Left == rectangle.Left && o.Top == rectangle.Top) && BackPressRegionList.Any(o => o.Width == rectangle.Width
                && o.Height == rectangle.Height && o.Left == rectangle.Left && o.Top == rectangle.Top && o.Width != 0 && o.Height != 0))
                {
                    return;
                }
                // Builds a new array of the same length instead of editing in place, so the
                // HistoryRegionList setter raises a change notification with a fresh reference.
                DrawingRect[] newRegionList = new DrawingRect[HistoryRegionList.Count()];
                int changFlagIndex = -1;
                // Array.IndexOf uses Rectangle equality, so index is the slot of an exact match,
                // or -1 when the rectangle is new. The test "index > 0 && i <= index" treats a
                // match in slot 0 the same as a slot past the loop, so nothing shifts in that
                // case.
                int index = Array.IndexOf(HistoryRegionList, rectangle);
                for (int i = 0; i < HistoryRegionList.Count(); i++)
                {
                    // Entries also in the back-press list stay in their slots and are skipped, so
                    // the shifting below moves only the unpinned entries.
                    if (BackPressRegionList.Any(o => o.Width == HistoryRegionList[i].Width && o.Height == HistoryRegionList[i].Height
                    && o.Left == HistoryRegionList[i].Left && o.Top == HistoryRegionList[i].Top && o.Width != 0 && o.Height != 0))
                    {
                        // Example with pins: history [A,B,C] with B pinned and a new R gives
                        // [R,B,A]. R takes slot 0, B keeps slot 1, A moves to slot 2 and C drops
                        // out.
                        if (index < 0 || (index > 0 && i <= index))
                        {
                            newRegionList[i] = HistoryRegionList[i];
                        }
                        continue;
                    }
                    // Once the new rectangle is placed, each later unpinned slot takes the entry
                    // from the previous unpinned slot. Example with history [A,B,C], nothing
                    // pinned and a new rectangle R: the result is [R,A,B] and C drops out.
                    if (changFlagIndex >= 0)
                    {
                        if (index < 0 || (index > 0 && i <= index))
                        {
                            newRegionList[i] = HistoryRegionList[changFlagIndex];
                            changFlagIndex = i;
                            continue;
                        }
                    }
                    // The first unpinned slot at or before the match receives the new rectangle,
                    // which moves it to the front of the unpinned entries.
                    if (changFlagIndex < 0)
                    {
                        // Example for a match past slot 0: history [A,B,C] with C used again and
                        // nothing pinned gives [C,A,B].
                        if (index < 0 || (index > 0 && i <= index))
                        {
                            newRegionList[i] = rectangle;
                            changFlagIndex = i;
                            continue;
                        }
                    }
                    // Slots past a matched index keep their old value, so an entry already in the
                    // history moves forward without duplicating later slots.
                    newRegionList[i] = HistoryRegionList[i];
                }
                HistoryRegionList = newRegionList;
                return;
            }
            //初始化
            if (HistoryRegionList == null)
            {
                // Reached only when the history array is null. A fresh three-slot array is created
                // with the rectangle in slot 0.
                HistoryRegionList = new DrawingRect[3];
                HistoryRegionList[0] = rectangle;
            }
        }
        /// <summary>
        /// 改变固定区域大小
        /// </summary>
        public void UpdateHistoryRegionByFixed()
        {
            if (this.HistoryRegionList != null)
            {
                // Pinned entries, meaning non-empty and also in BackPressRegionList, are copied to
                // the front of the new array in their original order.
                DrawingRect[] noData = HistoryRegionList.Where(p => BackPressRegionList.Any(o => o.Width == p.Width && o.Height == p.Height
                     && o.Left == p.Left && o.Top == p.Top && o.Width != 0 && o.Height != 0)).ToArray();
                // Unpinned non-empty entries follow the pinned ones. Empty rectangles are dropped
                // from both groups, so the tail of the new array stays default.
                DrawingRect[] changeData = HistoryRegionList.Where(p => !BackPressRegionList.Any(o => o.Width == p.Width && o.Height == p.Height
                    && o.Left == p.Left && o.Top == p.Top) && p.Width != 0 && p.Height != 0).ToArray();
                // With no pinned entries or no unpinned entries the order would not change, so the
                // list is left as is.
                if (noData.Count() == 0 || changeData.Count() == 0)
                {
                    return;
                }

                // Example: history [A,B,C] with C pinned becomes [C,A,B]. Pinned entries come
                // first and unpinned ones follow in their old order.
                int index = 0;
                DrawingRect[] newRegionList = new DrawingRect[HistoryRegionList.Count()];
                for (int i = 0; i < noData.Count(); i++)
                {
                    newRegionList[i] = noData[i];
                    index++;
                }

                for (int j = 0; j < changeData.Count(); j++)
                {
                    newRegionList[index] = changeData[j];
                    index++;
                }

                HistoryRegionList = newRegionList;
                return;
            }
            //初始化
            if (HistoryRegionList == null)
            {
                HistoryRegionList = new DrawingRect[3];
            }
        }

        private void OnRecordModelInitializeDone()
        {
            // UIInvoke waits for the dispatcher and swallows all exceptions, so a failure inside
            // the action is lost without notice.
            UIInvoke(() =>
            {
                if (string.IsNullOrEmpty(SelectedAudioInput))
                {
                    SetDefaultAudioInput("Unknown");
                    // SetDefaultAudioInput always leaves a non-empty value, so audio is requested
                    // on. The setter then limits it to CanRecordAudio.
                    RecordAudioEnabled = !string.IsNullOrEmpty(SelectedAudioInput);
                }
                RaisePropertyChanged("CanRecordAudio");
                RaisePropertyChanged("CanRecordWebcam");
                UpdateStartRecordingEnabled();
            });
            // The flag is set after the UI update has been dispatched. UIInvoke runs synchronously
            // and swallows its exceptions.
            hasInistialized = true;
        }

        private void OnRecAudioMicrophoneVolumeChanged(int volume)
        {
            // Forwards device volume changes into MicrophoneLevel, whose setter clamps the value
            // and clears the record flags.
            MicrophoneLevel = volume;
        }

        private void OnRecAudioMonitoringSystemDevice(int volume)
        {
            if (RecordAudioEnabled)
            {
                UIInvoke(() =>
                {
                    // Scales the raw 16-bit peak (0..32767) by the slider level into a 0..100
                    // meter. Example: 16384 at level 50 gives 16384/32767*0.5*100 ≈ 25.
                    CurSystemVolume = volume / 32767.0 * (systemAudioLevel / 100.0) * 100;
                    if (SelectedAudioInput == "Both")
                    {
                        // With both sources selected, the combined meter shows the louder of the
                        // two.
                        CurAudioVolume = Math.Max(CurSystemVolume, CurMicrophoneVolume);
                    }
                    else if (SelectedAudioInput == "System")
                    {
                        CurAudioVolume = CurSystemVolume;
                    }
                });
            }
        }

        private void OnRecAudioMonitoringMicrophoneDevice(int volume)
        {
            if (RecordAudioEnabled)
            {
                UIInvoke(() =>
                {
                    // Same 0..100 scaling as the system meter, using the microphone level.
                    CurMicrophoneVolume = volume / 32767.0 * (microphoneLevel / 100.0) * 100;
                    if (SelectedAudioInput == "Both")
                    {
                        CurAudioVolume = Math.Max(CurSystemVolume, CurMicrophoneVolume);
                    }
                    else if (SelectedAudioInput == "Microphone")
                    {
                        CurAudioVolume = CurMicrophoneVolume;
                    }
                });
            }
        }

        private void OnWebcamModelPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Only the index change is relayed. Other WebcamModel properties are ignored.
            if (e.PropertyName == "SelectedWebcamIndex")
            {
                RaisePropertyChanged("SelectedWebcamIndex");
            }
        }

        private void OnScheduleTaskStarting(ScheduleTask task)
        {
            if (task == null || RecordManager.IsRecording)
            {
                return;
            }
            // Hidden-region schedule tasks leave the audio and webcam options as they are.
            // Otherwise the task's audio and webcam choices are applied, and a webcam name that is
            // not found turns the webcam off.
            if (task.TaskRegionMode != RecordModel.SupportedRegionMode.Hide)
            {
                UIInvoke(() =>
                {
                    RecordAudioEnabled = task.TaskAudioInput != enumAudioInput.None;
                    // The webcam is matched by name, and a negative index means it was not found.
                    int webcamIndex = WebcamModel.Instance.GetWebcamIndexByName(task.TaskWebcam);
                    if (webcamIndex >= 0)
                    {
                        SelectedWebcamIndex = webcamIndex;
                        RecordWebcamEnabled = true;
                    }
                    else
                    {
                        RecordWebcamEnabled = false;
                    }
                });
            }
        }

        private void OnScheduleTaskStopping(ScheduleTask task)
        {
            if (task != null)
            {
                UIInvoke(() =>
                {
                    // On stop, the webcam is turned off only for hidden-region tasks whose camera
                    // is the one still selected.
                    if (task.TaskRegionMode == RecordModel.SupportedRegionMode.Hide &&
                        this.SelectedWebcamIndex == WebcamModel.Instance.GetWebcamIndexByName(task.TaskWebcam))
                    {
                        RecordWebcamEnabled = false;
                    }
                });
            }
        }

        private void OnFollowRecordStarting(FollowRecord follow)
        {
            if (follow == null || RecordManager.IsRecording)
            {
                return;
            }

            // Unlike schedule tasks, follow records apply their audio and webcam choices for every
            // region mode, including hidden.
            UIInvoke(() =>
            {
                RecordAudioEnabled = follow.AudioInput != enumAudioInput.None;
                int webcamIndex = WebcamModel.Instance.GetWebcamIndexByName(follow.Webcam);
                if (webcamIndex >= 0)
                {
                    SelectedWebcamIndex = webcamIndex;
                    RecordWebcamEnabled = true;
                }
                else
                {
                    RecordWebcamEnabled = false;
                }
            });
        }

        private void OnFollowRecordStopping(FollowRecord follow)
        {
            if (follow != null)
            {
                UIInvoke(() =>
                {
                    // Mirrors the schedule-task stop: only hidden-region follows whose camera is
                    // still selected turn the webcam off.
                    if (follow.RegionMode == RecordModel.SupportedRegionMode.Hide && this.SelectedWebcamIndex == WebcamModel.Instance.GetWebcamIndexByName(follow.Webcam))
                    {
                        RecordWebcamEnabled = false;
                    }
                });
            }
        }

        private void OnAppSettingsPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "Language")
            {
                // On a language change, RegionMode is re-raised and the window title refreshed. A
                // start/stop hotkey change rebuilds the in-game image so it shows the new hotkey.
                RaisePropertyChanged("RegionMode");
                ViewModelLocator.Instance.Main.RefreshState("WindowTitle");
            }
            else if (e.PropertyName == "HotkeyRecStartStop")
            {
                GameImageHelper.ResetGameInnerImageFilePath();
                log.DebugFormat("OnGameModeOnChanged, Size {0}x{1}", RecGame.GetImageWidth().ToString(), RecGame.GetImageHeight().ToString());
                SetGameStatusReady();
            }
        }

        private void UIInvoke(System.Action action)
        {
            if (action != null)
            {
                try
                {
                    // Invoke is synchronous: the calling thread waits until the action has
                    // finished on the UI thread.
                    Application.Current.Dispatcher.Invoke(action);
                }
                catch
                {
                }
            }
        }

        private void UIBgeingInvoke(System.Action action)
        {
            if (action != null)
            {
                // BeginInvoke queues the action and returns at once. The device-error and
                // game-lost dialogs therefore do not hold the engine callback while they are open.
                Application.Current.Dispatcher.BeginInvoke(action);
            }
        }

        private void CheckToStopWebcamRecording()
        {
            // Turning the webcam off stops a running recording only when it is a camera-only
            // record.
            if (RecordManager.IsRecording && RecordManager.CurRecord != null && RecordManager.CurRecord.RecOptions.RecordType == enumRecType.Camera)
            {
                RecordManager.StopRecording();
            }
        }
        private void StopingRec()
        {
            // Same stop as StopRecCommandImpl, but the educate-mode camera width and the
            // stop-click counter are left untouched.
            if (RecordManager.IsRecording)
            {
                RecordManager.IsHandStop = true;
                RecordManager.StopRecording();
                if (RecordWebcamEnabled || RecordManager.CurRecord?.RecOptions.RecordType == enumRecType.Camera)
                {
                    RecordWebcamEnabled = false;
                }

                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.privevel_floatmenu, WpsSendKey.click, "stop_rec");
            }
        }
        private void BindRecEvents()
        {
            // Most handlers marshal to the UI thread. OnRecCompleted, OnGameInit and
            // OnHarewareCode run on the calling thread.
            Rec.onStart += OnRecStart;
            Rec.onRecording += OnRecRecording;
            Rec.onError += OnRecError;
            Rec.onResume += OnRecResume;
            Rec.onPaused += OnRecPaused;
            Rec.onStopping += OnRecStopping;
            Rec.onStopped += OnRecStopped;
            Rec.onCompleted += OnRecCompleted;
            //录制音频设备故障提示
            Rec.AudioDeviceError += OnRecAudioDeviceError;

            Rec.RecordingGameLost += OnRecordingGameLost;

            Rec.onGameInit += OnGameInit;
            Rec.onHarewareCode += OnHarewareCode;

            RecordManager.IsRecordingChanged += OnIsRecordingChanged;
            RecordManager.IsStartingChanged += OnIsStartingChanged;
            RecordManager.IsStoppingChanged += OnIsStoppingChanged;
            RecordManager.RecStarted += OnRecStarted;

            // Sets the factory that RecGame uses to build the in-game image file.
            RecGame.CreateGameInnerImageFileHandler = GameImageHelper.CreateGameInnerImageFileDefault;
            RecGame.HookedGameInfoUpdated += OnRecGameHookedGameInfoUpdated;
            RecGame.HookedGameChanged += OnHookedGameChanged;
        }

        #region rec events

        private void OnRecStart(string sessionID)
        {
            UIInvoke(() =>
            {
                IRecord recordStarted = RecordManager.CurRecord;
                if (recordStarted == null)
                {
                    return;
                }

                // Captures the free space on the output drive when recording starts.
                FreeSpaceSize = DriveHelper.GetDriveFreeSapce(recordStarted.RecOptions.OutputFile);
                ChangeRecordingCtrlsVisibility(true);
                // The chained assignment sets CanPause and CanStop to true, and the CanPause
                // setter raises PauseVisibility.
                CanStop = CanPause = true;
                CanResume = false;

                var recordType = recordStarted.RecOptions.RecordType;
                // History is only updated for fixed-area and full-screen records. Window, mouse,
                // camera and game regions are not kept.
                if (recordStarted.RecOptions.RecordType == enumRecType.Camera)
                {
                    CanChangeWebcam = false;
                }
                else if (recordStarted.RecOptions.RecordType == enumRecType.FixedArea)
                {
                    UpdateHistoryRegion(recordStarted.RecOptions.RecordRect);
                }
                else if (recordStarted.RecOptions.RecordType == enumRecType.FullScreen)
                {
                    UpdateHistoryRegion(recordStarted.RecOptions.RecordRect);
                }
                CanEdit = recordStarted.SupportEdit;
                CanScreenshot = recordStarted.SupportScreenshot;

                // Zoom needs the selected region to be wider and taller than 200 px
                // (minZoomWidth).
                CanZoom = recordStarted.SupportZoom && RegionWidth > minZoomWidth && RegionHeight > minZoomWidth;
                CanSpotLight = recordStarted.SupportSpotLight;
                // Window records open zoom at start. Other types start with zoom closed, which
                // also unfreezes it.
                if (recordStarted.RecOptions.RecordType == enumRecType.Window)
                {
                    RegionZoomOpen = true;
                }
                else
                {
                    RegionZoomOpen = false;
                }

                IsRecordRegion = (recordType == enumRecType.FullScreen || recordType == enumRecType.FixedArea || recordType == enumRecType.Window);
                // Errors from raising the camera preview or the teleprompter are swallowed, so
                // they cannot stop the rest of the start handling.
                try
                {
                    if (RecordWebcamEnabled && ViewModelLocator.Instance.CameraPreview.CameraPreviewDialogWindow != null)
                    {
                        ViewModelLocator.Instance.CameraPreview.CameraPreviewDialogWindow.Activate();
                        ViewModelLocator.Instance.CameraPreview.CameraPreviewDialogWindow.Topmost = true;
                        log.InfoFormat("OnRecStart WebcamPreview Top!");
                    }
                    if (IsShowTeleprompter)
                    {
                        TeleprompterDialogHelper.Topmost(true);
                    }
                }
                catch
                {
                }
            });
            // LastRecord is saved after the synchronous UI update has finished, outside the
            // dispatcher call.
            LastRecord.Save();
        }

        private void OnRecRecording(string sessionID, long millisecond, long dataSize)
        {
            UIInvoke(() =>
            {
                // With auto-cut segments, time and size add up across segments. For unregistered
                // users the recording stops once the total passes the trial limit. Example: a
                // 3-minute trial stops past 180 s.
                if (RecordManager.CurrentAutoCutModel != null && RecordManager.CurrentAutoCutModel.AutoCutFileList.Count > 0)
                {
                    // Example: 30000 ms in the current segment plus an auto-cut TotalTime of 120
                    // gives a RecTime of 150.
                    RecTime = (millisecond / 1000) + RecordManager.CurrentAutoCutModel.TotalTime;
                    RecDataSize = dataSize + RecordManager.CurrentAutoCutModel.TotalSize;
                    if (!RegisterMgr.IsRegistered && RecTime > RegisterMgr.TrialRecMinutes * 60)
                    {
                        RecordManager.StopRecording();
                    }
                }
                else
                {
                    RecTime = (millisecond / 1000);
                    RecDataSize = dataSize;
                }
                // Task and follow records do not use the auto-stop rules. A one-off stop timer
                // (IsAutoStopRecording) takes priority over the AutoStopRecord setting.
                if (RecordManager.CurRecord != null && RecordManager.CurRecord.CreateType != RecordCreateType.Task && RecordManager.CurRecord.CreateType != RecordCreateType.Follow)
                {
                    if (AppSettings.IsAutoStopRecording)
                    {
                        if (RecTime >= AppSettings.RecorderTime)
                        {
                            // IsOnStopTime only flags that the limit is reached. This method does
                            // not stop the recording for the time or size rules.
                            RecordManager.IsOnStopTime = true;
                            log.InfoFormat("Stop By RecordingStop Time {0}.", AppSettings.RecorderTime.ToString());
                        }
                    }
                    else
                    {
                        switch (AppSettings.AutoStopRecord)
                        {
                            case 0:
                                break;
                            case 1:
                                if (RecTime >= AppSettings.AutoStopTime)
                                {
                                    RecordManager.IsOnStopTime = true;
                                    log.InfoFormat("Stop By AutoStop Time {0}.", AppSettings.AutoStopTime.ToString());
                                }

                                break;
                            case 2:
                                // Size auto-stop compares megabytes against AutoStopFileSize.
                                if (FileSizeFormatter.FormatMByteFromByte(RecDataSize) >= AppSettings.AutoStopFileSize)
                                {
                                    RecordManager.IsOnStopTime = true;
                                    log.InfoFormat("Stop By AutoStop Size {0}.", AppSettings.AutoStopFileSize.ToString());
                                }

                                break;
                            default:
                                break;
                        }
                    }
                }

                IRecord record = RecordManager.CurRecord;
                // Game records also redraw the in-game timer on every tick.
                if (record?.RecOptions.RecordType == enumRecType.Game)
                {
                    SetGameStatusRecording(RecTime);
                }
            });
        }

        private void OnRecError(string sessionID, enumErrorCode erroCode, string message)
        {
            UIInvoke(() =>
            {
                // Resets the UI to idle on any engine error. Unlike OnRecStopped, the webcam,
                // teleprompter and auto-stop settings are not touched.
                ChangeRecordingCtrlsVisibility(false);

                RecTime = 0;
                CanPause = CanResume = CanStop = false;
                CanZoom = false;
                CanSpotLight = false;
                CanScreenshot = IsRecordRegion = CanEdit = false;
            });
        }

        private void OnRecResume(string sessionID)
        {
            UIInvoke(() =>
            {
                // Resume and pause handlers swap the two button states, and each setter raises its
                // matching visibility.
                CanPause = true;
                CanResume = false;
            });
        }

        private void OnRecPaused(string sessionID, long millisecond)
        {
            UIInvoke(() =>
            {
                CanResume = true;
                CanPause = false;
            });
        }

        private void OnRecStopping(string sessionID, enumRecStopType stopType, string outputFile, long millisecond)
        {
            UIInvoke(() =>
            {
                // Runs as the stop begins: every recording action is disabled and zoom is closed
                // before the stopped event arrives.
                this.RecordingWithRegionFinished = true;
                CanPause = CanResume = CanStop = false;

                CanScreenshot = IsRecordRegion = CanEdit = false;
                CanZoom = false;
                CanSpotLight = false;
                RegionZoomOpen = false;
            });
        }

        private void OnRecStopped(string sessionID, enumRecStopType stopType, string outputFile)
        {
            UIInvoke(() =>
            {
                // When the stop is an auto-cut split, the UI is left in recording state so the
                // next segment continues without a reset.
                if (!RecordManager.IsStoppedAutoCut)
                {
                    ChangeRecordingCtrlsVisibility(false);
                    RecTime = 0;
                    CanChangeWebcam = true;

                    CanPause = CanResume = CanStop = false;

                    CanScreenshot = IsRecordRegion = CanEdit = false;

                    if (RecordWebcamEnabled)
                    {
                        if (ViewModelLocator.Instance.CameraPreview.CameraPreviewDialogWindow != null)
                        {
                            ViewModelLocator.Instance.CameraPreview.CameraPreviewDialogWindow.Topmost = false;
                        }
                        RecordWebcamEnabled = false;
                    }
                    if (IsShowTeleprompter)//显示提词器
                    {
                        TeleprompterDialogHelper.Topmost(false);
                    }
                    if (GameModeOn)
                    {
                        SetGameStatusReady();
                    }
                    // Auto-stop and auto-cut settings reset to off after each recording unless the
                    // user chose to keep them every time. The one-off stop timer always resets to
                    // 600 s.
                    if (AppSettings.AutoStopRecord == 1 || AppSettings.AutoStopRecord == 2)
                        if (!AppSettings.IsAutoStopEverytime)
                        {
                            AppSettings.AutoStopRecord = 0;
                        }

                    if (AppSettings.AutoCutRecord == 1 || AppSettings.AutoCutRecord == 2)
                        if (!AppSettings.IsAutoCutEverytime)
                        {
                            AppSettings.AutoCutRecord = 0;
                        }
                    AppSettings.RecorderTime = 600;
                    AppSettings.IsAutoStopRecording = false;

                    // Camera recordings also hide and close the camera recording dialog.
                    if (RecordManager.RecordingType == RecordType.Camera)
                    {
                        CameraRecordingViewModel.Instance.IsShowDialog = false;
                        CameraRecordingViewModel.Instance.CloseCommand?.Execute(null);
                    }
                }
            });
        }

        private void OnRecCompleted(string sessionID, MediaInfo mi)
        {
            // Durations add up across auto-cut segments and reset to 0 once a manual stop ends the
            // chain. Without media info or with auto-cut off, nothing changes.
            if (mi != null && AppSettings.AutoCutRecord != 0)
            {
                RecordDuration += (int)mi.Duration;
                if (RecordManager.IsHandStop)
                {
                    RecordManager.IsHandStop = false;
                    RecordDuration = 0;
                }
            }
            // Runs for every completion, including auto-cut segments. IsOnStopTime is cleared so
            // the next recording starts without a pending auto-stop.
            RecordManager.GetKonwnRecord(sessionID);
            RecordManager.IsOnStopTime = false;
        }

        private void OnRecAudioDeviceError(string deviceName, bool isMicrophone, bool recStopped)
        {
            if (!RecordManager.IsRecording)
            {
                return;
            }

            // The message is built before dispatching. It contains the tip, the device kind and
            // name, and an extra note when recording already stopped.
            string text = string.Format("{0}\n\n{1}: {2}", Localization.Localization.Get("AudioDeviceErrorTip"),
                isMicrophone ? Localization.Localization.Get("Microphone") : Localization.Localization.Get("SystemSound"), deviceName);
            if (recStopped)
            {
                text += "\n\n" + Localization.Localization.Get("CanNotContinueRecording");
            }
            UIBgeingInvoke(() =>
            {
                // Only one device-error prompt shows at a time. The flag is cleared in finally, so
                // a later error can prompt again.
                if (!audioDeviceErrorWarning)
                {
                    audioDeviceErrorWarning = true;
                    try
                    {
                        // A Yes answer stops a recording that is still running, opens the help
                        // page, and exits the app if the recording had already stopped.
                        if (MessageBoxDialogHelper.Show(text, "", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                        {
                            if (!recStopped)
                            {
                                RecordManager.StopRecording();
                            }
                            FileManager.OpenWebUrl(Urls.FixAudioDeviceError);
                            if (recStopped)
                            {
                                ViewModelLocator.Instance.Main.ExitCommand?.Execute(null);
                            }
                        }
                    }
                    finally
                    {
                        audioDeviceErrorWarning = false;
                    }
                }
            });
        }

        private void OnRecordingGameLost(string sessionID, long lostTime)
        {
            // Game-lost events from other sessions or arriving after the stop are ignored.
            if (!RecordManager.IsRecording || RecordManager.RecordingSecession != sessionID)
            {
                return;
            }

            UIBgeingInvoke(() =>
            {
                // The user's answer is stored for the lifetime of this object, so the prompt is
                // shown at most once and later losses reuse the answer.
                if (stopLostGame == null)
                {
                    stopLostGame = MessageBoxDialogHelper.Show(Localization.Localization.Get("GameDataLostTip"), "",
                        MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes;
                }
                if (stopLostGame.GetValueOrDefault())
                {
                    RecordManager.StopRecording();
                }
            });
        }

        private void OnGameInit()
        {
            // Set when the engine reports game capture ready. Neither value is reset in this
            // class.
            InitGameRecordingEnabled = true;
            UIRecOptions.IsInitGame = true;
        }

        private void OnHarewareCode()
        {
            // Records that hardware encoding was initialized, so StartRecCommandImpl skips
            // re-initialization, and stores whether it is supported.
            InitRecordingEnabled = true;
            UIRecOptions.IsInitHardCode = true;
            SupportHardCode = Rec.SupportHarewareCoding;
        }

        /// <summary>
        /// Stays true until OnHarewareCode copies the engine's support flag.
        /// </summary>
        public static bool SupportHardCode { get; set; } = true;

        private void OnIsRecordingChanged()
        {
            UIInvoke(() =>
            {
                RaisePropertyChanged("IsRecording");
                UpdateStartRecordingEnabled();
                // Stop is enabled only while recording and not already stopping.
                // OnIsStoppingChanged applies the same rule.
                StopRecordingEnabled = RecordManager.IsRecording && !RecordManager.IsStopping;

                if (!RecordManager.IsStoppedAutoCut)
                {
                    // Editing ends once recording stops. Spotlight always turns off on a real
                    // start or stop, but not on auto-cut splits.
                    Editing = Editing && RecordManager.IsRecording;

                    IsInSpotLight = false;

                    RecEditBoxWindowViewModelHelper.SetOwner();
                    if (ViewModelLocator.Instance.Main.ShowToolComponent)
                    {
                        ViewModelLocator.Instance.Main.MainRecControl.ToolShowCommand?.Execute(null);
                    }
                }

                // The webcam preview is hidden only while an audio-only recording is running.
                ShowWebcam = !RecordManager.IsRecording || RecordManager.CurRecord == null || RecordManager.CurRecord.RecOptions.RecordType != enumRecType.Audio;
            });
        }

        private void OnIsStoppingChanged()
        {
            UIInvoke(() =>
            {
                // Keeps StopRecordingEnabled in step with the stopping flag, so Stop is disabled
                // once a stop is under way.
                StopRecordingEnabled = RecordManager.IsRecording && !RecordManager.IsStopping;
            });
        }

        private void OnIsStartingChanged()
        {
            UIInvoke(() =>
            {
                UpdateStartRecordingEnabled();
            });
        }

        private void OnRecStarted(IRecord recordStarted)
        {

        }

        #endregion

        #region game mode

        private void OnRecGameHookedGameInfoUpdated()
        {
            // Ignored while game mode is off. Otherwise the status text, Start availability and
            // the in-game overlay are refreshed in that order.
            if (GameModeOn)
            {
                UpdateGameStatus();
                UpdateStartRecordingEnabled();
                log.DebugFormat("OnGameModeOnChanged, Size {0}x{1}", RecGame.GetImageWidth().ToString(), RecGame.GetImageHeight().ToString());
                SetGameStatusReady();
            }
        }

        /// <summary>
        /// Reset to true just before each trial check in RecordAudio and RecordVedio. The start
        /// proceeds only if it is still true afterwards.
        /// </summary>
        public static bool IsCanRecord = true;
        private void OnHookedGameChanged()
        {
        }

        private void SetGameStatusReady()
        {
            // Draws the logo and the start/stop hotkey at 20,20 in the game, with no font family
            // and zero colors.
            int x = 20;
            int y = 20;
            RecGame.SetGameShowingImageText(Properties.Resources.f7Logo,
                AppSettings.HotkeyRecStartStop, x, y,
                null, GameImageHelper.InGameFontSize, 0, 0);
        }

        private void SetGameStatusRecording(long recTime)
        {
            int x = 20;
            int y = 20;
            // The in-game timer is not drawn for OpenGL hooks.
            if (RecGame.HookTypeToDesc(RecGame.HookedGameType) != "OPENGL")
            {
                RecGame.SetGameShowingImageText(null,
                    TimeHelper.SecondToFormattedTime(recTime), x, y,
                    GameImageHelper.InGameFontFamily, GameImageHelper.InGameFontSize, GameImageHelper.InGameForeColor.ToArgb(), GameImageHelper.InGameBackColor.ToArgb());
            }
        }

        private void UpdateGameStatus()
        {
            string path = RecGame.HookedGameFilePath;
            if (string.IsNullOrEmpty(path))
            {
                GameStatus = "";
                return;
            }

            int type = RecGame.HookedGameType;
            string fileName = Path.GetFileName(path);
            // A hooked game with zero visual size counts as no game, which blocks game-mode
            // recording in CreateRecord.
            if (RecGame.HookedGameVisualWidth == 0 || RecGame.HookedGameVisualHeight == 0)
            {
                GameStatus = "";
                return;
            }

            // Example: a hooked game.exe at 1920x1080 gives "game.exe 1920x1080" followed by the
            // hook type description.
            GameStatus = string.Format("{0} {1}x{2} {3}", fileName, RecGame.HookedGameVisualWidth, RecGame.HookedGameVisualHeight, RecGame.HookTypeToDesc(type));
        }
        #endregion
    }
}
