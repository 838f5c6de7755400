/*
 * Holds one scheduled recording task: when it fires (a single start time, or a time of day on
 * chosen weekdays), what it captures, how long it runs, how often it repeats and what happens when
 * it finishes. Start checks the devices, builds an IRecord in SetRecordOptions, subscribes to the
 * static Rec events and launches the recording through StartRec. The event handlers claim the new
 * session ID, then either restart the recording through RepeateStartRecording or end the task
 * through Stop. The recorder instance, the claimed session IDs and the repeat counter are shared
 * by these calls, so Start must run before any repeat.
 */
using Zenvitor.ScreenRecorderPro3.Localization;
using log4net;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;

using PriveVelRecord = Zenvitor.Utils.Record.Rec;
using PriveVelMediaInfo = Zenvitor.Utils.Record.MediaInfo;
using Zenvitor.Utils.Record;
using Zenvitor.ScreenRecorderPro3.Recording;
using Zenvitor.Utils.ScreenshotLight;
using System.Drawing;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using System.Windows.Threading;
using System.Threading;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    internal class ScheduleTask : NotifyPropertyChangedObject
    {
        /// <summary>
        /// One logger per instance, keyed by this type, so task messages from every instance share
        /// one logger name.
        /// </summary>
        private ILog log = LogManager.GetLogger(typeof(ScheduleTask));

        /// <summary>
        /// An empty string means no recording session is currently claimed; OnRecStart only claims
        /// a session while this is empty, and StartRec clears it before each launch.
        /// </summary>
        private string curRecSessionID = "";
        /// <summary>
        /// Every session this task has claimed, kept so OnRecCompleted can still recognise
        /// completions of earlier repeats; entries are only added here, never removed.
        /// </summary>
        private List<string> recSessionIDs = new List<string>();

        /// <summary>
        /// Waiting means armed for its start time, Pending means suspended, Running means
        /// recording, and Stopped means done; a daily task returns to Waiting rather than Stopped.
        /// </summary>
        public enum TaskStatus
        {
            Waiting = 0,
            Stopped,
            Running,
            Pending
        }

        /// <summary>
        /// Passed to Stop and OnTaskStopped; only Manual and Deleted stop the recorder directly,
        /// and only Finished runs the completed action.
        /// </summary>
        public enum TaskStopReason
        {
            Finished = 0,
            Deleted,
            Manual,
            ErrorOccurred,
            Outdated
        }

        /// <summary>
        /// The last two members are aliases that share the values of the first two, so comparisons
        /// cannot tell Manually from StopTime or AutoEnding from Duration.
        /// </summary>
        public enum TaskStopTimeType
        {
            Duration = 0,
            StopTime,
            Manually = StopTime,
            AutoEnding = Duration,
        }

        /// <summary>
        /// The last member is an alias with the same value as the second, so both select the same
        /// action.
        /// </summary>
        public enum TaskCompletedAction
        {
            None = 0,
            ExitPriveVel,
            Sleep,
            Shutdown,
            ExitDormemexREC = ExitPriveVel,
        }

        private string name = "";


        public string Name
        {
            get { return name; }
            set { Set(ref name, value); }
        }

        /// <summary>
        /// Builds the task's Name onto a fixed prefix, so two tasks with the same Name produce the
        /// same string.
        /// </summary>
        public string WindowTaskName
        {
            get { return string.Format("PrivevelRecordingTask-e0bc89ef3c58-{0}", name); }
        }

        /// <summary>
        /// For a daily task only the time of day of this value is used; for a one-off task the full
        /// date and time is used.
        /// </summary>
        private DateTime startTime = DateTime.Now;

        private TaskStatus status = TaskStatus.Waiting;

        public TaskStatus Status
        {
            get { return status; }
            set { Set(ref status, value); }
        }

        public DateTime StartTime
        {
            get { return startTime; }
            set { Set(ref startTime, value); }
        }

        private bool isUseScreen = true;

        public bool IsUseScreen
        {
            get { return isUseScreen; }
            set { Set(ref isUseScreen, value); }
        }

        private bool isUseAudio = true;

        public bool IsUseAudio
        {
            get { return isUseAudio; }
            set { Set(ref isUseAudio, value); }
        }

        private bool isUseCamera = false;

        public bool IsUseCamera
        {
            get { return isUseCamera; }
            set { Set(ref isUseCamera, value); }
        }

        /// <summary>
        /// For a one-off task this is StartTime. For a daily task it is the next time the task's
        /// time of day falls on an enabled weekday. Example: now Wednesday 10:00, time 09:00,
        /// DaysOn {1, 3}: today has passed, and Thursday to Sunday are off, so the result is the
        /// next Monday at 09:00.
        /// </summary>
        public DateTime ActualStartTime
        {
            get
            {
                if (!Daily)
                {
                    return startTime;
                }

                DateTime now = DateTime.Now;
                DateTime newStartTime = new DateTime(now.Year, now.Month, now.Day, startTime.Hour, startTime.Minute, startTime.Second);
                // Today counts only when the time of day is still ahead and today is enabled; a
                // time equal to now is treated as passed.
                if (newStartTime > now && DaysOn.Contains((int)now.DayOfWeek))
                {
                    return newStartTime;
                }

                // Checks i = 1 to 7, so the same weekday a week later is reached when today is the
                // only enabled day and its time has passed.
                for (int i = 1; i < 8; ++i)
                {
                    DateTime date = now.AddDays(i);
                    if (DaysOn.Contains((int)date.DayOfWeek))
                    {
                        return new DateTime(date.Year, date.Month, date.Day, startTime.Hour, startTime.Minute, startTime.Second);
                    }
                }

                // Only reached when DaysOn is empty, in which case the stored StartTime is
                // returned unchanged.
                return startTime;
            }
        }

        /// <summary>
        /// The length in seconds; 600 is ten minutes.
        /// </summary>
        private int duration = 600;

        public int Duration
        {
            get { return duration; }
            set
            {
                var before = duration;
                Set(ref duration, value);

                // TaskDuration is derived from the same field, so its bindings are refreshed only
                // when the seconds value really changed.
                if (duration != before)
                {
                    OnPropertyChanged("TaskDuration");
                }
            }
        }

        public TimeSpan TaskDuration
        {
            get
            {
                // Whole seconds only; 600 gives 00:10:00.
                return new TimeSpan(0, 0, duration);
            }
            set
            {
                // The cast below drops fractions of a second: a value of 90.7 seconds stores 90,
                // and both properties are notified because 90.7 differs from the stored value.
                if (value.TotalSeconds != duration)
                {
                    duration = (int)value.TotalSeconds;
                    OnPropertyChanged("TaskDuration");
                    OnPropertyChanged("Duration");
                }
            }
        }

        private TaskStopTimeType stopTimeType = TaskStopTimeType.Duration;

        public TaskStopTimeType StopTimeType
        {
            get { return stopTimeType; }
            set { Set(ref stopTimeType, value); }
        }

        private Rectangle region = Rectangle.Empty;

        public Rectangle Region
        {
            get { return region; }
            set { Set(ref region, value); }
        }

        private RecordModel.SupportedRegionMode regionMode = RecordModel.SupportedRegionMode.Fullscreen;

        public RecordModel.SupportedRegionMode RegionMode
        {
            get { return regionMode; }
            set { Set(ref regionMode, value); }
        }

        /// <summary>
        /// The region mode that recording actually uses: None whenever screen capture is off,
        /// whatever RegionMode holds.
        /// </summary>
        public RecordModel.SupportedRegionMode TaskRegionMode
        {
            get
            {
                // 不录制桌面时，忽略桌面区域属性
                if (!IsUseScreen)
                {
                    return RecordModel.SupportedRegionMode.None;
                }

                return RegionMode;
            }
        }

        private enumAudioInput audioInput = enumAudioInput.Microphone;

        public enumAudioInput AudioInput
        {
            get { return audioInput; }
            set { Set(ref audioInput, value); }
        }

        /// <summary>
        /// The audio input that recording actually uses: None whenever audio capture is off,
        /// whatever AudioInput holds.
        /// </summary>
        public enumAudioInput TaskAudioInput
        {
            get
            {
                if (!IsUseAudio)
                {
                    return enumAudioInput.None;
                }

                return AudioInput;
            }
        }

        private string webcam = "";

        public string Webcam
        {
            get { return webcam; }
            set { Set(ref webcam, value); }
        }

        /// <summary>
        /// The webcam name that recording actually uses: empty whenever camera capture is off, so
        /// callers test it with IsNullOrEmpty.
        /// </summary>
        public string TaskWebcam
        {
            get
            {
                if (!IsUseCamera)
                {
                    return "";
                }

                return Webcam;
            }
        }

        private TaskCompletedAction completedAction = TaskCompletedAction.None;

        public TaskCompletedAction CompletedAction
        {
            get { return completedAction; }
            set { Set(ref completedAction, value); }
        }

        /// <summary>
        /// A screen device name; null or empty means no particular screen, and CheckDeviceValid
        /// then skips the screen check.
        /// </summary>
        public string ChosenScreen { get; set; }

        public bool Hide { get; set; }

        private bool daily = false;

        public bool Daily
        {
            get { return daily; }
            set
            {
                // The comparison keeps DailyDetails from being re-notified when the value does not
                // change.
                if (daily != value)
                {
                    Set(ref daily, value);
                    RaisePropertyChanged("DailyDetails");
                }
            }
        }

        private bool repeat = false;

        public bool Repeat
        {
            get { return repeat; }
            set { Set(ref repeat, value); }
        }

        /// <summary>
        /// When true, a repeating task restarts after every stop, whatever the count, until the
        /// user stops the recording.
        /// </summary>
        private bool repeatStopManually = false;

        public bool RepeatStopManually
        {
            get { return repeatStopManually; }
            set { Set(ref repeatStopManually, value); }
        }

        /// <summary>
        /// The upper limit on recordings in one run when repeats are not stopped manually; error
        /// retries also stop at this limit.
        /// </summary>
        private int repeatStopCount = 10;

        public int RepeatStopCount
        {
            get { return repeatStopCount; }
            set { Set(ref repeatStopCount, value); }
        }

        /// <summary>
        /// The number of recordings that ended, by stop or by error, since the last Start or Stop;
        /// it resets to 0 in both.
        /// </summary>
        private int repeatedCount = 0;

        // Sunday = 0, Monday = 1, ..., Saturday = 6
        private List<int> daysOn = new List<int>();

        public List<int> DaysOn
        {
            get { return daysOn; }
            set
            {
                // This compares list references, so changing the current list in place raises no
                // notification; CopyData raises DailyDetails itself for that reason.
                if (daysOn != value)
                {
                    Set(ref daysOn, value);
                    RaisePropertyChanged("DailyDetails");
                }
            }
        }

        /// <summary>
        /// Empty for one-off tasks. Seven days gives the "every day" text. Exactly Monday to Friday
        /// gives the "working days" text. Any other set is listed in the list's own order, joined
        /// by spaces. A daily task with no days gives an empty string.
        /// </summary>
        public string DailyDetails
        {
            get
            {
                if (!Daily)
                {
                    return "";
                }

                if (daysOn.Count == 7)
                {
                    return Localization.Localization.Get("Everyday");
                }

                // The count must be exactly five and each of 1 to 5 must be present; {1, 2, 3, 4,
                // 6} fails at 5 and falls through to the listed form.
                bool isWorkingDay = daysOn.Count == 5;
                for (int i = 1; i < 6; ++i)
                {
                    isWorkingDay = isWorkingDay && daysOn.Contains(i);
                    if (!isWorkingDay)
                    {
                        break;
                    }
                }

                if (isWorkingDay)
                {
                    return Localization.Localization.Get("WorkingDays");
                }

                StringBuilder sb = new StringBuilder();
                for (int i = 0; i < DaysOn.Count; ++i)
                {
                    sb.Append(GetDayDesc(DaysOn[i]));
                    if (i < DaysOn.Count - 1)
                    {
                        sb.Append(" ");
                    }
                }

                return sb.ToString();
            }
        }

        /// <summary>
        /// Only one-off tasks can be out of date; a daily task always has a next occurrence.
        /// </summary>
        public bool IsOutdate
        {
            get
            {
                return !Daily && (DateTime.Now >= StartTime);
            }
        }

        #region Task operations

        /// <summary>
        /// Only a waiting task can be suspended; running or stopped tasks are left as they are.
        /// </summary>
        public void Suspend()
        {
            if (Status == TaskStatus.Waiting)
            {
                Status = TaskStatus.Pending;
            }
        }

        /// <summary>
        /// Only undoes Suspend; tasks in any other state are left as they are.
        /// </summary>
        public void Resume()
        {
            if (Status == TaskStatus.Pending)
            {
                Status = TaskStatus.Waiting;
            }
        }

        /// <summary>
        /// Copies every setting, including Status, from the given task. It does not copy callbacks,
        /// the recorder, session IDs or the repeat counter. A null argument does nothing.
        /// </summary>
        public void CopyData(ScheduleTask task)
        {
            if (task != null)
            {
                Name = task.Name;
                StartTime = task.StartTime;
                Status = task.Status;
                Duration = task.Duration;
                StopTimeType = task.StopTimeType;
                Region = task.Region;
                RegionMode = task.RegionMode;
                AudioInput = task.AudioInput;
                Webcam = task.Webcam;
                CompletedAction = task.CompletedAction;
                ChosenScreen = task.ChosenScreen;
                Hide = task.Hide;
                Daily = task.Daily;
                Repeat = task.Repeat;
                RepeatStopManually = task.RepeatStopManually;
                RepeatStopCount = task.RepeatStopCount;
                IsUseCamera = task.IsUseCamera;
                IsUseAudio = task.IsUseAudio;
                IsUseScreen = task.IsUseScreen;

                // The days are copied by content into this task's own list, so the two tasks never
                // share one list and a later change to one does not touch the other.
                DaysOn.Clear();
                DaysOn.AddRange(task.DaysOn);

                RaisePropertyChanged("DailyDetails");
            }
        }

        public void Stop(TaskStopReason reason)
        {
            // Guards against a second stop of a one-off task. A daily task's status is Waiting
            // after a stop, so this guard does not block it.
            if (Status == TaskStatus.Stopped)
            {
                log.ErrorFormat("Trying Stop task {0} while {1} status, {2}.", Name, Status.ToString(), reason.ToString());
                return;
            }

            // A daily task is re-armed for its next enabled day; a one-off task ends.
            Status = Daily ? TaskStatus.Waiting : TaskStatus.Stopped;
            repeatedCount = 0;

            log.DebugFormat("Task {0} stoped, {1}.", Name, reason.ToString());

            OnTaskStopped(reason);
        }

        private void OnTaskStopped(TaskStopReason reason)
        {
            log.InfoFormat("{0}: OnTaskStopped {1}.", Name, reason.ToString());
            // Unsubscribes first so the static recorder events no longer reach this task while it
            // finishes stopping.
            UnbindRecEvents();

            if (reason == TaskStopReason.Manual || reason == TaskStopReason.Deleted)
            {
                // Stops the recorder only if the active session is the one this task claimed, so a
                // recording started elsewhere is not cut short.
                if (curRecSessionID == RecordManager.RecordingSecession)
                {
                    RecordManager.StopRecording();
                }
            }

            if (stoppingCallback != null)
            {
                stoppingCallback(this);
            }

            // The completed action (such as exiting, sleep or shutdown) runs only after a normal
            // finish, never after an error, a manual stop or a deletion.
            if (reason == TaskStopReason.Finished)
            {
                RecordManager.DoCompletedOption(CompletedAction, name);
            }
        }

        #endregion

        #region Rec events

        /// <summary>
        /// Rec's events are static and shared by every subscriber, so each handler below first
        /// checks the session ID against this task's own sessions.
        /// </summary>
        private void BindRecEvents()
        {
            PriveVelRecord.onStart += OnRecStart;
            PriveVelRecord.onError += OnRecError;
            PriveVelRecord.onStopped += OnRecStopped;
            PriveVelRecord.onCompleted += OnRecCompleted;
            log.DebugFormat("{0}: Rec events binded.", Name);
        }

        private void UnbindRecEvents()
        {
            PriveVelRecord.onStart -= OnRecStart;
            PriveVelRecord.onError -= OnRecError;
            PriveVelRecord.onStopped -= OnRecStopped;
            PriveVelRecord.onCompleted -= OnRecCompleted;
            log.DebugFormat("{0}: Rec events unbinded...", Name);
        }

        /// <summary>
        /// Only the first session started after StartRec is claimed; later sessions are ignored
        /// while curRecSessionID is set.
        /// </summary>
        private void OnRecStart(string sessionID)
        {
            if (curRecSessionID != "")
            {
                return;
            }

            // Clears the trial-cut flag for the session now starting; SetRecordOptions may have
            // started trial-cut handling for this task's duration.
            UIRecOptions.IsCutTrailTime = false;
            curRecSessionID = sessionID;
            // Recorded in the history so OnRecCompleted can match this session even after a later
            // repeat has claimed a newer one.
            recSessionIDs.Add(curRecSessionID);
            log.InfoFormat("{0}: OnRecStart:{1}, {2} times.", Name, sessionID, repeatedCount);
        }

        /// <summary>
        /// Counts a failed recording as one attempt, then retries while Repeat is on and the count
        /// is below RepeatStopCount. The retry calls StartRec directly, without the device check or
        /// wait that RepeateStartRecording does. With RepeatStopCount 10, a failure that brings the
        /// count to 10 ends the task with ErrorOccurred. RepeatStopManually is not consulted here.
        /// </summary>
        private void OnRecError(string sessionID, enumErrorCode erroCode, string message)
        {
            if (curRecSessionID != sessionID)
            {
                return;
            }

            log.ErrorFormat("{0}: OnRecError: {1}, {2}, {3}, {4} times, {5} total.", Name, sessionID, erroCode.ToString(), message, repeatedCount, RepeatStopCount);

            ++repeatedCount;
            if (Repeat && (repeatedCount < RepeatStopCount))
            {
                if (StartRec(record))
                {
                    return;
                }
            }

            Stop(TaskStopReason.ErrorOccurred);
        }

        /// <summary>
        /// Decides what follows a finished recording: a user stop ends the task as Manual, pending
        /// repeats restart it, and otherwise it ends as Finished. Example: Repeat on,
        /// RepeatStopCount 3: stops 1 and 2 leave the count below 3 and restart, stop 3 makes it 3
        /// and finishes, giving three recordings.
        /// </summary>
        private void OnRecStopped(string sessionID, enumRecStopType stopType, string outputFile)
        {
            if (curRecSessionID != sessionID)
            {
                return;
            }

            // Logged before the increment below, hence the + 1.
            log.InfoFormat("{0}: OnRecStopped: {1}, {2} times done, {3} total.", Name, sessionID, repeatedCount + 1, RepeatStopCount);

            ++repeatedCount;
            // A stop by the user takes priority over any remaining repeats.
            if (RecordManager.ManualStopped)
            {
                log.InfoFormat("Stopping task {0} for rec stopped manually.", Name);
                Stop(TaskStopReason.Manual);
                return;
            }

            if (Repeat && (RepeatStopManually || (repeatedCount < RepeatStopCount)))
            {
                RepeateStartRecording();
                return;
            }

            if (Daily)
            {
                // Clears the claimed session before stopping, so a later StartRec for the next day
                // begins with no session claimed.
                curRecSessionID = "";
                Stop(TaskStopReason.Finished);
                return;
            }

            Stop(TaskStopReason.Finished);
        }

        /// <summary>
        /// Matches against the full session history, not only curRecSessionID, so a completion from
        /// any recording of this task counts. While repeats remain it returns without stopping,
        /// using the same test as OnRecStopped.
        /// </summary>
        private void OnRecCompleted(string sessionID, PriveVelMediaInfo mi)
        {
            if (!recSessionIDs.Contains(sessionID))
            {
                return;
            }

            log.InfoFormat("Rec completed: {0}.", sessionID);

            if (Repeat && (RepeatStopManually || (repeatedCount < RepeatStopCount)))
            {
                return;
            }

            Stop(TaskStopReason.Finished);
        }

        #endregion

        /// <summary>
        /// Answers whether the task should fire at curTime. Only Waiting tasks can fire. The match
        /// window is 2 seconds from the start time, including the start and excluding the end.
        /// Example: start 09:00:00, curTime 09:00:01.5 gives a span of 1.5 and fires; 09:00:02
        /// gives 2 and does not.
        /// </summary>
        public bool IsStartTime(DateTime curTime)
        {
            if (Status != TaskStatus.Waiting)
            {
                return false;
            }

            if (Daily)
            {
                if (DaysOn.Contains((int)curTime.DayOfWeek))
                {
                    // A daily task compares only the time of day, so the window does not run past
                    // midnight.
                    double span = curTime.TimeOfDay.TotalSeconds - StartTime.TimeOfDay.TotalSeconds;
                    if ((span >= 0) && (span < 2))
                    {
                        log.DebugFormat("Task {0} daily start time reached, {1}, {2}, {3}.", Name, startTime, curTime.DayOfWeek.ToString(), curTime);
                        return true;
                    }
                }
            }
            else
            {
                // A one-off task compares full date and time, so the same time on another date
                // never matches.
                double span = (curTime - StartTime).TotalSeconds;

                if ((span >= 0) && (span < 2))
                {
                    log.DebugFormat("Task {0} start time reached, {1}.", Name, StartTime);
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Checks that what the task would capture exists now: the chosen screen, a region that
        /// overlaps the screens, something to record when there is no screen, and the named webcam.
        /// It returns false on the first failed check. Region modes other than the three below pass
        /// the mode check.
        /// </summary>
        public bool CheckDeviceValid()
        {
            if (TaskRegionMode == RecordModel.SupportedRegionMode.Fullscreen)
            {
                if (!string.IsNullOrEmpty(ChosenScreen) && ScreenHelper.GetScreenByDeviceName(ChosenScreen) == null)
                {
                    log.InfoFormat("Task {0} chosen screen {1} not exists.", Name, ChosenScreen);
                    return false;
                }
            }
            else if (TaskRegionMode == RecordModel.SupportedRegionMode.Custom)
            {
                System.Drawing.Rectangle allScreenBounds = ScreenHelper.GetAllScreenBounds();
                // Any overlap with the combined bounds of all screens is enough; the region does
                // not need to lie fully on screen.
                if (!allScreenBounds.IntersectsWith(Region))
                {
                    log.InfoFormat("Task {0} region not in screen bounds, {1}, {2}.", Name, Region.ToString(), allScreenBounds.ToString());
                    return false;
                }
            }
            else if (TaskRegionMode == RecordModel.SupportedRegionMode.None)
            {
                if ((TaskAudioInput == enumAudioInput.None) && string.IsNullOrEmpty(TaskWebcam))
                {
                    log.InfoFormat("Task {0} is recording nothing.", Name);
                    return false;
                }
            }

            // A webcam is checked in every region mode, so a screen task with a missing camera
            // also fails.
            if (!string.IsNullOrEmpty(TaskWebcam))
            {
                if (WebcamModel.Instance.GetWebcamDeviceByName(TaskWebcam) == null)
                {
                    log.InfoFormat("Task {0} webcam {1} not exist.", Name, TaskWebcam);
                    return false;
                }
            }

            return true;
        }

        private Action<ScheduleTask> startingCallback = null;

        private Action<ScheduleTask> stoppingCallback = null;

        /// <summary>
        /// Launches the task unless it is already running. The callbacks are stored before any
        /// check because Stop and each restart call them later. On every failure path Status goes
        /// back to Waiting for daily tasks and to Stopped for one-off tasks, and Running is set
        /// only after the recording has really started.
        /// </summary>
        public void Start(Action<ScheduleTask> taskStartingCallback, Action<ScheduleTask> taskStoppingCallback)
        {
            if (Status == TaskStatus.Running)
            {
                return;
            }

            this.startingCallback = taskStartingCallback;
            this.stoppingCallback = taskStoppingCallback;

            if (!CheckDeviceValid())
            {
                log.InfoFormat("Task {0} not valid now, will not start.", Name);
                Status = Daily ? TaskStatus.Waiting : TaskStatus.Stopped;
                return;
            }

            // The log uses ToString; GetDetailedInfo is a separate method that builds a readable
            // summary.
            log.InfoFormat("Schedule task starting, details is {0}.", this.ToString());

            SetRecordOptions();

            if (record == null)
            {
                log.ErrorFormat("Task {0} failed to start, record not created.", Name);
                Status = Daily ? TaskStatus.Waiting : TaskStatus.Stopped;
                return;
            }

            repeatedCount = 0;
            // Subscribes before the recording starts so the OnRecStart raised for the new session
            // is not missed.
            BindRecEvents();
            record.RunInBackground = true;
            if (!StartRec(record))
            {
                Status = Daily ? TaskStatus.Waiting : TaskStatus.Stopped;
                // Unsubscribes after a failed start so this task does not react to later
                // recordings.
                UnbindRecEvents();
                log.ErrorFormat("Task {0} failed to start, start recordign failed.", Name);
                return;
            }

            Status = TaskStatus.Running;
            log.DebugFormat("Task {0} started.", Name);
        }

        /// <summary>
        /// Created by SetRecordOptions and reused for every repeat and retry of the run; repeats
        /// change only its output file and watermark.
        /// </summary>
        private IRecord record;

        /// <summary>
        /// Builds the recorder for the task's effective settings. Full screen uses the chosen
        /// screen's bounds. A custom region uses Region. With no screen, a webcam takes priority
        /// over audio, and audio-only recordings use the audio format as their file format. If no
        /// recorder is created it logs the settings and leaves the recorder unset.
        /// </summary>
        public void SetRecordOptions()
        {
            if (TaskRegionMode == RecordModel.SupportedRegionMode.Fullscreen)
            {
                record = RecordFactory.CreateRecord(enumRecType.Rec_FullScreen);
                record.FileFormat = AppSettings.OutputVideoFileFormat;
                record.ScreenDevice = ChosenScreen;
                record.RecOptions.RecordRect = ScreenHelper.GetScreenBounds(ChosenScreen);
            }
            else if (TaskRegionMode == RecordModel.SupportedRegionMode.Custom)
            {
                record = RecordFactory.CreateRecord(enumRecType.Rec_Region);
                record.FileFormat = AppSettings.OutputVideoFileFormat;
                record.RecOptions.RecordRect = Region;
            }
            else if (TaskRegionMode == RecordModel.SupportedRegionMode.None)
            {
                if (!string.IsNullOrEmpty(TaskWebcam))
                {
                    record = RecordFactory.CreateRecord(enumRecType.Rec_Webcam);
                    record.FileFormat = AppSettings.OutputVideoFileFormat;
                }
                else if (TaskAudioInput != enumAudioInput.None)
                {
                    record = RecordFactory.CreateRecord(enumRecType.Rec_Audio);
                    record.RecOptions.AudioFormat = AppSettings.OutputAudioFileFormat;
                    record.FileFormat = record.RecOptions.AudioFormat;
                }
            }

            if (record != null)
            {
                record.CreateType = RecordCreateType.Task;
                // The recorder's AudioInput is set to Both here, and the per-source levels set
                // below are 0 for any source the task does not record.
                record.RecOptions.AudioInput = enumAudioInput.Both;
                // When the duration in seconds exceeds the trial limit (minutes × 60) and the
                // licensing or build flags below show no entitlement, the duration is passed to
                // ScheduleTaskManager.RunTrailCutTasks and no duration stop is set on the
                // recorder. Otherwise the recorder stops itself after Duration milliseconds: 600
                // seconds becomes 600000.
                if ((this.Duration > RegisterMgr.TrialRecMinutes * 60 && App.IsWPS && !WpsModel.IsVip)
                    || (this.Duration > RegisterMgr.TrialRecMinutes * 60 && !App.IsWPS && !App.IsEaseUS && !App.IsEvviria && !Account.IsActived))
                {
                    ScheduleTaskManager.RunTrailCutTasks(this.Duration);
                }
                else
                {
                    record.RecOptions.StopType = enumRecStopType.Duration;
                    record.RecOptions.StopForDuration = Duration * 1000;
                }
                record.RunInBackground = true;//true: schedule task on background
                record.ResotoreInterface = false;
                // Only audio recordings pass a format to the name builder; the others pass an
                // empty string.
                record.RecOptions.OutputFile = RecordManager.GetDefaultOutputFileName(Name, (record.RecOptions.RecordType == enumRecType.Rec_Audio) ? record.RecOptions.AudioFormat : "");
                if (TaskAudioInput != enumAudioInput.None)
                {
                    var audioInputString = TaskAudioInput.ToString();
                    // A source gets a nonzero level only when a matching device exists and the
                    // input names that source or Both. Example: Microphone with both devices
                    // present gives a system level of 0 and the UI's microphone level.
                    var notRecordingSystem = !RecordModel.HasAudioPlaybackDevice || ((audioInputString != "System") && (audioInputString != "Both"));
                    record.RecOptions.AudioSystemLevel = notRecordingSystem ? 0 : UIRecOptions.Instance.SystemAudioLevel;
                    var notRecordingMicrophone = !RecordModel.HasAudioRecordingDevice || ((audioInputString != "Microphone") && (audioInputString != "Both"));
                    record.RecOptions.AudioMicrophoneLevel = notRecordingMicrophone ? 0 : UIRecOptions.Instance.MicrophoneLevel;
                }
                else
                {
                    record.RecOptions.AudioSystemLevel = 0;
                    record.RecOptions.AudioMicrophoneLevel = 0;
                }
            }
            else
            {
                log.ErrorFormat("Null record create, this must be invalid data: {0}, {1}, {2}.",
                    TaskRegionMode, TaskWebcam ?? "", TaskAudioInput);
            }
        }

        /// <summary>
        /// Launches one recording of the prepared recorder. The UI work and StartRecording run
        /// through Dispatcher.Invoke, which blocks until they finish, so ret is set before it is
        /// returned. The starting callback runs before each launch, including repeats and retries.
        /// </summary>
        private bool StartRec(IRecord record)
        {
            if (startingCallback != null)
            {
                startingCallback(this);
            }
            App.Current.Dispatcher.Invoke(() =>
            {
                UpdateVisibility(record);
            });
            bool ret = false;
            // Each start (the first, a repeat or a retry) claims the engine's new session.
            curRecSessionID = "";
            ViewModelLocator.Instance.RecEdit.RectangleEdit = new Rect();
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "plan_tasks_recording_times", 1);
            App.Current.Dispatcher.Invoke(() =>
            {
                ret = RecordManager.StartRecording(record);
            });
            return ret;
        }

        /// <summary>
        /// Restarts after a stop when more repeats remain. If the devices are no longer valid,
        /// Status is updated directly here rather than through Stop.
        /// </summary>
        private void RepeateStartRecording()
        {
            if (!CheckDeviceValid())
            {
                Status = Daily ? TaskStatus.Waiting : TaskStatus.Stopped;
                log.InfoFormat("Task {0} not valid now, will not repeat.", Name);
                return;
            }

            // Waits for the shared recorder to reach Rec_Stopped, polling 10 times 50 ms, so at
            // most about half a second. After that it goes on whatever the status is.
            var waitTime = 0;
            while(PriveVelRecord.Status != enumRecStatus.Rec_Stopped)
            {
                log.DebugFormat("Cur rec status is {0}.", PriveVelRecord.Status);
                ++waitTime;
                Thread.Sleep(50);
                if(waitTime >= 10)
                {
                    break;
                }
            }

            // Requests a new default output name for each repeat; audio recordings keep their
            // audio format.
            if (record.RecOptions.RecordType == enumRecType.Rec_Audio)
            {
                record.RecOptions.OutputFile = RecordManager.GetDefaultOutputFileName(Name, record.RecOptions.AudioFormat);
            }
            else
            {
                record.RecOptions.OutputFile = RecordManager.GetDefaultOutputFileName(Name, "");
            }

            // Clears the watermark before the restart.
            record.RecOptions.WatermarkImage = null;
            if (!StartRec(record))
            {
                Stop(TaskStopReason.ErrorOccurred);
            }
        }

        /// <summary>
        /// Builds a one-line summary from the effective settings. The screen is shown only for full
        /// screen and the region only for custom mode. Days are listed as numbers 0 to 6, each
        /// followed by ", ". The status is written as its integer value, for example 2 for Running.
        /// </summary>
        public string GetDetailedInfo()
        {
            StringBuilder result = new StringBuilder();
            result.Append("Name:");
            result.Append(Name);
            result.Append(", Start time:");
            result.Append(StartTime.ToString());
            result.Append(", Duration:");
            result.Append(Duration);
            result.Append(", RegionMode:");
            result.Append(TaskRegionMode.ToString());

            if (TaskRegionMode == RecordModel.SupportedRegionMode.Fullscreen)
            {
                result.Append(", Screen:");
                result.Append((ChosenScreen != null) ? ChosenScreen : "");
            }
            else if (TaskRegionMode == RecordModel.SupportedRegionMode.Custom)
            {
                result.Append(", Region:");
                result.Append(Region.ToString());
            }

            result.Append(", AudioInput:");
            result.Append(TaskAudioInput);
            result.Append(", Webcam:");
            result.Append(TaskWebcam);
            
            result.Append(", Daily:");
            if (!Daily)
            {
                result.Append("No, ");
            }
            else
            {
                result.Append("Yes, Days:");
                foreach (var day in DaysOn)
                {
                    result.Append(day);
                    result.Append(", ");
                }
            }

            result.Append("Repeat:");
            if (!Repeat)
            {
                result.Append("No");
            }
            else
            {
                result.Append("Yes, Stop:");
                if (RepeatStopManually)
                {
                    result.Append("manually");
                }
                else
                {
                    result.Append(RepeatStopCount);
                }
            }

            result.Append(",Status:" + ((int)Status).ToString());

            return result.ToString();
        }

        /// <summary>
        /// Maps 1 to 6 to Monday to Saturday. 0 and any value outside 1 to 6 give Sunday.
        /// </summary>
        private static string GetDayDesc(int day)
        {
            switch (day)
            {
                case 1:
                    return Localization.Localization.Get("TaskMonday");
                case 2:
                    return Localization.Localization.Get("TaskTuesday");
                case 3:
                    return Localization.Localization.Get("TaskWednesday");
                case 4:
                    return Localization.Localization.Get("TaskThursday");
                case 5:
                    return Localization.Localization.Get("TaskFriday");
                case 6:
                    return Localization.Localization.Get("TaskSaturday");
                default:
                    return Localization.Localization.Get("TaskSunday");
            }
        }

        /// <summary>
        /// Switches the main window to the page that matches the recording type and sets
        /// AppSettings.RecordingType to 1 for audio, 2 for webcam and 0 for screen. It runs on the
        /// UI thread because StartRec calls it through Dispatcher.Invoke, so the nested Invoke
        /// calls here run straight away on the same thread.
        /// </summary>
        private static void UpdateVisibility(IRecord record)
        {
            if (record.RecOptions.RecordType == enumRecType.Rec_Audio)
            {
                ViewModelLocator.Instance.Main.MainRecControl.IsModeSelectPage = false;

                AppSettings.RecordingType = 1;

                UIRecOptions.Instance.GameModeOn = false;

                if (RecordManager.RecordingType != RecordType.Audio)
                {
                    RecordManager.RecordingType = RecordType.Audio;
                    ViewModelLocator.Instance.Main.MainRecControl.RecordMenuIndex = 2;
                    ViewModelLocator.Instance.Main.MainRecControl.CurrentPageViewModel = ViewModelLocator.Instance.Main.MainRecControl.AudioRecControl;
                    ViewModelLocator.Instance.Main.MainRecControl.AudioRecControl.CheckingAudioWaveData = true;
                    ViewModelLocator.Instance.Main.RaisePropertyChanged("CheckingAudioWaveData");
                }

                if (UIRecOptions.IsSelectWindowShow)
                {
                    UIRecOptions.Instance.RaiseEvent("SelectWinCloseAction");
                }
                ViewModelLocator.Instance.Main.RecRegin.UpdateVisible();
            }
            else if(record.RecOptions.RecordType == enumRecType.Rec_Webcam)
            {
                ViewModelLocator.Instance.Main.MainRecControl.IsModeSelectPage = false;

                AppSettings.RecordingType = 2;

                UIRecOptions.Instance.GameModeOn = false;

                // Closes an open camera preview before recording starts; the flag set here is
                // cleared again at the end of this branch.
                if (ViewModelLocator.Instance.CameraPreview.IsVisible)
                {
                    UIRecOptions.IsWebcamEnable = true;
                    Application.Current.Dispatcher.Invoke(() => {
                        CameraPreviewHelper.Close();
                        UIRecOptions.Instance.RecordWebcamEnabled = false;
                    });
                }

                var recordingVM = new ViewModels.CameraRecordingViewModel();

                if (RecordManager.RecordingType != RecordType.Camera)
                {
                    RecordManager.RecordingType = RecordType.Camera;
                }

                // Selects the webcam whose GUID matches the configured camera device; FindIndex
                // gives -1 when none matches.
                UIRecOptions.Instance.SelectedWebcamIndex = UIRecOptions.Instance.WebcamList.ToList().FindIndex(c => c.GUID.Equals(AppSettings.CameraDevice));
                // Picks the widest frame size, then the highest average frame rate among equal
                // widths; FirstOrDefault gives null when the device lists no properties.
                UIRecOptions.Instance.SelectedWebCamDevice.SelectedProperty = UIRecOptions.Instance.SelectedWebCamDevice.DeviceProperties
                                                                                         .OrderByDescending(o => o.FrameSize.Width)
                                                                                         .ThenByDescending(o => o.AverageFPS)
                                                                                         .FirstOrDefault();
                WebcamModel.Instance.StartWebcamDevicePreview(WebcamModel.Instance.SelectedWebCamDevice, IntPtr.Zero, recordingVM);
                record.RecOptions.WebcamDevice = UIRecOptions.Instance.SelectedWebCamDevice;

                // The recorded area starts at the origin and has the camera frame's size.
                record.RecOptions.RecordRect = new System.Drawing.Rectangle(System.Drawing.Point.Empty, UIRecOptions.Instance.SelectedWebCamDevice.SelectedProperty.FrameSize);

                ViewModelLocator.Instance.Main.CloseToTray();
                Application.Current.Dispatcher.Invoke(() =>
                {
                    AppSettings.PreviewWebcamShape = 1;
                    ViewModelLocator.Instance.Main.RecRegin.UpdateVisible();
                    CameraRecordingWindowHelper.Show(recordingVM);
                });

                UIRecOptions.IsWebcamEnable = false;
                if (UIRecOptions.IsSelectWindowShow)
                {
                    UIRecOptions.Instance.RaiseEvent("SelectWinCloseAction");
                }
            }
            else
            {
                ViewModelLocator.Instance.Main.MainRecControl.IsModeSelectPage = false;

                AppSettings.RecordingType = 0;

                // Simplified, the page is switched unless the app is already in video mode, with a
                // region mode other than Window and game mode off. Example: in video mode with
                // Window selected, the page is switched and the mode becomes Fullscreen or Custom.
                if ((RecordManager.RecordingType == RecordType.Vedio && UIRecOptions.Instance.RegionMode == RecordModel.SupportedRegionMode.Window) ||
                    (RecordManager.RecordingType != RecordType.Vedio || UIRecOptions.Instance.GameModeOn))
                {
                    ViewModelLocator.Instance.Main.MainRecControl.RecordMenuIndex = 0;
                    UIRecOptions.Instance.GameModeOn = false;

                    Application.Current.Dispatcher.Invoke(() =>
                    {
                        // Full-screen recorders show Fullscreen and every other screen recorder
                        // shows Custom, matching the two recorder types SetRecordOptions creates
                        // for the screen.
                        if (record.RecOptions.RecordType == enumRecType.Rec_FullScreen)
                        {
                            UIRecOptions.Instance.RegionMode = RecordModel.SupportedRegionMode.Fullscreen;
                        }
                        else
                        {
                            UIRecOptions.Instance.RegionMode = RecordModel.SupportedRegionMode.Custom;
                        }
                    });
                    if (UIRecOptions.IsSelectWindowShow)
                    {
                        UIRecOptions.Instance.RaiseEvent("SelectWinCloseAction");
                    }
                    RecordManager.RecordingType = RecordType.Vedio;
                    ViewModelLocator.Instance.Main.MainRecControl.CurrentPageViewModel = ViewModelLocator.Instance.Main.MainRecControl.ScreenRecControl;
                }


                ViewModelLocator.Instance.Main.RecRegin.UpdateVisible();
            }
        }
    }
}
