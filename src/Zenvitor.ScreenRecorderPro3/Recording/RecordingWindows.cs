/*
 * Drives the different recording modes over the shared Rec engine. AbstractRecord keeps a
 * per-instance Rec.Option that subclasses fill from AppSettings and their own targets;
 * StartRecording then copies it field by field into the global Rec.Options, lets subclasses adjust
 * through OnRecOptionsSet, and calls Rec.Start. Each DoRecording follows the same order: refresh
 * options (full refresh on a new begin, otherwise only the cut update), confirm Rec is stopped,
 * check its target, show any border window and countdown, then start. Callers set targets such as
 * RecordRect, WebcamDevice or WindowHandleToRecord before DoRecording.
 */
using Zenvitor.ScreenRecorderPro3.Forms;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;
using Zenvitor.Utils.Record;
using log4net;
using System;
using System.Drawing;
using System.Windows;

namespace Zenvitor.ScreenRecorderPro3.Recording
{
    /// <summary>
    /// Base of the recording modes; the Support and visibility properties default to false and
    /// subclasses turn on what they offer.
    /// </summary>
    abstract class AbstractRecord : IRecord
    {
        protected ILog log;

        public abstract bool DoRecording();

        public Rec.Option RecOptions { get { return this.recOptions; } }
        public virtual bool SupportEdit { get { return false; } }
        public virtual bool SupportScreenshot { get { return false; } }
        public virtual bool SupportZoom { get { return false; } }
        public virtual bool SupportSpotLight { get { return false; } }
        public virtual bool ToolbarVisible { get { return false; } }
        public virtual bool HasMovingGripper { get; set; }
        public virtual bool IntersectInterface { get { return false; } }
        public virtual bool NeedShowHotkeyReminder { get { return false; } }
        public bool RunInBackground { get; set; }
        public bool ResotoreInterface { get; set; }
        public string FileFormat { get; set; }
        public string ScreenDevice { get; set; }
        public object Tag { get; set; }
        public bool IsTrialLimited { get; set; }
        public virtual void ShowToolbar(bool show) { }
        public RecordCreateType CreateType { get; set; }

        public virtual void HideMovingGripper() { }

        public virtual void MoveRecRegionToLocation(int x, int y) { }

        public string RecordGuid { get; set; }

        public Action NotifyScreenshotSuccessHandler { get; set; }

        /// <summary>
        /// This object is only the editable source; Rec reads its own Rec.Options, which
        /// SetRealRecOptions fills at start time.
        /// </summary>
        private Rec.Option recOptions = new Rec.Option();

        public AbstractRecord()
        {
            log = LogManager.GetLogger(this.GetType());
            SetSelfDefaultRecOptions();
            this.RunInBackground = false;
            this.ResotoreInterface = false;
            this.CreateType = RecordCreateType.Unknown;
            // The id is the first eight bytes of a new GUID read as a signed 64-bit number, so the
            // text may begin with a minus sign.
            this.RecordGuid = BitConverter.ToInt64(Guid.NewGuid().ToByteArray(), 0).ToString();
        }

        protected void SetSelfDefaultRecOptions()
        {
            // Starts with no output file, an empty region, no watermark text and a stop by the
            // user; callers fill these in.
            RecOptions.OutputFile = "";
            RecOptions.RecordRect = Rectangle.Empty;
            RecOptions.WatermarkText = "";
            RecOptions.StopType = enumRecStopType.StopByUser;
        }

