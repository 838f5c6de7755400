/*
 * Saves the recording settings last used to an INI file in the user's app-data folder and restores
 * them into the shared recording options on a later run. Save copies values from UIRecOptions,
 * WebcamModel, the main window and the tip counter into static fields, then writes all of them
 * under the "Rec" section. Load reads the same keys back, pushes them into the UI, and then
 * applies the two history-region strings. CheckAutoStartRec depends on the recValid flag and
 * region mode that Load fills in. When RecordModel is not yet initialized, it waits for
 * InitializeDone before restoring audio and webcam and starting.
 */
using log4net;
using System;
using System.Drawing;
using System.IO;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.ViewModels;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    internal static class LastRecord
    {
        /// <summary>
        /// Save and Load both open this one path. The key names in SaveToIniFile and
        /// LoadFromIniFile must stay identical or values are lost on reload.
        /// </summary>
        static readonly string iniFilePath = Path.Combine(AppSettings.UserAppDataPath, "LastRecord.ini");

        /// <summary>
        /// Main window bounds stored as "left,top,width,height", with each double truncated to int.
        /// Save fills it and Load reads it back, but this class does not apply it to the window.
        /// </summary>
        public static string RecMainRegion;

        /// <summary>
        /// Read-only view of recordTipCount, which Save copies from CountTipsModel.TipMark and Load
        /// reads from the file.
        /// </summary>
        public static int RecordTipCount => recordTipCount;

        static UIRecOptions UIRecOptions => UIRecOptions.Instance;

        static WebcamModel WebcamModel => WebcamModel.Instance;

        /// <summary>
        /// Becomes true only when Save runs while RecordManager.CurRecord is set. Save never sets
        /// it back to false, so only a value read by Load can clear it. CheckAutoStartRec
        /// auto-starts only when it is true.
        /// </summary>
        private static bool recValid;
        /// <summary>
        /// Integer copy of UIRecOptions.RegionMode. SetLastRecordOnUI compares it to
        /// RecordModel.SupportedRegionMode values, and Save and CheckAutoStartRec compare it to
        /// literals. Load defaults it to 1.
        /// </summary>
        private static int recRegionMode;
        /// <summary>
        /// Rectangle stored as "left,top,width,height". For example, an 800x600 region at (100,50)
        /// is stored as "100,50,800,600". RectangleHelper.RectangleFromString parses it back.
        /// </summary>
        private static string recRegion;
        private static bool regionEnabled;
        /// <summary>
        /// Stays empty unless the region mode was 1 at save time. SetToFullscreenMode uses it only
        /// if ScreenHelper.CheckScreenDeviceValid accepts it.
        /// </summary>
        private static string screenDevice;
        private static string webcamDevice;
        private static bool webcamEnabled;
        /// <summary>
        /// Audio source key. SetLastRecordAudioOnUI treats empty as never saved and "None" as no
        /// source; any other value goes to SetDefaultAudioInput.
        /// </summary>
        private static string audioInput;
        private static int systemAudioLevel;
        private static int microphoneLevel;
        /// <summary>
        /// Saved as the inverse of UIRecOptions.CanRecordAudio. Combined with audioInput "None", it
        /// marks a session in which no audio device could be used.
        /// </summary>
        private static bool isAudioDeviceInvalid;
        private static bool isAudioEnabled;
        /// <summary>
        /// When set, SetToCustomMode passes the validated rectangle here instead of writing
        /// RegionMode and SelectedRegion itself.
        /// </summary>
        public static Action<Rectangle> CutomModeSettingHandler;
        /// <summary>
        /// Semicolon-joined "left,top,width,height" entries built by Save from HistoryRegionList.
        /// For example, two regions produce "0,0,640,480;10,10,320,240".
        /// </summary>
        private static string historyArea = "";
        static public string HistoryArea
        {
            get => historyArea;
            set => historyArea = value;
        }
        
        /// <summary>
        /// Same format as HistoryArea, but built from BackPressRegionList.
        /// </summary>
        private static string pressHistoryArea = "";
        static public string PressHistoryArea
        {
            get => pressHistoryArea;
            set => pressHistoryArea = value;
        }


        private static int recordTipCount;
        /// <summary>
        /// True when the recording type was Game at save time. When it is set, SetLastRecordOnUI
        /// restores game mode and skips all region settings.
        /// </summary>
        public static bool IsGameOn { get; set; }

        /// <summary>
        /// Only stored and loaded by this class; nothing here acts on its value.
        /// </summary>
        private static bool isLefRightFlip = false;
        static public bool IsLefRightFlip
        {
            get => isLefRightFlip;
            set => isLefRightFlip = value;
        }


        /// <summary>
        /// True only while SetLastRecordOnUI writes restored values into UIRecOptions. It is
        /// lowered on both the game exit path and the region exit path.
        /// </summary>
        public static bool  IsSettingLastRecord = false;

        /// <summary>
        /// 保存上次录制的设置，以便下次使用
        /// </summary>
        public static void Save()
        {
            // A non-null current record marks the saved settings valid. No branch here marks them
            // invalid.
            if (RecordManager.CurRecord != null)
            {
                recValid = true;
            }

            IsGameOn = RecordManager.RecordingType == RecordType.Game;

            //录制区域
            regionEnabled = UIRecOptions.RecordRegionEnabled;
            // Stored as an int so it can be written to the INI file. The restore switch compares
            // it to the enum's int values.
            recRegionMode = (int)UIRecOptions.RegionMode;

            // Cleared first so that a device name is written only in mode 1; every other mode
            // saves an empty name.
            screenDevice = "";
            //如果录制全屏或按设备录制，保存屏幕区域
            if (recRegionMode == 1)
            {
                screenDevice = UIRecOptions.SelectedScreen;
                recRegion = "";
            }

            //保存自定义区域
            Rectangle region = UIRecOptions.SelectedRegion;
            // Written in every mode. SetToCustomMode later re-validates it, so a stale value falls
            // back to fullscreen.
            recRegion = string.Format("{0},{1},{2},{3}", region.Left, region.Top, region.Width, region.Height);

            // Each window coordinate is cast to int, dropping any fractional part: 100.7 becomes
            // 100.
            RecMainRegion = string.Format("{0},{1},{2},{3}", (int)ViewModelLocator.Instance.Main.WindowLeft, (int)ViewModelLocator.Instance.Main.WindowTop, (int)ViewModelLocator.Instance.Main.WindowWidth, (int)ViewModelLocator.Instance.Main.WindowHeight);

            // When the list is null, HistoryArea keeps the value it already had and is written
            // unchanged.
            if (UIRecOptions.HistoryRegionList != null)
            {
                HistoryArea = "";
                for (int i = 0; i < UIRecOptions.HistoryRegionList.Length; i++)
                {
                    Rectangle reg = UIRecOptions.HistoryRegionList[i];
                    // Slots with all four fields zero are skipped. The joined string therefore
                    // holds only real regions and never starts with a separator.
                    if (reg.Left != 0 || reg.Top != 0 || reg.Width != 0 || reg.Height != 0)
                    {
                        HistoryArea = HistoryArea == "" ? 
                            string.Format("{0},{1},{2},{3}", reg.Left, reg.Top, reg.Width, reg.Height) :
                            HistoryArea + ";" + string.Format("{0},{1},{2},{3}", reg.Left, reg.Top, reg.Width, reg.Height);
                    }
                }
            }

            // Uses the same skip rule and format as HistoryArea; only the source list differs.
            if (UIRecOptions.BackPressRegionList != null)
            {
                PressHistoryArea = "";
                for (int i = 0; i < UIRecOptions.BackPressRegionList.Count; i++)
                {
                    Rectangle reg = UIRecOptions.BackPressRegionList[i];
                    if (reg.Left != 0 || reg.Top != 0 || reg.Width != 0 || reg.Height != 0)
                    {
                        PressHistoryArea = PressHistoryArea == "" ?
                            string.Format("{0},{1},{2},{3}", reg.Left, reg.Top, reg.Width, reg.Height) :
                            PressHistoryArea + ";" + string.Format("{0},{1},{2},{3}", reg.Left, reg.Top, reg.Width, reg.Height);
                    }
                }
            }

            //记录音频设置
            isAudioDeviceInvalid = !UIRecOptions.CanRecordAudio;
            isAudioEnabled = UIRecOptions.RecordAudioEnabled;
            audioInput = UIRecOptions.SelectedAudioInput;
            systemAudioLevel = UIRecOptions.SystemAudioLevel;
            microphoneLevel = UIRecOptions.MicrophoneLevel;

            //记录摄像头设置
            webcamEnabled = UIRecOptions.RecordWebcamEnabled;
            // Empty when no webcam is selected, which SetLastRecordWebcamOnUI treats as nothing to
            // select.
            webcamDevice = WebcamModel.SelectedWebCamDevice?.Name ?? "";

            recordTipCount = CountTipsModel.TipMark;

            // Writes every field in one pass, including ones not refreshed above, such as
            // IsLefRightFlip.
            SaveToIniFile();
        }

        /// <summary>
        /// 加载上次录制的设置到设置页面
        /// </summary>
        public static void Load()
        {
            // The file must be read first, because every step after it reads the static fields it
            // fills.
            LoadFromIniFile();
            SetLastRecordOnUI();
            SetHistoryRecordArea();
            SetPressHistoryRecordArea();
        }

        /// <summary>
        /// 如果需要，进行自动录制
        /// </summary>
        public static void CheckAutoStartRec()
        {
            // Both the saved validity flag and the app setting are needed. Call after Load so that
            // recValid reflects the file.
            if (recValid && AppSettings.RecRecordOnStart)
            {
                if (recRegionMode == 2) //自动录制时录制区域设置为自定义时直接显示框
                {
                    SetToCustomMode();
                }

                // If the record model is ready, recording starts immediately. Otherwise the
                // handler starts it later and also reapplies audio and webcam once devices are
                // known.
                if (RecordModel.IsInitialized)
                {
                    UIRecOptions.StartRecCommand.Execute(null);
                }
                else
                {
                    RecordModel.InitializeDone += OnRecordModelInitializeDone;
                }
            }
        }

        /// <summary>
        /// 等待RecordModel初始化完成
        /// </summary>
        private static void OnRecordModelInitializeDone()
        {
            // Unsubscribing first means the handler runs at most once, even if InitializeDone
            // fires again.
            RecordModel.InitializeDone -= OnRecordModelInitializeDone;

            //由于录音设备是在RecordModel初始化中获取的，所以必须先等初始化完成，
            //否则如果缓存的录音设备不可用，会自动切换到有的设备（因为缓存）
            SetLastRecordAudioOnUI();
            SetLastRecordWebcamOnUI();

            UIRecOptions.StartRecCommand.Execute(null);
        }

        /// <summary>
        /// 把上次录制信息设置到主UI对应的录制设置选项中
        /// </summary>
        private static void SetLastRecordOnUI()
        {
            IsSettingLastRecord = true;
            //设置音频选项
            SetLastRecordAudioOnUI();

            // Game mode bypasses all region restoration. The flag is reset before this early
            // return so it is not left set.
            if (IsGameOn)
            {
                SetToGame();
                IsSettingLastRecord = false;
                return;
            }

            //设置录制区域选项
            UIRecOptions.RecordRegionEnabled = regionEnabled;
            // RecordOnDevice is restored as Fullscreen. Custom and AroundMouse both go through
            // SetToCustomMode. Mode values not listed leave the region options as they are.
            switch (recRegionMode)
            {
                case (int)RecordModel.SupportedRegionMode.Fullscreen:
                    SetToFullscreenMode();
                    break;
                case ((int)RecordModel.SupportedRegionMode.Custom):
                case ((int)RecordModel.SupportedRegionMode.AroundMouse):
                    SetToCustomMode();
                    break;
                case ((int)RecordModel.SupportedRegionMode.RecordOnDevice):
                    SetToFullscreenMode();
                    break;
                // SetToCustomMode sets Custom, or Fullscreen on fallback, before RegionMode is
                // overwritten with Window. These lines therefore must run in this order.
                case ((int)RecordModel.SupportedRegionMode.Window):
                    SetToCustomMode();
                    ViewModelLocator.Instance.Main.RecRegin.ShowLockWindowTip = true;
                    UIRecOptions.RegionMode = RecordModel.SupportedRegionMode.Window;
                    break;
            }

            IsSettingLastRecord = false;
        }

        /// <summary>
        /// 把上次录制信息设置到摄像头的对应的录制设置选项中
        /// </summary>
        private static void SetLastRecordAudioOnUI()
        {
            // When audio cannot be recorded, nothing is restored and the UI keeps its current
            // audio choices.
            if (UIRecOptions.CanRecordAudio)
            {
                //上次没有缓存声音输入设备
                if (string.IsNullOrEmpty(audioInput))
                {
                    //如果有系统播放器，则设置为默认输入
                    audioInput = RecordModel.HasAudioPlaybackDevice ? "System" : "Microphone";
                    // With no saved source, audio is turned on: system sound if a playback device
                    // exists, otherwise microphone.
                    isAudioEnabled = true;
                }
                else if (isAudioDeviceInvalid && audioInput == "None")//上次录制时音频设备不可用，这次可用则自动选择一个可用设备来录制
                {
                    if (RecordModel.HasAudioPlaybackDevice && RecordModel.HasAudioRecordingDevice) //两个都可用
                    {
                        audioInput = "Both";
                    }
                    else
                    {
                        audioInput = RecordModel.HasAudioPlaybackDevice ? "System" : "Microphone";
                    }
                    isAudioEnabled = true;
                }

                //设置已选的音频设备
                UIRecOptions.RecordAudioEnabled = isAudioEnabled;
                UIRecOptions.SystemAudioLevel = systemAudioLevel;
                UIRecOptions.MicrophoneLevel = microphoneLevel;

                //设置已选的音频输入源
                if (audioInput != "None")
                {
                    UIRecOptions.SetDefaultAudioInput(audioInput);
                }
            }
        }

        /// <summary>
        /// 把上次录制信息设置到主UI对应的录制设置选项中
        /// </summary>
        public static void SetLastRecordWebcamOnUI()
        {
            // Runs only when a webcam can be recorded. It selects the saved device by name and
            // then sets the webcam recording toggle off; the loaded webcamEnabled value is not
            // read.
            if (UIRecOptions.CanRecordWebcam)
            {
                //设置已选的摄像头设备，lastRecord.ini中存的设备不可用的话会默认选第一个设备
                if (!string.IsNullOrEmpty(webcamDevice))
                {
                    WebcamModel.SelectDeviceByName(webcamDevice);
                }

                //设置录制摄像头开关
                UIRecOptions.RecordWebcamEnabled = false;
            }
        }

        /// <summary>
        /// Passes the loaded history string to UIRecOptions as is; an empty string is passed
        /// through as well.
        /// </summary>
        private static void SetHistoryRecordArea()
        {
            UIRecOptions.SetHistoryRegion(HistoryArea);
        }

        /// <summary>
        /// Passes the loaded back-press history string to UIRecOptions unchanged.
        /// </summary>
        private static void SetPressHistoryRecordArea()
        {
            UIRecOptions.SetPressHistoryRegion(PressHistoryArea);
        }

        /// <summary>
        /// Uses the saved screen only if CheckScreenDeviceValid accepts it, otherwise the default
        /// screen's device name. It turns region recording on regardless of the saved regionEnabled
        /// value.
        /// </summary>
        private static void SetToFullscreenMode()
        {
            UIRecOptions.SelectedScreen = ScreenHelper.CheckScreenDeviceValid(screenDevice) ? screenDevice : ScreenHelper.DefaultScreen.DeviceName;
            UIRecOptions.RegionMode = RecordModel.SupportedRegionMode.Fullscreen;
            UIRecOptions.RecordRegionEnabled = true;
        }

        /// <summary>
        /// Rejects the saved rectangle, and falls back to fullscreen, if it is empty, not inside
        /// the union of all screen bounds, or outside the min/max width and height. For example, a
        /// region reaching past the right edge of the combined screens fails Contains.
        /// </summary>
        private static void SetToCustomMode()
        {
            Rectangle r = RectangleHelper.RectangleFromString(recRegion);

            //如果区域为空或不合法，则录制全屏
            if (r.IsEmpty || !ScreenHelper.GetAllScreenBounds().Contains(r) || 
                r.Width < UIRecOptions.MinRegionWidth || r.Width > UIRecOptions.MaxRegionWidth || 
                r.Height < UIRecOptions.MinRegionHeight || r.Height > UIRecOptions.MaxRegionHeight)
            {
                SetToFullscreenMode();
                return;
            }

            if (CutomModeSettingHandler != null)
            {
                CutomModeSettingHandler(r);
            }
            else
            {
                UIRecOptions.RegionMode = RecordModel.SupportedRegionMode.Custom;
                UIRecOptions.SelectedRegion = r;
            }

            UIRecOptions.RecordRegionEnabled = true;
        }

        /// <summary>
        /// Unlike SetToCustomMode, this clamps each dimension into the min/max range instead of
        /// rejecting the rectangle. A width above MaxRegionWidth becomes MaxRegionWidth while the
        /// origin is kept. Only an empty rectangle falls back to fullscreen.
        /// </summary>
        private static void SetToAroundMouse()
        {
            Rectangle r = RectangleHelper.RectangleFromString(recRegion);
            if (r.IsEmpty)
            {
                SetToFullscreenMode();
                return;
            }

            if (r.Width > UIRecOptions.MaxRegionWidth)
            {
                r.Width = UIRecOptions.MaxRegionWidth;
            }
            else if (r.Width < UIRecOptions.MinRegionWidth)
            {
                r.Width = UIRecOptions.MinRegionWidth;
            }

            if (r.Height > UIRecOptions.MaxRegionHeight)
            {
                r.Height = UIRecOptions.MaxRegionHeight;
            }
            else if (r.Height < UIRecOptions.MinRegionHeight)
            {
                r.Height = UIRecOptions.MinRegionHeight;
            }

            UIRecOptions.RegionMode = RecordModel.SupportedRegionMode.AroundMouse;
            UIRecOptions.SelectedRegion = r;
            UIRecOptions.RecordRegionEnabled = true;
        }

        /// <summary>
        /// Sets Fullscreen and game mode without touching the selected screen or the region-enabled
        /// flag.
        /// </summary>
        private static void SetToGame()
        {
            UIRecOptions.RegionMode = RecordModel.SupportedRegionMode.Fullscreen;
            UIRecOptions.GameModeOn = true;
        }

        /// <summary>
        /// Writes every field under the "Rec" section with the same key names that LoadFromIniFile
        /// reads.
        /// </summary>
        private static void SaveToIniFile()
        {
            Ini ini = new Ini(iniFilePath);
            ini.Write("Rec", "RecValid", recValid);
            ini.Write("Rec", "RecRegionMode", recRegionMode);
            ini.Write("Rec", "RegionEnabled", regionEnabled);
            ini.Write("Rec", "RecRegion", recRegion);
            ini.Write("Rec", "RecMainRegion", RecMainRegion);
            ini.Write("Rec", "ScreenDevice", screenDevice);
            ini.Write("Rec", "WebcamDevice", webcamDevice);
            ini.Write("Rec", "WebcamEnabled", webcamEnabled);
            ini.Write("Rec", "IsAudioDeviceInvalid", isAudioDeviceInvalid);
            ini.Write("Rec", "IsAudioEnabled", isAudioEnabled);
            ini.Write("Rec", "AudioInput", audioInput);
            ini.Write("Rec", "SystemAudioLevel", systemAudioLevel);
            ini.Write("Rec", "MicrophoneLevel", microphoneLevel);
            ini.Write("Rec", "HistoryArea", HistoryArea);
            ini.Write("Rec", "RecordTipCount", recordTipCount);
            ini.Write("Rec", "IsGameOn", IsGameOn);
            ini.Write("Rec", "PressHistoryArea", PressHistoryArea);
            ini.Write("Rec", "IsLefRightFlip", IsLefRightFlip);
        }


        /// <summary>
        /// Each Get supplies the value used when a key is missing. A fresh file therefore gives
        /// mode 1, region and audio enabled, both levels at 100, and auto-start off because
        /// RecValid is false.
        /// </summary>
        private static void LoadFromIniFile()
        {
            Ini ini = new Ini(iniFilePath);
            recValid = ini.Get("Rec", "RecValid", false);
            regionEnabled = ini.Get("Rec", "RegionEnabled", true);
            recRegion = ini.Get("Rec", "RecRegion", "");
            RecMainRegion = ini.Get("Rec", "RecMainRegion", "");
            recRegionMode = ini.Get("Rec", "RecRegionMode", 1);
            screenDevice = ini.Get("Rec", "ScreenDevice", "");
            webcamDevice = ini.Get("Rec", "WebcamDevice", "");
            webcamEnabled = ini.Get("Rec", "WebcamEnabled", false);
            isAudioDeviceInvalid = ini.Get("Rec", "IsAudioDeviceInvalid", false);
            isAudioEnabled = ini.Get("Rec", "IsAudioEnabled", true);
            audioInput = ini.Get("Rec", "AudioInput", "");
            systemAudioLevel = ini.Get("Rec", "SystemAudioLevel", 100);
            microphoneLevel = ini.Get("Rec", "MicrophoneLevel", 100);
            HistoryArea = ini.Get("Rec", "HistoryArea", "");
            recordTipCount = ini.Get("Rec", "RecordTipCount", 0);
            IsGameOn = ini.Get("Rec", "IsGameOn", false);
            PressHistoryArea = ini.Get("Rec", "PressHistoryArea", "");
            IsLefRightFlip = ini.Get("Rec", "IsLefRightFlip", false);
        }

    }
}
