using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Recording;
using Zenvitor.Utils.Record;
using Zenvitor.Utils.WinAPI;
using log4net;
using System;
using System.Diagnostics;
using System.Threading;
using System.Threading.Tasks;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    /// <summary>
    /// Polls processes once a second and starts a follow recording when the chosen program runs,
    /// stopping it when that process exits.
    /// </summary>
    static class FollowRecordManager
    {
        static ILog log = LogManager.GetLogger(typeof(FollowRecordManager));

        #region monitoring changed
        public static event Action MonitoringChanged = () => { };

        private static bool monitoring = false;
        public static bool Monitoring
        {
            get { return monitoring; }
            set
            {
                if (monitoring != value)
                {
                    monitoring = value;
                    OnMonitoringChanged();
                }
            }
        }

        #endregion

        #region follow record starting

        public static event Action<FollowRecord> FollowRecordStarting = (a) => { };

        #endregion

        #region follow record stopping

        public static event Action<FollowRecord> FollowRecordStopping = (a) => { };

        #endregion

        private static bool running = false;
        private static bool checking = false;

        private static FollowRecord followRecordInst;
        public static FollowRecord FollowRecordInst
        {
            get { return followRecordInst; }
        }

        private static Process curRecProcess;

        private static bool recStoppingForProcessExit = false;

        #region 对外函数接口
        /// <summary>
        /// Events must be bound before the polling task starts, so a stop arriving at once still
        /// clears curRecProcess.
        /// </summary>
        public static void Initialize()
        {
            BindRecEvents();
            followRecordInst = FollowRecordIO.ReadFormXml() ?? new FollowRecord();
            Monitoring = AppSettings.RecMonitorProcess;

            running = true;
            Task.Factory.StartNew(new Action(() => CheckingProc()));
        }

        /// <summary>
        /// Saves the monitoring state before clearing it; setting Monitoring false writes false to
        /// the same setting again.
        /// </summary>
        public static void UnInitialize()
        {
            running = false;
            AppSettings.RecMonitorProcess = Monitoring;
            Monitoring = false;
            // 关闭内进程监控
            ProgressHelper.Running = false;
        }

        /// <summary>
        /// Copies into the shared instance so the polling thread sees the new settings; the save
        /// runs off the calling thread.
        /// </summary>
        public static void Update(FollowRecord newfrec)
        {
            followRecordInst.CopyData(newfrec);

            Task.Factory.StartNew(new Action(() => 
                {
                    FollowRecordIO.SaveToXml(followRecordInst);
                }
            ));
        }
        #endregion

        #region 启动或者停止监控

        /// <summary>
        /// Exceptions from subscribers are swallowed so a bad handler cannot break the state
        /// change.
        /// </summary>
        private static void OnMonitoringChanged()
        {
            AppSettings.RecMonitorProcess = Monitoring;
            log.Info(Monitoring ? "Started monitoring." : "Stopped monitoring.");
            try
            {
                MonitoringChanged();
            }
            catch
            {
            }
        }

        #endregion

        #region 监视进程

        /// <summary>
        /// Runs on a worker thread until UnInitialize clears running; errors in one check are
        /// logged and polling goes on.
        /// </summary>
        private static void CheckingProc()
        {
            while (running)
            {
                if (Monitoring && !checking)
                {
                    checking = true;
                    try
                    {
                        CheckTask();
                    }
                    catch (System.Exception ex)
                    {
                        log.ErrorFormat("Error in checking, {0}, {1}.", followRecordInst.ProcessFilePath, ex.Message);
                    }
                    checking = false;
                }

                if (!running)
                {
                    break;
                }

                Thread.Sleep(1000);
            }
        }

        /// <summary>
        /// While a follow recording runs, only that exact process (id and name) is looked for;
        /// otherwise any process whose path matches starts recording.
        /// </summary>
        private static void CheckTask()
        {
            string processFilePath = followRecordInst.ProcessFilePath;
            if (string.IsNullOrEmpty(processFilePath))
            {
                return;
            }

            bool anyMatch = false;
            foreach (Process proinfo in Process.GetProcesses())
            {
                if (curRecProcess != null)
                {
                    anyMatch = curRecProcess.Id == proinfo.Id && curRecProcess.ProcessName == proinfo.ProcessName;
                    if (anyMatch)
                    {
                        break;
                    }
                }
                else
                {
                    if (CheckProcessMatch(proinfo, processFilePath))
                    {
                        // Does not start if any recording is already running, including one the
                        // user started by hand.
                        if (!RecordManager.IsRecording && StartRec(followRecordInst.CreateRecord()))
                        {
                            //new record started and rec for process
                            curRecProcess = proinfo;
                            anyMatch = true;
                            log.InfoFormat("Rec started for process match, {0}.", processFilePath);
                            break;
                        }
                    }
                }
            }

            // The tracked process is gone, so the flag tells OnRecStopped this stop came from the
            // program exiting.
            if (curRecProcess != null && !anyMatch)
            {
                recStoppingForProcessExit = true;
                log.InfoFormat("Process {0} exited, stop recording for it.", processFilePath);
                RecordManager.StopRecording();
            }
        }

        /// <summary>
        /// Compares full paths exactly, so a different case or path form does not match.
        /// </summary>
        private static bool CheckProcessMatch(Process proInfo, string motoringProcess)
        {
            return proInfo != null && !string.IsNullOrEmpty(motoringProcess) &&
                Win32.GetProcessPath(proInfo.Id) == motoringProcess;
        }

        /// <summary>
        /// Raises FollowRecordStarting before the record is started, even if starting then fails.
        /// </summary>
        private static bool StartRec(IRecord record)
        {
            FollowRecordStarting(FollowRecordInst);

            bool ret = false;
            // 这里肯定不是UI线程，所以使用dispatcher
            System.Windows.Application.Current.Dispatcher.Invoke(new Action(() => { ret = RecordManager.StartRecording(record); }));
            return ret;
        }
        #endregion

        #region 录制事件绑定（都放在UI线程直接处理）

        private static void BindRecEvents()
        {
            Rec.onError += OnRecError;
            Rec.onStopped += OnRecStopped;
        }

        private static void UnBindRecEvents()
        {
            Rec.onError -= OnRecError;
            Rec.onStopped -= OnRecStopped;
        }

        private static void OnRecError(string sessionID, enumErrorCode erroCode, string message)
        {
            curRecProcess = null;
        }

        /// <summary>
        /// Any stop not caused by the program exiting counts as the user stopping, so monitoring is
        /// turned off.
        /// </summary>
        private static void OnRecStopped(string sessionID, enumRecStopType stopType, string outputFile)
        {
            curRecProcess = null;
            if (recStoppingForProcessExit)
            {
                // 因进程退出导致的Follow录制停止
                FollowRecordStopping(FollowRecordInst);
            }
            else
            {
                // Monitoring状态属于用户主动操作
                Monitoring = false;
            }
            // Cleared after every stop so the next stop is not taken as a program exit.
            recStoppingForProcessExit = false;
        }

        #endregion
    }
}