        /// <summary>
        /// Rebuilds the mouse, video and desktop options from AppSettings; DoRecording calls it
        /// only when RecordManager.IsNewBegin is true.
        /// </summary>
        protected void UpdateSelfRecOptions()
        {
            RecOptions.MouseOptions.Enable = AppSettings.RecIncludeMouse;
            RecOptions.MouseOptions.AnimateMouseButtons = AppSettings.RecAnimateButtonEnabled;
            RecOptions.MouseOptions.AnimateMouseClicks = AppSettings.RecAnimateClickEnabled;
            RecOptions.MouseOptions.AnimationDuration = AppSettings.RecAnimateDuration;
            RecOptions.MouseOptions.LeftClickAnimationColor = AppSettings.RecAnimateLeftColor;
            RecOptions.MouseOptions.RightClickAnimationColor = AppSettings.RecAnimateRightColor;
            RecOptions.MouseOptions.ClickAnimationOpacity = AppSettings.RecAnimationOpacity;
            RecOptions.MouseOptions.MouseHotSpotColor = AppSettings.RecHotspotColor;
            RecOptions.MouseOptions.MouseHotSpotOpacity = AppSettings.RecHotspotOpacity;
            // Both the spot and the click animation radius are half the configured hotspot size,
            // so a size of 40 gives radius 20.
            RecOptions.MouseOptions.MouseSpotRadius = AppSettings.RecHotspotSize / 2;
            RecOptions.MouseOptions.MouseAnimationRadius = AppSettings.RecHotspotSize / 2;
            RecOptions.MouseOptions.ShowMouseHotSpot = AppSettings.RecHotspotEnabled;
            RecOptions.VideoBitrate = AppSettings.RecVideoBitrate;
            // GetVideoCodec also fills FileFormat from the output file's extension when it is
            // still empty.
            RecOptions.VideoCodec = GetVideoCodec();
            RecOptions.Priority = GetVideoPriority();
            //强制24帧
            RecOptions.VideoFramerate = RecOptions.Priority == enumPriority.Quality ?
                (AppSettings.RecVideoFrameRate < 24 ? 24 : AppSettings.RecVideoFrameRate)
                : AppSettings.RecVideoFrameRate;
            // Together with the Quality floor above: Quality at 15 fps gives 24 and at 30 stays
            // 30, while the GIF codec always takes the configured rate, so Quality GIF at 15 stays
            // 15.
            RecOptions.VideoFramerate = RecOptions.VideoCodec == "GIF" ? AppSettings.RecVideoFrameRate : RecOptions.VideoFramerate;
            RecOptions.FullScreenDevice = ScreenDevice;
            RecOptions.HideScreenSaver = AppSettings.RecDisableScreenSaver;
            RecOptions.HideDesktop = AppSettings.RecHideDesktopIcons;
            RecOptions.HideTaskBar = AppSettings.RecHideSystemTaskbar;
            RecOptions.PlaySoundTip = AppSettings.RecBeepOnStartStop;
            RecOptions.SetTemp = AppSettings.RecSetTempFile;
            log.InfoFormat("Priority: {0}, AudioQuality: {1}.", RecOptions.Priority.ToString(), RecOptions.AudioQuality.ToString());
        }

        /// <summary>
        /// For a continued recording only the start and stop sound is turned off; every other
        /// option stays as the previous run left it.
        /// </summary>
        protected void UpdateCutRecOptions()
        {
            RecOptions.PlaySoundTip = false;
            log.InfoFormat("After AutoCut Update.");
        }

