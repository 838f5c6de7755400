/*
 * Keeps the shared list of scheduled recording tasks, persists it through ScheduleTaskIO, and runs
 * it from a one-second timer. Initialize loads the saved list off the UI thread and only then
 * starts the timer. Each tick takes a snapshot of the list, stops outdated tasks, picks a task
 * whose start time has arrived and starts it with callbacks that raise the starting and stopping
 * events. List access goes through taskListMutexObj, while events, saving and observer callbacks
 * run outside the lock. Observers are told the countdown or running state when it changes and
 * again about every eleven ticks, and a second timer stops recording once the recorder's elapsed
 * time reaches a given length.
 */
using Zenvitor.ScreenRecorderPro3.Properties;
using log4net;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Timers;
using Zenvitor.LightEditorPro;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    // 计划任务管理类 - 单件
    internal static class ScheduleTaskManager
    {
        #region 事件

        // 状态改变事件
        public static event Action TaskListStatusChanged = () => { };

        // 任务开始/停止事件
        public static event Action<ScheduleTask> ScheduleTaskStarting = (a) => { };
        /// <summary>
        /// Like the other events here, this one starts with an empty handler, so it can be raised
        /// directly without a null check, as TaskListStatusChanged() and ScheduleTaskStarting(task)
        /// are.
        /// </summary>
        public static event Action<ScheduleTask> ScheduleTaskStopping = (a) => { };

        // 任务更改事件
        public static event Action ScheduleTaskChanged = () => { };

        #endregion

        #region 成员变量

        private static ILog log = LogManager.GetLogger(typeof(ScheduleTaskManager));

        // 计划任务-定时器
        private static Timer timer = null;
        /// <summary>
        /// RunTrailCutTasks creates this timer, and OnTrailCutTick disposes it and sets the field
        /// back to null once recording has been stopped.
        /// </summary>
        private static Timer trailCutTimer = null;

        // 任务列表
        public static AsyncObservableCollection<ScheduleTask> TaskList { get { return taskList; } }

        /// <summary>
        /// Notify resets notifyTickCount to 0 and CheckTasks adds one per tick, so observers are
        /// notified again once the count passes 10, about every eleven ticks. Starting the count at
        /// 10 makes the first tick notify at once.
        /// </summary>
        private static readonly int notifyOnTickCount = 10;
        private static int notifyTickCount = notifyOnTickCount;

        /// <summary>
        /// Guards taskList and is held only for short reads and writes, never while raising events,
        /// saving, or calling a task's Start or Stop.
        /// </summary>
        private static object taskListMutexObj = new object();
        /// <summary>
        /// TaskListArray copies this list under taskListMutexObj, giving callers such as CheckTasks
        /// a snapshot they can iterate while tasks are started or stopped.
        /// </summary>
        private static AsyncObservableCollection<ScheduleTask> taskList = new AsyncObservableCollection<ScheduleTask>();

        // 外部接口
        public static ScheduleTask[] TaskListArray { get { lock (taskListMutexObj) { return taskList.ToArray(); } } }

        #endregion

        #region 内外部接口

        // 初始化
        public static async void Initialize()
        {
            // Because of the await, LoadTasks runs on a pool thread and RunTasks runs only after
            // loading finishes, so the first tick already sees the saved tasks.
            log.Debug("Task processor initializing...");

            // 加载任务线程
            await System.Threading.Tasks.Task.Factory.StartNew(() =>
            {
                LoadTasks();
            });

            // 开始任务
            RunTasks();
        }

        public static void UnInitialize()
        {
            // Only the main timer is stopped. The field stays non-null, so a later RunTasks
            // neither recreates nor restarts it.
            timer?.Stop();
        }

        // 是否存在任务
        public static bool HasTask()
        {
            lock (taskListMutexObj)
            {
                // Counts each task that has not passed its schedule, whatever its status.
                return taskList.Any(task => !task.IsOutdate);
            }
        }

        // 剪尾任务
        public static void RunTrailCutTasks(int duration)
        {
            // Only one trail-cut timer exists at a time. While it runs, further calls are ignored
            // along with their duration, because the handler captured the duration when the timer
            // was created.
            if (trailCutTimer == null)
            {
                trailCutTimer = new System.Timers.Timer();
                trailCutTimer.Interval = 1000;
                trailCutTimer.Elapsed += (object o, ElapsedEventArgs e) =>
                {
                    OnTrailCutTick(duration);
                };
                trailCutTimer.Start();
            }
        }

        // 加载任务
        public static void LoadTasks()
        {
            lock (taskListMutexObj)
            {
                // ReadTaskListFromFile takes the same lock again inside; Monitor locks are
                // re-entrant on the same thread, so the nesting is permitted.
                ReadTaskListFromFile();
            }
        }

        // 保存任务
        public static void SaveTasks()
        {
            lock (taskListMutexObj)
            {
                // SaveTaskListToFile takes this lock again to copy the list, which the re-entrant
                // lock permits.
                SaveTaskListToFile();
            }
        }

        // 添加任务
        public static bool AddTask(ScheduleTask task)
        {
            // A null task, or one whose name is already in the list, returns false and nothing is
            // saved. Names are compared with ordinal string equality, so "Rec" and "rec" count as
            // different.
            if (task == null)
            {
                return false;
            }

            lock (taskListMutexObj)
            {
                // 没有同名任务才能添加
                if (taskList.Any(o => o.Name == task.Name))
                {
                    return false;
                }

                // Once subscribed, every later Status change of this task raises
                // TaskListStatusChanged.
                taskList.Add(task);
                log.DebugFormat("Task added, {0}.", task.Name);

                // 监听任务属性
                task.PropertyChanged += OnTaskPropertyChanged;
            }

            // 任务改变 - Changed事件 - 刷新界面
            ScheduleTaskChanged?.Invoke();

            // The event and the save run after the lock is released, and the save takes its own
            // locked copy of the list.
            SaveTaskListToFile();

            return true;
        }

        // 移除任务
        public static void RemoveTask(string taskName)
        {
            // Lookup, stop and removal are separate steps, so a running task is first stopped with
            // reason Deleted and only then taken out of the list.
            if (string.IsNullOrEmpty(taskName)) return;

            ScheduleTask task;
            lock (taskListMutexObj)
            {
                task = taskList.FirstOrDefault(o => o.Name == taskName);
            }

            if (task == null) return;

            // 运行中则强制停止
            if (task.Status == ScheduleTask.TaskStatus.Running)
            {
                task.Stop(ScheduleTask.TaskStopReason.Deleted);
            }
            // This removal runs under taskListMutexObj, like the lookup above.
            lock (taskListMutexObj)
            {
                taskList.Remove(task);
            }

            log.DebugFormat("Task removed, {0}.", taskName);

            // 任务改变 - Changed事件 - 刷新界面
            ScheduleTaskChanged?.Invoke();
            SaveTaskListToFile();

            // When the last task is gone, the notification state is reset to empty, which notifies
            // observers unless it was already empty.
            if (taskList.Count == 0)
            {
                CurNotifyArgs = NotifyArgs.Empty;
            }
        }

        // 停止任务
        public static void StopTask(string taskName)
        {
            // Stops the named task with reason Manual whatever its current status. Unknown or
            // empty names do nothing.
            if (!string.IsNullOrEmpty(taskName))
            {
                ScheduleTask task;

                lock (taskListMutexObj)
                {
                    task = taskList.FirstOrDefault(o => o.Name == taskName);
                }

                if (task != null)
                {
                    // 停止任务
                    task.Stop(ScheduleTask.TaskStopReason.Manual);

                    // 状态改变 - TaskListStatusChanged事件
                    TaskListStatusChanged();
                }
            }
        }

        // 根据任务名称获取任务
        public static ScheduleTask GetTask(string taskName)
        {
            // Returns null for an empty name or when no task has that name.
            if (!string.IsNullOrEmpty(taskName))
            {
                lock (taskListMutexObj)
                {
                    return taskList.FirstOrDefault(o => o.Name == taskName);
                }
            }
            return null;
        }

        // 获取任务状态
        public static ScheduleTask.TaskStatus GetTaskStatus(string taskName)
        {
            if (!string.IsNullOrEmpty(taskName))
            {
                ScheduleTask task;
                lock (taskListMutexObj)
                {
                    task = taskList.FirstOrDefault(o => o.Name == taskName);
                }

                if (task != null)
                {
                    return task.Status;
                }
            }
            // An empty or unknown name reports Stopped, the same as an existing task that is
            // stopped.
            return ScheduleTask.TaskStatus.Stopped;
        }

        // 根据名称判断是否存在任务
        public static bool TaskExist(string taskName)
        {
            lock (taskListMutexObj)
            {
                return taskList.Any(o => o.Name == taskName);
            }
        }

        #endregion

        #region 任务开始/停止 - 回调

        // 任务开始
        private static void TaskStartingCallback(ScheduleTask startingTask)
        {
            // The task calls this itself through the callback passed to Start in CheckTasks, and
            // it forwards to the public event so the recorder can begin.
            if (startingTask != null)
            {
                // 开始录制 - ScheduleTaskStarting事件
                ScheduleTaskStarting(startingTask);
            }
        }

        // 任务结束
        private static void TaskStoppingCallback(ScheduleTask stoppingTask)
        {
            if (stoppingTask != null)
            {
                // 停止录制 - ScheduleTaskStopping事件
                ScheduleTaskStopping(stoppingTask);
            }
        }

        #endregion

        #region 定时器

        // 开始执行任务
        private static void RunTasks()
        {
            // The timer ticks every 1000 ms on a thread-pool thread. It is created once, and later
            // calls leave the existing timer alone.
            if (timer == null)
            {
                timer = new System.Timers.Timer();
                timer.Interval = 1000;
                timer.Elapsed += (object o, ElapsedEventArgs e) =>
                {
                    OnTick();
                };
                timer.Start();
            }
        }

        // 每1秒执行一次
        private static void OnTick()
        {
            // Turning the timer off while the check runs stops a slow CheckTasks from overlapping
            // the next tick. Exceptions are swallowed, so the timer is re-enabled either way.
            timer.Enabled = false;

            try
            {
                CheckTasks();
            }
            catch
            {
            }

            timer.Enabled = true;
        }

        //剪尾定时任务每一秒的时间回调
        private static void OnTrailCutTick(int duration)
        {
            // Follows the same pattern as OnTick: the timer is off while the check runs and is
            // switched back on afterwards, even after an exception.
            trailCutTimer.Enabled = false;

            try
            {
                // Stops the recording once the recorder's own elapsed time reaches duration; the
                // timer is then disposed and the field cleared, so a later call to
                // RunTrailCutTasks creates a new one.
                if (UIRecOptions.Instance.RecTime >= duration)
                {
                    //结束录制
                    UIRecOptions.Instance.StopRecCommand.Execute(null);
                    trailCutTimer?.Dispose();
                    trailCutTimer = null;
                    return;
                }
            }
            catch { }

            trailCutTimer.Enabled = true;
        }

        // 检测所有任务
        public static void CheckTasks()
        {
            // 在定时检测中，设置通知条倒计时、启动录制任务等
            notifyTickCount++;
            // t collects the earliest ActualStartTime among waiting tasks; MaxValue means none has
            // been seen yet.
            DateTime t = DateTime.MaxValue;
            bool hasTask = false;

            DateTime curTime = DateTime.Now;

            ScheduleTask startTask = null;
            ScheduleTask runningTask = null;
            foreach (ScheduleTask task in TaskListArray)
            {
                // Only tasks that are neither Stopped nor Pending are considered.
                if (task == null || task.Status == ScheduleTask.TaskStatus.Stopped || task.Status == ScheduleTask.TaskStatus.Pending) continue;

                // 每周任务未选择任何日期，跳过该计划任务
                if (task.Daily)
                {
                    // A Daily task with no days selected can never start, so it is ignored
                    // entirely.
                    if (task.DaysOn.Count == 0) continue;
                }

                // 如果存在任务在运行，则不启动该任务
                if (task.Status == ScheduleTask.TaskStatus.Running)
                {
                    // A running task ends the scan, so tasks after it in the snapshot are not
                    // examined, and the notification then shows the running task.
                    runningTask = task;
                    break;
                }

                // 开始任务 - 定时录制任务启动！
                if (task.IsStartTime(curTime))
                {
                    // When several tasks match, the last one in snapshot order is kept.
                    startTask = task;
                }
                else if (task.IsOutdate)
                {
                    log.InfoFormat("Task {0} outdate.", task.Name);
                    // A task stopped with reason Outdated no longer counts toward the countdown.
                    task.Stop(ScheduleTask.TaskStopReason.Outdated);
                }
                else
                {
                    hasTask = true;
                    if (t > task.ActualStartTime)
                    {
                        t = task.ActualStartTime;
                    }
                }
            }

            // 设置通知条
            if (runningTask != null)
            {
                CurNotifyArgs = new NotifyArgs(true, 0, runningTask.Name, true);
            }
            else if (hasTask)
            {
                // Gives the whole seconds until the earliest waiting start, truncated. With t at
                // 10:00:30 and now at 10:00:00.4 the gap is 29.6 s, giving 29. Zero or negative
                // values leave the previous notification state unchanged.
                int countdown = (int)(t - curTime).TotalSeconds;
                if (countdown > 0)
                    CurNotifyArgs = new NotifyArgs(true, countdown, "", false);
            }
            else if (startTask == null)
            {
                // With nothing running, waiting or starting, observers are told there is no task.
                // If a task is starting this tick, the previous state is kept.
                CurNotifyArgs = NotifyArgs.Empty;
            }

           

            // 定时通知 - 弹出泡泡
            if (notifyTickCount > notifyOnTickCount)
                Notify(curNotifyArgs.HasTask, curNotifyArgs.CountDown, curNotifyArgs.TaskName, curNotifyArgs.Running);

            // 启动任务
            if (startTask != null && !RecordManager.IsRecording)
            {
                // Reached only when no recording is in progress. Otherwise the chosen task is left
                // as it is for later ticks to examine again.
                log.DebugFormat("Task {0} starting...", startTask.Name);

                

                // Dispatcher.Invoke runs synchronously on the UI thread. So an open editor window
                // is minimized and closed, and the main window is taken off topmost, before the
                // task starts recording.
                Application.Current.Dispatcher.Invoke(() =>
                {
                    //如果存在编辑器，先关掉
                    if (Helpers.VideoEditWindowHelper.instance != null )
                    {
                        Helpers.VideoEditWindowHelper.instance.WindowState = WindowState.Minimized;
                        Helpers.VideoEditWindowHelper.instance?.CloseCommand.Execute(null);
                    }

                    MainWindow.Instance.Topmost = false;
                });
                // The task receives both callbacks and calls them when it begins and ends, which
                // raises ScheduleTaskStarting and ScheduleTaskStopping.
                startTask.Start(TaskStartingCallback, TaskStoppingCallback);
            }
        }

        /// <summary>
        /// Pushes the current notification state to observers on demand, even if it has not
        /// changed, and restarts the periodic count.
        /// </summary>
        public static void NotifyTask()
        {
            Notify(curNotifyArgs.HasTask, curNotifyArgs.CountDown, curNotifyArgs.TaskName, curNotifyArgs.Running);
        }
        /// <summary>
        /// Holds what observers were last told: whether a task is scheduled, the seconds until it
        /// starts, the running task's name, and whether it is running.
        /// </summary>
        private struct NotifyArgs
        {
            public bool HasTask;

            public int CountDown;

            public string TaskName;

            public bool Running;

            public NotifyArgs(bool hasTask, int cd, string name, bool running)
            {
                HasTask = hasTask;
                CountDown = cd;
                TaskName = name;
                Running = running;
            }

            /// <summary>
            /// The empty state has CountDown -1 and an empty name, and is used whenever there is no
            /// task.
            /// </summary>
            public static NotifyArgs Empty
            {
                get
                {
                    return new NotifyArgs()
                    {
                        HasTask = false,
                        CountDown = -1,
                        TaskName = "",
                        Running = false
                    };
                }
            }

            /// <summary>
            /// Two states without a task are equal whatever their other fields. With a task every
            /// field must match, so a countdown going from 30 to 29 counts as a change.
            /// </summary>
            public bool Euqals(NotifyArgs obj)
            {
                if (HasTask != obj.HasTask) return false;
                //如果有任务
                return !HasTask || (CountDown == obj.CountDown && TaskName == obj.TaskName && Running == obj.Running);
            }
        }

        private static NotifyArgs curNotifyArgs = NotifyArgs.Empty;
        private static NotifyArgs CurNotifyArgs
        {
            get
            {
                return curNotifyArgs;
            }
            set
            {
                // Assigning an equal value does nothing. Any change is stored and sent to
                // observers at once, which also resets the periodic count.
                if (curNotifyArgs.Euqals(value)) return;

                curNotifyArgs = value;
                Notify(curNotifyArgs.HasTask, curNotifyArgs.CountDown, curNotifyArgs.TaskName, curNotifyArgs.Running);
            }
        }

        #endregion

        #region 任务属性改变

        // 监听任务属性改变
        private static void OnTaskPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only Status changes are forwarded; other property changes on a task raise nothing
            // here.
            if (e.PropertyName == "Status")
            {
                // 状态改变 - TaskListStatusChanged事件
                TaskListStatusChanged();
            }
        }

        #endregion

        #region 持久化

        // 保存任务列表到本地文件
        private static void SaveTaskListToFile()
        {
            try
            {
                // The list is copied under the lock and written outside it, so file I/O does not
                // block other list access. Failures are logged and the in-memory list is left as
                // it was.
                var taskListCopy = new List<ScheduleTask>();

                lock (taskListMutexObj)
                {
                    taskListCopy.AddRange(taskList);
                }

                // 序列化
                // 将可序列化的任务列表序列化为XML格式
                ScheduleTaskIO.SaveTaskListToXml(taskListCopy);
            }
            catch (Exception e)
            {
                log.ErrorFormat("Error while saving tasks to xml file, {0}.", e.Message);
            }
        }

        // 从本地文件读取任务列表
        private static void ReadTaskListFromFile()
        {
            try
            {
                // 反序列化
                var savedTasks = ScheduleTaskIO.ReadTaskListFormXml();
                
                // A null result leaves the current list untouched.
                if (savedTasks != null)
                {
                    var dic = new Dictionary<string, ScheduleTask>();

                    foreach (var task in savedTasks)
                    {
                        // 任务同样检测是否已过期
                        if (task == null) continue;

                        if (task.IsOutdate)
                        {
                            log.InfoFormat("Task {0} outdate, delete it.", task.Name);
                            continue;
                        }
                        // For duplicate names the first one read is kept and later ones are
                        // dropped with an error log. Outdated and null entries are dropped too, so
                        // the next save does not write them back.
                        if (dic.ContainsKey(task.Name))
                        {
                            log.ErrorFormat("Same name task read from file, {0}.", task.Name);
                            continue;
                        }
                        dic.Add(task.Name, task);
                    }

                    // The list is cleared and refilled in one locked step, so other threads never
                    // see it half loaded. An exception before this point leaves the previous list
                    // in place.
                    lock (taskListMutexObj)
                    {
                        // 清空列表并添加读取到的任务
                        taskList.Clear();

                        foreach (var task in dic.Values)
                        {
                            taskList.Add(task);

                            // 监听任务属性
                            task.PropertyChanged += OnTaskPropertyChanged;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                log.ErrorFormat("Error while reading task form file, {0}.", e.Message);
            }
        }

        #endregion

        #region 观察者
        
        /// <summary>
        /// Observers are kept in a plain list, so an observer attached twice receives each
        /// notification twice, and each detach removes one entry.
        /// </summary>
        public static void AttacthObserver(IScheduleTaskNotifyObserver observer)
        {
            lock (notifyObsvMutexObj)
            {
                notifyObservers.Add(observer);
            }
        }

        public static void DetacthObserver(IScheduleTaskNotifyObserver observer)
        {
            lock (notifyObsvMutexObj)
            {
                notifyObservers.Remove(observer);
            }
        }

        // 观察者/出现任务泡泡
        private static void Notify(bool hasTask, int countDown, string taskName, bool running)
        {
            // Resetting the count here means every notification, whether periodic or caused by a
            // change, restarts the eleven-tick wait.
            notifyTickCount = 0;

            // Observers are called on a copy taken under the lock, so a callback can attach or
            // detach observers without changing the list being looped over. Callbacks run on
            // whichever thread called Notify.
            List<IScheduleTaskNotifyObserver> observersCopy = new List<IScheduleTaskNotifyObserver>();
            lock (notifyObsvMutexObj)
            {
                observersCopy.AddRange(notifyObservers);
            }

            foreach (IScheduleTaskNotifyObserver notifyObserver in observersCopy)
            {
                notifyObserver?.OnScheduleTaskNotify(hasTask, countDown, taskName, running);
            }
        }

        private static object notifyObsvMutexObj = new object();
        private static List<IScheduleTaskNotifyObserver> notifyObservers = new List<IScheduleTaskNotifyObserver>();

        #endregion
    }
}
