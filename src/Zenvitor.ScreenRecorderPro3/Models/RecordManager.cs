/*
 * Runs one screen, audio, game or webcam recording session at a time on top of the static Rec
 * engine and keeps the app's shared recording state in static fields. StartRecording prepares
 * audio levels, watermark and trial limits, raises PreRec and asks the IRecord to run. The static
 * constructor routes every engine callback to the OnRec* handlers, which move curRecord, the
 * session id and the IsStarting/IsRecording/IsStopping/IsPaused flags forward and raise the change
 * events the UI listens to. Output files are added to RecordAVFileList while stopping and get
 * their real size, duration and thumbnail on completion. Auto-cut is a loop: OnRecording stops the
 * engine and parks the same record in newRecord with a new output path, and OnRecStopped starts it
 * again. OnRecCompleted waits on a per-session SessionIDStopDic entry that OnRecStopped sets, so
 * the stop work for a session is done before completion uses it.
 */
using Zenvitor.ScreenRecorderPro3.Globals;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models.RecordImp;
using Zenvitor.ScreenRecorderPro3.Models.WXFFMPEG;
using Zenvitor.ScreenRecorderPro3.Properties;
using Zenvitor.ScreenRecorderPro3.Recording;
using Zenvitor.ScreenRecorderPro3.Utilities;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Windows;
using Zenvitor.Utils.Record;
using log4net;
using System;
using System.CodeDom;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Media;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using static Zenvitor.Utils.Record.Rec;
using Zenvitor.LightEditorPro;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    internal static class RecordManager
    {
        /// <summary>
        /// Signature for PreRec; handlers receive the RecPreEventArgs built in StartRecording and
        /// can set its Cancel flag, which skips DoRecording and sends the start down the failure
        /// path.
        /// </summary>
        public delegate void RecPreEventHandler(RecPreEventArgs e);

        /// <summary>
        /// Signature for PostRec; StartRecording and OnRecError both raise it with a null file and
        /// the flags (true, false), while OnRecCompleted passes the finished file and whether
        /// recording continues.
        /// </summary>
        public delegate void RecPostEventHandler(RecPostEventArgs e);

        /// <summary>
        /// Signature for RecStarted, raised only after DoRecording has returned true, with the
        /// record that is now running.
        /// </summary>
        public delegate void RecStartedEventHandler(IRecord recordStarted);

        /// <summary>
        /// Optional handler called at the end of OnRecError with the failed session's output path
        /// (from knownRecords, or empty when unknown), the engine error code and the engine
        /// message.
        /// </summary>
        public static Action<string, enumErrorCode, string> RecErrorMessageHander;

        /// <summary>
        /// One delegate instance reused by every TakeRecordingScreenshot call; holding it in a
        /// static readonly field keeps it reachable for as long as the class is loaded.
        /// </summary>
        private static readonly Rec.TakeScreenshotCompleteCallback screenshotCompleteCallback = ScreenshotModel.OnRecScreenshotFileSavedCallback;

        private static readonly ILog log = LogManager.GetLogger(typeof(RecordManager));

        // 录制停止前，前次的wav文件可能还会继续保存数据，使用此值判断是否停止。
        public static Dictionary<string, bool> SessionIDStopDic = new Dictionary<string, bool>();

        /// <summary>
        /// Address of the pinned systemWaveDataValues array that the native system-audio reader
        /// writes into; IntPtr.Zero means no buffer has been pinned yet, which forces
        /// GetSystemAudioWaveData to allocate one.
        /// </summary>
        private static IntPtr systemWaveDataPtr = IntPtr.Zero;

        /// <summary>
        /// Address of the pinned micWaveDataValues array that the native microphone reader writes
        /// into; IntPtr.Zero forces GetMicAudioWaveData to allocate one.
        /// </summary>
        private static IntPtr micWaveDataPtr = IntPtr.Zero;

        /// <summary>
        /// Managed buffer behind systemWaveDataPtr; its length has to match the length last passed
        /// to WXSetListenWaveLength, because the native side writes that many values.
        /// </summary>
        private static int[] systemWaveDataValues;

        /// <summary>
        /// Managed buffer behind micWaveDataPtr, sized and pinned the same way as the system
        /// buffer.
        /// </summary>
        private static int[] micWaveDataValues;

        /// <summary>
        /// 是否是手动停止
        /// </summary>
        public static bool IsHandStop = false;
        /// <summary>
        /// Set in OnRecording when an auto-cut stops the engine; OnRecStopped reads it to restart
        /// newRecord, OnRecCompleted passes it on through PostRec and then clears it.
        /// </summary>
        private static bool isStoppedAutoCut;

        /// <summary>
        /// 是否 保存文件 如果为true 则一定是自动停止
        /// </summary>
        public static bool IsSaveFile = true;

        /// <summary>
        /// Last file-creation error reported by OnRecCreatFile; OnAdminRestart forwards it only for
        /// the six listed failure codes, so the Default value raises nothing.
        /// </summary>
        public static enumCreatFileError errorCreatFileType = enumCreatFileError.Default;

        /// <summary>
        /// Gets a value indicating whether [is manual stopped].
        /// </summary>
        /// <value>
        /// <c>true</c> if [is manual stopped]; otherwise, <c>false</c>.
        /// </value>
        public static bool IsStoppedAutoCut
        {
            get
            {
                return RecordManager.isStoppedAutoCut;
            }
        }

        /// <summary>
        /// True when no part of an auto-cut series has been saved yet, meaning this start begins a
        /// fresh recording rather than continuing a split; StartRecording applies trial limits and
        /// CountBehaviors sends configuration statistics only in that case.
        /// </summary>
        public static bool IsNewBegin
        {
            get
            {
                // A null model and an empty AutoCutFileList both count as a new beginning, for
                // example right after OnRecStopped clears the list at the end of an ordinary stop.
                return (CurrentAutoCutModel == null || CurrentAutoCutModel?.AutoCutFileList.Count < 1);
            }
        }

        /// <summary>
        /// Set true by StopRecording(bool) on its worker thread just before Rec.Stop, and reset by
        /// a successful StartRecording; OnRecCompleted uses it to finish every running schedule
        /// task after a manual stop.
        /// </summary>
        public static bool ManualStopped { get; private set; }
        /// <summary>
        /// Record to start again after an auto-cut; OnRecording stores the current record object
        /// here after giving it a new output path, and OnRecStopped passes it to StartRecording.
        /// </summary>
        private static IRecord newRecord = null;

        /// <summary>
        /// Maps an engine session identifier to its IRecord so GetOutputFilePath still resolves a
        /// path after curRecord has been cleared; this class adds entries in OnRecStart and does
        /// not remove them.
        /// </summary>
        private static Dictionary<string, IRecord> knownRecords = new Dictionary<string, IRecord>();
        /// <summary>
        /// Lock object for every read and write of knownRecords.
        /// </summary>
        private static object recordMutexObj = new object();
        /// <summary>
        /// Size of the reference canvas that saved watermark positions are expressed in;
        /// GetWaterMark and SetWaterMarkOptions divide saved values by these and multiply by the
        /// recording size, so 240 on the 480-wide canvas becomes 960 on a 1920-wide region.
        /// </summary>
        private static double WatermarkWidth = 480, WatermarkHeight = 270;
        /// <summary>
        /// Set in OnRecStopping when an unregistered copy stops through the Duration stop type,
        /// reset in each OnRecStart, and reported as autostop_recording ("1" or "0") in the
        /// completion statistics.
        /// </summary>
        public static bool IsTrialRecStop = false;

        #region Event
        /// <summary>
        /// Each event starts with an empty handler, so it can be raised without a null check even
        /// when nothing has subscribed.
        /// </summary>
        public static event RecPreEventHandler PreRec = e => { };

        public static event RecPostEventHandler PostRec = e => { };

        /// <summary>
        /// Raised by the EditRegion setter, and only when the value actually changes.
        /// </summary>
        public static event Action EditRegionChanged = () => { };
        /// <summary>
        /// The four Is*Changed events are raised from the private setters below, and only on a real
        /// transition, so a handler sees each state change once.
        /// </summary>
        public static event Action IsRecordingChanged = () => { };
        public static event Action IsStartingChanged = () => { };
        public static event Action IsStoppingChanged = () => { };
        public static event Action IsPausedChanged = () => { };

        /// <summary>
        /// MovingRegionBegin and MovingRegionEnd are raised by SetMovingRegion, only while a Region
        /// recording is running.
        /// </summary>
        public static event Action MovingRegionBegin = () => { };
        public static event Action MovingRegionEnd = () => { };

        /// <summary>
        /// 录制类型切换事件
        /// </summary>
        public static event Action RecordingTypeChanged = () => { };

        /// <summary>
        /// 创建文件失败
        /// </summary>
        public static event Action<int> CreatFileFailed = a => { };

        /// <summary>
        /// 开始录制
        /// </summary>
        public static event RecStartedEventHandler RecStarted = a => { };

        #endregion

        #region Properties
        private static System.Timers.Timer cpuTimer;
        /// <summary>
        /// Counts of CPU-load samples taken by OnCpuTimerElapsed, keyed by ten-point load band;
        /// CountBehaviors clears it when a new screen, game or window recording begins.
        /// </summary>
        static Dictionary<string, int> dicCpu = new Dictionary<string, int>();
        /// <summary>
        /// While true, each OnRecording tick stops the engine instead of running the auto-cut
        /// checks, and OnRecStopped will not restart newRecord.
        /// </summary>
        public static bool IsOnStopTime { get; set; }
        private static bool isStarting = false;

        /// <summary>
        /// Guards StartRecording against re-entry; it is true from just after the argument checks
        /// until DoRecording succeeds or the start fails, and every failure path resets it.
        /// </summary>
        public static bool IsStarting
        {
            get
            {
                return isStarting;
            }
            private set
            {
                if (isStarting != value)
                {
                    isStarting = value;
                    IsStartingChanged();
                }
            }
        }

        private static bool isStopping = false;

        /// <summary>
        /// True from OnRecStopping until OnRecStopped or OnRecError; StartRecording refuses to
        /// start while it is set, and the pause, resume, stop and cancel calls skip the engine.
        /// </summary>
        public static bool IsStopping
        {
            get
            {
                return isStopping;
            }
            private set
            {
                if (isStopping != value)
                {
                    isStopping = value;
                    IsStoppingChanged();
                }
            }
        }

        private static bool isRecording = false;

        /// <summary>
        /// True from OnRecStart until OnRecStopped or OnRecError, not from StartRecording; a start
        /// that is still counting down is tracked by IsStarting instead.
        /// </summary>
        public static bool IsRecording
        {
            get
            {
                return isRecording;
            }
            private set
            {
                if (isRecording != value)
                {
                    isRecording = value;
                    IsRecordingChanged();
                }
            }
        }

        private static bool isPaused = false;

        /// <summary>
        /// Follows the engine's OnRecPaused and OnRecResume callbacks and is reset when a session
        /// stops or fails; PauseOrResume uses it to choose the action.
        /// </summary>
        public static bool IsPaused
        {
            get
            {
                return isPaused;
            }
            private set
            {
                if (isPaused != value)
                {
                    isPaused = value;
                    IsPausedChanged();
                }
            }
        }

        /// <summary>
        /// Base name last generated by GetDefaultOutputFileName when no prefix was given and no
        /// auto-cut part existed yet.
        /// </summary>
        private static string defaultDateRuleName = "";

        public static string DefaultDateRuleName
        {
            get { return defaultDateRuleName; }
        }

        /// <summary>
        /// Engine session identifier of the running recording, set in OnRecStart and emptied when
        /// the session stops or fails.
        /// </summary>
        public static string RecordingSecession { get; private set; }

        /// <summary>
        /// Fixed key under which BehaviorStatistics.AddNewCount collects counters that are not tied
        /// to a single recording session.
        /// </summary>
        public static string EmptySecession { get; } = "empty_recording";

        /// <summary>
        /// The record being started or run; set at the beginning of StartRecording and cleared on a
        /// failed start, on an engine error and in OnRecStopped, so callbacks that arrive after
        /// stopping see null.
        /// </summary>
        private static IRecord curRecord = null;

        public static IRecord CurRecord
        {
            get { return curRecord; }
        }

        /// <summary>
        /// Selected capture category; the setter always raises RecordingTypeChanged, even when the
        /// new value equals the old one.
        /// </summary>
        private static RecordType recordingType = RecordType.Vedio;

        /// <summary>
        /// 切换当前的录制类型
        /// </summary>
        public static RecordType RecordingType
        {
            get { return recordingType; }
            set
            {
                recordingType = value;
                RecordingTypeChanged();
            }
        }

        /// <summary>
        /// Created in the static constructor; holds the files of the current auto-cut series and
        /// the base name that later parts reuse.
        /// </summary>
        private static AutoCutModel currentAutoCutModel = null;

        public static AutoCutModel CurrentAutoCutModel
        {
            get { return currentAutoCutModel; }
        }

        private static Rectangle editRegion = Rectangle.Empty;

        /// <summary>
        /// StartRecording resets this to Rectangle.Empty before each recording, raising
        /// EditRegionChanged if a region was set.
        /// </summary>
        public static Rectangle EditRegion
        {
            get { return editRegion; }
            set
            {
                if (editRegion != value)
                {
                    editRegion = value;
                    EditRegionChanged();
                }
            }
        }

        /// <summary>
        /// Region of the active record, or Rectangle.Empty while nothing is being started or
        /// recorded.
        /// </summary>
        public static Rectangle CurRecordRegion
        {
            get
            {
                if (curRecord != null)
                {
                    return curRecord.RecOptions.RecordRect;
                }
                return Rectangle.Empty;
            }
        }

        #endregion

        #region Constructors
        /// <summary>
        /// Runs once before the class is first used and subscribes every engine callback, so all
        /// sessions pass through the handlers below; it also creates the AutoCutModel that
        /// IsNewBegin and GetDefaultOutputFileName rely on.
        /// </summary>
        static RecordManager()
        {
            Rec.onStart += OnRecStart;
            Rec.onRecording += OnRecording;
            Rec.onError += OnRecError;
            Rec.onStopping += OnRecStopping;
            Rec.onStopped += OnRecStopped;
            Rec.onPaused += OnRecPaused;
            Rec.onResume += OnRecResume;
            Rec.onProcessing += OnRecProcessing;
            Rec.onCompleted += OnRecCompleted;
            Rec.onCreatFile += OnRecCreatFile;
            Rec.onAdminRestart += OnAdminRestart;

            // The field initialiser leaves the model null, so this check always creates it.
            if (currentAutoCutModel == null)
            {
                currentAutoCutModel = new AutoCutModel();
            }
        }
        #endregion

        #region Call back of rec callbacks
        /// <summary>
        /// Engine start callback: marks the session as recording, clears the trial-cut flags from
        /// the previous session, stores the session id and sends start statistics for the record
        /// that StartRecording placed in curRecord.
        /// </summary>
        private static void OnRecStart(string identify)
        {
            log.InfoFormat("OnRecStart {0}.", identify);

            IsRecording = true;
            UIRecOptions.IsCutTrailTime = false;
            IsTrialRecStop = false;
            RecordingSecession = identify;

            // 先也放到knownRecords中，避免因为某些原因录制文件夹未创建导致录制文件未被添加到列表中。
            lock (recordMutexObj)
            {
                // A duplicate identifier keeps the record it was first registered with; the lock
                // matches the one taken in GetKonwnRecord.
                if (!knownRecords.ContainsKey(identify))
                {
                    knownRecords.Add(identify, curRecord);
                }
            }

            UIRecOptions.Instance.SetRecShowTime();

            // CountBehaviors returns without sending anything when curRecord is null, and sends
            // the configuration only for the first part of a series, so auto-cut parts are not
            // counted as new recordings.
            CountBehaviors(curRecord, identify);

            //Fix Issue#ARCM-260: 使用自带截图功能然后再开始录制，帮助界面被录制进去了
            UIRecOptions.Instance.SetFullForegroundWindow(true);
        }

        /// <summary>
        /// Engine error callback: reports the failure through PostRec and statistics, resets all
        /// session state and empties the auto-cut list so the next start begins a new series with a
        /// new base name.
        /// </summary>
        private static void OnRecError(string identify, enumErrorCode erroCode, string message)
        {
            PostRec(new RecPostEventArgs(curRecord, null, true, false));

            // The statistics read curRecord's guid and type, so this has to run before curRecord
            // is cleared a few lines below.
            BehaviorStatistics.RealTimeSetDataNew(new Dictionary<string, string>()
            {
                {"record_guid", curRecord.RecordGuid},
                {"record_type", curRecord.RecOptions.RecordType.ToString()},
                {"record_statue", "record_error"},
                {"record_error_code",erroCode.ToString()},
                {"record_error_message",message}
            });
            curRecord = null;
            RecordingSecession = "";
            IsPaused = false;
            IsRecording = false;
            IsStopping = false;

            if (currentAutoCutModel != null)
            {
                currentAutoCutModel.AutoCutFileList.Clear();
            }

            // The path comes from knownRecords because curRecord has already been cleared; an
            // identifier that was never registered gives an empty string.
            if (RecErrorMessageHander != null)
            {
                RecErrorMessageHander(GetOutputFilePath(identify), erroCode, message);
            }
        }

        /// <summary>
        /// Engine stopping callback: opens a SessionIDStopDic entry, marks the session as stopping,
        /// may show the trial save dialog, starts the leftover-file watchdog and registers the
        /// output as a RecordAVFile in the global list and the current auto-cut series, unless the
        /// stop was a cancel or IsSaveFile was cleared.
        /// </summary>
        private static void OnRecStopping(string sessionID, enumRecStopType stopType, string outputFile, long millisecond)
        {
            // Creating the entry here, as false, is what makes OnRecCompleted wait for
            // OnRecStopped of the same session; a session with no entry is not waited for.
            if (!SessionIDStopDic.ContainsKey(sessionID))
            {
                SessionIDStopDic.Add(sessionID, false);
            }

            log.InfoFormat("OnRecStopping {0}, {1}, {2}.", sessionID, stopType, outputFile);
            IsStopping = true;
            // An empty output path ends the handler early: IsStopping stays true until
            // OnRecStopped, nothing is added to the file list, and IsSaveFile is not reset.
            if (string.IsNullOrEmpty(outputFile))
            {
                log.ErrorFormat("OnRecStopped got wrong file name, full path: { 0}.", outputFile);
                return;
            }
            // An unregistered copy that reached its Duration stop is remembered as a trial
            // auto-stop for the completion statistics.
            if (!RegisterMgr.IsRegistered && stopType == enumRecStopType.Duration)
            {
                //不对wps做特殊处理
                IsTrialRecStop = true;
            }
            // The two clauses differ only in their last test (Account.IsActived versus
            // App.CheckNative), so the dialog appears when the trial cut has not been made yet,
            // the elapsed time has reached the trial length, none of the three edition flags is
            // set, and either check fails. With TrialRecMinutes 3, a RecTime of 180 seconds or
            // more qualifies.
            if ((!UIRecOptions.IsCutTrailTime && UIRecOptions.Instance.RecTime >= RegisterMgr.TrialRecMinutes * 60 && !App.IsWPS && !App.IsDrateVan && !App.IsEvviria && !Account.IsActived)
                     || (!UIRecOptions.IsCutTrailTime && UIRecOptions.Instance.RecTime >= RegisterMgr.TrialRecMinutes * 60 && !App.IsWPS && !App.IsDrateVan && !App.IsEvviria && !App.CheckNative))
            {
                // Dispatcher.Invoke runs the window code on the UI thread and blocks this callback
                // until that delegate returns.
                Application.Current.Dispatcher.Invoke(() =>
                {
                    ViewModelLocator.Instance.Main.ActivateWindow?.Invoke();
                    ViewModelLocator.Instance.Main.UpdateMainLocation();

                    TrialSaveFileDialogHelper.Show(ViewModelLocator.Instance.Main);
                });
            }
            // Prefers the path stored on the current record and falls back to the engine's path,
            // then starts the background check for an output that still carries the encryption
            // extension.
            CheckStopResult(CurRecord != null ? CurRecord.RecOptions.OutputFile : outputFile);
            if (stopType != enumRecStopType.Cancel && IsSaveFile)
            {
                // The entry copies bitrate, frame rate and priority from the record options so the
                // list can show them before OnRecCompleted fills in size and duration.
                var avfile = new RecordAVFile(outputFile, false);
                if (curRecord != null)
                {
                    curRecord.RecOptions.OutputFile = outputFile;
                    avfile.Bitrate = curRecord.RecOptions.VideoBitrate;
                    avfile.Fps = curRecord.RecOptions.VideoFramerate;
                    avfile.RecPriority = curRecord.RecOptions.Priority;
                }

                RecordAVFileList.Add(avfile, true, 0);

                // Adding the file to AutoCutFileList makes IsNewBegin false and makes the next
                // generated name use the next Part number.
                if (currentAutoCutModel != null)
                {
                    currentAutoCutModel.AutoCutFileList.Add(avfile);
                }
            }
            // IsSaveFile is one-shot: whatever cleared it only suppresses the file entry for this
            // single stop.
            IsSaveFile = true;
        }

        /// <summary>
        /// Engine stopped callback: keeps or clears the trial flag, reports the stop, resets
        /// session state, then either starts newRecord for an auto-cut or ends the series, and
        /// finally marks the session done for OnRecCompleted.
        /// </summary>
        private static void OnRecStopped(string identify, enumRecStopType stopType, string outputFile)
        {
            log.InfoFormat("OnRecStopped {0}, {1}, {2}.", identify, stopType, outputFile);

            if (curRecord != null && curRecord.IsTrialLimited)
            {
                // IsTrialLimited survives only when the Duration stop type ended a recording that
                // was not an auto-cut, which is how the trial length cuts a recording.
                if (!IsStoppedAutoCut && stopType != enumRecStopType.Duration)
                {
                    curRecord.IsTrialLimited = false;
                }
            }

            // Stops caused by auto-cut are not reported, since the series continues with a new
            // part.
            if (curRecord != null && !IsStoppedAutoCut)
            {
                BehaviorStatistics.RealTimeSetDataNew(new Dictionary<string, string>()
                {
                    {"record_guid", curRecord.RecordGuid},
                    {"record_type", curRecord.RecOptions.RecordType.ToString()},
                    {"record_statue", "record_stopped"},
                    {"record_stop_type",stopType.ToString()},
                });
            }
            // State is reset before the restart below because StartRecording returns false while
            // IsRecording or IsStopping is still true.
            IsRecording = false;
            curRecord = null;
            RecordingSecession = "";
            IsPaused = false;
            IsStopping = false;

            // Restarts only when an auto-cut caused this stop, a record is waiting and no timed
            // stop is pending; the new start runs on the UI thread through the dispatcher, and
            // this callback waits for it.
            if (isStoppedAutoCut && newRecord != null && !IsOnStopTime)
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    StartRecording(newRecord);
                    log.InfoFormat("AutoStart SUCCESS!!!");
                });
            }
            else
            {
                // Any other stop ends the series: the part list is cleared so the next start is a
                // new beginning with a freshly generated base name.
                if (currentAutoCutModel != null)
                {
                    currentAutoCutModel.AutoCutFileList.Clear();

                    if (!App.IsDebugMode)
                    {
                        // Outside debug mode, the start/stop hotkey hint image and text are shown
                        // again on the hooked game overlay.
                        RecGame.SetGameShowingImageText(Resources.f7Logo, AppSettings.HotkeyRecStartStop, 20, (RecGame.HookedGameVisualWidth - 200), null, 0, 0, 0);
                    }
                }
            }

            // Setting the entry to true releases the wait loop in OnRecCompleted for this session.
            if (SessionIDStopDic.ContainsKey(identify))
            {
                SessionIDStopDic[identify] = true;
            }
        }

        /// <summary>
        /// Engine pause callback; the UI pause state changes only here, after the engine confirms,
        /// not when PauseRecording is called.
        /// </summary>
        private static void OnRecPaused(string identify, long millisecond)
        {
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_floatmenu, WpsSendKey.click, "pause");
            IsPaused = true;
        }

        /// <summary>
        /// Engine resume callback; clears IsPaused after the engine confirms the resume.
        /// </summary>
        private static void OnRecResume(string identify)
        {
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_floatmenu, WpsSendKey.click, "continue");
            IsPaused = false;
        }

        /// <summary>
        /// Muxing progress callback: the list entry's Size and Duration temporarily hold negative
        /// markers instead of real values, -101 while percent is 0 or less and the negated percent
        /// otherwise, so 35 percent gives -35.
        /// </summary>
        private static void OnRecProcessing(string sessionID, int percent, string videoFile, string audioFile, string outputFile)
        {
            if (string.IsNullOrEmpty(outputFile))
            {
                log.ErrorFormat("OnRecProcessing got empty output file path.");
                return;
            }

            var avfile = RecordAVFileList.FindFile(outputFile);
            if (avfile != null)
            {
                avfile.Size = percent <= 0 ? -101 /*WaitForSaving*/: -percent;// Waiting the MuxerFinished callback.
                avfile.Duration = (percent <= 0 ? -101 : -percent).ToString();
            }
        }

        /// <summary>
        /// Engine completion callback: waits for the matching OnRecStopped, removes the session's
        /// temp marker and fills in the finished list entry. Unregistered copies past the trial cut
        /// get a 60-second copy made with ffmpeg, while the original goes to EncryptionEvent; other
        /// copies get real size, duration, a thumbnail and statistics. Afterwards it clears the
        /// auto-cut flag, runs any pending completion action, restarts the SetDisplay helpers and
        /// may show a trial notice.
        /// </summary>
        private static void OnRecCompleted(string sessionID, MediaInfo mi)
        {
            log.InfoFormat("OnRecCompleted, {0}.", sessionID);
            BehaviorStatistics.RealTimeSetDataNew("sucess_recording", "1");

            // A null MediaInfo ends the handler after the success counter, so the list save,
            // PostRec, the auto-cut reset and the helper restarts below are all skipped.
            if (mi == null)
            {
                return;
            }
            // Waits at most 20 × 200 ms = 4 seconds for OnRecStopped to mark the session, then
            // continues whether or not it has.
            if (SessionIDStopDic.ContainsKey(sessionID))
            {
                for (int i = 0; !SessionIDStopDic[sessionID] && i < 20; i++)
                {
                    Thread.Sleep(200);
                }
            }

            // The marker written by CreateTempFileInAppdata is named after the output file, so it
            // can be found from mi.FileName alone.
            DeleteTempFileInAppdate(mi.FileName);
            var file = RecordAVFileList.FindFile(mi.FileName);
            string filePicName = "";

            // file is the entry added in OnRecStopping; when the list has no entry for this path,
            // only the list save and PostRec in the else branch run.
            if (file != null)
            {
                // Same shape as the dialog test in OnRecStopping, but here IsCutTrailTime must
                // already be true; the clauses again differ only in Account.IsActived versus
                // App.CheckNative.
                if ((UIRecOptions.IsCutTrailTime && !App.IsWPS && !App.IsEvviria && !App.IsDrateVan && !Account.IsActived) ||
                                         (UIRecOptions.IsCutTrailTime && !App.IsWPS && !App.IsEvviria && !App.IsDrateVan && !App.CheckNative))
                {
                    RecordAVFile avf = null;
                    try
                    {
                        bool result = false;
                        // The cut copy is named from the current time to the second plus the
                        // configured output extension and is written into the output folder.
                        string tempFile = DateTime.Now.ToString("yyyyMMdd_HHmmss") + "." + AppSettings.OutputVideoFileFormat.ToLower();
                        string outputFile = "";
                        if (file.IsAudio)
                        {
                            tempFile = DateTime.Now.ToString("yyyyMMdd_HHmmss") + "." + AppSettings.OutputAudioFileFormat.ToLower();
                            outputFile = Path.Combine(AppSettings.OutputSaveDir, tempFile);
                            // ffmpeg options: -ss 0 and -t 60 take the first 60 seconds, -c copy
                            // copies the streams without re-encoding, and -y overwrites an
                            // existing target.
                            string cmd = $"-ss 0 -t 60 -i \"{file.FullPath}\" -c copy \"{outputFile}\" -y";
                            FFmpegConvert il = new FFmpegConvert();
                            result = il.StartConvert(cmd, 100, 0, null);
                        }
                        else
                        {
                            outputFile = Path.Combine(AppSettings.OutputSaveDir, tempFile);
                            // The video path goes through the native ffmpeg wrapper, with the
                            // program name as the first token; a return value of 0 counts as
                            // success.
                            string cmd = $"ffmpeg -ss 0 -t 60 -i \"{file.FullPath}\" -c copy \"{outputFile}\" -y";
                            result = WXMediaInfoLib.FfmpegExeProcess2Wrap(cmd) == 0;
                        }
                        if (result)
                        {
                            avf = new RecordAVFile(outputFile, false);
                            int error = 0;
                            // A media-info handle on the cut file supplies its real bitrate, frame
                            // rate, size and duration; duration is divided by 1000, so 60000 is
                            // stored as "60".
                            IntPtr info = WXMediaInfoLib.WXMediaInfoCreateFast(outputFile, ref error);
                            if (error == 0)
                            {
                                long bitRate = WXMediaInfoLib.WXMediaInfoGetVideoBitrate(info);
                                double fps = WXMediaInfoLib.WXMediaInfoGetVideoAvgFps(info);
                                long size = WXMediaInfoLib.WXMediaInfoGetFileSize(info);
                                long duration = WXMediaInfoLib.WXMediaInfoGetFileDuration(info);
                                avf.Bitrate = bitRate;
                                avf.Fps = (float)fps;
                                avf.Size = size;
                                avf.Duration = (duration / 1000).ToString();
                                avf.CanOperate = true;
                                // The thumbnail is taken from the original full-length file rather
                                // than the cut, and only for non-audio AV files.
                                if (avf.FileProperties == enumFilePropertity.AVFiles && !file.IsAudio)
                                {
                                    IntPtr srcInfo = WXMediaInfoLib.WXMediaInfoCreateFast(file.FullPath, ref error);
                                    if (srcInfo != IntPtr.Zero)
                                    {
                                        string picPath = DateTime.Now.ToString("yyyyMMdd_HHmmss") + ".jpg";
                                        string tempPath = System.IO.Path.Combine(AppSettings.UserAppDataPath, "videoPic\\");
                                        if (FileDirectoryHelper.CreatPath(tempPath))
                                        {
                                            picPath = System.IO.Path.Combine(tempPath, picPath);
                                            error = WXMediaInfoLib.WXMediaInfoGetCusPicture(srcInfo, picPath, 102);
                                            avf.FilePicName = picPath;
                                        }
                                        WXMediaInfoLib.WXMediaInfoDestroy(srcInfo);
                                    }
                                    Dictionary<string, string> list = new Dictionary<string, string>();
                                    // Size in megabytes rounded to four places, for example
                                    // 5,242,880 bytes gives 5.
                                    double sizeM = Math.Round((avf.Size * 1.0 / 1024.0 / 1024.0), 4);
                                    list.Add("recording_file_size", sizeM.ToString());
                                    list.Add("recording_time", avf.Duration.ToString());
                                    list.Add("autostop_recording", IsTrialRecStop ? "1" : "0");
                                    BehaviorStatistics.RealTimeSetDataNew(list);
                                }

                                // FileRenewName points to a time-named file in a per-machine
                                // folder under CommonApplicationData, and the same path reaches
                                // EncryptionEvent through filePicName.
                                string tempPath2 = string.Format("{0}\\Zenvitor\\{1}\\", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "DormemexREC");
                                if (FileDirectoryHelper.CreatPath(tempPath2))
                                {
                                    string outname = DateTime.Now.ToString("yyyyMMdd_HHmmss") + AppSettings.EncryptionExtension;
                                    avf.FileRenewName = System.IO.Path.Combine(tempPath2, outname);
                                    filePicName = avf.FileRenewName;
                                }
                                RecordAVFileList.Add(avf);
                                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_floatmenu, WpsSendKey.file_duration, avf.Duration.ToString());
                                WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_floatmenu, WpsSendKey.file_size, avf.Size.ToString());
                                if (avf.Size > 0)
                                {
                                    BehaviorStatistics.RealTimeSetDataNew("creat_file_success_mainlist", "1");
                                }
                            }
                            // The handle is released whether or not the read succeeded, as long as
                            // one was created.
                            if (info != IntPtr.Zero)
                                WXMediaInfoLib.WXMediaInfoDestroy(info);
                            // EncryptionEvent runs for the original file on the success, failure
                            // and exception paths alike, so the full recording is always handed
                            // on.
                            UIRecOptions.Instance.EncryptionEvent(file, filePicName, true);
                        }
                        else
                        {
                            UIRecOptions.Instance.EncryptionEvent(file, filePicName, true);
                        }
                    }
                    catch (Exception ex)
                    {
                        log.ErrorFormat("OnRecCompleted error: {0}", ex.ToString());
                        UIRecOptions.Instance.EncryptionEvent(file, filePicName, true);
                    }
                    // The list is saved and PostRec is raised even after an exception; PostRec
                    // reports the cut copy (avf), which stays null when the cut failed.
                    RecordAVFileList.Save();
                    PostRec(new RecPostEventArgs(curRecord, avf, false, isStoppedAutoCut));
                }
                else
                {
                    // Normal completion: the entry added in OnRecStopping gets its real size and
                    // duration and becomes operable.
                    file.Size = mi.SizeBytes;
                    // After the wait above, a count of 1 normally means the first part of an
                    // auto-cut series: an ordinary stop has already cleared the list in
                    // OnRecStopped, and later parts already carry a Part number in their generated
                    // names. With base name Rec1 the title becomes "Rec1 Part 1".
                    if (currentAutoCutModel != null && currentAutoCutModel.AutoCutFileList.Count == 1)
                    {
                        file.FileTitle = string.Format("{0} Part {1}", currentAutoCutModel.DefaultName, "1");
                    }
                    file.Duration = mi.Duration.ToString();
                    file.CanOperate = true;
                    double sizeM = Math.Round((mi.SizeBytes * 1.0 / 1024.0 / 1024.0), 4);
                    // Statistics and a thumbnail are produced only for video entries; audio files
                    // skip them but still report duration and size below.
                    if (file.FileProperties == enumFilePropertity.AVFiles && !file.IsAudio)
                    {
                        IntPtr ptr;
                        BehaviorStatistics.RealTimeSetDataNew(new Dictionary<string, string>()
                        {
                            {"recording_file_size", sizeM.ToString()},
                            {"recording_time", mi.Duration.ToString()},
                            { "autostop_recording", IsTrialRecStop ? "1" : "0"}
                        });

                        int error = 0;
                        ptr = WXMediaInfoLib.WXMediaInfoCreateFast(file.FullPath, ref error);
                        if (ptr != IntPtr.Zero)
                        {
                            string picPath = DateTime.Now.ToString("yyyyMMdd_HHmmss") + ".jpg";
                            string picDir = System.IO.Path.Combine(AppSettings.UserAppDataPath, "videoPic\\");
                            if (FileDirectoryHelper.CreatPath(picDir))
                            {
                                picPath = System.IO.Path.Combine(picDir, picPath);
                                error = WXMediaInfoLib.WXMediaInfoGetCusPicture(ptr, picPath, 102);
                                file.FilePicName = picPath;
                            }
                            WXMediaInfoLib.WXMediaInfoDestroy(ptr);
                        }
                    }

                    WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_floatmenu, WpsSendKey.file_duration, mi.Duration.ToString());
                    WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_floatmenu, WpsSendKey.file_size, sizeM.ToString());
                    if (file.Size > 0)
                    {
                        BehaviorStatistics.RealTimeSetDataNew("creat_file_success_mainlist", "1");
                    }

                    RecordAVFileList.Save();

                    // A manual stop also finishes every schedule task still marked Running, so it
                    // is not left running after the user ended the recording.
                    if (ManualStopped)
                    {
                        ScheduleTaskManager.TaskListArray
                            .Where(task => task.Status == ScheduleTask.TaskStatus.Running)
                            .ToList()
                            .ForEach(task => task.Stop(ScheduleTask.TaskStopReason.Finished));
                    }
                    // The last PostRec flag tells listeners whether recording carries on, either
                    // through an auto-cut restart or a schedule task that is still running.
                    bool hasRuningTask =
                      (isStoppedAutoCut || ScheduleTaskManager.TaskListArray.Any(task => task.Status == ScheduleTask.TaskStatus.Running));
                    PostRec(new RecPostEventArgs(curRecord, file, false, hasRuningTask));
                }

            }
            else
            {
                // No list entry for this file: the list is still saved, and PostRec gets a null
                // file.
                RecordAVFileList.Save();

                PostRec(new RecPostEventArgs(curRecord, file, false, isStoppedAutoCut));
            }

            // Reset after the part has been reported; OnRecording sets it again if the next part
            // is cut.
            isStoppedAutoCut = false;
            if (CurrentAutoCutModel != null)
            {
                CurrentAutoCutModel.UpdateFileTotal();
                // OnRecording sets HaveCompletedAction when a timed stop fires with an
                // AutoStopCompleteOption configured; the shutdown, sleep or exit action then runs
                // once and the flag is cleared.
                if (CurrentAutoCutModel.HaveCompletedAction)
                {
                    try
                    {
                        DoCompletedOption((ScheduleTask.TaskCompletedAction)AppSettings.AutoStopCompleteOption, currentAutoCutModel.DefaultName);
                    }
                    catch (Exception ex)
                    {
                        log.ErrorFormat("On doing AutoStopCompleteOption error." + ex.ToString());
                    }
                }

                CurrentAutoCutModel.HaveCompletedAction = false;
            }

            if (UIRecOptions.IsMainWindowSetDisplay)
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    ViewModelLocator.Instance.Main.SetDisplay(false);
                });
            }
            // Helper processes whose names contain SetDisplay32 or SetDisplay64 are killed and
            // restarted with a leading "1 " argument after recording, the counterpart of the "0 "
            // restart done in StartRecording; nothing is started when the matching App.arg string
            // is empty.
            KillProcess(new List<string> { "SetDisplay32", "SetDisplay64" });
            if (App.arg32.Length > 0)
            {
                log.Info("32");
                App.StartExe(32, "1 " + App.arg32);
            }
            if (App.arg64.Length > 0)
            {
                log.Info("64");
                App.StartExe(64, "1 " + App.arg64);
            }

            // For the WPS edition the method returns after the trial warning, so the Evviria check
            // below is skipped.
            if (App.IsWPS && !RegisterMgr.IsRegistered && (mi.Duration >= RegisterMgr.TrialRecMinutes * 60))
            {
                Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                {
                    RegisterMgr.WarnWpsTrial(WpsModel.IsLogined ? WpsTrialTipDialogViewModel.ContentType.VipOver : WpsTrialTipDialogViewModel.ContentType.TimeOver, "post_tips");
                }));
                return;
            }
            // Editions flagged App.IsEvviria get the same trial notice when an unregistered
            // recording lasted at least the trial length, for example 180 seconds with
            // TrialRecMinutes 3.
            if (App.IsEvviria && !RegisterMgr.IsRegistered && (mi.Duration >= RegisterMgr.TrialRecMinutes * 60))
            {
                Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                {
                    RegisterMgr.WarnWpsTrial(EvviriaModel.IsLogined ? EvviriaTrialTipDialogViewModel.ContentType.VipOver : EvviriaTrialTipDialogViewModel.ContentType.TimeOver, "post_tips");
                }));
            }
        }

        /// <summary>
        /// Stores the file-creation error for OnAdminRestart and reports it with the current
        /// record's guid, type and output path; the statistics read curRecord, so it has to be set
        /// when the engine raises this.
        /// </summary>
        private static void OnRecCreatFile(enumCreatFileError code)
        {
            log.Error("OnRecCreatFile:" + code.ToString());
            errorCreatFileType = code;
            BehaviorStatistics.RealTimeSetDataNew(new Dictionary<string, string>()
            {
                {"record_guid",curRecord.RecordGuid},
                {"record_type",curRecord.RecOptions.RecordType.ToString() },
                {"record_statue","create_file_error"},
                {"record_output_dir",curRecord.RecOptions.OutputFile},
                {"record_error_code",code.ToString() }

            });

        }

        /// <summary>
        /// Engine admin-restart callback: forwards the last stored file-creation error to
        /// CreatFileFailed as an int, only for the six listed codes.
        /// </summary>
        private static void OnAdminRestart()
        {
            switch (errorCreatFileType)
            {
                case enumCreatFileError.ChangeNameFailed:
                case enumCreatFileError.CreateFailed:
                case enumCreatFileError.ChangeCodeFailed:
                case enumCreatFileError.DeleteFailed:
                case enumCreatFileError.DoesNotExist:
                case enumCreatFileError.WriteFailed:
                    CreatFileFailed((int)errorCreatFileType);
                    break;
            }
        }
        #endregion

        #region Main logic
        /// <summary>
        /// Samples total CPU load over one second, since the first NextValue primes the counter and
        /// the second returns the average since then, and counts the sample in a ten-point band of
        /// dicCpu. The value is truncated to int first, so 59.9 counts as under 60, 65 lands in the
        /// seventy band and anything from 90 up in the one-hundred band.
        /// </summary>
        private static void OnCpuTimerElapsed(Object sender, System.Timers.ElapsedEventArgs e)
        {
            try
            {
                PerformanceCounter cpu = new PerformanceCounter("Processor", "% Processor Time", "_Total");
                cpu.NextValue();
                System.Threading.Thread.Sleep(1000);
                int waitTime = (int)cpu.NextValue();
                Console.WriteLine(waitTime);
                if (waitTime < 60)
                {
                    if (dicCpu.ContainsKey("cpu_using_sixty_percent_less"))
                    {
                        dicCpu["cpu_using_sixty_percent_less"] += 1;
                    }
                    else
                    {
                        dicCpu.Add("cpu_using_sixty_percent_less", 1);
                    }
                }
                else if (waitTime >= 60 && waitTime < 70)
                {
                    if (dicCpu.ContainsKey("cpu_using_seventy_percent_less"))
                    {
                        dicCpu["cpu_using_seventy_percent_less"] += 1;
                    }
                    else
                    {
                        dicCpu.Add("cpu_using_seventy_percent_less", 1);
                    }
                }
                else if (waitTime >= 70 && waitTime < 80)
                {
                    if (dicCpu.ContainsKey("cpu_using_eighty_percent_less"))
                    {
                        dicCpu["cpu_using_eighty_percent_less"] += 1;
                    }
                    else
                    {
                        dicCpu.Add("cpu_using_eighty_percent_less", 1);
                    }
                }
                else if (waitTime >= 80 && waitTime < 90)
                {
                    if (dicCpu.ContainsKey("cpu_using_ninety_percent_less"))
                    {
                        dicCpu["cpu_using_ninety_percent_less"] += 1;
                    }
                    else
                    {
                        dicCpu.Add("cpu_using_ninety_percent_less", 1);
                    }
                }
                else
                {
                    if (dicCpu.ContainsKey("cpu_using_one_hundred_percent_less"))
                    {
                        dicCpu["cpu_using_one_hundred_percent_less"] += 1;
                    }
                    else
                    {
                        dicCpu.Add("cpu_using_one_hundred_percent_less", 1);
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure, for example when the performance counter cannot be read, drops the
                // sample.
                string aaa = ex.Message;
            }
        }
        /// <summary>
        /// 开始录制
        /// </summary>
        /// <param name="record"></param>
        public static bool StartRecording(IRecord record)
        {
            // Rejects a start while another start, recording or stop is in progress, and rejects a
            // null record; these early returns leave all state untouched and raise no event.
            if (IsStarting)
            {
                return false;
            }

            if (IsRecording || IsStopping)
            {
                log.ErrorFormat("Failed to start recording, a record is {0}.", IsRecording ? "rcording" : "stopping");
                return false;
            }

            if (record == null)
            {
                return false;
            }

            // From here on, every failure path clears curRecord and IsStarting and raises PostRec.
            IsStarting = true;
            curRecord = record;

            EditRegion = Rectangle.Empty;
            // Sets the engine's machine level before capture begins.
            SetRecordingPerformance(curRecord);
            // A .tmp marker named after the output file is written to the user app-data folder and
            // removed in OnRecCompleted, so a marker that remains belongs to a recording whose
            // completion never ran.
            CreateTempFileInAppdata(record.RecOptions.OutputFile);
            try
            {

                // SetOptions copies devices and audio levels onto the record before the watermark
                // and trial settings are applied.
                SetOptions(curRecord);

                log.InfoFormat("Finish set option. Record area is (l:{0},t:{1} wxh:{2}x{3})", curRecord.RecOptions.RecordRect.Left,
                                curRecord.RecOptions.RecordRect.Top,
                                curRecord.RecOptions.RecordRect.Width, curRecord.RecOptions.RecordRect.Height);
                // Trial limits are applied only to the first part of a series; later auto-cut
                // parts reuse the same record object, whose options were already set.
                if (IsNewBegin)
                {
                    SetTrialVersionLimit(curRecord);
                }
                // WaterMarkDefaultRecord 0 means no watermark, 2 an image watermark rendered by
                // GetWaterMark, and any other nonzero value a text watermark built by
                // SetWaterMarkOptions.
                if (AppSettings.WaterMarkDefaultRecord != 0)
                {
                    BehaviorStatistics.AddNewCount(EmptySecession, "pic_watermark_default_times");

                    // GetTempFileName creates an empty .tmp file and ".png" is appended to that
                    // name, so the rendered image goes to a new path next to it.
                    string path = Path.GetTempFileName() + ".png";

                    if (AppSettings.WaterMarkDefaultRecord == 2)
                    {
                        Image image = GetWaterMark(record);
                        if (image != null)
                        {
                            image.Save(path, ImageFormat.Png);
                        }
                        WXConvertLib.WXCaptureSetWM(path, 0,0);
                        curRecord.RecOptions.WatermarkText = "";//置空文本
                    }
                    else
                    {
                        BehaviorStatistics.AddNewCount(EmptySecession, "text_watermark_default_times");
                        // Clears any image watermark in the capture library before
                        // SetWaterMarkOptions fills the text settings on the record.
                        WXConvertLib.WXCaptureSetWM("",0,0);
                        SetWaterMarkOptions(curRecord);
                    }
                }
                else
                {
                    WXConvertLib.WXCaptureSetWM("",0,0);
                    curRecord.RecOptions.WatermarkText = "";
                    BehaviorStatistics.AddNewCount(EmptySecession, "not_watermark_default_times");
                }
                // The SetDisplay helpers are killed and restarted with a leading "0 " argument
                // before recording; OnRecCompleted restarts them with "1 ".
                KillProcess(new List<string> { "SetDisplay32", "SetDisplay64" });
                if (App.arg32.Length > 0)
                {
                    log.Info("32");
                    App.StartExe(32, "0 " + App.arg32);
                }
                if (App.arg64.Length>0)
                {
                    log.Info("64");
                    App.StartExe(64, "0 " + App.arg64);
                }
                // PreRec handlers run synchronously and may set Cancel, which skips DoRecording
                // and falls through to the failure path.
                RecPreEventArgs e = new RecPreEventArgs(curRecord);
                PreRec(e);
                BehaviorStatistics.RealTimeSetDataNew(new Dictionary<string, string>()
                {
                    {"record_guid", curRecord.RecordGuid},
                    {"record_type", curRecord.RecOptions.RecordType.ToString()},
                    {"record_statue", "start_record"}
                });
                // A false result from DoRecording is treated like a cancel; IsRecording turns true
                // later, in OnRecStart, not here.
                if (!e.Cancel && curRecord.DoRecording())
                {
                    log.InfoFormat("Count down over,UIChange over,ready start.");
                    RecStarted(curRecord);
                    
                    // ManualStopped is reset for the new session, and IsStarting goes false only
                    // after the RecStarted handlers have returned.
                    ManualStopped = false;
                    IsStarting = false;
                    log.InfoFormat("StartRecording OK!!!Selected screen is"+ UIRecOptions.Instance.SelectedScreen);

                    // Passes no image and empty text to the game overlay once recording has
                    // started.
                    RecGame.SetGameShowingImageText(null, "");
                    return true;
                }
            }
            catch (Exception exx)
            {
                log.ErrorFormat("Failed in record do recording, {0}, {1}.", record.RecOptions.RecordType, exx.ToString());
            }
            // Reached after a cancel, a false DoRecording or an exception; PostRec gets a null
            // file and the same flags OnRecError uses.
            PostRec(new RecPostEventArgs(curRecord, null, true, false));

            curRecord = null;
            IsStarting = false;
            return false;
        }
        /// <summary>
        /// Sets the engine's MachLevel global to 2 for full-screen or region captures when
        /// App.IsGame is set, and to 1 in every other case.
        /// </summary>
        private static void SetRecordingPerformance(IRecord record)
        {
            if (record.RecOptions.RecordType == enumRecType.FullScreen ||
                       record.RecOptions.RecordType == enumRecType.Region)
            {
                if (App.IsGame) { 
                    
                    WXCaptureLibEx.WXSetGlobalValue("MachLevel", 2);
                    log.Info("Performance MachLevel 2");
                }
                else
                {
                    WXCaptureLibEx.WXSetGlobalValue("MachLevel", 1);
                    log.Info("Performance MachLevel 1");
                }
            }
            else
            {
                WXCaptureLibEx.WXSetGlobalValue("MachLevel", 1);
                log.Info("Performance MachLevel 1");
            }
        }
        /// <summary>
        /// Kills every process whose name contains any of the given substrings and waits for each
        /// to exit; access and already-exited errors are logged and skipped. Matching is by
        /// substring, so a name such as SetDisplay32Helper would also match SetDisplay32.
        /// </summary>
        private static void KillProcess(List<string> processName)
        {
            Process[] processesRecord = Process.GetProcesses();
            foreach (var processRecord in processesRecord)
            {
                foreach (var item in processName)
                {
                    if (processRecord.ProcessName.Contains(item))
                    {
                        try
                        {
                            processRecord.Kill();
                            processRecord.WaitForExit();
                            log.Info("Kill success");
                        }
                        catch (System.ComponentModel.Win32Exception ex)
                        {
                            log.Error("KillProcess Error:" + ex.Message.ToString());
                        }
                        catch (InvalidOperationException ex)
                        {
                            log.Error("KillProcess Error:" + ex.Message.ToString());
                        }
                    }
                }
            }
        }
        /// <summary>
        /// 录制中回调，处理定时停止与自动切割，并在游戏画面上显示录制时间。
        /// </summary>
        /// <param name="sessionID">录制sessionID</param>
        /// <param name="millisecond"></param>
        /// <param name="dataSize"></param>
        private static void OnRecording(string sessionID, long millisecond, long dataSize)
        {
            // Engine progress in whole seconds, for example 125400 ms gives 125; used for the
            // time-based cut and the game overlay.
            long nowSecond = millisecond / 1000;
            // A pending timed stop takes priority over auto-cut, and the stop is issued again on
            // each tick for as long as IsOnStopTime remains set.
            if (IsOnStopTime)
            {
                // Trial copies past the limit stop through StopRecCommand, the UI's stop path;
                // every other case stops the engine directly. This test uses > while the auto-cut
                // branches below use >=.
                if ((UIRecOptions.Instance.RecTime > RegisterMgr.TrialRecMinutes * 60 && App.IsWPS && !WpsModel.IsVip) ||
                    (UIRecOptions.Instance.RecTime > RegisterMgr.TrialRecMinutes * 60 && !App.IsWPS && !App.IsDrateVan && !App.IsEvviria && !Account.IsActived))
                {
                    UIRecOptions.Instance.StopRecCommand.Execute(null);
                }
                else
                {
                    Rec.Stop(1);
                }
                // Flags the completion action so OnRecCompleted runs the configured shutdown,
                // sleep or exit once the file is finished.
                if (AppSettings.AutoStopCompleteOption > 0 && CurrentAutoCutModel != null)
                {
                    CurrentAutoCutModel.HaveCompletedAction = true;
                }
            }
            else
            {
                // Task and Follow records are never auto-cut, so they run as one file.
                if (CurRecord != null && CurRecord.CreateType != RecordCreateType.Task && CurRecord.CreateType != RecordCreateType.Follow)
                {
                    switch (AppSettings.AutoCutRecord)
                    {
                        // With auto-cut off the flag stays cleared, so OnRecStopped does not
                        // restart anything.
                        case (int)AppSettings.AutoCutRecordOption.None:
                            isStoppedAutoCut = false;
                            break;
                        case (int)AppSettings.AutoCutRecordOption.StopByTimer:
                            // A trial copy past its limit is stopped without setting the auto-cut
                            // flag, so no next part is started.
                            if ((UIRecOptions.Instance.RecTime >= RegisterMgr.TrialRecMinutes * 60 && App.IsWPS && !WpsModel.IsVip) ||
                                (UIRecOptions.Instance.RecTime >= RegisterMgr.TrialRecMinutes * 60 && !App.IsWPS && !App.IsDrateVan && !App.IsEvviria && !Account.IsActived))
                            {
                                Rec.Stop(1);
                            }
                            else if (nowSecond >= AppSettings.AutoCutTime * 60)
                            {
                                // The time cut fires when elapsed seconds reach AutoCutTime
                                // minutes; AutoCutTime 10 cuts at 600 seconds.
                                log.InfoFormat("AutoCut By Time {0}.", AppSettings.AutoCutTime);
                                Rec.Stop(1);
                                // The same record object is reused with a new output path for the
                                // next part; audio records keep their audio format, others take
                                // the configured video format.
                                newRecord = CurRecord;
                                if (CurRecord.CreateType == RecordCreateType.Audio)
                                {
                                    newRecord.RecOptions.OutputFile = GetDefaultOutputFileName("", CurRecord.RecOptions.AudioFormat);
                                }
                                else
                                {
                                    newRecord.RecOptions.OutputFile = GetDefaultOutputFileName();
                                }
                                //Rec acallback会根据isStoppedAutoCut是不是为1来判断是否开始录制，AutoCutRecordOption.StopByTimer会在OnRecStopping之前判断，所以将isStoppedAutoCut = true;从OnRecStopping判断移动到这里。
                                isStoppedAutoCut = true;
                                log.InfoFormat("AutoCut!!!");
                            }
                            break;
                        case (int)AppSettings.AutoCutRecordOption.StopBySize:
                            if ((UIRecOptions.Instance.RecTime >= RegisterMgr.TrialRecMinutes * 60 && App.IsWPS && !WpsModel.IsVip) ||
                                (UIRecOptions.Instance.RecTime >= RegisterMgr.TrialRecMinutes * 60 && !App.IsWPS && !App.IsDrateVan && !App.IsEvviria && !Account.IsActived))
                            {
                                Rec.Stop(1);
                            }
                            else if (Utilities.FileSizeFormatter.FormatMByteFromByte(dataSize) >= AppSettings.AutoCutFileSize)
                            {
                                // The size cut compares the engine's data size, converted to
                                // megabytes by FileSizeFormatter, with AutoCutFileSize.
                                log.InfoFormat("AutoCut By Size {0}.", AppSettings.AutoCutFileSize);
                                Rec.Stop(1);
                                newRecord = CurRecord;
                                if (CurRecord.CreateType == RecordCreateType.Audio)
                                {
                                    newRecord.RecOptions.OutputFile = GetDefaultOutputFileName("", CurRecord.RecOptions.AudioFormat);
                                }
                                else
                                {
                                    newRecord.RecOptions.OutputFile = GetDefaultOutputFileName();
                                }
                                //Rec acallback会根据isStoppedAutoCut是不是为1来判断是否开始录制，AutoCutRecordOption.StopBySize会在OnRecStopping之前判断，所以将isStoppedAutoCut = true;从OnRecStopping判断移动到这里。
                                isStoppedAutoCut = true;
                                log.InfoFormat("AutoCut!!!");

                            }
                            break;
                    }
                }
            }

            // For game captures outside debug mode, the elapsed time is drawn on the game overlay
            // on every tick, except in OPENGL hook mode.
            if (CurRecord != null
                && CurRecord.RecOptions.RecordType == enumRecType.Game
                && !App.IsDebugMode)
            {
                if (!(RecGame.HookTypeToDesc(RecGame.HookedGameType) == "OPENGL"))//不支持OpenGL模式下显示帮助
                {
                    RecGame.SetGameShowingImageText(null, TimeHelper.SecondToFormattedTime(nowSecond), 20, RecGame.HookedGameVisualWidth - 200);

                }
            }

        }
        #endregion

        #region Public Recording Method

        /// <summary>
        /// Asks the engine to pause only while recording and not stopping; errors are logged, and
        /// IsPaused changes later through OnRecPaused.
        /// </summary>
        public static void PauseRecording()
        {
            if (IsRecording && !IsStopping)
            {
                try
                {
                    Rec.Pause();
                }
                catch (Exception ex)
                {
                    log.ErrorFormat("Error while pausing recording, {0}.", ex.Message);
                }
            }
        }

        /// <summary>
        /// The moving gripper is hidden whenever a record exists, even when the resume itself is
        /// skipped.
        /// </summary>
        public static void ResumeRecording()
        {
            if (curRecord != null)
            {
                curRecord.HideMovingGripper();
            }
            if (IsRecording && !IsStopping)
            {
                try
                {
                    Rec.Resume();
                }
                catch (Exception ex)
                {
                    log.ErrorFormat("Error while resuing recording, {0}.", ex.Message);
                }
            }
        }

        /// <summary>
        /// Checks the engine's own status instead of IsRecording and stops without waiting.
        /// </summary>
        public static void StopRecording()
        {
            if (Rec.Status == enumRecStatus.Recording || Rec.Status == enumRecStatus.Paused)
            {
                StopRecording(false);
            }
            else
            {
                log.WarnFormat("Trying to stop recording while rec {0}.", Rec.Status);
            }
        }

        /// <summary>
        /// Stops on a new thread so the caller is not blocked by Rec.Stop; with wait set it joins
        /// for at most 10 seconds and then returns even if the stop is still running.
        /// </summary>
        public static void StopRecording(bool wait)
        {
            if (IsRecording && !IsStopping)
            {
                var th = new Thread(() =>
                {
                    try
                    {
                        // ManualStopped is set before the engine stop, so it is already true by
                        // the time OnRecCompleted runs for this session.
                        ManualStopped = true;
                        Rec.Stop(1);
                    }
                    catch (Exception ex)
                    {
                        log.ErrorFormat("Error while stopping recording, {0}.", ex.Message);
                    }
                });

                th.Start();

                if (wait)
                {
                    th.Join(10000);
                }
            }
        }

        /// <summary>
        /// Stops with the bounded wait, then stops every webcam preview whether or not a recording
        /// was running.
        /// </summary>
        public static void StopAll()
        {
            if (IsRecording && !IsStopping)
            {
                StopRecording(true);
            }
            WebcamModel.Instance.StopAllPreview();
        }

        /// <summary>
        /// Cancels only while recording and not stopping; engine errors are logged rather than
        /// thrown.
        /// </summary>
        public static void CancelRecording()
        {
            if (IsRecording && !IsStopping)
            {
                try
                {
                    Rec.Cancel();
                }
                catch (Exception ex)
                {
                    log.ErrorFormat("Error in canceling rec, {0}.", ex.Message);
                }
            }
        }

        /// <summary>
        /// Chooses by IsPaused, which follows the engine callbacks, so two quick calls before the
        /// engine confirms both take the same branch.
        /// </summary>
        public static void PauseOrResume()
        {
            if (IsPaused)
            {
                ResumeRecording();
            }
            else
            {
                PauseRecording();
            }
        }

        /// <summary>
        /// Forwards region-move start and end to listeners only while a Region recording is
        /// running.
        /// </summary>
        public static void SetMovingRegion(bool moving)
        {
            if (IsRecording && CurRecord != null && CurRecord.RecOptions.RecordType == enumRecType.Region)
            {
                if (moving)
                {
                    MovingRegionBegin();
                }
                else
                {
                    MovingRegionEnd();
                }
            }
        }

        /// <summary>
        /// 正内盒矩形移动
        /// </summary>
        /// <param name="location"></param>
        public static void MoveRegionLocation(System.Drawing.Point location, bool isZoomRec)
        {
            // Updates the stored rectangle of any Region record, keeping its size, but only tells
            // the engine to move the capture when isZoomRec is false.
            if (CurRecord != null && CurRecord.RecOptions.RecordType == enumRecType.Region)
            {
                CurRecord.RecOptions.RecordRect = new Rectangle(location, CurRecord.RecOptions.RecordRect.Size);
                if (!isZoomRec)//Fix Issue ARCM-82
                    Rec.MoveRegionLocation(location.X, location.Y);
            }
        }

        /// <summary>
        /// 全屏模式下场景切换
        /// </summary>
        /// <param name="rect">切换后的矩形框信息</param>
        public static void ChangeRegion(Rectangle rect)
        {
           //ARCM-497 开放部分录制全区域移动时自动调节，会导致无法录制指定区域导致录制错误
            if (curRecord != null)
            {
                // Only full-screen and region captures forward the new rectangle to the engine;
                // other record types ignore it.
                if (curRecord.RecOptions.RecordType == enumRecType.FullScreen || curRecord.RecOptions.RecordType == enumRecType.Region)
                {
                    Rec.ChangeRegion(rect);
                }
            }
        }

        /// <summary>
        /// 录制中截图
        /// </summary>
        public static void TakeRecordingScreenshot()
        {
            // The click statistics are sent before the checks, so they count attempts even when no
            // screenshot is taken.
            BehaviorStatistics.AddNewCount(EmptySecession, "clicks_of_screenshot_recording");
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_floatmenu, WpsSendKey.click, "screenshot");

            // No screenshot is taken without an active recording, or during a webcam recording.
            if (!IsRecording || curRecord == null || curRecord.RecOptions.RecordType == enumRecType.Webcam)
            {
                return;
            }

            // An empty configured format falls back to jpg.
            var format = AppSettings.OutputScreenshotFormat.ToLower();
            if (string.IsNullOrEmpty(format))
            {
                format = "jpg";
            }

            // The #screenshot# prefix makes GetDefaultOutputFileName return a plain generated name
            // in the output folder, and the shared callback receives the saved file.
            Rec.TakeScreenshot(GetDefaultOutputFileName("#screenshot#", format), format, false, screenshotCompleteCallback);
            BehaviorStatistics.InRecording.ScreenshotUsed = true;
        }
        #endregion
        #region  public something
        /// <summary>
        /// 录制完成后执行关机、睡眠或退出程序。
        /// </summary>
        /// <param name="optionType"></param>
        /// <param name="name"></param>
        public static void DoCompletedOption(ScheduleTask.TaskCompletedAction optionType, string name)
        {
            // Runs on a background task after a 150 ms delay; each action is refused if the engine
            // is recording again, otherwise its confirmation dialog is shown on the UI thread with
            // the matching action. Values outside the three cases do nothing.
            Task.Factory.StartNew(() =>
            {
                Thread.Sleep(150);

                switch (optionType)
                {
                    case ScheduleTask.TaskCompletedAction.Shutdown:
                        if (Rec.Status == enumRecStatus.Recording)
                        {
                            log.WarnFormat("{0}: Rec is recording, will not shutdown.", name);
                            return;
                        }

                        log.Info("Shuting down computer.");
                        Application.Current.Dispatcher.Invoke(() =>
                        {
                            AutoOptionDialogHelper.Show(ViewModelLocator.Instance.Main, ScheduleTask.TaskCompletedAction.Shutdown, ShutdownComputer);
                        });
                        break;

                    case ScheduleTask.TaskCompletedAction.Sleep:
                        if (Rec.Status == enumRecStatus.Recording)
                        {
                            log.WarnFormat("{0}: Rec is recording, will not sleep.", name);
                            return;
                        }

                        log.Info("Sleep computer.");

                        Application.Current.Dispatcher.Invoke(() =>
                        {
                            AutoOptionDialogHelper.Show(ViewModelLocator.Instance.Main, ScheduleTask.TaskCompletedAction.Sleep, SleepComputer);
                        });
                        break;

                    case ScheduleTask.TaskCompletedAction.ExitDormemexREC:
                        if (Rec.Status == enumRecStatus.Recording)
                        {
                            log.WarnFormat("{0}: Rec is recording, will not exit.", name);
                            return;
                        }

                        log.Info("Exit program.");
                        Application.Current.Dispatcher.Invoke(() =>
                        {
                            AutoOptionDialogHelper.Show(ViewModelLocator.Instance.Main, ScheduleTask.TaskCompletedAction.ExitDormemexREC, ExitProgram);
                        });

                        break;
                }
            });
        }
        /// <summary>
        /// Returns the output path of a session registered in knownRecords, or an empty string for
        /// an unknown identifier.
        /// </summary>
        public static string GetOutputFilePath(string identity)
        {
            var record = GetKonwnRecord(identity);
            if (record == null)
            {
                return "";
            }

            return record.RecOptions.OutputFile;
        }

        /// <summary>
        /// 生成默认的输出文件路径，fileFormat为空时使用视频输出格式，仍为空则为mp4。
        /// </summary>
        /// <param name="prefix">文件名前缀</param>
        /// <param name="fileFormat"></param>
        /// <returns></returns>
        public static string GetDefaultOutputFileName(string prefix = "", string fileFormat = "")
        {
            //检查目录是否存在，如果不存在，则创建。
            if (string.IsNullOrEmpty(fileFormat))
            {
                // An empty format takes the configured video format; an empty configured format
                // then becomes mp4.
                fileFormat = AppSettings.OutputVideoFileFormat;
            }

            if (fileFormat == "")
            {
                fileFormat = "mp4";
            }

            // Makes sure the output folder exists before building the path; if it cannot be
            // created, OutputSaveDir is switched to the default directory first.
            CheckOutputCatalog(AppSettings.OutputSaveDir);
            //从是否为空的值和截图来判断截图时设置截图名称格式#screenshot#。
            if (string.IsNullOrEmpty(prefix) || prefix == "#screenshot#")
            {
                // Screenshots get a generated name with no part logic and no change to
                // defaultDateRuleName.
                if (!string.IsNullOrEmpty(prefix) && prefix == "#screenshot#")
                {
                    return Path.Combine(AppSettings.OutputSaveDir,
                                        string.Format("{0}.{1}", FileNameHelper.GenerateFileName(), fileFormat.ToLower()));
                }

                // During an auto-cut series the next part is named from the shared base name; with
                // base Rec1 and two saved parts this gives "Rec1 Part 3.mp4".
                if (currentAutoCutModel != null && currentAutoCutModel.AutoCutFileList.Count > 0)
                {
                    return Path.Combine(AppSettings.OutputSaveDir, string.Format("{0} Part {1}.{2}", currentAutoCutModel.DefaultName, (currentAutoCutModel.AutoCutFileList.Count + 1).ToString(), fileFormat.ToLower()));
                }

                // A fresh base name is generated and, when no parts exist, stored as the series'
                // DefaultName so later parts reuse it.
                defaultDateRuleName = FileNameHelper.GenerateFileName();
                if (currentAutoCutModel != null && currentAutoCutModel.AutoCutFileList.Count == 0)
                {
                    currentAutoCutModel.DefaultName = defaultDateRuleName;
                }
                return Path.Combine(AppSettings.OutputSaveDir, string.Format("{0}.{1}", defaultDateRuleName, fileFormat.ToLower()));
            }

            // A custom prefix has invalid file-name characters removed and is placed after a
            // generated name, separated by a space.
            var defaultName = FileNameHelper.RemoveErrorChars(prefix);
            return Path.Combine(AppSettings.OutputSaveDir,
                                string.Format("{0} {1}.{2}", FileNameHelper.GenerateFileName(), defaultName,
                                                fileFormat.ToLower()));
        }

        /// <summary>
        /// Looks up the record under the same lock that OnRecStart uses to add it; an unknown
        /// identifier gives null.
        /// </summary>
        public static IRecord GetKonwnRecord(string identify)
        {
            lock (recordMutexObj)
            {
                if (knownRecords.ContainsKey(identify))
                {
                    return knownRecords[identify];
                }
            }
            return null;
        }

        #endregion
        #region  private 
        /// <summary>
        /// 统计数据入口，RealTimeSetData接口，用于将鼠标麦克风等行为记录为数据库字典
        /// </summary>
        /// <param name="record"></param>
        /// <param name="id"></param>
        private static void CountBehaviors(IRecord record, string id)
        {            
            // Nothing is reported for a null record, which happens when OnRecStart fires without a
            // curRecord set.
            if (record == null)
            {
                return;
            }
            Dictionary<string, string> dic_int = new Dictionary<string, string>();
            dic_int.Add("total_recording_times", "1");
           
            Rec.Option opt = record.RecOptions;

                dic_int.Add("record_guid", record.RecordGuid);
                dic_int.Add("record_type", record.RecOptions.RecordType.ToString());

            // Configuration statistics and the batch sent through WpsBehavior are built and sent
            // only for the first part of a series.
            if (IsNewBegin)
            {
                var dataList = new List<WpsSendData>();
                // Resets IsHandStop and the displayed recording duration for the new series.
                IsHandStop = false;
                UIRecOptions.Instance.RecordDuration = 0;
                dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "start_rec"));
                // Resolution is sent as width*height, for example 1920*1080.
                dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.res, opt.RecordRect.Width + "*" + opt.RecordRect.Height));

                switch (opt.RecordType)
                {
                    case enumRecType.FullScreen:
                        dic_int.Add("area_settings_recording", "full_screen_recording");
                        dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.screen_mode, "full_screen"));
                        break;
                    case enumRecType.Region:
                        dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.screen_mode, "area"));
                        break;
                    case enumRecType.ActiveWindow:
                        dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.screen_mode, "lock"));
                        break;
                }

                // Audio-source and region-mode details are recorded only for screen, game and
                // window captures, and the CPU histogram starts empty for them.
                if (opt.RecordType == enumRecType.Game || opt.RecordType == enumRecType.FullScreen || opt.RecordType == enumRecType.Region || opt.RecordType == enumRecType.ActiveWindow)
                {
                    switch (UIRecOptions.Instance.SelectedAudioInput)
                    {
                        case "None":
                            dic_int.Add("sound_settings_recording", "no_sound_recording");
                            break;
                        case "System":
                            if (UIRecOptions.Instance.RecordAudioEnabled == true)
                            {
                                dic_int.Add("sound_settings_recording", "system_sound_recording");
                            }
                            else
                            {
                                dic_int.Add("sound_settings_recording", "no_sound_recording");
                            }
                            break;
                        case "Microphone":
                            dic_int.Add("sound_settings_recording", "microphone_recording");
                            break;
                        case "Both":
                            dic_int.Add("sound_settings_recording", "system_sound_microphone_recording");
                            break;

                    }
                    if (opt.RecordType == enumRecType.Region)
                    {
                        switch (UIRecOptions.Instance.RegionMode)
                        {
                            case RecordModel.SupportedRegionMode.Custom:
                                if (UIRecOptions.Instance.IsUseHistoryRegion)
                                    dic_int.Add("area_settings_recording", "used_region_recording");
                                else
                                    dic_int.Add("area_settings_recording", "selecting_regional_recording");
                                break;
                            case RecordModel.SupportedRegionMode.FixedSize:
                                dic_int.Add("area_settings_recording", "fixed_area_recording");
                                break;
                        }
                    }
                    dicCpu.Clear();
                }

                if (UIRecOptions.Instance.RecordAudioEnabled == false)
                {
                    SetRecordingSoundBehavior("None");
                    dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.sound_status, "off"));
                }
                else
                {
                    dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.sound_status, "on"));
                    SetRecordingSoundBehavior(UIRecOptions.Instance.SelectedAudioInput);
                    switch (UIRecOptions.Instance.SelectedAudioInput)
                    {
                        case "System":
                            dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.mode, "system"));
                            break;
                        case "Microphone":
                            dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.mode, "mic"));
                            break;
                        case "Both":
                            dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.mode, "both"));
                            break;
                    }
                }

                // AutoStopRecord 1 reports a time stop with AutoStopTime, 2 a size stop with
                // AutoStopFileSize, and any other value reports the stop as off.
                if (AppSettings.AutoStopRecord == 1)
                {
                    BehaviorStatistics.AddNewCount(EmptySecession, "auto_stop_recording_times");

                    dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.auto_stop_status, "time"));
                    dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.time, AppSettings.AutoStopTime.ToString()));
                }
                else if (AppSettings.AutoStopRecord == 2)
                {
                    BehaviorStatistics.AddNewCount(EmptySecession, "auto_stop_recording_times");

                    dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.auto_stop_status, "size"));
                    dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.size, AppSettings.AutoStopFileSize.ToString()));
                }
                else
                {
                    dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.auto_stop_status, "off"));
                }

                if (AppSettings.WaterMarkDefaultRecord != 0)
                {
                    BehaviorStatistics.AddNewCount(EmptySecession, "default_water_mark_recording_times");
                }



                // Per-type counters; the Vedio type also reports the camera state and counts
                // window captures apart from screen captures.
                switch (RecordingType)
                {
                    case RecordType.Audio:
                        BehaviorStatistics.AddNewCount(EmptySecession, "voice_recording_times");
                        break;
                    case RecordType.Vedio:
                        SetRecordingCameraBehavior();

                        dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.rec_mode, "desktop_rec"));
                        dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.camera_status, UIRecOptions.Instance.RecordWebcamEnabled ? "on" : "off"));
                        if (opt.RecordType == enumRecType.ActiveWindow)
                        {
                            BehaviorStatistics.AddNewCount(EmptySecession, "window_recording_times");
                        }
                        else
                        {
                            BehaviorStatistics.AddNewCount(EmptySecession, "screen_recording_times");
                        }
                        break;
                    case RecordType.Game:
                        BehaviorStatistics.AddNewCount(EmptySecession, "game_recording_times");
                        break;
                    case RecordType.Camera:
                        BehaviorStatistics.AddNewCount(EmptySecession, "camera_recording_times");
                        dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.rec_mode, "camera_rec"));
                        break;
                }
                // Video format and quality are sent for every recording type except audio.
                if (RecordingType != RecordType.Audio)
                {
                    dic_int.Add("total_recording_times_video_output_format", AppSettings.OutputVideoFileFormat);
                    dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.file_format, AppSettings.OutputVideoFileFormat));
                    dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.video_quality, AppSettings.RecPriority));
                }

                // Both nonzero auto-cut modes increase the same counter.
                if (AppSettings.AutoCutRecord == 1)
                {
                    BehaviorStatistics.AddNewCount(EmptySecession, "auto_cut_recording_times");
                }
                else if (AppSettings.AutoCutRecord == 2)
                {
                    BehaviorStatistics.AddNewCount(EmptySecession, "auto_cut_recording_times");
                }

                // Advanced audio features are reported only when they are enabled and the copy is
                // registered.
                if (AppSettings.RecAudioNoiseReduction && RegisterMgr.IsRegistered)
                {
                    dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.adv_features, "noise_cancel"));
                }

                if (AppSettings.RecAudioStronger && RegisterMgr.IsRegistered)
                {
                    dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.adv_features, "adv_sound"));
                }

                if (AppSettings.AudioCollectStronger && RegisterMgr.IsRegistered)
                {
                    dataList.Add(new WpsSendData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.adv_features, "adv_allsound"));
                }

                // Both batches are sent once, after every entry has been collected.
                BehaviorStatistics.RealTimeSetDataNew(dic_int);
                WpsBehavior.SubmitWpsBehaviorData(dataList);


            }


        }

        /// <summary>
        /// 区分视频直播时摄像头开启状态
        /// </summary>
        public static void SetRecordingCameraBehavior()
        {
            // Reports the webcam setting only while a Vedio-type recording is running;
            // CountBehaviors calls it from OnRecStart, after IsRecording has been set.
            if (IsRecording && RecordingType == RecordType.Vedio)
            {
                if (UIRecOptions.Instance.RecordWebcamEnabled)
                {
                    BehaviorStatistics.RealTimeSetDataNew("camera_settings_recording", "camera_recording");
                }
                else
                {
                    BehaviorStatistics.RealTimeSetDataNew("camera_settings_recording", "close_camera_recording");
                }
            }
        }

        /// <summary>
        /// 区分各种声音设置方式
        /// </summary>
        /// <param name="AudioInput"></param>
        public static void SetRecordingSoundBehavior(string AudioInput)
        {
            if (IsRecording)
            {
                var recordType = RecordingType.ToString().ToLower();
                switch (AudioInput)
                {
                    case "None":
                        {
                            return;
                        }
                    case "System":
                        {
                            return;

                        }
                    case "Microphone":
                        {
                            return;
                        }
                    case "Both":
                        {
                            return;
                        }
                }
            }
        }

        /// <summary>
        /// Writes a marker named after the output file plus ".tmp" into UserAppDataDir, holding the
        /// full output path; an output a.mp4 gives a.mp4.tmp. Any failure is ignored, so recording
        /// goes ahead without the marker.
        /// </summary>
        private static void CreateTempFileInAppdata(string filename)
        {


            try
            {
                var path = Path.Combine(AppSettings.UserAppDataDir, Path.GetFileName(filename) + ".tmp");

                // File.Create returns an open stream, so it is closed before WriteAllText opens
                // the same file again.
                File.Create(path).Close();
                File.WriteAllText(path, filename, Encoding.UTF8);


            }
            catch (Exception ex)
            {
            }

        }

        /// <summary>
        /// Removes the marker using the same naming rule; a missing marker and any error are
        /// ignored.
        /// </summary>
        private static void DeleteTempFileInAppdate(string filename)
        {
            try
            {
                var path = Path.Combine(AppSettings.UserAppDataDir, Path.GetFileName(filename) + ".tmp");
                if (File.Exists(path))
                {
                    File.Delete(path);
                }
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// Background check after a stop: 30 seconds later it looks for the output path plus
        /// EncryptionExtension, reports once and waits another 30 seconds, so the final check comes
        /// about 60 seconds after stopping. If the file still exists, it offers a restart and on OK
        /// sets App.RunSelf and shuts the application down.
        /// </summary>
        private static void CheckStopResult(string fileName)
        {
            Task.Factory.StartNew(() =>
            {
                Thread.Sleep(30000);
                var path = fileName + AppSettings.EncryptionExtension;

                int i = 0;
                while (File.Exists(path))
                {
                    // i starts at 0, so the loop reports once and breaks on its second pass.
                    if (i >= 1) break;
                    BehaviorStatistics.RealTimeSetDataNew(new Dictionary<string, string>()
                    {
                        { "record_cant_completed", "has_temp_file"},
                        { "record_cant_completed_count", i.ToString()}
                    });
                    log.Info("record_cant_completed_count." + i.ToString());
                    Thread.Sleep(30000);
                    i++;
                }

                if (File.Exists(path))
                {
                    BehaviorStatistics.RealTimeSetDataNew("record_cant_completed_after_wait", i.ToString());
                    log.Info("record_cant_completed_after_wait. will restart." + i.ToString());
                   // The restart prompt runs on the UI thread and blocks the background task until
                   // it closes.
                   Application.Current.Dispatcher.Invoke(() =>
                {
                        if (MessageBoxDialogHelper.Show(ViewModelLocator.Instance.Main, LangEx.Get("RestartWaring"), "", LangEx.Get("RestartNow"), MessageBoxImage.Exclamation)
                                == MessageBoxResult.OK)
                    {
                        BehaviorStatistics.RealTimeSetDataNew("record_cant_completed_restart", "1");
                        App.RunSelf = true;
                        Application.Current.Shutdown();
                    }

                });
                    
                }
            });


        }

        /// <summary>
        /// Registered copies have the watermark text, image and duration cap cleared; unregistered
        /// copies outside App.IsWPS get a logo watermark and a Duration stop at the trial length.
        /// </summary>
        private static void SetTrialVersionLimit(IRecord record)
        {
            if (record == null)
            {
                return;
            }

            if (RegisterMgr.IsRegistered)
            {
                // All three settings are cleared together, but only when watermark text is
                // present; a record with empty text keeps its image and duration.
                if (record.RecOptions.WatermarkText != "")
                {
                    record.RecOptions.WatermarkText = "";
                    record.RecOptions.WatermarkImage = null;
                    record.RecOptions.StopForDuration = 0;
                }

                return;
            }

            if(!App.IsWPS)
            {
                System.Drawing.Image logoImage;
                // The simplified-Chinese language setting selects a different logo resource.
                if (AppSettings.Language == "ChineseSimplified")
                {
                    logoImage = Resources.ZHlogoPrint;
                }
                else
                {
                    logoImage = Resources.logoPrint;
                }
                record.RecOptions.WatermarkImage = logoImage;
                record.RecOptions.WatermarkImageBounds = CalcWatermarkImageBounds(record, logoImage);

                // Trial length in milliseconds, for example TrialRecMinutes 3 gives 180000.
                long trialDurition = RegisterMgr.TrialRecMinutes * 60 * 1000;

                // The cap applies when the record would stop another way or later than the trial
                // allows; a configured 10-minute duration stop becomes 3 minutes with
                // TrialRecMinutes 3, and IsTrialLimited marks the change.
                if (record.RecOptions.StopType != enumRecStopType.Duration || record.RecOptions.StopForDuration > trialDurition)
                {
                    record.RecOptions.StopType = enumRecStopType.Duration;
                    record.RecOptions.StopForDuration = trialDurition;
                    record.IsTrialLimited = true;
                }
            }

        }

        /// <summary>
        /// Renders the configured watermark image onto a transparent canvas the size of the
        /// recording region and returns it as a System.Drawing image, or null on any error.
        /// </summary>
        private static Image GetWaterMark(IRecord record)
        {
            int recordWidthPixel = record.RecOptions.RecordRect.Width;
            int recordHeightPixel = record.RecOptions.RecordRect.Height;
            try
            {
                // WaterMarkHistoryArea holds left, top, width and height on the 480×270 editor
                // canvas, each scaled to the record size; a left of 48 on a 1920-wide region
                // becomes 48 / 480 × 1920 = 192 pixels.
                string[] history = AppSettings.WaterMarkHistoryArea.Split(',');

                double newImageWidth = double.Parse(history[2], CultureInfo.InvariantCulture) / WatermarkWidth * recordWidthPixel;
                double newImageHeight = double.Parse(history[3], CultureInfo.InvariantCulture) / WatermarkHeight * recordHeightPixel;
                double newLeft = double.Parse(history[0], CultureInfo.InvariantCulture) / WatermarkWidth * recordWidthPixel;
                double newTop = double.Parse(history[1], CultureInfo.InvariantCulture) / WatermarkHeight * recordHeightPixel;
                var bitmap = ImageHelper.GetBitmapImage(AppSettings.WaterMarkPath);
                DrawingVisual drawingVisual = new DrawingVisual();
                using (DrawingContext drawingContext = drawingVisual.RenderOpen())
                {
                    drawingContext.DrawImage(bitmap, new Rect(newLeft, newTop, newImageWidth, newImageHeight));
                    drawingContext.Close();
                }

                // At 96 DPI one WPF unit is one pixel, so the scaled rectangle lands on the same
                // pixels in the bitmap.
                var targetBitmap = new RenderTargetBitmap(recordWidthPixel, recordHeightPixel, 96, 96, PixelFormats.Pbgra32);
                targetBitmap.Render(drawingVisual);
                PngBitmapEncoder bitmapEncoder = new PngBitmapEncoder();
                bitmapEncoder.Frames.Add(BitmapFrame.Create(targetBitmap));
                // The PNG is passed through a MemoryStream to turn the WPF bitmap into a
                // System.Drawing.Image, and Image.FromStream needs that stream to stay open while
                // the image is used.
                MemoryStream stream = new MemoryStream();
                bitmapEncoder.Save(stream);
                stream.Position = 0;
                return Image.FromStream(stream);
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error getting render image: {0}.", ex.Message);
            }

            return null;
        }

        /// <summary>
        /// Copies the devices and audio quality chosen in RecordModel onto the record. Interactive
        /// records take levels from the UI and zero the ones for unused sources; Task and Follow
        /// records keep their own levels, and the UI audio selection is updated to match them
        /// instead.
        /// </summary>
        private static void SetOptions(IRecord record)
        {
            if (record != null)
            {
                {
                    record.RecOptions.AudioMicrophoneDevice = RecordModel.UsingMicrophoneDevice;
                    record.RecOptions.AudioSystemDevice = RecordModel.UsingSystemSoundDevice;
                    record.RecOptions.AudioQuality = RecordModel.UsingAudioQuality;
                    if (record.CreateType != RecordCreateType.Task &&
                        record.CreateType != RecordCreateType.Follow)
                    {
                        var audioInput = UIRecOptions.Instance.SelectedAudioInput;

                        // A source is used only when audio is enabled and the input names it;
                        // otherwise its level is forced to 0.
                        var useSystemSound = UIRecOptions.Instance.RecordAudioEnabled
                            && (audioInput == "System" || audioInput == "Both");
                        record.RecOptions.AudioSystemLevel = useSystemSound
                            ? UIRecOptions.Instance.SystemAudioLevel : 0;

                        var useMicrophone = UIRecOptions.Instance.RecordAudioEnabled
                            && (audioInput == "Microphone" || audioInput == "Both");
                        record.RecOptions.AudioMicrophoneLevel = useMicrophone
                            ? UIRecOptions.Instance.MicrophoneLevel : 0;
                    }
                    else
                    {
                        var systemLevel = record.RecOptions.AudioSystemLevel;
                        var microphoneLevel = record.RecOptions.AudioMicrophoneLevel;
                        string selectedInput;
                        // Saved levels map back to an input name: system 50 with microphone 0
                        // gives "System", both positive gives "Both", both zero gives "None".
                        if (systemLevel > 0)
                        {
                            selectedInput = microphoneLevel > 0 ? "Both" : "System";
                        }
                        else
                        {
                            selectedInput = microphoneLevel > 0 ? "Microphone" : "None";
                        }
                        SetBackUIAudioInput(selectedInput);
                    }
                }
            }
        }

        /// <summary>
        /// Loads the text watermark's font and colour from the JSON at WaterMarkTextPath, falling
        /// back to 24-point regular in opaque white, measures the text, positions it from the saved
        /// editor coordinates and stores everything on the record; an exception is logged and ends
        /// the method.
        /// </summary>
        private static void SetWaterMarkOptions(IRecord record)
        {
            try
            {
                if (record != null)
                {
                    var watermarkConfig = JsonNewtonsoft.FromJson<WaterMarkFonts>(AppSettings.WaterMarkTextPath);

                    if (watermarkConfig == null)
                    {
                        watermarkConfig = new WaterMarkFonts
                        {
                            ChosenFont = new Font(DrawingFonts.DefaultFontFamily, 24, System.Drawing.FontStyle.Regular, GraphicsUnit.Point),
                            TextColor = System.Windows.Media.Color.FromArgb(255, 255, 255, 255)
                        };
                    }

                    string[] history = AppSettings.WaterMarkTextHistoryArea.Split(',');

                    // First estimate: the position scaled linearly from the 480×270 editor canvas,
                    // as in GetWaterMark.
                    double newLeft = double.Parse(history[0], CultureInfo.InvariantCulture) / WatermarkWidth * record.RecOptions.RecordRect.Width;
                    double newTop = double.Parse(history[1], CultureInfo.InvariantCulture) / WatermarkHeight * record.RecOptions.RecordRect.Height;
                    var targetImage = new Bitmap(1, 1);
                    var measureGraphics = Graphics.FromImage(targetImage);
                    SizeF size;
                    try
                    {
                        // If measuring with the configured font throws, a fixed fallback family at
                        // the same whole-point size is used.
                        size = measureGraphics.MeasureString(AppSettings.WaterMarkText, watermarkConfig.ChosenFont);
                    }
                    catch
                    {
                        size = measureGraphics.MeasureString(AppSettings.WaterMarkText, new Font("Microsoft YaHei", (int)watermarkConfig.ChosenFont.Size));
                    }

                    // For regions wider than the editor canvas the position becomes a share of the
                    // free space instead: saved left 40 with width 80 gives diffWidth 400, so on a
                    // 1920-wide region with 200-pixel text, left = 40 / 400 × 1720 = 172.
                    if (record.RecOptions.RecordRect.Width > WatermarkWidth)
                    {
                        double diffWidth = WatermarkWidth - double.Parse(history[2]);
                        double diffHeight = WatermarkHeight - double.Parse(history[3]);
                        // A saved width equal to the canvas width leaves no free space, so left
                        // becomes 0 rather than dividing by zero.
                        newLeft = diffWidth == 0 ? 0 : double.Parse(history[0]) / diffWidth * (record.RecOptions.RecordRect.Width - size.Width);
                        newTop = double.Parse(history[1]) / diffHeight * (record.RecOptions.RecordRect.Height - size.Height);
                    }

                    record.RecOptions.WatermarkText = AppSettings.WaterMarkText;
                    record.RecOptions.WatermarkTextPosition = new System.Drawing.Point(Convert.ToInt32(newLeft), Convert.ToInt32(newTop));
                    // Only R, G and B are taken, so the stored colour is always fully opaque.
                    record.RecOptions.WatermarkTextColor = System.Drawing.Color.FromArgb(watermarkConfig.TextColor.R, watermarkConfig.TextColor.G, watermarkConfig.TextColor.B);
                    record.RecOptions.WatermarkStyle = (int)watermarkConfig.ChosenFont.Style;
                    record.RecOptions.WatermarkTextFont = watermarkConfig.ChosenFont;
                    record.RecOptions.WatermarkFontSize = (int)watermarkConfig.ChosenFont.Size;
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error SetWaterMarkOptions: {0}.", ex.Message);
            }
        }

        /// <summary>
        /// Syncs the UI audio selection with what a Task or Follow record will capture, limited to
        /// the devices that exist: "Both" becomes System or Microphone when only one kind of device
        /// is present, or None when neither is. A requested source with no device disables audio.
        /// </summary>
        private static void SetBackUIAudioInput(string audioInput)
        {
            if (audioInput == "Both")
            {
                if (RecordModel.HasAudioPlaybackDevice && RecordModel.HasAudioRecordingDevice)
                {
                    UIRecOptions.Instance.SelectedAudioInput = audioInput;
                    UIRecOptions.Instance.RecordAudioEnabled = true;
                    return;
                }
                else if (!RecordModel.HasAudioPlaybackDevice && !RecordModel.HasAudioRecordingDevice)
                {
                    audioInput = "None";
                }
                else if (RecordModel.HasAudioPlaybackDevice)
                {
                    audioInput = "System";
                }
                else if (RecordModel.HasAudioRecordingDevice)
                {
                    audioInput = "Microphone";
                }
            }

            // None only disables audio and leaves SelectedAudioInput at its old value.
            if (audioInput == "None")
            {
                UIRecOptions.Instance.RecordAudioEnabled = false;
                return;
            }

            if (audioInput == "System")
            {
                if (RecordModel.HasAudioPlaybackDevice)
                {
                    UIRecOptions.Instance.SelectedAudioInput = audioInput;
                    UIRecOptions.Instance.RecordAudioEnabled = true;
                    return;
                }
                UIRecOptions.Instance.RecordAudioEnabled = false;
                return;
            }

            if (audioInput == "Microphone")
            {
                if (RecordModel.HasAudioRecordingDevice)
                {
                    UIRecOptions.Instance.SelectedAudioInput = audioInput;
                    UIRecOptions.Instance.RecordAudioEnabled = true;
                    return;
                }
                UIRecOptions.Instance.RecordAudioEnabled = false;
                return;
            }
        }
        /// <summary>
        /// 计算水印图片在录制区域中的位置与大小
        /// </summary>
        /// <param name="record"></param>
        /// <param name="image"></param>
        /// <returns></returns>
        private static Rectangle CalcWatermarkImageBounds(IRecord record, Image image)
        {
            // No bounds are computed for webcam records or when either input is missing.
            if (record == null || image == null || record.RecOptions.RecordType == enumRecType.Webcam)
            {
                return Rectangle.Empty;
            }

            System.Drawing.Size boundsSize;
            // Game captures size the logo against the hooked game's visible area instead of the
            // record rectangle.
            if (record.RecOptions.RecordType == enumRecType.Game)
            {
                boundsSize = new System.Drawing.Size(RecGame.HookedGameVisualWidth, RecGame.HookedGameVisualHeight);
            }
            else
            {
                boundsSize = record.RecOptions.RecordRect.Size;
            }

            var imageSize = image.Size;
            var widthOfHeightRatio = (float)imageSize.Width / imageSize.Height;
            var widthBestRatio = 1d / 5;
            // Width rule: wider than 360 gives one fifth of the width, 181 to 360 gives a fixed
            // 140, and 180 or less gives the width minus 14. A 1920×1080 region with a 400×100
            // logo gives width 384 and height 96.
            int newWidth = boundsSize.Width - 14;
            if (boundsSize.Width > 360)
            {
                newWidth = (int)(boundsSize.Width * widthBestRatio);
            }
            else if (boundsSize.Width > 180)
            {
                newWidth = 140;
            }

            var newHeight = (int)(newWidth / widthOfHeightRatio);

            // Height is capped at half the bounds and the width recomputed to keep the aspect
            // ratio; a 200×40 region with a 400×100 logo gives width 140, height 35, then height
            // 20 and width 80.
            if (newHeight > boundsSize.Height / 2)
            {
                newHeight = boundsSize.Height / 2;
                newWidth = (int)(newHeight * widthOfHeightRatio);
            }

            // The logo is centred horizontally and placed 30 pixels from the top; width 384 on a
            // 1920-wide region gives left 768.
            return new Rectangle((boundsSize.Width - newWidth) / 2, 30, newWidth, newHeight);
        }





        /// <summary>
        /// Makes sure the output folder exists; if it still does not exist after trying to create
        /// it, the OutputSaveDir setting itself is switched to the default directory.
        /// </summary>
        private static void CheckOutputCatalog(string path)
        {
            if (Directory.Exists(path))
            {
                return;
            }

            try
            {
                Directory.CreateDirectory(path);
            }
            catch (Exception ex)
            {
                log.WarnFormat("Output dir not exists and failed to create: {0}.", ex.Message);
            }

            if (!Directory.Exists(path))
            {
                AppSettings.OutputSaveDir = FileDirectoryHelper.DefaultOutputDirectory;
                log.InfoFormat("Restore output directory to: {0}", AppSettings.OutputSaveDir);
            }
        }

        /// <summary>
        /// Tries SystemOperation.ShutDown first, then falls back to the shutdown command with -s
        /// (shut down), -f (force running applications closed) and -t 0 (no delay); errors are
        /// logged.
        /// </summary>
        private static void ShutdownComputer()
        {
            try
            {
                if (!SystemOperation.ShutDown())
                {
                    Process p = new Process();
                    p.StartInfo.FileName = "shutdown";
                    p.StartInfo.Arguments = " -s -f -t 0";
                    p.StartInfo.CreateNoWindow = true;
                    p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                    p.Start();
                    p.WaitForExit();
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("{0}: Error while shuting down.", ex.Message);
            }
        }
        /// <summary>
        /// Only logs when SystemOperation.GoSleep reports failure.
        /// </summary>
        private static void SleepComputer()
        {
            if (!SystemOperation.GoSleep())
            {
                log.ErrorFormat(" Error while sleep computer.");

            }
        }

        /// <summary>
        /// Exits through the main view model's ExitCommand, the same command the main window's exit
        /// uses.
        /// </summary>
        private static void ExitProgram()
        {
            ViewModelLocator.Instance.Main.ExitCommand.Execute(null);
        }
        /// <summary>
        /// 从内存获取系统声音Wav数据
        /// </summary>
        /// <param name="dataLength">数据长度，要与SetListenWaveLength中设置的长度一致</param>
        /// <returns></returns>
        public static int[] GetSystemAudioWaveData(int dataLength)
        {
            // Lengths below 1 return null without touching the buffers.
            if (dataLength < 1)
            {
                return null;
            }
            try
            {
                // The buffer is reallocated, the native length reset and the new array pinned when
                // none exists or the requested length differs, for example when switching from 256
                // to 512 values; pinning keeps the array at a fixed address the native call can
                // write to.
                if (systemWaveDataValues == null || systemWaveDataValues.Length != dataLength || systemWaveDataPtr == IntPtr.Zero)
                {
                    systemWaveDataValues = new int[dataLength];
                    WXConvertLib.WXSetListenWaveLength(dataLength);
                    systemWaveDataPtr = GCHandle.Alloc(systemWaveDataValues, GCHandleType.Pinned).AddrOfPinnedObject();
                }
                // Returns the same array instance on each call, refilled in place, so a caller has
                // to copy values it wants to keep.
                if (systemWaveDataPtr != IntPtr.Zero)
                {
                    WXConvertLib.WXGetSystemData(systemWaveDataPtr);
                    return systemWaveDataValues;
                }
            }
            catch
            {
                // ignored
            }
            return null;
        }

        /// <summary>
        /// 从内存获取麦克风音Wav数据
        /// </summary>
        /// <param name="dataLength">数据长度，要与SetListenWaveLength中设置的长度一致</param>
        /// <returns></returns>
        public static int[] GetMicAudioWaveData(int dataLength)
        {
            // Mirrors GetSystemAudioWaveData with its own buffer and pointer, reading microphone
            // data; lengths below 1 return null.
            if (dataLength < 1)
            {
                return null;
            }
            try
            {
                if (micWaveDataValues == null || micWaveDataValues.Length != dataLength || micWaveDataPtr == IntPtr.Zero)
                {
                    micWaveDataValues = new int[dataLength];
                    WXConvertLib.WXSetListenWaveLength(dataLength);
                    micWaveDataPtr = GCHandle.Alloc(micWaveDataValues, GCHandleType.Pinned).AddrOfPinnedObject();
                }
                if (micWaveDataPtr != IntPtr.Zero)
                {
                    WXConvertLib.WXGetMicData(micWaveDataPtr);
                    return micWaveDataValues;
                }
            }
            catch
            {
                // ignored
            }
            return null;
        }
        /// <summary>
        /// 设置读取的内存数据长度
        /// </summary>
        /// <param name="dataLength">要设置的数据长度</param>
        public static void SetListenWaveLength(int dataLength)
        {
            // Allocates and pins new system and microphone buffers of the given length and sets
            // the native length for each; the getters reuse these buffers as long as they are
            // asked for the same length.
            systemWaveDataValues = new int[dataLength];
            WXConvertLib.WXSetListenWaveLength(dataLength);
            systemWaveDataPtr = GCHandle.Alloc(systemWaveDataValues, GCHandleType.Pinned).AddrOfPinnedObject();
            micWaveDataValues = new int[dataLength];
            WXConvertLib.WXSetListenWaveLength(dataLength);
            micWaveDataPtr = GCHandle.Alloc(micWaveDataValues, GCHandleType.Pinned).AddrOfPinnedObject();
        }
        #endregion
    }

}