        protected bool StartRecording(string from = "")
        {
            // Refuses to start while Rec is in any state other than Stopped.
            if (Rec.Status != enumRecStatus.Stopped)
            {
                return false;
            }

            try
            {
                // clone to actual REC options
                SetRealRecOptions();
                // Goes through the virtual RecStart so subclasses can change how the engine
                // starts.
                var errorCode = RecStart();
                if (errorCode == enumErrorCode.NoError)
                {
                    return true;
                }
                else
                {
                    log.ErrorFormat("Error in starting recording, error {0}.", errorCode.ToString());
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Failed to start recording, error: {0}", ex.Message);
            }

            // Reached for both a start error code and an exception; each is logged before false is
            // returned.
            return false;
        }

        protected virtual enumErrorCode RecStart()
        {
            return Rec.Start();
        }

        /// <summary>
        /// Copies every option into the global Rec.Options, which all record instances share, so
        /// the last instance to start decides the engine's settings.
        /// </summary>
        private void SetRealRecOptions()
        {
            Rec.Options.AudioFormat = RecOptions.AudioFormat;
            Rec.Options.AudioInput = RecOptions.AudioInput;
            Rec.Options.AudioSystemDevice = RecOptions.AudioSystemDevice;
            Rec.Options.AudioSystemLevel = RecOptions.AudioSystemLevel;
            Rec.Options.AudioMicrophoneDevice = RecOptions.AudioMicrophoneDevice;
            Rec.Options.AudioMicrophoneLevel = RecOptions.AudioMicrophoneLevel;
            Rec.Options.AudioQuality = RecOptions.AudioQuality;
            Rec.Options.MouseOptions.Enable = RecOptions.MouseOptions.Enable;
            Rec.Options.MouseOptions.AnimateMouseButtons = RecOptions.MouseOptions.AnimateMouseButtons;
            Rec.Options.MouseOptions.AnimateMouseClicks = RecOptions.MouseOptions.AnimateMouseClicks;
            Rec.Options.MouseOptions.AnimationDuration = RecOptions.MouseOptions.AnimationDuration;
            Rec.Options.MouseOptions.LeftClickAnimationColor = RecOptions.MouseOptions.LeftClickAnimationColor;
            Rec.Options.MouseOptions.MouseHotSpotColor = RecOptions.MouseOptions.MouseHotSpotColor;
            Rec.Options.MouseOptions.MouseSpotRadius = RecOptions.MouseOptions.MouseSpotRadius;
            Rec.Options.MouseOptions.MouseAnimationRadius = RecOptions.MouseOptions.MouseAnimationRadius;
            Rec.Options.MouseOptions.RightClickAnimationColor = RecOptions.MouseOptions.RightClickAnimationColor;
            Rec.Options.MouseOptions.ClickAnimationOpacity = RecOptions.MouseOptions.ClickAnimationOpacity;
            Rec.Options.MouseOptions.MouseHotSpotOpacity = RecOptions.MouseOptions.MouseHotSpotOpacity;
            Rec.Options.MouseOptions.ShowMouseHotSpot = RecOptions.MouseOptions.ShowMouseHotSpot;
            Rec.Options.HideScreenSaver = RecOptions.HideScreenSaver;
            Rec.Options.HideDesktop = RecOptions.HideDesktop;
            Rec.Options.HideTaskBar = RecOptions.HideTaskBar;
            Rec.Options.PlaySoundTip = RecOptions.PlaySoundTip;
            Rec.Options.OutputFile = RecOptions.OutputFile;
            Rec.Options.RecordRect = RecOptions.RecordRect;
            // A FullScreen request reaches the engine as a Region recording of RecordRect.
            Rec.Options.RecordType = RecOptions.RecordType == enumRecType.FullScreen ? enumRecType.Region : RecOptions.RecordType;
            Rec.Options.VideoBitrate = RecOptions.VideoBitrate;
            Rec.Options.VideoCodec = RecOptions.VideoCodec;
            Rec.Options.VideoFramerate = RecOptions.VideoFramerate;
            Rec.Options.Priority = RecOptions.Priority;
            Rec.Options.WebcamDevice = RecOptions.WebcamDevice;
            Rec.Options.WindowHandleToRecord = RecOptions.WindowHandleToRecord;
            Rec.Options.FullScreenDevice = RecOptions.FullScreenDevice;
            Rec.Options.SetTemp = RecOptions.SetTemp;

            Rec.Options.WatermarkText = RecOptions.WatermarkText;
            Rec.Options.WatermarkTextFont = RecOptions.WatermarkTextFont;
            Rec.Options.WatermarkTextPosition = RecOptions.WatermarkTextPosition;
            Rec.Options.WatermarkImage = RecOptions.WatermarkImage;
            Rec.Options.WatermarkImageBounds = RecOptions.WatermarkImageBounds;
            Rec.Options.WatermarkTextColor = RecOptions.WatermarkTextColor;
            Rec.Options.WatermarkStyle = RecOptions.WatermarkStyle;
            Rec.Options.WatermarkFontSize = RecOptions.WatermarkFontSize;

            Rec.Options.StopType = RecOptions.StopType;
            Rec.Options.StopForDuration = RecOptions.StopForDuration;
            // These capture, encoding and audio flags are read from AppSettings at start time and
            // never pass through RecOptions.
            Rec.Options.CaptureBlt = AppSettings.RecCaptureBlt;
            Rec.Options.ForceHDC = AppSettings.RecForceHDC;
            Rec.Options.ForceFps = AppSettings.RecForceFps;
            Rec.Options.AntiAliasing = AppSettings.RecAntiAliasing;
            // Hardware coding is used only when the setting is on and Rec reports support for it.
            Rec.Options.UseHardwareCoding = AppSettings.RecHardCode && Rec.SupportHarewareCoding;
            Rec.Options.UseDxgi = AppSettings.RecDXGI;

            // Microphone boost and denoise need both their setting and RegisterMgr.IsRegistered.
            Rec.Options.AudioMicrophoneBoost = AppSettings.RecAudioStronger && RegisterMgr.IsRegistered;
            Rec.Options.AudioMicrophoneDenoise = AppSettings.RecAudioNoiseReduction && RegisterMgr.IsRegistered;
            // The setting is multiplied by 1000, so 128 reaches the engine as 128000.
            Rec.Options.AudioBitrate = AppSettings.RecAudioBitrate * 1000;
            Rec.Options.AudioFrequency = AppSettings.RecAudioFrequency;

            Rec.Options.GameLostAutoStop = false;

            // Voice activity detection follows the noise reduction setting alone, without the
            // registration check above.
            RecAudio.SetVoiceActivityDetection(AppSettings.RecAudioNoiseReduction);
            // Called last so an override sees the fully copied Rec.Options and can change any of
            // them.
            OnRecOptionsSet();
        }

        virtual protected void OnRecOptionsSet()
        {
            // implemented by different record types
        }

        /// <summary>
        /// Same Stopped check as StartRecording, but it logs the blocking status and runs before a
        /// subclass shows any window.
        /// </summary>
        protected bool CheckStatusBeforeDoRecording()
        {
            if (Rec.Status == enumRecStatus.Stopped)
            {
                return true;
            }

            log.ErrorFormat("CheckStatusBeforeDoRecording failed, current status is {0}.", Rec.Status.ToString());
            return false;
        }

        /// <summary>
        /// Get the video codec by file format
        /// </summary>
        private string GetVideoCodec()
        {
            string videoCodec;

            // Example: an output file "clip.MKV" sets FileFormat to "mkv"; an output file with no
            // extension gives "mp4".
            if (String.IsNullOrEmpty(this.FileFormat))
            {
                string name;
                string ext;
                FileDirectoryHelper.GetFileTitleAndExt(RecOptions.OutputFile, out name, out ext);
                this.FileFormat = String.IsNullOrEmpty(ext) ? "mp4" : ext.ToLower();
            }
            videoCodec = CodecHelper.GetPreferredCodec(this.FileFormat);
            if (String.IsNullOrEmpty(videoCodec))
            {
                // With no stored preference the first codec Rec lists for the format is used and
                // saved as the preference, so later calls find it directly; an empty string comes
                // back when Rec lists none.
                string[] videoCodecs = RecVideo.GetVideoCodecs(this.FileFormat);
                videoCodec = videoCodecs.Length > 0 ? videoCodecs[0] : "";
                if (!String.IsNullOrEmpty(videoCodec))
                {
                    // set default video codec
                    CodecHelper.SetPreferredCodec(this.FileFormat, videoCodec);
                }
            }

            return videoCodec;
        }

        private enumPriority GetVideoPriority()
        {
            // The comparison is exact and case-sensitive; any other value, including null, gives
            // Balance.
            if (AppSettings.RecPriority == "Performance")
            {
                return enumPriority.Performance;
            }
            if (AppSettings.RecPriority == "Quality")
            {
                return enumPriority.Quality;
            }

            return enumPriority.Balance;
        }
    }

