/*
 * Wraps a native WXPlayLib player handle for one media file at a time and turns its polled state
 * into .NET events. Initialize sets the file and releases any earlier handle. Start creates the
 * handle lazily, starts playback, and runs a 500 ms timer whose ticks read state and position,
 * then raise PlayStateChanged and PlayTick. The transport, seek, speed and volume methods all act
 * on the current handle, and FreeResource or Dispose destroys it. The callback delegates handed to
 * the native side are held in fields for as long as the handle exists.
 */
using System;
using System.IO;
using System.Windows.Threading;
using log4net;
using Zenvitor.ScreenRecorderPro3.Models.WXFFMPEG;
using System.Media;
using System.Timers;
using Zenvitor.Utils;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    class VideoPlayer : IDisposable
    {
        /// <summary>
        /// Milliseconds, read once from the handle in Create. SeekTo clamps requested positions
        /// against it.
        /// </summary>
        private long totalDuration;
        private long curPlayTime;
        /// <summary>
        /// Kept within 0 to 100. It is reapplied after a speed change mutes the player.
        /// </summary>
        private int curVolume = 100;
        private PlayState curPlayState;
        private bool changedSpeed;

        const int refreshTime = 500;
        /// <summary>
        /// System.Timers.Timer raises Elapsed on a thread-pool thread, so PlayTick and
        /// PlayStateChanged handlers run off the UI thread.
        /// </summary>
        private Timer playTimer;

        /// <summary>
        /// Field references keep these delegates from being collected while the native handle can
        /// still call them.
        /// </summary>
        private WXFFMPEG.VideoDataCallbck videoDataCallback;
        private WXFFMPEG.WXFfmpegOnEvent eventWCallback;

        private ILog log = LogManager.GetLogger(typeof(VideoPlayer));
        public static readonly string LogFile = Path.Combine(AppSettings.UserAppDataPath, @"log\Zenvitor.WXPlayer.log");

        public bool IsStarting { get; private set; }

        public string FilePath { get; private set; }

        /// <summary>
        /// IntPtr.Zero means no native player exists. Create sets the handle and FreeResource
        /// clears it.
        /// </summary>
        private IntPtr playID = IntPtr.Zero;

        /// <summary>
        /// 视频长度 ms
        /// </summary>
        public long TotalDuration { get { return totalDuration; } }

        /// <summary>
        /// 当前播放位置 ms
        /// </summary>
        public long CurPlayTime { get { return curPlayTime; } }

        /// <summary>
        /// Sent to the native side multiplied by 100, so 1.5 becomes 150. Create also passes it
        /// when building the handle.
        /// </summary>
        public double Speed { get; private set; } = 1.0;

        public int CurVolume { get { return curVolume; } }

        /// <summary>
        /// 当前播放状态
        /// </summary>
        public PlayState CurPlayState
        {
            get
            {
                return curPlayState;
            }
            private set
            {
                // PlayStateChanged is raised only on a real change. Writing Stopped then Paused
                // therefore notifies twice, unless the state was already Stopped.
                if (curPlayState != value)
                {
                    curPlayState = value;
                    PlayStateChanged(curPlayState);
                }
            }
        }

        public bool PauseOnStart { get; set; }

        public bool SupportChangeSpeed { get; private set; }

        public MaterialType FileType { get; set; }

        /// <summary>
        /// Each event starts with an empty handler so it can be raised without a null check.
        /// </summary>
        public event WXFFMPEG.VideoDataCallbck OnVideoData = (IntPtr a, int c, int d) => { };
        public event Action<long, long> PlayTick = (a, c) => { };
        public event Action<PlayState> PlayStateChanged = a => { };
        public event Action DurationChanged = () => { };
        /// <summary>
        /// A plain delegate field, so assigning it replaces the previous handler. It receives only
        /// event code 32.
        /// </summary>
        public Action<uint, string> WXFfmpegCallBack = (a, c) => { };
        
        private readonly object freeMutex = new object();
        private readonly object createMutex = new object();

        public VideoPlayer()
        {
            videoDataCallback = OnVideoDataCallback;
            eventWCallback = OnEventWCallback;

            playTimer = new Timer { Interval = refreshTime };
            playTimer.Elapsed += OnPlayTimerElapsed;
        }

        /// <summary>
        /// Stops and destroys any existing handle first. The new handle is not created until Start.
        /// </summary>
        public void Initialize(string filePath, MaterialType fileType = MaterialType.Video)
        {
            FileType = fileType;
            if (playID != IntPtr.Zero)
            {
                Stop();
                FreeResource();
            }
            FilePath = filePath;
            SupportChangeSpeed = CheckSupportChangeSpeed(filePath);
        }

        public int GetWXFfplayState()
        {
            return WXFFMPEG.WXPlayLib.WXFfplayGetState(playID);
        }

        public void Start(bool needPause = true)
        {
            PauseOnStart = needPause;

            int state = WXFFMPEG.WXPlayLib.WXFfplayGetState(playID);
            // State 2 is what CheckPlayState reports as Playing, so a running player is left
            // alone. States 3 and 4 resume the existing handle and restart the timer.
            if (state == 2)
            {
                return;
            }
            else if (state == 3 || state == 4)
            {
                WXFFMPEG.WXPlayLib.WXFfplayResume(playID);
                //可能上次会关
                playTimer.Start();
                return;
            }
            IsStarting = true;
            // The lock keeps two concurrent Start calls from each creating a handle; Create also
            // returns early if a handle already exists.
            lock (createMutex)
            {
                if (playID == IntPtr.Zero)
                {
                    Create();
                }
            }

            if (playID != IntPtr.Zero)
            {
                if (WXFFMPEG.WXPlayLib.WXFfplayStart(playID))
                {
                    log.InfoFormat("Play started: {0}.", FilePath);

                    // Dispose sets the timer to null, so it is rebuilt here before being started
                    // again.
                    if (playTimer == null)
                    {
                        playTimer = new Timer { Interval = refreshTime };
                        playTimer.Elapsed += OnPlayTimerElapsed;
                    }
                    playTimer.Start();

                    // With PauseOnStart, it waits 100 ms after starting, seeks to 1 ms and pauses,
                    // so playback is held near the start.
                    if (PauseOnStart)
                    {
                        System.Threading.Thread.Sleep(100);
                        WXFFMPEG.WXPlayLib.WXFfplaySeek(playID, 1);
                        WXFFMPEG.WXPlayLib.WXFfplayPause(playID);
                    }
                }
                // Runs whether or not the native start succeeded, so CurPlayState follows whatever
                // state the handle reports.
                CheckPlayState();
            }
            IsStarting = false;
        }

        public void Pause()
        {
            WXFFMPEG.WXPlayLib.WXFfplayPause(playID);
        }

        public void Resume()
        {
            WXFFMPEG.WXPlayLib.WXFfplayResume(playID);
            playTimer.Start();
        }

        /// <summary>
        /// 停止播放并复位
        /// </summary>
        public void Stop()
        {
            // Does nothing without a handle. Otherwise it stops the timer first so no tick reads
            // the handle while it is rewound to 0 and stopped.
            if(playID != IntPtr.Zero)
            {
                playTimer?.Stop();
                WXFFMPEG.WXPlayLib.WXFfplaySeek(playID, 0);
                WXFFMPEG.WXPlayLib.WXFfplayStop(playID);
                CurPlayState = PlayState.Stopped;
                log.Info(string.Format("stop: {0}, filePath:{1}", playID, FilePath));
            }
        }

        /// <summary>
        /// 落那点停下，没有黄色icon
        /// </summary>
        public void FakeStop()
        {
            // Pauses and rewinds rather than stopping the native player. Listeners see Stopped and
            // then Paused.
            playTimer.Stop();
            WXPlayLib.WXFfplayPause(playID);
            WXPlayLib.WXFfplaySeek(playID, 0);
            CurPlayState = PlayState.Stopped;
            CurPlayState = PlayState.Paused;
        }

        public void ChangeSpeed(double newSpeed)
        {
            // Ignored for formats that CheckSupportChangeSpeed rejects, for an unchanged speed, or
            // without a handle. Volume is muted during the change and restored to curVolume
            // afterwards; for example, 0.5 is sent as 50.
            if(SupportChangeSpeed)
            {
                if (newSpeed != Speed && playID != IntPtr.Zero)
                {
                    WXFFMPEG.WXPlayLib.WXFfplaySetVolume(playID, 0);
                    Speed = newSpeed;
                    WXFFMPEG.WXPlayLib.WXFfplaySpeed(playID, (int)(newSpeed * 100));
                    WXFFMPEG.WXPlayLib.WXFfplaySetVolume(playID, curVolume);
                    changedSpeed = true;
                }
            }
        }

        /// <summary>
        /// 修改视频跳转位置
        /// </summary>
        /// <param name="miniSecond">到达的视频时间点</param>
        public void SeekTo(long miniSecond)
        {
            // Requests equal to the current position are ignored. Others are clamped to
            // 1..totalDuration-1: with 10000 ms, 0 becomes 1 and 12000 becomes 9999.
            if (curPlayTime == miniSecond)
            {
                return;
            }
            //处理小于1的时间
            var newTime = miniSecond < 1 ? 1 : (miniSecond > totalDuration - 1 ? (totalDuration - 1) : miniSecond);
            if (playID != IntPtr.Zero)
            {
                WXFFMPEG.WXPlayLib.WXFfplaySeek(playID, newTime);
            }
        }

        /// <summary>
        /// 修改音量，范围在0-100，超出范围的当作0或100处理
        /// </summary>
        /// <param name="volume"></param>
        public void SetVolume(int volume)
        {
            // Without a handle the call is dropped and curVolume keeps its old value. Out-of-range
            // input is clamped, so 150 is stored as 100 and -5 as 0.
            if (playID != IntPtr.Zero)
            {
                curVolume = volume < 0 ? 0 : (volume > 100 ? 100 : volume);
                WXFFMPEG.WXPlayLib.WXFfplaySetVolume(playID, curVolume);
            }
        }

        /// <summary>
        /// 获取当前播放进度的图片，调用前请确保播放或暂停状态下进行调用
        /// </summary>
        public bool TakeCurrentScreenshot(string filePath)
        {
            if (string.IsNullOrEmpty(filePath))
                return false;
            try
            {
                // The native call's result is not read; success is decided by whether the file
                // exists afterwards.
                WXFFMPEG.WXPlayLib.WXFfplayShotPicture(playID, filePath, 100);
                return File.Exists(filePath);
            }
            catch (Exception e)
            {
                log.ErrorFormat("Error while taking screenshot , {0}, {1}.", filePath, e.Message);
            }
            return false;
        }

        void OnVideoDataCallback(IntPtr ptrbuf, int width, int height)
        {
            OnVideoData(ptrbuf, width, height);
        }

        void OnEventWCallback(IntPtr ptrCtx, string wszID, uint iEvent, string wszMsg)
        {
            // Only event code 32 is forwarded; every other event is dropped.
            if (iEvent == 32)
            {
                WXFfmpegCallBack?.Invoke(iEvent, wszMsg);
            }
        }

        private void OnPlayTimerElapsed(object sender, ElapsedEventArgs e)
        {
            // updatingProgress stops a tick from running while a previous one is still in
            // progress.
            if (playID == IntPtr.Zero || updatingProgress)
                return;

            updatingProgress = true;
            try
            {
                //一些异常情况可能导致视频进度无法到达最后就提前结束演播了
                int state = CheckPlayState();

                // On state 4 the player is paused and rewound to 0, and no PlayTick is raised for
                // that tick.
                if (state == 4)
                {
                    WXFFMPEG.WXPlayLib.WXFfplayPause(playID);
                    WXFFMPEG.WXPlayLib.WXFfplaySeek(playID, 0);
                    return;
                }

                var timeMs = WXFFMPEG.WXPlayLib.WXFfplayGetCurrTime(playID);
                // After a speed change, the first reading is dropped if it moved more than 3 ms
                // from the stored position. For example, 5000 then 5010 is skipped, but 5000 then
                // 5002 is kept.
                if (changedSpeed)
                {
                    changedSpeed = false;
                    var abs = Math.Abs(timeMs - curPlayTime);
                    if(abs > 3)
                    {
                        return;
                    }
                }

                curPlayTime = timeMs;
                // Positions outside 0..totalDuration are still stored in curPlayTime, but they are
                // not reported.
                if (curPlayTime >= 0 && curPlayTime <= totalDuration)
                {
                    PlayTick(curPlayTime, totalDuration);
                }
            }
            finally
            {
                updatingProgress = false;
            }
        }

        /// <summary>
        /// 把SDK中的播放状态转换为当前演播的状态，并返回SDK的播放状态
        /// </summary>
        /// <returns>SDK的播放状态，@see WXFFMPEG</returns>
        private int CheckPlayState()
        {
            int state = WXFFMPEG.WXPlayLib.WXFfplayGetState(playID);
            switch (state)
            {
                case 2:
                    CurPlayState = PlayState.Playing;
                    break;
                case 3:
                    CurPlayState = PlayState.Paused;
                    break;
                case 4:
                    CurPlayState = PlayState.Stopped;
                    CurPlayState = PlayState.Paused;
                    break;
                case 1:
                default:
                    CurPlayState = PlayState.Stopped;
                    break;
            }
            return state;
        }

        /// <summary>
        /// Removes every subscriber from the four events, including the initial empty handlers.
        /// </summary>
        void FreeEvent()
        {
            foreach (var d in this.OnVideoData.GetInvocationList())
            {
                this.OnVideoData -= (WXFFMPEG.VideoDataCallbck)d;
            }
            foreach (var d in this.PlayTick.GetInvocationList())
            {
                this.PlayTick -= (Action<long, long>)d;
            }
            foreach (var d in this.PlayStateChanged.GetInvocationList())
            {
                this.PlayStateChanged -= (Action<PlayState>)d;
            }
            foreach (var d in this.DurationChanged.GetInvocationList())
            {
                this.DurationChanged -= (Action)d;
            }
        }

        /// <summary>
        /// 检测是否支持变速
        /// </summary>
        bool CheckSupportChangeSpeed(string filePath)
        {
            // ToLower makes the check case-insensitive. A file with no extension, or with .wmv,
            // .asf, .wav or .wma, reports no speed support.
            string ext = Path.GetExtension(filePath).ToLower();
            return !string.IsNullOrEmpty(ext) && ext != ".wmv" && ext != ".asf" && ext != ".wav" && ext != ".wma";
        }

        public enum PlayState
        {
            Stopped,
            Playing,
            Paused
        }

        bool disposed = false;

        /// <summary>
        /// The finalizer path releases only the native handle; the timer is not touched.
        /// </summary>
        ~VideoPlayer()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// 释放资源
        /// </summary>
        public void FreeResource()
        {
            // Both callbacks are cleared before the handle is destroyed. A repeated call finds
            // playID already zero and only logs.
            lock (freeMutex)
            {
                log.Info(string.Format("destroy: {0}, filePath:{1}", playID, FilePath));
                if (playID != IntPtr.Zero)
                {
                    WXPlayLib.WXFfplaySetVideoCB(playID, null);
                    WXPlayLib.WXFfplaySetEventCb(playID, null);
                    WXPlayLib.WXFfplayDestroy(playID);
                    playID = IntPtr.Zero;
                }
            }
        }

        /// <summary>
        /// 创建播放器
        /// </summary>
        private bool Create()
        {
            // Returns false without creating anything if the file is missing. Pictures are opened
            // with the "image" type; other files pass an empty type, and both use the current
            // speed times 100.
            if (playID != IntPtr.Zero)
                return true;
            if (!File.Exists(FilePath))
            {
                log.WarnFormat("File not exist: {0}.", FilePath);
                return false;
            }
            try
            {
                playID = IntPtr.Zero;
                if (playID == IntPtr.Zero)
                {
                    if (FileType == MaterialType.Picture)
                    {
                        playID = WXFFMPEG.WXPlayLib.WXFfplayCreate("image", FilePath, (int)(Speed * 100), 0);
                    }
                    else
                    {
                        playID = WXFFMPEG.WXPlayLib.WXFfplayCreate("", FilePath, (int)(Speed * 100), 0);
                    }
                    log.Info(string.Format("create: {0}, filePath:{1}", playID, FilePath));
                }
                if (playID == IntPtr.Zero)
                {
                    log.ErrorFormat("Can not create video play: {0}.", FilePath);
                    return false;
                }

                // Callbacks are registered and the duration is read only after a non-zero handle
                // exists. Any exception along the way leaves playID zero and the method returns
                // false.
                WXFFMPEG.WXPlayLib.WXFfplaySetVideoCB(playID, videoDataCallback);
                WXFFMPEG.WXPlayLib.WXFfplaySetEventCb(playID, eventWCallback);

                totalDuration = WXFFMPEG.WXPlayLib.WXFfplayGetTotalTime(playID);
                DurationChanged();
            }
            catch (Exception e)
            {
                log.ErrorFormat("Error while create play, {0}, {1}.", FilePath, e.Message);

                playID = IntPtr.Zero;
            }
            return playID != IntPtr.Zero;
        }

        /// <summary>
        /// The native handle is freed on both paths. The timer, a managed object, is disposed only
        /// when disposing is true.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposed)
                return;

            FreeResource();

            if (disposing)
            {
                playTimer?.Dispose();
                playTimer = null;
            }
            
            disposed = true;
        }
        /// <summary>
        /// Re-entry guard for OnPlayTimerElapsed, reset in its finally block.
        /// </summary>
        private bool updatingProgress = false;
    }
}