    /// <summary>
    /// Records a screen rectangle inside a RecBackgroundForm border and can turn into a full-screen
    /// recording when that rectangle is the whole single screen.
    /// </summary>
    class RegionRecord : AbstractRecord
    {
        private RecBackgroundForm recBkgWin;

        public RegionRecord() : base()
        {
            RecOptions.RecordType = enumRecType.Region;
            HasMovingGripper = true;
            NotifyScreenshotSuccessHandler = OnNotifyScreenshotSuccess;
        }

        public override bool SupportEdit { get { return true; } }
        public override bool SupportZoom { get { return true; } }
        public override bool SupportSpotLight { get { return true; } }
        public override bool SupportScreenshot { get { return true; } }
        public override bool IntersectInterface { get { return true; } }
        public override bool NeedShowHotkeyReminder { get { return true; } }

        public override void HideMovingGripper()
        {
            if (recBkgWin != null)
            {
                recBkgWin.HideMovingGripper();
            }
        }

        /// <summary>
        /// RecordRect must be set before this call; it is clipped to the screens and rejected if
        /// nothing remains.
        /// </summary>
        public override bool DoRecording()
        {
            if (RecordManager.IsNewBegin)
            {
                UpdateSelfRecOptions();
            }
            else
            {
                UpdateCutRecOptions();
            }

            if (!CheckStatusBeforeDoRecording())
            {
                return false;
            }

            // Region should intersect with screen bounds or it will cause Rec exceptions
            Rectangle visibleBounds = ScreenHelper.GetAllScreenBounds();
            // Rectangle is a struct, so the intersection is computed and assigned back to
            // RecordRect.
            if (!visibleBounds.Contains(RecOptions.RecordRect))
            {
                log.WarnFormat("Screen bounds not contains rec rect: {0}, {1}.", visibleBounds.ToString(), RecOptions.RecordRect.ToString());
                // Example: rect (-100,0,500,400) with bounds (0,0,1920,1080) becomes
                // (0,0,400,400); a rect wholly off-screen becomes empty and fails the size check
                // below.
                RecOptions.RecordRect = Rectangle.Intersect(RecOptions.RecordRect, visibleBounds);
                log.InfoFormat("Corped rec rect: {0}.", RecOptions.RecordRect.ToString());
            }
            if (RecOptions.RecordRect.Width == 0 || RecOptions.RecordRect.Height == 0)
            {
                log.ErrorFormat("Failed to do recording, region error: {0}", RecOptions.RecordRect.ToString());
                return false;
            }

            // A new border window is created on each call and keeps the region shown while
            // recording.
            recBkgWin = new RecBackgroundForm();
            recBkgWin.CanMoveRegion = AppSettings.RecEnableMoveRegion;
            recBkgWin.ShowAnimatingBorder = AppSettings.RecShowBoundary;
            recBkgWin.SetRecRegion(RecOptions.RecordRect);

            // Region record turns to fullscreen record when the region covers the whole screen.
            if (RecOptions.RecordRect == ScreenHelper.GetAllScreenBounds() && ScreenHelper.ScreenCount == 1)
            {
                // Only a single screen qualifies; across several screens a region covering all of
                // them stays a region, and moving and the animated border are switched off for
                // full screen.
                RecOptions.RecordType = enumRecType.FullScreen;
                RecOptions.FullScreenDevice = ScreenHelper.DefaultScreen.DeviceName;
                recBkgWin.CanMoveRegion = false;
                recBkgWin.ShowAnimatingBorder = false;
                recBkgWin.IsFullscreen = true;
            }

            // The countdown only appears for a new recording that is not running in the
            // background.
            if (RecordManager.IsNewBegin && AppSettings.RecShowCountdown && !RunInBackground)
            {
                RecCountdownWindow.ShowCountdown(ScreenHelper.GetHandleInsideScreenBounds(MainWindow.Instance.GetHandle(), false));
            }
            // The border window is shown before the engine starts.
            recBkgWin.Show();
            return StartRecording("region");
        }

        /// <summary>
        /// Does nothing until DoRecording has created the border window.
        /// </summary>
        public override void MoveRecRegionToLocation(int x, int y)
        {
            if (recBkgWin != null)
            {
                recBkgWin.MoveRecRegionToLocation(new System.Drawing.Point(x, y));
            }
        }

        /// <summary>
        /// Assigned to NotifyScreenshotSuccessHandler in the constructor; flickers the region after
        /// a screenshot once the border window exists.
        /// </summary>
        private void OnNotifyScreenshotSuccess()
        {
            if (recBkgWin != null)
            {
                recBkgWin.FlickerRecRegion();
            }
        }
    }

    /// <summary>
    /// Records from the webcam in RecOptions.WebcamDevice, with no border window.
    /// </summary>
    class WebcamRecord : AbstractRecord
    {
        public WebcamRecord() : base()
        {
            RecOptions.RecordType = enumRecType.Webcam;
        }

        public override bool SupportScreenshot { get { return true; } }

        public override bool DoRecording()
        {
            if (RecordManager.IsNewBegin)
            {
                UpdateSelfRecOptions();
            }
            else
            {
                UpdateCutRecOptions();
            }

            if (!CheckStatusBeforeDoRecording())
            {
                return false;
            }

            // No webcam device chosen means no recording, and nothing is logged.
            if (RecOptions.WebcamDevice == null)
            {
                return false;
            }

            if (RecordManager.IsNewBegin && AppSettings.RecShowCountdown && !RunInBackground)
            {
                // The camera view is collapsed while the countdown is shown and made visible again
                // afterwards.
                CameraRecordingViewModel.Instance.CameraRecordingVisibility = Visibility.Collapsed;
                RecCountdownWindow.ShowCountdown(ScreenHelper.GetHandleInsideScreenBounds(MainWindow.Instance.GetHandle(), false));
                CameraRecordingViewModel.Instance.CameraRecordingVisibility = Visibility.Visible;
            }

            return StartRecording("webcam");
        }
    }

    /// <summary>
    /// Records one window, marked by a RecBackgroundWindow, and falls back to a region recording
    /// when the window can no longer be recorded.
    /// </summary>
    class WindowRecord : AbstractRecord
    {
        private RecBackgroundWindow recBkgWin;

        public WindowRecord() : base()
        {
            RecOptions.RecordType = enumRecType.Window;
            HasMovingGripper = true;
            NotifyScreenshotSuccessHandler = OnNotifyScreenshotSuccess;
        }

        public override bool SupportEdit { get { return false; } }
        public override bool SupportZoom { get { return false; } }
        public override bool SupportSpotLight { get { return true; } }
        public override bool SupportScreenshot { get { return true; } }
        public override bool IntersectInterface { get { return false; } }
        public override bool NeedShowHotkeyReminder { get { return false; } }

        public override void HideMovingGripper()
        {
            if (recBkgWin != null)
            {
                recBkgWin.HideMovingGripper();
            }
        }

        public override bool DoRecording()
        {
            if (RecordManager.IsNewBegin)
            {
                UpdateSelfRecOptions();
            }
            else
            {
                UpdateCutRecOptions();
            }

            if (!CheckStatusBeforeDoRecording())
            {
                return false;
            }

            // An invalid window becomes a Region recording of RecordRect if that rectangle has
            // size; with an empty rectangle the call fails.
            IntPtr hwnd = RecOptions.WindowHandleToRecord;
            if (!WindowHelper.IsWindowValidForRecording(hwnd))
            {
                if (RecOptions.RecordRect.Width == 0 || RecOptions.RecordRect.Height == 0)
                {
                    log.ErrorFormat("Failed to start window record, not valid: {0}.", hwnd);
                    return false;
                }
                log.WarnFormat("Window not valid to do recording: {0}, will changed to region record.", hwnd);
                RecOptions.RecordType = enumRecType.Region;
            }

            recBkgWin = new RecBackgroundWindow();
            // The recorded area follows the window, so the user cannot drag it.
            recBkgWin.CanMoveRegion = false;
            recBkgWin.ShowAnimatingBorder = AppSettings.RecShowBoundary;
            recBkgWin.SetMonitorWindow(hwnd);

            if (RecordManager.IsNewBegin && AppSettings.RecShowCountdown && !RunInBackground)
            {
                RecCountdownWindow.ShowCountdown(ScreenHelper.GetHandleInsideScreenBounds(MainWindow.Instance.GetHandle(), false));
            }
            recBkgWin.Show();

            return StartRecording("window");
        }

        /// <summary>
        /// Assigned to NotifyScreenshotSuccessHandler in the constructor; flickers the border after
        /// a screenshot once the window exists.
        /// </summary>
        private void OnNotifyScreenshotSuccess()
        {
            if (recBkgWin != null)
            {
                recBkgWin.FlickerRecRegion();
            }
        }
    }
}
